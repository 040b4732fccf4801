Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Web
Imports System.Security.Permissions
Imports System.Threading
Imports System.Collections.Specialized
Imports HomeSeerAPI

Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Public Class web_config
    Inherits clsPageBuilder

    ''' <summary>
    ''' Set by PostMessage together with a "starttimer" command. The first "timer" postback after a
    ''' message only clears this flag, so the message stays up for one tick. The tick after that
    ''' blanks it and stops the timer, unless a bridge registration is still running.
    ''' </summary>
    Private TimerEnabled As Boolean
    ''' <summary>
    ''' True from the moment Registering starts a registration until a timer postback finds the
    ''' bridge registered or the tick count passes TimerMax. While it is true, the timer ticks poll
    ''' the bridge row instead of stopping.
    ''' </summary>
    Private BridgeRegistering As Boolean
    ''' <summary>
    ''' Serial of the bridge being registered. Each timer tick looks it up in MyBridgesTable, and it
    ''' is emptied again both on success and on timeout.
    ''' </summary>
    Private RegisteringBridge As String

    ''' <summary>
    ''' Number of timer ticks allowed without a successful registration. Because the test is
    ''' TimerCurrent &gt; TimerMax, the give-up happens on the 21st unsuccessful tick.
    ''' </summary>
    Private TimerMax As Integer = 20
    ''' <summary>
    ''' Counts unsuccessful registration ticks. It is reset to 0 on success and on timeout so the
    ''' next registration starts counting from scratch.
    ''' </summary>
    Private TimerCurrent As Integer = 0

    ''' <summary>
    ''' Holds "serial,lightID" keys of the lights ticked in the demo overlay. It lives as long as
    ''' this page object, so ticks survive postbacks and every rebuild of the overlay, and
    ''' GenerateDemo receives the whole list.
    ''' </summary>
    Private LightKeys As New List(Of String) ' needed for overlay controler
    Private NewGroup As Boolean = False

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub


    ''' <summary>
    ''' Handles every AJAX post from the page. The "id" field names the control that posted, and a
    ''' checkbox or text value arrives under the control's own name. Each case updates a global
    ''' setting, persists it with SQLiteFunctions.UpdateSettings, and queues any HTML changes in
    ''' divToUpdate or browser commands in pageCommands.
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        Dim parts As Collections.Specialized.NameValueCollection
        ' ParseQueryString decodes the url-encoded body. For example, "id=Debug&Debug=checked"
        ' gives parts("id") = "Debug" and parts("Debug") = "checked"; an unticked box sends some
        ' other value, which the cases treat as off.
        parts = HttpUtility.ParseQueryString(data)
        If parts("id") IsNot Nothing Then
            ' Select Case True runs the first case whose expression is True, so the order of the
            ' StartsWith tests decides which handler a prefixed id reaches.
            Select Case True
                ' Debug and Trace share the single value DebugTrace: 3 means debug, 4 means trace,
                ' 0 means neither. Ticking one therefore replaces the other; with DebugTrace at 4,
                ' ticking Debug sets 3 and trace is off. Unticking either box sets 0.
                Case parts("id") = "Debug"
                    If parts("Debug") = "checked" Then
                        DebugTrace = 3
                    Else
                        DebugTrace = 0
                    End If
                    ' Both the Debug and Trace cases persist under the same "Debug" key, because
                    ' they write the same variable.
                    SQLiteFunctions.UpdateSettings("Debug", DebugTrace)
                    ' SetTraceOptions runs after the globals and the stored setting have changed.
                    ' BuildTraceOptions(True) then sends the whole logging panel back as a div
                    ' update, so the other checkbox shows the shared value again.
                    SetTraceOptions(False)
                    BuildTraceOptions(True)
                Case parts("id") = "Trace"
                    If parts("Trace") = "checked" Then
                        DebugTrace = 4
                    Else
                        DebugTrace = 0
                    End If
                    SQLiteFunctions.UpdateSettings("Debug", DebugTrace)
                    ' Turning tracing on or off while both file and console logging are off
                    ' switches the console on, so trace output has somewhere to go. The check runs
                    ' in both branches.
                    If Not LogToConsole And Not LogToFile Then LogToConsole = True
                    SetTraceOptions(False)
                    BuildTraceOptions(True)
                Case parts("id") = "File"
                    If parts("File") = "checked" Then
                        LogToFile = True
                    Else
                        LogToFile = False
                    End If
                    SQLiteFunctions.UpdateSettings("LogToFile", LogToFile)
                    SetTraceOptions(False)
                    BuildTraceOptions(True)
                Case parts("id") = "Console"
                    If parts("Console") = "checked" Then
                        LogToConsole = True
                    Else
                        LogToConsole = False
                    End If
                    SQLiteFunctions.UpdateSettings("LogToConsole", LogToConsole)
                    SetTraceOptions(False)
                    BuildTraceOptions(True)
                ' Ticking the box creates the notification device and keeps its reference in
                ' UpdateDeviceRef. Unticking deletes the device through that same reference.
                Case parts("id") = "UpdateDevice"
                    If parts("UpdateDevice") = "checked" Then
                        UpdateDevice = True
                        UpdateDeviceRef = CreateUpdateDevice()
                        Log("Device created for notifying for Bridge and light firmware updates", LogLevel.Normal)
                    Else
                        UpdateDevice = False
                        hs.DeleteDevice(UpdateDeviceRef)
                        Log("Device removed, firmware updates will only be mentioned in the HS3 log", LogLevel.Normal)
                    End If
                    SQLiteFunctions.UpdateSettings("UpdateDevice", UpdateDevice)
                    ' The Miscellaneous panel is redrawn so the checkbox matches the stored state.
                    BuildMiscellaneousOptions(True)
                Case parts("id") = "ColorPicker"
                    If parts("ColorPicker") = "checked" Then
                        ColorPicker = True
                        ' AddColorPicker and RemoveColorPicker change the devices at once; the
                        ' flag is saved afterwards.
                        AddColorPicker()
                        Log("Colorpicker enabled for Hue enabled devices", LogLevel.Normal)
                    Else
                        ColorPicker = False
                        RemoveColorPicker()
                        Log("Colorpicker disabled for Hue enabled devices", LogLevel.Normal)
                    End If
                    SQLiteFunctions.UpdateSettings("ColorPicker", ColorPicker)
                ' Only the flag and a log line change here; no devices are touched in this case.
                Case parts("id") = "SimpleDimmer"
                    If parts("SimpleDimmer") = "checked" Then
                        SimpleDimmer = True
                        Log("Dimmer switch device showing 'simple' status", LogLevel.Normal)
                    Else
                        SimpleDimmer = False
                        Log("Dimmer switch device showing 'extended' status", LogLevel.Normal)
                    End If
                    SQLiteFunctions.UpdateSettings("SimpleDimmer", SimpleDimmer)
                ' The Miscellaneous panel is rebuilt because its UpdateDevice row is only drawn
                ' while DisableUpdateBridge is False. BuildBridgelist also skips its upgrade rows
                ' while this is True, but that only shows on the next full page build.
                Case parts("id") = "DisableUpdateBridge"
                    If parts("DisableUpdateBridge") = "checked" Then
                        DisableUpdateBridge = True
                        Log("Plugin will no longer check for updates and upgrade of bridges and lights", LogLevel.Normal)
                    Else
                        DisableUpdateBridge = False
                        Log("Plugin will check for updates and upgrades of bridges and lights", LogLevel.Normal)
                    End If
                    SQLiteFunctions.UpdateSettings("DisableUpdateBridge", DisableUpdateBridge)
                    BuildMiscellaneousOptions(True)
                ' Both branches convert the light-level devices first and save the setting last.
                ' Only switching back to standard values also refreshes the devices of every
                ' registered bridge.
                Case parts("id") = "LightLevelLux"
                    If parts("LightLevelLux") = "checked" Then
                        LightLevelLux = True
                        DeviceConvertLighlevel()
                        Log("Plugin will show lux lightlevel values at the next update of devices ", LogLevel.Normal)
                    Else
                        LightLevelLux = False
                        DeviceConvertLighlevel()
                        Log("Plugin will show standard lightlevel values at the next update of devices", LogLevel.Normal)
                        For Each row In GetRegisteredBridges()
                            RefreshDevices(row)
                        Next
                    End If
                    SQLiteFunctions.UpdateSettings("LightLevelLux", LightLevelLux)
                ' Ticking removes the extra light devices of luminaires. Unticking removes nothing
                ' and instead refreshes the devices of every registered bridge.
                Case parts("id") = "LimitLuminairs"
                    If parts("LimitLuminairs") = "checked" Then
                        LimitLuminairs = True
                        RemoveLuminaireLightDevices()
                        Log("Plugin will only use the luminaire and lightsource groups ", LogLevel.Normal)
                    Else
                        LimitLuminairs = False
                        Log("Plugin will use the detail light devices for the luminaires", LogLevel.Normal)
                        For Each row In GetRegisteredBridges()
                            RefreshDevices(row)
                        Next
                    End If
                    SQLiteFunctions.UpdateSettings("LimitLuminairs", LimitLuminairs)
                ' Only the flag and a log line change here; nothing is sent to the devices.
                Case parts("id") = "NotOnForHueSatCT"
                    If parts("NotOnForHueSatCT") = "checked" Then
                        NotOnForHueSatCT = True
                        Log("devices wil not respond with 'on' to changes in Hue/Sat and CT when off", LogLevel.Normal)
                    Else
                        NotOnForHueSatCT = False
                        Log("devices wil switch to 'on' with changes of Hue/Sat/CT when off", LogLevel.Normal)
                    End If
                    SQLiteFunctions.UpdateSettings("NotOnForHueSatCT", NotOnForHueSatCT)
                ' Here the setting is saved before DeviceConvertCan_Dim runs, and the same order
                ' is used for ShowKelvin and DimPercentage. LightLevelLux is the reverse: it
                ' converts first and saves afterwards.
                Case parts("id") = "Can_DimDevices"
                    If parts("Can_DimDevices") = "checked" Then
                        Can_DimDevices = True
                        Log("Devices will be set with Can_Dim ", LogLevel.Normal)
                    Else
                        Can_DimDevices = False
                        Log("Can_Dim will be disabled on devices", LogLevel.Normal)
                    End If
                    SQLiteFunctions.UpdateSettings("Can_DimDevices", Can_DimDevices)
                    DeviceConvertCan_Dim()
                Case parts("id") = "ShowKelvin"
                    If parts("ShowKelvin") = "checked" Then
                        ShowKelvin = True
                        Log("CT Devices will show Kelvin values ", LogLevel.Normal)
                    Else
                        ShowKelvin = False
                        Log("CT Devices will show Mired values", LogLevel.Normal)
                    End If
                    SQLiteFunctions.UpdateSettings("ShowKelvin", ShowKelvin)
                    DeviceConvertCT()
                Case parts("id") = "DimPercentage"
                    If parts("DimPercentage") = "checked" Then
                        DimPercentage = True
                        Log("Light and group Devices will show dim values in percentages ", LogLevel.Normal)
                    Else
                        DimPercentage = False
                        Log("Light and group Devices will show standard dim values", LogLevel.Normal)
                    End If
                    SQLiteFunctions.UpdateSettings("DimPercentage", DimPercentage)
                    DeviceConvertDim()
                ' Only ticking calls DeviceGroupHide. Unticking just stores the flag, so groups
                ' that are already hidden are not changed by this case.
                Case parts("id") = "HideSensorGroups"
                    If parts("HideSensorGroups") = "checked" Then
                        HideSensorGroups = True
                        Log("Sensor groups will be hidden ", LogLevel.Normal)
                        DeviceGroupHide()
                    Else
                        HideSensorGroups = False
                        Log("Sensor groups will be visible", LogLevel.Normal)

                    End If
                    SQLiteFunctions.UpdateSettings("HideSensorGroups", HideSensorGroups)

                ' BuildButton("btnScan") gives the button the id "obtnScan", which this prefix
                ' test matches.
                Case parts("id").StartsWith("obtnScan") ' recheck the bridgeserver for bridgses
                    ' A due time of 0 makes ScanTimer fire at once, and the period then becomes
                    ' 300000 ms, which is five minutes between later scans.
                    ScanTimer.Change(0, 300000) ' change timer to trigger at once and next trigger in long period
                    Log("Pressed button for immediate scan for bridges - scanning started", LogLevel.Normal)
                    PostMessage("Scanning started, please check log for updates")
                ' The register button id is "oBridgeReg_" & Name & "_" & serial, for example
                ' "oBridgeReg_btnBridge_ABC123". The serial is therefore element 2 of the split,
                ' as long as the serial itself holds no underscore.
                Case parts("id").StartsWith("oBridgeReg") ' register the bridge
                    Dim id As String
                    id = parts("id").Split("_")(2) ' word = bridge serial
                    ' PostMessage sets TimerEnabled before Registering starts the spinner, so the
                    ' first timer tick only clears that flag and then polls the bridge.
                    PostMessage("Trying to register, please press button on Bridge")
                    Registering("btnBridge", id, True)
                ' The remove button id is "oBridgedeReg_" & serial, so the serial is element 1.
                ' The earlier "oBridgeReg" test never catches it, because "oBridged" and
                ' "oBridgeR" differ at the eighth character.
                Case parts("id").StartsWith("oBridgedeReg") 'deregister bridge
                    Dim id As String
                    id = parts("id").Split("_")(1)
                    deregister("btnBridge", id, True)
                    ' A full page reload redraws the bridge list after a bridge has been removed.
                    pageCommands.Add("refresh", "true")   ' ask client browser To Do the refresh
                ' The TouchLink id is "oTouchLink_<serial>". LampStealer's result must equal
                ' "success" exactly, and the status text is placed after the button inside the
                ' same div.
                Case parts("id").StartsWith("oTouchLink") 'get light using touchlink
                    Dim id As String
                    id = parts("id").Split("_")(1) ' word = bridge serial
                    If LampStealer(id) = "success" Then
                        BuildLampStealerButton("TouchLink", id, True, "TouchLink signal send")
                    Else
                        BuildLampStealerButton("TouchLink", id, True, "Sending TouchLink signal failed, check log?")
                    End If
                ' DumpBridge runs before the button is rebuilt with the "Dump Created" text. The
                ' text is shown even if the dump did not produce anything.
                Case parts("id").StartsWith("oDump") ' dump bridge 
                    Dim id As String
                    id = parts("id").Split("_")(1) ' word = bridge serial
                    DumpBridge(id)
                    BuildDumpButton("Dump", id, True, "Dump Created")
                ' A demo needs at least one light in LightKeys. With an empty list the overlay is
                ' redrawn with a warning and nothing is generated. On success the Miscellaneous
                ' panel is rebuilt so the DemoGenerated flag can show "Demo created".
                Case parts("id").StartsWith("DemoBtn")
                    Log("Pressed button for Creating demo ", LogLevel.Normal)
                    If LightKeys.Count > 0 Then
                        DemoGenerated = GenerateDemo(LightKeys)
                        BuildMiscellaneousOptions(True)
                    Else
                        BuildOverlayInnerHTML(True, "You need to select at least one light! (more lights preferred)")
                    End If


                ' After the conversion the whole page reloads, because the conversion row is only
                ' drawn while NeedConvertDimDevices is True.
                Case parts("id").StartsWith("oConvertDimDevices")
                    ConvertDimDevices()
                    pageCommands.Add("refresh", "true")
                Case parts("id").StartsWith("oExportLampmodels")
                    ExportTypesandModels()
                ' Cancelling only logs and redraws the Miscellaneous panel. LightKeys keeps its
                ' ticks for the next time the overlay is opened.
                Case parts("id").StartsWith("Democancel")
                    Log("Pressed button for cancel demo ", LogLevel.Normal)
                    BuildMiscellaneousOptions(True)
                ' Example: id "oDemoLight_ABC123_7" becomes "ABC123_7" and is split into serial
                ' "ABC123" and light "7". The key stored is "ABC123,7".
                Case parts("id").StartsWith("oDemoLight")
                    Dim IdString As String
                    IdString = parts("id").Replace("oDemoLight_", "")
                    Dim words() As String = IdString.Split("_")
                    ' The checkbox value is posted under its name, which is the id without the
                    ' leading "o". Removing one character turns "oDemoLight_ABC123_7" into
                    ' "DemoLight_ABC123_7", and that key is used to read the value.
                    IdString = parts.Item(parts("id").Remove(0, 1))
                    Dim BrServer As String = words(0) ' word = bridge serial
                    Dim LightID As String = words(1)
                    Dim LightKey As String = BrServer & "," & LightID
                    ' The Contains checks keep each key at most once, and removing a key that is
                    ' absent does nothing. The overlay is then redrawn so the ticked cells show in
                    ' bold red.
                    If IdString = "checked" Then
                        If Not LightKeys.Contains(LightKey) Then LightKeys.Add(LightKey)
                    Else
                        If LightKeys.Contains(LightKey) Then LightKeys.Remove(LightKey)
                    End If
                    BuildOverlayInnerHTML(True, "")
                ' The upgrade button id is "oUpgrade_<serial>". The upgrade request is a PUT to
                ' the bridge's BaseURL plus "/config".
                Case parts("id").StartsWith("oUpgrade_")
                    ' upgrading bridge
                    Dim bserial As String
                    bserial = parts("id").Split("_")(1)
                    Dim burl As String = MyBridgesTable.FindByBridgeSerial(bserial).BaseURL & "/config"
                    Dim myUri As New Uri(burl)
                    Dim thePage As String
                    ' Chr(34) is a double quote. When VersionOK accepts "1.20" against the
                    ' bridge's apiversion, the body is {"swupdate2": {"install":true}}. Otherwise
                    ' it is {"swupdate": {"updatestate":3}}. This matches the two update checks in
                    ' BuildBridgelist, where the older one offers the button when updatestate is
                    ' 2.
                    If VersionOK("1.20", MyBridgesTable.FindByBridgeSerial(bserial).apiversion) Then
                        'Version 20
                        thePage = SendRequest(myUri, Encoding.UTF8.GetBytes("{" & Chr(34) & "swupdate2" & Chr(34) & ": {" & Chr(34) & "install" & Chr(34) & ":true}}"), "application/json", "PUT")
                    Else
                        'Version 14
                        thePage = SendRequest(myUri, Encoding.UTF8.GetBytes("{" & Chr(34) & "swupdate" & Chr(34) & ": {" & Chr(34) & "updatestate" & Chr(34) & ":3}}"), "application/json", "PUT")
                    End If

                    ' The page reloads only when the bridge reply contains "success". The user
                    ' message and the log line are written in either case.
                    If thePage.Contains("success") Then
                        pageCommands.Add("refresh", "true")
                    End If
                    PostMessage("Upgrade request has been send. Bridge might be offline for a few minutes.")
                    Log("Upgrade of bridge " & MyBridgesTable.FindByBridgeSerial(bserial).Name & " has started.", LogLevel.Normal)
                ' Starts a scan for new lights on one bridge, identified by the serial after
                ' "oScanNewLights_".
                Case parts("id").StartsWith("oScanNewLights_")
                    ' scan for new lights
                    Dim bserial As String
                    bserial = parts("id").Split("_")(1)
                    Dim myUri As Uri
                    Dim burl As String
                    Dim thePage As String = ""
                    ' For a Philips bridge an empty POST to "/lights" starts the search. For any
                    ' other bridge, permitjoin = 120 is PUT to "/config" through
                    ' DeCONZ.BridgeConfig.
                    If MyBridgesTable.FindByBridgeSerial(bserial).Philips Then
                        burl = MyBridgesTable.FindByBridgeSerial(bserial).BaseURL & "/lights"
                        myUri = New Uri(burl)
                        thePage = SendRequest(myUri, Encoding.UTF8.GetBytes(""), "application/json", "POST")
                    Else
                        burl = MyBridgesTable.FindByBridgeSerial(bserial).BaseURL & "/config"
                        Dim parmsconfig As New DeCONZ.BridgeConfig
                        parmsconfig.permitjoin = 120
                        SendJsonCommand(burl, parmsconfig, "PUT", Nothing)
                    End If

                    PostMessage("scanning For New lights started, allow 2 minutes to find them.")
                    Log("Scanning New lights started. If New lights are found the plugin will add them automatically", LogLevel.Normal)

                    ' 120000 ms is the two minutes promised in the message. Each press creates a
                    ' new timer and attaches ScanNewLightsNow to it, and scanning is set before
                    ' the timer is enabled.
                    timer = New System.Timers.Timer(0 + 120000)
                    scanning = True
                    AddHandler timer.Elapsed, AddressOf ScanNewLightsNow
                    timer.Enabled = True

                ' Sensors are scanned with an empty POST to "/sensors", whatever the bridge's
                ' Philips flag says. The reply is only written to the log when verbose tracing is
                ' on.
                Case parts("id").StartsWith("oScanNewSensors_")
                    'scan for new sensors (only deConz)
                    Dim bserial As String
                    bserial = parts("id").Split("_")(1)
                    Dim myUri As Uri
                    Dim burl As String
                    Dim thePage As String = ""

                    burl = MyBridgesTable.FindByBridgeSerial(bserial).BaseURL & "/sensors"
                    myUri = New Uri(burl)
                    thePage = SendRequest(myUri, Encoding.UTF8.GetBytes(""), "application/json", "POST")

                    ' parms is empty string

                    If TrSwitchAll.TraceVerbose Then Log("Scanning sensors started " & thePage, LogLevel.Verbose)

                    PostMessage("scanning For New sensors started, allow 2 minutes to find them.")
                    Log("Scanning New sensors started. If New lights are found the plugin will add them automatically", LogLevel.Normal)

                    ' Uses the same two-minute timer and the same ScanNewLightsNow handler as the
                    ' light scan.
                    timer = New System.Timers.Timer(0 + 120000)
                    scanning = True
                    AddHandler timer.Elapsed, AddressOf ScanNewLightsNow
                    timer.Enabled = True


                ' Any numeric text is accepted and CInt rounds it; "12.5" becomes 12 by
                ' round-half-to-even. Text that is not numeric leaves the old value and stores
                ' nothing.
                Case parts("id").StartsWith("oTransition")
                    Dim chgTransition As String = parts("Transition")
                    If IsNumeric(chgTransition) Then
                        TransitionOn_Off = CInt(chgTransition)
                        SQLiteFunctions.UpdateSettings("TransitionOn_Off", TransitionOn_Off)
                    End If
                    BuildTextBox("Transition", True, TransitionOn_Off <> 0, "", "#eeeeee")
                ' The value is typed in seconds and stored in milliseconds. It must be above 0.9,
                ' so "2.5" becomes 2500 and "0.5" is ignored. UpdateTimer.Change uses the new
                ' value both as the due time and as the period, so the next poll waits a full new
                ' interval.
                Case parts("id").StartsWith("oRefreshRate")
                    Dim chgRefreshRate As String = parts("RefreshRate")
                    If IsNumeric(chgRefreshRate) AndAlso CDbl(chgRefreshRate) > 0.9 Then
                        RefreshRate = CInt(Math.Round(chgRefreshRate * 1000))
                        SQLiteFunctions.UpdateSettings("RefreshRate", RefreshRate)
                        UpdateTimer.Change(RefreshRate, RefreshRate)
                        If TrSwitchAll.TraceVerbose Then Log("Refreshrate changed to " & RefreshRate, LogLevel.Verbose)
                    End If
                    BuildTextBox("RefreshRate", True, RefreshRate <> 0, "", "#eeeeee")
                ' Accepts 1 to 254: the value must be above 0 and at most 254. "254" is taken and
                ' "255" leaves the old value. CInt rounds fractions, so "12.5" is stored as 12.
                Case parts("id").StartsWith("oStandardDim")
                    Dim chgStandardDim As String = parts("StandardDim")
                    If IsNumeric(chgStandardDim) AndAlso (CDbl(chgStandardDim) <= 254 And CDbl(chgStandardDim) > 0) Then
                        StandardDim = CInt(chgStandardDim)
                        SQLiteFunctions.UpdateSettings("StandardDim", StandardDim)
                        If TrSwitchAll.TraceVerbose Then Log("StandardDim changed to " & StandardDim, LogLevel.Verbose)
                    End If
                    BuildTextBox("StandardDim", True, StandardDim <> 0, "", "#eeeeee")
                ' The hue step must be above 0 and at most 65535. Rejected text keeps the old
                ' StandardHue.
                Case parts("id").StartsWith("oStandardHue")
                    Dim chgStandardHue As String = parts("StandardHue")
                    If IsNumeric(chgStandardHue) AndAlso (CDbl(chgStandardHue) > 0 And CDbl(chgStandardHue) <= 65535) Then
                        StandardHue = CInt(chgStandardHue)
                        SQLiteFunctions.UpdateSettings("StandardHue", StandardHue)
                        If TrSwitchAll.TraceVerbose Then Log("StandardHue changed to " & StandardHue, LogLevel.Verbose)
                    End If
                    BuildTextBox("StandardHue", True, StandardHue <> 0, "", "#eeeeee")
                ' The saturation step must be above 0 and at most 254, the same range as the dim
                ' step.
                Case parts("id").StartsWith("oStandardSat")
                    Dim chgStandardSat As String = parts("StandardSat")
                    If IsNumeric(chgStandardSat) AndAlso (CDbl(chgStandardSat) > 0 And CDbl(chgStandardSat) <= 254) Then
                        StandardSat = CInt(chgStandardSat)
                        SQLiteFunctions.UpdateSettings("StandardSat", StandardSat)
                        If TrSwitchAll.TraceVerbose Then Log("StandardSat changed to " & StandardSat, LogLevel.Verbose)
                    End If
                    BuildTextBox("StandardSat", True, StandardSat <> 0, "", "#eeeeee")
                ' The colour-loop duration must be above 0 and at most 255. The text box for it is
                ' only drawn when DeConzBridgeCaches holds entries.
                Case parts("id").StartsWith("oStandardColorLoopSpeed")
                    Dim chgStandardColorLoopSpeed As String = parts("StandardColorLoopSpeed")
                    If IsNumeric(chgStandardColorLoopSpeed) AndAlso (CDbl(chgStandardColorLoopSpeed) > 0 And CDbl(chgStandardColorLoopSpeed) <= 255) Then
                        StandardColorLoopSpeed = CInt(chgStandardColorLoopSpeed)
                        SQLiteFunctions.UpdateSettings("StandardColorLoopSpeed", StandardColorLoopSpeed)
                        If TrSwitchAll.TraceVerbose Then Log("StandardColorLoopSpeed changed to " & StandardColorLoopSpeed, LogLevel.Verbose)
                    End If
                    BuildTextBox("StandardColorLoopSpeed", True, StandardColorLoopSpeed <> 0, "", "#eeeeee")
                Case parts("id").StartsWith("oDemoLight")
                    Dim IdString As String
                    IdString = parts("id").Replace("oDemoLight_", "")
                    Dim words() As String = IdString.Split("_")
                    IdString = parts.Item(parts("id").Remove(0, 1))
                    Dim BrServer As String = words(0) ' word = bridge serial
                    Dim LightID As String = words(1)
                    Dim LightKey As String = BrServer & "," & LightID
                    If IdString = "checked" Then
                        If Not LightKeys.Contains(LightKey) Then LightKeys.Add(LightKey)
                    Else
                        If LightKeys.Contains(LightKey) Then LightKeys.Remove(LightKey)
                    End If
                    BuildOverlayInnerHTML(True, "")
                ' This case is reached by the periodic "id=timer" post that GetPagePlugin
                ' registers. It either ends the display of a posted message or advances the
                ' polling of a bridge registration.
                Case parts("id").StartsWith("timer") ' timer for refreshing spinner
                    ' The first tick after PostMessage only clears the flag, so the message stays
                    ' up for at least one interval.
                    If TimerEnabled = True Then
                        TimerEnabled = False ' first run needs to clear timer ; timer is started by bridge reg button       
                    Else
                        ' On later ticks with no registration running, the message area is blanked
                        ' and the browser is told to stop posting ticks.
                        If Not BridgeRegistering Then
                            divToUpdate.Add("message", "&nbsp")
                            pageCommands.Add("stoptimer", "")
                        End If
                    End If
                    If BridgeRegistering Then
                        ' Each tick rereads the Registered flag of the bridge row, which is set
                        ' once RegisterBridge succeeds.
                        If MyBridgesTable.FindByBridgeSerial(RegisteringBridge).Registered Then ' bridge is registered
                            ' turn off timer and update page
                            pageCommands.Add("stoptimer", "")
                            pageCommands.Add("stopspinner", "spin")
                            BridgeRegistering = False
                            TimerCurrent = 0
                            PostMessage("Bridge Is registered; Devices are created. Please refesh page to check groups")
                            BuildBridgeButton("btnBridge", RegisteringBridge, True)
                            RegisteringBridge = ""
                            ' After the success message and the rebuilt button are queued, the
                            ' postback waits two seconds before adding the reload command.
                            Thread.Sleep(2000)
                            pageCommands.Add("refresh", "true")   ' ask client browser To Do the refresh
                        Else
                            ' Example: with ticks coming every 3000 ms, 21 unsuccessful ticks take
                            ' about a minute. The spinner and timer are then stopped and the
                            ' register button is drawn again for another try.
                            TimerCurrent = TimerCurrent + 1
                            If TimerCurrent > TimerMax Then
                                BridgeRegistering = False
                                TimerCurrent = 0
                                pageCommands.Add("stopspinner", "spin")
                                pageCommands.Add("stoptimer", "")
                                PostMessage("Bridge Not registered; press the button on this page and ress button on bridge to register bridge")
                                ' Reset button !!
                                BuildBridgeButton("btnBridge", RegisteringBridge, True)
                                RegisteringBridge = ""
                            End If
                        End If
                    End If
                ' Ids that no case matches are only written to the log at Debug level.
                Case Else
                    Log(parts("id"), LogLevel.Debug)

            End Select
        End If
        ' Every posted field is logged at Debug level. Keys that are Nothing, which come from
        ' values posted without a name, are skipped.
        For Each key As String In parts.Keys
            If Not IsNothing(key) Then
                Log("Config:" & key & ": " & parts.Item(key), LogLevel.Debug)
            End If
        Next
        ' The returned string comes from the base class, which is called after all updates and
        ' commands above have been queued.
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

    ''' <summary>
    ''' Builds the full configuration page: header, error area, timer handler, then either a guest
    ''' notice or BuildContent, then footer. CurrentPage is pointed at this object so other code can
    ''' reach the page that is currently built.
    ''' </summary>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Dim stb As New StringBuilder
        Dim instancetext As String = ""
        Try
            ' reset clears what the page builder held from the previous build before the new
            ' header and body are added.
            Me.reset()
            CurrentPage = Me
            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            If queryString <> "" Then
                parts = HttpUtility.ParseQueryString(queryString)
            End If
            ' When an instance name is set, it is added to the page title, for example " -
            ' Upstairs".
            If Instance <> "" Then
                instancetext = " - " & Instance
            End If
            Me.AddHeader(hs.GetPageHeader(pageName, IFACE_NAME & instancetext, "", "", False, True, False, False, False))

            stb.Append(clsPageBuilder.DivStart("pluginpage", ""))
            'place an error message area on the page if there is an error. (optional)
            stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            stb.Append(clsPageBuilder.DivEnd)

            ' The 3000 ms interval is set before AddAjaxHandlerPost adds the handler that posts
            ' "id=timer". Those posts drive the timer case in postBackProc.
            RefreshIntervalMilliSeconds = 3000 ' refresh 
            stb.Append(AddAjaxHandlerPost("id=timer", pageName))


            ' When the HomeSeer rights check for USER_GUEST succeeds, only a notice is shown and
            ' no configuration content is built.
            If hs.WEBCheckUserRights(USER_GUEST) Then
                stb.Append("Access not allowed, please check back with authorised user")
            Else
                stb.Append(BuildContent())
            End If
            stb.Append(clsPageBuilder.DivEnd)

            Me.AddBody(stb.ToString)
            Me.AddFooter(hs.GetPageFooter(False))
            ' The default footer is suppressed because hs.GetPageFooter has already been added.
            Me.suppressDefaultFooter = True
            Return Me.BuildPage()
        Catch ex As Exception
            Log(" Building page: " & ex.Message, LogLevel._Error)
            Return "error - " & Err.Description & "<br>"
        End Try
    End Function

    ''' <summary>
    ''' Form for bridge status and options like add bridge, access code etc
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BuildContent() As String
        ' Wraps the tab control in a titled table with a message row. On any exception it returns
        ' the HTML built so far plus the error text.
        Dim stb As New StringBuilder
        Try
            stb.Append("<table  border='0' width='1000px'>")
            stb.Append("<tr ><td class='tableheader' colspan='6' style='font-size:17px;height:35px;text-align:center;font-weight:bold;' >Configuration of LanvalinHue plugin</td></tr>")
            stb.Append("<tr ><td clas='tablecell' colspan='6'align='center' style='color:#FF0000; font-size:14pt; height:30px;'><strong><div id='message'>&nbsp</div></strong></td></tr>")
            If TrSwitchAll.TraceVerbose Then Log("A. Starting buildcontent", LogLevel.Verbose)

            stb.Append("</table>")
            stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='1000'>")
            stb.Append(" <tr><td width='1000' align='center' style='color:#FF0000; font-size:14pt; height:25px;'><strong><div id='message'>&nbsp;</div></strong></tr>")
            stb.Append("<tr ><td class='tableheader' colspan='3' ></td></tr>")

            ' Until PluginInited is True only a notice is drawn, so no bridge, light or option
            ' controls can post back.
            If Not PluginInited Then
                stb.Append("  <tr><td class='tablecolumn' width='270'>Plugin is not in ready state yet, bridge unreachable?</td></tr>")
            Else
                stb.Append("  <tr><td class='tablecolumn' style='font-size:12px;height:25px;font-weight:normal;width='270'>" & BuildTabs() & "</td></tr>")
            End If

            stb.Append(" </td></tr></table>")
            Return stb.ToString
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            Return stb.ToString & " Webconfig: Error: BuildContent: - " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Tabs control with three tabs for bridges & lights, non-instance options, trace options
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildTabs() As String
        ' Builds three tabs: bridges with light options, miscellaneous options, and logging
        ' options. All of their HTML is generated now, at page build. If any builder throws,
        ' Nothing is returned, and BuildContent then adds nothing for the tabs.
        Dim stb As New StringBuilder
        Dim tbs As New clsJQuery.jqTabs("oTabs", PageName)
        Try

            ' postOnTabClick makes each tab change post to the page. Such posts reach postBackProc
            ' like any other control post.
            tbs.postOnTabClick = True

            ''''''''''''''''''''''''First page:bridges and lights'''''''''''''''''''''''''
            Dim tb As New clsJQuery.Tab
            tb.tabTitle = "Bridge and lights"
            tb.tabDIVID = "oTabConfig"
            tb.tabContent = "<div id='TabPresets_div'>" & _
                             BuildBridgelist() & _
                            "<BR>" & BuildLightOptions() & _
                             "</div>"
            tbs.tabs.Add(tb)
            tbs.postOnTabClick = True
            ''''''''''''''''''''''''Second page:miscellaneous '''''''''''''''''''''''''
            tb = New clsJQuery.Tab
            tb.tabTitle = "Miscellaneous"
            tb.tabDIVID = "oTabMisc"
            tb.tabContent = "<div id='TabPresets_div'>" & _
                            BuildMiscellaneousOptions() & _
                             "</div>"
            tbs.tabs.Add(tb)

            ''''''''''''''''''''''''Third page:trace options '''''''''''''''''''''''''
            tb = New clsJQuery.Tab
            tb.tabTitle = "Trace Options"
            tb.tabDIVID = "oTabTraces"
            tb.tabContent = "<div id='TabScenes_div'>" & _
                             BuildTraceOptions() & _
                             "</div>"
            tbs.tabs.Add(tb)

        Catch ex As Exception
            Log("creativity:" & ex.Message, LogLevel._Error)
            Return Nothing
        End Try
        Return tbs.Build
    End Function

    ''' <summary>
    ''' Bridgelist opens with a button to add a new bridge, then the known bridges
    ''' </summary>
    ''' <param name="Rebuilding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildBridgelist(Optional ByVal Rebuilding As Boolean = False) As String
        ' Lists every bridge sorted by Name. Each gets a first row with info and a register or
        ' remove button. Registered reachable bridges also get scan, TouchLink and dump controls,
        ' and an upgrade row when an update is reported.
        Dim stb As New StringBuilder
        Dim ErrorVal As String = ""

        stb.Append("<table  border='0' width='1000px'>")
        stb.Append("  <tr ><td class='tablecellfirst' colspan='6' style='font-size:17px;height:35px;text-align:center;font-weight:bold;'>Bridge info</td></tr>")
        ' An empty filter with sort "Name ASC" returns all rows in alphabetical order.
        For Each myBridge As HueDataSet.MyBridgesTableRow In MyBridgesTable.Select("", "Name ASC")
            If myBridge.Reachable Then
                stb.Append(" <tr><td  class='tablecellinside' colspan='3' style='height:30px;'>" & BuildBridgeButton("btnBridge", myBridge.BridgeSerial) & "</td>")
                If TrSwitchAll.TraceVerbose Then Log("B. Button has been build for " & myBridge.BridgeSerial, LogLevel.Verbose)
                ' Only registered bridges get the scan, TouchLink, dump and upgrade controls; an
                ' unregistered reachable bridge gets an empty filler cell.
                If myBridge.Registered Then
                    stb.Append(" <td   class='tablecellinside' colspan='1' style='height:30px;'>" & BuildButton("ScanNewLights_" & myBridge.BridgeSerial) & "<BR>" & BuildButton("ScanNewSensors_" & myBridge.BridgeSerial) & "</td>")
                    If TrSwitchAll.TraceVerbose Then Log("C. Scanbutton build", LogLevel.Verbose)
                    ' TouchLink is offered only for Philips bridges. For other bridges an empty
                    ' cell is opened so the dump button, or the row end, still lands in the same
                    ' column.
                    If myBridge.Philips Then
                        stb.Append(" <td  class='tablecellinside' colspan='1' >" & BuildLampStealerButton("TouchLink", myBridge.BridgeSerial)) ' TouchLink included 
                    Else
                        stb.Append(" <td  class='tablecellinside' colspan='1' >")
                    End If

                    If DumpEnabled Then
                        stb.Append(BuildDumpButton("Dump", myBridge.BridgeSerial, False, "") & "</td></tr>")
                    Else
                        stb.Append("</td></tr>")
                    End If

                    ' Upgrade in row 4 part 2 (middle) if available. Check and remember which bridge for POST
                    ' only needed for version 1.3 or higher
                    If TrSwitchAll.TraceVerbose Then Log("D. Check api: " & myBridge.apiversion, LogLevel.Verbose)
                    ' The 1.20 branch is tested first, so a bridge that passes both version checks
                    ' is judged only by swupdate2. Both branches are skipped while
                    ' DisableUpdateBridge is True.
                    If myBridge.Philips And VersionOK("1.20", myBridge.apiversion) And Not DisableUpdateBridge Then
                        If myBridge.swupdate2 IsNot Nothing Then ' prevents a crash (object error) when swupdate is empty
                            If TrSwitchAll.TraceVerbose Then Log("D1. bridgerow update check start", LogLevel.Verbose)
                            ' The swupdate2 state values "anyreadytoinstall" and
                            ' "allreadytoinstall" both show the upgrade row; any other state, such
                            ' as none pending, shows nothing.
                            If myBridge.swupdate2.state = "anyreadytoinstall" Or myBridge.swupdate2.state = "allreadytoinstall" Then
                                If TrSwitchAll.TraceVerbose Then Log("E. bridgerow update found! ", LogLevel.Verbose)
                                stb.Append("<tr > <td class='tablecellinside' colspan='3'  style='height:30px;' ><span style=color:red ; >An update is available for bridge and/or lights of " & myBridge.Name & ". Press button to upgrade</span>")
                                stb.Append("<td class='tablecellinside' colspan='3' >" & BuildButton("Upgrade_" & myBridge.BridgeSerial) & "</td></tr>")
                            End If
                        Else
                            If TrSwitchAll.TraceVerbose Then Log("E. bridgerow swupdate is empty!: Error " & myBridge.apiversion, LogLevel.Verbose)
                        End If
                    ElseIf myBridge.Philips And VersionOK("1.4", myBridge.apiversion) And Not DisableUpdateBridge Then
                        If myBridge.swupdate IsNot Nothing Then ' prevents a crash (object error) when swupdate is empty
                            If TrSwitchAll.TraceVerbose Then Log("D1. bridgerow update check start", LogLevel.Verbose)
                            If myBridge.swupdate.updatestate = 2 Then
                                If TrSwitchAll.TraceVerbose Then Log("E. bridgerow update found! ", LogLevel.Verbose)
                                stb.Append("<tr > <td class='tablecellinside' colspan='3'  style='height:30px;' ><span style=color:red ; >An update is available for bridge and/or lights of " & myBridge.Name & ". Press button to upgrade</span>")
                                stb.Append("<td class='tablecellinside' colspan='3' >" & BuildButton("Upgrade_" & myBridge.BridgeSerial) & "</td></tr>")
                            End If
                        Else
                            If TrSwitchAll.TraceVerbose Then Log("E. bridgerow swupdate is empty!: Error " & myBridge.apiversion, LogLevel.Verbose)
                        End If
                    End If
                Else
                    stb.Append(" <td class='tablecellinside' colspan='3' ></td></tr>")
                End If
            Else
                If TrSwitchAll.TraceVerbose Then Log("B1. bridge unreachable", LogLevel.Verbose)
                stb.Append(" <td  class='tablecellinside' colspan='3' style='height:30px;'>" & BuildBridgeButton("btnBridge", myBridge.BridgeSerial) & "</td>")
                stb.Append(" <td  class='tablecellinside' colspan='4' > </td></tr>")

            End If

        Next
        stb.Append("  <tr><td class='tablecelllast' colspan='3'style='height:30px;'>Scan for new bridges now</td>")
        stb.Append("  <td class='tablecelllast' colspan='3' style='height:30px;'>" & BuildButton("btnScan") & "</td></tr>")
        stb.Append("  <tr ><td  colspan='5' style='height:10px;'> </td></tr>")
        stb.Append("</table>")
        ' With Rebuilding True, the list is queued as a div update for "Bridgelist_div" and an
        ' empty string is returned. Otherwise it is wrapped in a div with that id, so a later
        ' rebuild has a target to replace. The other panel builders follow the same pattern.
        If Rebuilding Then
            divToUpdate.Add("Bridgelist_div", stb.ToString)
            Return ""
        Else
            Return ("<div id='Bridgelist_div'>" & stb.ToString & "</div>")
        End If
    End Function

    ''' <summary>
    ''' Lightoptions control information (notifying and changing of devices values by transition)
    ''' </summary>
    ''' <param name="Rebuilding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildLightOptions(Optional ByVal Rebuilding As Boolean = False) As String
        ' Builds the panel of default values for lights (poll rate, transition, dim, hue,
        ' saturation and colour-loop steps) and the device display options. It uses the same
        ' Rebuilding pattern as BuildBridgelist, with "LightOptions_div".
        Dim stb As New StringBuilder
        Dim ErrorVal As String = ""

        stb.Append("<table  border='0' width='1000px'>")
        stb.Append("<col width='450' > <col width='50' ><col width='500' >")
        stb.Append("  <tr ><td class='tablecellfirst' colspan='3' style='font-size:17px;height:35px;text-align:center;font-weight:bold;'>Standard settings for lights</td></tr>")
        stb.Append("  <tr><td class='tablecellinside'  style='height:30px;'>Polling frequency (seconds, 1 decimal place) for checking status of lights</td>")
        ' RefreshRate is held in milliseconds and shown in seconds with one decimal: 2500 appears
        ' as "2.5", with the decimal separator of the current culture.
        stb.Append(" <td class='tablecellinside' colspan='2'>" & BuildTextBox("RefreshRate", "", False, (RefreshRate / 1000).ToString("N1"), "#eeeeee") & "</td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>Standard transition time that will set for dim, on and off actions</td>")
        stb.Append(" <td class='tablecellinside' style='height:30px;' colspan='2'>" & BuildTextBox("Transition", "", False, TransitionOn_Off, "#eeeeee") & " </td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>Standard dim step for devices (1 to 254)</td>")
        stb.Append(" <td class='tablecellinside' colspan='2'>" & BuildTextBox("StandardDim", "", False, StandardDim, "#eeeeee") & "</td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>Standard hue step for devices (1 to 65535)</td>")
        stb.Append(" <td class='tablecellinside'  colspan='2'>" & BuildTextBox("StandardHue", "", False, StandardHue, "#eeeeee") & "</td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>Standard saturation steps for devices (1 to 254)</td>")
        stb.Append(" <td class='tablecellinside' colspan='2' >" & BuildTextBox("StandardSat", "", False, StandardSat, "#eeeeee") & "</td></tr>")
        ' The colour-loop row appears only when at least one entry exists in DeConzBridgeCaches.
        If DeConzBridgeCaches.Count > 0 Then
            stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>Standard duration colorloop deCONZ devices (1..255)<br>  1 = very fast - 255 is very slow</td>")
            stb.Append(" <td class='tablecellinside' colspan='2' >" & BuildTextBox("StandardColorLoopSpeed", "", False, StandardColorLoopSpeed, "#eeeeee") & "</td></tr>")
        End If
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>Use percentage for dim values instead of standard values. This is for device handling only, LanvalinHue actions for events still expect the range from 1 to 254 for dimming</td>")
        stb.Append(" <td class='tablecellinside' colspan='2' >" & BuildCheckBoxOptions("DimPercentage") & "</td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>Use Kelvin values instead of Mired colour temperature</td>")
        stb.Append(" <td class='tablecellinside' colspan='2' >" & BuildCheckBoxOptions("ShowKelvin") & "</td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>Enable Can_Dim for lights (will disable usage of sliders in HSTouch)</td>")
        stb.Append(" <td class='tablecellinside' colspan='2' >" & BuildCheckBoxOptions("Can_DimDevices") & "</td></tr>")

        ' The one-time conversion button is drawn only while NeedConvertDimDevices reports that
        ' there is something to convert.
        If NeedConvertDimDevices() Then
            stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>Convert all dim devices at once </td>")
            stb.Append(" <td class='tablecellinside'  >" & BuildButton("ConvertDimDevices") & "</td>")
            stb.Append(" <td class='tablecellinside'  > This is a one time conversion which  will join the dim device with the on/off devices. Please first check your events, triggers and actions if you use the brightness device. Events using the LanvalinHue actions will not have to be changed. If no events are addressing the brightness devices then please press this button. </td></tr>")
        End If

        stb.Append("  <tr ><td class='tablecelllast' colspan='3'  style='height:10px;'></td></tr>")
        stb.Append("  <tr ><td colspan='3'  style='height:10px;'></td></tr>")
        stb.Append("</table>")
        If Rebuilding Then
            divToUpdate.Add("LightOptions_div", stb.ToString)
            Return ""
        Else
            Return ("<div id='LightOptions_div'>" & stb.ToString & "</div>")
        End If
    End Function

    ''' <summary>
    ''' paragraph with trace options
    ''' </summary>
    ''' <param name="Rebuilding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildTraceOptions(Optional ByVal Rebuilding As Boolean = False) As String
        ' Builds the logging panel with the Debug, Trace, Console and File checkboxes. Every
        ' logging case in postBackProc rebuilds it with Rebuilding True into "TraceOptions_div".
        Dim stb As New StringBuilder
        Dim ErrorVal As String = ""

        stb.Append("<table  border='0' width='1000px'>")
        stb.Append("<col width='180' > <col width='820' >")
        stb.Append("  <tr ><td class='tablecellfirst' colspan='2' style='font-size:17px;height:35px;text-align:center;font-weight:bold;'>Logging options</td></tr>")
        stb.Append("  <tr><td class='tablecellinside' colspan='2' style='height:30px;'>Standard the plugin will log standard items to the HS3 log and console, like needed statusupdates, important warnings and major errors.</td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildCheckBoxOptions("Debug") & "</td>")
        stb.Append("  <td class='tablecellinside' style='height:30px;'>Enabling debug will send extra information to the HS3 log and the console - or the plugins logfile if enabled. For best perfomance, disable this option.</td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildCheckBoxOptions("Trace") & "</td>")
        stb.Append("  <td class='tablecellinside' style='height:30px;'>Enabling trace will send detailed trace information to console or plugin logfile if enabled. This logging will not be send to the HS3 log, but only to console and/or file. When enabled, the output will default to console. <br>")
        stb.Append("  Enabling this option should only be enabled when there is a suspected issue in the plugin and more information is needed. For normal operation it is better to disable this function for best performance. </td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildCheckBoxOptions("Console") & "</td>")
        stb.Append("  <td class='tablecellinside' style='height:30px;'>Enabling the this option will send logging to the plugin console which you can show through the manage plugins page (a restart of the plugin might be needed after enabling the developer mode). There will be two versions of the logfile in the logs directory, a current version and a last version.<br>")
        stb.Append("  Enabling this option might help you finding an issue because all logging from the plugin is showing in the console, without mixing with other plugins or HS3. Normally,leave this option off for best performance </td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildCheckBoxOptions("File") & "</td>")
        stb.Append("  <td class='tablecellinside' style='height:30px;'>Enabling the logfile will send the loginformation to the plugin logfile. There will be two versions of the logfile in the logs directory, a current version and a last version.<br>")
        stb.Append("  Enabling this option is only needed when there is a reason to look back in the log, for instance when asked by the plugin author. Otherwise, leave this option off for better performance </td></tr>")

        stb.Append("  <tr ><td Class='tablecelllast' colspan='2' style='height:10px;'></td></tr>")
        stb.Append("  <tr ><td  colspan='2' style='height:20px;'></td></tr>")
        stb.Append("</table>")
        If Rebuilding Then
            divToUpdate.Add("TraceOptions_div", stb.ToString)
            Return ""
        Else
            Return ("<div id='TraceOptions_div'>" & stb.ToString & "</div>")
        End If
    End Function

    ''' <summary>
    ''' Misc options for this instance of the plugin bridge and device shortcut
    ''' </summary>
    ''' <param name="Rebuilding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildMiscellaneousOptions(Optional ByVal Rebuilding As Boolean = False) As String
        ' Builds the Miscellaneous panel. Several rows appear only under conditions: the
        ' UpdateDevice row while bridge checks are enabled, the luminaire row when any luminaire
        ' light exists, the sensor-group row when a deCONZ bridge is known, and the demo row when
        ' qualifying lights exist.
        Dim stb As New StringBuilder
        Dim ErrorVal As String = ""

        stb.Append("<table  border='0' width='1000px'>")
        stb.Append("<col width='250' >")

        If TrSwitchAll.TraceVerbose Then Log("F. build Miscellaneous options", LogLevel.Verbose)
        stb.Append("  <tr ><td class='tablecellfirst' colspan='2' style='font-size:17px;height:35px;text-align:center;font-weight:bold;'>Miscellaneous options</td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildCheckBoxOptions("LightLevelLux") & "</td>")
        stb.Append("  <td class='tablecellinside' style='height:30px;'>With this option enabled the values for Philips light level devices (motion sensor) will be shown in lux value instead of the values from Philips.  </td></tr>")
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildCheckBoxOptions("DisableUpdateBridge") & "</td>")
        stb.Append("  <td class='tablecellinside' style='height:30px;'>Enabling this option will prevent the plugin from checking the bridge to see if updates are available. The plugin does not upgrade the bridge automatically, so use this only if you want to protect yourself from pressing the upgrade button on this page.  </td></tr>")
        ' The UpdateDevice checkbox is hidden while DisableUpdateBridge is True. This is why
        ' postBackProc rebuilds this panel when that option changes.
        If Not DisableUpdateBridge Then
            stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildCheckBoxOptions("UpdateDevice") & "</td>")
            stb.Append("  <td class='tablecellinside' style='height:30px;'>Enabling this option will create a virtual device that will reflect if there is a update for the Hue bridge available.this way you can create events to send out a message if a new update is available  </td></tr>")
        End If
        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildCheckBoxOptions("ColorPicker") & "</td>")
        stb.Append("  <td class='tablecellinside' style='height:30px;'>On the deviceutility page you can use the colorpicker to set the color of the device directly. In large configurations (multiple bridges; more then 50 lights etc.) using the colorpicker can cause considerable delays when buildin up the pages. Disabling the color picker will then help in speeding up the build of the page again.   </td></tr>")
        If TrSwitchAll.TraceVerbose Then Log("G. checking luminaires and dimmmerswitches", LogLevel.Verbose)
        ' The DataTable filter selects lights whose LuminaireUniqueID is not empty; a single match
        ' is enough to show the row.
        If MyLightsTable.Select("LuminaireUniqueID <> ''").Count > 0 Then
            stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildCheckBoxOptions("LimitLuminairs") & "</td>")
            stb.Append("  <td class='tablecellinside' style='height:30px;'>You can hide the extra lights that are internal to a Philips luminaire (Hue Beyond, Phoenix). With enabling this option, you will remove the extra devices created in HS3. You can still address them in the scenes though.</td></tr>")
        End If
        If DeConzBridgeCaches.Count > 0 Then
            stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildCheckBoxOptions("HideSensorGroups") & "</td>")
            stb.Append("  <td class='tablecellinside' style='height:30px;'>The deCONZ interface connects a default group to sensors that mostly are no use when this plugin is used. Unless you are adding lights to these groups, they will be empty groups. Enable this option to hide these groups. </td></tr>")
        End If

        stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>" & BuildButton("ExportLampmodels") & "</td>")
        stb.Append("  <td class='tablecellinside' style='height:30px;'>Lamp models are changing fast. New models, when used are automatically added to your configuration. The plugin author might ask for a list of your models in use, so he can update the list for everyone to use. With pressing this button two files will be created in your logs directory, which you then can send as txt files to the author.  </td></tr>")
        ' This uses the same filter as BuildOverlayInnerHTML, so the demo button appears exactly
        ' when the overlay would list at least one light. DemoGenerated adds the bold "Demo
        ' created" label.
        If MyLightsTable.Select("refhue<>0 or LuminaireUniqueID<> ''", "Name ASC").Count > 0 Then
            stb.Append("  <tr><td class='tablecellinside' style='height:30px;'>&nbsp" & BuildOverlay() & IIf(DemoGenerated, "<b>Demo created</b>!", "") & "</td>")
            stb.Append("  <td class='tablecellinside' style='height:30px;'>With this option you can (re) generate a demo set on selected lights, which will create sample presets, scenes and animmations, to help you understand the concepts of creativity  </td></tr>")
        End If
        stb.Append("  <tr ><td class='tablecelllast' colspan='2' style='height:10px;'></td></tr>")
        stb.Append("  <tr ><td  colspan='2' style='height:10px;'></td></tr>")
        stb.Append("</table>")
        If Rebuilding Then
            divToUpdate.Add("Miscellaneous_div", stb.ToString)
            Return ""
        Else
            Return ("<div id='Miscellaneous_div'>" & stb.ToString & "</div>")
        End If
    End Function

    ''' <summary>
    ''' Textbox for bridge or luminair 
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="BridgeSerial"></param>
    ''' <param name="Rebuilding"></param>
    ''' <param name="Text"></param>
    ''' <param name="bgColor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildTextBox(ByVal Name As String, ByVal BridgeSerial As String, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Text As String = "", Optional ByVal bgColor As String = "#eeeeee") As String
        ' The form field name is Name and the element id is "o" & Name. For example, the
        ' RefreshRate box posts id "oRefreshRate" with its value under "RefreshRate", and that is
        ' how the postBackProc cases read it.
        Dim txtbx As New clsJQuery.jqTextBox(Name, "text", Text, PageName, 10, False)
        Dim content As String = ""
        txtbx.id = "o" & Name
        ' Only a non-empty text replaces the size passed to the constructor, and the new size is
        ' the text length; "2.5" gives a size of 3.
        If Text <> "" Then
            txtbx.size = Text.Length
        End If

        ' The tooltip and styling are chosen from the start of Name, so several boxes of one kind
        ' can share a rule.
        If Name.StartsWith("GrpName") OrElse Name.StartsWith("BridgeName") Then
            txtbx.toolTip = "You can change this name"
            txtbx.AddStyle(" font-weight: bold; ")
        End If
        If Name.StartsWith("Tran") Then
            txtbx.toolTip = "Transitiontime is given in 10ths of seconds. A value of 10 is one second"
        End If
        If Name.StartsWith("Refresh") Then
            txtbx.toolTip = "Refresh rate is given in seconds. Minimum is 2 seconds to prevent flooding networks"
        End If

        If Name.StartsWith("BridgeIP") Then
            txtbx.toolTip = "Please enter the IP address of the bridge"
        ElseIf Not Name.StartsWith("Bridge") And Not Name.StartsWith("Grp") Then

        End If

        content = txtbx.Build
        Return content
    End Function

    ''' <summary>
    ''' calls buildbutton
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="BridgeSerial"></param>
    ''' <param name="Rebuilding"></param>
    ''' <param name="Content"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildLampStealerButton(ByVal Name As String, ByVal BridgeSerial As String, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Content As String = "") As String
        ' The id "oTouchLink_<serial>" is what postBackProc splits at index 1. The surrounding div
        ' "TouchLink_<serial>_div" is the target the postback refills with the button and a status
        ' text.
        Dim strValue As String = "Submit"
        Dim str As String
        Dim sbutton As New clsJQuery.jqButton(Name & "_" & BridgeSerial, "", PageName, True)
        sbutton.id = "o" & Name & "_" & BridgeSerial
        sbutton.label = "TouchLink (Forced include light)"
        sbutton.toolTip = "Please switch on bulb and hold it near (12 inch/30 cm)  the bridge. Then press this button"
        sbutton.submitForm = False

        str = sbutton.Build
        ' With Rebuilding True, the button and its content are queued for the div and the bare
        ' button HTML is returned; otherwise the HTML is wrapped in that div.
        If Rebuilding Then
            divToUpdate.Add(Name & "_" & BridgeSerial & "_div", str & "&nbsp" & Content)
        Else
            str = "<div id='" & Name & "_" & BridgeSerial & "_div'>" & str & "&nbsp" & Content & "</div>" ' Name & "_DIV = rebuilding div, used in POSSTBACK
        End If
        Return str
    End Function

    ''' <summary>
    ''' Calls buildbutton for dump button
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="BridgeSerial"></param>
    ''' <param name="Rebuilding"></param>
    ''' <param name="Content"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildDumpButton(ByVal Name As String, ByVal BridgeSerial As String, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Content As String = "") As String
        ' Mirrors BuildLampStealerButton. The id "oDump_<serial>" is handled by the oDump case,
        ' which rebuilds "Dump_<serial>_div" with "Dump Created".
        Dim strValue As String = "Submit"
        Dim str As String
        Dim sbutton As New clsJQuery.jqButton(Name & "_" & BridgeSerial, "", PageName, True)
        sbutton.id = "o" & Name & "_" & BridgeSerial
        sbutton.label = "Create dump"
        sbutton.toolTip = "Selective function only"
        sbutton.submitForm = False

        str = sbutton.Build
        If Rebuilding Then
            divToUpdate.Add(Name & "_" & BridgeSerial & "_div", str & "&nbsp" & Content)
        Else
            str = "<div id='" & Name & "_" & BridgeSerial & "_div'>" & str & "&nbsp" & Content & "</div>" ' Name & "_DIV = rebuilding div, used in POSSTBACK
        End If
        Return str
    End Function

    ''' <summary>
    ''' creates row 1 of the bridges in the bridgelist
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="BridgeSerial"></param>
    ''' <param name="Rebuilding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks> 
    Private Function BuildBridgeButton(ByVal Name As String, ByVal BridgeSerial As String, Optional ByVal Rebuilding As Boolean = False) As String
        ' Produces two divs: "<Name>_<serial>_2div" holds the bridge info and
        ' "<Name>_<serial>_div" holds the button. Registering and the timer case later replace the
        ' button div by these ids.
        Dim errorstring As String = "Submit"
        Dim sBridgeInfo As String = ""
        ' sTemp closes the current table cell and opens another, so the returned HTML fills two
        ' cells: the info first, then the button.
        Dim sTemp As String = "</td><td class='tablecellinside' colspan='1' >"
        Dim str As String = ""
        Try
            Dim sButton As clsJQuery.jqButton
            Dim myBridge As HueDataSet.MyBridgesTableRow
            ' An unknown serial returns Nothing, which adds nothing to the concatenated row.
            myBridge = MyBridgesTable.FindByBridgeSerial(BridgeSerial)
            If myBridge Is Nothing Then
                Return Nothing
            End If
            ' Three states are handled: reachable and not registered gives a register button,
            ' reachable and registered gives a remove button, and unreachable gives a remove
            ' button with a not-reachable note.
            If myBridge.Registered = False And myBridge.Reachable Then
                ' first row with bridge info and register button
                sButton = New clsJQuery.jqButton("BridgeReg_" & BridgeSerial, "", PageName, True)
                str = ""
                errorstring = "Register Bridge"
                If myBridge.Reachable Then
                    sBridgeInfo = "&nbsp Bridge on IP address: " & myBridge.IPAddress
                Else
                    sBridgeInfo = "Bridge on " & myBridge.IPAddress & " is not reachable at the moment"
                End If
                sButton.submitForm = False
                ' The id includes Name as well as the serial, which is why the oBridgeReg case
                ' reads the serial at split index 2 instead of 1.
                sButton.id = "oBridgeReg_" & Name & "_" & BridgeSerial
                sButton.label = errorstring
                str = sButton.Build
                If Rebuilding Then
                    divToUpdate.Add(Name & "_" & BridgeSerial & "_2div", sBridgeInfo)
                    divToUpdate.Add(Name & "_" & BridgeSerial & "_div", str)
                Else
                    str = "<div id='" & Name & "_" & BridgeSerial & "_2div'>" & sBridgeInfo & "</div>" & sTemp & "<div id='" & Name & "_" & BridgeSerial & "_div'>" & str & "</div>" ' Name & "_DIV = rebuilding div, used in POSSTBACK
                End If
                Return str

            ElseIf myBridge.Reachable Then      ' button must be remove button, only if the bridge is reackeable
                errorstring = "Remove Bridge"
                sButton = New clsJQuery.jqButton("BridgedeReg_" & BridgeSerial, "", PageName, True)
                sButton.submitForm = False
                sButton.id = "oBridgedeReg_" & BridgeSerial
                sButton.label = errorstring
                sBridgeInfo = "Registered to " & myBridge.Name & " at " & myBridge.IPAddress
                str = sButton.Build
            Else                                ' bridge is not reachable (perhaps wrong ip)
                errorstring = "Remove Bridge"
                sButton = New clsJQuery.jqButton("BridgedeReg_" & BridgeSerial, "", PageName, True)
                sButton.submitForm = False
                sButton.id = "oBridgedeReg_" & BridgeSerial
                sButton.label = errorstring
                sBridgeInfo = myBridge.Name & " not reachable( " & myBridge.IPAddress & ")"
                str = sButton.Build
            End If
            ' Registered and unreachable bridges share this output step; in rebuild mode the info
            ' and the button are queued as two separate div updates.
            If Rebuilding = True Then
                divToUpdate.Add(Name & "_" & BridgeSerial & "_" & "2" & "div", sBridgeInfo)
                divToUpdate.Add(Name & "_" & BridgeSerial & "_" & "div", str)
            Else
                str = "<div id='" & Name & "_" & BridgeSerial & "_2div'>" & sBridgeInfo & "</div>" & sTemp & "<div id='" & Name & "_" & BridgeSerial & "_div'>" & str & "</div>" ' Name & "_DIV = rebuilding div, used in POSSTBACK
            End If
        Catch ex As Exception
            ' On error, the error text is returned in place of the cells, so the page still
            ' renders.
            Log(BridgeSerial & " - -" & ex.Message, LogLevel._Error)
            Return "Error - " & ex.Message
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Spinner to show when a bridge is registering
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="BridgeSerial"></param>
    ''' <param name="rebuilding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Registering(ByVal name As String, ByVal BridgeSerial As String, ByVal rebuilding As Boolean) As String
        ' Starts registering a bridge and shows a spinner in place of its button.
        ' BridgeRegistering and RegisteringBridge are set before RegisterBridge is called, so the
        ' timer ticks triggered by "starttimer" already know which bridge row to poll.
        Dim str As String = ""
        Dim str2 As New clsJQuery.jqDynSpinner("spin")
        Log("Starting registration bridge " & name, LogLevel.Verbose)
        ' The spinner id "spin" is the one the timer case stops with the "stopspinner" command.
        str2.left = -1
        str2.radius = 20
        str = "Registering Bridge --> Press Button On bridge"
        BridgeRegistering = True
        RegisteringBridge = BridgeSerial
        pageCommands.Add("starttimer", "")        ' start active refresh
        RegisterBridge(MyBridgesTable.FindByBridgeSerial(BridgeSerial)) ' start registration
        Dim vs As String = str2.Build & "&nbsp" & str
        ' The div key matches the button div from BuildBridgeButton, so the register button is
        ' replaced by the spinner and its prompt.
        divToUpdate.Add(name & "_" & BridgeSerial & "_div", vs)
        Return vs
    End Function

    ''' <summary>
    ''' start de-registration
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="BridgeSerial"></param>
    ''' <param name="rebuilding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function deregister(ByVal name As String, ByVal BridgeSerial As String, ByVal rebuilding As Boolean) As String
        ' Deregisters the bridge if its serial is known, otherwise only logs. In both cases it
        ' returns the rebuilt bridge button.
        Dim myBridge As HueDataSet.MyBridgesTableRow = MyBridgesTable.FindByBridgeSerial(BridgeSerial)
        If myBridge IsNot Nothing Then
            DeregisterBridge(myBridge)
        Else
            Log("DeRegistering bridge failed, Bridge seems to be unknown?", LogLevel.Normal)
        End If
        ' The one-second pause happens before the button is rebuilt from the bridge row's current
        ' Registered and Reachable values.
        Thread.Sleep(1000)
        Return BuildBridgeButton(name, BridgeSerial, rebuilding)       ' remove button to register can add bridge only one bridge can be added at a time
    End Function

    ''' <summary>
    ''' Diverse checkboxes
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="Rebuilding"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BuildCheckBoxOptions(ByVal Name As String, Optional ByVal Rebuilding As Boolean = False) As String
        ' Builds one option checkbox whose checked state and label come from the matching global.
        ' A name that is not listed gets no label and stays unticked.
        Dim str As String
        Dim cbx As New clsJQuery.jqCheckBox(Name, Name, PageName, True, False)
        ' Debug shows as ticked only when DebugTrace is exactly 3 and Trace only when it is
        ' exactly 4, so at most one of the two can appear ticked.
        If Name = "Debug" Then
            cbx.checked = IIf(DebugTrace = 3, True, False)
            cbx.label = "Enable Debugging"
        End If
        If Name = "File" Then
            cbx.checked = IIf(LogToFile, True, False)
            cbx.label = "Send log to file"
        End If
        If Name = "Console" Then
            cbx.checked = IIf(LogToConsole, True, False)
            cbx.label = "Send log to Console"
        End If
        If Name = "Trace" Then
            cbx.checked = IIf(DebugTrace = 4, True, False)
            cbx.label = "Enable detailed tracing"
        End If
        If Name = "UpdateDevice" Then
            cbx.checked = UpdateDevice
            cbx.label = "Use a device for notifying bridge updates"
        End If
        If Name = "ColorPicker" Then
            cbx.checked = ColorPicker
            cbx.label = "Use colorpicker on Hue enabled lights"
        End If
        If Name = "SimpleDimmer" Then
            cbx.checked = SimpleDimmer
            cbx.label = "Show 'simple' dimmer switch values."
        End If
        If Name = "DisableUpdateBridge" Then
            cbx.checked = DisableUpdateBridge
            cbx.label = "Disable upgrade bridge checks"
        End If
        If Name = "LimitLuminairs" Then
            cbx.checked = LimitLuminairs
            cbx.label = "Use only group devices for  Luminaires (Beyond, Phoenix etc)"
        End If
        If Name = "Can_DimDevices" Then
            cbx.checked = Can_DimDevices
            cbx.label = "Enable Can_dim for lights (HSTouch sliders will not work with this option set)"
        End If
        If Name = "ShowKelvin" Then
            cbx.checked = ShowKelvin
            cbx.label = "Show Kelvin values instead of Mired values for CT"
        End If
        If Name = "DimPercentage" Then
            cbx.checked = DimPercentage
            cbx.label = "Show percentage for dimming instead of standard values"
        End If
        If Name = "LightLevelLux" Then
            cbx.checked = LightLevelLux
            cbx.label = "Show Lux values on lightlevel devices"
        End If
        If Name = "HideSensorGroups" Then
            cbx.checked = HideSensorGroups
            cbx.label = "Hide bridge groups bound to sensors"
        End If
        cbx.submitForm = False
        ' Unlike buttons and text boxes, the id is Name with no "o" prefix, which is why
        ' postBackProc compares parts("id") directly to names such as "Debug" or "ShowKelvin".
        cbx.id = Name

        str = cbx.Build
        ' In rebuild mode the checkbox is queued for "<Name>_div"; otherwise it is wrapped in that
        ' div.
        If Rebuilding Then
            divToUpdate.Add(Name & "_div", str)
        Else
            str = clsPageBuilder.DivStart(Name & "_div", "") & str & clsPageBuilder.DivEnd()
        End If
        cbx = Nothing
        Return str
    End Function

    ''' <summary>
    ''' The id is "o" &amp; Name, which produces the prefixed ids that postBackProc tests, such as
    ''' "oScanNewLights_&lt;serial&gt;" or "oConvertDimDevices". The default label is "Submit", and
    ''' the width is set from the final label length; "Upgrade bridge" gives 14 × 11 = 154.
    ''' </summary>
    Public Function BuildButton(ByVal Name As String) As String
        Dim strValue As String = "Submit"
        Dim sbutton As clsJQuery.jqButton
        sbutton = New clsJQuery.jqButton(Name, "", PageName, False)
        sbutton.submitForm = False
        sbutton.width = 20
        sbutton.height = 20
        sbutton.id = "o" & Name
        sbutton.label = strValue
        ' Names containing "Add" get an image button instead of a text button; names starting with
        ' "GrpAdd" are also positioned and get a tooltip.
        If Name.Contains("Add") Then
            sbutton.imagePathNormal = "images/HomeSeer/ui/Add.png"
            sbutton.imagePathPressed = "images/HomeSeer/ui/Add.png"
            If Name.StartsWith("GrpAdd") Then
                sbutton.AddStyle(" display:inline-block; position: absolute; left: 88%; top: 0%; ")
                sbutton.toolTip = "Add new group on this bridge"
            End If
        End If
        If Name.Contains("Upgrade_") Then
            sbutton.toolTip = "Upgrade bridge"
            sbutton.label = "Upgrade bridge"
            sbutton.width = sbutton.label.Length * 11
        End If
        If Name = "btnScan" Then
            sbutton.label = "Start scan"
            sbutton.width = sbutton.label.Length * 11
            sbutton.toolTip = "Scan the network for available bridges"
        End If
        ' The serial after the first underscore selects the bridge row, and its Philips flag
        ' decides between the "lights" and "devices" wording. The label "Scan new lights" is 15
        ' characters, so the width becomes 165.
        If Name.StartsWith("ScanNewLights") Then
            If MyBridgesTable.FindByBridgeSerial(Name.Split("_")(1)).Philips Then
                sbutton.toolTip = "Scan for new lights"
                sbutton.label = "Scan new lights"
            Else
                sbutton.toolTip = "Scan for new devices"

                sbutton.label = "Scan new devices"
            End If
            sbutton.width = sbutton.label.Length * 11
        End If
        If Name.StartsWith("ScanNewSensors") Then

            sbutton.toolTip = "Scan for new sensors"
            sbutton.label = "Scan new sensors"
            sbutton.width = sbutton.label.Length * 11
        End If

        ' Any name starting with "Demo" gets the Create Demo label; 11 characters × 10 gives a
        ' width of 110.
        If Name.StartsWith("Demo") Then
            sbutton.label = "Create Demo"
            sbutton.toolTip = "Create new demo set"
            sbutton.width = sbutton.label.Length * 10
        End If
        If Name.StartsWith("ConvertDimDevices") Then
            sbutton.label = "Convert all Dim devices"
            sbutton.toolTip = "Join seperated Dim devices with on/off device of the same light"
            sbutton.width = sbutton.label.Length * 10
        End If
        If Name.StartsWith("ExportLampmodels") Then
            sbutton.label = "Export lampmodels "
            sbutton.toolTip = "For sending to the plugin author"
            sbutton.width = sbutton.label.Length * 10
        End If

        Return sbutton.Build
    End Function

    ''' <summary>
    ''' build a overlay to select the lights that can be used for creating a demo set
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BuildOverlay() As String
        ' Wraps the light-selection grid in an overlay that opens from the "Create demo set"
        ' button on the Miscellaneous panel.
        Dim stb As New StringBuilder
        Dim Ov1 As New clsJQuery.jqOverlay("ov1", PageName, False, "")
        Ov1.toolTip = "select the lights to be used for the demo set"
        Ov1.label = "Create demo set"
        ' The inner HTML sits in "OverlayInner_div", which is the key BuildOverlayInnerHTML uses
        ' when the oDemoLight, DemoBtn and overlay rebuild postbacks redraw it.
        Ov1.overlayHTML = clsPageBuilder.DivStart("OverlayInner_div", "") & BuildOverlayInnerHTML() & clsPageBuilder.DivEnd
        Return Ov1.Build
    End Function

    ''' <summary>
    ''' builds the inner part of the overlay for lights selection
    ''' </summary>
    ''' <param name="Rebuilding"></param>
    ''' <param name="message"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BuildOverlayInnerHTML(Optional ByVal Rebuilding As Boolean = False, Optional ByVal message As String = "") As String
        ' Lays out one checkbox per qualifying light in a grid of four columns. Ticked lights are
        ' drawn in bold red, and an optional message plus the Cancel and Create buttons follow the
        ' grid.
        Dim stb As New StringBuilder
        stb.Append("<table border='0' width='670' style='font-size:8px; font-weight:italic; color:red;'>")
        stb.Append("<col width='150' height='20'> <col width='150' height='20'> <col width='150' height='20'> <col width='150'  height='20'>")
        stb.Append(" <tr><td class='tablecellfirst' style='font-size:17px;height:35px;text-align:center;font-weight:bold;'  colspan='4'>")
        stb.Append("<b>Select light(s) for the demo set</b>")
        stb.Append("</tr><tr>")
        Dim j As Integer = 0
        Dim i As Integer = 1

        ' k is the number of lights divided by 4, rounded by CInt to even. For example, 10 lights
        ' give 2.5, which becomes 2, and 14 lights give 3.5, which becomes 4.
        Dim k As Integer = CInt(MyLightsTable.Select("refhue<>0 or LuminaireUniqueID<> ''", "Name ASC").Count / 4)
        For Each LightRow As HueDataSet.MyLightsTableRow In MyLightsTable.Select("refhue<>0 or LuminaireUniqueID<> ''", "Name ASC")
            ' The name "DemoLight_<serial>_<ID>" is where the postback reads the ticked value. The
            ' id gets an "o" prefix so the oDemoLight case can recognise it.
            Dim myBtn As New clsJQuery.jqCheckBox("DemoLight_" & LightRow.BridgeSerial & "_" & LightRow.ID, LightRow.Name, PageName, True, False) 'Add checkbox selected if light included for creating demo
            Dim LightKey As String = LightRow.BridgeSerial & "," & LightRow.ID ' word = bridge serial
            myBtn.id = "o" & myBtn.name
            ' The ticked state comes from LightKeys, so a redraw keeps what the user already
            ' selected.
            myBtn.checked = LightKeys.Contains(LightKey)
            ' Cells in rows numbered below k use tablecellinside and the remaining rows use
            ' tablecelllast. With 10 lights (k = 2) only the first row gets tablecellinside.
            If i < k Then
                stb.Append("<td class='tablecellinside' " & IIf(LightKeys.Contains(LightKey), " style=color:red;font-weight:bold;'", "") & "> " & myBtn.Build & "</td>")
            Else
                stb.Append("<td class='tablecelllast' " & IIf(LightKeys.Contains(LightKey), " style=color:red;font-weight:bold;'", "") & "> " & myBtn.Build & "</td>")
            End If

            ' A new row is started after every fourth cell, except after the last light. With
            ' exactly 8 lights no empty trailing row is opened.
            If (j + 1) Mod 4 = 0 And (j + 1 < MyLightsTable.Select("refhue<>0 or LuminaireUniqueID<> ''").Count) Then
                stb.Append("</tr><tr>")
                i = i + 1
            End If
            j = j + 1
        Next

        ' The last row is padded to four cells: 10 lights leave 10 Mod 4 = 2 cells, so 2 empty
        ' cells are added.
        If j Mod 4 <> 0 Then
            For i = 1 To 4 - j Mod 4
                stb.Append("<td class='tablecelllast' colspan='1'></td>")
            Next
        End If
        stb.Append("</tr>")
        stb.Append("</table>")
        ' A message such as the "select at least one light" warning appears between the grid and
        ' the buttons.
        If message <> "" Then stb.Append(message & "<br>")

        ' Posts from these two buttons are handled by the Democancel and DemoBtn cases in
        ' postBackProc.
        Dim BtnCancelDemo As New clsJQuery.jqButton("Democancel", "Cancel", PageName, False)
        Dim BtnCreateDemo As New clsJQuery.jqButton("DemoBtn", "Create Demo", PageName, False)
        stb.Append(BtnCancelDemo.Build & BtnCreateDemo.Build & "<br>")
        ' In rebuild mode the HTML is both queued for "OverlayInner_div" and returned.
        If Rebuilding Then divToUpdate.Add("OverlayInner_div", stb.ToString)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' post to message area on bridge groups page
    ''' </summary>
    ''' <param name="sMessage"></param>
    ''' <remarks></remarks>
    Friend Sub PostMessage(ByVal sMessage As String)

        ' Writes the text to the "message" div and starts the browser timer. With TimerEnabled
        ' set, the first tick keeps the message, and a later tick clears it and stops the timer,
        ' unless a bridge registration is in progress.
        divToUpdate.Add("message", sMessage)
        pageCommands.Add("starttimer", "") ' sets timerEnabled to true when reaches the timer post part
        TimerEnabled = True
    End Sub
End Class
