Imports System.Threading

''' <summary>
''' What a bridge's description.xml tells of it.
''' </summary>
<Serializable()> Friend Class BaseBridge
    Public name As String = Nothing
    Public internalipaddress As String = Nothing
    Public Manufacturer As String = Nothing
    Public Serialnumber As String = Nothing
End Class

''' <summary>
''' The config part of a bridge reply that Hue bridges and deCONZ gateways share.
''' </summary>
<Serializable()> Friend Class BaseBridgeConfig
    <Serializable()> Friend Class ObjSwupdate
        ''' <summary>
        ''' Nullable fields stay Nothing when a reply lacks the key, which keeps "not sent" apart
        ''' from 0 or False.
        ''' </summary>
        Public updatestate As Integer? = Nothing
        Public notify As Boolean? = Nothing
        Public text As String = Nothing
        Public url As String = Nothing
        Public devicetypes As ObjDevicetypes = Nothing
    End Class
    <Serializable()> Friend Class ObjDevicetypes
        Public bridge As Boolean? = Nothing
        Public lights As List(Of String) = Nothing
        Public sensors As List(Of String) = Nothing
    End Class
    <Serializable()> Friend Class ObjPortalstate
        ''' <summary>
        ''' Not nullable: a missing signedon reads as False.
        ''' </summary>
        Public signedon As Boolean = False
    End Class
    Public name As String = Nothing
    Public ipaddress As String = Nothing
    Public mac As String = Nothing
    Public bridgeid As String = Nothing
    Public modelid As String = Nothing
    Public apiversion As String = Nothing
    Public swversion As String = Nothing
    Public replacesbridgeid As String = Nothing
    Public zigbeechannel As Integer? = Nothing
    Public dhcp As Boolean? = Nothing
    Public localtime As String = Nothing
    Public portalservices As Boolean? = Nothing
    Public portalstate As ObjPortalstate = Nothing
    Public swupdate As ObjSwupdate = Nothing
    Public whitelist As Dictionary(Of String, whitelist) = Nothing
End Class

''' <summary>
''' What a bridge tells of a light. State is a Friend type, so its field is named for the JSON reader.
''' </summary>
<Serializable()> Public Class BaseLight
    Public id As String = Nothing
    Public name As String = Nothing
    Public type As String = Nothing
    Public modelid As String = Nothing
    Public uniqueid As String = Nothing
    Public manufacturername As String = Nothing
    Public swversion As String = Nothing
    ''' <summary>
    ''' Json.NET skips non-public fields unless they carry JsonProperty, so without it the light's
    ''' state would never be filled.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty> Friend state As State = Nothing
    ' The plug-in's own fields: a bridge neither sends nor takes them.
    <Newtonsoft.Json.JsonIgnore> Public BridgeSerial As String = Nothing
    <Newtonsoft.Json.JsonIgnore> Public ref As Integer = 0
    <Newtonsoft.Json.JsonIgnore> Public RefBri As Integer = 0
    <Newtonsoft.Json.JsonIgnore> Public RefHue As Integer = 0
    <Newtonsoft.Json.JsonIgnore> Public RefSat As Integer = 0
    <Newtonsoft.Json.JsonIgnore> Public RefCT As Integer = 0
    <Newtonsoft.Json.JsonIgnore> Public RecoverUnreachable As Boolean = False
    <Newtonsoft.Json.JsonIgnore> Public SuspectAfterDeRegistration As Boolean = False
End Class

<Serializable()> Public Class BaseGroup
    Public id As String = Nothing
    Public name As String = Nothing
    Public type As String = Nothing
    ''' <summary>
    ''' The brackets let the keyword class be a field name, which matches the JSON key "class".
    ''' </summary>
    Public [class] As String = Nothing
    Public lights As List(Of String) = Nothing
    <Newtonsoft.Json.JsonProperty> Friend action As StateSet = Nothing
    <Newtonsoft.Json.JsonProperty> Friend state As State = Nothing
    ''' <summary>
    ''' Unlike BaseLight, these fields have no JsonIgnore, so Json.NET writes and reads them like
    ''' the bridge's own fields. The refs are Nothing until set.
    ''' </summary>
    Public BridgeSerial As String = Nothing
    Public ref As Integer? = Nothing
    Public refBri As Integer? = Nothing
    Public refHue As Integer? = Nothing
    Public refSat As Integer? = Nothing
    Public refCT As Integer? = Nothing
