-- The invoicing database's tables, with the columns that the library and its procedures read.
CREATE TABLE TSeriesFact (
    NumSerie int PRIMARY KEY, Descripcion varchar(20) NOT NULL DEFAULT '', NumFacturaSerie int NOT NULL DEFAULT 1,
    SerieBF varchar(10) NOT NULL DEFAULT '', MetodoFacturacionE varchar(20) NOT NULL DEFAULT '', Opciones varchar(50) NOT NULL DEFAULT '');

CREATE TABLE TSeriesNC (
    NumSerieNC int PRIMARY KEY, Descripcion varchar(20) NOT NULL DEFAULT '', SerieBF varchar(10) NOT NULL DEFAULT '',
    NumNCSerie int NOT NULL DEFAULT 1);

CREATE TABLE TEstados (Estado int PRIMARY KEY, Descripcion varchar(40) NOT NULL);

CREATE TABLE TTPago (TipoPago int PRIMARY KEY, Descripcion varchar(40) NOT NULL);

CREATE TABLE TImpuestos (
    TipoImpuesto int PRIMARY KEY, Descripcion varchar(20) NOT NULL, TipoAplicacionImpuesto int NOT NULL, Tasa numeric NOT NULL);

CREATE TABLE TEmpresas (
    NumEmpresa int PRIMARY KEY, RazonSocial varchar(120) NOT NULL, RFC varchar(13) NOT NULL, Siglas varchar(20) NOT NULL DEFAULT '',
    Direccion varchar(120) NOT NULL DEFAULT '', Colonia varchar(60) NOT NULL DEFAULT '', Ciudad varchar(60) NOT NULL DEFAULT '',
    Estado int REFERENCES TEstados, CodigoPostal varchar(5) NOT NULL DEFAULT '', email varchar(120) NOT NULL DEFAULT '',
    CodAccesoRem varchar(44) NOT NULL DEFAULT '');

CREATE TABLE TBitacora (
    NumBitacora serial PRIMARY KEY, NumUsuario int NOT NULL, NumEmpresa int NOT NULL, Descripcion varchar(200) NOT NULL,
    Fecha timestamp NOT NULL DEFAULT localtimestamp);

CREATE TABLE TUsuarios (NumUsuario int PRIMARY KEY, Nombre varchar(60) NOT NULL);

CREATE TABLE TProductos (Producto int PRIMARY KEY, Codigo varchar(20) NOT NULL, Descripcion varchar(60) NOT NULL, PrecioFact numeric NOT NULL);

-- Movements; TipoMov 2 is a sale at a pump (NumPosCarga), a ticket until NumFactura is set.
CREATE TABLE TMovs (
    NumMov int PRIMARY KEY, TipoMov int NOT NULL, Producto int NOT NULL REFERENCES TProductos, Descripcion varchar(60) NOT NULL DEFAULT '',
    Volumen numeric NOT NULL, Precio numeric NOT NULL, Monto numeric NOT NULL, IEPS numeric NOT NULL DEFAULT 0,
    Fecha timestamp NOT NULL, NumPosCarga int NOT NULL DEFAULT 0, NumEmpresa int NOT NULL DEFAULT 0,
    NumUsuario int NOT NULL DEFAULT 0, CodigoTicket varchar(20) NOT NULL DEFAULT '',
    NumFactura int NOT NULL DEFAULT 0, NumSerie int NOT NULL DEFAULT 0);

CREATE TABLE TFacturas (
    NumFactura int NOT NULL, NumSerie int NOT NULL REFERENCES TSeriesFact, NumEmpresa int NOT NULL REFERENCES TEmpresas,
    NumUsuario int NOT NULL, Fecha_Emision timestamp NOT NULL DEFAULT localtimestamp, Fecha_Real timestamp NOT NULL DEFAULT localtimestamp,
    Fecha_Pago timestamp, Monto numeric NOT NULL, MontoPagado numeric NOT NULL DEFAULT 0, MontoGeneradoNC numeric NOT NULL DEFAULT 0,
    Cancelada int NOT NULL DEFAULT 0, Concepto text NOT NULL DEFAULT '', TipoFactura int NOT NULL DEFAULT 1,
    TipoPago int REFERENCES TTPago, NumCtaPago varchar(30) NOT NULL DEFAULT '', InfoAdicional text NOT NULL DEFAULT '',
    IVA int NOT NULL DEFAULT 16, SerieElectronica int NOT NULL DEFAULT 1, VerificadaCFD int NOT NULL DEFAULT 0,
    NumFacturaE int NOT NULL DEFAULT 0, SerieE varchar(10) NOT NULL DEFAULT '',
    PRIMARY KEY (NumFactura, NumSerie));

CREATE TABLE TFacturasArticulos (
    NumFactura int NOT NULL, NumSerie int NOT NULL, Volumen numeric NOT NULL, Descripcion varchar(200) NOT NULL, Precio numeric NOT NULL,
    Monto numeric NOT NULL, IEPS numeric NOT NULL DEFAULT 0, TotalIEPS numeric NOT NULL DEFAULT 0, TotalIVA numeric NOT NULL DEFAULT 0,
    FOREIGN KEY (NumFactura, NumSerie) REFERENCES TFacturas);

CREATE TABLE TFacturasImpuestos (
    NumFactura int NOT NULL, NumSerie int NOT NULL, TipoImpuesto int NOT NULL REFERENCES TImpuestos, TipoAplicacionImpuesto int NOT NULL,
    Tasa numeric NOT NULL, TotalImpuesto numeric NOT NULL, FOREIGN KEY (NumFactura, NumSerie) REFERENCES TFacturas);

