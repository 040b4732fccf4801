' Builds outgoing Z-Wave command frames and reads incoming reports for the barrier operator,
' basic, basic window covering, battery and climate control schedule command classes, as part of
' the ZWApplication partial class. Each sender fills a byte array with the command class in byte 0
' and the command in byte 1. It then hands the array to mvarAPI.MASTER_Send_Data, to
' gZWave.Send_To_Collection for node lists, or to a root device's WakeUp_CQ queue for nodes that
' are not listening. GET methods that wait name the expected report command, so the reply lands in
' a ByRef buffer that they check by length and header bytes. The Handle_ methods then decode such
' frames into text, enums or NodeData.Support_Byte. Failures come back as False, -1, 0 or Nothing
' rather than as exceptions; many are logged and some are swallowed silently.
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports System.Collections.Generic
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml.Application
Imports Zensys.ZWave.Xml
Imports CmdClass = Zensys.ZWave.CommandClasses.Types
Imports System.Collections.ObjectModel 'For UNIQUE routine
Imports System.Linq
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Data.SQLite
Imports System.Text
Imports System.Reflection

Namespace HSPI_ZWave
Partial Friend Class ZWApplication


#Region "                      *** Command Class Support Code ***"

#Region "Command Class [BARRIER OPERATOR] (0x66) -"
    '************ Command Class [BARRIER OPERATOR] (0x66) ************
    '   BARRIER_OPERATOR_REPORT (0x03)
    '   BARRIER_OPERATOR_SET (0x01)
    '   BARRIER_OPERATOR_GET (0x02)
    '**       BARRIER_OPERATOR_SIGNAL cc 0x66 (v1)
    '   BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET (0x04)
    '   BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT (0x05)
    '   BARRIER_OPERATOR_SIGNAL_SET (0x06)
    '   BARRIER_OPERATOR_SIGNAL_GET (0x07)
    '   BARRIER_OPERATOR_SIGNAL_REPORT (0x08)

