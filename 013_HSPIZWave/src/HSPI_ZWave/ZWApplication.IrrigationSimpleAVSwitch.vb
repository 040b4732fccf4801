' Builds and sends Z-Wave command frames for irrigation, Simple AV Control, Switch All, binary and
' multilevel switches, Basic Set and thermostat setback, and interprets the replies. Frames either
' come from Zensys.ZWave.FrameGenerator or are assembled by hand as a command class byte, then a
' command byte, then parameters. Most frames go out through mvarAPI.MASTER_Send_Data; when told to
' wait, it fills a ByRef buffer with the reply whose command byte matches the one listed. Most
' failures and caught exceptions become False, Nothing, -1 or "ERROR" instead of propagating. The
' Simple AV query chains its calls: one GET yields a report count, then one supported-report GET
' per count is decoded from bitmasks into command numbers.
Option Explicit On
Imports System.IO.Ports
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports System.Text.RegularExpressions
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports System.Linq
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Collections.Generic

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

    ''' <summary>
    ''' Asks a node for irrigation valve information and waits for the IRRIGATION reply with command
    ''' byte 9, which is left in Data. The first frame parameter is 1 when IsMaster is set and 0
    ''' otherwise, since tmpValve keeps its default of 0; valve is passed through unchanged. It
    ''' returns False, with Data set to Nothing, when the send fails or throws. On True the reply
    ''' bytes are not checked here, so callers must validate their length and content.
    ''' </summary>
    Friend Function IRRIGATION_VALVE_INFO_GET([NodeID] As Byte, valve As Byte, IsMaster As Boolean, ByRef Data() As Byte) As Boolean
        Dim tmpBoolean As Boolean
        Dim MyFrame() As Byte
        Dim tmpValve As Byte

        If (IsMaster) Then
            tmpValve = 1
        End If

        MyFrame = Zensys.ZWave.FrameGenerator.Zw_IrrigationValveInfoGetFrame(tmpValve, valve)
        Try
            ' Sends on instance -1 with acknowledged routing. The True argument asks to wait for
            ' the matching reply, as SWITCH_SWITCH_MULTILEVEL_BINARY_GET passes it for
            ' eWaitOrNot.Wait; a False result means no usable reply arrived.
            tmpBoolean = mvarAPI.MASTER_Send_Data([NodeID], -1, MyFrame, True, CommandClasses.Types.IRRIGATION, New Byte() {9}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)
            If Not tmpBoolean Then
                Data = Nothing
                Return False
            End If
        Catch e As Exception
            Data = Nothing
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Requests the irrigation system status and waits for the IRRIGATION reply with command byte
    ''' 4, following the same pattern as the valve query: Data holds the raw reply on True and is
    ''' Nothing on False. Only the send result is checked; validating the content is left to
    ''' IRRIGATION_SYSTEM_STATUS_GET_Boolean or other callers.
    ''' </summary>
    Friend Function IRRIGATION_SYSTEM_STATUS_GET([NodeID] As Byte, ByRef Data() As Byte) As Boolean
        Dim tmpBoolean As Boolean
        Dim MyFrame() As Byte

        MyFrame = Zensys.ZWave.FrameGenerator.Zw_IrrigationSystemStatusGetFrame()
        Try
            tmpBoolean = mvarAPI.MASTER_Send_Data([NodeID], -1, MyFrame, True, CommandClasses.Types.IRRIGATION, New Byte() {4}, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)
            If Not tmpBoolean Then
                Data = Nothing
                Return False
            End If
        Catch e As Exception
            Data = Nothing
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Reports whether a usable irrigation status frame is available for the device. A Data array
    ''' of at least 3 bytes is taken as a report already in hand, and no request is sent; otherwise
    ''' the node is queried. Because Data is passed ByVal, a report fetched here stays local and the
    ''' caller learns only the Boolean outcome. eWait matters only when the query leaves Data as
    ''' Nothing.
    ''' </summary>
    Friend Function IRRIGATION_SYSTEM_STATUS_GET_Boolean(ByRef zd As clsZWaveDevice, eWait As ZW_ConstantsEnums.eWaitOrNot, Priority As Boolean, Optional ByVal Data() As Byte = Nothing) As Boolean
        Dim NodeID As Integer
        Dim RequestData As Boolean = False
        Dim Scratch1 As String

        If (zd Is Nothing) Then Return False
        If (zd.ZWData Is Nothing) Then Return False

        Try
            If (Not Data Is Nothing) Then
                ' Example: a 2-byte array counts as incomplete, so the status is requested again
                ' rather than trusted.
                If (Data.Length < 3) Then RequestData = True
            Else
                RequestData = True
            End If

            NodeID = zd.Node_ID

            ' The Node ID is validated only when a request is about to be sent; a complete
            ' supplied report skips this check.
            If (RequestData And InvalidNode(NodeID)) Then
                Util.LogDebug("IRRIGATION_SYSTEM_STATUS_GET_Boolean called for " & Util.DeviceName(zd.dvRef) & " but the Node ID could not be found.", Nothing)
                Return False
            End If

            If (RequestData) Then
                ' The Boolean result is ignored; failure is detected below because the callee sets
                ' Data to Nothing.
                IRRIGATION_SYSTEM_STATUS_GET(NodeID, Data)
            End If

            If (Not Data Is Nothing) Then
                ' A 5-byte reply is also decoded as text with the default encoding, and if it
                ' reads "ERROR" it is treated as a failure rather than a report.
                If (Data.Length = 5) Then
                    Scratch1 = System.Text.Encoding.Default.GetString(Data)
                    If (Scratch1 = "ERROR") Then
                        Return False
                    End If
                End If

                ' This catches a fetched reply shorter than 3 bytes, too short to hold class,
                ' command and one payload byte.
                If (Data.Length < 3) Then
                    Util.LogDebug("IRRIGATION_SYSTEM_STATUS_GET_Boolean called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was Nothing.", Nothing)
                    Return False
                End If

                Return True
            Else
                ' With no reply, the DoNotWait mode is reported as success and nothing is logged.
                If (eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait) Then Return True

                Util.LogDebug("IRRIGATION_SYSTEM_STATUS_GET_Boolean called for " & Util.DeviceName(zd.dvRef) & ", the request was made but the return was incomplete.", Nothing)
                Return False
            End If
        Catch ex As Exception
            Util.LogError("Exception getting IRRIGATION_SYSTEM_STATUS for " & Util.DeviceName(zd.dvRef) & " (" & NodeID.ToString & ") Ex=" & ex.Message, Nothing)
            Util.LogDebug("Exception getting IRRIGATION_SYSTEM_STATUS for " & Util.DeviceName(zd.dvRef) & " (" & NodeID.ToString & ") Ex=" & ex.Message, Nothing)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Discovers which Simple AV commands a node supports. It sends the GET (command 2) and expects
    ''' the report (command 3), whose third byte is the number of supported reports. It then fetches
    ''' reports 1 through that count via SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SUPPORTED_GET and
    ''' decodes their bitmasks into command numbers. A missing, short or mismatched reply aborts
    ''' with False. AVCommands is assigned only on success, so otherwise it keeps its previous
    ''' value.
    ''' </summary>
    Friend Function SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET_and_SUPPORTED([NodeID] As Byte, ByRef AVCommands As UInt16(), Optional Instance As Integer = -1) As Boolean
        Dim BSend() As Byte
        Dim BReceive() As Byte
        Dim Report As Byte
        Dim report_cnt As Byte
        Dim cmds As List(Of UInt16)
        Dim supported() As Byte
        Dim byte_cnt As UInt32
        Dim bit_cnt As UInt16
        Dim this_cmd As UInt16

        If (InvalidNode([NodeID])) Then
            Util.LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: dv has an invalid Node ID.", Nothing)
            Return False
        End If

        ReDim BSend(1)
        BReceive = Nothing

        BSend(0) = CommandClasses.Types.SIMPLE_AV_CONTROL
        BSend(1) = 2

        Try
            ' Waits for the SIMPLE_AV_CONTROL reply with command byte 3; a failed send and an
            ' exception both leave BReceive as Nothing for the checks below.
            If (Not mvarAPI.MASTER_Send_Data([NodeID], Instance, BSend, True, CommandClasses.Types.SIMPLE_AV_CONTROL, New Byte() {3}, BReceive, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)) Then BReceive = Nothing

        Catch e As Exception
            BReceive = Nothing
        End Try

        If (BReceive Is Nothing) Then
            Util.LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Data from GET is Nothing.", Nothing)
            Return False
        End If

        If (BReceive.Length < 3) Then
            Util.LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Data from GET is < 3 in Length.", Nothing)
            Return False
        End If

        ' Both the class byte and the command byte are verified, because the count in byte 2 is
        ' meaningful only in this report.
        If (BReceive(0) <> CommandClasses.Types.SIMPLE_AV_CONTROL) Or (BReceive(1) <> 3) Then
            ' Something is wrong.
            Util.LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Data from GET is not SIMPLE_AV_CONTROL/REPORT.", Nothing)
            Return False
        End If

        report_cnt = BReceive(2) ' This is the count of the number of Supported Reports we will need to ask for.

        cmds = New List(Of UInt16)

        ' OK, so now we need to read the Supported Reports.
        byte_cnt = 0
        ' With a count of 0 the loop never runs, and the empty-list check below returns False.
        For Report = 1 To report_cnt
            supported = SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SUPPORTED_GET([NodeID], Report, Instance)
            If (supported Is Nothing) Then
                Util.LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Supported Report " & Report.ToString & " is Nothing.", Nothing)
                Return False
            End If

            ' Four bytes are the minimum that holds class, command, report number and one bitmask
            ' byte.
            If (supported.Length < 4) Then
                Util.LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Supported Report " & Report.ToString & " has a length < 4.", Nothing)
                Return False
            End If

            ' The echoed report number must equal the one requested, so each bitmask is decoded at
            ' the position of the report that was asked for.
            If (supported(2) <> Report) Then
                Util.LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: Supported Report " & Report.ToString & " does not match the Supported Report received.", Nothing)
                Return False
            End If

            ' Bit b of the k-th bitmask byte (counting from index 3 of the first report and
            ' continuing through later reports) stands for command k*8+b+1.
            ' For example, a first byte of &H05 gives commands 1 and 3, and a second byte of &H01
            ' gives command 9.
            For vCount3 As Integer = 3 To (supported.Length - 1)
                bit_cnt = 0
                Do While bit_cnt <= 7
                    this_cmd = (byte_cnt * 8) + (bit_cnt + 1)
                    If (supported(vCount3) And (2 ^ bit_cnt)) Then
                        cmds.Add(this_cmd)
                    End If
                    bit_cnt = bit_cnt + 1
                Loop
                ' byte_cnt is not reset between reports, so numbering continues across them. If
                ' report 1 carries two bitmask bytes (commands 1 to 16), the first bitmask byte of
                ' report 2 covers commands 17 to 24.
                byte_cnt = byte_cnt + 1
            Next
        Next

        If (cmds Is Nothing) Then
            Util.LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: AVCommands list is empty.", Nothing)
            Return False
        End If

        ' This is reached when the count was 0 or every bitmask bit was clear; AVCommands is then
        ' left untouched.
        If (cmds.Count() < 1) Then
            Util.LogDebug("SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET ERROR: AVCommands list is empty.", Nothing)
            Return False
        End If

        AVCommands = cmds.ToArray()
        Return True

    End Function


    ''' <summary>
    ''' Sends a Simple AV Control SET carrying a sequence number, a key attribute, a media device
    ''' and a list of 16-bit command codes, without waiting for a reply. It uses the device's own
    ''' zd.API for both the sequence counter and the send, together with the device's command class
    ''' instance. A missing device, an invalid node, or a null or empty command list returns False
    ''' before any frame is built. A send failure returns False, and so does an exception, after a
    ''' warning is logged.
    ''' </summary>
    Friend Function SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SET(zd As clsZWaveDevice, key_attribute As ZW_ConstantsEnums.SimpleAVKeyCommands, MediaDevice As UInt16, Commands As UInt16()) As Boolean
        Dim MyFrame() As Byte
        Dim vCount3 As Integer
        Dim BDummy() As Byte
        Dim tmpBoolean As Boolean

        If (zd Is Nothing) Then Return False
        If InvalidNode(zd.Node_ID) Then Return False

        If (Commands Is Nothing) Then Return False
        If (Commands.Length = 0) Then Return False

        Try
            ' The upper bound of 5 + 2n gives 6 + 2n bytes: six header bytes plus two per command.
            ' Example: 3 commands give a 12-byte frame, with the last command at indexes 10 and
            ' 11.
            ReDim MyFrame(4 + (Commands.Length * 2) + 1)
            BDummy = Nothing

            MyFrame(0) = Zensys.ZWave.CommandClasses.Types.SIMPLE_AV_CONTROL
            MyFrame(1) = SIMPLE_AV_COMMANDS.SIMPLE_AV_CONTROL_SET

            ' The sequence number is bumped before each send and reset once it has reached 255, so
            ' the frame after one carrying 255 carries 1.
            If (zd.API.SimpleAVSeqNumber = 255) Then zd.API.SimpleAVSeqNumber = 0
            zd.API.SimpleAVSeqNumber += 1
            MyFrame(2) = zd.API.SimpleAVSeqNumber
            MyFrame(3) = key_attribute
            ' MediaDevice goes out most significant byte first; for example, &H0102 becomes byte 1
            ' at index 4 and byte 2 at index 5.
            MyFrame(4) = ((MediaDevice >> 8) And &HFF)
            MyFrame(5) = (MediaDevice And &HFF)

            For vCount3 = 0 To (Commands.Length - 1)
                ' Each command i is written big-endian at indexes 6 + 2i and 7 + 2i, directly
                ' after the media device.
                MyFrame(((vCount3 * 2) + 6)) = (Commands(vCount3) >> 8) And &HFF
                MyFrame(((vCount3 * 2) + 7)) = (Commands(vCount3) And &HFF)
            Next

            ' False for the wait flag means no reply is awaited, so BDummy serves only as the
            ' required buffer argument.
            tmpBoolean = zd.API.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, MyFrame, False, Nothing, Nothing, BDummy, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)

            If Not tmpBoolean Then Return False
        Catch ex As Exception
            Util.LogWarning("Error in SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SET: " & ex.Message, Nothing)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Requests one Simple AV supported report (command 4 plus the report number) and waits for
    ''' command 5. It returns the raw reply, or Nothing when the send fails or throws. Length and
    ''' report-number checks are left to the caller, as
    ''' SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_GET_and_SUPPORTED does them.
    ''' </summary>
    Friend Function SIMPLE_AV_CONTROL_SIMPLE_AV_CONTROL_SUPPORTED_GET([NodeID] As Integer, Report As Byte, Optional Instance As Integer = -1) As Byte()
        Dim BReceive() As Byte
        Dim BSend(2) As Byte

        BReceive = Nothing

        BSend(0) = CommandClasses.Types.SIMPLE_AV_CONTROL
        BSend(1) = 4
        BSend(2) = Report

        Try
            If (Not mvarAPI.MASTER_Send_Data([NodeID], Instance, BSend, True, CommandClasses.Types.SIMPLE_AV_CONTROL, New Byte() {5}, BReceive, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)) Then BReceive = Nothing
        Catch ex As Exception
            BReceive = Nothing
        End Try

        Return BReceive
    End Function


    ''' <summary>
    ''' Reads a node's Switch All mode by waiting for the SWITCH_ALL reply with command byte 3 and
    ''' returning its third byte as an Integer from 0 to 255. Every failure path returns -1: a
    ''' failed or throwing send, no reply, a reply that decodes to the text "ERROR", or a reply too
    ''' short to have index 2. Because -1 lies outside the byte range, it cannot be confused with a
    ''' real mode.
    ''' </summary>
    Friend Function SWITCH_ALL_SWITCH_ALL_GET(nodeid As Integer, Optional Channel As Integer = -1) As Integer

        Dim strResult As String
        Dim MyFrame() As Byte
        Dim MyReturn As Byte() = Nothing
        Dim tmpBoolean As Boolean
        Dim tmpInt As Integer
        Dim tmpByte As Byte

        MyFrame = Zensys.ZWave.FrameGenerator.Zw_SwitchAllGetFrame()
        Try
            tmpBoolean = mvarAPI.MASTER_Send_Data(nodeid, Channel, MyFrame, True, CommandClasses.Types.SWITCH_ALL, New Byte() {3}, MyReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)
            If Not tmpBoolean Then Return -1
        Catch e As Exception
            Return -1
        End Try

        Try
            If (MyReturn Is Nothing) Then Return -1
            ' The reply is also decoded as text so that an "ERROR" marker can be recognised; a
            ' decoding exception is swallowed, and parsing continues below.
            strResult = System.Text.Encoding.Default.GetString(MyReturn)
            If (strResult = "ERROR") Then Return -1
        Catch e As Exception
        End Try

        Try
            ' A reply shorter than 3 bytes throws here, and the exception is turned into -1.
            tmpByte = MyReturn(2)
            tmpInt = CInt(tmpByte)
        Catch e As Exception
            Return -1
        End Try

        Return tmpInt

    End Function

    ''' <summary>
    ''' Sets a node's Switch All mode without waiting for a reply, and returns an empty string on
    ''' success or "ERROR" when the send fails or throws. The mode is converted to a byte before the
    ''' Try, so an enum value outside 0 to 255 raises an overflow to the caller instead of returning
    ''' "ERROR".
    ''' </summary>
    Friend Function SWITCH_ALL_SWITCH_ALL_SET(nodeid As Integer, mode As ZW_ConstantsEnums.SWITCH_ALL_SET_MODE, Optional Channel As Integer = -1) As String
        Dim MyFrame() As Byte
        Dim MyReturn As Byte() = Nothing
        Dim tmpBoolean As Boolean
        Dim strResult As String = ""

        MyFrame = Zensys.ZWave.FrameGenerator.Zw_SwitchAllSetFrame(Convert.ToByte(mode))
        Try
            tmpBoolean = mvarAPI.MASTER_Send_Data(nodeid, Channel, MyFrame, False, Nothing, Nothing, MyReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)
            If Not tmpBoolean Then Return "ERROR"
            Return ""
        Catch e As Exception
            Return "ERROR"
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Starts or stops a multilevel level change on the device. Only SWITCH_MULTILEVEL devices
    ''' reporting a command class version from 2 to 200 are accepted, and an Undefined request
    ''' returns False. Stop_Now sends the two-byte stop command. The start commands send a five-byte
    ''' frame of class, command, flags, start level and zd.ZWData.DimmingDuration. Priority is
    ''' forwarded to the send, and no reply is awaited.
    ''' </summary>
    Friend Function SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_START_STOP_LEVEL(ByRef zd As clsZWaveDevice, SS As ZW_ConstantsEnums.StartStopLevel, Optional Priority As Boolean = False) As Boolean
        Dim tmpBoolean As Boolean
        Dim SendBytes() As Byte
        Dim Data() As Byte = Nothing

        If (zd Is Nothing) Then Return False
        If (zd.ZWData Is Nothing) Then Return False

        If (zd.ZWData.CommandClass <> CommandClasses.Types.SWITCH_MULTILEVEL) Then Return False
        If (zd.ZWData.CommandClass_Version < 2) Then Return False
        If (zd.ZWData.CommandClass_Version > 200) Then Return False

        If (SS = ZW_ConstantsEnums.StartStopLevel.Undefined) Then Return False

        Try
            If (SS = ZW_ConstantsEnums.StartStopLevel.Stop_Now) Then
                ReDim SendBytes(1)
                SendBytes(0) = CommandClasses.Types.SWITCH_MULTILEVEL
                SendBytes(1) = SWITCH_MULTILEVEL_ENUM.SWITCH_MULTILEVEL_STOP_LEVEL_CHANGE

                tmpBoolean = mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, SendBytes, False, Nothing, Nothing, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)

                If Not tmpBoolean Then Return False

                Return True
            End If

            ReDim SendBytes(4)
            SendBytes(0) = CommandClasses.Types.SWITCH_MULTILEVEL
            SendBytes(1) = SWITCH_MULTILEVEL_ENUM.SWITCH_MULTILEVEL_START_LEVEL_CHANGE
            SendBytes(2) = 0
            SendBytes(3) = 0

            ' When the start level is to be ignored, flag &H20 is set and the start-level byte
            ' stays 0; otherwise a start level is chosen below.
            If (zd.ZWData.LevelChangeIgnoreStart) Then
                SendBytes(2) = (SendBytes(2) Or &H20)
            Else
                If (zd.ZWData.LevelChangeStartLevelOption50) Then
                    SendBytes(3) = 50
                Else ' StartLevelOption99
                    ' The value from hs.DeviceValueEx for zd.dvRef picks the start level: above 50
                    ' starts from 99, otherwise from 0. Example: 75 gives a start level of 99,
                    ' while exactly 50 gives 0.
                    If (hs.DeviceValueEx(zd.dvRef) > 50) Then
                        SendBytes(3) = 99
                    Else
                        SendBytes(3) = 0
                    End If
                End If
            End If

            ' Start_Down adds flag &H40 to whatever is already set, so with the ignore option on
            ' the flags byte becomes &H60. Any other start value leaves that bit clear.
            If (SS = ZW_ConstantsEnums.StartStopLevel.Start_Down) Then SendBytes(2) = (SendBytes(2) Or &H40)

            SendBytes(4) = zd.ZWData.DimmingDuration

            tmpBoolean = mvarAPI.MASTER_Send_Data(zd.Node_ID, zd.ZWData.CommandClass_Instance, SendBytes, False, Nothing, Nothing, Data, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority)

            If Not tmpBoolean Then Return False

            Return True
        Catch e As Exception
            Util.LogError("Exception with level command for " & Util.DeviceName(zd) & " of " & SS.ToString & ". Ex=" & e.Message, Nothing)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Queries the current state of a binary or multilevel switch; BinaryTrue picks the frame, the
    ''' class and the expected report byte. eWait decides whether the send waits for the reply, and
    ''' in DoNotWait mode the method returns Nothing even when the send succeeded. A returned array
    ''' has at least 3 bytes and starts with the expected class; the command byte is not rechecked
    ''' here. Failures and exceptions yield Nothing.
    ''' </summary>
    Friend Function SWITCH_SWITCH_MULTILEVEL_BINARY_GET([NodeID] As Integer, eWait As ZW_ConstantsEnums.eWaitOrNot, BinaryTrue As Boolean, Instance As Integer, Priority As Boolean) As Byte()
        Dim MyFrame() As Byte
        Dim BReceive() As Byte = Nothing
        Dim bCommand As Byte
        Dim bReport As Byte

        Try
            If BinaryTrue Then
                MyFrame = Zensys.ZWave.FrameGenerator.Zw_SwitchBinaryGetFrame()
                bCommand = CommandClasses.Types.SWITCH_BINARY
                bReport = SWITCH_BINARY_ENUM.SWITCH_BINARY_REPORT
            Else
                MyFrame = Zensys.ZWave.FrameGenerator.Zw_SwitchMultilevelGetFrame()
                bCommand = CommandClasses.Types.SWITCH_MULTILEVEL
                bReport = SWITCH_MULTILEVEL_ENUM.SWITCH_MULTILEVEL_REPORT
            End If

            ' A failed send clears BReceive, so the checks below see Nothing.
            If Not mvarAPI.MASTER_Send_Data([NodeID], Instance, MyFrame, CBool(Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)), bCommand, New Byte() {bReport}, BReceive, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then BReceive = Nothing
            If (eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait) Then Return Nothing

            If BReceive Is Nothing Then Return Nothing
            Util.LogDebug("GET_SWITCH_REAL for node " & [NodeID].ToString & " received: " & ZWaveAPI.Debug_Frame(BReceive), Nothing)

            If BReceive.Length < 3 Then Return Nothing
            If BReceive(0) <> bCommand Then Return Nothing
            Return BReceive

        Catch ex As Exception
            Util.LogWarning("Z-Wave GetSwitchLevel: " & ex.Message, Nothing)
            BReceive = Nothing
        End Try
        Return BReceive
    End Function

    ''' <summary>
    ''' Asks a multilevel switch for its supported switch types, waiting for the SUPPORTED_REPORT on
    ''' the given instance and with the given priority. The reply is returned only when it has at
    ''' least 4 bytes and both its class and command bytes match. Otherwise, or on an exception,
    ''' Nothing is returned.
    ''' </summary>
    Friend Function SWITCH_MULTILEVEL_SWITCH_MULTILEVEL_SUPPORTED_GET([NodeID] As Integer, Instance As Integer, Priority As Boolean) As Byte()
        Dim BSend() As Byte
        Dim BReceive() As Byte = Nothing

        Try
            ReDim BSend(1)
            BSend(0) = CommandClasses.Types.SWITCH_MULTILEVEL
            BSend(1) = SWITCH_MULTILEVEL_ENUM.SWITCH_MULTILEVEL_SUPPORTED_GET

            If Not mvarAPI.MASTER_Send_Data([NodeID], Instance, BSend, True, CommandClasses.Types.SWITCH_MULTILEVEL, New Byte() {SWITCH_MULTILEVEL_ENUM.SWITCH_MULTILEVEL_SUPPORTED_REPORT}, BReceive, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, Priority) Then BReceive = Nothing
            If BReceive Is Nothing Then Return Nothing

            Util.LogDebug("GET_SWITCH_REAL for node " & [NodeID].ToString & " received: " & ZWaveAPI.Debug_Frame(BReceive), Nothing)

            If (BReceive.Length < 4) Then Return Nothing
            If BReceive(0) <> CommandClasses.Types.SWITCH_MULTILEVEL Then Return Nothing
            If BReceive(1) <> SWITCH_MULTILEVEL_ENUM.SWITCH_MULTILEVEL_SUPPORTED_REPORT Then Return Nothing
            Return BReceive
        Catch ex As Exception
            Util.LogWarning("Z-Wave SWITCH_MULTILEVEL_SUPPORTED_GET: " & ex.Message, Nothing)
            BReceive = Nothing
        End Try
        Return BReceive
    End Function

    ''' <summary>
    ''' Maps a multilevel switch type byte to a two-element label array: index 0 for the off, down
    ''' or closing end, and index 1 for the opposite end. Type 0 yields Undefined and Not Supported,
    ''' types above 7 yield Reserved for both, and types 1 and 2 share Off and On. The two
    ''' converters below use the same numbering, so one type byte gives matching labels for a state,
    ''' a level-change command and a change in progress.
    ''' </summary>
    Friend Shared Function Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_ToString(SwitchType As Byte) As String()
        Dim strTemp(1) As String

        Select Case SwitchType
            Case 0
                strTemp(0) = "Undefined"
                strTemp(1) = "Not Supported"
            Case 1
                strTemp(0) = "Off"
                strTemp(1) = "On"
            Case 2
                strTemp(0) = "Off"
                strTemp(1) = "On"
            Case 3
                strTemp(0) = "Close"
                strTemp(1) = "Open"
            Case 4
                strTemp(0) = "Counter-Clockwise"
                strTemp(1) = "Clockwise"
            Case 5
                strTemp(0) = "Left"
                strTemp(1) = "Right"
            Case 6
                strTemp(0) = "Reverse"
                strTemp(1) = "Forward"
            Case 7
                strTemp(0) = "Pull"
                strTemp(1) = "Push"
            Case Else
                strTemp(0) = "Reserved"
                strTemp(1) = "Reserved"
        End Select
        Return strTemp
    End Function

    ''' <summary>
    ''' Uses the same type numbering as the state converter, but the labels name the command that
    ''' starts a level change in each direction; here types 1 and 2 differ, dimming versus moving
    ''' down.
    ''' </summary>
    Friend Shared Function Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_LEVEL_CHANGE_ToString(SwitchType As Byte) As String()
        Dim strTemp(1) As String

        Select Case SwitchType
            Case 0
                strTemp(0) = "Undefined"
                strTemp(1) = "Not Supported"
            Case 1
                strTemp(0) = "Start Dimming"
                strTemp(1) = "Start Brightening"
            Case 2
                strTemp(0) = "Start Down"
                strTemp(1) = "Start Up"
            Case 3
                strTemp(0) = "Start Closing"
                strTemp(1) = "Start Opening"
            Case 4
                strTemp(0) = "Move Counter-Clockwise"
                strTemp(1) = "Move Clockwise"
            Case 5
                strTemp(0) = "Move Left"
                strTemp(1) = "Move Right"
            Case 6
                strTemp(0) = "Go In Reverse"
                strTemp(1) = "Go Forward"
            Case 7
                strTemp(0) = "Start Pulling"
                strTemp(1) = "Start Pushing"
            Case Else
                strTemp(0) = "Reserved"
                strTemp(1) = "Reserved"
        End Select
        Return strTemp
    End Function

    ''' <summary>
    ''' Uses the same type numbering again, with labels for a level change already under way, such
    ''' as Closing and Opening for type 3.
    ''' </summary>
    Friend Shared Function Convert_SWITCH_MULTILEVEL_SWITCH_TYPE_LEVEL_CHANGE_In_Progress_ToString(SwitchType As Byte) As String()
        Dim strTemp(1) As String

        Select Case SwitchType
            Case 0
                strTemp(0) = "Undefined"
                strTemp(1) = "Not Supported"
            Case 1
                strTemp(0) = "Dimming"
                strTemp(1) = "Brightening"
            Case 2
                strTemp(0) = "Moving Down"
                strTemp(1) = "Moving Up"
            Case 3
                strTemp(0) = "Closing"
                strTemp(1) = "Opening"
            Case 4
                strTemp(0) = "Moving Counter-Clockwise"
                strTemp(1) = "Moving Clockwise"
            Case 5
                strTemp(0) = "Moving Left"
                strTemp(1) = "Moving Right"
            Case 6
                strTemp(0) = "Reversing"
                strTemp(1) = "Moving Forward"
            Case 7
                strTemp(0) = "Pulling"
                strTemp(1) = "Pushing"
            Case Else
                strTemp(0) = "Reserved"
                strTemp(1) = "Reserved"
        End Select
        Return strTemp
    End Function

    ''' <summary>
    ''' Sends a Basic Set with the given value to the device's node on the given instance, without
    ''' waiting for a reply, and returns whether the send succeeded. No exception handling surrounds
    ''' the send, so errors from it reach the caller.
    ''' </summary>
    Friend Function BASIC_SET_NO_MULTI(value As Byte, ByRef zd As clsZWaveDevice, instance As Integer) As Boolean
        Dim sendBytes() As Byte
        Dim Stuff As Byte()

        sendBytes = Zensys.ZWave.FrameGenerator.Zw_BasicSetFrame(value)
        Stuff = Nothing


        If mvarAPI.MASTER_Send_Data(zd.Node_ID, instance, sendBytes, False, Nothing, Nothing, Stuff, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Sends a thermostat setback to the nodes in NodeList through Send_To_Collection and returns
    ''' that call's result, or -1 when SetValue is out of range or no frame could be built. SetValue
    ''' packs the setback type into its thousands: -128 to 122 is type 0, 872 to 1122 is type 1 with
    ''' 1000 subtracted, and 1872 to 2122 is type 2 with 2000 subtracted. Each case leaves a state
    ''' from -128 to 122. Example: 1050 gives type 1 and state 50.
    ''' </summary>
    Friend Function THERMOSTAT_SETBACK_THERMOSTAT_SETBACK_SET(SetValue As Short, NodeList As List(Of ZW_ConstantsEnums.ZWExecSet), noqueue As Boolean) As Integer
        Dim ErrDescription As String
        Dim MyFrame() As Byte = Nothing
        Dim SetbackType As Byte
        Dim SetbackState As Byte
        Dim tmpVal As Integer

        Select Case SetValue
            Case -128 To 122, 872 To 1122, 1872 To 2122
            Case Else
                Return -1 ' Invalid, but you know what? Its the caller's own fault. Its not like I'm going to offer a warning or something.
        End Select
        If SetValue < 200 Then
            SetbackType = 0
            tmpVal = SetValue
        ElseIf SetValue < 1200 Then
            tmpVal = SetValue - 1000
            SetbackType = 1
        Else
            tmpVal = SetValue - 2000
            SetbackType = 2
        End If

        ' The state is stored as a two's-complement byte. Negative values are negated, inverted
        ' and incremented: 995 gives -5, then 5, Not 5 = 250, plus one = 251 (&HFB). -128 maps
        ' straight to 128, that is &H80.
        If tmpVal = -128 Then
            SetbackState = 128
        ElseIf tmpVal < 0 Then
            tmpVal = tmpVal * -1
            SetbackState = Convert.ToByte(tmpVal)
            SetbackState = Not SetbackState
            SetbackState = SetbackState + 1
        Else
            SetbackState = Convert.ToByte(tmpVal)
        End If

        Try
            ' If frame generation throws, the error is logged and MyFrame stays Nothing, which
            ' leads to the -1 return below.
            MyFrame = Zensys.ZWave.FrameGenerator.Zw_ThermostatSetbackSetFrame(SetbackType, SetbackState)
        Catch e As Exception
            ErrDescription = "Zensys screwed up another FrameGenerator: ThermostatSetbackSetFrame"
            Util.LogError(ErrDescription, Nothing)
        End Try

        ' noqueue is passed through to Send_To_Collection along with the node list; an empty frame
        ' also falls through to -1.
        If Not MyFrame Is Nothing Then
            If MyFrame.Length > 0 Then
                Return mvarAPI.gZWave.Send_To_Collection(NodeList, MyFrame, noqueue, False)
            End If
        End If
        Return -1
    End Function
End Class
End Namespace
