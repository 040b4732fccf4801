' Connects HomeSeer to an X10 power-line interface through a local daemon reached over TCP on port
' 1099. Outgoing commands go from exec to SendCommand. SendCommand scales HomeSeer's 0–100 levels
' to X10's 0–31, builds "pl <house><unit> <function>" lines and writes them under StreamLock. A
' background RcvThread reads the daemon's lines. ParseRcv turns received traffic into an address
' and command word, dvchanged maps that word to an X10Commands value, and CallbackX10Event updates
' matching HomeSeer devices and then checks triggers. The tcp client and the Connected flag are
' shared by both threads: a failed write closes the socket, and the receive loop builds a new one.
Imports System.IO
Imports System.Text
Imports System.Timers
Imports HomeSeerAPI
Imports System.Net.Sockets
Imports System.Threading
Imports Scheduler
Imports HSPI_CM15A.Classes

Public Class CM15A
#Region "declarations and init"
    ''' <summary>
    ''' Drives Hold: Init gives it a 500 ms interval, Hold enables it, and its one elapse sets
    ''' bContinue back and disables it again.
    ''' </summary>
    Dim WithEvents timer As New Timers.Timer
    Dim bContinue As Boolean = True
    ''' <summary>
    ''' Read by RcvThread and cleared by SendCommand after a failed write, so the receive loop stops
    ''' reading from a socket the sender has given up on.
    ''' </summary>
    Dim Connected As Boolean
    ''' <summary>
    ''' Serializes writers so that lines from concurrent SendCommand calls never interleave on the
    ''' socket.
    ''' </summary>
    Dim StreamLock As New Object
    Dim InitError As String = ""
    Dim gPort As Integer
    Dim InitDone As Boolean
    ''' <summary>
    ''' LastHC, LastUC and LastCmd keep address state between ParseRcv calls, because a House: line
    ''' carries only a house letter and relies on the unit from an earlier HouseUnit: line.
    ''' </summary>
    Dim LastHC As String = ""
    Dim LastUC As String = ""
    Dim LastCmd As String = ""
    ''' <summary>
    ''' RcvThread replaces this client on reconnect while SendCommand may be using it; both read the
    ''' field on each use rather than holding a copy.
    ''' </summary>
    Dim tcp As TcpClient
    Private Const host As String = "localhost"

    Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Installs the daemon binary and udev rules only when /usr/local/bin/mochad is absent. A copy
    ''' failure is written to the console and does not stop startup, which still opens the
    ''' connection and starts the receive thread.
    ''' </summary>
    Sub Init()
        Try
            If Not File.Exists("/usr/local/bin/mochad") Then
                Dim SystemFilesInstalledSucessfully As Boolean = True

                Try
                    System.IO.File.Copy(gEXEPath & "/mochad/mochad", "/usr/local/bin/mochad", True)
                Catch ex As Exception
                    SystemFilesInstalledSucessfully = False
                    Console.WriteLine("CM15A, Error copying mochad file to usr/local/bin folder: " & ex.Message)
                End Try

                Try
                    ' Copied without overwrite, so a rules file that already exists raises here
                    ' and is reported as a copy error.
                    System.IO.File.Copy(gEXEPath & "/mochad/91-usb-x10-controllers.rules", "/etc/udev/rules.d/91-usb-x10-controllers.rules")
                Catch ex As Exception
                    SystemFilesInstalledSucessfully = False
                    Console.WriteLine("CM15A, Error copying usb control file ti udev folder: " & ex.Message)
                End Try

                If SystemFilesInstalledSucessfully = True Then
                    Console.WriteLine("CM15A, system files were installed sucessfully.")
                End If
            End If


            StartConnection()
            timer.Interval = 500
            Log("Initialization Successful.", LogLevel.Normal)
        Catch ex As Exception
            ' Any exception escaping the steps above marks the interface FATAL for HomeSeer.
            gInterfaceStatus.intStatus = IPlugInAPI.enumInterfaceStatus.FATAL
            Log("Init Failed:" & ex.Message, LogLevel.Err)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Splits a "+"-joined unit list and sends the same command to each unit in order; for house A,
    ''' "1+3" sends to A1 and then A3. The loop reuses the devicecode parameter as its variable.
    ''' </summary>
    Public Function exec(ByVal housecode As String, ByVal devicecode As String, _
                              ByVal command As Integer, ByVal value As Integer, _
                              ByVal data1 As Short, ByVal data2 As Short) As String
        Try
            If devicecode.Contains("+") Then
                Dim devices As Array = devicecode.Split("+")
                For Each devicecode In devices
                    SendCommand(housecode, devicecode, command, value, data1, data2)
                Next
            Else
                SendCommand(housecode, devicecode, command, value, data1, data2)
            End If

        Catch ex As Exception
            Log("error in exec:" & ex.Message, LogLevel.Err)
        End Try
    End Function

    ''' <summary>
    ''' Runs exec on the caller's thread, so it returns only after the lines are written or the
    ''' write fails; CommThread.SendCommand, by contrast, only queues.
    ''' </summary>
    Public Sub ExecWait(ByVal housecode As String, ByVal devicecode As String, _
                        ByVal command As Integer, ByVal value As Integer, _
                        ByVal data1 As Integer, ByVal data2 As Integer)

        Try
            exec(housecode, devicecode, command, value, data1, data2)
        Catch ex As Exception
            Log("error in ExecWait:" & ex.Message, LogLevel.Err)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the function text once and then writes one "pl" line, or two for ExtendedData, per
    ''' target unit. Value is rescaled in place, and the function returns 0 when no stream can be
    ''' obtained.
    ''' </summary>
    Private Function SendCommand(ByRef HouseCode As String, _
                                 ByRef DeviceCode As String, _
                                 ByRef Command As Integer, _
                                 ByRef Value As Integer, _
                                 ByRef data1 As Byte, _
                                 ByRef data2 As Byte) As Short
        Try
            'convert value to 31 level dim and bright
            Dim dimstr As String = ""
            Dim brightstr As String = ""

            'HS scale is 0-100, convert it to 31 level scale
            If Value > 0 Then
                ' For example, 50 gives 15.5, which the Integer assignment rounds to 16, and 100
                ' gives 31; zero and negative values are not scaled.
                Value = (Value / 100) * 31
            End If

            Select Case Command
                ' Case 0 matches AllUnitsOff, whose value is 0, as well as Off (3), so both send "
                ' off" to the given unit; a raw command number of 100 sends " on".
                Case 0, X10Commands.Off : dimstr = " off"
                Case 100, X10Commands.On : dimstr = " on"
                Case X10Commands.Dim
                    ' Clamping only matters when the input was above 100 or negative; for example,
                    ' 120 scales to 37.2, becomes 37 and is clamped to 31.
                    If Value > 31 Or Value < 0 Then
                        If Value > 31 Then Value = 31
                        If Value < 0 Then Value = 0
                    End If
                    dimstr = " dim " & Value
                Case X10Commands.Bright
                    If Value > 31 Or Value < 0 Then
                        If Value >= 31 Then Value = 31
                        If Value <= 0 Then Value = 0
                    End If
                    dimstr = " bright " & Value
                Case X10Commands.AllLightsOff : dimstr = " alllightsoff"
                Case X10Commands.ExtendedCode
                    '62 0 E 31 - dim to 49
                    'that sets the exact level which is 0 to 31

                    data1 = 63 * (Value / 31)
                    ' data1 maps the 0–31 level onto 0–63, and data2 is fixed at hex 31. Level 16
                    ' gives 63*16/31 ≈ 32.5, which rounds to 33, so the text is " Extcode 31 21".
                    data2 = &H31

                    Dim HexValue As String

                    ' Hex drops leading zeros, so one-digit results are padded; level 0 gives
                    ' "00".
                    If Hex(data2).Length = 1 Then
                        HexValue = " Extcode 0" & Hex(data2)
                    Else
                        HexValue = " Extcode " & Hex(data2)
                    End If

                    If Hex(data1).Length = 1 Then
                        HexValue = HexValue & " 0" & Hex(data1)
                    Else
                        HexValue = HexValue & " " & Hex(data1)
                    End If

                    dimstr = HexValue
                Case X10Commands.ExtendedData
                    ' Sends two lines per unit, full brightness first and then a dim by 31 minus
                    ' the level; level 16 gives "bright 31" and then "dim 15".
                    dimstr = " bright 31"
                    brightstr = " dim " & (31 - Value).ToString
            End Select

            SyncLock StreamLock
                Dim i As Integer
                Dim msg As String = ""
                Dim writer As StreamWriter

                Try
                    ' A new writer wraps the current socket's stream on every call; if the socket
                    ' is closed or never connected, this throws and nothing is sent.
                    writer = New StreamWriter(tcp.GetStream, Encoding.ASCII)
                Catch ex As Exception
                    Log("Unable to send to CM15A: " & ex.Message, LogLevel.Normal)
                    Return 0
                End Try

                ' "All" expands to units 1–16 of the house: house B with " on" sends "pl B1 on"
                ' through "pl B16 on", flushing after each unit.
                If DeviceCode = "All" Then
                    For i = 1 To 16

                        Try
                            msg = "pl " & HouseCode.ToString & i.ToString & dimstr
                            writer.WriteLine(msg)
                            If brightstr <> "" Then writer.WriteLine("pl " & HouseCode.ToString & i.ToString & brightstr)
                            writer.Flush()
                        Catch ex As Exception
                            Log("Unable to send to CM15A: " & ex.Message, LogLevel.Normal)
                            tcp.Close()
                            ' Clearing Connected stops RcvThread from reading the closed socket.
                            Connected = False
                        End Try
                    Next
                Else

                    Try
                        ' For example, house A, unit 5 and " dim 16" give "pl A5 dim 16".
                        msg = "pl " & HouseCode.ToString & DeviceCode.ToString & dimstr
                        writer.WriteLine(msg)
                        If brightstr <> "" Then writer.WriteLine("pl " & HouseCode.ToString & DeviceCode.ToString & brightstr)
                        writer.Flush()
                    Catch ex As Exception
                        Log("Unable to send to CM15A: " & ex.Message, LogLevel.Normal)
                        tcp.Close()
                        Connected = False
                    End Try
                End If
            End SyncLock
        Catch ex As Exception
            Log("error in SendCommand:" & ex.Message, LogLevel.Err)
        End Try

    End Function

    ''' <summary>
    ''' Turns a received command word into an X10Commands code. For the dim(n) and bright(n) forms
    ''' it also sets a HomeSeer 0–100 amount; plain words keep the value as passed. It then hands
    ''' the upper-cased address to CallbackX10Event.
    ''' </summary>
    Private Sub dvchanged(ByVal info As Object, device As String, command As String, value As Integer, part5 As String, part6 As String, part7 As String)
        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Dim Code As Integer
        Dim Address1 As String
        Dim lowCmd As String = command.ToString.Trim.ToLower

        Address1 = device.ToString.ToUpper


        Try
            If lowCmd.StartsWith("dim(") Then
                Dim sDim As String = lowCmd.Substring(4)
                sDim = sDim.TrimEnd(")")
                ' For example, "dim(10)" is cut to "10", and 10 scales to (10/31)*100 ≈ 32.3,
                ' stored as 32; a non-numeric level throws and is only logged.
                Dim iDim As Integer = Convert.ToInt32(sDim)
                Code = X10Commands.Dim
                value = (iDim / 31) * 100
            ElseIf lowCmd.StartsWith("bright(") Then
                Dim sBright As String = lowCmd.Substring(7)
                sBright = sBright.TrimEnd(")")
                Dim iBright As Integer = Convert.ToInt32(sBright)
                Code = X10Commands.Bright
                value = (iBright / 31) * 100
            Else
                ' ParseRcv passes the function word as received, and it was lower-cased above, so
                ' "Off" matches "off".
                Select Case lowCmd
                    Case "allunitsoff" : Code = X10Commands.AllUnitsOff
                    Case "alllightson" : Code = X10Commands.AllLightsOn
                    Case "on" : Code = X10Commands.On
                    Case "off" : Code = X10Commands.Off
                    Case "dim" : Code = X10Commands.Dim
                    Case "bright" : Code = X10Commands.Bright
                End Select
            End If

            CallbackX10Event(Address1, Code, value)

        Catch ex As Exception
            Log("error in dvchanged: " & ex.Message, LogLevel.Normal)
        End Try
    End Sub


#Region "Timer/sync"
    ''' <summary>
    ''' Clears bContinue for one timer interval; timer_tick restores it and stops the timer.
    ''' </summary>
    Sub Hold()
        bContinue = False
        timer.Enabled = True
    End Sub

    Sub timer_tick() Handles timer.Elapsed
        bContinue = True
        timer.Enabled = False
    End Sub

