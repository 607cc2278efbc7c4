Imports GuardataVeltevikCore.DataLayer
Imports GuardataVeltevikCore.EntityObjects
Imports NASA.PROCNASA.DataAccess
Imports NASA.PROCNASA.GLOBAL
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Prueba
  ''' <summary>
  ''' Same fallback as the example program, so one exported variable configures both.
  ''' </summary>
  Public ReadOnly Conexion As String = If(Environment.GetEnvironmentVariable("GMAESTRA_CONNECTION"), "Server=127.0.0.1;Port=3307;Database=gmaestra;User ID=gmaestra;Password=gmaestra")

  ' Empties the tables of the jobs, registers each book under its own name again and builds the
  ' DAL as the program does, from CONFIG.SystemConnectionString.
  Public Function NuevoDAL() As CLS_gMaestraDAL
    CONFIG.SystemConnectionString = Conexion
    ' JPG matches the AsignadoAUsuario value in the rows that the series and branch tests insert.
    gUsuario.Iniciales = "JPG"
    ' Only rows are deleted. Tables and views that tests create stay, but the catalog reset below
    ' stops the DAL from reading them.
    For Each tabla In {"gMaestra", "gComprobanteENC", "gComprobanteSATENC", "gTraslados", "gRetenciones", "dbconf_bloq", "Aud_UserSerie", "Aud_UserSucursal"}
      Ejecuta("delete from " & tabla)
    Next
    Ejecuta("update ebook_catalogo set TablaEncabezado = Book")
    Return New CLS_gMaestraDAL
  End Function

  Public Sub Ejecuta(ByVal sql As String)
    SqlHelper.ExecuteNonQuery(sql, Conexion)
  End Sub

  Public Function UUID(ByVal numDoc As Integer) As String
    ' D8 left-pads the number with zeros to eight digits, so invoice 12 gets
    ' "00000012-AAAA-BBBB-CCCC-DDDDEEEEFFFF".
    Return String.Format("{0:D8}-AAAA-BBBB-CCCC-DDDDEEEEFFFF", numDoc)
  End Function

  Public Sub Factura(ByVal numDoc As Integer, ByVal origen As String, ByVal fecha As String, Optional ByVal serie As String = "A", Optional ByVal sucursal As String = "Centro")
    ' Amounts are fixed (Subtotal 100, Iva 16, Total 116) and Folio is "F" plus the number. Año is
    ' taken from the first four characters of fecha, so fecha must be given as yyyy-mm-dd.
    Ejecuta(String.Format("insert into gMaestra (NUM_DOC, Origen, FechaFacturacion, Año, Serie, Sucursal, uuid, Folio, Subtotal, Descuento, Iva, ISHImporte, Total, Cancelado, XML) " &
                          "values ({0}, '{1}', '{2}', {3}, '{4}', '{5}', '{6}', 'F{0}', 100, 0, 16, 0, 116, 0, '<cfdi id=""{0}""/>')",
                          numDoc, origen, fecha, Left(fecha, 4), serie, sucursal, UUID(numDoc)))
  End Sub

  Public Function IDs(ByVal lista As List(Of CLS_gMaestraInfo)) As Integer()
    ' Sorting the ids keeps the assertions independent of the order the DAL returns.
    Return lista.Select(Function(x) x.ID).OrderBy(Function(x) x).ToArray
  End Function
End Module
