Imports System.Xml
Imports System.Threading
Imports System.Net
Imports HomeSeerAPI.PlugExtraData
Public Class MyBridges
    ''' <summary>
    ''' Used as the devicetype in the registration body and as the log source name.
    ''' </summary>
    Const DeviceType = "LanvalinHue"

    Friend Shared Sub Init()
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("My bridges init", LogLevel.Verbose)

        FindBridgesSelf()
    End Sub


    ''' <summary>
    ''' Scans HS for existing bridge devices and checks each bridge's address. It also registers
    ''' rows for bridges not yet in the table, and starts the periodic UPnP scan.
    ''' </summary>
    Friend Shared Sub FindBridgesSelf()
        ' routine is called during startup and plugin start and can last for long periods because we do registration of new found bridges

        Static FirstTime As Boolean = True
        Dim HSDevice As Scheduler.Classes.DeviceClass = Nothing

        Dim PEDClass As HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Dim DevType As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
        Dim HueBridge As Hue.bridge
        Dim UserName As String = Nothing
        Dim BridgeRow As HueDataSet.MyBridgesTableRow
        Dim BridgeRowFound As HueDataSet.MyBridgesTableRow

        Dim BridgeSerial As String

        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("starting", LogLevel.Verbose)

        ' find connected bridges and build status object structure on real life status
        If LanvalinProperties.MyBridgesTable.Rows.Count = 0 And FirstTime Then
            FirstTime = False

            ' first scan for existing bridgedevices
            Dim DeviceEnumerator As Scheduler.Classes.clsDeviceEnumeration = hs.GetDeviceEnumerator
            If DeviceEnumerator Is Nothing Then Log("No devices found in HS!!", LogLevel._Error)

            Log("Searching for Hue devices", LogLevel.Debug)
            Try
                While Not DeviceEnumerator.Finished

                    HSDevice = DeviceEnumerator.GetNext

                    If HSDevice.Interface(Nothing) = IFACE_NAME Then
                        PEDClass = HSDevice.PlugExtraData_Get(hs)

                        DevType = HSDevice.DeviceType_Get(hs)

                        ' Subtype 0 marks the plugin's bridge device. Other subtypes of this
                        ' interface are skipped here.
                        If DevType.Device_SubType = ApiSubTypes.Bridge Then


                            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("FindBridgesSelf: Bridge device found, checking " & HSDevice.Name(hs), LogLevel.Verbose)
                            BridgeSerial = PEDGet(PEDClass, "bridgeserial")

                            ' check in bridges structure if device is already known:
                            BridgeRowFound = LanvalinProperties.MyBridgesTable.FindByBridgeSerial(BridgeSerial)

                            ' make bridge selected in hs
                            If IsNothing(hs.DeviceVSP_Get(HSDevice.Ref(Nothing), 1, HomeSeerAPI.ePairStatusControl.Control)) Then

                                Dim StatVSPair = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Control)
                                StatVSPair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
                                StatVSPair.Value = 1
                                StatVSPair.Status = "Cancel all animations"
                                StatVSPair.Render = HomeSeerAPI.Enums.CAPIControlType.Button
                                hs.DeviceVSP_AddPair(HSDevice.Ref(Nothing), StatVSPair)
                            End If

                            ' Now find the device based on device data and registration data
                            ' should be same IP address:
                            Dim IPAddress As String = PEDGet(PEDClass, "IpAddress")
                            Dim Port As String
                            If IPAddress.Contains(":") Then
                                Port = IPAddress.Split(":")(1)
                                IPAddress = IPAddress.Split(":")(0)
                            Else : Port = 80
                            End If

                            If BridgeRowFound IsNot Nothing Then
                                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("FindBridgesSelf: Bridge row present found, adding administrative info", LogLevel.Verbose)
                                ' A known serial only gets its HS device ref attached. Everything
                                ' else is refreshed by BridgesFillByDevice.
                                BridgeRowFound.Ref = HSDevice.Ref(hs)
                                BridgeRowFound.AcceptChanges()

                                'Update Structure on real life status
                                BridgesFillByDevice(BridgeRowFound)

                                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("FindBridgesSelf: Bridge device was already present, completed it ", LogLevel.Verbose)
                            Else ' create new device and link it

                                ' create a new bridgerow, determine whether the bridge has been registered. Update further fields through the bridgesfillbydevice
                                '
                                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Bridge device not yet in datatable, checking and adding it ", LogLevel.Verbose)
                                BridgeRow = LanvalinProperties.MyBridgesTable.NewMyBridgesTableRow

                                BridgeRow.BridgeSerial = BridgeSerial
                                ' The user stored in SQLite for this serial wins. The user in the
                                ' device's extra data is used only when SQLite returns an empty
                                ' string.
                                BridgeRow.user = If(SQLiteFunctions.Getbridgeuser(BridgeRow.BridgeSerial) = "", PEDGet(PEDClass, "User"), SQLiteFunctions.Getbridgeuser(BridgeRow.BridgeSerial))

                                BridgeRow.IPAddress = IPAddress
                                BridgeRow.Port = Port

                                ' check bridge properties
                                HueBridge = BridgeCheckIP(IPAddress, Port)

                                If HueBridge IsNot Nothing Then
                                    BridgeRow.manufacturer = HueBridge.Manufacturer
                                    ' Philips is set only for these two manufacturer strings. Any
                                    ' other maker leaves the field at its default.
                                    If BridgeRow.manufacturer = "Royal Philips Electronics" Then BridgeRow.Philips = True
                                    If BridgeRow.manufacturer = "dresden elektronik" Then BridgeRow.Philips = False
                                    BridgeRow.Reachable = True
                                Else
                                    BridgeRow.Reachable = False
                                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Bridge device added, but it is not reachable ", LogLevel.Verbose)
                                End If
                                ' update serialnumber? Serial number might not be present in bridgedevice
                                If Not BridgeSerial Is Nothing Then
                                    ' Runs only for Philips rows whose serial is shorter than 16
                                    ' characters. Longer serials and other makers are left as they
                                    ' are.
                                    If BridgeSerial.Length < 16 AndAlso BridgeRow.Philips Then

                                        ' FFFE needs to be inserted into serial number ( BTM2019 or older bridges)
                                        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("old serial number found for bridge: " & BridgeSerial & " FFFE will be inserted", LogLevel.Verbose)

                                        ' Inserts "FFFE" after the fifth character. For example,
                                        ' "123456789012" becomes "12345FFFE6789012". Only the
                                        ' device's extra data gets the longer form.
                                        ' BridgeRow.BridgeSerial keeps the value it was given
                                        ' above.
                                        BridgeSerial = BridgeRow.BridgeSerial.Insert(5, "FFFE")

                                        PEDAdd(PEDClass, "bridgeserial", BridgeSerial)
                                        HSDevice.PlugExtraData_Set(hs) = PEDClass
                                    End If
                                End If
                                BridgeRow.Ref = HSDevice.Ref(hs)

                                'get name from verified bridge
                                BridgeRow.Name = HSDevice.Name(hs)

                                LanvalinProperties.MyBridgesTable.AddMyBridgesTableRow(BridgeRow)
                                BridgeRow.AcceptChanges()

                                'Update Structure on real life status
                                BridgesFillByDevice(BridgeRow)
                            End If
                        End If
                        ' test if plugin bridge device (found based on interface name
                    End If
                End While

                ' now process all bridgerows we know
                For Each Bridge In GetRegisteredBridges()
                    If Bridge.Reachable Then
                        Log("* Connected to bridge " & Bridge.Name & " at " & Bridge.IPAddress & ":" & Bridge.Port, LogLevel.Normal)
                    Else
                        Log("* Bridge " & Bridge.Name & " at " & Bridge.IPAddress & ":" & Bridge.Port & " registered, but not reachable", LogLevel.Normal)

                    End If

                Next

            Catch ex As Exception
                Log(ex.Message, LogLevel._Error)
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)

            End Try

        End If

        ' Cleared on every path, so any later call only makes sure the scan timer exists.
        FirstTime = False

        If LanvalinProperties.ScanTimer Is Nothing Then
            ' Created only once. It runs UPNP.MainUPNP right away (due time 0) and then every 30 *
            ' 10000 = 300,000 ms, which is every 5 minutes.
            LanvalinProperties.ScanTimer = New Threading.Timer(UPNP.MainUPNP, Nothing, 0, 30 * 10000)
        End If
    End Sub

    ''' <summary>
    ''' Handles a bridge found by scanning at the given address and port. It creates or updates its
    ''' row, restarts processing after an address change, and asks for registration when the serial
    ''' is unknown.
    ''' </summary>
    Friend Shared Sub BridgeFound(ByVal BridgeIP As String, Port As String)

        Dim HueBridge As Hue.bridge
        Dim BridgeRow As HueDataSet.MyBridgesTableRow = Nothing
        Dim UnregisteredNewBridge As Boolean = False
        Dim StartURl = "http://" & BridgeIP & ":" & Port & "/api/config"
        Log("Checking url:" & StartURl & " bridgeip:" & BridgeIP & " port: " & Port, LogLevel.Verbose)

        ' Reads /api/config without a user, so it can be read before the bridge is registered.
        Dim HueBridgeConfig As Hue.BridgeConfig = BridgeApi.GetJsonCommand(StartURl, New Hue.BridgeConfig, False, "")
        Dim ChangedRef As Boolean = False
        Dim HSdevice As Scheduler.Classes.DeviceClass
        Dim PEDClass As clsPlugExtraData

        'check ip of pproposed bridge
        HueBridge = BridgeCheckIP(BridgeIP, Port)
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Checking yet unknown bridge with ip " & BridgeIP & ":" & Port, LogLevel.Verbose)
        Try
            ' need to ahandle bridge of unknown type too!
            If HueBridgeConfig Is Nothing Then

                If HueBridge Is Nothing Then
                    Return
                End If

                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("unknown type bridge could found on" & BridgeIP & ":" & Port, LogLevel.Verbose)

                Return
            End If

            ' Process bridgeconfig
            BridgeRow = LanvalinProperties.MyBridgesTable.FindByBridgeSerial(HueBridgeConfig.bridgeid)

            If BridgeRow Is Nothing Then
                'New bridges do not have a BridgeRow and therefore not a bridgeserial. Add one to db based on bridgeserial in JSON fiels named bridgeid

                BridgeRow = LanvalinProperties.MyBridgesTable.NewMyBridgesTableRow
                If Not HueBridgeConfig.bridgeid Is Nothing Then BridgeRow.BridgeSerial = HueBridgeConfig.bridgeid
                If Not HueBridge Is Nothing Then BridgeRow.manufacturer = HueBridge.Manufacturer
                BridgeRow.Registered = False

                BridgeRow.Name = HueBridgeConfig.name
                BridgeRow.modelid = HueBridgeConfig.modelid
                ' Any model id other than "deCONZ" is treated as a Philips bridge.
                If BridgeRow.modelid = "deCONZ" Then
                    BridgeRow.deCONZ = True
                Else
                    BridgeRow.Philips = True
                End If
                BridgeRow.Port = Port
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("adding new bridge, with serial=" & BridgeRow.BridgeSerial, LogLevel.Verbose)

                ' it is expected that the serial of the bridge is in the users table!
                ' in case bridge is renewed, register with SQLFunction that we have a new password!
                BridgeRow.User = SQLiteFunctions.Getbridgeuser(BridgeRow.BridgeSerial)

                ' a former device should be present in table
                LanvalinProperties.MyBridgesTable.AddMyBridgesTableRow(BridgeRow)


                'Update Structure on real life status, generate message to end user and recreate the bridgedevice!
                If BridgeRow.User <> "" Then
                    Log("recreating bridge device " & HueBridgeConfig.name, LogLevel.Normal)


                    BridgeRow.IPAddress = BridgeIP
                    BridgeRow.Port = Port
                    BridgeRow.Registered = True
                    BridgeRow.BaseURL = "http://" & BridgeIP & ":" & Port & "/api/" & BridgeRow.User

                    BridgeRow.AcceptChanges()
                    'Create device again
                    HueTools.CreateBridge(BridgeRow)

                    StartBridge(BridgeRow)
                Else : UnregisteredNewBridge = True
                End If
                ' else no bridge was found in bridgetable

            Else
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Found existing bridge, with serial=" & BridgeRow.BridgeSerial & " was probably reset or changed IP?", LogLevel.Verbose)
                BridgeRow.modelid = HueBridgeConfig.modelid
                If BridgeRow.modelid = "deCONZ" Then
                    BridgeRow.deCONZ = True
                Else
                    BridgeRow.Philips = True
                End If
                If BridgeRow.User <> "" Then
                    BridgeRow.Registered = True
                    BridgeRow.Reachable = True
                    BridgeRow.BaseURL = "http://" & BridgeIP & ":" & Port & "/api/" & BridgeRow.User

                    ' A Ref of 0 means there is no HS device yet, so there is no extra data to
                    ' update.
                    If Not BridgeRow.Ref = 0 Then
                        ' another test for port needs to be added. Based on hs device data check old settings
                        HSdevice = hs.GetDeviceByRef(BridgeRow.Ref)
                        PEDClass = HSdevice.PlugExtraData_Get(hs)
                        PEDAdd(PEDClass, "IpAddress", BridgeRow.IPAddress & ":" & BridgeRow.Port)
                        HSdevice.PlugExtraData_Set(hs) = PEDClass
                        hs.SaveEventsDevices()


                        ChangedRef = True
                    End If
                End If
            End If
            ' Process or update current bridge found:
            BridgeRow.Name = HueBridgeConfig.name
            BridgeRow.apiversion = HueBridgeConfig.apiversion
            BridgeRow.macaddress = HueBridgeConfig.mac
            BridgeRow.swversion = HueBridgeConfig.swversion
            ' Kept so that BridgeProbeForMove can see which bridge this one replaces.
            BridgeRow.replacesbridgeid = HueBridgeConfig.replacesbridgeid ' Freshly registered bridge, with red bottom.


            BridgeRow.Reachable = True
            'registered bridge coming back, with IP address changed?
            If BridgeRow.Registered And (BridgeRow.IPAddress <> BridgeIP Or BridgeRow.Port <> Port) Then

                Log("Bridge " & BridgeRow.Name & " changed IP from " & BridgeRow.IPAddress & ":" & BridgeRow.Port & " to " & BridgeIP & ":" & Port & " - Restarting processes for this bridge", LogLevel.Warning)
                BridgeRow.BaseURL = "http://" & BridgeIP & ":" & Port & "/api/" & BridgeRow.User

                BridgeRow.Reachable = True
                BridgeRow.Registered = True
                'should be saved to the device, not the database?????? but that can also be done by the real life status update on-timer
                HSdevice = hs.GetDeviceByRef(BridgeRow.Ref)
                PEDClass = HSdevice.PlugExtraData_Get(hs)
                PEDAdd(PEDClass, "IpAddress", BridgeIP & ":" & Port)
                HSdevice.PlugExtraData_Set(hs) = PEDClass
                hs.SaveEventsDevices()
                ChangedRef = True
            End If

            ' Done after the comparison above, so the row now holds the address just found.
            BridgeRow.IPAddress = BridgeIP
            BridgeRow.Port = Port
            BridgeRow.AcceptChanges()
            ' Timers are restarted only for a registered bridge that has an HS device and whose
            ' device data was rewritten in this call. An existing cache only gets its timers
            ' restarted. Without a cache, StartBridge builds the cache and the queue.
            If BridgeRow.Ref <> 0 And BridgeRow.Registered And ChangedRef Then

                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Changed IP and status of bridgedevice", LogLevel.Verbose)
                If BridgeRow.Philips Then
                    If LanvalinProperties.HueBridgeCaches.ContainsKey(BridgeRow.BridgeSerial) Then
                        ' recreate timers that got killed
                        LanvalinProperties.HueBridgeCaches(BridgeRow.BridgeSerial).StartTimer()
                    Else
                        StartBridge(BridgeRow)
                    End If
                End If
                If BridgeRow.deCONZ Then
                    If LanvalinProperties.DeConzBridgeCaches.ContainsKey(BridgeRow.BridgeSerial) Then
                        ' recreate timers that got killed
                        LanvalinProperties.DeConzBridgeCaches(BridgeRow.BridgeSerial).StartTimer()
                    Else
                        StartBridge(BridgeRow)
                    End If
                End If

                ' BridgeRow.IPAddress might be changed, therefor redirect to new address for all hs activities
                hs.SetDeviceValueByRef(BridgeRow.Ref, BridgeValues.Available, True) 'make bridge live for service checks
            End If

            ' Only applies to a row created in this call whose serial had no stored user. A known
            ' bridge without a user gets no registration prompt from here.
            If Not BridgeRow.Registered And UnregisteredNewBridge Then
                ' The prompt is logged only when no registered row with the same serial, or with
                ' the serial this bridge replaces, answers the probe with its stored user.
                If BridgeProbeForMove(BridgeIP, BridgeRow) = False Then
                    hs.WriteLogEx(DeviceType, "============================================================================================", "#009966")
                    hs.WriteLogEx(DeviceType, "Please register this bridge in the configuration page", "#996600")
                    If BridgeRow.Ref <> 0 Then
                        hs.WriteLogEx(DeviceType, "Info: Unregistered bridge found at IP address " & BridgeIP & " which was known before", "#996600")
                    Else
                        hs.WriteLogEx(DeviceType, "Info: Unregistered bridge found at IP address " & BridgeIP, "#996600")
                    End If

                    hs.WriteLogEx(DeviceType, "------------------------------------------NEW Bridge ---------------------------------------", "#660099")
                    hs.WriteLogEx(DeviceType, "============================================================================================", "#009966")
                End If
            End If

            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Found new bridge " & BridgeRow.Name & " IP  " & BridgeRow.IPAddress & " registered " & BridgeRow.Reachable, LogLevel.Verbose)


            ' timer part of bridgecommander is never stopped, do we need to cancel in case bridgerow deleted?


        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try
    End Sub

    Friend Shared Sub CheckBackDoor(bridgeIP As String)
        Dim Port As String = "80"
        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Checking backdoor IP " & bridgeIP, LogLevel.Verbose)
        ' Accepts "host:port" the same way as the device data. Without a colon the port is 80.
        If bridgeIP.Contains(":") Then
            Port = bridgeIP.Split(":")(1)
            bridgeIP = bridgeIP.Split(":")(0)
        End If
        Dim HueBridge As Hue.bridge = BridgeCheckIP(bridgeIP, Port)
        If HueBridge Is Nothing Then
            Log("UPNP-backdoor no valid response from IP in INI file, Please check IP seems to be bridge, but not a correct response (is bridge updated to latest level?)", LogLevel.Normal)
            Return
        End If
        Log("UPNP-backdoor Found valid IP in INI file, adding bridge on ipaddress " & bridgeIP & ":" & Port, LogLevel.Normal)
        BridgeFound(bridgeIP, Port)

        ' The INI section is cleared only after the description check passed. BridgeFound runs
        ' first, and its own outcome does not stop the clearing.
        hs.ClearINISection("Bridge", "LanvalinHue.ini")

    End Sub

    ''' <summary>
    ''' Looks for a registered row with the new bridge's serial or the serial it replaces, whose
    ''' stored user the bridge at this address accepts. If one is found, it copies the registration and the current config, and
    ''' moves a replaced bridge's content.
    ''' </summary>
    Friend Shared Function BridgeProbeForMove(ByVal IPAddress As String, ByVal NewBridge As HueDataSet.MyBridgesTableRow) As Boolean

        ' here we possibly have a bridge with updated firmware. We want to authenticate in bridge before
        ' we are sure firmware has been updated!
        ' we are doing this either older bridges is reconnected (flake?) or is updated to latest level
        ' to get proper "current" state, latest state, which was backed up is removed from db

        Dim testURL As String

        Try
            ' loop through bridge table, probe
            For Each OldBridge As HueDataSet.MyBridgesTableRow In LanvalinProperties.MyBridgesTable.Rows
                'check if bridge is registered, exists in SQL database
                ' further down: does bridge exists with this bridgeserialnumber
                'and can bridge be probed successfully with registered username

                If OldBridge.User <> "" And OldBridge.Registered And (NewBridge.BridgeSerial = OldBridge.BridgeSerial OrElse NewBridge.replacesbridgeid = OldBridge.BridgeSerial) Then

                    ' The probe URL uses the port the new bridge was found on.
                    testURL = "HTTP://" & IPAddress & ":" & NewBridge.Port & "/api/" & OldBridge.User & "/lights"

                    If BridgeApi.GetJsonCommand(testURL, New Hue.Light, True, "Light") IsNot Nothing Then
                        ' found a registered bridge with current serial no in registered info, the bridge data, as far as present, is valid bridge info. Copy static info
                        ' This is all we need to do for registration:
                        Dim NewBridgeInfo As New Hue.BridgeConfig

                        NewBridge.User = OldBridge.User
                        NewBridge.BaseURL = "http://" & IPAddress & ":" & NewBridge.Port & "/api/" & OldBridge.User
                        NewBridge.Registered = True

                        'store regigstered bridge info
                        NewBridge.AcceptChanges()

                        'Get latest status from bridge
                        NewBridgeInfo = BridgeApi.GetJsonCommand(NewBridge.BaseURL & "/config", NewBridgeInfo, False, "")

                        If NewBridgeInfo Is Nothing Then Return False

                        ' fill in missing bridge data now
                        NewBridge.IPAddress = NewBridgeInfo.ipaddress
                        NewBridge.Reachable = True
                        NewBridge.macaddress = NewBridgeInfo.mac
                        NewBridge.modelid = NewBridgeInfo.modelid
                        NewBridge.Name = NewBridgeInfo.name
                        NewBridge.apiversion = NewBridgeInfo.apiversion
                        NewBridge.swversion = NewBridgeInfo.swversion
                        NewBridge.swupdate = NewBridgeInfo.swupdate
                        NewBridge.Registered = True
                        NewBridge.replacesbridgeid = NewBridgeInfo.replacesbridgeid

                        NewBridge.AcceptChanges()
                        ' A move happens only when the bridge reports the id it replaces and
                        ' lights are still filed under that id. In every other case the row is
                        ' only registered.
                        If NewBridge.replacesbridgeid <> "" Then

                            If LanvalinProperties.MyLightsTable.Select("BridgeSerial ='" & NewBridge.replacesbridgeid & "'").Count > 0 Then
                                Movebridge(OldBridge, NewBridge)
                            End If
                        End If
                        ' Returns True once the stored user has been accepted by the bridge,
                        ' whether or not a move took place. It returns False when no row matches,
                        ' when the probe fails or when the config cannot be read.
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)

        End Try
        Return False
    End Function


    ''' <summary>
    ''' Reads /description.xml and returns a bridge only for a Philips or dresden elektronik device.
    ''' Unreachable hosts and other devices return Nothing.
    ''' </summary>
    Friend Shared Function BridgeCheckIP(ByVal IP As String, Optional ByVal Port As String = "80") As Hue.bridge
        ' get xml file with bridge info
        Dim url As String = "http://" & IP & ":" & Port & "/description.xml"
        Dim Bridge As New Hue.bridge

        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("called for " & IP & ":" & Port, LogLevel.Verbose)
        Try
            Dim doc As New XmlDocument
            ' With no resolver, loading the description does not fetch any external DTD or entity.
            doc.XmlResolver = Nothing
            doc.Load(url)


            Dim nodes As XmlNodeList = doc.GetElementsByTagName("device")

            For Each OneDevice As XmlNode In nodes
                ' run through all instances of devices, see if any is running a genuine bridge

                If OneDevice("manufacturerURL").InnerText.Contains("philips") Or OneDevice("manufacturerURL").InnerText.Contains("dresden") Then

                    'a philips bridge has been found
                    Bridge.internalipaddress = IP
                    Bridge.Manufacturer = If(OneDevice("manufacturerURL").InnerText.Contains("philips"), "Royal Philips Electronics", "dresden elektronik")
                    If Bridge.Manufacturer = "Royal Philips Electronics" Then
                        ' Builds the 16-character serial from the first 6 and the last 6
                        ' characters of the UPnP serialNumber, with "FFFE" between them. For
                        ' example, "aabbccddeeff" becomes "AABBCCFFFEDDEEFF".
                        Bridge.Serialnumber = Left(OneDevice("serialNumber").InnerText, 6).ToUpper & "FFFE" & Right(OneDevice("serialNumber").InnerText, 6).ToUpper
                        Return Bridge
                    Else
                        ' get name and serialnumber in dresden elektronik style
                        Bridge.Serialnumber = OneDevice("serialNumber").InnerText.ToUpper
                        Bridge.name = OneDevice("gatewayName").InnerText
                        Return Bridge
                    End If
                    ' any other device returns nothing!
                End If
            Next


        Catch ex As Exception
            Log("IP address " & IP & " not responding: " & ex.Message, LogLevel.Debug)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Registration can take up to 30 seconds, so it runs on its own thread. The DataRow is passed
    ''' on as a typed bridge row.
    ''' </summary>
    Friend Shared Sub RegisterBridge(ByVal bridgerow As DataRow)

        ' allowed input of 0 starts a bridge action. This is done in a separate thread to avoid timeouts

        Dim t1 As New Thread(Sub() RegisterBridgeThread(bridgerow))
        t1.Start()
    End Sub

    ''' <summary>
    ''' Posts to /api until the bridge accepts the registration or 30 seconds pass. On success it
    ''' stores the user, starts the bridge, updates the device address and refreshes devices.
    ''' </summary>
    Private Shared Sub RegisterBridgeThread(ByRef BridgeRow As HueDataSet.MyBridgesTableRow)
        Dim registrationresult As String = ""
        Dim ThreadURL As String = "http://" & BridgeRow.IPAddress & ":" & BridgeRow.Port & "/api"
        ' The body sent is {"devicetype": "LanvalinHue"}.
        Dim registrationstring As String = "{""devicetype"": """ & DeviceType & """}"
        Dim success = False
        Dim starttime As Date = Now

        ' do the call to create sessionid from clientid to server
        Dim httpWebRequest As WebClient = New WebClient
        Log("PostQuery:" & ThreadURL & " registrationstring:" & registrationstring, LogLevel.Debug)

        ' deconz seems to need the entire application name plus 2 or 3 segments, otherwise does not return success.

        ' scan a certain time, inner loop to handle single fauty request
        ' outer loop to limit time

        While True
            Try
                registrationresult = httpWebRequest.UploadString(ThreadURL, registrationstring)
                Log("Createuser response:" & registrationresult, LogLevel.Debug)

                ' A reply that contains error type 101 (the link button has not been pressed yet)
                ' is retried. A reply that contains a username counts as success and is parsed
                ' further down. Any other reply ends the loop without success.
                If InStr(registrationresult, """username""") > 0 Then
                    success = True
                    Exit While
                ElseIf InStr(registrationresult, "type"":101") = 0 Then
                    Exit While
                End If
            Catch exr As WebException
            Catch ex As Exception
                Log("RegisterBridgeThread error:  " & ex.Message, LogLevel._Error)
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
                Exit While
            End Try
            ' Retries every 200 ms until 30 seconds have passed since the start, which is about
            ' 150 attempts. A WebException is retried silently. Any other exception ends the loop
            ' with success still False.
            If DateDiff(DateInterval.Second, starttime, Now) > 30 Then
                Exit While
            End If
            Thread.Sleep(200)
        End While

        Log("End registration, result " & success & " userstring " & registrationresult, LogLevel.Verbose)

        If success Then
            'if not successfull, error is already shown, if succesfull follow up:
            Log("Registration of bridge was succesfull", LogLevel.Normal)

            ' The username is cut out of the JSON reply by splitting on "{". For example,
            ' [{"success":{"username":"abc"}}] splits into "[", "\"success\":" and
            ' "\"username\":\"abc\"}}]". Removing the key, the quotes, the colon and "}}]" from
            ' the third part leaves "abc". Any other reply layout gives a wrong user or an index
            ' error.
            Dim words As String() = registrationresult.Split(New Char() {"{"c})
            'username
            BridgeRow.User = words(2)
            BridgeRow.User = BridgeRow.User.Replace("username", "")
            BridgeRow.User = BridgeRow.User.Replace("""", "")
            BridgeRow.User = BridgeRow.User.Replace(":", "")
            BridgeRow.User = BridgeRow.User.Replace("}}]", "")
            Log("Createuser BridgeRow.User:" & BridgeRow.User, LogLevel.Debug)

            BridgeRow.BaseURL = "http://" & BridgeRow.IPAddress & ":" & BridgeRow.Port & "/api/" & BridgeRow.User
            BridgeRow.Registered = True
            BridgeRow.AcceptChanges()
            ' write user name to users table (with BridgeSerial)
            SQLiteFunctions.AddOrUpdatebridgeuser(BridgeRow.BridgeSerial, BridgeRow.User, False, Nothing)

            'create group and start timers
            StartBridge(BridgeRow)

            'Give bridgecache 1.5 seconds to come up. Then refresh devices
            Dim wait As Integer = 0
            ' Waits at least 15 rounds of 100 ms, so 1.5 seconds, even when the cache config is
            ' already loaded. After that it keeps waiting, up to 30 seconds in all, for as long as
            ' the config of the bridge's Hue or deCONZ cache is still Nothing. The IpAddress read
            ' below depends on the config being there.
            Do While (Not BridgeCacheReady(BridgeRow) AndAlso wait < 300) OrElse wait < 15
                Thread.Sleep(100)
                wait = wait + 1
            Loop

            ' A Ref of 0 means the device does not exist yet. RefreshDevices below runs either
            ' way.
            If BridgeRow.Ref <> 0 AndAlso BridgeCacheReady(BridgeRow) Then
                'update IP address in bridge device
                Log("Bridge registered, device already present - updating device", LogLevel.Warning)
                Dim HSdevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(BridgeRow.Ref)
                Dim PEDClass As clsPlugExtraData
                PEDClass = HSdevice.PlugExtraData_Get(hs)
                PEDAdd(PEDClass, "IpAddress", (If(BridgeRow.Philips, LanvalinProperties.HueBridgeCaches(BridgeRow.BridgeSerial).config.IpAddress, LanvalinProperties.DeConzBridgeCaches(BridgeRow.BridgeSerial).config.IpAddress)) & ":" & BridgeRow.Port)
                HSdevice.PlugExtraData_Set(hs) = PEDClass
            End If
            HueTools.RefreshDevices(BridgeRow)
        End If

        Threading.Thread.CurrentThread.Abort()

    End Sub

    Private Shared Function BridgeCacheReady(ByVal BridgeRow As HueDataSet.MyBridgesTableRow) As Boolean
        If BridgeRow.Philips Then
            Return LanvalinProperties.HueBridgeCaches.ContainsKey(BridgeRow.BridgeSerial) AndAlso LanvalinProperties.HueBridgeCaches(BridgeRow.BridgeSerial).config IsNot Nothing
        End If
        Return LanvalinProperties.DeConzBridgeCaches.ContainsKey(BridgeRow.BridgeSerial) AndAlso LanvalinProperties.DeConzBridgeCaches(BridgeRow.BridgeSerial).config IsNot Nothing
    End Function

    ''' <summary>
    ''' Deletes the HS device, disposes the command queue before stopping and disposing the cache,
    ''' and marks the stored user through the True argument. It then deletes the row. When a cache
    ''' exists, the command queue must exist under the same serial.
    ''' </summary>
    Friend Shared Sub DeregisterBridge(ByRef BridgeRow As HueDataSet.MyBridgesTableRow)
        'remove cache, remove existing messages

        If BridgeRow.Ref <> 0 Then hs.DeleteDevice(BridgeRow.Ref)
        If BridgeRow.Philips Then
            If LanvalinProperties.HueBridgeCaches.ContainsKey(BridgeRow.BridgeSerial) Then
                LanvalinProperties.BridgeCommandQueue(BridgeRow.BridgeSerial).Dispose()
                LanvalinProperties.BridgeCommandQueue.Remove(BridgeRow.BridgeSerial)
                LanvalinProperties.HueBridgeCaches(BridgeRow.BridgeSerial).StopTimers()
                LanvalinProperties.HueBridgeCaches(BridgeRow.BridgeSerial).Dispose()
                LanvalinProperties.HueBridgeCaches.Remove(BridgeRow.BridgeSerial)
            End If
        End If
        If BridgeRow.deCONZ Then
            If LanvalinProperties.DeConzBridgeCaches.ContainsKey(BridgeRow.BridgeSerial) Then
                LanvalinProperties.BridgeCommandQueue(BridgeRow.BridgeSerial).Dispose()
                LanvalinProperties.BridgeCommandQueue.Remove(BridgeRow.BridgeSerial)
                LanvalinProperties.DeConzBridgeCaches(BridgeRow.BridgeSerial).StopTimers()
                LanvalinProperties.DeConzBridgeCaches(BridgeRow.BridgeSerial).Dispose()
                LanvalinProperties.DeConzBridgeCaches.Remove(BridgeRow.BridgeSerial)
            End If
        End If

        SQLiteFunctions.AddOrUpdatebridgeuser(BridgeRow.BridgeSerial, BridgeRow.User, True, Nothing)
        ' The row is deleted before the table-wide AcceptChanges. After these two lines the row is
        ' removed for good, so it must not be read afterwards.
        BridgeRow.Delete()
        LanvalinProperties.MyBridgesTable.AcceptChanges()
        Log("Bridge has been removed", LogLevel.Normal)


    End Sub

    ''' <summary>
    ''' Makes sure this serial has a cache and a command queue. It first syncs the SQLite user with
    ''' the row. Exceptions are logged only when verbose tracing is on.
    ''' </summary>
    Friend Shared Sub StartBridge(ByVal BridgeRow As HueDataSet.MyBridgesTableRow)
        ' Records the last stage reached, so the error log shows where startup failed.
        Dim group As String = ""

        Try

            group = "Startbridge1"
            If SQLiteFunctions.Getbridgeuser(BridgeRow.BridgeSerial) <> BridgeRow.User Then
                SQLiteFunctions.AddOrUpdatebridgeuser(BridgeRow.BridgeSerial, BridgeRow.User, False, Nothing)
            End If
            group = "Startbridge2"

            If BridgeRow.Philips Then ' only for Philips bridges, deconz isolates devices from event generation
                If Not LanvalinProperties.HueBridgeCaches.ContainsKey(BridgeRow.BridgeSerial) Then
                    ' recreate cache if not yet present
                    LanvalinProperties.HueBridgeCaches.Add(BridgeRow.BridgeSerial, New HueCache(BridgeRow.BridgeSerial))
                End If
                ' A cache flagged RemoveMe is disposed and dropped instead of started. The command
                ' queue below is still created.
                If Not LanvalinProperties.HueBridgeCaches(BridgeRow.BridgeSerial).RemoveMe Then
                    ' create devices based on caches (lights/groups/scenes/rules/bridges)
                    LanvalinProperties.HueBridgeCaches(BridgeRow.BridgeSerial).StartTimer()
                Else
                    group = "Startbridge4"
                    LanvalinProperties.HueBridgeCaches(BridgeRow.BridgeSerial).Dispose()
                    LanvalinProperties.HueBridgeCaches.Remove(BridgeRow.BridgeSerial)
                End If
            Else
                If Not LanvalinProperties.DeConzBridgeCaches.ContainsKey(BridgeRow.BridgeSerial) Then
                    ' recreate cache if not yet present
                    LanvalinProperties.DeConzBridgeCaches.Add(BridgeRow.BridgeSerial, New DeCONZCache(BridgeRow.BridgeSerial))
                End If
                If Not LanvalinProperties.DeConzBridgeCaches(BridgeRow.BridgeSerial).RemoveMe Then
                    ' create devices based on caches (lights/groups/scenes/rules/bridges)
                    LanvalinProperties.DeConzBridgeCaches(BridgeRow.BridgeSerial).StartTimer()
                Else
                    group = "Startbridge4"
                    LanvalinProperties.DeConzBridgeCaches(BridgeRow.BridgeSerial).Dispose()
                    LanvalinProperties.DeConzBridgeCaches.Remove(BridgeRow.BridgeSerial)
                End If
            End If

            group = "Startbridge5"

            ' Below object is also handling communication with the bridge on a polling basis.
            If Not LanvalinProperties.BridgeCommandQueue.Keys.Contains(BridgeRow.BridgeSerial) Then
                LanvalinProperties.BridgeCommandQueue.Add(BridgeRow.BridgeSerial, New BridgeCommander(BridgeRow.BridgeSerial))
            End If

        Catch ex As Exception
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Error starting bridge in " & group & ": " & ex.Message, LogLevel.Verbose)
        End Try

    End Sub

    ''' <summary>
    ''' Needs a row whose Ref points to an existing HS device. An empty IP address ends the call
    ''' with the row marked unreachable and unregistered, after trying to restore the serial and the
    ''' user.
    ''' </summary>
    Friend Shared Sub BridgesFillByDevice(ByVal bridgerow As HueDataSet.MyBridgesTableRow)
        ' called during bridge device startup, when initiliased by plugin and when bridge reconnects
        'Also called when device is a known/registered bridge. Would be called from run device only if hs can be updated in the rundevice function.

        Dim HSdevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(bridgerow.Ref)
        Dim PEDClass As clsPlugExtraData = HSdevice.PlugExtraData_Get(hs)

        Dim bridge As Hue.bridge = Nothing
        Dim Port As String
        Dim IPAddress As String

        'call needs to be coded with proteocol as a sting!
        ' must be done in bridgerow AND in refreshstaterulemessage through PEDsave!

        IPAddress = bridgerow.IPAddress
        Port = bridgerow.Port

        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(" starting", LogLevel.Verbose)
        Try

            ' An empty address is taken as a reset bridge. The user is restored from SQLite where
            ' possible, but the row is still left unregistered.
            If IPAddress = "" Then
                'error if HS device has no IPaddress
                Log("warning! Missing ipaddress in device for bridge " & bridgerow.Name & "", LogLevel.Warning)
                ' probably in error, bridgeserial could be missing - the same applies to user.
                If bridgerow.BridgeSerial = "" Then bridgerow.BridgeSerial = PEDGet(PEDClass, "Bridgeserial")
                'restore user in case it is missing in bridgerow but in bridgedevice
                If bridgerow.user = "" Then bridgerow.user = SQLiteFunctions.Getbridgeuser(bridgerow.BridgeSerial)


                If bridgerow.user = "" Then
                    Log("It seems bridge device " & bridgerow.Name & " is corrupted, registered user is empty", LogLevel.Normal)
                    bridgerow.user = SQLiteFunctions.Getbridgeuser(bridgerow.BridgeSerial)

                    If bridgerow.user <> "" Then
                        Log("Bridge device has been repaired with registered user", LogLevel.Normal)
                        PEDAdd(PEDClass, "user", bridgerow.user)
                        HSdevice.PlugExtraData_Set(hs) = PEDClass

                        'continue with rest of registration
                    Else
                        Log("Could not repair bridge registration, please stop this plugin and remove the bridge device " & bridgerow.Name & "and restart plugin?", LogLevel.Normal)
                        'so old device cannot be processed anymore when old bridge device was not migrated to new style
                    End If
                Else  ' bridge.user > "" put back user in device if door was not that
                    PEDAdd(PEDClass, "user", bridgerow.user)
                    HSdevice.PlugExtraData_Set(hs) = PEDClass
                End If
                Log("Bridge device " & bridgerow.Name & " not containing a valid IP address, was it reset?", LogLevel.Normal)

                bridgerow.Reachable = False
                bridgerow.Registered = False
                bridgerow.AcceptChanges()

                Exit Sub
            End If

            'IP address exists, verify it, and update it

            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Bridge check IP address " & IPAddress, LogLevel.Verbose)
            bridge = BridgeCheckIP(IPAddress, Port)
            If bridge Is Nothing Then
                Log("Cannot find bridge " & bridgerow.Name & " on ip adress " & IPAddress & ":" & Port & " marking unreachable", LogLevel.Normal)
                bridgerow.Reachable = False
                bridgerow.Registered = True ' for the time being assume that the bridge is registered. Below parse does not change user, so registration should stay
            Else
                bridgerow.IPAddress = IPAddress
            End If
            ' Sets -1 when the bridge is unreachable and 255 when it is live.
            hs.SetDeviceValueByRef(HSdevice.Ref(hs), If(bridge Is Nothing, BridgeValues.Unreachable, BridgeValues.Available), True) 'make bridge live for service checks

            'based on bridge info update status in HS
            bridgerow.Reachable = If(bridge Is Nothing, 0, 1)
            ' well it is the same thing: bridgerow.reachable or bridge.active. doesn't matter. choose one!
            bridgerow.manufacturer = If(bridge Is Nothing, "", bridge.Manufacturer)

            ' True exactly when a user is stored, whether or not the bridge answered.
            bridgerow.Registered = If(bridgerow.user = "", 0, 1)

            bridgerow.BaseURL = "http://" & IPAddress & ":" & Port & "/api/" & bridgerow.user
            bridgerow.AcceptChanges()


            ' The supplier is looked up by serial. A flag set earlier is not cleared, so only the
            ' flag matching the supplier is set here.
            If HueTools.BridgeSupplier(bridgerow.BridgeSerial) = "Philips" Then
                bridgerow.Philips = True
            Else
                bridgerow.deCONZ = True
            End If
            bridgerow.AcceptChanges()

            ' analyze real status of bridge

            ' start bridge attributes:
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Bridge starting " & bridgerow.Name & " (" & bridgerow.BridgeSerial & ")", LogLevel.Verbose)

            ' StartBridge has to run before the block below, which reads the address and name from
            ' the cache it creates.
            StartBridge(bridgerow)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Baseurl Bridge " & bridgerow.Name & " has been set to " & bridgerow.BaseURL, LogLevel.Verbose)


            'if game is up, fill/update bridge record with current status
            If bridgerow.Reachable Then
                ' so to copy group info to status
                If Not bridgerow.Registered Then
                    Log("bridge " & HSdevice.Name(Nothing) & " is known as bridge, but is now unregistered. Please reregister through the configuration page. Or remove this bridge device?", LogLevel.Normal)
                    Log("bridge " & HSdevice.Name(Nothing) & " ip address is " & bridgerow.IPAddress, LogLevel.Normal)
                ElseIf bridgerow.Registered Then  ' update name and ip address

                    ' below queries Philips Hue Bridge through SSDP! So it should never fail??

                    If bridgerow.Philips Then
                        If LanvalinProperties.HueBridgeCaches.ContainsKey(bridgerow.BridgeSerial) Then
                            PEDAdd(PEDClass, "IpAddress", LanvalinProperties.HueBridgeCaches(bridgerow.BridgeSerial).config.IpAddress & ":" & bridgerow.Port)
                            HSdevice.PlugExtraData_Set(hs) = PEDClass
                            HSdevice.Name(hs) = LanvalinProperties.HueBridgeCaches(bridgerow.BridgeSerial).config.Name
                            hs.SaveEventsDevices()
                        End If
                    Else
                        'deconz bridge
                        If LanvalinProperties.DeConzBridgeCaches.ContainsKey(bridgerow.BridgeSerial) Then
                            PEDAdd(PEDClass, "IpAddress", LanvalinProperties.DeConzBridgeCaches(bridgerow.BridgeSerial).config.IpAddress & ":" & bridgerow.Port)
                            HSdevice.PlugExtraData_Set(hs) = PEDClass
                            HSdevice.Name(hs) = LanvalinProperties.DeConzBridgeCaches(bridgerow.BridgeSerial).config.Name
                            hs.SaveEventsDevices()
                        End If
                    End If
                End If
            Else
                Log("Bridge  " & bridgerow.Name & " not reachable on " & IPAddress & " is bridge powered on or IP/Port address has changed?", LogLevel.Warning)
                bridgerow.IPAddress = IPAddress
                bridgerow.Port = Port
                bridgerow.Name = HSdevice.Name(Nothing)
            End If
            bridgerow.AcceptChanges()

        Catch ex As Exception
            Log(ex.Message, LogLevel._Error)
            Trace.WriteIf(LanvalinProperties.TrSwitchAll.TraceInfo, DisplayObjectInfo(bridgerow))
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
        End Try


    End Sub

    ''' <summary>
    ''' Moves all lights, groups, sensors, rules, bridge scenes and scene IDs from OldBridge's
    ''' serial to NewBridge's serial. It then gives NewBridge the old HS device ref and deletes
    ''' OldBridge's row.
    ''' </summary>
    Private Shared Sub Movebridge(ByVal OldBridge As HueDataSet.MyBridgesTableRow, ByVal NewBridge As HueDataSet.MyBridgesTableRow)
        ' replaces new bridge with properties and devices from old bridge
        ' properties replaced for new bridge from old bridge are:
        ' Ref, bridgeserial, user, IP Address
        ' rules, scenes, bridgescenes, lights, sensors, groups connected to new bridge

        Dim HomeSDevice As Scheduler.Classes.DeviceClass
        Dim PEDClass As clsPlugExtraData

        Dim Lights() As HueDataSet.MyLightsTableRow
        Dim Groups() As HueDataSet.MyGroupsTableRow
        Dim Sensors() As HueDataSet.MySensorsTableRow
        Dim rules() As HueDataSet.MyRulesTableRow

        ' These rows are selected by the old serial before any of them is changed. That way later
        ' steps cannot hide them from the selection.
        Lights = LanvalinProperties.MyLightsTable.Select("BridgeSerial ='" & OldBridge.BridgeSerial & "'")
        Groups = LanvalinProperties.MyGroupsTable.Select("BridgeSerial ='" & OldBridge.BridgeSerial & "'")
        Sensors = LanvalinProperties.MySensorsTable.Select("BridgeSerial ='" & OldBridge.BridgeSerial & "'")

        'start replacing here, update other db tables, and refresh rules and scenes?
        'need to restart all bridge communication processes for new bridge
        'remove devices for old bridge before removing old bridgerow.

        Log("+++++ : Moving  bridge " & OldBridge.Name & " to V2 bridge at " & NewBridge.IPAddress, LogLevel.Normal)

        ' Commits any pending bridge row edits before the children are moved.
        LanvalinProperties.MyBridgesTable.AcceptChanges()

        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("New bridge info:" & DisplayObjectInfo(NewBridge), LogLevel.Verbose)

        'repair lights
        For Each lightrow As HueDataSet.MyLightsTableRow In Lights
            Log("+++++ : Moving  light " & lightrow.Name & " to bridge " & NewBridge.Name, LogLevel.Normal)
            lightrow.BridgeSerial = NewBridge.BridgeSerial
            ' Clears the cached state so that the light's state is read again from the new bridge.
            lightrow.state = Nothing   'remove reference to state
            lightrow.AcceptChanges()


            ' A Ref of 0 means no HS devices exist for this light yet. In that case only the row
            ' moves.
            If lightrow.Ref <> 0 Then
                ' if already devices are made, update them
                HomeSDevice = hs.GetDeviceByRef(lightrow.Ref)
                PEDClass = HomeSDevice.PlugExtraData_Get(hs)
                PEDAdd(PEDClass, "BridgeSerial", NewBridge.BridgeSerial)
                HomeSDevice.PlugExtraData_Set(hs) = PEDClass
                If lightrow.RefBri <> 0 Then

                    HomeSDevice = hs.GetDeviceByRef(lightrow.RefBri)
                    PEDClass = HomeSDevice.PlugExtraData_Get(hs)
                    PEDAdd(PEDClass, "BridgeSerial", NewBridge.BridgeSerial)
                    HomeSDevice.PlugExtraData_Set(hs) = PEDClass

                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Bright device  moved", LogLevel.Verbose)
                End If
                If lightrow.RefHue <> 0 Then

                    HomeSDevice = hs.GetDeviceByRef(lightrow.RefHue)
                    PEDClass = HomeSDevice.PlugExtraData_Get(hs)
                    PEDAdd(PEDClass, "BridgeSerial", NewBridge.BridgeSerial)
                    HomeSDevice.PlugExtraData_Set(hs) = PEDClass

                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("hue device  moved", LogLevel.Verbose)
                End If
                If lightrow.RefSat <> 0 Then

                    HomeSDevice = hs.GetDeviceByRef(lightrow.RefSat)
                    PEDClass = HomeSDevice.PlugExtraData_Get(hs)
                    PEDAdd(PEDClass, "BridgeSerial", NewBridge.BridgeSerial)
                    HomeSDevice.PlugExtraData_Set(hs) = PEDClass

                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("sat device  moved", LogLevel.Verbose)
                End If
            End If
        Next
        'repair groups
        For Each grouprow As HueDataSet.MyGroupsTableRow In Groups
            Log("+++++ : Moving  group " & grouprow.Name & " to bridge " & NewBridge.Name, LogLevel.Normal)
            grouprow.BridgeSerial = NewBridge.BridgeSerial
            grouprow.AcceptChanges()

            Log(grouprow.Name & " group is being moved", LogLevel.Verbose)

            If grouprow.Ref <> 0 Then

                HomeSDevice = hs.GetDeviceByRef(grouprow.Ref)
                PEDClass = HomeSDevice.PlugExtraData_Get(hs)
                PEDAdd(PEDClass, "BridgeSerial", NewBridge.BridgeSerial)
                HomeSDevice.PlugExtraData_Set(hs) = PEDClass


                If grouprow.RefHue <> 0 Then

                    HomeSDevice = hs.GetDeviceByRef(grouprow.RefHue)
                    PEDClass = HomeSDevice.PlugExtraData_Get(hs)
                    PEDAdd(PEDClass, "BridgeSerial", NewBridge.BridgeSerial)
                    HomeSDevice.PlugExtraData_Set(hs) = PEDClass

                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("hue device  moved", LogLevel.Verbose)
                End If
                If grouprow.RefSat <> 0 Then

                    HomeSDevice = hs.GetDeviceByRef(grouprow.RefSat)
                    PEDClass = HomeSDevice.PlugExtraData_Get(hs)
                    PEDAdd(PEDClass, "BridgeSerial", NewBridge.BridgeSerial)
                    HomeSDevice.PlugExtraData_Set(hs) = PEDClass

                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("sat device  moved", LogLevel.Verbose)
                End If
            End If
        Next

        'Repair sensors
        For Each sensorrow As HueDataSet.MySensorsTableRow In Sensors

            sensorrow.BridgeSerial = NewBridge.BridgeSerial
            sensorrow.AcceptChanges()
            If sensorrow.ref <> 0 Then
                Log("+++++ : Moving  sensor " & sensorrow.name & " to bridge " & NewBridge.Name, LogLevel.Normal)
                ' Sensors without an HS device (Ref 0) are moved in the table without a log line.
                HomeSDevice = hs.GetDeviceByRef(sensorrow.ref)
                PEDClass = HomeSDevice.PlugExtraData_Get(hs)
                PEDAdd(PEDClass, "BridgeSerial", NewBridge.BridgeSerial)
                HomeSDevice.PlugExtraData_Set(hs) = PEDClass
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("sensor device  moved", LogLevel.Verbose)

            End If

        Next

        rules = CType(LanvalinProperties.MyRulesTable.Select("BridgeSerial ='" & OldBridge.BridgeSerial & "'"), HueDataSet.MyRulesTableRow())
        Log("+++++ : changing rules for " & NewBridge.Name, LogLevel.Normal)
        For Each RulesRow As HueDataSet.MyRulesTableRow In rules
            RulesRow.BridgeSerial = NewBridge.BridgeSerial
            RulesRow.AcceptChanges()
        Next


        Dim bridgeScenes() As HueDataSet.MyBridgeSceneTableRow
        bridgeScenes = CType(LanvalinProperties.MyBridgeSceneTable.Select("BridgeSerial ='" & OldBridge.BridgeSerial & "'"), HueDataSet.MyBridgeSceneTableRow())
        Log("+++++ : changing bridgescenes for " & NewBridge.Name, LogLevel.Normal)
        For Each BridgeSceneRow As HueDataSet.MyBridgeSceneTableRow In bridgeScenes
            BridgeSceneRow.BridgeSerial = NewBridge.BridgeSerial
            BridgeSceneRow.AcceptChanges()
        Next

        Log("+++++ : changing scenes for bridge " & NewBridge.Name, LogLevel.Normal)
        ' Every scene's ID set is rebuilt. Only scenes that had at least one ID on the old serial
        ' are written back and saved to SQLite.
        For Each SceneRow As HueDataSet.MyScenesTableRow In LanvalinProperties.MyScenesTable.Rows
            Dim bTempBool As Boolean = False
            ' The new collection is used only if some ID changed. Otherwise the scene keeps its
            ' original set.
            Dim SceneCollectionT = New classes.hsCollection
            Dim ScenedetailT As SceneDetail

            For Each tKey As String In SceneRow.SceneSet.keys
                ScenedetailT = CType(SceneRow.SceneSet(tKey), SceneDetail)
                Dim tIDSet As New ArrayList
                For Each oldID As Object In ScenedetailT.IDSet
                    ' A new IDKey is created for each ID, so IDs on other bridges keep their
                    ' serial unchanged.
                    Dim NewID As New HueTools.IDKey With {.BridgeSerial = oldID.BridgeSerial, .ID = oldID.ID}
                    If oldID.BridgeSerial = OldBridge.BridgeSerial Then
                        NewID.BridgeSerial = NewBridge.BridgeSerial
                        bTempBool = True
                    End If
                    tIDSet.Add(NewID)
                Next
                ScenedetailT.IDSet = tIDSet
                SceneCollectionT.Add(ScenedetailT, tKey)
            Next
            If bTempBool Then
                SceneRow.SceneSet = SceneCollectionT
                SceneRow.AcceptChanges()
                'write individual scene to SQL
                SQLiteFunctions.UpdateSceneDB(MyScenes.RowtoScene(SceneRow.Name), "", False)
            End If
        Next


        Log("+++++ : changing id for bridge " & NewBridge.Name, LogLevel.Normal)
        ' Ref must be copied before OldBridge is deleted below, because a deleted row's fields can
        ' no longer be read.
        NewBridge.Ref = OldBridge.Ref               'move ref before removing oldbridge (so old bridge can not use it anymore)
        NewBridge.AcceptChanges()

        ' The command queue and the Hue cache of the old bridge are disposed and dropped here.
        ' Any deCONZ cache stays keyed by the old serial.
        If LanvalinProperties.BridgeCommandQueue.Keys.Contains(OldBridge.BridgeSerial) Then
            LanvalinProperties.BridgeCommandQueue(OldBridge.BridgeSerial).Dispose()
            LanvalinProperties.BridgeCommandQueue.Remove(OldBridge.BridgeSerial)
        End If
        If LanvalinProperties.HueBridgeCaches.ContainsKey(OldBridge.BridgeSerial) Then
            LanvalinProperties.HueBridgeCaches(OldBridge.BridgeSerial).StopTimers()
            LanvalinProperties.HueBridgeCaches(OldBridge.BridgeSerial).Dispose()
            LanvalinProperties.HueBridgeCaches.Remove(OldBridge.BridgeSerial)
        End If
        ' Delete followed by AcceptChanges removes the row from the table for good, not just marks
        ' it.
        OldBridge.Delete()  'no change ref now, it is deleted anyway
        OldBridge.AcceptChanges()

        HomeSDevice = hs.GetDeviceByRef(NewBridge.Ref)
        PEDClass = HomeSDevice.PlugExtraData_Get(hs)
        PEDAdd(PEDClass, "BridgeSerial", NewBridge.BridgeSerial)
        HomeSDevice.PlugExtraData_Set(hs) = PEDClass

        hs.SaveEventsDevices()

        If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("Bridge device  moved; move has been succesfull", LogLevel.Verbose)

    End Sub

    ''' <summary>
    ''' Renames the bridge on the bridge itself and in the row, and keeps the row change only if the
    ''' bridge accepts it.
    ''' </summary>
    Friend Shared Sub BridgeRename(ByRef BridgeRow As HueDataSet.MyBridgesTableRow, NewName As String)
        Dim bridgeconf = New Hue.BridgeConfig

        ' The name is cut to 32 characters, for example a 40-character name keeps only its first
        ' 32.
        If NewName.Length > 32 Then
            NewName = NewName.Substring(0, 32)
            Log("Length of new name for bridge is too long, using " & NewName, LogLevel.Warning)
        End If
        bridgeconf.name = NewName
        ' The name is set before the PUT, so that RejectChanges can restore the old name if the
        ' bridge refuses it.
        BridgeRow.Name = NewName

        Dim res = BridgeApi.SendJsonCommand(BridgeRow.BaseURL & "/config/", bridgeconf, "PUT", Nothing)
        ' A result of 0 is success. Only then is the new name kept and NewDevices set.
        If res = 0 Then
            BridgeRow.AcceptChanges()
            LanvalinProperties.NewDevices = True
        Else
            BridgeRow.RejectChanges()
            Log("BridgeRename: Renaming bridge resulted in an error: " & res, LogLevel._Error)
        End If

    End Sub

    Friend Shared Function GetRegisteredBridges() As HueDataSet.MyBridgesTableRow()
        ' The filter becomes "Registered=True". Rows are returned sorted by name.
        Return CType(LanvalinProperties.MyBridgesTable.Select("Registered=" & True,
                                                          "Name ASC"),
                     HueDataSet.MyBridgesTableRow())
    End Function

    Friend Shared Function GetBridgeByRef(ByVal ref As Integer) As HueDataSet.MyBridgesTableRow
        ' First throws when no bridge row has this Ref.
        Return CType(LanvalinProperties.MyBridgesTable.Select("Ref=" & ref).First,
                     HueDataSet.MyBridgesTableRow)
    End Function
End Class
