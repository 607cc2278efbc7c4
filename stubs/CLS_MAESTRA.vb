' Stand-in for the eBOOK catalog: the physical header table registered for a book name, read from
' the table ebook_catalogo that stubs/ebook.sql creates.
Imports MySqlConnector
Imports NASA.PROCNASA.GLOBAL

Namespace NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer
  Public Class CLS_MAESTRA
    Public Property ConnectionString As String

    Public Function GetHeaderTableName(ByVal bookName As String) As String
      Dim conexion = If(String.IsNullOrWhiteSpace(Me.ConnectionString), CONFIG.SystemConnectionString, Me.ConnectionString)
      Using cn As New MySqlConnection(conexion)
        cn.Open()
        Using cmd As New MySqlCommand("select TablaEncabezado from ebook_catalogo where Book = @book", cn)
          cmd.Parameters.AddWithValue("@book", bookName)
          Dim tabla = cmd.ExecuteScalar()
          If tabla Is Nothing OrElse IsDBNull(tabla) Then Return String.Empty
          Return CStr(tabla)
        End Using
      End Using
    End Function
  End Class
End Namespace
