' Builds Z-Wave command frames for climate control schedule override, clock, configuration
' parameters, door lock operation and door lock logging, and sends them through MASTER_Send_Data
' or gZWave.Send_To_Collection. Each method reports failure in its own way: False, Nothing, the
' ASCII bytes of "ERROR", -1, or a non-empty message string. The configuration get and set share a
' cached per-node command class version, which is fetched from the node and saved with the network
' when it is still 0. A successful configuration set also records the written value in the
' settings page's parameter-write list and saves that list.
Imports System.IO.Ports
Imports System.Threading
Imports HomeSeerAPI
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Text


Imports System.Web
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

#Region "Command Classes"
#Region "Climate Control Schedule Command Class"

    ''' <summary>
    ''' Sends an override set through the device's own API and, on success, asks for the override
    ''' state again. The send reports success or failure, and only that decides the result; a failed
    ''' send also marks the device value invalid.
    ''' </summary>
    Friend Function CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_SET(ByRef zd As clsZWaveDevice, ByVal OverrideType As ZW_ConstantsEnums.CLIMATE_CONTROL_SCHEDULE_OVERRIDE_SET_Type, ByVal OverrideState As Byte, Optional ByVal Priority As Boolean = False) As Boolean

        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False

        If zd.API Is Nothing Then Return False

        Dim bCommand() As Byte = Nothing
        Try
            ' Only the low two bits of the override type go into the frame, so an enum value of 5
            ' becomes 1.
            Dim t As Byte = OverrideType And &H3
            bCommand = FrameGenerator.Zw_ScheduleOverrideSetFrame(t, OverrideState)
        Catch ex As Exception
            ' A frame generator exception is turned into Nothing, so the single check below
            ' handles both a throw and a Nothing result by logging and returning False.
            bCommand = Nothing
        End Try

        If bCommand Is Nothing Then
            Util.LogError("Sigma Designs Frame Generator Exception in Climate Control Schedule Override Set - " & "frame is NOTHING.  Cannot operate " & Util.DeviceName(zd))
            Return False
        End If

        Dim ReturnData() As Byte = Nothing

        ' The fourth argument, which other methods here fill from the wait choice, is False, so no
        ' report is awaited.
        If zd.API.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, bCommand, False, Types.CLIMATE_CONTROL_SCHEDULE, Nothing, _
                                   ReturnData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, _
                                   ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority, False) Then

            Try
                ' The read-back runs inside its own Try with an empty Catch, so an error there
                ' does not change the True result.
                zd.API.App.CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_GET(zd, False, True)
            Catch
            End Try

            Return True
        End If

        ' Reached only when the send failed.
        Util.SetDeviceInvalidValue(zd.dvRef)

        Return False

    End Function

#End Region

#Region "Clock Command Class"


    ''' <summary>
    ''' Sends a two-byte Clock Get and waits for a Clock Report. It returns the raw reply bytes, or
    ''' the ASCII bytes of "ERROR" on an invalid node, a failed send, no reply data or an exception.
    ''' An Endpoint of -1 is the default.
    ''' </summary>
    Friend Function CLOCK_CLOCK_GET(ByVal NodeID As Byte, Optional ByVal Endpoint As Integer = -1) As Byte()

        If ZWave_Utils.InvalidNode(NodeID) Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")

        Dim pkt(1) As Byte, RData() As Byte = Nothing

        Try
            pkt(0) = CommandClass.Clock
            pkt(1) = Zensys.ZWave.CommandClasses.CommandAction.ClockGet
            If Not mvarAPI.MASTER_Send_Data(NodeID, Endpoint, pkt, True, Types.CLOCK, New Byte() {Zensys.ZWave.CommandClasses.CommandAction.ClockReport}, RData) Then
                Util.LogWarning("Error getting CLOCK information for node " & NodeID.ToString() & ", Send failed.")
                Return System.Text.Encoding.ASCII.GetBytes("ERROR")
            End If

            If RData Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR")

            Return RData

        Catch ex As Exception
            Util.LogDebug("Exception getting CLOCK information (Node " & NodeID.ToString() & "): " & ex.Message())
            Return System.Text.Encoding.ASCII.GetBytes("ERROR")
        End Try

    End Function

    ''' <summary>
    ''' Replies to a Clock GET request from node "NodeID".
    ''' </summary>
    ''' <param name="NodeID"></param>
    ''' <param name="ReceiveFlags">The receive flags from the CLOCK GET request.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CLOCK_CLOCK_REPORT(ByVal NodeID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean

        If ZWave_Utils.InvalidNode(NodeID) Then Return False

        ' The report copies the transport of the incoming request: CRC16 or security is used only
        ' if the GET arrived that way, and otherwise both stay Undefined.
        Dim pkt(3) As Byte, RData() As Byte = Nothing, dv As clsZWaveDevice = Nothing
        Dim ccrc16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined, csec As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined
        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16 Then ccrc16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then csec = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If


        Try

            pkt(0) = CommandClass.Clock
            pkt(1) = CommandAction.ClockReport

            Try
                ' A failed lookup leaves dv as Nothing, which only matters for a non-listening
                ' node below.
                dv = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
            Catch ex As Exception
                dv = Nothing
            End Try

            Dim wDay As Byte = 0

            ' .NET numbers the days Sunday=0 to Saturday=6; the frame uses Monday=1 to Sunday=7,
            ' so only Sunday needs remapping.
            Select Case Date.Now.DayOfWeek
                Case DayOfWeek.Sunday
                    wDay = 7
                Case Else
                    wDay = DateAndTime.Now.DayOfWeek
            End Select

            ' Byte 2 holds the weekday in the top three bits and the hour in the low five bits.
            ' Example: Wednesday 14:30 gives 3<<5 = 0x60, OR 14 = 0x6E, and byte 3 is 30.
            pkt(2) = Convert.ToByte(wDay << 5)
            pkt(2) = pkt(2) Or Convert.ToByte(DateAndTime.Now.Hour)
            pkt(3) = Convert.ToByte(DateAndTime.Now.Minute)

            ' A non-listening node cannot take the report now, so the packet is put on the root
            ' device's wake-up queue as a generic send-bytes item, and the queue is created on
            ' first use. Without a root device, nothing is queued and the result is False.
            If Not mvarAPI.gZWave.IsListener(NodeID) Then

                If dv IsNot Nothing Then
                    If dv.ZWRoot.WakeUp_CQ Is Nothing Then
                        dv.ZWRoot.WakeUp_CQ = New System.Collections.Queue
                    End If

                    Dim qi As New clsWakeUp_Queue_Item
                    qi.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                    qi.send_bytes = pkt

                    dv.ZWRoot.WakeUp_CQ.Enqueue(qi)

                Else
                    Util.LogDebug("Cannot send CLOCK.CLOCK_REPORT to node " & NodeID.ToString & " as it is a non-listening node.")
                    Return False
                End If
            Else
                ' A listening node gets the report at once on endpoint -1, with no reply awaited.
                If mvarAPI.MASTER_Send_Data(NodeID, -1, pkt, False, Types.CLOCK, Nothing, RData, False, csec, ccrc16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then
                Else
                    Util.LogWarning("Error Sending CLOCK.CLOCK_REPORT information to node " & NodeID.ToString() & ", Send failed.")
                    Return False
                End If
            End If

            ' True means the report was either sent or queued for wake-up.
            Return True

        Catch ex As Exception
            Util.LogDebug("Exception Sending CLOCK.CLOCK_REPORT (Node " & NodeID.ToString() & "): " & ex.Message())
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends Clock Set with the hour and minute of SetDate, and no reply is awaited. Only when
    ''' Clock24Hour is False does the weekday go into the top three bits of byte 2, with Sunday as 7
    ''' (0xE0). Example: Friday 17:45 gives 5&lt;&lt;5 = 0xA0, OR 17 = 0xB1, and byte 3 is 45.
    ''' </summary>
    Friend Function CLOCK_CLOCK_SET(ByVal NodeID As Byte, ByVal SetDate As Date, ByVal Clock24Hour As Boolean, Optional ByVal Endpoint As Integer = -1) As Boolean

        If ZWave_Utils.InvalidNode(NodeID) Then Return False

        Dim pkt(3) As Byte, RData() As Byte = Nothing

        Try

            pkt(0) = CommandClass.Clock
            pkt(1) = CommandAction.ClockSet


            If Clock24Hour Then
                pkt(2) = SetDate.Hour
            Else
                pkt(2) = SetDate.Hour
                Dim iDay As Byte
                Select Case SetDate.DayOfWeek
                    Case DayOfWeek.Sunday
                        pkt(2) = pkt(2) Or &HE0
                    Case Else
                        iDay = SetDate.DayOfWeek
                        iDay = iDay << 5
                        pkt(2) = pkt(2) Or iDay
                End Select
            End If
            pkt(3) = SetDate.Minute

            If Not mvarAPI.MASTER_Send_Data(NodeID, Endpoint, pkt, False, Types.CLOCK, Nothing, RData) Then
                Util.LogWarning("Error setting CLOCK for node " & NodeID.ToString() & ", Send failed.")
                Return False
            End If

            Return True

        Catch ex As Exception
            Util.LogDebug("Exception setting CLOCK (Node " & NodeID.ToString() & "): " & ex.Message())
            Return False
        End Try

    End Function

