' Stand-in for the framework's global settings: the system connection string and the current user.
Namespace NASA.PROCNASA.[GLOBAL]
  Public Class CONFIG
    Public Shared Property SystemConnectionString As String
  End Class

  Public Class gUsuario
    Public Shared Property Iniciales As String
  End Class
End Namespace
