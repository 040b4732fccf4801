' Runs the plugin's periodic maintenance and finds bridges on the network. MainWatchTimer keeps
' calling InitPlugin until it succeeds, and after that it starts the cache timers of registered
' bridges. RefreshWatchTimer imports new bridges, disposes caches flagged RemoveMe, refreshes
' devices on reachable bridges, prunes unregistered bridges that stop answering ping, and feeds
' energy usage into SQLite. UPNP.Bridgescan sends an SSDP M-SEARCH and collects the replies with
' UDPListener. It queries the meethue list only when no SSDP reply came back, and it always
' queries the deCONZ list, passing each new or moved address to MyBridges.BridgeFound. Each
' routine guards against overlapping runs with a static or Shared flag, and all of them share the
' module-level bridge tables and cache dictionaries.
#Region "Imports"

Imports System.Threading
Imports HomeSeerAPI
Imports System.ComponentModel

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Reflection


#End Region

Partial Module HueTools
#Region "Timers"

    ''' <summary>
    ''' Main thread of plugin, to check bridges and light responses
    ''' </summary>
    Private Sub MainWatchTimer()

        Static MainTimerCount As Integer = 0
        Static blockDevicesRefresh As Boolean = False
        Static blockMainTimer As Boolean = False
        Dim tickCnt As Integer = 0
        Dim ThisProcess As Process = System.Diagnostics.Process.GetCurrentProcess()

        ' Once EndAllThreads is set, the tick returns at once and does not even log the re-entry
        ' check below.
        If EndAllThreads Then
            Exit Sub
        End If

        ' Static locals keep their values between calls, so blockMainTimer stays True while an
        ' earlier tick is still inside the Try block; a tick that arrives then only logs and
        ' returns instead of running in parallel.
        If blockMainTimer Then
            If TrSwitchAll.TraceVerbose Then Log("MainTimer running already, exiting", LogLevel.Verbose)
        Else
            blockMainTimer = True
            blockMainTimer = True
            'INTERNAL PLUGIN MAINTENANCE TASKS
            Try
                Log("Checking plugin health " & Now, LogLevel.Debug)
                ' While PluginInited is False, every tick calls InitPlugin again. When it
                ' succeeds, UpdateTimer is created with due time 0, so UpdateStatusTimer runs at
                ' once and then every RefreshRate milliseconds.
                If Not PluginInited Then
                    'Plugin status not determined yet, init timers
                    If InitPlugin() Then
                        Log("Plugin succesfully started", LogLevel.Normal)
                        UpdateTimer = New Threading.Timer(AddressOf UpdateStatusTimer, Nothing, 0, RefreshRate)
                    End If
                Else
                    ' This branch runs once the plugin is initialised. It starts the timers of
                    ' registered bridges whose cache is not running yet and is not flagged RemoveMe,
                    ' which StartBridge and RefreshWatchTimer drop instead of restarting.
                    If MyBridgesTable.Rows.Count > 0 Then
                        For Each bridge In MyBridges.GetRegisteredBridges()
                            If TrSwitchAll.TraceVerbose Then Log("check processes bridge " & bridge.Name, LogLevel.Verbose)
                            ' An unreachable bridge only gets a warning; its cache timer below is
                            ' still started if the other conditions hold.
                            If Not bridge.Reachable Then
                                Log("Bridge " & bridge.Name & " not reachable.", LogLevel.Warning)
                            End If
                            If bridge.Philips Then
                                ' Caches are looked up by BridgeSerial, and a registered bridge
                                ' with no entry in the dictionary is skipped. The Philips and
                                ' deCONZ checks are independent, so a row with both flags has both
                                ' dictionaries checked.
                                If HueBridgeCaches.ContainsKey(bridge.BridgeSerial) AndAlso Not HueBridgeCaches(bridge.BridgeSerial).Started AndAlso Not HueBridgeCaches(bridge.BridgeSerial).RemoveMe Then
                                    HueBridgeCaches(bridge.BridgeSerial).StartTimer()
                                    Log("Timers for bridge " & bridge.Name & " are being started ", LogLevel.Normal)
                                End If
                            End If
                            If bridge.deCONZ Then
                                If DeConzBridgeCaches.ContainsKey(bridge.BridgeSerial) AndAlso Not DeConzBridgeCaches(bridge.BridgeSerial).Started AndAlso Not DeConzBridgeCaches(bridge.BridgeSerial).RemoveMe Then
                                    DeConzBridgeCaches(bridge.BridgeSerial).StartTimer()
                                    Log("Timers for bridge " & bridge.Name & " are being started ", LogLevel.Normal)
                                End If
                            End If

                        Next
                    Else
                        Log("MainWatchThread: No bridge found, plugin will scan until found", LogLevel.Warning)
                    End If
                End If
                blockDevicesRefresh = True

            Catch ex As InvalidOperationException
                'do not log as errors, will probably happen during shutdown
            Catch ex As Exception
                Log(ex.Message, LogLevel._Error)
                If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            End Try

            ' Reached after normal completion and after either catch, so a handled exception still
            ' releases the guard for the next tick.
            blockMainTimer = False
        End If

    End Sub
    ''' <summary>
    ''' Refresh Device list from bridge, check for new bridges
    ''' </summary>
    Private Sub RefreshWatchTimer()

        Static blockRefresh As Boolean = False
        Static PollOnce As Integer = 0
        Static blockRefreshWatch As Boolean = False
        Static intRfshTimerCount As Integer = 0
        Dim tickCnt As Integer = 0
        Dim ThisProcess As Process = System.Diagnostics.Process.GetCurrentProcess()

        ' Same re-entry guard as the main timer, but the skip is logged at Debug level rather than
        ' only under verbose tracing.
        If blockRefresh Then
            Log("RefreshWatchTimer running already, exiting", LogLevel.Debug)
        Else
            blockRefresh = True

            Log("RefreshWatchTimer: Checking for lights and groups, maintenance lifetime usage " & Now, LogLevel.Debug)
            Try
                ' The tick counter only drives the periodic logging of HourlyMessages further
                ' down.
                intRfshTimerCount += 1
                ' check for new bridges to import
                BridgeApi.CheckNewImports()

                'check for disposed caches
                For Each BridgeSerial In HueBridgeCaches.Keys.ToList()
                    ' Keys are copied with ToList so entries can be removed while looping. Each
                    ' flagged cache is disposed before it leaves the dictionary.
                    If HueBridgeCaches(BridgeSerial).RemoveMe Then
                        HueBridgeCaches(BridgeSerial).Dispose()
                        HueBridgeCaches.Remove(BridgeSerial)
                    End If
                Next

                ' The INI is read only while DumpEnabled is False, and the setting is written back
                ' as False straight away. A True in the file therefore switches dumping on once,
                ' and the file is not read again while DumpEnabled stays True.
                If System.IO.File.Exists(hs.GetAppPath & "/Config/LanvalinHue.ini") AndAlso Not DumpEnabled Then
                    DumpEnabled = CBool(hs.GetINISetting("Setting", "DumpEnabled", "False", "LanvalinHue.ini"))
                    hs.SaveINISetting("Setting", "DumpEnabled", "False", "LanvalinHue.ini")
                End If

                ' Same dispose-and-remove pass as above, for the deCONZ caches.
                For Each BridgeSerial In DeConzBridgeCaches.Keys.ToList()
                    If DeConzBridgeCaches(BridgeSerial).RemoveMe Then
                        DeConzBridgeCaches(BridgeSerial).Dispose()
                        DeConzBridgeCaches.Remove(BridgeSerial)
                    End If
                Next


                ' Devices are refreshed only for registered bridges that are currently reachable.
                For Each BridgeT As HueDataSet.MyBridgesTableRow In MyBridges.GetRegisteredBridges()
                    If BridgeT.Reachable Then
                        RefreshDevices(BridgeT)
                    End If
                Next
                ' Worked example: the counter runs 1,2,...,8 and then resets to 0, so messages are
                ' logged at counts 4 and 8, which is every fourth tick.
                If intRfshTimerCount Mod 4 = 0 Then
                    For Each message In HourlyMessages.Keys
                        Log(HourlyMessages(message), LogLevel.Normal)
                    Next
                End If
                ' 8 is a multiple of 4, so the reset keeps the counter small without changing the
                ' every-fourth-tick rhythm.
                If intRfshTimerCount >= 8 Then intRfshTimerCount = 0


                'See if we need to remove a bridge from the list 
                Dim RowToDelete As String = ""
                ' Concatenating False yields the filter "Registered=False AND IPAddress <> ''",
                ' which selects only unregistered rows that have an address.
                Dim MsgRows() As DataRow = MyBridgesTable.Select("Registered=" & False & " AND IPAddress <> ''")
                For Each bridgeT As HueDataSet.MyBridgesTableRow In MsgRows
                    ' A row that answers ping is handed to BridgeProbeForMove, and the
                    ' unregistered-bridge message is logged only when that returns False. A row
                    ' that does not answer is marked for deletion.
                    If My.Computer.Network.Ping(bridgeT.IPAddress) Then
                        'bridge still known on network, probe for move
                        Dim bFound As Boolean = MyBridges.BridgeProbeForMove(bridgeT.IPAddress, bridgeT)
                        If Not bFound Then
                            Log("Info: -- Unregistered bridge found on network at " & bridgeT.IPAddress, LogLevel.Normal)
                        End If
                    Else
                        ' RowToDelete holds a single serial; each failing row overwrites it, and
                        ' the deletion after the loop uses the last value.
                        RowToDelete = bridgeT.BridgeSerial
                    End If
                Next
                ' Deletion happens after the loop, and an empty string means no row failed ping.
                If RowToDelete <> "" Then MyBridgesTable.FindByBridgeSerial(RowToDelete).Delete()

                'For WattMeter devices; check for timeouts and write to sqlite
                For Each LightT As HueDataSet.MyLightsTableRow In MyLightsTable.Rows
                    Try
                        ' The per-light Try ignores any exception from one light, for example one
                        ' raised while reading its parent bridge row or state, so the remaining
                        ' lights are still processed.
                        If LightT.MyBridgesTableRow.Reachable Then
                            ' EnergyProcess is called only for lights that are on and reachable
                            ' and that sit on a reachable bridge.
                            If CBool(LightT.state.on AndAlso LightT.state.reachable) Then
                                EnergyProcess(LightT.ID, LightT.BridgeSerial, True, False)
                            End If
                        End If
                    Catch ex As Exception
                        'nop
                    End Try
                Next
                'write USage table modifications to DB
                If UsageTable.GetChanges IsNot Nothing Then SQLiteFunctions.UpdateUsage()


            Catch ex As Exception
                Log(ex.Message, LogLevel._Error)
                If TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            End Try
            blockRefreshWatch = True
            ' The guard is cleared after the Try, so the next tick runs even if this one logged an
            ' exception.
            blockRefresh = False
        End If

    End Sub
