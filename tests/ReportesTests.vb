Imports System.Data
Imports GuardataVeltevikCore.DataLayer
Imports Xunit

Public Class ReportesTests

  ' Marzo: 1 cliente con IVA e IEPS trasladados, 2 proveedor con ISR e IVA retenidos; abril: 3
  ' cliente; mayo: 4 cliente.
  Private Function ConImpuestos() As CLS_gMaestraDAL
    Dim dal = NuevoDAL()
    Factura(1, "Clientes", "2026-03-02")
    Factura(2, "Proveedores", "2026-03-15")
    Factura(3, "Clientes", "2026-04-10")
    Factura(4, "Clientes", "2026-05-20")
    ' Transferred taxes per invoice: invoice 1 has 16+8=24, invoices 3 and 4 have 16 each.
    Ejecuta("insert into gTraslados (IdFactura, Impuesto, Importe) values (1, 'IVA', 16), (1, 'IEPS', 8), (3, 'IVA', 16), (4, 'IVA', 16)")
    ' Invoice 2's withheld taxes add up to 10+10.67=20.67.
    Ejecuta("insert into gRetenciones (IdFactura, Impuesto, Importe) values (2, 'ISR', 10), (2, 'IVA', 10.67)")
    Return dal
  End Function

  Private Function Columna(ByVal dt As DataTable, ByVal nombre As String) As Object()
    ' Values keep the row order, so each assertion also checks the order in which the report
    ' returns its rows.
    Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(nombre)).ToArray
  End Function

  <Fact>
  Public Sub GetFacturasAndImpuestosbyMesAño_DetalleDelMes()
    Dim dt = ConImpuestos().GetFacturasAndImpuestosbyMesAño(3, 2026)
    Assert.Equal({1, 2}, Columna(dt, "NUM_DOC").Select(Function(x) CInt(x)))
    ' Iva here is the gMaestra column, 16 per invoice, not a sum from gTraslados.
    Assert.Equal({16D, 16D}, Columna(dt, "Iva").Select(Function(x) CDec(x)))
  End Sub

  <Fact>
  Public Sub GetFacturasAndImpuestosbyMesAño3_3_DetalleDelMesConTrasladosYRetenciones()
    Dim dt = ConImpuestos().GetFacturasAndImpuestosbyMesAño3_3(3, 2026)
    Assert.Equal({1, 2}, Columna(dt, "NUM_DOC").Select(Function(x) CInt(x)))
    ' Invoice 2 has no gTraslados rows and gets 0 rather than a null value.
    Assert.Equal({24D, 0D}, Columna(dt, "Trasladados").Select(Function(x) CDec(x)))
    Assert.Equal({0D, 20.67D}, Columna(dt, "Retenidos").Select(Function(x) CDec(x)))
  End Sub

  <Fact>
  Public Sub GetFacturasAndImpuestosbyMesAñoSum_ResumenPorOrigen()
    Dim dt = ConImpuestos().GetFacturasAndImpuestosbyMesAñoSum(3, 2026)
    ' One row per origin; each March origin has exactly one invoice with a total of 116.
    Assert.Equal({"Clientes", "Proveedores"}, Columna(dt, "Origen").Select(Function(x) CStr(x)))
    Assert.Equal({1, 1}, Columna(dt, "Facturas").Select(Function(x) CInt(x)))
    Assert.Equal({116D, 116D}, Columna(dt, "Total").Select(Function(x) CDec(x)))
  End Sub

  <Fact>
  Public Sub GetFacturasAndImpuestosbyMesAñoSum3_3_ResumenPorOrigenConImpuestos()
    Dim dt = ConImpuestos().GetFacturasAndImpuestosbyMesAñoSum3_3(3, 2026)
    Assert.Equal({"Clientes", "Proveedores"}, Columna(dt, "Origen").Select(Function(x) CStr(x)))
    Assert.Equal({24D, 0D}, Columna(dt, "Trasladados").Select(Function(x) CDec(x)))
    Assert.Equal({0D, 20.67D}, Columna(dt, "Retenidos").Select(Function(x) CDec(x)))
  End Sub

  <Fact>
  Public Sub GetFacturasAndImpuestosbyMesAñoSumByRangeMonths_ResumenDelRango()
    Dim dt = ConImpuestos().GetFacturasAndImpuestosbyMesAñoSumByRangeMonths(3, 4, 2026)
    Assert.Equal({"Clientes", "Proveedores"}, Columna(dt, "Origen").Select(Function(x) CStr(x)))
    ' Clientes counts invoices 1 and 3 (116+116=232); invoice 4 from May falls outside the range.
    Assert.Equal({2, 1}, Columna(dt, "Facturas").Select(Function(x) CInt(x)))
    Assert.Equal({232D, 116D}, Columna(dt, "Total").Select(Function(x) CDec(x)))
  End Sub

  <Fact>
  Public Sub GetFacturasAndImpuestosbyRangeMesAño_DetalleDelRango()
    Dim dt = ConImpuestos().GetFacturasAndImpuestosbyRangeMesAño(3, 4, 2026)
    Assert.Equal({1, 2, 3}, Columna(dt, "NUM_DOC").Select(Function(x) CInt(x)))
    Assert.Equal({16D, 16D, 16D}, Columna(dt, "Iva").Select(Function(x) CDec(x)))
  End Sub

  <Fact>
  Public Sub GetFacturasAndImpuestosbyMesAñoSumByRangeMonths3_3_ResumenDelRangoConImpuestos()
    Dim dt = ConImpuestos().GetFacturasAndImpuestosbyMesAñoSumByRangeMonths3_3(3, 4, 2026)
    Assert.Equal({2, 1}, Columna(dt, "Facturas").Select(Function(x) CInt(x)))
    ' Clientes transfers add 24 from invoice 1 and 16 from invoice 3, giving 40.
    Assert.Equal({40D, 0D}, Columna(dt, "Trasladados").Select(Function(x) CDec(x)))
    Assert.Equal({0D, 20.67D}, Columna(dt, "Retenidos").Select(Function(x) CDec(x)))
  End Sub

  <Fact>
  Public Sub GetFacturasAndImpuestosbyRangeMesAño3_3_DetalleDelRangoConImpuestos()
    Dim dt = ConImpuestos().GetFacturasAndImpuestosbyRangeMesAño3_3(3, 4, 2026)
    Assert.Equal({1, 2, 3}, Columna(dt, "NUM_DOC").Select(Function(x) CInt(x)))
    ' Detail rows carry their own sums: 24, 0 for the provider, and 16.
    Assert.Equal({24D, 0D, 16D}, Columna(dt, "Trasladados").Select(Function(x) CDec(x)))
  End Sub

  <Fact>
  Public Sub Reportes3_3_LeenLasTablasQueNombraElCatalogo()
    Dim dal = ConImpuestos()
    ' Dropping first lets the test run again on a database where an earlier run left these tables.
    Ejecuta("drop table if exists FacturasOtras, TrasladosOtros, RetencionesOtras")
    Ejecuta("create table FacturasOtras as select * from gMaestra where NUM_DOC in (1, 3)")
    ' Copying only the IVA rows drops invoice 1's IEPS of 8, so its transfers fall from 24 to 16.
    Ejecuta("create table TrasladosOtros as select * from gTraslados where Impuesto = 'IVA'")
    Ejecuta("create table RetencionesOtras as select * from gRetenciones")
    Ejecuta("update ebook_catalogo set TablaEncabezado = 'FacturasOtras' where Book = 'gMaestra'")
    Ejecuta("update ebook_catalogo set TablaEncabezado = 'TrasladosOtros' where Book = 'gTraslados'")
    Ejecuta("update ebook_catalogo set TablaEncabezado = 'RetencionesOtras' where Book = 'gRetenciones'")
    Dim dt = dal.GetFacturasAndImpuestosbyRangeMesAño3_3(3, 4, 2026)
    Assert.Equal({1, 3}, Columna(dt, "NUM_DOC").Select(Function(x) CInt(x)))
    Assert.Equal({16D, 16D}, Columna(dt, "Trasladados").Select(Function(x) CDec(x)))
    ' FacturasOtras holds only Clientes invoices 1 and 3, so the range summary has a single row of
    ' 16+16=32.
    Assert.Equal({32D}, Columna(dal.GetFacturasAndImpuestosbyMesAñoSumByRangeMonths3_3(3, 4, 2026), "Trasladados").Select(Function(x) CDec(x)))
    Assert.Equal({16D}, Columna(dal.GetFacturasAndImpuestosbyMesAño3_3(3, 2026), "Trasladados").Select(Function(x) CDec(x)))
    Assert.Equal({16D}, Columna(dal.GetFacturasAndImpuestosbyMesAñoSum3_3(3, 2026), "Trasladados").Select(Function(x) CDec(x)))
  End Sub

  <Fact>
  Public Sub Reportes_FiltranPorOrigenYSinFilasOSinTablaDevuelvenNothing()
    Dim dal = ConImpuestos()
    ' Each lambda fixes the year at 2026 and gives the range reports the same start and end month,
    ' so all eight reports can be checked the same way.
    Dim reportes As New List(Of Func(Of Integer, String, DataTable)) From {
      Function(mes, origen) dal.GetFacturasAndImpuestosbyMesAño(mes, 2026, origen),
      Function(mes, origen) dal.GetFacturasAndImpuestosbyMesAño3_3(mes, 2026, origen),
      Function(mes, origen) dal.GetFacturasAndImpuestosbyMesAñoSum(mes, 2026, origen),
      Function(mes, origen) dal.GetFacturasAndImpuestosbyMesAñoSum3_3(mes, 2026, origen),
      Function(mes, origen) dal.GetFacturasAndImpuestosbyMesAñoSumByRangeMonths(mes, mes, 2026, origen),
      Function(mes, origen) dal.GetFacturasAndImpuestosbyMesAñoSumByRangeMonths3_3(mes, mes, 2026, origen),
      Function(mes, origen) dal.GetFacturasAndImpuestosbyRangeMesAño(mes, mes, 2026, origen),
      Function(mes, origen) dal.GetFacturasAndImpuestosbyRangeMesAño3_3(mes, mes, 2026, origen)}
    For Each reporte In reportes
      Assert.Equal({"Proveedores"}, Columna(reporte(3, "'Proveedores'"), "Origen").Select(Function(x) CStr(x)))
      ' April has no provider invoices, and every report then returns Nothing rather than an empty
      ' table.
      Assert.Null(reporte(4, "'Proveedores'"))
    Next
    Ejecuta("update ebook_catalogo set TablaEncabezado = '' where Book = 'gMaestra'")
    For Each reporte In reportes
      ' Without a gMaestra header table, every report returns Nothing even for a month that has
      ' data.
      Assert.Null(reporte(3, "'Clientes','Proveedores'"))
    Next
  End Sub

End Class
