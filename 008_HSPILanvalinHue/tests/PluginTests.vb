Imports System.IO
Imports HomeSeer3.StandIn
Imports HueBridgeStandIn
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Starts the Hue bridge stand-in and then the plug-in's own Main in a fresh folder, which the
''' stand-in host uses as HomeSeer's folder; the plug-in finds the bridge through its INI entry and
''' is registered with the link button, as a user does on the configuration page.
''' </summary>
Partial Public Class PluginFixture
    Public ReadOnly Bridge As HueBridge
    Public ReadOnly Host As StandInHost
    ''' <summary>
    ''' The 32 hex digits of a new GUID give each fixture a folder of its own under the temp path.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "LanvalinHue" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The bridge id that the plug-in uses in its configuration-page control ids and in the dump
    ''' log's file name.
    ''' </summary>
    Public Const Serial As String = "001788FFFE000001"

    Public Sub New()
        ' The bridge and its INI must exist before Main starts, since the plug-in reads its bridge
        ' address and discovery entries at start.
        Bridge = StartBridge(Folder, False)
        Environment.CurrentDirectory = Folder
        ' Mono looks for SQLite's native library beside the program, which here is the test runner:
        ' a map points it at the copy in the test's folder.
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        File.WriteAllText(Path.Combine(bin, "System.Data.SQLite.dll.config"), "<configuration><dllmap dll=""SQLite.Interop.dll"" target=""" & Path.Combine(bin, "SQLite.Interop.dll") & """/></configuration>")
        Host = StartMain(GetType(HSPI_LanvalinHue.HSPI), "LanvalinHue")
        ' The register button for this serial only appears once the plug-in has found the bridge,
        ' so this wait covers discovery.
        WaitFor(Function() Host.Execute("page LanvalinHue_Configuration").Contains("oBridgeReg_btnBridge_" & Serial))
        ' The link button is pressed before the registration post, which is when a Hue bridge
        ' accepts a new user.
        Bridge.PressLinkButton()
        Host.Execute("post LanvalinHue_Configuration id=oBridgeReg_btnBridge_" & Serial)
        ' The "Living room" device appearing shows that registration worked and the first read of
        ' the bridge produced devices.
        WaitFor(Function() Host.Devices.Values.Any(Function(d) d.Name(Nothing) = "Living room"), 30)
    End Sub

    ''' <summary>A bridge (or, with deconz, a deCONZ gateway) stand-in, and a plug-in folder whose INI points at it.</summary>
    Public Shared Function StartBridge(ByVal folder As String, ByVal deconz As Boolean) As HueBridge
        ' Binding to port 0 lets the OS pick a free port, which is read back and released for the
        ' bridge to take.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim bridge As New HueBridge(port, deconz)
        bridge.Start()
        Directory.CreateDirectory(Path.Combine(folder, "Config"))
        Directory.CreateDirectory(Path.Combine(folder, "Logs"))
        ' The bridge address and every discovery entry point at the loopback port, so discovery
        ' and polling all reach this bridge.
        File.WriteAllText(Path.Combine(folder, "Config", "LanvalinHue.ini"), String.Join(vbLf,
            "[Bridge]", "ipaddress=127.0.0.1:" & port, "[Discovery]", "ssdp=127.0.0.1",
            "meethue=http://127.0.0.1:" & port & "/api/nupnp", "deconz=http://127.0.0.1:" & port & "/discover"))
        ' One lamp model and three sensor types for the plug-in to import at start;
        ' StartImportsLampTypesAndBacksUpTheDatabase checks that this file is consumed.
        File.WriteAllText(Path.Combine(folder, "Config", "LanvalinHueImports.xml"),
            "<Types><LampType><ModelID>LCT007</ModelID><IconType>Bulb</IconType><HueEnabled>True</HueEnabled><ctEnabled>True</ctEnabled><xyEnabled>True</xyEnabled><BrightEnabled>True</BrightEnabled><GamutType>B</GamutType><MaxUsage>15000</MaxUsage><StandbyPower>0.4</StandbyPower><MaxPower>9</MaxPower></LampType>" &
            "<SensorType><Type>ZLLTemperature</Type><commonname>Temperature</commonname><TemperatureEnabled>True</TemperatureEnabled></SensorType>" &
            "<SensorType><Type>ZLLLightLevel</Type><commonname>Light level</commonname><LightlevelEnabled>True</LightlevelEnabled></SensorType>" &
            "<SensorType><Type>ZLLPresence</Type><commonname>Motion</commonname><PresenceEnabled>True</PresenceEnabled></SensorType></Types>")
        Return bridge
    End Function

    ''' <summary>The plug-in's own exe, started in its own folder as a user starts it; each line it prints goes to lines.</summary>
    Public Shared Function StartPlugin(ByVal folder As String, ByVal lines As Concurrent.ConcurrentQueue(Of String)) As Process
        ' The exe runs under mono from the test's bin folder with the given folder as its working
        ' directory; stdin is redirected so tests can type console commands.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HSPI_LanvalinHue.exe") & """") With {
            .WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all makes Mono forgive case and separator differences in file paths.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim plugin As Process = Process.Start(start)
        ' A Nothing line marks the end of the output stream and is not queued.
        AddHandler plugin.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then lines.Enqueue(e.Data)
        ' Reading starts only after the handler is attached, so no early line is missed.
        plugin.BeginOutputReadLine()
        Return plugin
    End Function

    Public Function Ref(ByVal name As String) As Integer
        ' First throws when no device has that name; Nothing is passed where the device calls take
        ' hs.
        Return Host.Devices.Values.First(Function(d) d.Name(Nothing) = name).Ref(Nothing)
    End Function

    Public Function Light(ByVal id As String) As JObject
        ' The clone is taken under the lock, so the caller reads a snapshot that later bridge
        ' changes don't alter.
        SyncLock Bridge.State
            Return CType(Bridge.State("lights")(id).DeepClone(), JObject)
        End SyncLock
    End Function

    ''' <summary>A value from the plug-in's database.</summary>
    Public Function Query(ByVal sql As String) As Object
        ' Each call opens its own connection to the plug-in's database under Data/LanvalinHue;
        ' ExecuteScalar returns the first column of the first row, and SQLite counts come back as
        ' Long, hence 1L in the asserts.
        Using cn As New Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(Folder, "Data", "LanvalinHue", "LanvalinHue.db"))
            cn.Open()
            Return New Data.SQLite.SQLiteCommand(sql, cn).ExecuteScalar()
        End Using
    End Function
