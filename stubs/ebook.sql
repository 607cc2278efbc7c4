-- Stand-in for the eBOOK catalog, where each book names its physical header table, and for SQL
-- Server's getdate() on MariaDB.
CREATE TABLE ebook_catalogo (Book NVARCHAR(100) NOT NULL PRIMARY KEY, TablaEncabezado NVARCHAR(128) NOT NULL);
INSERT INTO ebook_catalogo (Book, TablaEncabezado) VALUES
  ('gMaestra', 'gMaestra'), ('gComprobanteENC', 'gComprobanteENC'), ('gComprobanteSATENC', 'gComprobanteSATENC'),
  ('gTraslados', 'gTraslados'), ('gRetenciones', 'gRetenciones');
CREATE FUNCTION getdate() RETURNS DATETIME RETURN NOW();