#End Region

    ''' <summary>
    ''' Applies a received command to each device in HSDevices whose stored code matches the
    ''' address. It writes the new value to HomeSeer, copies that value into the device's X15Device
    ''' extra data, and then checks triggers.
    ''' </summary>
    Public Sub CallbackX10Event(ByVal Address1 As String, ByVal Command As Integer, ByVal Value1 As Integer)
        Dim Code As String
        Dim dvValue As Single
        Dim Dev As String

        Dim Value% = 0
        Dim RGB_Percent As Double = 0

        Try
            For Each Dev In HSDevices.Keys
                Code = HSDevices(Dev)
                ' For a house-only address, only the house letter of each stored code is compared.
                If Address1.Length = 1 Then Code = Code.Substring(0, 1)

                ' AllLightsOn and AllUnitsOff match every stored device, whatever its house.
                If (Address1 = Code) Or (Command = X10Commands.AllLightsOn) Or (Command = X10Commands.AllUnitsOff) Then
                    dvValue = hs.DeviceValueEx(Dev)

                    ' Value1 is on the 0–100 scale: a stored 60 dimmed by 32 becomes 28 and
                    ' brightened by 32 becomes 92, each clamped to 0–100. Any other matched
                    ' command, including On and AllLightsOn, sets 100.
                    Select Case Command
                        Case X10Commands.Off, X10Commands.AllUnitsOff
                            dvValue = 0
                        Case X10Commands.Dim
                            dvValue = dvValue - Value1
                            If dvValue < 0 Then
                                dvValue = 0
                            End If
                        Case X10Commands.Bright ' brighten
                            dvValue = dvValue + Value1
                            If dvValue > 100 Then
                                dvValue = 100
                            End If
                        Case Else
                            dvValue = 100
                    End Select

                    hs.SetDeviceValueByRef(Dev, dvValue, True)

                    'We need to refresh HS3's cached PED after setting values
                    Dim dv As Scheduler.Classes.DeviceClass
                    Dim PED As PlugExtraData.clsPlugExtraData
                    Dim x15 As New Classes.X15_Device

                    ' The stored X15Device object is read, updated and written back, so the value
                    ' kept in extra data matches the one just set.
                    dv = CType(hs.GetDeviceByRef(Dev), Scheduler.Classes.DeviceClass)
                    PED = dv.PlugExtraData_Get(hs)
                    x15 = CType(PEDGet(PED, "X15Device"), Classes.X15_Device)
                    x15.Value = dvValue
                    PEDAdd(PED, "X15Device", x15)
                    dv.PlugExtraData_Set(hs) = PED

                End If
            Next
        Catch ex As Exception

        End Try

        ' An exception stops the device loop above, but triggers are still checked.
        callbackCheckTrigger(Address1, Command)
    End Sub


    ''' <summary>
    ''' Fires each CM15A trigger whose saved house, units and command match the event. Each
    ''' trigger's DataIn is deserialized into htTemp. Its settings are found by keys that contain
    ''' the field name followed by that trigger's UID.
    ''' </summary>
    Public Sub callbackCheckTrigger(ByVal Address1 As String, ByVal Command As Integer)
        Dim ti As HomeSeerAPI.IPlugInAPI.strTrigActInfo = Nothing
        Dim tiList() As HomeSeerAPI.IPlugInAPI.strTrigActInfo = Nothing
        Dim TrigDeviceCode As String = ""
        Dim TrigCommand As String = ""
        Dim TrigHouseCode As String = ""
        Dim TrigDeviceCodes As String = ""
        Dim key As String
        Dim UID As String
        Dim htTemp As New Classes.trigger

        Try
            tiList = callback.GetTriggers("CM15A")
        Catch ex As Exception

        End Try

        If Not tiList Is Nothing Then
            For Each ti In tiList
                UID = ti.UID.ToString
                DeSerializeObject(ti.DataIn, htTemp)

                For Each key In htTemp.Keys
                    If InStr(key, "HouseCodes_" & UID) > 0 Then
                        TrigHouseCode = CStr(htTemp(key))
                    ElseIf InStr(key, "DeviceCodes_" & UID) > 0 Then
                        TrigDeviceCodes = CStr(htTemp(key))
                    ElseIf InStr(key, "Commands_" & UID) > 0 Then
                        TrigCommand = CStr(htTemp(key))
                    End If
                Next

                ' With units "All", only the house letter is compared, so address "C7" or a
                ' house-only "C" matches a house-C trigger.
                If TrigDeviceCodes = "All" Then
                    TrigDeviceCode = TrigHouseCode
                    If (TrigCommand = Command.ToString) And (Address1.Substring(0, 1) = TrigDeviceCode) Then
                        callback.TriggerFire("CM15A", ti)
                    End If
                Else
                    ' Otherwise house and unit are joined: "A" and "5" give "A5". For a house-only
                    ' address such as "A", only the joined code's first letter is compared.
                    TrigDeviceCode = TrigHouseCode & TrigDeviceCodes

                    If Address1.Length = 1 Then TrigDeviceCode = TrigDeviceCode.Substring(0, 1)

                    ' TrigCommand must hold the command's number as text, for example "3" for Off.
                    If (TrigCommand = Command.ToString) And (Address1 = TrigDeviceCode) Then
                        callback.TriggerFire("CM15A", ti)
                    End If
                End If
            Next
        End If

    End Sub

    Private Sub ParseRcv(ByVal data As String)
        Dim da() As String = data.Split(" ")
        Dim FunctionFired As Boolean

        ' The line is split on single spaces. For a line whose fields after the date and time read
        ' Rx, PL, HouseUnit:, J9, Func:, Off, index 2 is "Rx", index 5 is "J9" and index 7 is
        ' "Off". A line with fewer than five fields throws, and RcvThread's catch absorbs it.
        If da(2) = "Rx" Then

            Select Case da(4)
                Case "HouseUnit:"
                    '12/03 04:47:15 Rx PL HouseUnit: J9
                    'or 12/03 04:47:15 Rx PL HouseUnit: J9 Func: Off
                    LastHC = da(5).Substring(0, 1)
                    LastUC = da(5).Substring(1)

                    ' Without "Func:" the line only selects an address: LastHC and LastUC change,
                    ' but nothing fires.
                    If da.Length > 6 Then
                        If da(6) = "Func:" Then
                            ' Multi-word functions are found in the whole line, because splitting
                            ' leaves only their first word at index 7.
                            If data.ToLower.Contains("all lights on") Then
                                LastCmd = "alllightson"
                            ElseIf data.ToLower.Contains("all units off") Then
                                LastCmd = "allunitsoff"
                            Else
                                LastCmd = da(7)
                            End If

                            FunctionFired = True
                        End If
                    End If

                Case "House:"
                    'this occurs when a DIM or BRIGHT is sent
                    '12/03 04:48:43 Rx PL House: I Func: Bright
                    LastHC = da(5)

                    ' LastUC still holds the unit from the last HouseUnit: line, so "HouseUnit:
                    ' J9" followed by "House: J Func: Bright" reports J9 bright.
                    If da.Length > 6 Then
                        If da(6) = "Func:" Then
                            If data.ToLower.Contains("all lights on") Then
                                LastCmd = "alllightson"
                            ElseIf data.ToLower.Contains("all units off") Then
                                LastCmd = "allunitsoff"
                            Else
                                LastCmd = da(7)
                            End If

                            FunctionFired = True
                        End If
                    End If

                Case "Addr:"
                    '<-- Jan 17 08:34:57 server.mocha.mochasvr: closing connection from /127.0.0.1:49952 
            End Select
        ElseIf da(2) = "Tx" Then

            '<-- Jan 17 08:27:46 server.mocha.mochasvr: processing xmit from /127.0.0.1:48273: pl a1 
            'is a normal send from the service. 

        End If

        If FunctionFired Then
            ' Only lines carrying a function reach dvchanged, with the address built from the
            ' remembered house and unit.
            dvchanged(Nothing, LastHC & LastUC, LastCmd, 0, "", "", "")
        End If


    End Sub

    ''' <summary>
    ''' Sets 5-second send and receive timeouts and starts RcvThread even when the first connect
    ''' fails; that thread then sees the client unconnected and retries.
    ''' </summary>
    Private Sub StartConnection()
        Dim t As Thread

        t = Nothing


        Try
            t = New Thread(AddressOf RcvThread)
            tcp = New TcpClient
            tcp.SendTimeout = 5000
            tcp.ReceiveTimeout = 5000
            tcp.Connect(host, 1099)
            Connected = True
        Catch ex As Exception
            Connected = False
            Globals.hs.WriteLog(IFACE_NAME, "Error connecting to CM15A service: " & ex.Message)
        End Try

        If t Is Nothing = False Then
            Try
                t.Start()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs until bShutDown, reading one line per pass and rebuilding the client whenever it
    ''' reports not connected.
    ''' </summary>
    Private Sub RcvThread()
        Dim Msg As String
        Dim reader As StreamReader = Nothing

        Do
            Try
                If Connected = False Then
                    'try to reconnect
                Else
                    'connected.. do our reading
                    If reader Is Nothing = True Then
                        reader = New StreamReader(tcp.GetStream, Encoding.ASCII)
                    End If

                    ' ReadLine blocks for up to the 5-second ReceiveTimeout. A timeout raises an
                    ' exception that the empty catch absorbs, and the loop goes on to the
                    ' connection check.
                    Msg = reader.ReadLine()

                    If Not Msg Is Nothing Then
                        If Msg <> "" Then
                            ParseRcv(Msg)
                        End If
                    End If

                    If tcp.Connected = False Then
                        Connected = False
                    End If
                End If
            Catch ex As Exception
                'error in receive, assume device sent a zero length packet, this is normal 
                'no delay here as we may get many in a row
            End Try

            If tcp.Connected = False Then
                'reconnect if closed
                Try
                    Try
                        tcp.Close()
                    Catch ex As Exception

                    End Try

                    tcp = New TcpClient
                    tcp.SendTimeout = 5000
                    tcp.ReceiveTimeout = 5000
                    ' A closed client cannot be reused, so a new one is made; clearing reader
                    ' makes the next pass wrap the new stream instead of the old one.
                    reader = Nothing
                    tcp.Connect(host, 1099)
                    Connected = True
                    Globals.hs.WriteLog(IFACE_NAME, "Connected to CM15A successfully.")
                Catch ex As Exception
                    Console.WriteLine("CM15A reconnect failed: " & ex.Message)
                    Globals.hs.WriteLog(IFACE_NAME, "Unable to communicate with CM15A, try re-connecting to USB port, will retry in 5 seconds...: " & ex.Message)
                    Connected = False
                    ' After a failed reconnect the loop waits 5 seconds, plus the 100 ms pause
                    ' below, before trying again.
                    Thread.Sleep(5000)
                End Try
            End If
            Thread.Sleep(100)
        Loop Until bShutDown

    End Sub
End Class