#Region "BARRIER_OPERATOR_REPORT [Command Class BARRIER OPERATOR] (0x66)"
    ' COMMAND_CLASS_BARRIER_OPERATOR_VERSION=1
    '**************BARRIER_OPERATOR_REPORT******************
    ' COMMAND_CLASS_BARRIER_OPERATOR (0x66)
    ' BARRIER_OPERATOR_REPORT (0x03)
    '********************************************************
    ''' <summary>
    ''' COMMAND_CLASS_BARRIER_OPERATOR (0x66)
    ''' BARRIER_OPERATOR_REPORT (0x03)
    ''' </summary>
    ''' <remarks>v1</remarks>
    Friend Function Handle_BARRIER_OPERATOR_REPORT(
        ByVal State As Byte,
        ByRef Text As String
    ) As ZW_ConstantsEnums.BARRIER_OPERATOR_STATE
        Try
            ' Converts the raw report byte to the state enum, then returns that enum and sets the
            ' display text through ByRef Text; any byte the enum does not define is turned into
            ' the error result before the Select runs.
            Dim stateConcrete As ZW_ConstantsEnums.BARRIER_OPERATOR_STATE = CType(State, ZW_ConstantsEnums.BARRIER_OPERATOR_STATE)
            If (Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.BARRIER_OPERATOR_STATE), stateConcrete)) Then
                Text = "ERROR"
                ' An undefined state byte returns 250 cast to the enum, with Text "ERROR", which
                ' is the same result as the exception path below, so callers see a single failure
                ' value.
                Return CType(250, ZW_ConstantsEnums.BARRIER_OPERATOR_STATE)
            End If
            ' The named states are tested first because Select Case takes the first matching
            ' branch; only a defined value from 1 to 99 that is not one of those names reaches the
            ' position case.
            Select Case stateConcrete
                Case ZW_ConstantsEnums.BARRIER_OPERATOR_STATE.Closed
                    Text = "Closed"
                Case ZW_ConstantsEnums.BARRIER_OPERATOR_STATE.Closing
                    Text = "Closing"
                Case ZW_ConstantsEnums.BARRIER_OPERATOR_STATE.Open
                    Text = "Open"
                Case ZW_ConstantsEnums.BARRIER_OPERATOR_STATE.Opening
                    Text = "Opening"
                Case ZW_ConstantsEnums.BARRIER_OPERATOR_STATE.Stopped
                    Text = "Stopped"
                Case CType(1, ZW_ConstantsEnums.BARRIER_OPERATOR_STATE) To CType(99, ZW_ConstantsEnums.BARRIER_OPERATOR_STATE)
                    ' The raw byte is printed as the percentage, so a defined State of 45 gives
                    ' the text "Stopped at Position 45%".
                    Text = "Stopped at Position " & State.ToString & "%"
                Case Else
                    ' A defined enum value outside the named states and the 1 to 99 range still
                    ' returns its enum value, with Text marking it invalid.
                    Text = "INVALID State"
            End Select
            Return stateConcrete
        Catch ex As Exception
            LogError("Error processing BARRIER REPORT, State=" & State.ToString & " :=" & ex.Message, Nothing, "")
            Text = "ERROR"
            Return CType(250, ZW_ConstantsEnums.BARRIER_OPERATOR_STATE)
        End Try
    End Function

#End Region 'BARRIER_OPERATOR_REPORTT [Command Class BARRIER OPERATOR] (0x66)

    'BARRIER_OPERATOR_SET
    '*** N/A need to be able to SET for testing...

    'BARRIER_OPERATOR_GET
    '*** N/A

#Region "BARRIER_OPERATOR_SIGNAL [Command Class BARRIER OPERATOR] (0x66)"

#Region "BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET & REPORT"
    'BARRIER_OPERATOR_SIGNAL
    '   BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET (0x04)
    '   BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT (0x05)
    '   BARRIER_OPERATOR_SIGNAL_SET (0x06)
    '   BARRIER_OPERATOR_SIGNAL_GET(0x07)
    '   BARRIER_OPERATOR_SIGNAL_REPORT (0x08)
#End Region 'BARRIER_OPERATOR_SIGNAL Version 1 SUPPORTED_GET & REPORT

    '********** BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET (0x04)************************************
    ''' <summary>
    ''' MultiChannel safe request for the SUPPORTED Barrier Operator signal subsystems
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET(
            ByVal NodeID As Byte,
            ByVal Instance As Integer,
            ByRef bteReturn() As Byte,
            ByVal eWait As ZW_ConstantsEnums.eWaitOrNot
        ) As Boolean

        If InvalidNode(NodeID) Then Return False
        ' Builds a two-byte frame of command class then the SIGNAL_SUPPORTED_GET command; no
        ' parameters follow.
        Dim bteAr(1) As Byte
        Try
            bteAr(0) = CByte(CmdClass.BARRIER_OPERATOR)
            bteAr(1) = Zensys.ZWave.Xml.BarrierOperator.BARRIER_OPERATOR_SIGNAL_SUPPORTED_GET

            ' Instance is passed straight through for multichannel addressing, and the
            ' expected-reply array names SUPPORTED_REPORT so that a waiting send fills bteReturn
            ' with that report.
            If Not mvarAPI.MASTER_Send_Data(
                    NodeID,
                    Instance,
                    bteAr,
                    CBool(IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)),
                    CmdClass.BARRIER_OPERATOR,
                    New Byte() {Zensys.ZWave.Xml.BarrierOperator.BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT},
                    bteReturn,
                    False,
                    ZW_ConstantsEnums.ZWSecureTrans.Undefined,
                    ZW_ConstantsEnums.ZWCRC16Trans.Undefined,
                    ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK,
                    False,
                    False
                ) Then Return False

            ' When not waiting, a successful send is the whole result, and bteReturn is left as
            ' the send call produced it.
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return True
            If bteReturn Is Nothing Then Return False
            ' Three bytes is the minimum: command class, command and at least one bitmask byte.
            If bteReturn.Length < 3 Then Return False

            ' Only the header is checked here; the bitmask in bytes 2 onward is left for
            ' Handle_BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT, which accepts this frame with its
            ' header still attached.
            If bteReturn(0) = CByte(CmdClass.BARRIER_OPERATOR) And
           bteReturn(1) = Zensys.ZWave.Xml.BarrierOperator.BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogError(
                "Exception sending or processing BARRIER_SIGNAL_SUPPORTED_GET for Node " _
                & NodeID.ToString & ":=" & ex.Message, Nothing, "")
            ' On an exception bteReturn is cleared, so a partly filled reply is not mistaken for a
            ' report.
            bteReturn = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns a SUPPORTED_REPORT bitmask into a list of subsystem numbers stored on
    ''' NodeData.Support_Byte; it accepts the frame either with or without its two header bytes.
    ''' </summary>
    Friend Function Handle_BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT(
            ByVal NodeData As clsZWaveDataV3dot0,
            ByVal bteIN() As Byte
        ) As Boolean

        If bteIN Is Nothing Then Return False
        If NodeData Is Nothing Then Return False

        Dim bteInfo() As Byte = Nothing
        Dim lstBytes As New List(Of Byte)
        Try
            ' Bytes 0 and 1 are stripped only when there are more than two bytes and the header
            ' matches; frames of two bytes or fewer are decoded whole as mask bytes.
            If bteIN.Length > 2 Then
                If bteIN(0) = CByte(CmdClass.BARRIER_OPERATOR) And
                        bteIN(1) = Zensys.ZWave.Xml.BarrierOperator.BARRIER_OPERATOR_SIGNAL_SUPPORTED_REPORT Then
                    'Remove the CC and Command from the Frame
                    ReDim bteInfo(bteIN.Length - 3)
                    ' For a 4-byte frame, bteInfo is sized to indices 0 and 1 and receives the two
                    ' bytes after the header.
                    Array.Copy(bteIN, 2, bteInfo, 0, bteIN.Length - 2)
                Else
                    'No Command Class and Command in report
                    ReDim bteInfo(bteIN.Length - 1)
                    ' Without a matching header, the whole input is copied and treated as mask
                    ' bytes.
                    Array.Copy(bteIN, bteInfo, bteIN.Length)
                End If
            Else
                ' An empty input ReDims to -1, which gives an empty array, so the loops below add
                ' nothing and Support_Byte becomes Nothing.
                ReDim bteInfo(bteIN.Length - 1)
                Array.Copy(bteIN, bteInfo, bteIN.Length)
            End If
            If bteInfo Is Nothing Then
                Return False
            End If
            Dim bteReportedMode As Byte
            ' Bit j of mask byte i maps to subsystem i*8+j+1, so bit 0 of the first byte is
            ' subsystem 1; a single mask byte of 0x05 sets bits 0 and 2 and yields {1, 3}.
            For i = 0 To bteInfo.Length - 1
                For j = 0 To 7
                    ' Math.Pow gives 2^j, which is combined with the mask byte to test that single
                    ' bit.
                    If (Math.Pow(2, j) And bteInfo(i)) <> 0 Then
                        bteReportedMode = CByte(i * 8 + (j + 1))
                        lstBytes.Add(bteReportedMode)
                    End If
                Next
            Next
            ' A mask with no bits set stores Nothing rather than an empty array, and the method
            ' still returns True.
            If lstBytes.Count > 0 Then
                NodeData.Support_Byte = lstBytes.ToArray
            Else
                NodeData.Support_Byte = Nothing
            End If
            Return True
        Catch ex As Exception
            LogError("Error processing BARRIER_SIGNAL_SUPPORTED_REPORT:=" & ex.Message, Nothing, "")
            Return False
        End Try
    End Function

#End Region 'BARRIER_OPERATOR_SIGNAL Version 1 SUPPORTED_GET & REPORT

#Region "BARRIER_OPERATOR_SIGNAL_SET & GET & REPORT"

    '********** BARRIER_OPERATOR_SIGNAL_SET (0x06)************************************
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SET(
            ByVal Node As clsZWaveDevice,
            ByVal Subsystem_Type As Byte,
            ByVal Subsystem_State As Byte
        ) As Boolean

        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If InvalidNode(Node.Node_ID) Then Return False

        ' The frame layout is command class, SIGNAL_SET, subsystem type and subsystem state, four
        ' bytes in all.
        Dim bteAr(3) As Byte
        Dim bteReturn() As Byte = Nothing
        Try
            bteAr(0) = CByte(CmdClass.BARRIER_OPERATOR)
            bteAr(1) = Zensys.ZWave.Xml.BarrierOperator.BARRIER_OPERATOR_SIGNAL_SET

            ' Only subsystem types 1 and 2 pass; 0 and anything above 2 return False before
            ' anything is sent.
            Select Case Subsystem_Type
                Case 0
                    'Invalid
                    Return False
                Case Is > 2
                    'Invalid
                    Return False
                Case Else
                    bteAr(2) = Subsystem_Type
            End Select
            ' The state must be 0 or 255; the empty branch accepts those two values, and any other
            ' value returns False.
            Select Case Subsystem_State
                Case 0, 255
                    ' 0 = barrier is closed                            Signal_Type= Obstacle_Alarm
                    ' 0 = there is no X at the barrier                 Signal_Type= Sun_Alarm
                    ' 0 = there is no X at the barrier                 Signal_Type= Light_Alarm
                    ' 0xFF = barrier is Open                           Signal_Type= Obstacle_Alarm
                    ' 0xFF = there is X detected at the barrier        Signal_Type= Sun_Alarm
                    ' 0xFF = there is X detected at the barrier        Signal_Type= Light_Alarm
                Case Else
                    'Invalid
                    Return False
            End Select
            bteAr(3) = Subsystem_State

            ' No reply is awaited and the expected-reply list is Nothing, so True means only that
            ' the send call succeeded.
            If Not mvarAPI.MASTER_Send_Data(
                    Node.Node_ID,
                    Node.ZWData.CommandClass_Instance,
                    bteAr,
                    False,          'Set Commands do not report back so do not expect a response
                    CmdClass.BARRIER_OPERATOR,
                    Nothing,
                    bteReturn,
                    False,
                    ZW_ConstantsEnums.ZWSecureTrans.Undefined,
                    ZW_ConstantsEnums.ZWCRC16Trans.Undefined,
                    ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK,
                    False,
                    False
                ) Then
                ' A send failure is logged as a warning naming the device, while exceptions go to
                ' the error log below.
                LogWarning(
                    "Error setting BARRIER_SIGNAL for " & Util.DeviceName(Node) & ", Send failed.", Nothing, "")
                Return False
            End If
            Return True
        Catch ex As Exception
            LogError(
                "Exception sending BARRIER SIGNAL SET command for " & Util.DeviceName(Node) _
                & ", T/S=" & Subsystem_Type.ToString & "/" & Subsystem_State.ToString _
                & ":=" & ex.Message, Nothing, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Uses the same validation and frame as BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SET, but
    ''' queues the frame on the root device's wake-up queue instead of sending it now, so True means
    ''' queued, not delivered.
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_SET_Wakeup(
            ByVal Node As clsZWaveDevice,
            ByVal Subsystem_Type As Byte,
            ByVal Subsystem_State As Byte
        ) As Boolean

        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If InvalidNode(Node.Node_ID) Then Return False

        Dim bteAr(3) As Byte
        Dim bteReturn() As Byte = Nothing
        Try
            bteAr(0) = CByte(CmdClass.BARRIER_OPERATOR)
            bteAr(1) = Zensys.ZWave.Xml.BarrierOperator.BARRIER_OPERATOR_SIGNAL_SET

            Select Case Subsystem_Type
                Case 0
                    'Invalid
                    Return False
                Case Is > 2
                    'Invalid
                    Return False
                Case Else
                    bteAr(2) = Subsystem_Type
            End Select
            Select Case Subsystem_State
                Case 0, 255
                    ' 0 = barrier is closed                                 Signal_Type= Obstacle_Alarm
                    ' 0 = there is no X at the barrier                      Signal_Type= Sun_Alarm
                    ' 0 = there is no X at the barrier                      Signal_Type= Light_Alarm
                    ' 0xFF = barrier is Open                                Signal_Type= Obstacle_Alarm
                    ' 0xFF = there is X detected at the barrier             Signal_Type= Sun_Alarm
                    ' 0xFF = there is X detected at the barrier             Signal_Type= Light_Alarm
                Case Else
                    'Invalid
                    Return False
            End Select
            bteAr(3) = Subsystem_State

            ' The queue is created on first use; it is a non-generic Queue holding
            ' clsWakeUp_Queue_Item objects.
            If Node.ZWRoot.WakeUp_CQ Is Nothing Then Node.ZWRoot.WakeUp_CQ = New Queue
            Dim q As New clsWakeUp_Queue_Item

            ' A GENERIC_SEND_BYTES item carries only the raw bytes, so the instance and transmit
            ' options that the direct send uses are not recorded with it.
            q.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
            q.send_bytes = bteAr
            Node.ZWRoot.WakeUp_CQ.Enqueue(q)
            Return True

        Catch ex As Exception
            LogError(
                "Exception sending BARRIER SIGNAL SET command for " & Util.DeviceName(Node) _
                & ", T/S=" & Subsystem_Type.ToString & "/" & Subsystem_State.ToString _
                & ":=" & ex.Message, Nothing, "")
            Return False
        End Try

    End Function

    '********** BARRIER_OPERATOR_SIGNAL_GET (0x07)************************************
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SIGNAL_GET(
            ByVal Node As clsZWaveDevice,
            ByVal Subsystem_Type As Byte,
            ByRef bteReturn() As Byte,
            ByVal eWait As ZW_ConstantsEnums.eWaitOrNot
        ) As Boolean

        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If InvalidNode(Node.Node_ID) Then Return False

        ' Builds a three-byte frame of command class, SIGNAL_GET and the subsystem type being
        ' queried.
        Dim bteAr(2) As Byte
        Try
            ' The type is validated before the header bytes are written, using the same 1-or-2
            ' rule as the SET methods.
            Select Case Subsystem_Type
                Case 0
                    'Invalid
                    Return False
                Case Is > 2
                    'Invalid
                    Return False
                Case Else
                    bteAr(2) = Subsystem_Type
            End Select
            bteAr(0) = CByte(CmdClass.BARRIER_OPERATOR)
            bteAr(1) = Zensys.ZWave.Xml.BarrierOperator.BARRIER_OPERATOR_SIGNAL_GET

            If Not mvarAPI.MASTER_Send_Data(
                    Node.Node_ID,
                    Node.ZWData.CommandClass_Instance,
                    bteAr,
                    CBool(IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)),
                    CmdClass.BARRIER_OPERATOR,
                    New Byte() {Zensys.ZWave.Xml.BarrierOperator.BARRIER_OPERATOR_SIGNAL_REPORT},
                    bteReturn,
                    False,
                    ZW_ConstantsEnums.ZWSecureTrans.Undefined,
                    ZW_ConstantsEnums.ZWCRC16Trans.Undefined,
                    ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK,
                    False,
                    False
                ) Then Return False

            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return True
            If bteReturn Is Nothing Then Return False
            ' A SIGNAL_REPORT needs four bytes: the header, the subsystem type and the state.
            If bteReturn.Length < 4 Then Return False

            ' Byte 2 must echo the requested type, so a report for another subsystem gives False
            ' even though bteReturn still holds it.
            If bteReturn(0) = CByte(CmdClass.BARRIER_OPERATOR) And
                    bteReturn(1) = Zensys.ZWave.Xml.BarrierOperator.BARRIER_OPERATOR_SIGNAL_REPORT And
                    bteReturn(2) = Subsystem_Type Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            LogError("Exception sending or processing BARRIER_SIGNAL_GET for " & Util.DeviceName(Node) & ":=" & ex.Message, Nothing, "")
            ' Clears the reply on an exception, so callers never receive a partly processed
            ' buffer.
            bteReturn = Nothing
            Return False
        End Try

    End Function

    '********** BARRIER_OPERATOR_SIGNAL_REPORT (0x08)************************************
    Friend Function Handle_BARRIER_OPERATOR_SIGNAL_REPORT(
            ByVal Node As clsZWaveDevice,
            ByVal bteIN() As Byte,
            ByRef Subsystem_State As ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_STATE
        ) As Boolean

        ' Node is used only to name the device in the error log; the state comes entirely from
        ' bteIN.
        Try
            If bteIN Is Nothing Then Return False
            If bteIN.Length < 4 Then Return False
            ' The empty Then branch lets a matching header fall through; any other header returns
            ' False.
            If bteIN(0) = CByte(CmdClass.BARRIER_OPERATOR) And
                    bteIN(1) = Zensys.ZWave.Xml.BarrierOperator.BARRIER_OPERATOR_SIGNAL_REPORT Then
            Else
                Return False
            End If
            'bteIN(2) is Subsystem_Type
            'bteIN(3) is Subsystem_State
            Subsystem_State = CType(bteIN(3), ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_STATE)
            ' Subsystem_State is written through ByRef before this check, so a caller sees the
            ' undefined value even when False is returned; the subsystem type in byte 2 is not
            ' examined.
            If (Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.BARRIER_OPERATOR_SUBSYSTEM_STATE), Subsystem_State)) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            LogError(
                "Exception handling BARRIER OPERATOR SIGNAL REPORT for " & Util.DeviceName(Node) _
                & ":=" & ex.Message, Nothing, "")
            Return False
        End Try

    End Function
#End Region 'BARRIER OPERATOR SIGNAL REPORT - CC 0x66

#End Region 'BARRIER OPERATOR SIGNAL - CC 0x66

#Region "BASIC - CC 0x20"

#Region "BASIC_GET"

    '********** BASIC_GET (0x02)************************************
    ''' <summary>
    ''' This function should replace BASIC_GET and be used for both MultiChannel and 
    ''' non-MultiChannel Basic GET commands
    ''' </summary>
    Friend Function BASIC_BASIC_GET(
            ByVal nodeid As Integer,
            ByVal eWait As ZW_ConstantsEnums.eWaitOrNot,
            Optional ByVal SendType As ZW_ConstantsEnums.ZWSecureTrans =
                ZW_ConstantsEnums.ZWSecureTrans.Undefined
            ) As Integer

        Dim bteRet1() As Byte = Nothing 'BASIC_REPORT() 
        Dim bteAr() As Byte

        Try
            ' The frame comes ready-made from FrameGenerator; the instance is fixed at -1, and the
            ' secure mode comes from the optional SendType.
            bteAr = Zensys.ZWave.FrameGenerator.Zw_BasicGetFrame   'Command (BASIC_GET=0x02)
            If Not mvarAPI.MASTER_Send_Data(
                    CByte(nodeid),
                    -1,
                    bteAr,
                    CBool(IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)),
                    CmdClass.BASIC,
                    New Byte() {Zensys.ZWave.Xml.Basic.BASIC_REPORT},
                    bteRet1,
                    False,
                    SendType,
                    ZW_ConstantsEnums.ZWCRC16Trans.Undefined,
                    ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK,
                    False,
                    False
                ) Then Return -1

            ' -1 is the single "no value" result, used for not waiting, a send failure, a short or
            ' foreign reply and exceptions, while valid levels are 0 to 255.
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return -1   'No return information
            If bteRet1 Is Nothing Then Return -1
            If bteRet1.Length < 3 Then Return -1

            ' A reply of at least three bytes with the BASIC_REPORT header yields byte 2 as an
            ' integer; a byte 2 of 0x63 returns 99.
            If bteRet1(0) = CByte(CmdClass.BASIC) And bteRet1(1) = Zensys.ZWave.Xml.Basic.BASIC_REPORT Then
                'bteRet1(2) = Node's reported 'BASIC' value
                Return Convert.ToInt32(bteRet1(2))
            Else
                Return -1 'Not handled
            End If

        Catch ex As Exception
            ' Exceptions are logged as warnings and fall through to the -1 below.
            LogWarning("Z-Wave Get_Basic_Level: " & ex.Message, Nothing, "")
        End Try

        Return -1

    End Function
#End Region 'BASIC_GET
#End Region 'BASIC - CC 0x20

#Region "BASIC_WINDOW_COVERING - CC 0x50"

#Region "BASIC_WINDOW_COVERING_START_LEVEL_CHANGE & BASSIC_WINDOW_COVERING_STOP_LEVEL_CHANGE"

    ''' <summary>
    ''' SINGLECAST or MULTICAST to a GROUP
    ''' </summary>
    Friend Function BASIC_WINDOW_COVERING_BASIC_WINDOW_COVERING_START_LEVEL_CHANGE(
            ByVal DirectionOpen As Boolean,
            ByVal NodeList As List(Of ZW_ConstantsEnums.ZWExecSet)
        ) As Integer

        ' Builds a three-byte frame whose last byte selects the direction: 0 when DirectionOpen is
        ' True and 64 (bit 6 set) when it is False.
        Dim bteAr() As Byte = New Byte(2) {}
        bteAr(0) = CByte(CmdClass.BASIC_WINDOW_COVERING)
        bteAr(1) = Zensys.ZWave.Xml.BasicWindowCovering.BASIC_WINDOW_COVERING_START_LEVEL_CHANGE
        If DirectionOpen Then
            bteAr(2) = CByte(0)
        Else
            bteAr(2) = CByte(64)
        End If

        ' The same frame goes to the entries of NodeList through Send_To_Collection, whose integer
        ' result is returned unchanged; there is no local validation or exception handling.
        Return mvarAPI.gZWave.Send_To_Collection(NodeList, bteAr, False, False)

    End Function

    Friend Function BASIC_WINDOW_COVERING_BASIC_WINDOW_COVERING_STOP_LEVEL_CHANGE(
            ByVal NodeList As List(Of ZW_ConstantsEnums.ZWExecSet)
        ) As Integer

        ' Builds two bytes only, because STOP_LEVEL_CHANGE carries no parameters; it goes to the
        ' same kind of node list as the start command.
        Dim bteAr() As Byte = New Byte(1) {}
        bteAr(0) = CByte(CmdClass.BASIC_WINDOW_COVERING)
        bteAr(1) = Zensys.ZWave.Xml.BasicWindowCovering.BASIC_WINDOW_COVERING_STOP_LEVEL_CHANGE

        Return mvarAPI.gZWave.Send_To_Collection(NodeList, bteAr, False, False)

    End Function
