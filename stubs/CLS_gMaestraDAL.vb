' Stand-in for the Guardata Core base class of the gMaestra DAL. Nothing of it is called.
Namespace NASA.CONSOFT.Satelites.Guardata.Core.DataLayer
  Public Class CLS_gMaestraDAL
  End Class
End Namespace
