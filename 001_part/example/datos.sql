-- Sample data for the example: a company, a series, the fuels and two tickets.
INSERT INTO TSeriesFact VALUES (1, 'GAS', 1, 'G', 'CFD', '');
INSERT INTO TEmpresas (NumEmpresa, RazonSocial, RFC, Siglas, Estado, email, CodAccesoRem) VALUES
 (1, 'Autotransportes del Bajio SA de CV', 'ABA990101XY1', 'ABA', 11, 'facturas@aba.mx', encode(sha256('bajio'), 'base64'));
INSERT INTO TUsuarios VALUES (1, 'Maria Lopez');
INSERT INTO TProductos VALUES (1, '32011', 'MAGNA', 23.50), (2, '32012', 'PREMIUM', 25.20), (3, '34006', 'DIESEL', 24.90);
INSERT INTO TMovs (NumMov, TipoMov, Producto, Volumen, Precio, Monto, IEPS, Fecha, NumPosCarga, NumEmpresa, NumUsuario, CodigoTicket) VALUES
 (1, 2, 3, 120, 24.90, 2988.00, 0.2988, localtimestamp, 4, 1, 1, 'E0001'),
 (2, 2, 1, 40, 23.50, 940.00, 0.36, localtimestamp, 2, 1, 1, 'E0002');