#End Region 'BASIC_WINDOW_COVERING_START_LEVEL_CHANGE & BASSIC_WINDOW_COVERING_STOP_LEVEL_CHANGE

#End Region 'BASIC_WINDOW_COVERING - CC 0x50

#Region "BATTERY - CC 0x80"

#Region "BATTERY_GET"

    '********** BATTERY_GET (0x02)************************************
    Friend Function BATTERY_BATTERY_GET(
            ByRef zd As clsZWaveDevice,
            ByVal eWait As ZW_ConstantsEnums.eWaitOrNot,
        ByVal Priority As Boolean
        ) As Integer

        ' A missing device returns 0 while an invalid node ID returns -1; 0 is also the result
        ' whenever there is no reply to read.
        If zd Is Nothing Then Return 0

        Dim bteReturn() As Byte = Nothing

        If InvalidNode(zd.Node_ID) Then
            LogError(
                "Cannot get battery level for " & Util.DeviceName(zd.dvRef) _
                & " as the node ID cannot be determined.", Nothing, "")
            Return -1
        End If

        ' The frame is built outside the Try, so only the send itself is guarded; Priority is
        ' forwarded to the send.
        Dim bteAr() As Byte = Zensys.ZWave.FrameGenerator.Zw_BatteryGetFrame() 'Command (BATTERY_GET=0x02)
        Try
            'Send the BATTERY_GET Frame 
            If Not mvarAPI.MASTER_Send_Data(
                    zd.Node_ID,
                    zd.ZWData.CommandClass_Instance,
                    bteAr,
                    CBool(IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False)),
                    CmdClass.BATTERY,
                    New Byte() {Zensys.ZWave.Xml.Battery.BATTERY_REPORT},
                    bteReturn,
                    False,
                    ZW_ConstantsEnums.ZWSecureTrans.Undefined,
                    ZW_ConstantsEnums.ZWCRC16Trans.Undefined,
                    ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK,
                    Priority,
                    False
                ) Then Return -1
        Catch ex As Exception
            ' An exception during the send clears any reply, so execution continues to the checks
            ' below and ends with 0.
            bteReturn = Nothing
        End Try

        If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return 0   'No return information
        If bteReturn Is Nothing Then Return 0
        ' A five-byte reply that spells "ERROR" in the default encoding is treated as a failure
        ' marker and gives 0.
        If bteReturn.Length = 5 AndAlso System.Text.Encoding.Default.GetString(bteReturn) = "ERROR" Then Return 0
        ' Byte 2 of the reply is returned as the level, from 0 to 255; the header bytes are not
        ' checked.
        Return bteReturn(2)
    End Function

