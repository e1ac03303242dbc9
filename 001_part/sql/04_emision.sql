-- Issuing invoices and credit notes: each document is queued for the electronic-invoicing program in
-- TTransaccionesFacturaElectronica, and the site waits for its answer with FE_AUTO_EsperarRespuesta.

-- Queues Operacion for an invoice (NumFactura, NumSerie) or a credit note (NumNotaCredito, NumSerieNC),
-- and an EnviarCFD after it when EnviarCorreo is 1; gives the first transaction's number.
CREATE FUNCTION EncolarCFD(Operacion text, NumFactura int, NumSerie int, NumNotaCredito int, NumSerieNC int, EnviarCorreo int)
RETURNS int LANGUAGE plpgsql AS $$
DECLARE
    vNumTransaccion int;
BEGIN
    INSERT INTO TTransaccionesFacturaElectronica (Operacion, NumFactura, NumSerie, NumNotaCredito, NumSerieNC)
    VALUES ($1, $2, $3, $4, $5) RETURNING TTransaccionesFacturaElectronica.NumTransaccion INTO vNumTransaccion;
    IF $6 = 1 THEN
        INSERT INTO TTransaccionesFacturaElectronica (Operacion, NumFactura, NumSerie, NumNotaCredito, NumSerieNC)
        VALUES ('EnviarCFD', $2, $3, $4, $5);
    END IF;
    RETURN vNumTransaccion;
END $$;

-- An invoice under the series' next number; gives that number.
CREATE FUNCTION FE_ESP_RealizarFacturaEspecial(NumEmpresa int, NumUsuario int, NumSerie int, Monto float8, Descripcion text,
    FormaPago int, NumCtaPago text) RETURNS int LANGUAGE plpgsql AS $$
DECLARE
    vNumFactura int;
BEGIN
    UPDATE TSeriesFact s SET NumFacturaSerie = s.NumFacturaSerie + 1 WHERE s.NumSerie = $3
    RETURNING s.NumFacturaSerie - 1 INTO vNumFactura;
    INSERT INTO TFacturas (NumFactura, NumSerie, NumEmpresa, NumUsuario, Monto, Concepto, TipoPago, NumCtaPago)
    VALUES (vNumFactura, $3, $1, $2, $4, $5, $6, coalesce($7, ''));
    RETURN vNumFactura;
END $$;

CREATE FUNCTION FE_ESP_RealizarFacturaEspecialArticulos(NumFactura int, NumSerie int, Volumen float8, Descripcion text,
    Precio float8, Monto float8) RETURNS int LANGUAGE sql AS $$
    INSERT INTO TFacturasArticulos (NumFactura, NumSerie, Volumen, Descripcion, Precio, Monto) VALUES ($1, $2, $3, $4, $5, $6);
    SELECT $1 $$;

CREATE FUNCTION FE_ESP_RealizarFacturaEspecialImpuestos(NumFactura int, NumSerie int, TipoImpuesto int,
    TipoAplicacionImpuesto int, Tasa float8, TotalImpuesto numeric) RETURNS int LANGUAGE sql AS $$
    INSERT INTO TFacturasImpuestos (NumFactura, NumSerie, TipoImpuesto, TipoAplicacionImpuesto, Tasa, TotalImpuesto)
    VALUES ($1, $2, $3, $4, $5, $6);
    SELECT $1 $$;

CREATE FUNCTION FE_ESP_RealizarFacturaEspecialTransaccion(NumFactura int, NumSerie int, EnviarCorreo int) RETURNS int
LANGUAGE sql AS $$ SELECT EncolarCFD('GeneraCFD', $1, $2, NULL, NULL, $3) $$;

-- Invoices the company's tickets in NumMovs that are not invoiced yet, a line per product and price.
CREATE FUNCTION FE_AUTO_RealizarFactura(NumEmpresa int, NumUsuario int, NumSerie int, Monto float8, Descripcion text,
    FormaPago int, NumCtaPago text, NumMovs text, EnviarCorreo int) RETURNS int LANGUAGE plpgsql AS $$