End Class

Partial Public Class PluginTests
    <Fact>
    Public Sub ConfigPageSavesSettingsAndDumpsTheBridge()
        ' The page value 3 is stored as 3000, a thousand times larger.
        f.Host.Execute("post LanvalinHue_Configuration id=oRefreshRate&RefreshRate=3")
        Assert.Equal("3000", f.Query("select Value from LanvalinHueSettings where Name='RefreshRate'"))
        ' Dumping writes the bridge's JSON to a per-serial log under Logs, which is then searched
        ' for a light name in quotes.
        f.Host.Execute("post LanvalinHue_Configuration id=oDump_" & PluginFixture.Serial)
        Assert.Contains("""Hue color lamp 1""", File.ReadAllText(Path.Combine(f.Folder, "Logs", "LanvalinBridge-" & PluginFixture.Serial & ".log")))
    End Sub

    <Fact>
    Public Sub BridgeLightsAndSensorsBecomeDevicesThatFollowThePoll()
        Dim lamp As Integer = f.Ref("Hue color lamp 1")
        Dim white As Integer = f.Ref(f.Light("3")("name").ToString()) ' a model that the lamp types don't know
        ' Waits for the first poll to give the hue device its value before the bridge state is
        ' changed.
        PluginFixture.WaitFor(Function() f.Host.DeviceValue(f.Ref("Hue color lamp 1 (Hue)")) = 8418)
        ' WaitFor hands back the device once it appears, and its ref is taken from it.
        Dim temperature As Integer = PluginFixture.WaitFor(Function() f.Host.Devices.Values.FirstOrDefault(Function(d) d.Name(Nothing) = "Hall temperature")).Ref(Nothing)
        ' The bridge state is changed under its lock; the plug-in only learns of these changes
        ' through its poll, which the waits below allow for.
        SyncLock f.Bridge.State
            f.Bridge.State("lights")("1")("state")("on") = True
            f.Bridge.State("lights")("1")("state")("bri") = 77
            f.Bridge.State("lights")("3")("state")("on") = True
            f.Bridge.State("lights")("3")("state")("bri") = 50
            f.Bridge.State("sensors")("3")("state")("temperature") = 2300
            f.Bridge.State("sensors")("3")("state")("lastupdated") = "2026-01-01T09:00:00"
        End SyncLock
        PluginFixture.WaitFor(Function() f.Host.DeviceValue(lamp) = 77)
        PluginFixture.WaitFor(Function() f.Host.DeviceValue(white) = 50)
        PluginFixture.WaitFor(Function() f.Host.DeviceValueEx(temperature) = 73.4)
    End Sub

    <Fact>
    Public Sub DeviceControlSwitchesAndColoursTheLight()
        ' Setting the on/off device to 0 must turn the lamp off on the bridge.
        f.Host.Execute("set " & f.Ref("Hue color lamp 2") & " 0")
        PluginFixture.WaitFor(Function() f.Light("2")("state")("on").Value(Of Boolean)() = False)
        f.Host.Execute("set " & f.Ref("Hue color lamp 2 (Hue)") & " 20000")
        PluginFixture.WaitFor(Function() f.Light("2")("state")("hue").Value(Of Integer)() = 20000)
        ' A hex colour string sent to the hue device must leave the lamp in xy colour mode.
        f.Host.Execute("setstring " & f.Ref("Hue color lamp 2 (Hue)") & " #ff0000")
        PluginFixture.WaitFor(Function() f.Light("2")("state")("colormode").ToString() = "xy")
    End Sub

    <Fact>
    Public Sub CreativityPageAddsPresetsAndCopiesScenes()
        f.Host.Execute("post Creativity id=oPresetAdd")
        Assert.Equal(1L, f.Query("select count(*) from Presets where name='New Preset'"))
        ' The scene copied next is the one this post adds.
        f.Host.Execute("post Creativity id=oSceneAdd")
        f.Host.Execute("post Creativity id=oSceneCopyNew0055Scene")
        Assert.Equal(1L, f.Query("select count(*) from Scenes where name='New Scene copy'"))
    End Sub

    <Fact>
    Public Sub MaintenancePageCreatesAGroupOnTheBridge()
        Dim s As String = PluginFixture.Serial
        f.Host.Execute("post Bridge_Maintenance id=oGroupAdd_" & s)
        ' The posted selection names lights 1 and 3, and the new group on the bridge must hold
        ' exactly those ids in that order.
        f.Host.Execute("post Bridge_Maintenance id=ogrplsel_" & s & "_new&ogrplsel_" & s & "_new=a|1,b|3")
        SyncLock f.Bridge.State
            Dim group = f.Bridge.State("groups").Children(Of JProperty)().Single(Function(g) g.Value("name").ToString() = "New Group").Value
            Assert.Equal({"1", "3"}, group("lights").Values(Of String)())
        End SyncLock
        Dim id As String = f.Bridge.State("groups").Children(Of JProperty)().Single(Function(g) g.Value("name").ToString() = "New Group").Name
        ' The group has to exist as a device before it is renamed and deleted below.
        PluginFixture.WaitFor(Function() f.Host.Devices.Values.Any(Function(d) d.Name(Nothing) = "New Group"), 30)
        f.Host.Execute(String.Format("post Bridge_Maintenance id=oGroupName_{0}_{1}&GroupName_{0}_{1}=Den", s, id))
        PluginFixture.WaitFor(Function() f.Bridge.State("groups")(id)("name").ToString() = "Den")
        f.Host.Execute(String.Format("post Bridge_Maintenance id=oDeleteGrp__{0}_{1}", s, id))
        PluginFixture.WaitFor(Function() f.Bridge.State("groups")(id) Is Nothing)
        SyncLock f.Bridge.State
            ' An extra whitelist user is added so there is one to delete besides the plug-in's
            ' own.
            f.Bridge.State("config")("whitelist")("otheruser") = New JObject From {{"name", "phone"}}
        End SyncLock
        f.Host.Execute("post Bridge_Maintenance id=oUserDelete_" & s & "_otheruser")
        ' Checked without waiting, so the post has already made the bridge call when it returns.
        Assert.Null(f.Bridge.State("config")("whitelist")("otheruser"))
        f.Host.Execute("post Bridge_Maintenance id=oSceneDelete_" & s & "_sc1")
        Assert.Null(f.Bridge.State("scenes")("sc1"))
    End Sub

    <Fact>
    Public Sub DeviceConfigRenamesTheLightAndCorrectsTheSensor()
        Dim console As TextWriter = System.Console.Out, log As New StringWriter()
        ' The plug-in's console output during the post is captured and searched for an error
        ' reply; Finally restores the console even if the post throws.
        System.Console.SetOut(TextWriter.Synchronized(log))
        Try
            f.Host.Execute("configpost " & f.Ref("Hue white lamp") & " tbLight=Reading lamp")
        Finally
            System.Console.SetOut(console)
        End Try
        PluginFixture.WaitFor(Function() f.Light("3")("name").ToString() = "Reading lamp")
        Assert.DoesNotContain("unexpected reply", log.ToString())
        Dim temperature As Integer = PluginFixture.WaitFor(Function() f.Host.Devices.Values.FirstOrDefault(Function(d) d.Name(Nothing) = "Hall temperature")).Ref(Nothing)
        f.Host.Execute("configpost " & temperature & " tbSensorCorrection=1.5")
        ' The correction is stored against the sensor's unique id rather than its device ref.
        Assert.Equal(1.5, CDbl(f.Query("select correction from SensorCorrection where uniqueid='00:17:88:01:02:00:00:04-02-0402'")))
        ' Set back to 0 so the shared plug-in reads the sensor uncorrected in the other tests.
        f.Host.Execute("configpost " & temperature & " tbSensorCorrection=0")
    End Sub

    <Fact>
    Public Sub SetLightsActionAndGroupTrigger()
        ' The UID is taken before the post so the form field names carry the UID the host gives
        ' the new action.
        Dim uid As Integer = f.Host.NextUID
        f.Host.Execute(String.Format("action 1 Subactions_{0}=1&Light_{0}={1}&Bri_{0}=100", uid, f.Ref("Hue color lamp 1")))
        PluginFixture.WaitFor(Function() f.Light("1")("state")("bri").Value(Of Integer)() = 100)
        SyncLock f.Bridge.State
            f.Bridge.State("lights")("2")("state")("on") = False
        End SyncLock
        uid = f.Host.NextUID
        f.Host.Execute(String.Format("trigger 1 Group_{0}=Living room", uid))
        PluginFixture.WaitFor(Function() f.Host.FiredTriggers.Any(Function(t) t.UID = uid))
    End Sub

    <Fact>
    Public Sub ScriptCallsListLightsSetThemAndStartScenes()
        ' Light names are listed one per line, each ended by a line feed.
        Assert.Contains("Hue color lamp 1" & vbLf, f.Host.Execute("function GetLights"))
        f.Host.Plugin.PluginFunction("SetLightsOff", New Object() {False, "Hue color lamp 1"})
        PluginFixture.WaitFor(Function() f.Light("1")("state")("on").Value(Of Boolean)() = False)
        f.Host.Plugin.PluginFunction("SetLightsRGB", New Object() {True, "Living room", 50, "0,0,255", -1})
        PluginFixture.WaitFor(Function() f.Host.DeviceValue(f.Ref("Hue color lamp 1")) = 50)
        ' The exact xy pair is checked, not just that the colour changed.
        Assert.Equal({0.1355, 0.0399}, f.Light("1")("state")("xy").Values(Of Double)()) ' blue
        ' The demo light must be checked before DemoBtn so that the demo scene started next has a
        ' lamp to drive.
        f.Host.Execute("post LanvalinHue_Configuration id=oDemoLight_" & PluginFixture.Serial & "_1&DemoLight_" & PluginFixture.Serial & "_1=checked")
        f.Host.Execute("post LanvalinHue_Configuration id=DemoBtn")
        f.Host.Plugin.PluginFunction("StartScene", New Object() {"Demo Roll Scene 1"})
        PluginFixture.WaitFor(Function() f.Light("1")("state")("hue").Value(Of Integer)() = 47000)
        ' An unknown scene name makes StartScene answer "False".
        Assert.Equal("False", f.Host.Execute("function StartScene Unknown").Trim())
    End Sub

    <Fact>
    Public Sub StartImportsLampTypesAndBacksUpTheDatabase()
        Assert.Equal("Bulb", f.Query("select IconType from LampTypes where ModelID='LCT007'"))
        ' The import file written by StartBridge is deleted once its lamp types are in the
        ' database.
        Assert.False(File.Exists(Path.Combine(f.Folder, "Config", "LanvalinHueImports.xml")))
        Assert.NotEmpty(Directory.GetFiles(Path.Combine(f.Folder, "Data", "LanvalinHue", "Backup")))
    End Sub

    <Fact>
    Public Sub ConfigPageTakesTheHighestDimStepItStates()
        ' 254 is stored as given.
        f.Host.Execute("post LanvalinHue_Configuration id=oStandardDim&StandardDim=254")
        Assert.Equal("254", f.Query("select Value from LanvalinHueSettings where Name='StandardDim'"))
    End Sub

    <Fact>
    Public Sub PresetsKeepASnapshotOfAWhiteLampAndAChangedColourMode()
        f.Host.Execute("post Creativity id=oLight&Light=" & PluginFixture.Serial & "_3")
        PluginFixture.WaitFor(Function() f.Host.Execute("post Creativity id=oGrpPRSnapshotWhite").Contains("PRWhite_div")) ' the lamp's state comes with the first poll
        ' The snapshot of the white lamp stores hue 0 and x 0.
        Assert.Equal(1L, f.Query("select count(*) from Presets where presetgroup='White' and hue=0 and x=0"))
        ' Choosing radio 0 for the Cook preset stores its colour mode as "hs".
        f.Host.Execute("post Creativity id=oPresetColorModeRadioCook_0&PresetColorModeRadioCook=0")
        Assert.Equal("hs", f.Query("select colormode from Presets where name='Cook'"))
    End Sub