#End Region 'BATTERY_GET

#End Region 'BATTERY - CC 0x80

#Region "CLIMATE_CONTROL_SCHEDULE"

    ''' <summary>
    '''     COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE          (0x46)
    '''     SCHEDULE_CHANGED_REPORT                         (0x05)
    ''' </summary>
    Friend Function CLIMATE_CONTROL_SCHEDULE_SCHEDULE_CHANGED_REPORT_ScheduleDisabled(
                                    ByVal NodeID As Byte,
                                ByRef ReceiveFlags As ReceiveFlags
                                ) As Boolean
        ' Returns False for an invalid node, a failed send, a non-listening node with no root
        ' device, or an exception; True means the report was sent or queued.
        If InvalidNode(NodeID) Then Return False

        ' Builds a three-byte frame of command class, SCHEDULE_CHANGED_REPORT and one bitmask
        ' byte.
        Dim bteAr(2) As Byte
        Dim bteReturn() As Byte = Nothing

        Dim rootDevice As clsZWaveDevice = Nothing
        ' Flags from the received frame decide how the reply is wrapped: CRC16 and security are
        ' mirrored when the incoming frame used them, and otherwise both stay Undefined.
        Dim eCRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim eSecure2 As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16() Then
                eCRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            End If
            If ReceiveFlags.IsSecurity() Then
                eSecure2 = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If
        End If

        Try
            Try
                ' A failed root lookup is swallowed here, because rootDevice is needed only if the
                ' node turns out not to be listening.
                rootDevice = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID) ' Could be adjusted to use ep = -1;
            Catch ex As Exception
                rootDevice = Nothing
            End Try
            bteAr(0) = CByte(CmdClass.CLIMATE_CONTROL_SCHEDULE)
            bteAr(1) = CByte(ScheduleCommand.SCHEDULE_CHANGED_REPORT)
            'whereby bteAr(2) is: "on some set" of ALL CHANGED/EDITED SCHEDULEs after the last GET, with bit(n) represents scheduleID#(n=ScheduleID# 1-255, n:1 to 8, etc.) 
            bteAr(2) = &H0
            ' Listening nodes get the report now with no reply expected; other nodes get it queued
            ' on the root device's wake-up queue.
            If mvarAPI.gZWave.IsListener(NodeID) Then
                If Not mvarAPI.MASTER_Send_Data(
                        NodeID,
                        -1,
                        bteAr,
                        False,
                        CmdClass.CLIMATE_CONTROL_SCHEDULE,
                        Nothing,
                        bteReturn,
                        False,
                        eSecure2,
                        eCRC16,
                        ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK,
                        False,
                        False
                    ) Then
                    LogWarning("Error Sending SCHEDULE_CHANGED_REPORT information to node " & NodeID.ToString & ", Send failed.", Nothing, "")
                    Return False
                End If
            Else
                If rootDevice IsNot Nothing Then
                    ' The queued item holds only bteAr; the CRC16 and security choices made above
                    ' are not stored with it.
                    If rootDevice.ZWRoot.WakeUp_CQ Is Nothing Then rootDevice.ZWRoot.WakeUp_CQ = New Queue
                    Dim q As New clsWakeUp_Queue_Item
                    q.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                    q.send_bytes = bteAr
                    rootDevice.ZWRoot.WakeUp_CQ.Enqueue(q)
                Else
                    ' Without a root device there is nowhere to queue the report, so it is dropped
                    ' and False is returned.
                    LogDebug("Cannot send CLIMATE_CONTROL_SCHEDULE.SCHEDULE_CHANGED_REPORT to node " & NodeID.ToString & " as it is a non-listening node.", Nothing, "")
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            LogDebug("Exception Sending SCHEDULE_CHANGED_REPORT (Node " & NodeID.ToString & "): " & ex.Message, Nothing, "")
            Return False
        End Try
    End Function

    ''' <summary>
    '''     COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE          (0x46)
    '''     SCHEDULE_OVERRIDE_REPORT                        (0x08)
    ''' </summary>
    Friend Function CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_REPORT(
                                    ByVal NodeID As Byte,
                                    ByRef ReceiveFlags As ReceiveFlags
                                ) As Boolean
        If InvalidNode(NodeID) Then Return False

        ' Builds a four-byte frame of command class, command, setback type and setback value,
        ' taken from the schedule device's current value when one is found.
        Dim bteAr(3) As Byte
        Dim bteReturn() As Byte = Nothing

        Dim Device As clsZWaveDevice = Nothing
        Dim rootDevice As clsZWaveDevice = Nothing
        Dim eCRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim eSecure2 As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        If ReceiveFlags IsNot Nothing Then
            If ReceiveFlags.IsCRC16() Then
                eCRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            End If
            If ReceiveFlags.IsSecurity() Then
                eSecure2 = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If
        End If

        Try
            bteAr(0) = CByte(CmdClass.CLIMATE_CONTROL_SCHEDULE)
            ' Command byte 0x08 is written directly, and the same value is the expected reply in
            ' the override GET below.
            bteAr(1) = CByte(&H8)      'SCHEDULE_OVERRIDE_REPORT

            Try
                rootDevice = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID) ' Could be adjusted to use ep = -1;
            Catch ex As Exception
                rootDevice = Nothing
            End Try
            ' The schedule device is looked up only when a root device exists; any failure leaves
            ' Device as Nothing, and the fixed fallback bytes are sent.
            If rootDevice IsNot Nothing Then
                Try
                    Device = mvarAPI.gZWave.Find_Associated_Device_by_ccType(NodeID, CmdClass.CLIMATE_CONTROL_SCHEDULE, -1)
                Catch ex As Exception
                    Device = Nothing
                End Try
            End If

            If Device Is Nothing OrElse Device.HSDV Is Nothing Then
                bteAr(2) = &H3                  '(SB=0x03, an invalid Setback_Type)
                bteAr(3) = &H7E                 '(SV=0x7E, an invalid Set/Back_Values)
            Else
                Dim setbackReport As ZW_ConstantsEnums.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
                ' The HomeSeer device value is converted into a setback type and a signed setback
                ' value, which are packed into bytes 2 and 3.
                setbackReport = Convert_Device_Value_to_Climate_Control_Schedule_Override_Report(Device.HSDV.devValue(hs))

                bteAr(2) = CByte(setbackReport.SBType)
                Try
                    ' A negative value is encoded as an 8-bit two's-complement byte: -2 becomes
                    ' SByte 0xFE, masking with 0x7F leaves 0x7E, and setting bit 7 gives 0xFE
                    ' again.
                    If setbackReport.SetbackValue < 0 Then
                        Dim sb_signed_char As SByte
                        Dim sb_temp As Byte
                        sb_signed_char = CSByte(setbackReport.SetbackValue)
                        sb_temp = CByte(sb_signed_char And CType(&H7F, SByte))
                        sb_temp = sb_temp Or CType(&H80, Byte)
                        bteAr(3) = sb_temp
                    Else
                        bteAr(3) = CByte(setbackReport.SetbackValue)
                    End If
                Catch ex As Exception
                    ' A value outside the byte or signed-byte range makes the conversion throw,
                    ' and the value byte is then sent as 0.
                    bteAr(3) = 0
                End Try
            End If
            ' The listening test comes first here, the reverse of the order in the changed report,
            ' but the outcomes match: queue for non-listening nodes that have a root device, and
            ' send immediately otherwise.
            If Not mvarAPI.gZWave.IsListener(NodeID) Then
                If rootDevice IsNot Nothing Then
                    If rootDevice.ZWRoot.WakeUp_CQ Is Nothing Then rootDevice.ZWRoot.WakeUp_CQ = New Queue
                    Dim q As New clsWakeUp_Queue_Item
                    q.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
                    q.send_bytes = bteAr
                    rootDevice.ZWRoot.WakeUp_CQ.Enqueue(q)
                Else
                    LogDebug("Cannot send CLIMATE_CONTROL_SCHEDULE.SCHEDULE_OVERRIDE_REPORT to node " & NodeID.ToString & " as it is a non-listening node.", Nothing, "")
                    Return False
                End If
            Else
                If Not mvarAPI.MASTER_Send_Data(
                            NodeID,
                            -1,
                            bteAr,
                            False,
                            CmdClass.CLIMATE_CONTROL_SCHEDULE,
                            Nothing,
                            bteReturn,
                            False,
                            eSecure2,
                            eCRC16,
                            ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK,
                            False,
                            False
                            ) Then
                    LogWarning("Error Sending SCHEDULE_OVERRIDE_REPORT information to node " & NodeID.ToString & ", Send failed.", Nothing, "")
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            LogDebug("Exception Sending SCHEDULE_OVERRIDE_REPORT (Node " & NodeID.ToString & "): " & ex.Message, Nothing, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' CLIMATE_CONTROL_SCHEDULE.SCHEDULE_OVERRIDE_GET (CC 0x46)
    ''' </summary>
    ''' <returns>
    ''' The SCHEDULE_OVERRIDE_REPORT frame, or Nothing
    ''' </returns>
    Friend Function CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_GET(
            ByRef zd As clsZWaveDevice,
            ByVal Priority As Boolean,
            Optional ByVal WaitForResponse As Boolean = True
        ) As Byte()

        ' Returns the raw reply frame, header included, for the caller to decode, or Nothing on
        ' any failure.
        Dim bteAr() As Byte
        Dim bteReturn() As Byte = Nothing
        Dim sErr As String = ""
        ' A missing device or an invalid node returns Nothing without any log entry.
        If zd Is Nothing Then Return Nothing
        If InvalidNode(zd.Node_ID) Then Return Nothing

        bteAr = Zensys.ZWave.FrameGenerator.Zw_ScheduleOverrideGetFrame  'GET
        Try
            ' The instance is fixed at -1, WaitForResponse goes straight through as the wait flag,
            ' and the expected reply command is 0x08, matching the override report built above.
            If Not mvarAPI.MASTER_Send_Data(
                                zd.Node_ID,
                                -1,
                                bteAr,
                                WaitForResponse,
                                CmdClass.CLIMATE_CONTROL_SCHEDULE,
                                New Byte() {&H8},
                                bteReturn,
                                False,
                                ZW_ConstantsEnums.ZWSecureTrans.Undefined,
                                ZW_ConstantsEnums.ZWCRC16Trans.Undefined,
                                ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK,
                                Priority,
                                False
                            ) Then Return Nothing
            If bteReturn Is Nothing Then Return Nothing
            ' The reply is decoded as text only to detect the "ERROR" marker; that case returns
            ' Nothing without the warning below.
            sErr = System.Text.Encoding.Default.GetString(bteReturn)
            If sErr = "ERROR" Then Return Nothing
        Catch ex As Exception
        End Try
        ' Exceptions are swallowed silently, so whatever bteReturn holds afterwards decides
        ' between the warning with Nothing and returning the frame.
        If bteReturn Is Nothing Then
            LogWarning(
            "No response to Get Climate Control Schedule Override (real) request for " _
            & Util.DeviceName(zd), Nothing, "")
            Return Nothing
        Else
            Return bteReturn
        End If
    End Function

#End Region '    COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE          

#End Region ' Command Class Support Code 

End Class 'ZWApplication
End Namespace 'HSPI_ZWave
