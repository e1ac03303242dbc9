-- The data the tests run on. Series 1 and credit-note series 1 are only read; the tests issue under series 2.
INSERT INTO TSeriesFact VALUES (1, 'FAC ', 120, 'A', 'CFD', ''), (2, 'ESP', 7, 'B', 'CFD', '');
INSERT INTO TSeriesNC VALUES (1, 'NC', 'NC', 15), (2, 'NCE', 'D', 30);
INSERT INTO TEmpresas (NumEmpresa, RazonSocial, RFC, Siglas, Estado, email, CodAccesoRem) VALUES
 (1, 'Transportes del Norte SA de CV', 'TNO010101AB1', 'TNO', 19, 'pagos@tno.mx', encode(sha256('clave1'), 'base64')),
 (2, 'Fletes Rapidos SA', 'FRA020202CD2', 'FRA', 14, '', encode(sha256('clave2'), 'base64'));
INSERT INTO TUsuarios VALUES (5, 'Juan Perez');
INSERT INTO TProductos VALUES (1, '32011', 'MAGNA', 20.00), (2, '32012', 'PREMIUM', 22.00), (3, '34006', 'DIESEL', 21.50);
INSERT INTO TMovs (NumMov, TipoMov, Producto, Volumen, Precio, Monto, IEPS, Fecha, NumPosCarga, NumEmpresa, NumUsuario, CodigoTicket) VALUES
 (1, 2, 1, 10, 20.00, 200.00, 0.36, '2026-12-01 08:00', 1, 1, 5, 'T0001'),
 (2, 2, 1, 5, 20.00, 100.00, 0.36, '2026-12-01 09:00', 2, 0, 5, 'T0002'),
 (3, 2, 3, 20, 21.50, 430.00, 0.2988, '2026-12-02 10:00', 1, 1, 5, 'T0003'),
 (4, 2, 2, 10, 22.00, 220.00, 0.4392, '2026-12-03 11:00', 3, 1, 5, 'T0004'),
 (5, 2, 1, 8, 20.00, 160.00, 0.36, '2026-12-04 12:00', 1, 2, 5, 'T0005'),
 (6, 1, 1, 100, 18.00, 1800.00, 0, '2026-12-04 13:00', 0, 0, 0, '');
-- Invoice 100 is stamped and sent; invoice 101's CFD was refused.
INSERT INTO TFacturas (NumFactura, NumSerie, NumEmpresa, NumUsuario, Fecha_Emision, Monto, MontoPagado, Concepto, TipoPago, VerificadaCFD, NumFacturaE, SerieE) VALUES
 (100, 1, 1, 5, '2026-11-01 10:00', 500, 200, 'Consumo noviembre', 1, 1, 100, 'A'),
 (101, 1, 2, 5, '2026-11-02 09:00', 300, 0, 'Consumo', 3, 0, 0, '');
INSERT INTO TFacturasArticulos VALUES (100, 1, 25, 'MAGNA', 20, 500, 0.36, 9, 67.72);
INSERT INTO TFoliosFacturasElectronicas VALUES (100, 'A', '2026-11-01 10:30');
INSERT INTO TFacturasElectronicas VALUES (100, 'A', '00000000000000000001', '||A|100||', 'TNO010101AB1_A100.xml');
ALTER TABLE TTransaccionesFacturaElectronica DISABLE TRIGGER FacturacionElectronica;
INSERT INTO TTransaccionesFacturaElectronica (Operacion, Estado, Respuesta, Fecha, NumFactura, NumSerie, NumFacturaE, SerieE) VALUES
 ('GeneraCFD', 8, '01 CFD A100 generado', '2026-11-01 10:30', 100, 1, 100, 'A'),
 ('EnviarCFD', 8, '01 CFD enviado por correo', '2026-11-01 10:31', 100, 1, NULL, NULL),
 ('GeneraCFD', 3, '03 RFC del receptor invalido', '2026-11-02 09:30', 101, 1, NULL, NULL);
ALTER TABLE TTransaccionesFacturaElectronica ENABLE TRIGGER FacturacionElectronica;
