Imports System.IO.Ports
Imports Scheduler
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports ZWaveLib
Imports Scheduler.clsScheduler
Imports HSCF
Imports HSCF.Serial
Imports HSCF.Communication


Namespace HSPI_ZWave
Partial Public Class HSPI
  Inherits HSCF.Communication.ScsServices.Service.ScsService
  Implements HomeSeerAPI.IPlugInAPI
  Private Sub ReturnTo(ByVal RT As CDReturnTo)
    ReturnMeTo = RT
  End Sub

End Class
End Namespace
