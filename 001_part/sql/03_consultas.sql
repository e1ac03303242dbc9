-- The taxes of a fuel sale whose price includes IVA and IEPS; IVA is charged on the amount less the IEPS.
CREATE FUNCTION dbo.TasaIVA(Fecha timestamp) RETURNS numeric LANGUAGE sql IMMUTABLE
AS $$ SELECT CASE WHEN $1 >= '2010-01-01' THEN 0.16 ELSE 0.15 END $$;

CREATE FUNCTION dbo.MontoSinIVAConIEPS(Monto numeric, Volumen numeric, IEPS numeric, Fecha timestamp) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$ SELECT ($1 - $2 * $3) / (1 + dbo.TasaIVA($4)) + $2 * $3 $$;

CREATE FUNCTION dbo.MontoIVA(Monto numeric, Volumen numeric, IEPS numeric, Fecha timestamp) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$ SELECT $1 - dbo.MontoSinIVAConIEPS($1, $2, $3, $4) $$;

CREATE VIEW VTickets AS
SELECT m.NumMov, p.Descripcion AS DescripcionProducto, m.Descripcion, m.Volumen, m.Precio,
       round(dbo.MontoIVA(m.Monto, m.Volumen, m.IEPS, m.Fecha), 2) AS IVA, m.Monto, m.Fecha, m.NumPosCarga, m.NumEmpresa,
       coalesce(e.RFC, '') AS RFC, coalesce(u.Nombre, '') AS Nombre, m.CodigoTicket, m.TipoMov, m.NumFactura
FROM TMovs m JOIN TProductos p ON p.Producto = m.Producto
LEFT JOIN TEmpresas e ON e.NumEmpresa = m.NumEmpresa LEFT JOIN TUsuarios u ON u.NumUsuario = m.NumUsuario;

CREATE VIEW VFacturas AS
SELECT f.*, e.RazonSocial, e.RFC, e.Direccion, e.Colonia, e.Ciudad, coalesce(es.Descripcion, '') AS Estado, e.CodigoPostal,
       e.email, coalesce(tp.Descripcion, '') AS TipoPagoDesc
FROM TFacturas f JOIN TEmpresas e ON e.NumEmpresa = f.NumEmpresa
LEFT JOIN TEstados es ON es.Estado = e.Estado LEFT JOIN TTPago tp ON tp.TipoPago = f.TipoPago;

CREATE VIEW VNotasCredito AS
SELECT nc.*, e.RazonSocial, e.RFC, e.Direccion, e.Colonia, e.Ciudad, coalesce(es.Descripcion, '') AS Estado, e.CodigoPostal,
       e.email, coalesce(tp.Descripcion, '') AS TipoPagoDesc
FROM TNotasCredito nc JOIN TEmpresas e ON e.NumEmpresa = nc.NumEmpresa
LEFT JOIN TEstados es ON es.Estado = e.Estado LEFT JOIN TTPago tp ON tp.TipoPago = nc.TipoPago;

CREATE FUNCTION FE_BuscarSeries() RETURNS SETOF TSeriesFact LANGUAGE sql STABLE
AS $$ SELECT * FROM TSeriesFact WHERE NumSerie > 0 ORDER BY NumSerie $$;

CREATE FUNCTION FE_ESP_BuscarImpuestos() RETURNS SETOF TImpuestos LANGUAGE sql STABLE
AS $$ SELECT * FROM TImpuestos ORDER BY TipoImpuesto $$;

CREATE FUNCTION FE_AUTO_VerificarRFCs(RFC text) RETURNS int LANGUAGE sql STABLE
AS $$ SELECT count(*)::int FROM TEmpresas WHERE TEmpresas.RFC = $1 $$;

CREATE FUNCTION FE_AUTO_CargarEmpresas(RFC text, CodAccesoRem text) RETURNS SETOF TEmpresas LANGUAGE sql STABLE
AS $$ SELECT * FROM TEmpresas WHERE TEmpresas.RFC = $1 AND TEmpresas.CodAccesoRem = $2 ORDER BY NumEmpresa $$;

-- A sale ticket that is not invoiced yet.
CREATE FUNCTION FE_AUTO_CargarTicket(NumMov int, NumUsuario int, Internet int) RETURNS SETOF VTickets LANGUAGE sql STABLE
AS $$ SELECT * FROM VTickets WHERE VTickets.NumMov = $1 AND TipoMov = 2 AND NumFactura = 0 $$;

CREATE FUNCTION FE_BuscarFacturaE(NumFacturaE int, SerieE text) RETURNS SETOF VFacturas LANGUAGE sql STABLE
AS $$ SELECT * FROM VFacturas WHERE VFacturas.NumFacturaE = $1 AND VFacturas.SerieE = $2 $$;

CREATE FUNCTION FE_BuscarFacturaEArticulos(NumFactura int, NumSerie int) RETURNS SETOF TFacturasArticulos LANGUAGE sql STABLE
AS $$ SELECT * FROM TFacturasArticulos a WHERE a.NumFactura = $1 AND a.NumSerie = $2 $$;

CREATE FUNCTION FE_BuscarNotaCreditoE(NumNotaCreditoE int, SerieE text) RETURNS SETOF VNotasCredito LANGUAGE sql STABLE
AS $$ SELECT * FROM VNotasCredito WHERE VNotasCredito.NumNotaCreditoE = $1 AND VNotasCredito.SerieE = $2 $$;

CREATE FUNCTION FE_BuscarNotaCreditoEArticulos(NumNotaCredito int, NumSerieNC int) RETURNS SETOF TNotasCreditoArticulos LANGUAGE sql STABLE
AS $$ SELECT * FROM TNotasCreditoArticulos a WHERE a.NumNotaCredito = $1 AND a.NumSerieNC = $2 $$;

CREATE FUNCTION FE_CargarTransacciones(FechaInicial timestamp, FechaFinal timestamp, Operacion text)
RETURNS SETOF TTransaccionesFacturaElectronica LANGUAGE sql STABLE
AS $$ SELECT * FROM TTransaccionesFacturaElectronica t WHERE t.Fecha BETWEEN $1 AND $2 AND t.Operacion = $3 ORDER BY t.NumTransaccion $$;
