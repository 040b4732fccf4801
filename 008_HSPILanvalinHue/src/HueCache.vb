' Keeps one Hue bridge's state cached and keeps it in step with its stored bridge row and with
' software-update notices. A timer-driven UpdateBridgeCache polls the bridge's root resource and
' copies config, lights, groups, rules, sensors, scenes and resource links into fields. It then
' calls CompleteBridgeConfig to sync the row and hands this cache to the light, group, rule,
' sensor and scene checkers. The same poll throttles its own timer when runs overlap and lazily
' starts an hourly timer for upgrade checks. CheckBridgeUpdate turns the stored update state into
' hourly messages, log lines and a shared update device value, consulting every cache before it
' clears that device.
Option Explicit On
Imports System.Threading

<Serializable()> Public Class HueCache
    Inherits BaseCache
    ''' <summary>
    ''' Fetched at most once per cache, on the first poll whose config passes the 1.15 version
    ''' check, and kept after that.
    ''' </summary>
    Friend capabilities As Hue.Capabilities = Nothing
    ''' <summary>
    ''' Replaced on every successful poll with whatever the latest full-state response held, so it
    ''' can become Nothing again.
    ''' </summary>
    Friend resourcelinks As Dictionary(Of String, Hue.Resourcelink) = Nothing
    ''' <summary>
    ''' Built per instance and handed to UpgradeTimer when the first reachable poll creates it.
    ''' </summary>
    Protected BridgeUpgrade As New TimerCallback(AddressOf CheckBridgeUpgrade)
    ''' <summary>
    ''' Set after the first serial mismatch so the error is logged once while every later poll still
    ''' bails out.
    ''' </summary>
    Protected WrongSerial As Boolean = False


    ''' <summary>
    ''' The serial goes to the base class and is what UpdateBridgeCache later looks up in the
    ''' bridges table.
    ''' </summary>
    Friend Sub New(serial As String)
        MyBase.New(serial)
    End Sub
#Region "Hue Bridge"
#Region "Groups"
#End Region
#Region "Scenes"
#End Region
#Region "Rules"
#End Region
#Region "Sensors"
#End Region
#Region "Datamodel"
#End Region
#End Region

    ''' <summary>
    ''' Needs config from the current poll, so UpdateBridgeCache must assign config before calling
    ''' this.
    ''' </summary>
    Protected Overrides Sub CompleteBridgeConfig()
        If config Is Nothing Then Return
        Try
            ' The row is rewritten only when a tracked field differs or CheckswUpdate reports a
            ' change; otherwise the empty Then branch leaves it untouched.
            If True = (BridgeRow.IPAddress = config.ipaddress AndAlso
                       BridgeRow.macaddress = config.mac AndAlso
                       BridgeRow.modelid = config.modelid AndAlso
                       BridgeRow.Name = config.name AndAlso
                       BridgeRow.apiversion = config.apiversion AndAlso
                       BridgeRow.swversion = config.swversion AndAlso
                       BridgeRow.replacesbridgeid = config.replacesbridgeid AndAlso
                       CheckswUpdate()) Then
            Else
                BridgeRow.IPAddress = config.ipaddress
                BridgeRow.Reachable = True
                BridgeRow.macaddress = config.mac
                BridgeRow.modelid = config.modelid
                BridgeRow.Name = config.name
                BridgeRow.apiversion = config.apiversion
                BridgeRow.swversion = config.swversion
                BridgeRow.swupdate = config.swupdate
                BridgeRow.swupdate2 = config.swupdate2
                BridgeRow.Registered = True
                BridgeRow.replacesbridgeid = config.replacesbridgeid
                ' Committed before the serial check so the copied values are kept even if the
                ' serial handling below fails.
                BridgeRow.AcceptChanges()
                If BridgeRow.BridgeSerial <> config.bridgeid Then
                    ' Tries the serial with "FFFE" inserted after its fifth character, e.g.
                    ' "ABCDE123" becomes "ABCDEFFFE123", and adopts the reported id only on an
                    ' exact match.
                    Dim newser As String = BridgeRow.BridgeSerial.Insert(5, "FFFE")
                    If newser = config.bridgeid Then
                        'Bridge 1.0 MAC=0017880000000000 but config.bridgeid=0017880FFFE00000
                        BridgeRow.BridgeSerial = config.bridgeid
                        BridgeRow.AcceptChanges()
                    Else
                        Log("Bridge on IP address " & config.ipaddress & " reports a different serial than expected. Device: " & BridgeRow.BridgeSerial & " Bridge response: " & config.bridgeid, LogLevel._Error)
                        Log("Will be solved with next restart", LogLevel.Normal)
                        ' The reported id is stored against the current serial, and the log above
                        ' tells the user the mismatch clears on restart.
                        SQLiteFunctions.AddOrUpdatebridgeuser(Bridgeserial, Nothing, False, config.bridgeid)
                    End If
                End If
            End If
            ' Checked newest first, so an apiversion passing the 1.20 check never reaches the 1.4
            ' notify handling.
            If VersionOK("1.20", BridgeRow.apiversion) Then
                'can go on to next version later on then start using the database swversion
            ElseIf VersionOK("1.4", BridgeRow.apiversion) Then
                ' Runs only while the bridge still flags notify; a BSB001 bridge whose apiversion
                ' contains "1.16" is skipped.
                If (BridgeRow.modelid <> "BSB001" OrElse Not BridgeRow.apiversion.Contains("1.16")) AndAlso config.swupdate.notify.GetValueOrDefault() Then
                    Log("Bridge " & config.name & " has been upgraded. Current version: " & config.swversion & " api:" & config.apiversion, LogLevel.Normal)
                    Dim url As New System.Uri(BridgeRow.BaseURL & "/config/")
                    ' The PUT clears the bridge's notify flag so the next poll does not report the
                    ' same upgrade again; the reply is not inspected.
                    Dim r As String = BridgeApi.SendRequest(url, System.Text.Encoding.UTF8.GetBytes("{""swupdate"":  {""notify"":false}}"), "application/json", "PUT")
                    UpdateBridgeAvailable = False
                    ' Removes the four hourly message keys CheckBridgeUpdate may have added; any
                    ' failure here is ignored so the update device still gets reset.
                    Try
                        LanvalinProperties.HourlyMessages.Remove("CheckBridgeUpdate " & Bridgeserial)
                        LanvalinProperties.HourlyMessages.Remove("CheckBridgeUpdate " & Bridgeserial & "-1")
                        LanvalinProperties.HourlyMessages.Remove("CheckBridgeUpdate " & Bridgeserial & "-2")
                        LanvalinProperties.HourlyMessages.Remove("CheckBridgeUpdate " & Bridgeserial & "-3")
                    Catch ex As Exception

                    End Try

                    If LanvalinProperties.UpdateDevice Then
                        hs.SetDeviceValueByRef(LanvalinProperties.UpdateDeviceRef, 0, True)
                        hs.SetDeviceString(LanvalinProperties.UpdateDeviceRef, "No updates", False)
                    End If
                End If
            End If
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            ' Commits whatever fields were already written before the exception, so the row is not
            ' left with pending changes.
            BridgeRow.AcceptChanges()
        End Try
    End Sub
    ''' <summary>
    ''' Returns False when the stored row lacks an update detail that config now has, which forces
    ''' CompleteBridgeConfig to rewrite the row.
    ''' </summary>
    Protected Function CheckswUpdate() As Boolean
        ' With portal services off the result is always False, so the row is refreshed on every
        ' poll.
        If config.portalservices Then
            If VersionOK("1.20", BridgeRow.apiversion) Then
                If config.swupdate2 IsNot Nothing AndAlso config.portalstate.signedon Then
                    If config.swupdate2.state = "noupdates" Or config.swupdate2.state = "transferring" Then
                        Dim db As Hue.BridgeConfig.ObjSwupdate2 = BridgeRow.swupdate2
                    End If
                End If
            Else
                ' A missing config.swupdate counts as no change and falls through to True.
                If config.swupdate IsNot Nothing Then
                    Dim db As BaseBridgeConfig.ObjSwupdate = BridgeRow.swupdate
                    If db Is Nothing Then Return False
                    ' notify is nullable, so when either side is Nothing the comparison yields
                    ' Nothing, True = Nothing is not true, and the pair counts as equal.
                    If True = (config.swupdate.notify <> db.notify) Then Return False
                    If True = (config.swupdate.text <> db.text) Then Return False
                    If True = (config.swupdate.updatestate <> db.updatestate) Then Return False
                    If True = (config.swupdate.url <> db.url) Then Return False
                    ' Only the presence of devicetypes is compared, not its contents.
                    If True = (config.swupdate.devicetypes IsNot Nothing And db.devicetypes Is Nothing) Then Return False
                    If True = (config.swupdate.devicetypes Is Nothing And db.devicetypes IsNot Nothing) Then Return False
                End If
            End If

        Else
            Return False
        End If
        Return True
    End Function
#Region "Timer procedures"
    ''' <summary>
    ''' Shadows hides any base member named CheckLights for code that sees this class.
    ''' </summary>
    Private Shadows Event CheckLights As EventHandler
    ''' <summary>
    ''' Each Static local below lives per HueCache instance, so throttling state is tracked
    ''' separately for each bridge.
    ''' </summary>
    Protected Overrides Sub UpdateBridgeCache()
        Static CheckLightsinProgress As Boolean = False
        Static timeroverflow As Integer = 0
        Static TempRefresh As Boolean = False
        Dim bridgecache As Hue.BridgeCacheBase
        If disposed Then Return
        ' The row is looked up again each tick so changes made elsewhere to the table are picked
        ' up.
        BridgeRow = LanvalinProperties.MyBridgesTable.FindByBridgeSerial(Bridgeserial)
        If BridgeRow Is Nothing Then Exit Sub
        If BridgeRow.BridgeSerial <> Bridgeserial Then
            If Not WrongSerial Then
                Log("something went wrong, bridgeserial has changed from " & Bridgeserial & " to " & BridgeRow.BridgeSerial, LogLevel._Error)
                Log(" exiting all checks on this bridge ", LogLevel._Error)
                WrongSerial = True
            End If
            Exit Sub
        End If
        Dim url As String = BridgeRow.BaseURL & "/"
        bridgecache = New Hue.BridgeCacheBase
        'first checks do only work with loaded version data
        If RefreshRateThisBridge < LanvalinProperties.RefreshRate Then RefreshRateThisBridge = LanvalinProperties.RefreshRate
        ' A tick that arrives while the previous poll is still running adds 500 ms to this
        ' bridge's period and exits. With RefreshRate 2000 the period grows 2500, 3000, and so on,
        ' and at 6000, a multiple of 3 × 2000, the slow-bridge warning is logged.
        If CheckLightsinProgress Then
            RefreshRateThisBridge += 500
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("UpdateBridgeCache already running for bridge " & BridgeRow.Name & ". Throttling refresh to " & RefreshRateThisBridge / 1000 & " seconds", LogLevel.Verbose)
            If RefreshRateThisBridge Mod (LanvalinProperties.RefreshRate * 3) = 0 AndAlso timeroverflow = 0 Then
                Log("Bridge " & BridgeRow.Name & " is slow in responding. LanvalinHue temporary changed Refreshrate to " & RefreshRateThisBridge / 1000 & " seconds for this bridge", LogLevel.Warning)
                TempRefresh = True
            End If
            ChangeTimer(RefreshRateThisBridge, RefreshRateThisBridge)
            timeroverflow = 0
            Exit Sub
        Else
            ' Every exit path below must clear this flag, or each later tick would be treated as
            ' an overlap and keep lengthening the period.
            CheckLightsinProgress = True
            If RefreshRateThisBridge > LanvalinProperties.RefreshRate Then
                timeroverflow += 1
                ' Every eighth counted poll at a raised rate lowers the period by 500 ms. With
                ' RefreshRate 2000 and a period of 3000, 8 polls give 2500 and 16 give 2000.
                If (timeroverflow Mod 8 = 0) Then
                    RefreshRateThisBridge -= 500
                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Throttling refresh to " & RefreshRateThisBridge / 1000 & If(RefreshRateThisBridge <> LanvalinProperties.RefreshRate, " ", " (as configured) ") & "seconds for bridge " & BridgeRow.Name, LogLevel.Verbose)
                    ChangeTimer(RefreshRateThisBridge, RefreshRateThisBridge)
                End If
                ' The return message is logged only if the slow-bridge warning raised TempRefresh
                ' earlier.
                If TempRefresh AndAlso RefreshRateThisBridge = LanvalinProperties.RefreshRate Then
                    Log("Bridge " & BridgeRow.Name & " returned to configured Refreshrate: " & RefreshRateThisBridge / 1000 & " seconds for this bridge", LogLevel.Normal)
                    TempRefresh = False
                End If
            ElseIf RefreshRateThisBridge < LanvalinProperties.RefreshRate Then
                RefreshRateThisBridge = LanvalinProperties.RefreshRate
                ChangeTimer(RefreshRateThisBridge, RefreshRateThisBridge)
                Log("Refreshrate has change, refreshing now every " & LanvalinProperties.RefreshRate / 1000 & " seconds ", LogLevel.Normal)
            Else
                timeroverflow = 0
            End If
            Try
                ' Unregistered bridges are not polled at all.
                If BridgeRow.Registered = False Then
                    CheckLightsinProgress = False
                    Exit Sub
                End If

                ' Both branches exit when Bridgereachable fails. Only a bridge already marked
                ' reachable resets counter when the check succeeds.
                If BridgeRow.Reachable Then
                    If Not Bridgereachable() Then
                        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("-A- UpdateBridgeCache Bridge " & BridgeRow.Name & " unreachable " & counter, LogLevel.Verbose)
                        CheckLightsinProgress = False
                        Exit Sub
                    Else
                        'bridge was reachable but might have gone unreachable last timer and now it is back again
                        counter = 0
                    End If
                Else
                    If Not Bridgereachable() Then
                        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("-B- UpdateBridgeCache Bridge " & BridgeRow.Name & " unreachable " & counter, LogLevel.Verbose)
                        CheckLightsinProgress = False
                        Exit Sub
                    End If
                End If

                ' Created once per cache; the first upgrade check fires after 30 seconds and then
                ' every hour.
                If UpgradeTimer Is Nothing Then
                    UpgradeTimer = New Threading.Timer(BridgeUpgrade, Nothing, 30000, 3600000)
                End If
                ' Fetches the bridge's full state from the root URL in one request; Nothing means
                ' the request produced no usable state.
                bridgecache = BridgeApi.GetJsonCommand(url, bridgecache, False, "")
                ' A failed fetch is handled as lost registration if BecameUnregistered says so;
                ' otherwise the row is just marked unreachable until a later poll succeeds.
                If bridgecache Is Nothing Then
                    If BecameUnregistered Then
                        HueTools.BridgeBecameUnregistered(BridgeRow)
                    Else
                        BridgeRow.Reachable = False
                        BridgeRow.AcceptChanges()
                    End If
                    CheckLightsinProgress = False
                    Exit Sub
                End If
                ' These fields are what the TriggerCheck calls below and CompleteBridgeConfig
                ' read, so they are set before either runs.
                config = bridgecache.config
                lights = bridgecache.lights
                groups = bridgecache.groups
                rules = bridgecache.rules
                sensors = bridgecache.sensors
                scenes = bridgecache.scenes
                resourcelinks = bridgecache.resourcelinks

                ' A bridge whose zigbee channel is not in the configured list destroys this cache
                ' and stops the poll.
                If bridgecache.config IsNot Nothing Then
                    If Not LanvalinProperties.zigbeechannels.Contains(CInt(bridgecache.config.zigbeechannel)) Then
                        SelfDestruct()
                        Exit Sub
                    End If
                End If
                ' config is read without a Nothing check here; if it is missing, the resulting
                ' exception lands in the Catch below and marks the bridge unreachable.
                If capabilities Is Nothing AndAlso VersionOK("1.15", config.apiversion) Then
                    capabilities = BridgeApi.GetJsonCommand(url & "capabilities", New Dictionary(Of String, Hue.Capabilities), True, "capabilitie")
                End If

                ' Syncs the row first so InitBridge and the checkers below see current bridge
                ' details.
                CompleteBridgeConfig()
                If Not BridgeInited() Then
                    InitBridge()
                End If
                ' Each checker receives this cache and works from the sections just loaded.
                MyLights.TriggerCheck(Me)
                MyGroups.TriggerCheck(Me)
                MyRules.TriggerCheck(Me)
                MySensors.TriggerCheck(Me)
                MyBridgeScenes.TriggerCheck(Me)

            Catch ex As Exception
                Log("Is Bridge " & BridgeRow.Name & " reachable? " & ex.Message, LogLevel._Error)
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
                ' Any failure during the poll marks the bridge unreachable, and the Reachable
                ' branch above then governs the next tick.
                BridgeRow.Reachable = False
                BridgeRow.AcceptChanges()
            End Try
            CheckLightsinProgress = False
        End If
    End Sub