CREATE TABLE TNotasCredito (
    NumNotaCredito int NOT NULL, NumSerieNC int NOT NULL REFERENCES TSeriesNC, NumNotaCreditoE int NOT NULL DEFAULT 0,
    SerieE varchar(10) NOT NULL DEFAULT '', NumEmpresa int NOT NULL REFERENCES TEmpresas, NumUsuario int NOT NULL,
    NumFacturaPadre int NOT NULL, NumSeriePadre int NOT NULL, NumFacturaAplicada int NOT NULL DEFAULT 0, NumSerieAplicada int NOT NULL DEFAULT 0,
    Concepto varchar(200) NOT NULL DEFAULT '', InfoAdicional text NOT NULL DEFAULT '', Monto numeric NOT NULL, Porcentaje numeric NOT NULL DEFAULT 0,
    IVA int NOT NULL DEFAULT 16, TipoPago int REFERENCES TTPago, Aplicada int NOT NULL DEFAULT 0, Cancelada int NOT NULL DEFAULT 0,
    VerificadaCFD int NOT NULL DEFAULT 0, Fecha_Emision timestamp NOT NULL DEFAULT localtimestamp,
    Fecha_Real timestamp NOT NULL DEFAULT localtimestamp, Fecha_Aplicacion timestamp, Fecha_Cancelacion timestamp,
    Fecha_Cancelacion_Aplicacion timestamp, PRIMARY KEY (NumNotaCredito, NumSerieNC));

CREATE TABLE TNotasCreditoArticulos (
    NumNotaCredito int NOT NULL, NumSerieNC int NOT NULL, Volumen numeric NOT NULL, Descripcion varchar(200) NOT NULL, Precio numeric NOT NULL,
    Monto numeric NOT NULL, IEPS numeric NOT NULL DEFAULT 0, TotalIEPS numeric NOT NULL DEFAULT 0, TotalIVA numeric NOT NULL DEFAULT 0,
    FOREIGN KEY (NumNotaCredito, NumSerieNC) REFERENCES TNotasCredito);

-- The work queue of the electronic-invoicing program: GeneraCFD, EnviarCFD, CancelaCFD of an invoice
-- (NumFactura, NumSerie) or of a credit note (NumNotaCredito, NumSerieNC).
CREATE TABLE TTransaccionesFacturaElectronica (
    NumTransaccion serial PRIMARY KEY, Operacion varchar(20) NOT NULL, Estado int NOT NULL DEFAULT 0, Respuesta text NOT NULL DEFAULT '',
    Fecha timestamp NOT NULL DEFAULT localtimestamp, NumFactura int, NumSerie int, NumNotaCredito int, NumSerieNC int,
    NumFacturaE int, SerieE varchar(10));

-- Electronic folios issued, and the stamped documents with their file names.
CREATE TABLE TFoliosFacturasElectronicas (
    NumFacturaE int NOT NULL, SerieE varchar(10) NOT NULL, Fecha timestamp NOT NULL DEFAULT localtimestamp, PRIMARY KEY (NumFacturaE, SerieE));

CREATE TABLE TFacturasElectronicas (
    NumFacturaE int NOT NULL, SerieE varchar(10) NOT NULL, noCertificado varchar(20) NOT NULL DEFAULT '',
    CadenaOriginal text NOT NULL DEFAULT '', NombreArchivo varchar(200) NOT NULL DEFAULT '',
    FOREIGN KEY (NumFacturaE, SerieE) REFERENCES TFoliosFacturasElectronicas);

INSERT INTO TEstados (Estado, Descripcion) VALUES
 (1, 'AGUASCALIENTES'), (2, 'BAJA CALIFORNIA'), (3, 'BAJA CALIFORNIA SUR'), (4, 'CAMPECHE'), (5, 'COAHUILA'), (6, 'COLIMA'),
 (7, 'CHIAPAS'), (8, 'CHIHUAHUA'), (9, 'CIUDAD DE MEXICO'), (10, 'DURANGO'), (11, 'GUANAJUATO'), (12, 'GUERRERO'), (13, 'HIDALGO'),
 (14, 'JALISCO'), (15, 'MEXICO'), (16, 'MICHOACAN'), (17, 'MORELOS'), (18, 'NAYARIT'), (19, 'NUEVO LEON'), (20, 'OAXACA'),
 (21, 'PUEBLA'), (22, 'QUERETARO'), (23, 'QUINTANA ROO'), (24, 'SAN LUIS POTOSI'), (25, 'SINALOA'), (26, 'SONORA'),
 (27, 'TABASCO'), (28, 'TAMAULIPAS'), (29, 'TLAXCALA'), (30, 'VERACRUZ'), (31, 'YUCATAN'), (32, 'ZACATECAS');

INSERT INTO TTPago (TipoPago, Descripcion) VALUES
 (1, 'Efectivo'), (2, 'Cheque'), (3, 'Transferencia'), (4, 'Tarjeta de Credito'), (5, 'Tarjeta de Debito'), (6, 'No Identificado');

-- TipoAplicacionImpuesto: 1 traslado, 2 retencion.
INSERT INTO TImpuestos (TipoImpuesto, Descripcion, TipoAplicacionImpuesto, Tasa) VALUES
 (1, 'IVA', 1, 16), (2, 'IEPS', 1, 0), (3, 'IVA RETENIDO', 2, 10.6667), (4, 'ISR RETENIDO', 2, 10);
