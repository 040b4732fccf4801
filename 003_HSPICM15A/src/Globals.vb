' Holds state shared by the plugin's classes: the HomeSeer host and callback handles, gEXEPath
' from which CM15A.Init copies its daemon files, and bShutDown, which ends the receive loop. It
' also holds HSDevices, which maps device references to the X10 codes that CallbackX10Event
' matches, and the queued sender oComm.
Imports System.IO
Imports HomeSeerAPI
Imports System.Timers
Imports HSPI_CM15A.Classes

Module Globals
#Region "Declarations"
    Public Instance As String = ""
    Public bShutDown As Boolean = False
    Public plugin As HSPI
    Public callback As IAppCallbackAPI
    Public hs As IHSApplication
    Public gEXEPath As String = Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
    Public ErrMessage As String = "Error in module: {0}"
    Public HSDevices As hsCollection = New hsCollection


    Public InterfaceVersion As Integer

    Public Const IFACE_NAME As String = "CM15A"
    Public Const INIFILE As String = "CM15A.ini"
    Public CurrentPage As Object

#End Region

    Public oComm As CommThread

    Public gInterfaceStatus As HomeSeerAPI.IPlugInAPI.strInterfaceStatus

End Module