#End Region
#Region "Check Bridge upgrades"
    ''' <summary>
    ''' Reads update state from the stored row, so it reflects the last CompleteBridgeConfig rather
    ''' than a fresh request.
    ''' </summary>
    Protected Overrides Sub CheckBridgeUpdate()
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("starting", LogLevel.Verbose)
        Dim bridgename As String = ""
        Dim [in] As String = ""
        Dim sen As String = ""
        Try
            ' For 1.20 bridges only the swupdate2 states "anyreadytoinstall" and
            ' "allreadytoinstall" count as an available update.
            If VersionOK("1.20", BridgeRow.apiversion) Then
                If BridgeRow.swupdate2.state = "anyreadytoinstall" Or BridgeRow.swupdate2.state = "allreadytoinstall" Then
                    ' The base key guards the adds, so the message set is built once until
                    ' something removes that key.
                    If Not LanvalinProperties.HourlyMessages.ContainsKey("CheckBridgeUpdate " & Bridgeserial) Then
                        bridgename = "the bridge " & BridgeRow.Name & " "
                        If LanvalinProperties.UpdateDevice Then
                            hs.SetDeviceString(LanvalinProperties.UpdateDeviceRef, "Update  for " & bridgename, False)
                        End If
                        LanvalinProperties.HourlyMessages.Add("CheckBridgeUpdate " & Bridgeserial, "An update is available for the Hue Bridge (" & BridgeRow.Name & ") -- . Use the configuration page to upgrade.")
                        LanvalinProperties.HourlyMessages.Add("CheckBridgeUpdate " & Bridgeserial & "-1", "The update affects " & bridgename)
                        LanvalinProperties.HourlyMessages.Add("CheckBridgeUpdate " & Bridgeserial & "-2", "Curent software version = " & BridgeRow.swversion & " Current API version = " & BridgeRow.apiversion)
                        If BridgeRow.swupdate.url <> "" Then LanvalinProperties.HourlyMessages.Add("CheckBridgeUpdate " & Bridgeserial & "-3", "For more information about this update go to '" & BridgeRow.swupdate.url & "' ")
                        ' The log lines are written only when the flag changes from False to True,
                        ' so a pending update is not logged every hour.
                        If Not UpdateBridgeAvailable Then
                            Log("An update is available for the Hue Bridge (" & BridgeRow.Name & "). Use the configuration page to upgrade.", LogLevel.Normal)
                            Log("The update affects " & bridgename, LogLevel.Normal)
                            Log("Curent software version = " & BridgeRow.swversion & " Current API version = " & BridgeRow.apiversion, LogLevel.Normal)
                        End If
                        Log("New firmware update: " & BridgeRow.swupdate2.bridge.ToString, LogLevel.Verbose)
                    End If
                    UpdateBridgeAvailable = True
                End If
            ElseIf VersionOK("1.4", BridgeRow.apiversion) Then
                If BridgeRow.swupdate.updatestate > 0 Then
                    If Not LanvalinProperties.HourlyMessages.ContainsKey("CheckBridgeUpdate " & Bridgeserial) Then
                        ' Device lists are joined with ", ". Example: bridge flagged, lights "1"
                        ' and "3", no sensors, name Living gives "the bridge Living and lightid:1,
                        ' 3".
                        If config.swupdate.devicetypes.lights IsNot Nothing Then [in] = String.Join(", ", config.swupdate.devicetypes.lights)
                        If config.swupdate.devicetypes.sensors IsNot Nothing Then sen = String.Join(", ", config.swupdate.devicetypes.sensors)
                        bridgename = If(config.swupdate.devicetypes.bridge.GetValueOrDefault(), "the bridge " & BridgeRow.Name & " ", "")
                        bridgename = bridgename & If([in] <> "", If(bridgename <> "", "and lightid:" & [in], "lightid:" & [in]), "")
                        bridgename = bridgename & If(sen <> "", If(bridgename <> "", "and sensorid:" & sen, "sensorid:" & sen), "")
                        If LanvalinProperties.UpdateDevice Then
                            hs.SetDeviceString(LanvalinProperties.UpdateDeviceRef, "Update " & config.swupdate.text & " for " & bridgename, False)
                        End If
                        LanvalinProperties.HourlyMessages.Add("CheckBridgeUpdate " & Bridgeserial, "An update is available for the Hue Bridge (" & BridgeRow.Name & ") -- " & config.swupdate.text & ". Use the configuration page to upgrade.")
                        LanvalinProperties.HourlyMessages.Add("CheckBridgeUpdate " & Bridgeserial & "-1", "The update affects " & bridgename)
                        LanvalinProperties.HourlyMessages.Add("CheckBridgeUpdate " & Bridgeserial & "-2", "Curent software version = " & BridgeRow.swversion & " Current API version = " & BridgeRow.apiversion)
                        If BridgeRow.swupdate.url <> "" Then LanvalinProperties.HourlyMessages.Add("CheckBridgeUpdate " & Bridgeserial & "-3", "For more information about this update go to '" & BridgeRow.swupdate.url & "' ")
                        If Not UpdateBridgeAvailable Then
                            Log("An update is available for the Hue Bridge (" & BridgeRow.Name & ") -- " & config.swupdate.text & ". Use the configuration page to upgrade.", LogLevel.Normal)
                            Log("The update affects " & bridgename, LogLevel.Normal)
                            Log("Curent software version = " & BridgeRow.swversion & " Current API version = " & BridgeRow.apiversion, LogLevel.Normal)
                            If BridgeRow.swupdate.url <> "" Then Log("For more information about this update go to " & BridgeRow.swupdate.url, LogLevel.Normal)
                        End If
                    End If
                    ' Any positive updatestate marks this bridge as having an update, whether or
                    ' not the messages were already present.
                    UpdateBridgeAvailable = True
                Else
                    ' When the update is gone, its message set is dropped; the "-3" key is removed
                    ' even if it was never added.
                    If LanvalinProperties.HourlyMessages.ContainsKey("CheckBridgeUpdate " & Bridgeserial) Then
                        LanvalinProperties.HourlyMessages.Remove("CheckBridgeUpdate " & Bridgeserial)
                        LanvalinProperties.HourlyMessages.Remove("CheckBridgeUpdate " & Bridgeserial & "-1")
                        LanvalinProperties.HourlyMessages.Remove("CheckBridgeUpdate " & Bridgeserial & "-2")
                        LanvalinProperties.HourlyMessages.Remove("CheckBridgeUpdate " & Bridgeserial & "-3")
                    End If
                End If
            Else
                ' Bridges below the 1.4 check always get this message and are flagged as having an
                ' update.
                Log("An update Is available For the Hue Bridge (" & BridgeRow.Name & ").Please use the Philips Hue app For upgrading.", LogLevel.Normal)
                Log("Curent software version = " & BridgeRow.swversion & " Current API version = " & BridgeRow.apiversion, LogLevel.Normal)
                UpdateBridgeAvailable = True
            End If
            ' Sets the shared update device to 1 when this bridge has an update.
            If LanvalinProperties.UpdateDevice And UpdateBridgeAvailable Then
                hs.SetDeviceValueByRef(LanvalinProperties.UpdateDeviceRef, 1, True)
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Updatedevice " & LanvalinProperties.UpdateDeviceRef & " has been set to updates available", LogLevel.Verbose)
            ElseIf LanvalinProperties.UpdateDevice And hs.DeviceValueEx(LanvalinProperties.UpdateDeviceRef) <> 0 Then
                Dim considerthis As Boolean = False
                For Each HC As HueCache In LanvalinProperties.HueBridgeCaches.Values
                    If HC.UpdateBridgeAvailable Then considerthis = True
                Next
                If Not considerthis Then
                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Updatedevice has been set to: no updates", LogLevel.Verbose)
                    hs.SetDeviceValueByRef(LanvalinProperties.UpdateDeviceRef, 0, True)
                    hs.SetDeviceString(LanvalinProperties.UpdateDeviceRef, "No updates", False)
                End If
            End If
        Catch ex As IO.FileLoadException
            'usually happens when Hue is upgraded during write on disk
        Catch ex As Exception
            ' The row's apiversion and updatestate are logged with the error to show which branch
            ' failed.
            Log(ex.Message, LogLevel._Error)
            Log("CheckBridgeUpdate Version " & BridgeRow.apiversion, LogLevel._Error)
            Log("CheckBridgeUpdate updatestate: " & BridgeRow.swupdate.updatestate, LogLevel._Error)
        End Try
    End Sub
#End Region

End Class
