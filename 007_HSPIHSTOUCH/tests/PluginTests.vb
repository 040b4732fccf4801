Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports HomeSeer3.StandIn
Imports HomeSeerAPI
Imports Xunit

''' <summary>
''' Writes the plug-in's settings (camera discovery off, a test port), starts the plug-in's own Main,
''' which connects to the stand-in host in this process, and adds a lamp device as HomeSeer holds it.
''' </summary>
Partial Public Class PluginFixture
    ''' <summary>
    ''' Panels connect to this port, and the constructor writes it to hspi_HSTouch.ini as
    ''' PortNumber. IsListening also probes it.
    ''' </summary>
    Public Const Port As Integer = 10212
    Public ReadOnly Host As StandInHost
    Public ReadOnly Lamp As Integer
    Public ReadOnly Web As New HttpListener()

    Public Sub New()
        ' Removing the folder first means each run starts with no Manual Cameras or other entries
        ' left from an earlier run. The config page tests read those entries back.
        If Directory.Exists(StandInHost.ConfigFolder) Then Directory.Delete(StandInHost.ConfigFolder, True)
        Directory.CreateDirectory(StandInHost.ConfigFolder)
        ' Both files are written before StartMain, so they already exist when the plug-in starts.
        ' gFoscamDiscover=False is also checked later, to show that a config page post leaves it
        ' untouched.
        File.WriteAllText(Path.Combine(StandInHost.ConfigFolder, "hspi_HSTouch.ini"),
            "[Settings]" & vbLf & "gFoscamDiscover=False" & vbLf & "PortNumber=" & Port & vbLf & "speakeruser=admin" & vbLf & "speakerpass=secret" & vbLf)
        ' Each user line is name=password|rights. The admin/secret pair is what Panel logs in
        ' with. The guest's rights of 1 is the level that ConnectAndAuthenticate expects to be
        ' refused with INVALID LEVEL.
        File.WriteAllText(Path.Combine(StandInHost.ConfigFolder, "settings.ini"), "[Users]" & vbLf & "admin=secret|2" & vbLf & "guest=guest|1" & vbLf)
        ' These folders are relative to the working directory. getfile html/note.txt, getimage
        ' /images/dot.png and getallscripts find their files here.
        Directory.CreateDirectory("html")
        File.WriteAllText(Path.Combine("html", "note.txt"), "hello panel")
        Directory.CreateDirectory(Path.Combine("html", "images"))
        File.WriteAllBytes(Path.Combine("html", "images", "dot.png"), Png(8, 8))
        Directory.CreateDirectory("scripts")
        File.WriteAllText(Path.Combine("scripts", "lights.vb"), "Sub Main(parm As Object)" & vbLf & "End Sub")
        Web.Prefixes.Add("http://127.0.0.1:10213/")
        Web.Start()
        ' A background thread does not keep the test process alive. ServeImages blocks in
        ' GetContext, so it needs a thread of its own.
        Dim server As New Thread(AddressOf ServeImages) With {.IsBackground = True}
        server.Start()

        Host = StartMain(GetType(HSPI_HSTOUCH.HSPI), "HSTouch Server")
        Lamp = Host.NewDeviceRef("Lamp")
        ' The three pairs are Off at 0, On at 100, and a range from 1 to 99 that shows as "Dim
        ' n%". The tests rely on these values: capihandlestatus "on" gives 100, and a value of 37
        ' is reported as "Dim 37%".
        Host.DeviceVSP_AddPair(Lamp, New VSVGPairs.VSPair(ePairStatusControl.Both) With {.Value = 0, .Status = "Off", .ControlUse = ePairControlUse._Off})
        Host.DeviceVSP_AddPair(Lamp, New VSVGPairs.VSPair(ePairStatusControl.Both) With {.Value = 100, .Status = "On", .ControlUse = ePairControlUse._On})
        Host.DeviceVSP_AddPair(Lamp, New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.Range, .RangeStart = 1, .RangeEnd = 99, .RangeStatusPrefix = "Dim ", .RangeStatusSuffix = "%", .ControlUse = ePairControlUse._Dim})
        ' The constructor returns only once the plug-in accepts connections on Port, so a panel
        ' created by any test can connect at once.
        WaitFor(Function() IsListening())
    End Sub

    ''' <summary>
    ''' Encodes a blank bitmap of the given size as PNG bytes. The width that a test later decodes
    ''' shows which image and which scaling came back.
    ''' </summary>
    Public Shared Function Png(ByVal width As Integer, ByVal height As Integer) As Byte()
        Using bmp As New Drawing.Bitmap(width, height), ms As New MemoryStream()
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>A camera snapshot server on 127.0.0.1: a 4x2 PNG for every request.</summary>
    Private Sub ServeImages()
        ' The snapshot is 4 pixels wide. A getimage of this URL with size 0|0 must come back with
        ' that width unchanged.
        Dim png() As Byte = PluginFixture.Png(4, 2)
        While Web.IsListening
            Dim context As HttpListenerContext = Web.GetContext()
            context.Response.ContentType = "image/png"
            context.Response.OutputStream.Write(png, 0, png.Length)
            context.Response.Close()
        End While
    End Sub

    ''' <summary>
    ''' A single connect attempt: true if the port accepts, false on a SocketException. The
    ''' connection is closed again at once.
    ''' </summary>
    Private Shared Function IsListening() As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>A connected panel, logged in when a password is given.</summary>
    Public Function Panel(ByVal name As String, Optional ByVal password As String = "secret") As TouchClient
        Dim c As New TouchClient(name)
        ' The CONNECT frame uses id 1 and authenticate uses id 2. Command's ids start above 10, so
        ' they never reuse these, nor the ids 3 to 5 that some tests write by hand.
        c.Send("CONNECT|1|c|" & name & ":2:3.0:1")
        c.Expect("1|ok")
        ' An empty password skips the login, leaving a connected but unauthenticated panel for the
        ' tests of refused commands.
        If password <> "" Then
            c.Send("COMMAND|2|authenticate|admin::" & password)
            ' The login reply carries the id twice, e.g. "2|ok2" for id 2.
            c.Expect("2|ok2")
        End If
        Return c
    End Function
