-- Stand-in for the electronic-invoicing program that generates, stamps, sends and cancels each CFD.
-- The real program polls TTransaccionesFacturaElectronica; this one answers each transaction as it is
-- queued, from the rows of the document: GeneraCFD gets the document's electronic folio (its own number)
-- and series (its series' SerieBF), a file name and a date (TFoliosFacturasElectronicas,
-- TFacturasElectronicas) and Estado 8; CancelaCFD gets Estado 2; EnviarCFD is recorded as sent.
CREATE FUNCTION FacturacionElectronica() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    vRFC varchar;
    vMonto numeric;
BEGIN
    IF NEW.Operacion = 'GeneraCFD' THEN
        IF NEW.NumNotaCredito IS NULL THEN
            SELECT NEW.NumFactura, s.SerieBF, f.RFC, f.Monto INTO NEW.NumFacturaE, NEW.SerieE, vRFC, vMonto
            FROM VFacturas f JOIN TSeriesFact s ON s.NumSerie = f.NumSerie
            WHERE f.NumFactura = NEW.NumFactura AND f.NumSerie = NEW.NumSerie;
        ELSE
            SELECT NEW.NumNotaCredito, s.SerieBF, nc.RFC, nc.Monto INTO NEW.NumFacturaE, NEW.SerieE, vRFC, vMonto
            FROM VNotasCredito nc JOIN TSeriesNC s ON s.NumSerieNC = nc.NumSerieNC
            WHERE nc.NumNotaCredito = NEW.NumNotaCredito AND nc.NumSerieNC = NEW.NumSerieNC;
        END IF;
        INSERT INTO TFoliosFacturasElectronicas (NumFacturaE, SerieE) VALUES (NEW.NumFacturaE, NEW.SerieE);
        INSERT INTO TFacturasElectronicas (NumFacturaE, SerieE, noCertificado, CadenaOriginal, NombreArchivo)
        VALUES (NEW.NumFacturaE, NEW.SerieE, lpad(NEW.NumTransaccion::text, 20, '0'),
                concat_ws('|', '|', NEW.SerieE, NEW.NumFacturaE, to_char(localtimestamp, 'YYYY-MM-DD"T"HH24:MI:SS'), vRFC, vMonto, '|'),
                vRFC || '_' || NEW.SerieE || NEW.NumFacturaE || '.xml');
        UPDATE TFacturas SET NumFacturaE = NEW.NumFacturaE, SerieE = NEW.SerieE, VerificadaCFD = 1
        WHERE NEW.NumNotaCredito IS NULL AND NumFactura = NEW.NumFactura AND NumSerie = NEW.NumSerie;
        UPDATE TNotasCredito SET NumNotaCreditoE = NEW.NumFacturaE, SerieE = NEW.SerieE, VerificadaCFD = 1
        WHERE NumNotaCredito = NEW.NumNotaCredito AND NumSerieNC = NEW.NumSerieNC;
        NEW.Estado := 8;
        NEW.Respuesta := '01 CFD ' || NEW.SerieE || NEW.NumFacturaE || ' generado';
    ELSIF NEW.Operacion = 'CancelaCFD' THEN
        SELECT NumNotaCreditoE, SerieE INTO NEW.NumFacturaE, NEW.SerieE
        FROM TNotasCredito WHERE NumNotaCredito = NEW.NumNotaCredito AND NumSerieNC = NEW.NumSerieNC;
        NEW.Estado := 2;
        NEW.Respuesta := '01 CFD ' || NEW.SerieE || NEW.NumFacturaE || ' cancelado';
    ELSIF NEW.Operacion = 'EnviarCFD' THEN
        NEW.Estado := 8;
        NEW.Respuesta := '01 CFD enviado por correo';
    END IF;
    RETURN NEW;
END $$;

CREATE TRIGGER FacturacionElectronica BEFORE INSERT ON TTransaccionesFacturaElectronica
FOR EACH ROW EXECUTE FUNCTION FacturacionElectronica();