#End Region

#Region "Configuration"

    ''' <summary>
    ''' Gets the parameter value from the nodeid listed and inputs the result into the variable passed by reference
    ''' </summary>
    ''' <param name="nodeid">The node number that the configuration information is accessed from.</param>
    ''' <param name="parameter_number">The parameter to access.</param>
    ''' <param name="Value">The parameter value.</param>
    ''' <param name="SizeGot"> 1 = 8-bit, 2 = 16-bit, 4 = 32-bit</param>
    ''' <param name="Channel">The instance number for the node, if any.  Default to -1 if not used.</param>
    ''' <returns>True if successful, false if not.</returns>
    Friend Function CONFIGURATION_CONFIGURATION_GET(ByVal nodeid As Byte, ByVal parameter_number As Byte, ByRef Value As Integer, ByRef SizeGot As Byte, Optional ByVal Channel As Integer = -1) As Boolean

        Dim bCommand() As Byte, RData() As Byte = Nothing

        bCommand = FrameGenerator.Zw_ConfigurationGetFrame(Convert.ToByte(parameter_number))

        Try
            mvarAPI.gZWave.ReportQReset()

            ' A cached version of 0 means unknown. The node is then asked for it, 1 is assumed if
            ' it also answers 0, and the network is saved so the query is not repeated.
            Dim version As Byte = mvarAPI.MyNetwork.CCVersion(nodeid, Types.CONFIGURATION)
            If version = 0 Then
                version = Me.VERSION_VERSION_COMMAND_CLASS_GET(nodeid, Types.CONFIGURATION, False)
                If version = 0 Then version = 1
                mvarAPI.MyNetwork.CCVersion(nodeid, Types.CONFIGURATION) = version
                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, mvarAPI.MyNetwork, 0)
            End If


            ' The expected reply is given as action byte 6 followed by the requested parameter
            ' number. A failed send is retried once after a one-second pause, and a second failure
            ' returns False.
            If Not mvarAPI.MASTER_Send_Data(nodeid, Channel, bCommand, True, Types.CONFIGURATION, New Byte() {6, parameter_number}, RData, False) Then

                Thread.Sleep(1000)

                If Not mvarAPI.MASTER_Send_Data(nodeid, Channel, bCommand, True, Types.CONFIGURATION, New Byte() {6, parameter_number}, RData, False) Then
                    Return False
                End If
            End If

            If RData Is Nothing Then
                Return False
            End If

            ' A five-byte reply that spells "ERROR" is the failure marker returned by the send
            ' layer, not a report.
            If RData.Length = 5 Then
                Dim rstring As String = System.Text.Encoding.Default.GetString(RData)
                If rstring = "ERROR" Then
                    Return False
                End If
            End If

        Catch ex As Exception
            Return False
        End Try

        ' The value starts at byte 4, so a reply shorter than five bytes has no value and sets
        ' SizeGot to 0.
        If RData.Length < 5 Then
            SizeGot = 0
            Return False
        End If

        ' The size is the low three bits of byte 3; for example 0x82 gives 2. Sizes 3, 5, 6 and 7
        ' match no case and fall through to the final False.
        SizeGot = RData(3) And &H7

        If SizeGot < 1 Then
            Return False
        Else
            Select Case SizeGot
                Case 1
                    Try
                        ' The byte is read as signed where the conversion allows. VB checks
                        ' overflow by default, so a byte above 127 normally makes the SByte
                        ' conversion throw, and the catch then stores the unsigned value: 0xFF
                        ' gives 255.
                        Value = Convert.ToInt32(CType(Convert.ToByte(RData(4)), SByte))
                        Return True
                    Catch ex As Exception
                        Value = RData(4)
                        Return True
                    End Try
                Case 2
                    If RData.Length < 6 Then Return False
                    Try
                        Dim i As Short, IData(1) As Byte

                        ' The two value bytes arrive most significant first and are reversed for
                        ' BitConverter. For example 0x01 0x2C gives 300, and 0xFF 0xFE gives -2.
                        Array.Copy(RData, 4, IData, 0, 2)
                        Array.Reverse(IData)


                        i = BitConverter.ToInt16(IData, 0)
                        Value = i

                        Return True

                    Catch ex As Exception
                        Value = 0
                        Return False
                    End Try
                Case 4
                    ' Four bytes are read the same way; 00 00 01 00 gives 256.
                    If RData.Length < 8 Then Return False
                    Try
                        Dim IData(3) As Byte

                        Array.Copy(RData, 4, IData, 0, 4)
                        Array.Reverse(IData)
                        Value = BitConverter.ToInt32(IData, 0)

                        Return True
                    Catch ex As Exception
                        Value = 0
                        Return False
                    End Try

            End Select
        End If

        Return False

    End Function

    ''' <summary>
    ''' Sets a configuration parameter for a zwave node.
    ''' </summary>
    ''' <param name="zd">Reference to the node.</param>
    ''' <param name="parameter_number">The parameter number to set.</param>
    ''' <param name="parameter_value">The value to set the parameter to.</param>
    ''' <param name="ForceBytes">Force 1, 2 or 4 byte(s) to be sent.</param>
    ''' <returns>An empty string if successful.  An error if the parameter was not set.</returns>
    Friend Function CONFIGURATION_CONFIGURATION_SET(ByRef zd As clsZWaveDevice, ByVal parameter_number As Byte, ByVal parameter_value As Integer, Optional ByVal ForceBytes As Byte = 0) As String

        If zd Is Nothing Then Return "ERROR - Z-Wave device passed to Set_Configuration is NOTHING"
        If zd.ZWData Is Nothing Then Return "ERROR - Z-Wave device data passed to Set_Configuration is NOTHING"

        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return "ERROR - node ID for " & Util.DeviceName(zd) & " is invalid."

        Dim bCommand() As Byte, ReturnData() As Byte = Nothing, bValue(3) As Byte, bBytes() As Byte

        Dim version As Byte = mvarAPI.MyNetwork.CCVersion(zd.Node_ID, Types.CONFIGURATION)
        If version = 0 Then
            version = Me.VERSION_VERSION_COMMAND_CLASS_GET(zd.Node_ID, Types.CONFIGURATION, False)
            If version = 0 Then version = 1
            mvarAPI.MyNetwork.CCVersion(zd.Node_ID, Types.CONFIGURATION) = version
            Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, mvarAPI.MyNetwork, 0)
        End If

        Try

            ' A ForceBytes of 1, 2 or 4 is kept. Any other value is replaced by the smallest
            ' signed width that fits: 100 gives 1, 200 gives 2, and -40000 gives 4.
            Select Case ForceBytes
                Case 1, 2, 4
                Case Else
                    If parameter_value >= -128 AndAlso parameter_value <= 127 Then
                        ForceBytes = 1
                    ElseIf parameter_value >= -32768 AndAlso parameter_value <= 32767 Then
                        ForceBytes = 2
                    Else
                        ForceBytes = 4
                    End If

            End Select

            Select Case ForceBytes

                Case 1

                    Dim negone As Boolean = False
                    ' Automatic sizing sends 128 to 254 as two bytes, so this raw-byte path is
                    ' reached only when the caller forces one byte.
                    If (zd.ZWRoot.Manufacturer_ID = 271) Then  'Eaton
                        If parameter_value > 127 AndAlso parameter_value < 255 Then
                            negone = True
                        End If
                    End If

                    Dim sb As SByte

                    'Eaton devices expect the value as the raw byte: a value between 128 and 254 is sent
                    'as the unsigned byte itself (e.g. 255 is read by the device as -1).
                    If negone Then
                        Dim ib As Byte
                        Try
                            ' In this path 200 is sent as the single byte 0xC8.
                            ib = Convert.ToByte(parameter_value)
                        Catch ex As Exception
                            Return "Error converting value " & parameter_value.ToString & " to a single signed byte: " & ex.Message
                        End Try
                        ReDim bValue(0)
                        bValue(0) = ib
                    Else

                        Dim val As String
                        Try
                            ' Only the low byte is kept, by taking the last two hex digits and
                            ' parsing them as a signed byte. For example, 200 gives "C8", which is
                            ' -56 and is sent as 0xC8; 300 gives "12C", then "2C", which is 44;
                            ' and -1 gives "FFFFFFFF", then "FF", which is -1.
                            val = Hex(parameter_value)

                            If val.Length > 2 Then
                                val = Right(val, 2)
                            End If
                            sb = Convert.ToSByte(val, 16)
                        Catch ex As Exception
                            Return "Error converting value " & parameter_value.ToString & " to a single signed byte: " & ex.Message
                        End Try

                        ReDim bValue(0)

                        ' Widening to Short keeps the sign, and on a little-endian host bBytes(0)
                        ' is the low byte, so -56 stays 0xC8.
                        Dim temp As Short = sb
                        bBytes = BitConverter.GetBytes(temp)
                        bValue(0) = bBytes(0)

                    End If

                Case 2

                    Dim val As Short, ts As String

                    Try
                        ' The low 16 bits are kept the same way: 70000 gives "11170", then "1170",
                        ' which is 4464. If parsing throws, val keeps its default of 0, and 0 is
                        ' sent.
                        ts = Hex(parameter_value)

                        If ts.Length > 4 Then
                            ts = Right(ts, 4)
                        End If
                        val = Convert.ToInt16(ts, 16)

                    Catch ex As Exception

                    End Try

                    bBytes = BitConverter.GetBytes(val)

                    ReDim bValue(1)
                    ' The bytes are swapped so the most significant goes first: 300 is sent as
                    ' 0x01, 0x2C.
                    bValue(0) = bBytes(1)
                    bValue(1) = bBytes(0)

                Case 4
                    'Send the 4 byte value most significant byte first.
                    bBytes = BitConverter.GetBytes(parameter_value)
                    ' bValue still has its four declared bytes here; 100000 (0x000186A0) is sent
                    ' as 00 01 86 A0.
                    For idx As Integer = 0 To 3
                        If Not idx > bBytes.Length - 1 Then bValue(idx) = bBytes(3 - idx)
                    Next

                Case Else
                    Return "ERROR - ForceBytes Conversion Error: " & parameter_value.ToString & " = " _
                   & ZWaveAPI.Debug_Frame(BitConverter.GetBytes(parameter_value))

            End Select

        Catch ex As Exception
            Return "Error pre-processing configuration value: " & ex.Message
        End Try

        ' The size byte is the length of bValue, which is 1, 2 or 4.
        bCommand = FrameGenerator.Zw_ConfigurationSetFrame(Convert.ToByte(parameter_number), Convert.ToByte(bValue.Length), bValue)

        Util.LogDebug("SETTING NON-SCENE DEVICE CONFIGURATION TO " & Util.DeviceName(zd) & " VALUE " & parameter_value.ToString)

        Try
            ' A failed send returns a non-empty message, so the caller treats it as a failure
            ' whatever the text says.
            If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, bCommand, False, Types.VOID_CC, Nothing, ReturnData, False) Then
                Return "Configuration data failed to be sent to " & Util.DeviceName(zd) & ", the command has been queued and will be sent when device wakes up"
            End If

            ' After a successful send, the value is stored under the node ID text and the
            ' parameter number text, replacing any earlier value, and the whole list is then
            ' saved. An empty string tells the caller the set worked.
            If Client.plugin.SettingsPage.ParmWritesAll.parm_nodes.ContainsKey(CStr(zd.Node_ID)) Then
                If Client.plugin.SettingsPage.ParmWritesAll.parm_nodes(zd.Node_ID.ToString).parm_values.ContainsKey(parameter_number.ToString) Then
                    Client.plugin.SettingsPage.ParmWritesAll.parm_nodes(zd.Node_ID.ToString).parm_values(parameter_number.ToString) = parameter_value
                Else
                    Client.plugin.SettingsPage.ParmWritesAll.parm_nodes(zd.Node_ID.ToString).parm_values.Add(parameter_number.ToString, parameter_value)
                End If
            Else
                Dim pvl As New ParmValuesList
                pvl.parm_values.Add(parameter_number.ToString, parameter_value)
                Client.plugin.SettingsPage.ParmWritesAll.parm_nodes.Add(zd.Node_ID.ToString, pvl)
            End If
            Client.plugin.SettingsPage.SaveParmWrites()

            Return ""

        Catch ex As Exception
            Return "Exception sending configuration data to " & Util.DeviceName(zd) & ": " & ex.Message
        End Try

    End Function

#End Region

#Region "Door Lock"

    ''' <summary>
    ''' Returns the reply bytes, or Nothing if the send fails or throws. Reply action 0x03 is
    ''' expected, and with DoNotWait the response may be Nothing even after a successful send.
    ''' </summary>
    Friend Function DOOR_LOCK_DOOR_LOCK_OPERATION_GET(ByVal NodeID As Integer, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Instance As Integer, Priority As Boolean) As Byte()
        'This is the sigma designs format to get door lock status for a device.

        Dim response() As Byte = Nothing, bCommand() As Byte
        bCommand = FrameGenerator.Zw_DoorLockOperationGetFrame()
        Try
            If Not mvarAPI.MASTER_Send_Data(NodeID, Instance, bCommand, eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, Types.DOOR_LOCK, New Byte() {&H3}, response, False, , , , Priority) Then
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return response

    End Function

    ''' <summary>
    ''' Builds one Operation Set frame from SetValue and gives it to Send_To_Collection for the
    ''' whole node list, returning that method's count unchanged.
    ''' </summary>
    Friend Function DOOR_LOCK_DOOR_LOCK_OPERATION_SET(ByVal SetValue As Integer, ByVal NodeList As Collections.Generic.List(Of ZW_ConstantsEnums.ZWExecSet), ByVal noqueue As Boolean) As Integer

        Dim bCommand() As Byte
        bCommand = FrameGenerator.Zw_DoorLockOperationSetFrame(SetValue)

        Return mvarAPI.gZWave.Send_To_Collection(NodeList, bCommand, noqueue, False)

    End Function

#End Region

#Region "Door Lock Logging"
    ''' <summary>
    ''' Shared, so callers can build the logging record frame without an instance and pass it to the
    ''' collection overload below.
    ''' </summary>
    Friend Shared Function DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET_Frame(ByVal Record As Byte) As Byte()
        'This is the sigma designs format to get door lock logging record.
        Dim FrameOut(2) As Byte
        FrameOut(0) = CommandClass.DoorLogging
        FrameOut(1) = CommandAction.DoorLogRecordGet
        FrameOut(2) = Record

        Return FrameOut
    End Function

    ''' <summary>
    ''' Entries without a device are skipped. Devices with missing Z-Wave data or an invalid node ID
    ''' are logged and marked invalid. The frame is sent to the remaining entries; the result is 0
    ''' when none remain and -1 if the send throws.
    ''' </summary>
    Friend Function DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET(ByRef col As Collections.Generic.List(Of ZW_ConstantsEnums.ZWExecSet), ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Frame() As Byte) As Integer

        If col Is Nothing Then Return 0
        If col.Count < 1 Then Return 0
        If Frame Is Nothing Then Return 0

        Dim col2 As New Collections.Generic.List(Of ZW_ConstantsEnums.ZWExecSet)

        For Each zwex As ZW_ConstantsEnums.ZWExecSet In col
            If zwex.zd Is Nothing Then Continue For

            If zwex.zd.ZWData Is Nothing Then
                Util.LogError("Could not get the door lock logging record for " & Util.DeviceName(zwex.zd) & " as the data in the Z-Wave device is invalid.")
                Util.SetDeviceInvalidValue(zwex.zd.dvRef)
                Continue For
            End If

            If ZWave_Utils.InvalidNode(zwex.zd.Node_ID) Then
                Util.LogError("Could not get the door lock logging record for " & Util.DeviceName(zwex.zd) & " as the node ID in the Z-Wave device is invalid.")
                Util.SetDeviceInvalidValue(zwex.zd.dvRef)
                Continue For
            End If

            'All conditions to proceed met, add the ZWExecSet to the temporary collection for processing below.
            col2.Add(zwex)
        Next

        If col2.Count < 1 Then Return 0

        Dim response() As Byte = Nothing, rdata As Integer = 0

        Try
            rdata = mvarAPI.gZWave.Send_To_Collection(col2, Frame, True, False)
            Return rdata
        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' The single-device form builds its packet from literal bytes and expects reply action 4.
    ''' Every failure path returns the ASCII bytes of "ERROR".
    ''' </summary>
    Friend Function DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_GET(ByRef zd As clsZWaveDevice, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, ByVal Record As Byte, ByVal Priority As Boolean) As Byte()

        If zd Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray)
        If ZWave_Utils.InvalidNode(zd.Node_ID) Then Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray)
        If zd.ZWData Is Nothing Then Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray)

        Dim pkt() As Byte = {76, 3, Record}, response() As Byte = Nothing

        Try
            If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, pkt, eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, Types.DOOR_LOCK_LOGGING, New Byte() {4}, response, False, , , , Priority) Then
                Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray)
            End If
        Catch ex As Exception
            Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray)
        End Try

        ' Nothing is passed through only when the caller chose not to wait. A reply that was
        ' waited for must be at least three bytes and start with 76, 4 to be returned; an "ERROR"
        ' reply from the send layer is passed through unchanged.
        If response Is Nothing Then
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then
                Return response
            Else
                Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray)
            End If
        Else
            If response.Length < 3 Then
                Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray)
            ElseIf (response.Length = 5 And System.Text.Encoding.ASCII.GetString(response) = "ERROR") Then
                Return response
            ElseIf (response(0) = 76 And response(1) = 4) Then
                Return response
            Else
                Return System.Text.Encoding.ASCII.GetBytes("ERROR".ToCharArray)
            End If
        End If

    End Function

#End Region

#End Region

End Class
End Namespace