End Class

''' <summary>
''' The last full reply of one bridge, refreshed on the bridge's own poll timer, and the lights,
''' groups, rules, sensors and scenes built from it.
''' </summary>
Public MustInherit Class BaseCache
    Implements IDisposable
    Friend Bridgeserial As String
    Friend BridgeRow As HueDataSet.MyBridgesTableRow
    Friend config As Hue.BridgeConfig = Nothing
    Friend lights As Dictionary(Of String, Hue.Light) = Nothing
    Friend groups As Dictionary(Of String, Hue.Group) = Nothing
    Friend rules As Dictionary(Of String, Rule) = Nothing
    Friend sensors As Dictionary(Of String, Hue.Sensor) = Nothing
    Friend scenes As Dictionary(Of String, Hue.BridgeScene) = Nothing
    Friend MyLights As Mylights
    Friend MyGroups As MyGroups
    Friend MyRules As MyRules
    Friend MySensors As MySensors
    Friend MyBridgeScenes As MyBridgeScenes
    ''' <summary>
    ''' Each cache starts from the global rate but keeps a rate of its own.
    ''' </summary>
    Friend RefreshRateThisBridge As Integer = LanvalinProperties.RefreshRate
    ''' <summary>
    ''' The number of failed pings in a row. Bridgereachable resets it on success.
    ''' </summary>
    Friend counter As Integer = 0
    Friend disposed As Boolean = False
    Friend Started As Boolean = False
    Friend RefreshTimer As Timer = Nothing
    Friend UpgradeTimer As Timer = Nothing
    Friend UpdateBridgeAvailable As Boolean = False
    Friend BecameUnregistered As Boolean = False
    Friend RemoveMe As Boolean = False
    ''' <summary>
    ''' The period last given to ChangeTimer. TimerTick reads it to tell a paused, one-shot poll
    ''' from the regular one.
    ''' </summary>
    Private TimerPeriod As Integer = 0

    Friend Sub New(serial As String)
        Bridgeserial = serial
        ' A typed DataSet's FindBy returns Nothing for an unknown serial. The members that use
        ' BridgeRow then fail.
        BridgeRow = LanvalinProperties.MyBridgesTable.FindByBridgeSerial(serial)
    End Sub

    ''' <summary>
    ''' UpdateBridgeCache runs on every tick. Both members are supplied by each bridge type, while
    ''' CheckBridgeUpdate may stay empty.
    ''' </summary>
    Protected MustOverride Sub UpdateBridgeCache()
    Protected MustOverride Sub CompleteBridgeConfig()
    Protected Overridable Sub CheckBridgeUpdate()
    End Sub

    ''' <summary>
    ''' Its signature fits a TimerCallback. After Dispose a late tick of UpgradeTimer does nothing.
    ''' </summary>
    Protected Sub CheckBridgeUpgrade(state As Object)
        If Not disposed Then CheckBridgeUpdate()
    End Sub

    ''' <summary>
    ''' Polls the bridge at once and then every RefreshRateThisBridge ms.
    ''' </summary>
    Friend Sub StartTimer()
        ' The timer is created without a due time and started by ChangeTimer. A due time of 0 runs
        ' the first poll at once.
        If RefreshTimer Is Nothing Then RefreshTimer = New Timer(AddressOf TimerTick)
        ChangeTimer(0, RefreshRateThisBridge)
        Started = True
    End Sub

    Private Sub TimerTick(state As Object)
        ' A paused poll (period 0) goes back to the refresh rate when the pause has run out.
        If TimerPeriod = 0 Then
            PollingPaused = False
            ChangeTimer(RefreshRateThisBridge, RefreshRateThisBridge)
        End If
        ' The callback runs on a pool thread. If a poll takes longer than the period, the next
        ' tick can start while it is still running.
        UpdateBridgeCache()
    End Sub

    Friend Sub ChangeTimer(dueTime As Integer, period As Integer)
        ' The period is recorded even before StartTimer has created the timer.
        TimerPeriod = period
        If RefreshTimer IsNot Nothing Then RefreshTimer.Change(dueTime, period)
    End Sub

    Friend Overridable Function StopTimers() As Boolean
        ' Infinite stops both timers without disposing them, so StartTimer can start polling again
        ' on the same timer.
        If RefreshTimer IsNot Nothing Then RefreshTimer.Change(Timeout.Infinite, Timeout.Infinite)
        If UpgradeTimer IsNot Nothing Then UpgradeTimer.Change(Timeout.Infinite, Timeout.Infinite)
        Started = False
        Return True
    End Function

    Friend Sub UpdateDevices()
        ' Runs a poll at once on the caller's thread, apart from the timer.
        UpdateBridgeCache()
    End Sub

    ''' <summary>
    ''' Stops polling a device that is no bridge of ours; StartBridge then drops the cache.
    ''' </summary>
    Friend Sub SelfDestruct()
        Log("Device at " & BridgeRow.IPAddress & " reports no known zigbee channel, polling stopped", LogLevel.Warning)
        StopTimers()
        RemoveMe = True
    End Sub

    Friend Function BridgeInited() As Boolean
        ' True once the Mylights constructor has returned, even if a later constructor in
        ' InitBridge then threw.
        Return MyLights IsNot Nothing
    End Function

    Protected Overridable Sub InitBridge()
        Try
            MyLights = New Mylights(BridgeRow)
            MyGroups = New MyGroups(BridgeRow)
            MyRules = New MyRules(BridgeRow)
            MySensors = New MySensors(BridgeRow)
            MyBridgeScenes = New MyBridgeScenes(BridgeRow)
        Catch ex As Exception
            ' The exception is only logged. Members already built keep their values, and the rest
            ' stay Nothing.
            Log(ex.Message, LogLevel._Error)
        End Try
    End Sub

    ''' <summary>
    ''' Pings the bridge; on the fifth miss in a row its device shows -1.
    ''' </summary>
    Protected Function Bridgereachable() As Boolean
        Try
            ' An exception from Ping, e.g. for a bad address, counts as a miss.
            BridgeRow.Reachable = My.Computer.Network.Ping(BridgeRow.IPAddress)
        Catch ex As Exception
            BridgeRow.Reachable = False
        End Try
        If BridgeRow.Reachable Then
            counter = 0
        Else
            counter += 1
            ' The check is for exactly 5, so an outage logs and sets the device only once. Misses
            ' 6, 7 and on change nothing until a success resets the counter.
            If counter = 5 Then
                Log("+ Bridge '" & BridgeRow.Name & "' is disconnected - IP " & BridgeRow.IPAddress, LogLevel.Warning)
                hs.SetDeviceValueByRef(BridgeRow.Ref, BridgeValues.Unreachable, True)
            End If
        End If
        ' The row is marked unchanged after Reachable is set.
        BridgeRow.AcceptChanges()
        Return BridgeRow.Reachable
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping comes before disposing. Setting disposed lets a CheckBridgeUpgrade tick that is
        ' already running skip its work.
        StopTimers()
        If RefreshTimer IsNot Nothing Then RefreshTimer.Dispose()
        If UpgradeTimer IsNot Nothing Then UpgradeTimer.Dispose()
        disposed = True
    End Sub
End Class
