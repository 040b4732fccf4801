' Holds the plug-in's global state as module-level fields: endpoint and version constants,
' user-right bit values, configuration switches with their defaults, timers, one HueDataSet with a
' field per table, and per-bridge caches, command queues and work queues. Field initializers run
' in declaration order when the module is first accessed. Two of them call hs (for the database
' path and the temperature scale), so hs must already be assigned before any member of this module
' is touched.
Imports HomeSeerAPI

Imports System.Collections.Concurrent

Imports System.Threading
Imports System.Web
Imports Newtonsoft.Json

Module LanvalinProperties

    Friend LogFile As String = ""

    Friend Const SiteMeetHue = "https://www.meethue.com/api/nupnp"
    Friend Const SitedeCONZ = "https://dresden-light.appspot.com/discover"
    Friend Const DeviceVersion = "10"
    Friend Const DatabaseVersion = "4"
    Friend Const LOGCOLOR1 = "#660099"
    Friend Const LOGCOLOR2 = "#009966"
    Friend Const LOGCOLOR3 = "#996600"

    ''' <summary>
    ''' Each user constant is a distinct power of two, so rights can be combined with Or and tested
    ''' with And; for example, USER_ADMIN Or USER_LOCAL is 6.
    ''' </summary>
    Friend Const USER_GUEST = 1
    Friend Const USER_ADMIN = 2
    Friend Const USER_LOCAL = 4
    Friend Const USER_NORMAL = 8

    Friend TrSwitchAll As New TraceSwitch("General", "Entire application")

    Friend TransitionOn_Off As Integer = 0

    Friend timer As Timers.Timer
    Friend UpdateTimer As Threading.Timer
    Friend MainTimer As Threading.Timer
    Friend ScanTimer As Threading.Timer

    Friend RefreshRate As Integer = 2000

    Friend StandardDim As Integer = 40
    Friend StandardHue As Integer = 1500
    Friend StandardSat As Integer = 40
    Friend StandardCT As Integer = 40
    Friend StandardColorLoopSpeed As Integer = 15

    Friend UpdateDevice As Boolean = False

    Friend ColorPicker As Boolean = True
    Friend SimpleDimmer As Boolean = True

    ' Added as a switch from the configuration
    Friend DisableUpdateBridge As Boolean = False
    Friend NetworkAvailable As Boolean = True
    Friend LimitLuminairs As Boolean = False
    Friend NotOnForHueSatCT As Boolean = False
    Friend HideSensorGroups As Boolean = True

    Friend Can_DimDevices As Boolean = False
    Friend LightLevelLux As Boolean = False

    Friend PluginInited As Boolean = False

    Friend TapsPresent As Boolean = False
    Friend DemoGenerated As Boolean = False
    Friend NewDevices As Boolean = False
    Friend scanning As Boolean = False
    Friend IgnoreDeletes As Boolean = False
    Friend PollingPaused As Boolean = False
    Friend ShowKelvin As Boolean = False
    Friend DimPercentage As Boolean = False

    ' Dump response of command to log file
    Friend DumpEnabled As Boolean = Environment.MachineName.ToLower.StartsWith("devhost")

    ''' <summary>
    ''' This must stay declared above the My*Table fields, because shared initializers run top to
    ''' bottom and those fields read its tables. The HueDatabase connection string set just after it
    ''' points to LanvalinHue.db in the working directory when a debugger is attached, and otherwise
    ''' to that file under hs.GetAppPath() in Data/LanvalinHue, with pooling of up to 100
    ''' connections.
    ''' </summary>
    Friend HueDataset As New HueDataSet

    ' Added debugger
    Friend HueDatabase As String = If(Debugger.IsAttached, "Data Source=LanvalinHue.db;Version=3;Pooling=True;Max Pool Size=100;", "Data Source=" & hs.GetAppPath() & "/Data/LanvalinHue/LanvalinHue.db;Version=3;Pooling=True;Max Pool Size=100;")

    Friend MyScenesTable As HueDataSet.MyScenesTableDataTable = HueDataset.MyScenesTable
    Friend MyLightsTable As HueDataSet.MyLightsTableDataTable = HueDataset.MyLightsTable
    Friend MyGroupsTable As HueDataSet.MyGroupsTableDataTable = HueDataset.MyGroupsTable
    Friend MyBridgesTable As HueDataSet.MyBridgesTableDataTable = HueDataset.MyBridgesTable
    Friend MySensorsTable As HueDataSet.MySensorsTableDataTable = HueDataset.MySensorsTable
    Friend MyRulesTable As HueDataSet.MyRulesTableDataTable = HueDataset.MyRulesTable
    Friend MyBridgeSceneTable As HueDataSet.MyBridgeSceneTableDataTable = HueDataset.MyBridgeSceneTable
    Friend MyPresetsTable As HueDataSet.MyPresetsTableDataTable = HueDataset.MyPresetsTable
    Friend RecoverLightTable As HueDataSet.RecoverLightTableDataTable = HueDataset.RecoverLightTable
    Friend UsageTable As HueDataSet.UsageTableDataTable = HueDataset.UsageTable
    Friend LampTypesTable As HueDataSet.LampTypesTableDataTable = HueDataset.LampTypesTable
    Friend SensorTypesTable As HueDataSet.SensorTypesTableDataTable = HueDataset.SensorTypesTable

    ' Global flag that aborts threads
    Friend EndAllThreads As Boolean = False

    ' Animations
    Friend Animations As New Dictionary(Of String, Animation)

#Region "Communication with Bridges"

    ' Lights, Groups and other settings are handled via the command queue
    Friend command As New CommandQueuePUT

    Friend HueBridgeCaches As New Dictionary(Of String, HueCache)
    Friend DeConzBridgeCaches As New Dictionary(Of String, DeCONZCache)
    Friend BridgeCommandQueue As New Dictionary(Of String, BridgeCommander)
    ''' <summary>
    ''' ConcurrentQueue allows items to be enqueued on one thread and drained on another without an
    ''' explicit lock, which the Dictionary fields above do not provide.
    ''' </summary>
    Friend EnergyQueue As New ConcurrentQueue(Of Energy)
    Friend SensorQueue As New ConcurrentQueue(Of Hue.Sensor)

#End Region

    ' Sensor Stuff
    Friend zigbeechannels() As Integer = {0, 11, 15, 20, 25}

    ''' <summary>
    ''' Read once, at module initialization, from the HomeSeer INI key gGlobalTempScaleF in section
    ''' "settings", with "True" as the default. CBool throws if the stored text is neither a Boolean
    ''' word nor a number, and later changes to the setting are not picked up.
    ''' </summary>
    Friend TemperatureScaleF As Boolean = CBool(hs.GetINISetting("settings", "gGlobalTempScaleF", CStr(True), ""))

    Friend UpdateDeviceRef As Integer = 0
    Friend RefreshTimer As System.Threading.Timer = Nothing

    Friend HourlyMessages As New Dictionary(Of String, String)

End Module
