Imports System.IO.Ports
Imports Scheduler
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports HSCF
Imports HSCF.Communication


Namespace HSPI_ZWave
Partial Public Class HSPI
  Inherits HSCF.Communication.ScsServices.Service.ScsService
  Implements HomeSeerAPI.IPlugInAPI
  ''' <summary>
  ''' Each call replaces the stored ReturnMeTo with RT, so only the latest CDReturnTo is kept; RT is
  ''' not checked first.
  ''' </summary>
  Private Sub ReturnTo(ByVal RT As CDReturnTo)
    ReturnMeTo = RT
  End Sub

End Class
End Namespace
