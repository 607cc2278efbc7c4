Imports System.Data
Imports GuardataVeltevikCore.DataLayer
Imports NASA.PROCNASA.GLOBAL

' Uso: Example INICIALES MES AÑO. Lists the headers of the month and its 3_3 tax summary.
Module Program
  ''' <summary>
  ''' The program exits with IndexOutOfRangeException when fewer than three arguments are given, and
  ''' CInt throws when the month or year is not numeric.
  ''' </summary>
  Sub Main(ByVal args As String())
    ' GMAESTRA_CONNECTION, when set, replaces the built-in local connection string; the tests use
    ' the same fallback, so both can run against one database.
    CONFIG.SystemConnectionString = If(Environment.GetEnvironmentVariable("GMAESTRA_CONNECTION"), "Server=127.0.0.1;Port=3307;Database=gmaestra;User ID=gmaestra;Password=gmaestra")
    ' The initials pick the user whose Aud_UserSerie and Aud_UserSucursal assignments can hide
    ' headers when those blocks are active in dbconf_bloq.
    gUsuario.Iniciales = args(0)
    Dim mes = CInt(args(1)), anio = CInt(args(2))
    Dim dal As New CLS_gMaestraDAL
    For Each info In dal.GetEntityObjectsbyMesAño(mes, anio, False, dal.FieldName, 0)
      Console.WriteLine("{0} {1} {2} {3} {4} {5}", info.Folio, info.Serie, info.uuid, info.Origen, info.Total, info.UsoCFDI)
    Next
    Dim resumen = dal.GetFacturasAndImpuestosbyMesAñoSum3_3(mes, anio)
    ' The summary is Nothing when the month has no matching invoices or no header table is
    ' registered, so its rows can't be read unchecked.
    If resumen IsNot Nothing Then
      For Each row As DataRow In resumen.Rows
        Console.WriteLine("{0}: {1} facturas, trasladados {2}, retenidos {3}, total {4}", row("Origen"), row("Facturas"), row("Trasladados"), row("Retenidos"), row("Total"))
      Next
    End If
  End Sub
End Module