#End Region

#Region "Classes"
' ReSharper disable once UnusedMember.Global

    <Serializable()> Friend Structure IDKey
        ''' <summary>
        ''' Holds an ID and a BridgeSerial together as one serializable value.
        ''' </summary>
        Friend ID As String
        Friend BridgeSerial As String
    End Structure

#End Region

#Region "Subs and Functions"

#End Region

End Module

#Region "UPNP"
Public Class UPNP
    ''' <summary>
    ''' UDPListener overwrites this for each bridge reply it parses, so after a scan it holds the
    ''' last address seen.
    ''' </summary>
    Public Shared BridgeIP As String
    Friend Shared Scanning As Boolean = False
    ''' <summary>
    ''' A relaxed delegate conversion lets the parameterless Bridgescan serve as a TimerCallback,
    ''' whose state argument is dropped.
    ''' </summary>
    Friend Shared MainUPNP As Threading.TimerCallback = AddressOf Bridgescan
    Friend Shared ReadOnly timeout As TimeSpan = TimeSpan.FromSeconds(5)
    Friend Shared DiscoveredEndpoints As New List(Of String)
    ''' <summary>
    ''' Addresses in this list are skipped when they appear in SSDP replies.
    ''' </summary>
    Friend Shared EmulatedBridges As New List(Of String)
    ''' <summary>
    ''' Deduplicates addresses within one scan. UDPListener replaces the list at its start, and the
    ''' meethue and deCONZ steps read it afterwards.
    ''' </summary>
    Private Shared FoundAddresses As New List(Of String)

    Friend Shared Sub Bridgescan()
        ' Stap records how far the scan got and is prefixed to the verbose exception log, so a
        ' failure can be placed within the steps.
        Dim Stap As String = "Stap-1 start"
        Try
            If EndAllThreads Then Exit Sub
            ' Scanning is cleared after all the catches at the end, so one failed scan does not
            ' block later ones.
            If Scanning Then
                If TrSwitchAll.TraceVerbose Then Log("Bridgescan already running, quiting this scan ", LogLevel.Verbose)
                Exit Sub
            End If
            Scanning = True
            Dim BridgeUri As Uri
            Dim Client As WebClient
            Dim Response As String
            ' An address in the INI setting Bridge/ipaddress goes to MyBridges.CheckBackDoor
            ' before any network discovery starts.
            If System.IO.File.Exists(hs.GetAppPath & "/Config/LanvalinHue.ini") Then
                Dim IniIP As String = hs.GetINISetting("Bridge", "ipaddress", "", "LanvalinHue.ini")
                If IniIP <> "" Then
                    Log("Found IP in INI file, checking if it is a valid address", LogLevel.Warning)
                    MyBridges.CheckBackDoor(IniIP)
                End If
            End If
            Log("Start Scan for bridges " & Now, LogLevel.Debug)
            ' The search is sent from local port 1800, the same port UDPListener binds next, so
            ' replies addressed to the sender reach the listener. SSDPBroadcast closes its client
            ' first to free that port.
            SSDPBroadcast("upnp:rootdevice", "1", 1800)
            BridgeUri = New Uri("https://www.meethue.com/api/nupnp")
            Stap = "stap 1.1 meethue call"
            Client = New WebClient()
            Response = ""
            ' With 15, UDPListener waits 30 s plus up to 10 s of polling. The meethue list is
            ' fetched only when it returns False, meaning no reply line contained IpBridge.
            If Not UDPListener(1800, 15) Then
                Stap = "stap 1.0 meethue uri setting"
                Try
                    Response = Client.DownloadString(hs.GetINISetting("Discovery", "meethue", SiteMeetHue, "LanvalinHue.ini"))
                    Stap = "stap 1.2 meethue done"
                    If TrSwitchAll.TraceVerbose Then Log("UPNP checkmeethue " & Response, LogLevel.Verbose)
                    ' Responses of five characters or fewer, such as an empty JSON list, are
                    ' treated as containing no bridges.
                    If Response.Length > 5 Then
                        ' "},{" becomes "|" before braces and brackets are removed, so each object
                        ' becomes one field string. Worked example:
                        ' [{"id":"x","internalipaddress":"a.b.c.d"}] yields one entry; after
                        ' quotes are removed, the item internalipaddress:a.b.c.d splits on ':' and
                        ' gives a.b.c.d.
                        Dim Bridges() As String = Response.Replace("},{", "|").Replace("{", "").Replace("}", "").Replace("[", "").Replace("]", "").Split("|"c)
                        For Each BridgeInfo As String In Bridges
                            BridgeInfo = BridgeInfo.Replace("""", "")
                            Dim Items() As String = BridgeInfo.Split(","c)
                            Dim IP As String = ""
                            Dim Port As String = ""
                            For Each Item As String In Items
                                If Item.Contains("internalipaddress") Then IP = Item.Split(":"c)(1).Trim()
                                If Item.Contains("internalport") Then Port = Item.Split(":"c)(1).Trim()
                            Next
                            If Not FoundAddresses.Contains(IP) Then
                                If MyBridgesTable.Select("IPAddress='" & IP.Replace("'", "''") & "'").Count() = 0 Then
                                    If TrSwitchAll.TraceVerbose Then Log("Unknown Bridge found on IP " & IP, LogLevel.Verbose)
                                    ' New addresses from this list are registered with port 80;
                                    ' the parsed Port is not passed.
                                    MyBridges.BridgeFound(IP, CStr(80))
                                    FoundAddresses.Add(IP)
                                Else
                                    If TrSwitchAll.TraceVerbose Then Log("Known Bridge found on IP " & IP, LogLevel.Verbose)
                                    ' Known addresses are also added, so the deCONZ step later in
                                    ' this scan skips them.
                                    FoundAddresses.Add(IP)
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception
                    Log(ex.Message, LogLevel._Error)
                    If TrSwitchAll.TraceVerbose Then Log(Stap & " ---- " & GetExceptionInfo(ex), LogLevel.Verbose)
                End Try
            End If
            ' The deCONZ list is queried on every scan, whatever SSDP found. It sits outside the
            ' inner Try, so a WebException here ends the scan through the outer catch.
            Stap = "stap-2 dresden query: https://dresden-light.appspot.com/discover"
            BridgeUri = New Uri(hs.GetINISetting("Discovery", "deconz", SitedeCONZ, "LanvalinHue.ini"))
            Client = New WebClient()
            Response = Client.DownloadString(BridgeUri)
            Stap = "stap-3 dresden query gereed "
            If TrSwitchAll.TraceVerbose Then Log("UPNP deCONZ " & Response, LogLevel.Verbose)
            If Response.Length > 5 Then
                ' Only the separator is replaced here, so brackets and braces stay attached to the
                ' first and last fields of the outer entries.
                Dim Bridges() As String = Response.Replace("},{", "|").Split("|"c)
                If TrSwitchAll.TraceVerbose Then Log("UPNP deCONZ: number of bridges found: " & Bridges.Count(), LogLevel.Verbose)
                For Each BridgeInfo As String In Bridges
                    BridgeInfo = BridgeInfo.Replace("""", "")
                    Dim Items() As String = BridgeInfo.Split(","c)
                    Dim IP As String = ""
                    Dim Port As String = ""
                    For Each Item As String In Items
                        If Item.Contains("internalipaddress") Then IP = Item.Split(":"c)(1).Trim()
                        If Item.Contains("internalport") Then Port = Item.Split(":"c)(1).Trim()
                    Next
                    Log("deCONZ Ip address " & IP & " Port " & Port, LogLevel.Verbose)
                    ' An entry without an internalport field defaults to port 80.
                    If Port = "" Then Port = CStr(80)
                    If IP = "" Then Log("unexpected UPNP result returned (IP Address=unknown - " & BridgeInfo, LogLevel.Warning)
                    Stap = "stap-4 port bepaald? " & Port
                    ' Unlike the meethue step, this path does not add addresses to FoundAddresses.
                    If IP <> "" AndAlso Not FoundAddresses.Contains(IP) Then
                        If MyBridgesTable.Select("IPAddress='" & IP.Replace("'", "''") & "'").Count() = 0 Then
                            If TrSwitchAll.TraceVerbose Then Log("Unknown Bridge found on IP " & IP, LogLevel.Verbose)
                            MyBridges.BridgeFound(IP, Port)
                        Else
                            Dim KnownBridge As HueDataSet.MyBridgesTableRow = CType(MyBridgesTable.Select("IPAddress='" & IP.Replace("'", "''") & "'").First(), HueDataSet.MyBridgesTableRow)
                            Log("Checking port on " & KnownBridge.Name & " to see if it is " & Port, LogLevel.Verbose)
                            ' The stored port is compared numerically; for example, a stored 80
                            ' against a reported 8080 calls BridgeFound(IP, "8080") to update the
                            ' row.
                            If KnownBridge.Port <> CDbl(Port) Then
                                Log("Correcting port for bridge " & KnownBridge.Name, LogLevel.Normal)
                                MyBridges.BridgeFound(IP, Port)
                            Else
                                If TrSwitchAll.TraceVerbose Then Log("UPNP: Known Bridge found on IP " & IP, LogLevel.Verbose)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As System.IO.FileLoadException
            ' Only a load failure whose message names Newtonsoft.Json gets the guidance messages;
            ' other FileLoadExceptions are swallowed without logging.
            If ex.Message.Contains("Newtonsoft.Json") Then
                Log("====== The plugin has an issue with a wrong placed Newtonsoft.Json.DLL file", LogLevel._Error)
                Log("====== Probably there is a different version of this file in either " & hs.GetAppPath & " or " & hs.GetAppPath & "\bin", LogLevel._Error)
                Log("====== Please remove this file and make sure the Newtonsoft.Json.DLL in " & hs.GetAppPath & "\bin\LanvalinHue is present", LogLevel._Error)
                Log("====== disable this plugin until the issue is resolved?", LogLevel._Error)
            End If
        Catch ex As WebException
            ' A WebException is logged only under verbose tracing, and no error is recorded.
            If TrSwitchAll.TraceVerbose Then Log("UPNP scan aborted - incomplete response from bridge", LogLevel.Verbose)
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Log(Stap & " ---- " & GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
        Scanning = False
        Log("End search for bridges", LogLevel.Debug)
    End Sub

    ''' <summary>
    ''' The request always asks for ST ssdp:all with the given MX value. It is sent to the INI
    ''' setting Discovery/ssdp, which defaults to the standard SSDP multicast group, on port 1900.
    ''' </summary>
    Public Shared Sub SSDPBroadcast(strSearchST As String, MXTime As String, Port As Integer)
        Dim Client As UdpClient = Nothing
        Try
            ' Binding to Port throws if that port is in use; the catch then logs only under
            ' verbose tracing, and no search is sent.
            Client = New UdpClient(Port)
            Dim Request() As Byte = Encoding.ASCII.GetBytes("M-SEARCH * HTTP/1.1" & vbCrLf & "HOST: 239.255.255.250:1900" & vbCrLf & "MAN: ""ssdp:discover""" & vbCrLf & "MX: " & MXTime & vbCrLf & "ST: ssdp:all" & vbCrLf & vbCrLf)
            Client.Connect(hs.GetINISetting("Discovery", "ssdp", "239.255.255.250", "LanvalinHue.ini"), 1900)
            Client.Send(Request, Request.Length)
            ' The client is closed on both paths, which releases the local port that UDPListener
            ' binds right after.
            If Client IsNot Nothing Then Client.Close()
        Catch ex As Exception
            If Client IsNot Nothing Then Client.Close()
            If TrSwitchAll.TraceVerbose Then Log(ex.Message, LogLevel.Verbose)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True once any received line contains IpBridge, and processes that reply's LOCATION
    ''' as a bridge address.
    ''' </summary>
    Public Shared Function UDPListener(strPort As Integer, DiscoTime As Integer) As Boolean
        Dim EndPoint As IPEndPoint = Nothing
        Dim Listener As UdpClient = Nothing
        Dim Received As New StringBuilder()
        Dim Found As Boolean = False
        Try
            ' FoundAddresses is replaced here, so deduplication starts fresh with every scan.
            FoundAddresses = New List(Of String)
            EndPoint = New IPEndPoint(IPAddress.Any, strPort)
            Listener = New UdpClient(EndPoint)
            ' The fixed wait is DiscoTime*2 seconds, e.g. 15 gives 30000 ms. It is followed by up
            ' to 10 one-second checks for the first datagram.
            Thread.Sleep(DiscoTime * 2 * 1000)
            Dim Tries As Integer = 0
            Do While Listener.Available = 0 And Tries < 10
                Thread.Sleep(1000)
                Tries += 1
            Loop
            Dim Blocks() As String
            Dim Data() As Byte
            ' All queued datagrams are drained into one string before parsing, so replies from
            ' several devices are mixed together.
            Do While Listener.Available <> 0
                Data = Listener.Receive(EndPoint)
                Received.Append(Encoding.ASCII.GetString(Data))
            Loop
            If Listener IsNot Nothing Then Listener.Close()
            ' The combined text is cut at every capital H. The IpBridge line and its LOCATION
            ' header must fall in the same block for the parse below.
            Blocks = Received.ToString().Split("H"c)
            If TrSwitchAll.TraceVerbose Then Log(CStr(UBound(Blocks, 1)) & " blocks found to process", LogLevel.Verbose)
            For BlockIndex As Integer = 0 To UBound(Blocks, 1)
                Dim Lines() As String = Blocks(BlockIndex).Split(ControlChars.Cr)
                ' Tries is reused as the line index within the current block.
                For Tries = 0 To UBound(Lines, 1)
                    If Not Lines(Tries).IndexOf("IpBridge") = -1 Then
                        Found = True
                        Dim Location As String = Blocks(BlockIndex).Substring(Blocks(BlockIndex).ToLower().IndexOf("location:", StringComparison.Ordinal) + 9)
                        Location = Location.Substring(0, Location.IndexOf(vbCr, StringComparison.Ordinal)).Trim()
                        BridgeIP = Location.Replace("http://", "").Replace("/description.xml", "")
                        ' A LOCATION without ':port' makes index 1 throw; the catch then abandons
                        ' all remaining blocks, and Found is returned as already set.
                        Dim BridgePort As Integer = CInt(BridgeIP.Split(":"c)(1))
                        BridgeIP = BridgeIP.Split(":"c)(0)
                        ' Continue For moves to the next line of the same block.
                        If EmulatedBridges.Contains(BridgeIP) Then
                            Continue For
                        End If
                        If Not FoundAddresses.Contains(BridgeIP) Then
                            If MyBridgesTable.Select("IPAddress='" & BridgeIP.Replace("'", "''") & "'").Count() = 0 Then
                                If TrSwitchAll.TraceVerbose Then Log("UPNP: Unknown Bridge found on IP " & BridgeIP, LogLevel.Verbose)
                                MyBridges.BridgeFound(BridgeIP, CStr(BridgePort))
                                FoundAddresses.Add(BridgeIP)
                            Else
                                Dim KnownBridge As HueDataSet.MyBridgesTableRow = CType(MyBridgesTable.Select("IPAddress='" & BridgeIP.Replace("'", "''") & "'").First(), HueDataSet.MyBridgesTableRow)
                                ' A known bridge replying on a different port is passed to
                                ' BridgeFound again so its stored port changes.
                                If KnownBridge.Port <> BridgePort Then
                                    Log("Correcting port for bridge " & KnownBridge.Name, LogLevel.Normal)
                                    MyBridges.BridgeFound(BridgeIP, CStr(BridgePort))
                                Else
                                    If TrSwitchAll.TraceVerbose Then Log("UPNP: Known Bridge found on IP " & BridgeIP, LogLevel.Verbose)
                                End If
                            End If
                            ' The address is added whether new or known, so repeated replies from
                            ' the same bridge are handled only once.
                            FoundAddresses.Add(BridgeIP)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' The listener is closed here on failure, because the close after draining is skipped
            ' when an exception occurs.
            If Listener IsNot Nothing Then Listener.Close()
            Log(ex.Message, LogLevel._Error)
        End Try
        Return Found
    End Function
End Class
#End Region
