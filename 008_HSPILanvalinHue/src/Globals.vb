''' <summary>
''' Shared state the whole plug-in reads: its instance name, shutdown flag, host interfaces, the
''' program folder with any trailing slash trimmed, and logging switches.
''' </summary>
Module Globals
    Public Instance As String = ""
    Public bShutDown As Boolean = False
    Public oPlugin As plugin
    Public callback As IAppCallbackAPI
    Public hs As IHSApplication
    Public gEXEPath As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
    Public Const IFACE_NAME As String = "LanvalinHue"
    Public CurrentPage As Object
    Public DebugTrace As Integer = 0
    Public LogToConsole As Boolean = False
    Public LogToFile As Boolean = False
End Module
