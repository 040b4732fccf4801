' Holds process-wide state shared by the plug-in: temperature scale, interface name, shutdown and
' IO-enabled flags, debug switch, error text, and version and group lists.
Imports Scheduler
Imports HomeSeerAPI

Module Module1
    Public gGlobalTempScaleF As Boolean = True

#Region "IO"

    Public IFACE_NAME As String = "HSTouch-Server"
    Public bShutDown As Boolean = False
    Public Linux As Boolean = False
    Public gTimerCount As Double = 1
    Public gShutDown As Boolean = False
    Public gIOEnabled As Boolean
    Public classVersions As New SortedList
    Public DebugLogging As Boolean
    Public gERR_INIT As String
    Public zSerial As Object = Nothing
    Public HomeSeerGroups As SortedList


#End Region


End Module