DECLARE
    vNumFactura int := FE_ESP_RealizarFacturaEspecial($1, $2, $3, $4, $5, $6, $7);
    vMovs int[] := string_to_array(replace($8, ' ', ''), ',')::int[];
BEGIN
    UPDATE TMovs m SET NumFactura = vNumFactura, NumSerie = $3
    WHERE m.NumMov = ANY (vMovs) AND m.NumFactura = 0 AND m.TipoMov = 2 AND m.NumPosCarga > 0 AND m.NumEmpresa IN ($1, 0);
    INSERT INTO TFacturasArticulos (NumFactura, NumSerie, Volumen, Descripcion, Precio, Monto, IEPS, TotalIEPS, TotalIVA)
    SELECT vNumFactura, $3, sum(m.Volumen), p.Descripcion, m.Precio, sum(m.Monto), m.IEPS, sum(m.Volumen) * m.IEPS,
           round(dbo.MontoIVA(sum(m.Monto), sum(m.Volumen), m.IEPS, localtimestamp), 2)
    FROM TMovs m JOIN TProductos p ON p.Producto = m.Producto
    WHERE m.NumFactura = vNumFactura AND m.NumSerie = $3
    GROUP BY p.Descripcion, m.Precio, m.IEPS;
    RETURN FE_ESP_RealizarFacturaEspecialTransaccion(vNumFactura, $3, $9);
END $$;

CREATE FUNCTION FE_AUTO_EsperarRespuesta(NumTransaccion int)
RETURNS TABLE (Estado int, Operacion varchar, Respuesta text, NumFacturaE int, SerieE varchar, NombreArchivo varchar, FechaFactura timestamp)
LANGUAGE sql STABLE AS $$
    SELECT t.Estado, t.Operacion, t.Respuesta, t.NumFacturaE, t.SerieE, fe.NombreArchivo, fol.Fecha
    FROM TTransaccionesFacturaElectronica t
    LEFT JOIN TFoliosFacturasElectronicas fol ON fol.NumFacturaE = t.NumFacturaE AND fol.SerieE = t.SerieE
    LEFT JOIN TFacturasElectronicas fe ON fe.NumFacturaE = t.NumFacturaE AND fe.SerieE = t.SerieE
    WHERE t.NumTransaccion = $1 $$;

-- Applies a credit note that is neither applied nor cancelled to an invoice: the invoice counts its amount as paid.
CREATE FUNCTION FE_NC_AplicarNotaCredito(NumNotaCredito int, NumSerieNC int, NumFacturaAplicada int, NumSerieAplicada int,
    NumUsuario int) RETURNS int LANGUAGE sql AS $$
    WITH nc AS (
        UPDATE TNotasCredito n SET Aplicada = 1, NumFacturaAplicada = $3, NumSerieAplicada = $4, Fecha_Aplicacion = localtimestamp
        WHERE n.NumNotaCredito = $1 AND n.NumSerieNC = $2 AND n.Aplicada = 0 AND n.Cancelada = 0 RETURNING n.Monto)
    UPDATE TFacturas f SET MontoPagado = f.MontoPagado + nc.Monto FROM nc WHERE f.NumFactura = $3 AND f.NumSerie = $4;
    SELECT $1 $$;

-- A credit note on an invoice (NumFacturaPadre, NumSeriePadre) under the series' next number, applied to it when AplicarNC is 1.
CREATE FUNCTION FE_NC_RealizarNotaCredito(NumEmpresa int, NumUsuario int, NumSerieNC int, NumFacturaPadre int, NumSeriePadre int,
    Monto float8, Porcentaje float8, IVA float8, Concepto text, AplicarNC int, InfoAdicional text) RETURNS int LANGUAGE plpgsql AS $$
DECLARE
    vNumNotaCredito int;
