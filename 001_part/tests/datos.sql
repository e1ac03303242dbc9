-- The data the tests run on.
INSERT INTO TSeriesFact VALUES (1, 'FAC ', 120, 'A', 'CFD', ''), (2, 'ESP', 7, 'B', 'CFD', '');
INSERT INTO TSeriesNC VALUES (1, 'NC', 'NC', 15);
INSERT INTO TEmpresas (NumEmpresa, RazonSocial, RFC, Siglas, Estado, email, CodAccesoRem) VALUES
 (1, 'Transportes del Norte SA de CV', 'TNO010101AB1', 'TNO', 19, 'pagos@tno.mx', 'clave1'),
 (2, 'Fletes Rapidos SA', 'FRA020202CD2', 'FRA', 14, '', 'clave2');
INSERT INTO TUsuarios VALUES (5, 'Juan Perez');
INSERT INTO TProductos VALUES (1, '32011', 'MAGNA', 20.00), (2, '32012', 'PREMIUM', 22.00), (3, '34006', 'DIESEL', 21.50);
INSERT INTO TMovs (NumMov, TipoMov, Producto, Volumen, Precio, Monto, IEPS, Fecha, NumPosCarga, NumEmpresa, NumUsuario, CodigoTicket) VALUES
 (1, 2, 1, 10, 20.00, 200.00, 0.36, '2026-12-01 08:00', 1, 1, 5, 'T0001'),
 (2, 2, 1, 5, 20.00, 100.00, 0.36, '2026-12-01 09:00', 2, 0, 5, 'T0002'),
 (3, 2, 3, 20, 21.50, 430.00, 0.2988, '2026-12-02 10:00', 1, 1, 5, 'T0003'),
 (4, 2, 2, 10, 22.00, 220.00, 0.4392, '2026-12-03 11:00', 3, 1, 5, 'T0004'),
 (5, 2, 1, 8, 20.00, 160.00, 0.36, '2026-12-04 12:00', 1, 2, 5, 'T0005'),
 (6, 1, 1, 100, 18.00, 1800.00, 0, '2026-12-04 13:00', 0, 0, 0, '');
