' Process-wide state shared by the whole plugin: the HomeSeer application and callback references,
' the plugin and data-manager instances, and database names and versions. It also holds the
' event-action queue plumbing, timeouts, startup flags, web UI link and label constants, and
' string versions of the Visual Basic control-character constants. Other modules read and write
' these fields directly; for example, the reset code raises ForceDisconnect and the backup code
' builds paths from gExePath. gDebugLog is the member with logic, writing a log line whenever
' debugging is switched on or off.
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports System.Diagnostics
Imports System.Web.UI.WebControls
Namespace HSPI_ZWave
' ReSharper disable once ClassNeverInstantiated.Global
Module Globals
	Friend MyHSPI As HSPI = Nothing
	Friend DM As clsZWDataManager = Nothing
	''' <summary>Why the last Find_ZWave_Devices_Like_This found no devices.</summary>
	Friend gMultiConfigResult As String = ""
	Friend It As clsZWaveProductIS = Nothing
	Friend CCUse As clsCommandClassUse = Nothing
	Friend ZWEA_Thread As Thread
	''' <summary>
	''' Only zwEventActionQ_real is created at load time; zwEventActionQ is just declared here.
	''' </summary>
	Friend zwEventActionQ As System.Collections.Queue
	Friend zwEventActionQ_real As New System.Collections.Queue
	''' <summary>
	''' Starts unsignaled; an AutoResetEvent releases one waiter per Set and then resets itself.
	''' </summary>
	Friend AREV_ZWEA As New Threading.AutoResetEvent(False)
	Friend gProgStartDone As Boolean = False
	Friend gProgStartTime As Date
	''' <summary>
	''' Base folder of the plugin; file paths such as Data\Z-Wave\Z-Wave2.db are appended to it and
	''' passed through Util.FixPath.
	''' </summary>
	Friend gExePath As String = ""

	Friend HSDB As ZWDatabase = Nothing		' For config database
	''' <summary>
	''' Starts equal to the constant gDBFile but, being a field, can be changed at run time.
	''' </summary>
	Friend gConfigFilename As String = "Z-Wave2.db"
    Friend Const gDBFile As String = "Z-Wave2.db"
    Friend DBVersion_from_DB As Integer = -1
    Friend Const DBVersion As Integer = 20140824
    Friend Const IRDBVersion As Integer = 20150826

    Friend gInterfaceStatus As New HomeSeerAPI.IPlugInAPI.strInterfaceStatus

    ' Fixed Locations
    Friend FixedLocations As String()

    Friend RM As HSResCode = Nothing
    Public hs As IHSApplication
    Public callback As IAppCallbackAPI

    Friend bUseLocation2 As Boolean = False		' Replace  - and ' ' with _ in location  names
    Friend bLocationFirst As Boolean = True		' Location1 first or Location2 first

    Friend gGlobalTempScaleF As Boolean = True
    Dim mvargDebugLog As Boolean = False
    ''' <summary>
    ''' Raised by AdvancedInterfaceFunctions about three seconds after a data reset starts.
    ''' </summary>
    Friend ForceDisconnect As Boolean = False

    Public Const IFACE_NAME As String = "Z-Wave"
    Public Const INI_FILE As String = "Z-Wave.ini"

    Friend IsLinux As Boolean
    Friend IsWindows As Boolean

    Friend Property gDebugLog As Boolean
        Get
            Return mvargDebugLog
        End Get
        Set(value As Boolean)
            ' Enabling sets the flag before logging, and disabling logs before clearing the flag,
            ' so each message is written while the flag is True. Setting the same value again logs
            ' nothing.
            If value And Not mvargDebugLog Then
                mvargDebugLog = value
                LogDebug("DEBUG ENABLED, Version=" & Util.PluginVersion(), Nothing, "")
            ElseIf (Not value) And mvargDebugLog Then
                LogDebug("========== DEBUG DISABLED =====================================================", Nothing, "")
                mvargDebugLog = value
            Else
                mvargDebugLog = value
            End If
        End Set
    End Property

    Public Const DEFAULT_SEND_TIMEOUT As Integer = 8000

    Public gEnablePolling As Boolean = True
    Public gDeviceDebug As Boolean = False
    Public gSendTimeout As Integer = DEFAULT_SEND_TIMEOUT

    Friend StartingAPI As Boolean = False

    ''' <summary>
    ''' Held by InitSingleInterface and InitInterfaces from their settings restore to their return, so
    ''' only one of them restores the settings and starts interfaces at a time.
    ''' </summary>
    Friend StartingAPILock As New Object

    Friend SystemThreads As New List(Of Thread)

	Friend gLastControllerSceneProg_Date As Date
	Friend gLastControllerSceneProg_ID As Integer = -1

	Friend gSaveConfigPending As Boolean = False

	Friend Class clsHSDeviceState
		Friend OKToLog As Boolean = True
		Friend Name As String = ""
	End Class

	Friend ZWave_Controller_OnlyOne As Boolean = False

	Friend CreatingDevices As Boolean = False

	''' <summary>
	''' Secure responses get twice the plain wait: 40000 against 20000.
	''' </summary>
	Friend Response_Wait As Integer = 20000
	Friend Response_Wait_Secure As Integer = 40000

	Friend HSDevState As Hashtable
    Friend HSDevState_Sync As Hashtable

    Friend PageLinksAreRegistered As Boolean = False
    Friend UiPageLinksAreRegistered As Boolean = False

    ' Basically used to identify when I make changes that HS4 does not support
    ' and I need to allow this to run in the preRelease window.
    Friend SupportsDeviceConfigPage As Boolean = True
    ''' <summary>
    ''' ID and page names under which the UI pages are linked; each link constant pairs with the
    ''' label constant of the same feature below.
    ''' </summary>
    Friend Const ZWaveUiPluginId As String = "z-wave-gui"
    Friend Const AddDeviceFeatureLink As String = "add-device.html"
    Friend Const RemoveDeviceFeatureLink As String = "remove-device.html"
    Friend Const AdvancedFuncFeatureLink As String = "adv-controller-functions.html"
    Friend Const DeviceDiagFeatureLink As String = "device-diag.html"
    Friend Const UpdateDeviceFirmwareFeatureLink As String = "update-device-firmware.html"
    Friend Const AddInterfaceFeatureLink As String = "add-interface.html"
    Friend Const ManageInterfacesFeatureLink As String = "manage-interfaces.html"

    Friend Const AddDeviceFeatureLabel As String = "Add Device"
    Friend Const RemoveDeviceFeatureLabel As String = "Remove Device"
    Friend Const AdvancedControllerFeatureLabel As String = "Advanced Functions"
    Friend Const DeviceDiagFeatureLabel As String = "Device Diagnostics"
    Friend Const UpdateDeviceFirmwareFeatureLabel As String = "Update Firmware"
    Friend Const AddInterfaceFeatureLabel As String = "Add Interface"
    Friend Const ManageInterfacesFeatureLabel As String = "Manage Interfaces"

    Friend Const ZWaveUiSettingsLabel As String = "Settings"
    Friend Const ZWaveUiSettingsLabelAlt As String = "UI Settings"

    ''' <summary>
    ''' Format string with 12-hour hours and four fractional-second digits, for example
    ''' 02:05:09:1234.
    ''' </summary>
    Friend Const TIME_STAMP As String = "hh:mm:ss:ffff"
    ''' <summary>
    ''' String forms of the usual control constants: CR LF, LF, CR, tab and the null character.
    ''' </summary>
    Friend Const vbCrLf As String = Chr(&HD) & Chr(&HA)
    Friend Const vbLf As String = Chr(&HA)
    Friend Const vbCr As String = Chr(&HD)
    Friend Const vbTab As String = Chr(&H09)
    Friend Const vbNullChar As String = Chr(&H0)
End Module
End Namespace
