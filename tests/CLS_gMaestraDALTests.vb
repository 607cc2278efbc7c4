Imports GuardataVeltevikCore.EntityObjects
Imports NASA.PROCNASA.DataAccess
Imports NASA.PROCNASA.GLOBAL
Imports Xunit

''' <summary>
''' Every test starts with NuevoDAL, which empties the shared tables, so the tests depend on running
''' one at a time.
''' </summary>
Public Class CLS_gMaestraDALTests

  <Fact>
  Public Sub GetEntityObjectsbyMesAño_DevuelveLosEncabezadosDelMes()
    Dim dal = NuevoDAL()
    ' Invoices 4 and 5 fall in April 2026 and March 2025, so only the first three belong to March
    ' 2026; invoice 3, on the 31st, shows that the last day of the month counts.
    Factura(1, "Clientes", "2026-03-02")
    Factura(2, "Proveedores", "2026-03-15")
    Factura(3, "Recibos de Nómina", "2026-03-31")
    Factura(4, "Clientes", "2026-04-01")
    Factura(5, "Clientes", "2025-03-10")
    Ejecuta("insert into gComprobanteENC (IdgMaestra, ReceptorUsoCFDI) values (1, 'G03')")
    ' With False as the third argument, XML is left Nothing. With 0 as the fifth, UsoCFDI comes
    ' from gComprobanteENC, and only invoice 1 has a row there.
    Dim lista = dal.GetEntityObjectsbyMesAño(3, 2026, False, dal.FieldName, 0)
    Assert.Equal({1, 2, 3}, IDs(lista))
    Dim cliente = lista.Single(Function(x) x.ID = 1)
    Assert.Equal("F1", cliente.Folio)
    ' 116 is the fixed Total that Factura writes for every invoice.
    Assert.Equal(116.0, cliente.Total)
    Assert.Equal("G03", cliente.UsoCFDI)
    Assert.Null(cliente.XML)
  End Sub

  <Fact>
  Public Sub GetEntityObjectsbyRangeMonths_IncluyeAmbosExtremos()
    Dim dal = NuevoDAL()
    ' The dates sit one day on each side of March and April, so ids 2 and 3 prove that both
    ' boundary days are included and the neighbouring days are not.
    Factura(1, "Clientes", "2026-02-28")
    Factura(2, "Clientes", "2026-03-01")
    Factura(3, "Proveedores", "2026-04-30")
    Factura(4, "Clientes", "2026-05-01")
    Assert.Equal({2, 3}, IDs(dal.GetEntityObjectsbyRangeMonths(3, 4, 2026, False, dal.FieldName, 0)))
  End Sub

  <Fact>
  Public Sub GetEntityObjects_OpcionalesAusentesConservanSuValorYObligatoriasFaltantesFallan()
    Dim dal = NuevoDAL()
    Factura(1, "Clientes", "2026-03-02")
    Ejecuta("update gMaestra set Cancelado = 1, FechaCambioEstatus = '2026-03-05'")
    ' Reading gMaestra directly lets the test choose which columns reach GetEntityObjects.
    Dim dt = SqlHelper.ExecuteDatatable("select * from gMaestra", Conexion)
    dt.Columns.Remove("XML")
    ' XML has been removed, and UsoCFDI is not a gMaestra column, so both come back as Nothing
    ' without an error; the stored Cancelado and FechaCambioEstatus are still mapped.
    Dim info = dal.GetEntityObjects(dt.Rows(0), dal.FieldName)
    Assert.Equal(UUID(1), info.uuid)
    Assert.True(info.Cancelado)
    Assert.Equal(#3/5/2026#, info.FechaCambioEstatus)
    Assert.Null(info.XML)
    Assert.Null(info.UsoCFDI)
    ' Folio is required, so its absence makes the mapping throw.
    dt.Columns.Remove("Folio")
    Assert.Throws(Of Exception)(Function() dal.GetEntityObjects(dt.Rows(0), dal.FieldName))
  End Sub

  <Fact>
  Public Sub GetGenericXML_QuitaSoloUnSufijoNumerico()
    Dim dal = NuevoDAL()
    Factura(1, "Clientes", "2026-03-02")
    ' The numeric suffix "-12" is stripped before the lookup, giving invoice 1. "-X" is kept,
    ' nothing matches, and the result is "", not Nothing.
    Assert.Equal("<cfdi id=""1""/>", dal.GetGenericXML(UUID(1) & "-12"))
    Assert.Equal("", dal.GetGenericXML(UUID(1) & "-X"))
  End Sub

  <Fact>
  Public Sub GetXML_PorNumDoc()
    Dim dal = NuevoDAL()
    Factura(1, "Clientes", "2026-03-02")
    Factura(2, "Clientes", "2026-03-02")
    Assert.Equal("<cfdi id=""2""/>", dal.GetXML(2))
    ' A NUM_DOC that does not exist gives "", while a missing header table gives Nothing.
    Assert.Equal("", dal.GetXML(3))
  End Sub

  <Fact>
  Public Sub CancelOnSatellite_MarcaCadaUUIDConElPrefijoYFechaSoloLaPrimeraVez()
    Dim dal = NuevoDAL()
    Factura(1, "Clientes", "2026-03-02")
    Factura(2, "Clientes", "2026-03-02")
    Factura(3, "Clientes", "2026-03-02")
    ' Invoice 2 gets UUID(1) plus a numeric suffix, so cancelling UUID(1) reaches it too, while
    ' invoice 3 keeps its own uuid and stays untouched.
    Ejecuta(String.Format("update gMaestra set uuid = '{0}-2' where NUM_DOC = 2", UUID(1)))
    Dim info As New CLS_gMaestraInfo With {.uuid = UUID(1), .Cancelado = True, .Informacion = "Cancelada ante el SAT"}
    Assert.True(dal.CancelOnSatellite(info, dal.FieldName))
    Dim sql = "select Cancelado, Informacion, FechaCambioEstatus from gMaestra order by NUM_DOC"
    Dim filas = SqlHelper.ExecuteDatatable(sql, Conexion).Rows
    Assert.Equal({True, True, False}, {CBool(filas(0)(0)), CBool(filas(1)(0)), CBool(filas(2)(0))})
    Assert.Equal("Cancelada ante el SAT", CStr(filas(1)("Informacion")))
    ' The change date is set close to the current time, so the database and test clocks must agree
    ' within five minutes.
    Assert.True(Math.Abs((CDate(filas(0)("FechaCambioEstatus")) - Now).TotalMinutes) < 5)
    Assert.True(IsDBNull(filas(2)("FechaCambioEstatus")))

    ' With an old date already stored, undoing the cancellation changes Cancelado but keeps that
    ' date.
    Ejecuta("update gMaestra set FechaCambioEstatus = '2020-01-01' where NUM_DOC = 1")
    info.Cancelado = False
    dal.CancelOnSatellite(info, dal.FieldName)
    filas = SqlHelper.ExecuteDatatable(sql, Conexion).Rows
    Assert.False(CBool(filas(0)("Cancelado")))
    Assert.Equal(#1/1/2020#, CDate(filas(0)("FechaCambioEstatus")))

    ' With the global connection string cleared, the call can only succeed through the instance's
    ' own ConnectionString.
    CONFIG.SystemConnectionString = Nothing
    Dim propio As New CLS_gMaestraDAL With {.ConnectionString = Conexion}
    info.Cancelado = True
    Assert.True(propio.CancelOnSatellite(info, propio.FieldName))
    Assert.True(CBool(SqlHelper.ExecuteScalar("select Cancelado from gMaestra where NUM_DOC = 1", Conexion)))
  End Sub

  <Fact>
  Public Sub SeriesDelUsuario_RestringenClientesYRecibosSoloConElBloqueActivo()
    Dim dal = NuevoDAL()
    Factura(1, "Clientes", "2026-03-02", "A")
    Factura(2, "Clientes", "2026-03-02", "B")
    Factura(3, "Recibos de Nómina", "2026-03-02", "B")
    Factura(4, "Proveedores", "2026-03-02", "B")
    ' JPG has serie A only; serie B belongs to another user.
    Ejecuta("insert into Aud_UserSerie (num_doc, AsignadoAUsuario, Serie) values (1, 'JPG', 'A'), (2, 'OTRO', 'B')")
    Ejecuta("insert into dbconf_bloq (cve_bloq, des_bloq, Estatus) values (1, 'aud_userserie', 'I')")
    ' While the aud_userserie block has status 'I', no serie filter applies.
    Assert.Equal({1, 2, 3, 4}, IDs(dal.GetEntityObjectsbyMesAño(3, 2026, False, dal.FieldName, 0)))
    Ejecuta("update dbconf_bloq set Estatus = 'A'")
    ' Once the block is 'A', invoices 2 and 3 (Clientes and Recibos de Nómina, serie B) disappear;
    ' invoice 4, Proveedores, is not filtered by serie.
    Assert.Equal({1, 4}, IDs(dal.GetEntityObjectsbyMesAño(3, 2026, False, dal.FieldName, 0)))
    Assert.Equal({1, 4}, IDs(dal.GetEntityObjectsbyRangeMonths(3, 3, 2026, False, dal.FieldName, 0)))
  End Sub

  <Fact>
  Public Sub SucursalesDelUsuario_RestringenProveedoresSalvoConFolioSAT()
    Dim dal = NuevoDAL()
    Factura(1, "Proveedores", "2026-03-02", "A", "Centro")
    Factura(2, "Proveedores", "2026-03-02", "A", "Norte")
    Factura(3, "Clientes", "2026-03-02", "A", "Norte")
    Ejecuta("insert into Aud_UserSucursal (num_doc, AsignadoAUsuario, Sucursal) values (1, 'JPG', 'Centro')")
    Ejecuta("insert into dbconf_bloq (cve_bloq, des_bloq, Estatus) values (2, 'aud_usersucursal', 'A')")
    ' Branch assignments hide Proveedores invoice 2 from branch Norte, but Clientes invoice 3 from
    ' Norte stays.
    Assert.Equal({1, 3}, IDs(dal.GetEntityObjectsbyMesAño(3, 2026, False, dal.FieldName, 0)))
    Assert.Equal({1, 3}, IDs(dal.GetEntityObjectsbyRangeMonths(3, 3, 2026, False, dal.FieldName, 0)))
    Ejecuta("create or replace view gMaestraSAT as select *, Folio as FolioSAT from gMaestra")
    ' The view adds a FolioSAT column, and pointing the catalog at it lets the DAL read that
    ' column through FieldName.Folio.
    Ejecuta("update ebook_catalogo set TablaEncabezado = 'gMaestraSAT' where Book = 'gMaestra'")
    dal.FieldName.Folio = "FolioSAT"
    ' With Folio mapped to FolioSAT, the branch restriction no longer removes invoice 2.
    Assert.Equal({1, 2, 3}, IDs(dal.GetEntityObjectsbyMesAño(3, 2026, False, dal.FieldName, 0)))
    Assert.Equal({1, 2, 3}, IDs(dal.GetEntityObjectsbyRangeMonths(3, 3, 2026, False, dal.FieldName, 0)))
  End Sub

  <Fact>
  Public Sub Origen_SoloTomaLosNombresEntreComillas()
    Dim dal = NuevoDAL()
    Factura(1, "Clientes", "2026-03-02")
    Factura(2, "Proveedores", "2026-03-02")
    Factura(3, "Recibos de Nómina", "2026-03-02")
    ' The origin filter takes SQL-quoted names separated by commas.
    Assert.Equal({2}, IDs(dal.GetEntityObjectsbyMesAño(3, 2026, False, dal.FieldName, 0, "'Proveedores'")))
    Assert.Equal({1, 3}, IDs(dal.GetEntityObjectsbyRangeMonths(3, 3, 2026, False, dal.FieldName, 0, "'Clientes', 'Recibos de Nómina'")))
    ' An unquoted name gives an empty list rather than an exception.
    Assert.Empty(dal.GetEntityObjectsbyMesAño(3, 2026, False, dal.FieldName, 0, "Clientes"))
  End Sub

  <Fact>
  Public Sub IncludeXMLYCurrentSatellite_EligenElXMLYLaTablaDeUsoCFDI()
    Dim dal = NuevoDAL()
    Factura(1, "Clientes", "2026-03-02")
    Ejecuta("insert into gComprobanteENC (IdgMaestra, ReceptorUsoCFDI) values (1, 'G03')")
    Ejecuta("insert into gComprobanteSATENC (IdgMaestraSAT, ReceptorUsoCFDISAT) values (1, 'P01')")
    ' Passing True and 1 fills XML and takes UsoCFDI from gComprobanteSATENC (P01) instead of
    ' gComprobanteENC (G03).
    Dim sat = dal.GetEntityObjectsbyMesAño(3, 2026, True, dal.FieldName, 1).Single
    Assert.Equal("P01", sat.UsoCFDI)
    Assert.Equal("<cfdi id=""1""/>", sat.XML)
    sat = dal.GetEntityObjectsbyRangeMonths(3, 3, 2026, True, dal.FieldName, 1).Single
    Assert.Equal("P01", sat.UsoCFDI)
    Assert.Equal("<cfdi id=""1""/>", sat.XML)
    ' With 2 as the fifth argument, UsoCFDI comes from gComprobanteENC again.
    Assert.Equal("G03", dal.GetEntityObjectsbyRangeMonths(3, 3, 2026, False, dal.FieldName, 2).Single.UsoCFDI)
  End Sub

  <Fact>
  Public Sub SinTablaDeEncabezado_ListasVaciasNothingYCancelOnSatelliteFalla()
    Dim dal = NuevoDAL()
    Factura(1, "Clientes", "2026-03-02")
    ' An empty TablaEncabezado means the book has no header table registered.
    Ejecuta("update ebook_catalogo set TablaEncabezado = '' where Book = 'gMaestra'")
    Assert.Empty(dal.GetEntityObjectsbyMesAño(3, 2026, False, dal.FieldName, 0))
    Assert.Empty(dal.GetEntityObjectsbyRangeMonths(3, 3, 2026, False, dal.FieldName, 0))
    Assert.Null(dal.GetXML(1))
    Assert.Null(dal.GetGenericXML(UUID(1)))
    Dim ex = Assert.Throws(Of Exception)(Function() dal.CancelOnSatellite(New CLS_gMaestraInfo With {.uuid = UUID(1)}, dal.FieldName))
    ' The exception message names the book whose table is missing.
    Assert.Contains("gMaestra", ex.Message)
  End Sub

End Class