BEGIN
    UPDATE TSeriesNC s SET NumNCSerie = s.NumNCSerie + 1 WHERE s.NumSerieNC = $3 RETURNING s.NumNCSerie - 1 INTO vNumNotaCredito;
    INSERT INTO TNotasCredito (NumNotaCredito, NumSerieNC, NumEmpresa, NumUsuario, NumFacturaPadre, NumSeriePadre, Monto,
                               Porcentaje, IVA, Concepto, InfoAdicional, TipoPago)
    VALUES (vNumNotaCredito, $3, $1, $2, $4, $5, $6, $7, $8, coalesce($9, ''), coalesce($11, ''),
            (SELECT f.TipoPago FROM TFacturas f WHERE f.NumFactura = $4 AND f.NumSerie = $5));
    UPDATE TFacturas f SET MontoGeneradoNC = f.MontoGeneradoNC + $6 WHERE f.NumFactura = $4 AND f.NumSerie = $5;
    IF $10 = 1 THEN
        PERFORM FE_NC_AplicarNotaCredito(vNumNotaCredito, $3, $4, $5, $2);
    END IF;
    RETURN vNumNotaCredito;
END $$;

CREATE FUNCTION FE_NC_RealizarNotaCreditoArticulos(NumNotaCredito int, NumSerieNC int, Volumen float8, Descripcion text,
    Precio float8, Monto float8, TotalIVA float8, IEPS float8, TotalIEPS float8) RETURNS int LANGUAGE sql AS $$
    INSERT INTO TNotasCreditoArticulos (NumNotaCredito, NumSerieNC, Volumen, Descripcion, Precio, Monto, TotalIVA, IEPS, TotalIEPS)
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9);
    SELECT $1 $$;

CREATE FUNCTION FE_ESP_RealizarNotaCreditoTransaccion(NumNotaCredito int, NumSerieNC int, EnviarCorreo int) RETURNS int
LANGUAGE sql AS $$ SELECT EncolarCFD('GeneraCFD', NULL, NULL, $1, $2, $3) $$;

-- Cancels a credit note; what it had applied to an invoice and generated on its parent is taken back.
CREATE FUNCTION FE_NC_CancelarNotaCredito(NumNotaCredito int, NumSerieNC int, NumUsuario int) RETURNS int LANGUAGE sql AS $$
    WITH nc AS (
        UPDATE TNotasCredito n SET Cancelada = 1, Fecha_Cancelacion = localtimestamp,
               Fecha_Cancelacion_Aplicacion = CASE WHEN n.Aplicada = 1 THEN localtimestamp END
        WHERE n.NumNotaCredito = $1 AND n.NumSerieNC = $2 AND n.Cancelada = 0
        RETURNING n.Monto, n.Aplicada, n.NumFacturaAplicada, n.NumSerieAplicada, n.NumFacturaPadre, n.NumSeriePadre)
    UPDATE TFacturas f
    SET MontoPagado = f.MontoPagado - CASE WHEN nc.Aplicada = 1 AND f.NumFactura = nc.NumFacturaAplicada AND f.NumSerie = nc.NumSerieAplicada
                                           THEN nc.Monto ELSE 0 END,
        MontoGeneradoNC = f.MontoGeneradoNC - CASE WHEN f.NumFactura = nc.NumFacturaPadre AND f.NumSerie = nc.NumSeriePadre
                                                   THEN nc.Monto ELSE 0 END
    FROM nc WHERE (f.NumFactura, f.NumSerie) IN ((nc.NumFacturaAplicada, nc.NumSerieAplicada), (nc.NumFacturaPadre, nc.NumSeriePadre));
    SELECT $1 $$;

CREATE FUNCTION FE_NC_CancelarNotaCreditoTransaccion(NumNotaCredito int, NumSerieNC int) RETURNS int
LANGUAGE sql AS $$ SELECT EncolarCFD('CancelaCFD', NULL, NULL, $1, $2, 0) $$;
