' Builds and sends Z-Wave command frames to one node or a node list and turns the controller's
' completion state into a status or a Boolean. MASTER_Send_Data is the entry point for single-node
' sends. It validates the node and the leading command-class byte, picks a security level and can
' wrap the payload for a node endpoint. It then calls MASTER_Send_Data_REAL, which transmits the
' frame, waits for the controller to finish and can wait for a matching report. Calls to
' MASTER_Send_Data_REAL are serialized through a busy flag that
' MASTER_Send_Data_REAL_Busy_Check_Wait sets and each caller clears after the call returns.
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.JsonConvert
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

    ''' <summary>
    ''' Prefixes the frame with two fixed header bytes (86 and 1) and appends a CRC-16 computed over
    ''' header plus payload. The caller's variable is replaced by the longer array. Nothing is
    ''' returned and Frame is left unchanged when it is Nothing. An exception that occurs before the
    ''' final ReDim also leaves Frame unchanged.
    ''' </summary>
    Friend Sub CRC16_Encapsulate(ByRef Frame As Byte())

        If (Frame Is Nothing) Then
            Exit Sub
        End If

        Try

            Dim tmp As Int16
            Dim newFrame() As Byte

            ' ReDim takes an upper bound, so this allocates Frame.Length + 2 bytes: for a 3-byte
            ' frame, indexes 0-1 hold the header and 2-4 hold the payload.
            ReDim newFrame(Frame.Length + 1)
            newFrame(0) = 86
            newFrame(1) = 1
            Array.Copy(Frame, 0, newFrame, 2, Frame.Length)

            ' The checksum covers the two header bytes as well as the payload, so the header must
            ' be written before this call.
            tmp = Zensys.Utils.Util.CalcCrc16(New List(Of Byte)(newFrame))

            ' Grows the array by two more bytes, keeping its contents, so a 3-byte frame ends at 7
            ' bytes with the CRC high byte at index 5 and the low byte at index 6.
            ReDim Preserve newFrame(Frame.Length + 2 + 1)
            newFrame(Frame.Length + 2) = CType((tmp And &HFF00) >> 8, Byte)
            newFrame(Frame.Length + 3) = CType(tmp And &HFF, Byte)

            ' Frame is ByRef, so re-dimensioning and copying here is what hands the encapsulated
            ' frame back to the caller.
            ReDim Frame(newFrame.Length - 1)
            Array.Copy(newFrame, Frame, newFrame.Length)

        Catch ex As Exception
            Call Util.LogError("Exception applying CRC16 encapsulation to a frame: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends one frame to every node in NodeList in a single controller request. Returns True only
    ''' when the wait succeeds and the stored response object reports Complete.
    ''' </summary>
    Friend Function MASTER_Send_Multicast(NodeCount As Byte, NodeList As Byte(), Frame As Byte(), _
                                          Optional SendHow As ZW_ControllerConst.transmit_options_values = ZW_ControllerConst.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE, _
                                          Optional Priority As Boolean = False) As Boolean

        Dim SendID As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim RF As Response_Frame_Object = Nothing
        Dim WasLast As Boolean

        SendID = FUNC_ID_ZW_SEND_DATA_MULTI(NodeList, Frame, SendHow, Priority, WasLast)

        ' A failed wait returns False without reading the response table, so a partly filled
        ' response is never treated as success.
        If (WaitForFinish(SendID, "MASTER_Send_Multicast", True, True) = False) Then Return False

        RF = Response(SendID)
        If (RF IsNot Nothing) Then
            Return RF.Complete
        End If

        Return False
    End Function

    ''' <summary>
    ''' Sends one frame to one node and returns the detailed SEND_DATA status. Phase one transmits
    ''' and checks the controller result. Phase two runs only when WaitForResponse is set and
    ''' transmission succeeded, and polls gZWave.GetReportBuf for a report matching Resp_CC and
    ''' MoreMatch. RespFrame is Nothing on entry to each path. It receives the report on success,
    ''' and on the secure and report-wait failures it receives the bytes of the text "ERROR".
    ''' </summary>
    Private Function MASTER_Send_Data_REAL(NodeID As Byte, Frame As Byte(), WaitForResponse As Boolean, Resp_CC As Zensys.ZWave.CommandClasses.Types, MoreMatch As Byte(), ByRef RespFrame As Byte(), META As Boolean, _
                                           Optional SendHow As ZW_ControllerConst.transmit_options_values = ZW_ControllerConst.transmit_options_values.TRANSMIT_NO_OPTIONS, _
                                           Optional Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined, _
                                           Optional CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined, _
                                           Optional Priority As Boolean = False, _
                                           Optional S2FollowUp As Boolean = False) As ZW_ControllerConst.SEND_DATA_Status

        'Handles the secure transmission, status checks, waiting

        Dim SendID As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim RF As Response_Frame_Object = Nothing
        Dim AttemptCount As Integer
        Dim Root_Device As clsZWaveDevice
        Dim DeviceName As String

        ' TRANSMIT_NO_OPTIONS is replaced by NormalTX, so callers cannot send with an empty option
        ' set.
        If (SendHow = transmit_options_values.TRANSMIT_NO_OPTIONS) Then 'Dont allow sending with no options
            SendHow = NormalTX
        End If

        Dim sdr_status_ As ZW_ControllerConst.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.Unset

        If (Frame Is Nothing) Then
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End If

        ' CC1 is the second frame byte; frames shorter than two bytes get &HFE.
        Dim CC1 As Byte
        Try
            If (Frame.Length < 2) Then
                CC1 = &HFE
            Else
                CC1 = Frame(1)
            End If
        Catch ex As Exception
            CC1 = &HFE
        End Try

        ' Indexing an empty array throws here, so an empty frame yields &HFE as its command class
        ' instead of failing the call.
        Dim CC0 As CommandClasses.Types = 0
        Try
            CC0 = Frame(0)
        Catch ex As Exception
            CC0 = &HFE
        End Try

        ' Only frames whose first byte is a member of CommandClasses.Types are sent; anything else
        ' returns RESPONSE_ERROR before any transmission.
        If (Not [Enum].IsDefined(GetType(CommandClasses.Types), CC0)) Then
            Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
        End If

        ' Cleared before any path runs, so a caller never sees a stale report from a previous
        ' call.
        RespFrame = Nothing

        AttemptCount = 0
        Root_Device = Nothing
        DeviceName = " node " & NodeID.ToString & "."

        If (gDeviceDebug = True) Then
            Call Util.LogInfo(gFriendlyName & ": Sending to node " & NodeID.ToString & " (" & Secure.ToString & ") " & "CC=" & CC0.ToString)
        End If

        Try

            Try
                Root_Device = gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
            Catch ex As Exception
                Root_Device = Nothing
            End Try
            If (Root_Device IsNot Nothing) Then
                DeviceName = " " & Util.DeviceName(Root_Device) & "."
            End If

            If (gDebugLog = True) Then
                Call Util.LogDebug(gFriendlyName & ": Attempt " & AttemptCount.ToString & " sending to node " & NodeID.ToString & " (" & Secure.ToString & ")")
            End If

            ' Frame is a ByVal parameter here, so the encapsulation replaces only this method's
            ' local copy; the caller's array keeps its original bytes.
            If CRC16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16 Then
                CRC16_Encapsulate(Frame)
            End If

            ' The secure path gets its transmit status directly from ZW_SendDataSecure, with no
            ' response key or wait loop; any exception from it counts as TRANSMIT_COMPLETE_FAIL.
            If (Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure) Then
                Try
                    sdr_status_ = ZW_SendDataSecure(NodeID, Frame, Frame.Length, META)
                Catch ex As Exception
                    sdr_status_ = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                End Try
                ' On success without WaitForResponse the call ends here. With WaitForResponse and
                ' a valid Resp_CC, control falls through to the report-wait phase below.
                If (sdr_status_ = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK) Then
                    If (WaitForResponse = True And [Enum].IsDefined(GetType(CommandClasses.Types), Resp_CC) = False) Then
                        Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                    End If
                    If (WaitForResponse = False) Then
                        Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                    End If
                Else
                    ' Marks the failed secure send in RespFrame so callers reading it see an error
                    ' payload instead of Nothing.
                    RespFrame = System.Text.Encoding.Default.GetBytes("ERROR")
                    Return sdr_status_
                End If
            Else

                ' META chooses between two controller send functions; both return a key that
                ' locates the response object filled in as the controller answers.
                If (META = True) Then
                    SendID = FUNC_ID_ZW_SEND_DATA_META(NodeID, Frame, SendHow, Priority, False)
                Else
                    SendID = FUNC_ID_ZW_SEND_DATA(NodeID, Frame, SendHow, Priority, False)
                End If

                ' A key whose FuncID is not a defined FUNC value, or whose SendID is below 1,
                ' means the request was not queued, so RESPONSE_ERROR is returned without waiting.
                If [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), SendID.FuncID) = False Then
                    If (gDebugLog = True) Then
                        Call Util.LogDebug(gFriendlyName & ": MSDR Return-FUNC: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: FUNC is INVALID")
                    End If
                    Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                End If


                If (SendID.SendID < 1) Then
                    If (gDebugLog = True) Then
                        Call Util.LogDebug(gFriendlyName & ": MSDR Return-SID: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: SendID is INVALID")
                    End If
                    Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                End If

                Try

                    ' When the wait fails but a response object exists, its partial state is still
                    ' examined below, so an abort or failure status recorded by the controller is
                    ' reported precisely. If an exception leaves RF as Nothing, the next access
                    ' throws and the outer handler returns TRANSMIT_COMPLETE_FAIL.
                    If (WaitForFinish(SendID, "MASTER_Send_Data_REAL") = False) Then
                        RF = Response(SendID)
                        If (RF Is Nothing) Then
                            If (gDebugLog = True Or gDeviceDebug = True) Then
                                Call Util.LogDebug(gFriendlyName & ": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: WaitForFinish")
                            End If
                            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                        End If
                    Else 'SUCCESS
                        RF = Response(SendID)
                        If (RF Is Nothing) Then
                            If (gDebugLog = True Or gDeviceDebug = True) Then
                                Call Util.LogDebug(gFriendlyName & ": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: WaitForFinish Return NOTHING")
                            End If
                            Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                        End If
                    End If

                Catch ex As Exception
                    'Assume no response frame
                End Try

                ' Success requires all three: the exchange completed, it was not aborted, and the
                ' controller reported TRANSMIT_COMPLETE_OK. Only then can the report-wait phase
                ' run.
                If (RF.Complete = True And RF.Error_Abort = False) And RF.StatusReturn.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                    If (WaitForResponse = False) Then
                        If (gDebugLog = True Or gDeviceDebug = True) Then
                            Call Util.LogDebug(gFriendlyName & ": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", Status: " & RF.StatusReturn.SEND_DATA_Status.ToString)
                        End If
                        Return RF.StatusReturn.SEND_DATA_Status
                    End If
                Else
                    ' Error_Abort is checked before Complete, so an aborted exchange reports
                    ' TRANSMIT_COMPLETE_FAIL even if it was also marked complete.
                    If (RF.Error_Abort = True) Then
                        'ABORT completely
                        If (gDebugLog = True Or gDeviceDebug = True) Then
                            Call Util.LogDebug(gFriendlyName & ": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: Error_Abort")
                        End If
                        Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                    Else
                        If (RF.Complete = False) Then
                            'Fail as we never received SEND DATA response
                            If (gDebugLog = True Or gDeviceDebug = True) Then
                                Call Util.LogDebug(gFriendlyName & ": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: Not Complete")
                            End If
                            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                        Else
                            'Send Data has finished, but its not TRANSMIT_COMPLETE_OK
                            Select Case RF.StatusReturn.SEND_DATA_Status
                                ' Known delivery failures are passed back unchanged so callers can
                                ' tell, for example, a missing acknowledgement from a routing
                                ' failure.
                                Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NO_ACK, _
                                     ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL, _
                                     ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_ROUTING_NOT_IDLE, _
                                     ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_0_FAIL, _
                                     ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_1_FAIL, _
                                     ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_2_FAIL, _
                                     ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_3_FAIL, _
                                     ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_4_FAIL, _
                                     ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                                    Return RF.StatusReturn.SEND_DATA_Status
                                Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                                ' For any other status the pending transmission is aborted on the
                                ' controller before the status is returned.
                                Case Else
                                    Call FUNC_ID_ZW_SEND_DATA_ABORT()
                                    Return RF.StatusReturn.SEND_DATA_Status
                            End Select
                        End If
                    End If

                End If

                ' Reached only after a confirmed transmission with WaitForResponse set, so a
                ' Resp_CC outside CommandClasses.Types cannot be matched and ends the call with
                ' RESPONSE_ERROR.
                If (WaitForResponse = True And [Enum].IsDefined(GetType(CommandClasses.Types), Resp_CC) = False) Then
                    If (gDebugLog = True Or gDeviceDebug = True) Then
                        Call Util.LogDebug(gFriendlyName & ": MSDR Return: Node=" & NodeID.ToString & ", Meta=" & META.ToString & ", FAIL: Wait w/Bad Resp CC")
                    End If
                    Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                End If

            End If

        Catch ex As Exception
            ' Util.Erl supplies a location number for the log; the caller only sees
            ' TRANSMIT_COMPLETE_FAIL.
            Call Util.LogError(gFriendlyName & ": Exception " _
                & "(" & Util.Erl().ToString & ") sending data to node " & NodeID.ToString & " : " & ex.Message & " Trace: " & ex.StackTrace)
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End Try

        Try


            ' Report-wait phase: GetReportBuf is asked for a report from NodeID matching Resp_CC
            ' and MoreMatch. The fourth argument is passed as True only in the security-related
            ' cases below.
            If (Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure) Then

                If (gDebugLog = True) Then
                    Call Util.LogDebug(gFriendlyName & ": ++++++++++++++++++++++++++++++++")
                    Call Util.LogDebug(gFriendlyName & ":    Sent SECURE message (and now waiting for response) to node " & NodeID.ToString & ", Class=" & CC0.ToString & ", Data=" & [Debug_Frame](Frame))
                    Call Util.LogDebug(gFriendlyName & ": ++++++++++++++++++++++++++++++++")
                End If

                ' A frame whose own command class is COMMAND_CLASS_SECURITY waits on Resp_CC with
                ' the extra True flag.
                If (CC0 = CommandClasses.Types.COMMAND_CLASS_SECURITY) Then
                    RespFrame = gZWave.GetReportBuf(NodeID, Resp_CC, MoreMatch, True)
                Else
                    ' When Resp_CC is COMMAND_CLASS_SECURITY but the sent frame's class is not,
                    ' the wait matches on the sent frame's own class (CC0) with the True flag
                    ' instead.
                    If (Resp_CC = CommandClasses.Types.COMMAND_CLASS_SECURITY And CC0 <> CommandClasses.Types.COMMAND_CLASS_SECURITY) Then
                        'This is a copy paste error where the wrong command class may be passed into resp_cc, lets correct for this
                        Call Util.LogDebug(gFriendlyName & ": CORRECTION TO FUNC_ID ISSUED!")
                        RespFrame = gZWave.GetReportBuf(NodeID, CC0, MoreMatch, True)
                    Else
                        RespFrame = gZWave.GetReportBuf(NodeID, Resp_CC, MoreMatch)
                    End If
                End If

                ' Any non-Nothing report counts as TRANSMIT_COMPLETE_OK; content checks beyond
                ' Resp_CC and MoreMatch are left to the caller.
                If (RespFrame IsNot Nothing) Then
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                Else
                    RespFrame = System.Text.Encoding.Default.GetBytes("ERROR")
                    Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                End If

            Else

                ' Unsecured sends use the same rule: a COMMAND_CLASS_SECURITY frame waits with the
                ' True flag, every other frame with the plain lookup.
                If (CC0 = CommandClasses.Types.COMMAND_CLASS_SECURITY) Then
                    RespFrame = gZWave.GetReportBuf(NodeID, Resp_CC, MoreMatch, True)

                Else
                    RespFrame = gZWave.GetReportBuf(NodeID, Resp_CC, MoreMatch)
                End If

                If (RespFrame IsNot Nothing) Then
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                Else
                    RespFrame = System.Text.Encoding.Default.GetBytes("ERROR")
                    Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                End If

            End If

        Catch ex As ThreadAbortException
            ' A thread abort ends the send with a failure status and no log entry.
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        Catch ex As Exception
            Call Util.LogError(gFriendlyName & ": Sending Z-Wave data (A-" & Util.Erl().ToString & "): " & ex.Message)
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End Try

    End Function

    Public Function BuidS2Frame(Frame() As Byte, NodeID As Byte, extensions_to_add As ZWave.BasicApplication.Security.Extensions, S2FollowUp As Boolean) As Byte()

    End Function

    ''' <summary>
    ''' Acquires the send gate by spinning: under the lock it tests the busy flag and sets it only
    ''' if it is clear, otherwise it sleeps 10 ms and retries. It never times out, so each caller
    ''' must clear MASTER_Send_Data_REAL_Busy after its MASTER_Send_Data_REAL call, or later senders
    ''' wait forever.
    ''' </summary>
    Private Sub MASTER_Send_Data_REAL_Busy_Check_Wait()
        Do
            SyncLock MASTER_Send_Data_REAL_Busy_Lock
                If (MASTER_Send_Data_REAL_Busy = False) Then
                    'Not busy
                    MASTER_Send_Data_REAL_Busy = True
                    Exit Sub
                End If
            End SyncLock
            'While busy
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Shared, so the test-and-set in MASTER_Send_Data_REAL_Busy_Check_Wait is serialized across
    ''' all ZWaveAPI instances.
    ''' </summary>
    Private Shared ReadOnly MASTER_Send_Data_REAL_Busy_Lock As New Object
    ''' <summary>
    ''' Public single-node send returning True only on confirmed success. With META False and
    ''' Endpoint_Instance above 0 the payload is wrapped for that endpoint. Multi-channel
    ''' encapsulation is used when the node supports it, otherwise multi-instance. With
    ''' WaitForResponse set, the wrapped report is unwrapped into RespFrame and checked against the
    ''' caller's Resp_CC and MoreMatch.
    ''' </summary>
    Friend Function MASTER_Send_Data(NodeID As Byte, Endpoint_Instance As Integer, Frame As Byte(), WaitForResponse As Boolean, Optional Resp_CC As Zensys.ZWave.CommandClasses.Types = Nothing, Optional MoreMatch As Byte() = Nothing, Optional ByRef RespFrame As Byte() = Nothing, Optional META As Boolean = False, _
                                     Optional Secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined, _
                                     Optional CRC16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined, _
                                     Optional SendHow As ZW_ControllerConst.transmit_options_values = ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, _
                                     Optional Priority As Boolean = False, _
                                     Optional S2FollowUp As Boolean = False) As Boolean
        Try

            ' Also done inside MASTER_Send_Data_REAL, but here it takes effect before SendHow is
            ' passed down.
            If (SendHow = transmit_options_values.TRANSMIT_NO_OPTIONS) Then 'Dont allow sending with no options
                SendHow = NormalTX
            End If

            ' Node 255 skips ValidNode here and also skips the security lookups below; every other
            ' node must pass ValidNode or the call returns False.
            If NodeID <> 255 Then
                If (ZWave_Utils.ValidNode(NodeID) = False) Then
                    Return False
                End If
            End If

            Dim multi_channel_support As Boolean = False

            ' Same first- and second-byte extraction as in MASTER_Send_Data_REAL; a Nothing or
            ' empty Frame throws inside these Try blocks and falls back to &HFE.
            Dim CC1 As Byte
            Try
                If (Frame.Length < 2) Then
                    CC1 = &HFE
                Else
                    CC1 = Frame(1)
                End If
            Catch ex As Exception
                CC1 = &HFE
            End Try

            Dim CC0 As CommandClasses.Types = 0
            Try
                CC0 = Frame(0)
            Catch ex As Exception
                CC0 = &HFE
            End Try

            If (Not [Enum].IsDefined(GetType(CommandClasses.Types), CC0)) Then
                Return False
            End If


            Dim Result As ZW_ControllerConst.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.Unset

            Dim Root_Device As clsZWaveDevice = Nothing
            ' Multi-channel support is decided only for endpoint sends. A cached Unknown state
            ' triggers a query through gZWave.Get_Channel_Supported; a cached Channel state means
            ' True; any other cached state means False.
            If (META = False) AndAlso (Endpoint_Instance > 0) Then

                If (MyNetwork().Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Unknown) Then
                    multi_channel_support = gZWave.Get_Channel_Supported(NodeID)
                Else
                    If (MyNetwork().Multi_Channel(NodeID) = ZW_ConstantsEnums.Multi_Channel_Status.Channel) Then
                        multi_channel_support = True
                    Else
                        multi_channel_support = False
                    End If
                End If

            End If


            ' Sec_Level keeps the caller's original choice so the multi-channel branch can tell
            ' whether security was given explicitly. An Undefined level starts as UnSecured and is
            ' handed to MASTER_Send_Data_Set_Security with the frame's command class and command
            ' bytes.
            Dim Sec_Level As ZW_ConstantsEnums.ZWSecureTrans = Secure
            If (Secure = ZW_ConstantsEnums.ZWSecureTrans.Undefined) Then
                Secure = ZW_ConstantsEnums.ZWSecureTrans.UnSecured
                If (NodeID <> 255) Then
                    MASTER_Send_Data_Set_Security(NodeID, CC1, CC0, Secure)
                End If
            End If

            Dim Frame2() As Byte = Nothing
            Dim RespFrame2() As Byte = Nothing

            If (META = False) AndAlso (Endpoint_Instance > 0) Then
                If (multi_channel_support = True) Then
                    'MultiChannel (Instance)
                    If (Endpoint_Instance < 1) Then
                        Call Util.LogDebug("Multi Channel Command called with an invalid endpoint for node " & NodeID.ToString)
                        Return False
                    End If

                    If (Frame Is Nothing) Then
                        Call Util.LogDebug("Multi Channel Command called with an invalid payload for node " & NodeID.ToString)
                        Return False
                    End If

                    If (Frame.Length < 2) Then
                        Call Util.LogDebug("Multi Channel Command called with an invalid length payload for node " & NodeID.ToString)
                        Return False
                    End If

                    Try

                        ' Multi-channel wrapper of Frame.Length + 4 bytes. For a 3-byte payload P0
                        ' P1 P2 sent to endpoint 2, the frame is &H60, &HD, 1, 2, P0, P1, P2.
                        ReDim Frame2(Frame.Length + 3)
                        Frame2(0) = &H60 'Command class 1
                        Frame2(1) = &HD 'Command 1
                        Frame2(2) = 1 'Source End Point
                        ' Only the low seven bits of the endpoint are kept, so 130 becomes 2.
                        Frame2(3) = Convert.ToByte(Endpoint_Instance And &H7F)
                        Array.Copy(Frame, 0, Frame2, 4, Frame.Length)
                        Dim CC As CommandClasses.Types = Frame(0)

                        'Construct the "ok" response frame - for custom match frame
                        Dim more_match As Byte()
                        If MoreMatch Is Nothing Then
                            ReDim more_match(3)
                        Else
                            If MoreMatch.Length < 1 Then
                                ReDim more_match(3)
                            Else
                                ReDim more_match(2 + MoreMatch.Length + 1)
                            End If
                        End If
                        more_match(0) = &HD 'COMMAND_CLASS_MULTI_CHANNEL_V2
                        more_match(1) = Convert.ToByte(Endpoint_Instance) 'SENDER ENDPOINT
                        more_match(2) = &H0 'COMMAND_MULTI_CHANNEL_V2_CMD_ENCAP
                        more_match(3) = Resp_CC
                        If (MoreMatch IsNot Nothing) Then
                            If MoreMatch.Length > 0 Then 'Copy in any other match frames 
                                For x As Integer = 0 To MoreMatch.Length - 1
                                    more_match(4 + x) = MoreMatch(x)
                                Next
                            End If
                        End If
                        ' The caller's Resp_CC and MoreMatch are saved, then MoreMatch becomes the
                        ' single byte &HD. The low-level wait therefore matches a multi-channel
                        ' report, and the caller's values are checked afterwards against the
                        ' unwrapped payload. MoreMatch is ByVal, so the caller's array is
                        ' untouched.
                        Dim RC As CommandClasses.Types = Resp_CC
                        Dim MM = MoreMatch
                        ReDim MoreMatch(0)
                        MoreMatch(0) = &HD 'COMMAND_CLASS_MULTI_CHANNEL_V2

                        'End Response matching frame code

                        If (Sec_Level = ZW_ConstantsEnums.ZWSecureTrans.Undefined) Then
                            ' When the caller gave no security level, security is chosen again
                            ' using COMMAND_CLASS_MULTI_CHANNEL as the class, because the
                            ' encapsulating class is what goes on air.
                            Secure = ZW_ConstantsEnums.ZWSecureTrans.UnSecured
                            If (NodeID <> 255) Then
                                MASTER_Send_Data_Set_Security(NodeID, CC1, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL, Secure) 'Last breadcrumb in the chain is the "Encapsulator"
                            End If
                        End If

                        ' Gate, send and release must stay in this order; skipping the release
                        ' blocks every later send in MASTER_Send_Data_REAL_Busy_Check_Wait.
                        MASTER_Send_Data_REAL_Busy_Check_Wait()
                        Result = MASTER_Send_Data_REAL(NodeID, Frame2, WaitForResponse, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL, MoreMatch, RespFrame2, META, SendHow, Secure, CRC16, Priority, S2FollowUp)
                        MASTER_Send_Data_REAL_Busy = False

                        'MASTER_Send_Data_Real gets a return frame and we report back 
                        If (Result <> ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK) Then
                            If (gDebugLog = True Or gDeviceDebug = True) Then
                                Call Util.LogDebug("MSD Return: Node=" & NodeID.ToString & ", FAIL: SS=" & Result.ToString)
                            End If
                            Return False
                        End If

                        'Global result, we report the response back as well
                        RespFrame = RespFrame2

                        ' RespFrame already holds the raw encapsulated report, so callers that did
                        ' not ask to wait, or whose report is too short to unwrap, get it
                        ' unchanged.
                        If (WaitForResponse = False) Then Return True
                        If (RespFrame2 IsNot Nothing) Then
                            ' Reports of six or more bytes are unwrapped by dropping the first
                            ' four bytes: a 9-byte report becomes the 5 bytes at indexes 4 to 8.
                            If (RespFrame2.Length > 5) Then
                                Dim MC_MM = MM
                                ReDim RespFrame(RespFrame2.Length - 5)
                                Array.Copy(RespFrame2, 4, RespFrame, 0, RespFrame.Length)
                                ' The unwrapped report must start with the caller's Resp_CC;
                                ' otherwise False is returned, with RespFrame already holding the
                                ' unwrapped bytes.
                                If RespFrame(0) = RC Then
                                    If (MC_MM IsNot Nothing) Then
                                        If (MC_MM.Length > 0) Then
                                            Dim resp_match(MC_MM.Length - 1) As Byte
                                            ' The caller's match bytes are compared with the bytes
                                            ' right after the class byte. If MoreMatch is longer
                                            ' than the rest of the report, Array.Copy throws and
                                            ' the handler returns False.
                                            Array.Copy(RespFrame, 1, resp_match, 0, MC_MM.Length) ' skip the "check" command
                                            For N As Integer = 0 To resp_match.Length - 1
                                                If (resp_match(N) <> MC_MM(N)) Then
                                                    Return False
                                                End If
                                            Next
                                            Return True
                                        End If
                                    End If
                                    Return True
                                Else
                                    Return False
                                End If
                            Else
                                Return True
                            End If
                        Else
                            Return True
                        End If


                    Catch ex As Exception
                        Return False
                    End Try
                Else
                    'Multi-Instance
                    If (Endpoint_Instance < 1) Then
                        Call Util.LogDebug("Multi Instance Command called with an invalid instance for node " & NodeID.ToString)
                        Return False
                    End If

                    If (Frame Is Nothing) Then
                        Call Util.LogDebug("Multi Instance Command called with an invalid payload for node " & NodeID.ToString)
                        Return False
                    End If

                    If (Frame.Length < 2) Then
                        Call Util.LogDebug("Multi Instance Command called with an invalid length payload for node " & NodeID.ToString)
                        Return False
                    End If

                    Try

                        ' Multi-instance wrapper of Frame.Length + 3 bytes: &H60, &H6, the
                        ' instance number, then the payload. Unlike the multi-channel branch,
                        ' security is not chosen again here.
                        ReDim Frame2(Frame.Length + 2)
                        Frame2(0) = &H60 'Command class 1
                        Frame2(1) = &H6 'Command 1
                        Frame2(2) = Endpoint_Instance 'endpoint number
                        Array.Copy(Frame, 0, Frame2, 3, Frame.Length)

                        Dim RC As Zensys.ZWave.CommandClasses.Types = Resp_CC
                        Dim MM = MoreMatch
                        ' As in the multi-channel branch, the low-level wait matches on the single
                        ' byte &H6, and the caller's Resp_CC and MoreMatch are checked after
                        ' unwrapping.
                        ReDim MoreMatch(0)
                        MoreMatch(0) = &H6
                        MASTER_Send_Data_REAL_Busy_Check_Wait()
                        Result = MASTER_Send_Data_REAL(NodeID, Frame2, WaitForResponse, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL, MoreMatch, RespFrame2, META, SendHow, Secure, CRC16, Priority, S2FollowUp)
                        MASTER_Send_Data_REAL_Busy = False

                        If (Result <> ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK) Then
                            Return False
                        End If

                        ' When WaitForResponse is False, MASTER_Send_Data_REAL leaves RespFrame2
                        ' as Nothing, so the method returns True below without unwrapping.
                        RespFrame = RespFrame2

                        If (RespFrame2 IsNot Nothing) Then
                            ' Reports of six or more bytes are unwrapped by dropping the first
                            ' three bytes: an 8-byte report becomes the 5 bytes at indexes 3 to 7.
                            If RespFrame2.Length > 5 Then
                                Dim MI_MM = MM
                                ReDim RespFrame(RespFrame2.Length - 4)

                                Array.Copy(RespFrame2, 3, RespFrame, 0, RespFrame.Length)
                                ' Besides the class, the instance byte of the raw report must
                                ' equal the requested instance, so a report from another instance
                                ' is rejected.
                                If RespFrame(0) = RC AndAlso RespFrame2(2) = Endpoint_Instance Then 'check the response we received was the same one that we were looking for.
                                    If (MI_MM IsNot Nothing) Then
                                        If (MI_MM.Length > 0) Then

                                            Dim resp_match(MI_MM.Length - 1) As Byte

                                            Array.Copy(RespFrame, 1, resp_match, 0, MI_MM.Length) ' skip the "check" command

                                            For N As Integer = 0 To resp_match.Length - 1
                                                If (resp_match(N) <> MI_MM(N)) Then
                                                    Return False
                                                End If
                                            Next

                                            Return True

                                        End If
                                    End If

                                    Return True

                                Else
                                    Return False
                                End If

                            Else
                                Return True
                            End If
                        Else
                            Return True
                        End If


                    Catch ex As Exception
                        Return False
                    End Try

                End If


            Else
                ' Unwrapped sends (META, or endpoint 0) pass the caller's Resp_CC, MoreMatch and
                ' ByRef RespFrame straight through, so the caller's variable receives the report
                ' or the "ERROR" bytes directly.
                MASTER_Send_Data_REAL_Busy_Check_Wait()
                Result = MASTER_Send_Data_REAL(NodeID, Frame, WaitForResponse, Resp_CC, MoreMatch, RespFrame, META, SendHow, Secure, CRC16, Priority, S2FollowUp)
                MASTER_Send_Data_REAL_Busy = False

                If (Result <> ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK) Then
                    Return False
                End If

            End If

            Return True
        Catch ex As Exception
            ' Clears the busy flag for exceptions that reach this handler, so later senders are
            ' not left waiting in MASTER_Send_Data_REAL_Busy_Check_Wait.
            MASTER_Send_Data_REAL_Busy = False
            If (gDebugLog = True) Then
                Call Util.LogDebug(">>>>>>>>> MASTER SEND EXCEPTION <<<<<<<<<< : " & ex.Message)
            End If
            Return False
        End Try

    End Function

End Class
End Namespace