End Class

Partial Public Class PluginTests
    ''' <summary>A second plug-in, started in its own folder as a user does, on a deCONZ gateway stand-in.</summary>
    <Fact>
    Public Sub DeconzGatewayMakesDevicesThatFollowItsWebsocket()
        ' The second plug-in gets a folder and INI of its own inside the fixture folder, on a
        ' gateway of its own.
        Dim folder As String = Path.Combine(f.Folder, "deCONZ")
        Dim gateway As HueBridge = PluginFixture.StartBridge(folder, True)
        Dim lines As New Concurrent.ConcurrentQueue(Of String)
        ' saw waits until any printed line so far contains the text.
        Dim saw = Function(text As String) PluginFixture.WaitFor(Function() lines.Any(Function(l) l.Contains(text)), 30)
        Using plugin As Process = PluginFixture.StartPlugin(folder, lines)
            Try
                saw("Please register this bridge")
                gateway.PressLinkButton()
                ' The gateway reports a different serial from the Hue bridge, so its register
                ' button has a different id.
                plugin.StandardInput.WriteLine("post LanvalinHue_Configuration id=oBridgeReg_btnBridge_00212EFFFF000001")
                saw("after establishing direct connection")
                plugin.StandardInput.WriteLine("devices")
                saw(vbTab & "Living room" & vbTab)
                saw(vbTab & "Hall temperature" & vbTab)
                ' Registration left exactly one user in the whitelist, and its key is the user
                ' name for the API path.
                Dim user As String = CType(gateway.State("config")("whitelist"), JObject).Properties().First().Name, type As String = "application/json"
                SyncLock gateway.State
                    ' The change is made as another client would make it, so the plug-in can only
                    ' learn of it from the gateway.
                    gateway.Answer("PUT", "/api/" & user & "/lights/1/state", "{""on"":true,""bri"":99}", type)
                End SyncLock
                PluginFixture.WaitFor(Function() lines.Any(Function(l) l.Contains("Hue color lamp 1 = 99")), 10) ' the next poll is 30 s away
            Finally
                ' Finally always asks the plug-in to quit, kills it if it has not exited within
                ' 10000 ms, and stops the gateway, so a failed wait leaves no process running.
                plugin.StandardInput.WriteLine("quit")
                If Not plugin.WaitForExit(10000) Then plugin.Kill()
                gateway.Stop()
            End Try
        End Using
    End Sub
End Class

''' <summary>
''' Plug-ins of their own, each in its own folder on its own stand-in, as a user starts them. They stay
''' out of the shared plug-in's collection, so their run time falls between none of its tests.
''' </summary>
Public Class OwnPluginTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a new GUID-named root.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "LanvalinHue" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' A plug-in of its own on a bridge whose group "Garden" holds a lamp without a model id, which
    ''' has no lamp type: the group still takes hue and off, and a trigger on it stays quiet while
    ''' one on another group fires.
    ''' </summary>
    <Fact>
    Public Sub GroupWithALampOfNoTypeIsControlledAndOnlyTriggersThatHoldFire()
        Dim folder As String = Path.Combine(Root, "Garden")
        Dim bridge As HueBridge = PluginFixture.StartBridge(folder, False)
        SyncLock bridge.State
            ' Lamp 4 has an empty model id, which matches no lamp type.
            bridge.State("lights")("4") = JObject.Parse("{'state':{'on':true,'bri':200,'alert':'none','reachable':true},'type':'Dimmable light','name':'Garden lamp','modelid':'','uniqueid':'00:17:88:01:00:00:00:04-0b'}")
            bridge.State("lights")("5") = JObject.Parse("{'state':{'on':true,'bri':200,'hue':100,'sat':254,'xy':[0.4,0.4],'ct':300,'alert':'none','effect':'none','colormode':'hs','reachable':true},'type':'Extended color light','name':'Garden spot','modelid':'LCT007','uniqueid':'00:17:88:01:00:00:00:05-0b'}")
            ' Garden holds the typed spot (5) and the untyped lamp (4).
            bridge.State("groups")("2") = JObject.Parse("{'name':'Garden','lights':['5','4'],'type':'Room','state':{'all_on':true,'any_on':true},'action':{'on':true,'bri':200,'hue':100,'sat':254,'alert':'none','effect':'none'}}")
        End SyncLock
        Dim lines As New Concurrent.ConcurrentQueue(Of String)
        ' LastOrDefault returns the newest matching line, so a lookup sees the latest device
        ' listing, and the line itself is returned.
        Dim saw = Function(text As String) PluginFixture.WaitFor(Function() lines.LastOrDefault(Function(l) l.Contains(text)), 30)
        Dim spot = Function()
                       SyncLock bridge.State
                           Return bridge.State("lights")("5")("state").DeepClone()
                       End SyncLock
                   End Function
        Using plugin As Process = PluginFixture.StartPlugin(folder, lines)
            Try
                saw("Please register this bridge")
                bridge.PressLinkButton()
                plugin.StandardInput.WriteLine("post LanvalinHue_Configuration id=oBridgeReg_btnBridge_" & PluginFixture.Serial)
                saw("Devices added for new group Garden")
                plugin.StandardInput.WriteLine("devices")
                ' A device line starts with the device ref, which is the text before the first
                ' tab.
                Dim garden As String = saw(vbTab & "Garden" & vbTab).Split(vbTab(0))(0)
                Dim gardenHue As String = saw(vbTab & "Garden (Hue)" & vbTab).Split(vbTab(0))(0)
                plugin.StandardInput.WriteLine("trigger 1 Group_1=Living room") ' not all of its lamps are on
                plugin.StandardInput.WriteLine("trigger 1 Group_2=Garden")
                Dim fired = Function() lines.Where(Function(l) l.Contains("trigger 1 UID 1")).Count()
                ' Each firing of UID 1 prints a line, so two lines mean trigger checks have run at
                ' least twice.
                PluginFixture.WaitFor(Function() fired() >= 2, 30) ' two passes over both
                Assert.DoesNotContain(lines, Function(l) l.Contains("trigger 1 UID 2"))
                ' A scan for new lights reads the lights again, and the lamp's model id is empty once more.
                plugin.StandardInput.WriteLine("post LanvalinHue_Configuration id=oScanNewLights_" & PluginFixture.Serial)
                ' Three more firings after the scan show that trigger checks have run again on the
                ' re-read lights, and UID 2 must still stay quiet.
                Dim passes As Integer = fired() + 3
                PluginFixture.WaitFor(Function() fired() >= passes, 30)
                plugin.StandardInput.WriteLine("set " & gardenHue & " 20000")
                ' Control of the group is checked on the typed spot lamp in the bridge state.
                PluginFixture.WaitFor(Function() spot()("hue").Value(Of Integer)() = 20000)
                plugin.StandardInput.WriteLine("set " & garden & " 0")
                PluginFixture.WaitFor(Function() spot()("on").Value(Of Boolean)() = False)
            Finally
                plugin.StandardInput.WriteLine("quit")
                If Not plugin.WaitForExit(10000) Then plugin.Kill()
                bridge.Stop()
            End Try
        End Using
    End Sub
End Class
