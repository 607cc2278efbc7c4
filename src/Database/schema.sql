CREATE TABLE gMaestra (
  NUM_DOC INT NOT NULL PRIMARY KEY,
  AgrupacionId INT,
  Año INT,
  Mes INT,
  Cancelado BIT,
  CanceladoContabilizado BIT,
  ClaveNomina NVARCHAR(20),
  FechaFacturacion DATETIME,
  FechaGeneracionPoliza DATETIME,
  FechaPago DATETIME,
  FechaTimbrado DATETIME,
  FechaCambioEstatus DATETIME,
  Serie NVARCHAR(25),
  Folio NVARCHAR(40),
  IdPDF INT,
  Informacion NVARCHAR(1000),
  IsValid BIT,
  Moneda NVARCHAR(10),
  TipoDeCambio DECIMAL(18, 6),
  Origen NVARCHAR(50),
  Sucursal NVARCHAR(50),
  PeriodicidadPago NVARCHAR(20),
  PolizaGenerada BIT,
  RazonSocialEmisor NVARCHAR(250),
  RazonSocialReceptor NVARCHAR(250),
  RFCEmisor NVARCHAR(13),
  RFCReceptor NVARCHAR(13),
  TipoComprobante NVARCHAR(20),
  TipoNomina NVARCHAR(20),
  Subtotal DECIMAL(18, 2),
  Descuento DECIMAL(18, 2),
  Iva DECIMAL(18, 2),
  ISHPorcentaje DECIMAL(18, 6),
  ISHImporte DECIMAL(18, 2),
  Total DECIMAL(18, 2),
  MontoPago DECIMAL(18, 2),
  uuid NVARCHAR(50),
  AcuseCancelado TEXT,
  VersionCFDI NVARCHAR(10),
  FormaDePago NVARCHAR(50),
  MetodoDePago NVARCHAR(50),
  XML TEXT
);

CREATE TABLE gComprobanteENC (IdgMaestra INT NOT NULL, ReceptorUsoCFDI NVARCHAR(10));
CREATE TABLE gComprobanteSATENC (IdgMaestraSAT INT NOT NULL, ReceptorUsoCFDISAT NVARCHAR(10));
CREATE TABLE gTraslados (IdFactura INT NOT NULL, Impuesto NVARCHAR(10), Importe DECIMAL(18, 2));
CREATE TABLE gRetenciones (IdFactura INT NOT NULL, Impuesto NVARCHAR(10), Importe DECIMAL(18, 2));

CREATE TABLE dbconf_bloq (cve_bloq INT NOT NULL PRIMARY KEY, des_bloq NVARCHAR(50), Estatus NVARCHAR(1));
CREATE TABLE Aud_UserSerie (num_doc INT NOT NULL PRIMARY KEY, AsignadoAUsuario NVARCHAR(20), Serie NVARCHAR(25));
CREATE TABLE Aud_UserSucursal (num_doc INT NOT NULL PRIMARY KEY, AsignadoAUsuario NVARCHAR(20), Sucursal NVARCHAR(50));
