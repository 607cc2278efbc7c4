' Stand-in for the framework's SQL helper: runs the DAL's SQL on MariaDB through MySqlConnector.
' The T-SQL batch "if <condition> select a; else select b;" is sent as one SELECT CASE statement.
Imports System.Data
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace NASA.PROCNASA.DataAccess
  Public Class SqlHelper
    Private Shared ReadOnly m_IfSelect As New Regex("^\s*if\s+(.+)\s+select\s+(\w+)\s*;\s*else\s+select\s+(\w+)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    Private Shared Function Comando(ByVal sql As String, ByVal cn As MySqlConnection, Optional ByVal commandTimeout As Integer = 30) As MySqlCommand
      cn.Open()
      Return New MySqlCommand(m_IfSelect.Replace(sql, "SELECT CASE WHEN $1 THEN $2 ELSE $3 END"), cn) With {.CommandTimeout = commandTimeout}
    End Function

    Public Shared Function ExecuteScalar(ByVal sql As String, ByVal connectionString As String) As Object
      Using cn As New MySqlConnection(connectionString), cmd = Comando(sql, cn)
        Return cmd.ExecuteScalar()
      End Using
    End Function

    Public Shared Function ExecuteDatatable(ByVal sql As String, ByVal connectionString As String, Optional ByVal commandTimeout As Integer = 30) As DataTable
      Using cn As New MySqlConnection(connectionString), cmd = Comando(sql, cn, commandTimeout), da As New MySqlDataAdapter(cmd)
        Dim dt As New DataTable
        da.Fill(dt)
        Return dt
      End Using
    End Function

    Public Shared Function ExecuteNonQuery(ByVal sql As String, ByVal connectionString As String) As Integer
      Using cn As New MySqlConnection(connectionString), cmd = Comando(sql, cn)
        Return cmd.ExecuteNonQuery()
      End Using
    End Function
  End Class
End Namespace