End Class

''' <summary>A touch client: frames out ended by STX, every frame the server sends kept in order.</summary>
Public Class TouchClient
    Implements IDisposable
    Private ReadOnly tcp As TcpClient
    Public ReadOnly Frames As New BlockingCollection(Of String)
    Public ReadOnly Name As String
    ''' <summary>
    ''' Command increments this before use, so its first id is 11.
    ''' </summary>
    Private nextId As Integer = 10

    Public Sub New(ByVal name As String)
        Me.Name = name
        tcp = New TcpClient("127.0.0.1", PluginFixture.Port)
        ' The reader thread starts together with the connection, so the first frames the server
        ' sends are kept.
        Dim reader As New Thread(AddressOf Read) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Sub Read()
        ' Bytes are decoded and appended chunk by chunk. Text after the last STX stays in the
        ' builder until a later read completes the frame.
        Dim buffer(65535) As Byte
        Dim text As New StringBuilder
        Try
            Dim n As Integer = tcp.GetStream().Read(buffer, 0, buffer.Length)
            While n > 0
                text.Append(Encoding.UTF8.GetString(buffer, 0, n))
                ' For example, "1|ok" STX "TIME" adds "1|ok" to Frames and keeps "TIME" for the
                ' next read.
                Dim at As Integer = text.ToString().IndexOf(ChrW(2))
                While at >= 0
                    Frames.Add(text.ToString(0, at))
                    text.Remove(0, at + 1)
                    at = text.ToString().IndexOf(ChrW(2))
                End While
                ' A read of 0 means the server closed the connection and ends the loop. Dispose
                ' closing the socket raises the IOException that ends the thread.
                n = tcp.GetStream().Read(buffer, 0, buffer.Length)
            End While
        Catch ex As IOException
        End Try
    End Sub

    Public Sub Send(ByVal frame As String)
        ' Every frame ends with character 2 (STX), in both directions.
        SendRaw(frame & ChrW(2))
    End Sub

    ''' <summary>
    ''' Sends with no terminator, so a test can join two frames in one write or split one frame
    ''' across writes.
    ''' </summary>
    Public Sub SendRaw(ByVal text As String)
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
        tcp.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Writes a raw byte range, so a split can fall inside a multi-byte UTF-8 character.
    ''' </summary>
    Public Sub SendBytes(ByVal bytes() As Byte, ByVal start As Integer, ByVal count As Integer)
        tcp.GetStream().Write(bytes, start, count)
    End Sub

    ''' <summary>Sends a command with a new id and returns the payload of its reply.</summary>
    Public Function Command(ByVal cmd As String) As String
        nextId += 1
        Send("COMMAND|" & nextId & "|" & cmd)
        ' For example, with nextId 10 it sends "COMMAND|11|getalldevices", waits for a frame
        ' starting "11|" and returns what follows that prefix.
        Return Expect(nextId & "|").Substring((nextId & "|").Length)
    End Function

    ''' <summary>The next frame that starts with the text; other frames are passed over.</summary>
    Public Function Expect(ByVal start As String) As String
        Dim frame As String = Nothing
        ' Each TryTake waits up to 10 s. Frames that don't match are removed and lost, so a test
        ' must Expect frames in the order the server sends them.
        While Frames.TryTake(frame, 10000)
            If frame.StartsWith(start) Then Return frame
        End While
        Throw New TimeoutException("no frame starting with " & start)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        tcp.Close()
    End Sub
End Class

Partial Public Class PluginTests
    <Fact>
    Public Sub ConnectAndAuthenticate()
        ' With no password the panel is not logged in, so each authenticate here is the first real
        ' login attempt.
        Using c As TouchClient = f.Panel("Hall:1", "")
            Assert.Equal("Bad user/pass", c.Command("authenticate|admin::wrong"))
            ' The guest's password is right, but its rights value of 1 is refused.
            c.Send("COMMAND|3|authenticate|guest::guest")
            c.Expect("3|INVALID LEVEL")
            c.Send("COMMAND|4|authenticate|admin::secret")
            c.Expect("4|ok4")
            ' A successful login is followed by a TIMECHANGE frame.
            c.Expect("TIMECHANGE|")
        End Using
    End Sub

    <Fact>
    Public Sub DeviceCommandsNeedLoginAndControlTheHostsDevices()
        Using guest As TouchClient = f.Panel("Door:1", "")
            guest.Send("COMMAND|5|getalldevices")
            ' A panel that never logged in gets "Unauthorized" instead of the device list.
            Assert.Equal("5|Unauthorized", guest.Expect("5|"))
        End Using
        Using c As TouchClient = f.Panel("Kitchen:1")
            Assert.Contains("Lamp", c.Command("getalldevices"))
            Assert.Contains("Lamp", c.Command("getdeviceinfo|" & f.Lamp))
            Assert.Equal("OK", c.Command("setdevicevalue|" & f.Lamp & "|40"))
            Assert.Equal(40, f.Host.DeviceValueEx(f.Lamp))
            Assert.Equal("40", c.Command("getdevicevalue|" & f.Lamp))
            ' "on" takes the value of the pair marked _On, 100 here.
            Assert.Equal("OK", c.Command("capihandlestatus|" & f.Lamp & "|on|0"))
            Assert.Equal(100, f.Host.DeviceValueEx(f.Lamp))
            Dim evRef As Integer = f.Host.AddEvent("Lights", "All off")
            Assert.Contains("All off", c.Command("getallevents"))
            Assert.Equal("OK", c.Command("triggerevent|" & evRef))
            ' Last_Triggered leaves Date.MinValue only if triggerevent really fired the event in
            ' the host.
            Assert.NotEqual(Date.MinValue, f.Host.Event_Info_All().Single(Function(e) e.Event_Ref = evRef).Last_Triggered)
        End Using
    End Sub

    <Fact>
    Public Sub ValueChangeInTheHostReachesPanels()
        Using c As TouchClient = f.Panel("Den:1")
            c.Command("getalldevices")
            f.Host.SetDeviceValueByRef(f.Lamp, 37, True)
            ' The frame carries the ref, 0, the value, an empty field and the status text. 37
            ' falls in the 1..99 range pair, so the status reads "Dim " & 37 & "%".
            Assert.Equal("DEVICECHANGE|" & f.Lamp & "|0|37||Dim 37%", c.Expect("DEVICECHANGE|" & f.Lamp & "|"))
        End Using
    End Sub

    <Fact>
    Public Sub FilesImagesAndScripts()
        Using c As TouchClient = f.Panel("Study:1")
            Dim width As Func(Of String, Integer) = Function(reply)
                                                        ' The reply starts with a 4-character tag, like
                                                        ' "FILE" in getfile, and the base64 image follows
                                                        ' it.
                                                        Using bmp As New Drawing.Bitmap(New MemoryStream(Convert.FromBase64String(reply.Substring(4))))
                                                            Return bmp.Width
                                                        End Using
                                                    End Function
            ' dot.png is 8x8; asking for 4x4 must give width 4.
            Assert.Equal(4, width(c.Command("getimage|/images/dot.png|4|4|true")))
            Assert.Equal("FILE" & Convert.ToBase64String(Encoding.UTF8.GetBytes("hello panel")), c.Command("getfile|html/note.txt"))
            ' A path that climbs out of the html folder is answered NOTHING instead of with file
            ' content.
            Assert.Equal("NOTHING", c.Command("getfile|../outside.txt"))
            ' This URL is fetched from ServeImages; a size of 0|0 keeps its width of 4.
            Assert.Equal(4, width(c.Command("getimage|http://127.0.0.1:10213/snap.png|0|0|false")))
            Assert.Contains("lights.vb", c.Command("getallscripts"))
            c.Command("runscript|lights.vb|Main|")
            Assert.Contains("lights.vb Main()", f.Host.ScriptRuns)
            ' A script file that doesn't exist yields a reply starting "ERROR (4)".
            Assert.StartsWith("ERROR (4)", c.Command("runscript|missing.vb|Main|"))
        End Using
    End Sub

    <Fact>
    Public Sub ThermostatsAndMusicAnswerNoneWithoutSuchDevices()
        Using c As TouchClient = f.Panel("Attic:1")
            Assert.Equal("NONE", c.Command("getallthermostats"))
            ' With no music devices, musiccount answers "0|0".
            Assert.Equal("0|0", c.Command("musiccount"))
        End Using
    End Sub

    <Fact>
    Public Sub EventActionsReachPanels()
        Using c As TouchClient = f.Panel("Porch:1")
            Dim uid As Integer = f.Host.NextUID
            ' Execute takes the action's form fields suffixed with the uid from NextUID, as
            ' HomeSeer names them per action. HSType 1 is a broadcast to every client.
            f.Host.Execute(String.Format("action 1 HSType-{0}=1&message-{0}=Door open&duration-{0}=0:0:5&client-{0}=All Clients", uid))
            ' The duration written as 0:0:5 is expected back as "0.0:0:5".
            Assert.Equal("BROADCAST|Door open|0.0:0:5", c.Expect("BROADCAST|"))
            uid = f.Host.NextUID
            ' HSType 2 shows a screen. The client named "Porch:1:Panel" reaches the panel that
            ' connected as Porch:1.
            f.Host.Execute(String.Format("action 1 HSType-{0}=2&screen-{0}=Cameras&client-{0}=Porch:1:Panel", uid))
            Assert.Equal("CLIENTACTION|Screen_Show_Only|Cameras|", c.Expect("CLIENTACTION|"))
            uid = f.Host.NextUID
            ' A duration that can't be read is not sent. Execute's returned text carries the
            ' format error instead.
            Assert.Contains("Duration is not in the correct format", f.Host.Execute(String.Format("action 1 HSType-{0}=1&message-{0}=x&duration-{0}=soon", uid)))
        End Using
    End Sub

    <Fact>
    Public Sub PluginFunctionsByName()
        Using c As TouchClient = f.Panel("Garage:1")
            ' As a script calls them, its numbers as numbers.
            f.Host.Execute("function ClientAction 43 Garage:1 Web http://127.0.0.1/")
            Assert.Equal("CLIENTACTION|Control_Set_URL_Norm|Web|http://127.0.0.1/", c.Expect("CLIENTACTION|"))
            f.Host.Execute("function BroadcastMessage Hi 0:5 Garage:1")
            Assert.Equal("BROADCAST|Hi|0:5", c.Expect("BROADCAST|"))
            f.Host.Execute("function RestartClient Garage:1")
            c.Expect("RESTARTCLIENT|")
            ' ClientList gives one client per line: a tab, then the client's name.
            Assert.Contains(vbTab & "Garage:1" & vbLf, f.Host.Execute("function ClientList"))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigPageSavesSettingsAndManualCameras()
        ' Reads a key from the plug-in's own ini file, with "" when the key is missing.
        Dim ini As Func(Of String, String, String) = Function(section, key) f.Host.GetINISetting(section, key, "", "hspi_HSTouch.ini")
        Assert.Contains("api_key", f.Host.Execute("page HSTouchConfigPage"))
        f.Host.Execute("post HSTouchConfigPage id=add_cam")
        Assert.Equal("http://", ini("Manual Cameras", "url_UnNamed"))
        ' Control ids carry names as UTF-8 hex. For example, "UnNamed" becomes 556E4E616D6564.
        Dim hexName As String = HSPI_HSTOUCH.Util.EncodeHex("UnNamed")
        f.Host.Execute("post HSTouchConfigPage cam_" & hexName & "=Front")
        ' The posted value is url-encoded and must be stored decoded.
        f.Host.Execute("post HSTouchConfigPage url_" & HSPI_HSTOUCH.Util.EncodeHex("Front") & "=http%3A%2F%2F127.0.0.1%3A10213%2Ffront.png")
        Assert.Equal("http://127.0.0.1:10213/front.png", ini("Manual Cameras", "url_Front"))
        ' After the rename, the url is kept under Front alone, and the UnNamed key is empty.
        Assert.Equal("", ini("Manual Cameras", "url_UnNamed"))
        ' One post can both delete a camera and save settings. A detailed_logging value of
        ' "checked" is stored as Debug=True.
        f.Host.Execute("post HSTouchConfigPage del_" & HSPI_HSTOUCH.Util.EncodeHex("Front") & "=1&screen_passcode=1234&detailed_logging=checked")
        Assert.Equal("", ini("Manual Cameras", "url_Front"))
        Assert.Equal("1234", ini("Settings", "screenpasscode"))
        Assert.Equal("True", ini("Settings", "Debug"))
        Assert.Equal("False", ini("Settings", "gFoscamDiscover"))
    End Sub

    <Fact>
    Public Sub SpeechReachesPanelAndPhraseReachesHost()
        Using c As TouchClient = f.Panel("Bedroom:1")
            f.Host.Speak("Good night")
            ' A spoken phrase reaches the panel as a PLAYWAV frame.
            Assert.StartsWith("PLAYWAV|", c.Expect("PLAYWAV|"))
            Assert.Equal("OK", c.Command("recognize|lights off"))
            Assert.Contains("lights off", f.Host.Recognized)
        End Using
    End Sub

    <Fact>
    Public Sub FramesJoinedOrSplitAcrossReadsAreEachAnswered()
        Using c As TouchClient = f.Panel("Cellar:1")
            ' The first write holds one whole frame and the start of the next. 81 must be answered
            ' while "COMMAND|82|nu" waits for the rest.
            c.SendRaw("COMMAND|81|null" & ChrW(2) & "COMMAND|82|nu")
            c.Expect("81|OK")
            ' The pause makes it likely that the rest arrives in a read of its own.
            Thread.Sleep(200)
            c.SendRaw("ll" & ChrW(2))
            c.Expect("82|OK")
        End Using
    End Sub

    <Fact>
    Public Sub RepeatedCommandIdIsAnsweredWithoutActing()
        Using c As TouchClient = f.Panel("Loft:1")
            ' The same id 77 is sent twice. The second send must be answered OK without acting
            ' again.
            c.Send("COMMAND|77|setdevicevalue|" & f.Lamp & "|20")
            c.Expect("77|OK")
            f.Host.SetDeviceValueByRef(f.Lamp, 0, True)
            c.Send("COMMAND|77|setdevicevalue|" & f.Lamp & "|20")
            c.Expect("77|OK")
            ' The host's reset to 0 remains, so the repeated setdevicevalue did not set 20 again.
            Assert.Equal(0, f.Host.DeviceValueEx(f.Lamp))
        End Using
    End Sub
End Class

Partial Public Class PluginTests
    <Fact>
    Public Sub ControlListEntriesSwitchTheDevice()
        Using c As TouchClient = f.Panel("Office:1")
            ' Control entries are separated by character 6, and the fields within an entry by
            ' character 3. The lamp's three pairs give three entries, and a Toggle On/Off entry
            ' comes fourth.
            Dim controls() As String = c.Command("getdevicecontrol|" & f.Lamp).Split(ChrW(6))
            Assert.Equal(4, controls.Length)
            Assert.StartsWith("Toggle On/Off" & ChrW(3), controls(3))
            f.Host.SetDeviceValueByRef(f.Lamp, 100, True)
            ' With the lamp at 100 (On), setdevicevalue 9000 must leave it at 0, its Off value.
            Assert.Equal("OK", c.Command("setdevicevalue|" & f.Lamp & "|9000"))
            Assert.Equal(0, f.Host.DeviceValueEx(f.Lamp))
            ' A device whose controls are not marked On or Off: "on" and "off" take its highest and lowest.
            Dim fan As Integer = f.Host.NewDeviceRef("Fan")
            f.Host.DeviceVSP_AddPair(fan, New VSVGPairs.VSPair(ePairStatusControl.Both) With {.Value = 0, .Status = "Stop"})
            f.Host.DeviceVSP_AddPair(fan, New VSVGPairs.VSPair(ePairStatusControl.Both) With {.Value = 255, .Status = "Run"})
            Assert.Equal("OK", c.Command("capihandlestatus|" & fan & "|on|0"))
            Assert.Equal(255, f.Host.DeviceValueEx(fan))
            Assert.Equal("OK", c.Command("capihandlestatus|" & fan & "|off|0"))
            Assert.Equal(0, f.Host.DeviceValueEx(fan))
        End Using
    End Sub

    <Fact>
    Public Sub EachCommandOfAReadGetsItsOwnWholeText()
        Using c As TouchClient = f.Panel("Pantry:1")
            ' Two commands arrive in one write, and each must be handled with only its own text.
            ' 92 has no device ref and gets an empty reply.
            c.SendRaw("COMMAND|91|getdeviceinfo|" & f.Lamp & ChrW(2) & "COMMAND|92|getdeviceinfo" & ChrW(2))
            Assert.Contains("Lamp", c.Expect("91|"))
            Assert.Equal("92|", c.Expect("92|"))
            Dim bytes() As Byte = Encoding.UTF8.GetBytes("COMMAND|93|recognize|K" & ChrW(&HFC) & "che an" & ChrW(2))
            ' The prefix is 22 bytes, so the cut at 23 falls between the two UTF-8 bytes of ü. The
            ' server must join them before decoding, or the phrase reaches the host altered.
            Dim cut As Integer = Encoding.UTF8.GetByteCount("COMMAND|93|recognize|K") + 1
            c.SendBytes(bytes, 0, cut)
            Thread.Sleep(200)
            c.SendBytes(bytes, cut, bytes.Length - cut)
            c.Expect("93|")
            Assert.Contains("K" & ChrW(&HFC) & "che an", f.Host.Recognized)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigPageDeleteButtonAndRenameKeepOtherCameras()
        Dim url As Func(Of String, String) = Function(name) f.Host.GetINISetting("Manual Cameras", "url_" & name, "", "hspi_HSTouch.ini")
        Dim hex As Func(Of String, String) = Function(name) HSPI_HSTOUCH.Util.EncodeHex(name)
        f.Host.Execute("post HSTouchConfigPage id=add_cam")
        f.Host.Execute("post HSTouchConfigPage url_" & hex("UnNamed") & "=http%3A%2F%2F127.0.0.1%3A10213%2Fgate.png")
        ' The UnNamed camera is renamed to Gate, keeping the url that was just posted.
        f.Host.Execute("post HSTouchConfigPage cam_" & hex("UnNamed") & "=Gate")
        f.Host.Execute("post HSTouchConfigPage id=add_cam")
        ' Renaming the second UnNamed camera to the name Gate, which is already taken, must leave
        ' both cameras as they were, as the next two asserts check.
        f.Host.Execute("post HSTouchConfigPage cam_" & hex("UnNamed") & "=Gate")
        Assert.Equal("http://127.0.0.1:10213/gate.png", url("Gate"))
        Assert.Equal("http://", url("UnNamed"))
        ' Here the delete arrives as a button id (id=del_<hex>), unlike the del_<hex>=1 field of
        ' the other config test.
        f.Host.Execute("post HSTouchConfigPage id=del_" & hex("UnNamed"))
        f.Host.Execute("post HSTouchConfigPage id=del_" & hex("Gate"))
        Assert.Equal("", url("UnNamed"))
        Assert.Equal("", url("Gate"))
    End Sub

    <Fact>
    Public Sub MessageToBroadcastReachesEveryPanel()
        Using a As TouchClient = f.Panel("Nook:1"), b As TouchClient = f.Panel("Yard:1")
            a.Send("COMMAND|5|message|Storm|5|BROADCAST")
            ' The sender gets the broadcast too, and before its "5|ok5" reply. Expect discards
            ' frames, so the reverse order would time out here.
            Assert.Equal("BROADCAST|Storm|5|", a.Expect("BROADCAST|"))
            a.Expect("5|ok5")
            Assert.Equal("BROADCAST|Storm|5|", b.Expect("BROADCAST|"))
        End Using
    End Sub

    <Fact>
    Public Sub SecureImageUrlWithCredentialsStaysSecure()
        ' A plain TCP listener records the first byte the plug-in sends. It completes no TLS
        ' handshake, so the request can only fail.
        Dim camera As New TcpListener(IPAddress.Loopback, 10214)
        camera.Start()
        ' Only one connection is accepted. Its first byte shows whether the request began as TLS
        ' or as plain HTTP.
        Dim first As Task(Of Byte) = Task.Run(Function()
                                                     Using s As Socket = camera.AcceptSocket()
                                                         Dim b(0) As Byte
                                                         s.Receive(b)
                                                         Return b(0)
                                                     End Using
                                                 End Function)
        Using c As TouchClient = f.Panel("Gym:1")
            Assert.Equal("NOTHING", c.Command("getimage|https://cam:pw@127.0.0.1:10214/snap.png|0|0|false"))
        End Using
        ' The listener is stopped only after the panel is closed, so the accept task has already
        ' finished or fails instead of hanging.
        camera.Stop()
        Assert.Equal(CByte(&H16), first.Result) ' a TLS handshake, not a plain "GET"
    End Sub
End Class
