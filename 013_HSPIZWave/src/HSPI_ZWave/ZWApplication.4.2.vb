Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Zensys.ZWave

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

End Class
End Namespace
