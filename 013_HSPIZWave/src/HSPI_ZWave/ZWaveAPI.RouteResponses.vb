' Handles the controller's reply frames for routing and radio commands and records each outcome in
' a pending entry of the shared Response table, keyed by function id and, for commands that finish
' by callback, by a send id too. Each handler builds the key, drops frames for which no entry is
' waiting, and then copies bytes from the frame into the entry's StatusReturn. It then marks the
' entry with Received, Complete or Error_Abort. Single-step commands settle on their Response
' frame. Assign, delete and test-frame sends are two-step: the Response frame only marks Received,
' and the later Request callback decides the final state.
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Xml.Application

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

#Region "Declarations"

#End Region

#Region "Commands Processing"

    ''' <summary>
    ''' Settles a neighbour-count query from its Response frame: a failure code aborts the entry,
    ''' and any other value completes it with the raw byte left in StatusReturn.
    ''' </summary>
    Private Sub RR_ZW_GET_NEIGHBOR_COUNT(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            ' Only FuncID is set on the key, so there is at most one pending entry per function
            ' here, whatever node the query was about.
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_GET_NEIGHBOR_COUNT
            ' An unsolicited or late frame with no waiting entry is logged and ignored, so it
            ' never creates an entry.
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_GET_NEIGHBOR_COUNT " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    ' This command finishes in its Response frame, so a Request frame falls
                    ' through this empty case and leaves the entry as it was.
                    Case ZW_ControllerConst.RR.Request
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_GET_NEIGHBOR_COUNT, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_GET_NEIGHBOR_COUNT Then
                            ' Byte 3 is read as the first byte after the frame header. A frame of
                            ' three bytes or fewer throws here and ends up in the Catch below with
                            ' the entry untouched.
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            ' The failure path sets only Error_Abort and leaves Received false, so
                            ' whatever reads the entry can tell an explicit failure apart from a
                            ' result.
                            If ResponseFrame.StatusReturn.GET_NEIGHBOR_COUNT_Return = ZW_ControllerConst.GET_NEIGHBOR_COUNT_Return.NEIGHBORS_COUNT_FAILED Then
                                ResponseFrame.Error_Abort = True
                            Else
                                ResponseFrame.Received = True
                                ResponseFrame.Complete = True
                            End If
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            ' Every exception, including index errors from short frames, is logged and swallowed,
            ' so one bad frame cannot stop the frames that come after it.
            Util.LogError(gFriendlyName & ": Exception processing ZW_GET_NEIGHBOR_COUNT/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Completes a power-level set from its Response frame and keeps byte 3 as the return value,
    ''' without testing it for failure.
    ''' </summary>
    Private Sub RR_ZW_RF_POWER_LEVEL_SET(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_RF_POWER_LEVEL_SET
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_RF_POWER_LEVEL_SET " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_RF_POWER_LEVEL_SET, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_RF_POWER_LEVEL_SET Then
                            ' The byte is stored without interpretation, so Complete is set even
                            ' if the controller reported a refusal, and any check is left to the
                            ' reader of StatusReturn.
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            ResponseFrame.Received = True
                            ResponseFrame.Complete = True
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_RF_POWER_LEVEL_SET/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Handles the region-set reply. Unlike its neighbours, it has no early missing-entry check and
    ''' no debug log, so a frame with no entry is dropped silently by the IsNot Nothing test.
    ''' </summary>
    Private Sub RR_ZW_RFRegion_SET(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_RFRegion_Set
            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                    Case ZW_ControllerConst.RR.Response
                        If ResponseFrame.FuncID = FUNC.ZW_RFRegion_Set Then
                            ' This reply's return value is taken from byte 4, not byte 3, so a
                            ' frame must hold at least five bytes to complete the entry.
                            ResponseFrame.StatusReturn.Retrn = Frame(4)
                            ResponseFrame.Received = True
                            ResponseFrame.Complete = True
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_RF_POWER_LEVEL_SET/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Completes a power-level query from its Response frame and stores byte 3, the reported level,
    ''' in Retrn for the caller to read.
    ''' </summary>
    Private Sub RR_ZW_RF_POWER_LEVEL_GET(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_RF_POWER_LEVEL_GET
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_RF_POWER_LEVEL_GET " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_RF_POWER_LEVEL_GET, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_RF_POWER_LEVEL_GET Then
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            ResponseFrame.Received = True
                            ResponseFrame.Complete = True
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_RF_POWER_LEVEL_GET/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Tracks a test-frame send through both steps. The Response frame records the return byte and
    ''' marks Received, and the callback Request later records the transmit status and either
    ''' completes or aborts the entry.
    ''' </summary>
    Private Sub RR_ZW_SEND_TEST_FRAME(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim FuncID As Byte = 0
            Dim SendID As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            If Not Frame Is Nothing Then
                ' The null check and this length test decide whether the callback id can be taken
                ' from the frame, and only Request frames carry it.
                If RR = ZW_ControllerConst.RR.Request AndAlso Frame.Length > 2 Then
                    FuncID = Frame(3)
                End If
            End If
            ' Byte 3 of the callback request carries the callback id of the test-frame send. When
            ' that byte is zero, the frame is the immediate response, null or it has 2 bytes or
            ' fewer, the id saved in SendTestFrame_FuncID selects the pending entry instead.
            If FuncID = 0 Then
                FuncID = SendTestFrame_FuncID
            End If
            ' The key here comes from the two-argument ResponseKey helper, so the entry is matched
            ' on both the function and the callback id, and concurrent test sends stay apart.
            SendID = ResponseKey(FUNC.ZW_SEND_TEST_FRAME, FuncID)
            If (Response(SendID) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_SEND_TEST_FRAME " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(SendID)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    ' The callback is the final step: byte 4 holds the transmit status, and
                    ' Received is set again so that an entry whose Response frame was missed still
                    ' shows that a reply came.
                    Case ZW_ControllerConst.RR.Request
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": REQUEST: ZW_SEND_TEST_FRAME, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_SEND_TEST_FRAME Then
                            ResponseFrame.StatusReturn.Status = Frame(4)
                            ResponseFrame.Received = True
                            ' Only TRANSMIT_COMPLETE_OK completes the send. Any other status, a
                            ' timeout for example, sets Error_Abort instead.
                            If ResponseFrame.StatusReturn.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                                ResponseFrame.Complete = True
                            Else
                                ResponseFrame.Error_Abort = True
                            End If
                            Response(SendID) = ResponseFrame
                        End If
                    ' The immediate Response frame sets only Received and never Complete, so the
                    ' entry stays open until the callback Request arrives.
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_SEND_TEST_FRAME, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_SEND_TEST_FRAME Then
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            ResponseFrame.Received = True
                            Response(SendID) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_RF_POWER_LEVEL_GET/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Completes a failed-node check from its Response frame. Byte 3 is stored as the answer, and
    ''' both a yes and a no count as a completed query.
    ''' </summary>
    Private Sub RR_ZW_IS_FAILED_NODE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_IS_FAILED_NODE_ID
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_IS_FAILED_NODE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_IS_FAILED_NODE, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_IS_FAILED_NODE_ID Then
                            ' The byte is the controller's verdict on the node, not a command
                            ' status, so it never sets Error_Abort.
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            ResponseFrame.Received = True
                            ResponseFrame.Complete = True
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_IS_FAILED_NODE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Completes a direct-range check from its Response frame, storing byte 3 as the answer in
    ''' Retrn for the caller to interpret.
    ''' </summary>
    Private Sub RR_ZW_IS_NODE_WITHIN_DIRECT_RANGE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_IS_NODE_WITHIN_DIRECT_RANGE
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_IS_NODE_WITHIN_DIRECT_RANGE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_IS_NODE_WITHIN_DIRECT_RANGE, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_IS_NODE_WITHIN_DIRECT_RANGE Then
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            ResponseFrame.Received = True
                            ResponseFrame.Complete = True
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_IS_NODE_WITHIN_DIRECT_RANGE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

#Region "Routing"
    ''' <summary>
    ''' Settles a neighbour test from its Response frame. Here a negative answer is treated as an
    ''' abort, not as a completed query with a false result.
    ''' </summary>
    Private Sub RR_ZW_ARE_NODES_NEIGHBORS(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_ARE_NODES_NEIGHBOURS
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_ARE_NODES_NEIGHBORS " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_ARE_NODES_NEIGHBORS, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_ARE_NODES_NEIGHBOURS Then
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            ' When the boolean accessor over byte 3 reports false, the entry gets
                            ' Error_Abort and is never marked Received or Complete, so a false
                            ' answer looks the same as a failure to the reader.
                            If ResponseFrame.StatusReturn.ARE_NODES_NEIGHBOURS_Return Then
                                ResponseFrame.Received = True
                                ResponseFrame.Complete = True
                            Else
                                ResponseFrame.Error_Abort = True
                            End If
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_ARE_NODES_NEIGHBORS/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Completes a set-last-working-route request from its Response frame, keeping the two bytes at
    ''' positions 3 and 4 as the result.
    ''' </summary>
    Private Sub RR_ZW_SET_LAST_WORKING_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_SET_LAST_WORKING_ROUTE
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_SET_LAST_WORKING_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_SET_LAST_WORKING_ROUTE, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_SET_LAST_WORKING_ROUTE Then
                            ' Five bytes are the minimum that hold both result bytes. For example,
                            ' a 4-byte frame aborts, and a 5-byte frame copies indices 3 and 4.
                            If Frame.Length < 5 Then
                                ResponseFrame.Error_Abort = True
                            Else
                                Dim SLWR(1) As Byte
                                ' With the length already checked, this copy only fails on
                                ' unexpected input. The failure is swallowed, and the entry still
                                ' completes with the zero-filled 2-byte buffer.
                                Try
                                    Array.Copy(Frame, 3, SLWR, 0, 2)
                                Catch ex As Exception
                                End Try
                                ResponseFrame.StatusReturn.SET_LAST_WORKING_ROUTE_ReturnBytes = SLWR
                                ResponseFrame.Received = True
                                ResponseFrame.Complete = True
                                Response(ResponseKey) = ResponseFrame
                            End If
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_SET_LAST_WORKING_ROUTE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Completes a get-last-working-route request by copying up to seven bytes from byte 3 onward
    ''' into the entry.
    ''' </summary>
    Private Sub RR_ZW_GET_LAST_WORKING_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_GET_LAST_WORKING_ROUTE
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_GET_LAST_WORKING_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_GET_LAST_WORKING_ROUTE, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_GET_LAST_WORKING_ROUTE Then
                            ' The payload length is the frame length minus the three leading
                            ' bytes, capped at seven. For example, a 12-byte frame gives 9, capped
                            ' to 7, which copies indices 3 to 9, and a 6-byte frame copies indices
                            ' 3 to 5.
                            Dim Length As Integer = Frame.Length - 3
                            If Length > 7 Then
                                Length = 7
                            End If
                            ' The array is sized from the capped length, so a frame of exactly
                            ' three bytes gives an empty array and the entry still completes.
                            Dim LWRB(Length - 1) As Byte
                            ' Copy failures are swallowed, so the entry completes with whatever
                            ' the buffer holds, zeros where nothing was copied.
                            Try
                                Array.Copy(Frame, 3, LWRB, 0, Length)
                            Catch ex As Exception
                            End Try
                            ResponseFrame.StatusReturn.GET_LAST_WORKING_ROUTE_ReturnBytes = LWRB
                            ResponseFrame.Received = True
                            ResponseFrame.Complete = True
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_GET_LAST_WORKING_ROUTE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Completes a SUC node id query from its Response frame. Byte 3 is stored as the reported node
    ''' id, and zero is stored like any other value.
    ''' </summary>
    Private Sub RR_ZW_GET_SUC_NODE_ID(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_GET_SUC_NODE_ID
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_GET_SUC_NODE_ID " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_GET_SUC_NODE_ID, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_GET_SUC_NODE_ID Then
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            ResponseFrame.Received = True
                            ResponseFrame.Complete = True
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_GET_SUC_NODE_ID/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tracks an assign-return-route through both steps. The Response frame accepts or rejects the
    ''' request, and the Request callback reports the transmit result, matched by send id.
    ''' </summary>
    Private Sub RR_ZW_ASSIGN_RETURN_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_ASSIGN_RETURN_ROUTE
            ' The Response frame has no send id of its own, so the id saved when the command was
            ' sent is used. The callback gives its id in byte 3.
            If RR = ZW_ControllerConst.RR.Response Then
                ResponseKey.SendID = ASSIGN_RETURN_ROUTE_FuncID
            Else
                ' If the callback frame is too short to have byte 3, SendID keeps its default, and
                ' the lookup below almost certainly finds nothing and drops the frame.
                Try
                    ResponseKey.SendID = Frame(3)
                Catch ex As Exception
                End Try
            End If
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_ASSIGN_RETURN_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    ' The whole callback frame is kept in the entry so the caller can read more
                    ' than the status byte.
                    Case ZW_ControllerConst.RR.Request
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": REQUEST: ZW_ASSIGN_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_ASSIGN_RETURN_ROUTE Then
                            ResponseFrame.Frame = Frame
                            ResponseFrame.StatusReturn.Status = Frame(4)
                            ' TRANSMIT_COMPLETE_OK sets Complete. Any other status sets only
                            ' Received, and the entry gets no Error_Abort from the callback.
                            If ResponseFrame.StatusReturn.ASSIGN_RETURN_ROUTE_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                                ResponseFrame.Complete = True
                            Else
                                ResponseFrame.Received = True
                            End If
                            Response(ResponseKey) = ResponseFrame
                        End If
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_ASSIGN_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_ASSIGN_RETURN_ROUTE Then
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            ' A false return means the controller refused the request. The entry
                            ' is aborted, and no callback is expected to settle it.
                            If ResponseFrame.StatusReturn.ASSIGN_RETURN_ROUTE_Return Then
                                ResponseFrame.Received = True
                            Else
                                ResponseFrame.Error_Abort = True
                            End If
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_ASSIGN_RETURN_ROUTE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same two-step flow and send-id matching as the plain assign-return-route handler,
    ''' but it is keyed by its own function id and its own saved send id.
    ''' </summary>
    Private Sub RR_ZW_ASSIGN_SUC_RETURN_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_ASSIGN_SUC_RETURN_ROUTE
            If RR = ZW_ControllerConst.RR.Response Then
                ResponseKey.SendID = ASSIGN_SUC_RETURN_ROUTE_FuncID
            Else
                Try
                    ResponseKey.SendID = Frame(3)
                Catch ex As Exception
                End Try
            End If
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_ASSIGN_SUC_RETURN_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": REQUEST: ZW_ASSIGN_SUC_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_ASSIGN_SUC_RETURN_ROUTE Then
                            ResponseFrame.Frame = Frame
                            ResponseFrame.StatusReturn.Status = Frame(4)
                            ' The status and return bytes are decoded through the same
                            ' ASSIGN_RETURN_ROUTE accessors as the non-SUC command, so both
                            ' commands read their results the same way.
                            If ResponseFrame.StatusReturn.ASSIGN_RETURN_ROUTE_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                                ResponseFrame.Complete = True
                            Else
                                ResponseFrame.Received = True
                            End If
                            Response(ResponseKey) = ResponseFrame
                        End If
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_ASSIGN_SUC_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_ASSIGN_SUC_RETURN_ROUTE Then
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            If ResponseFrame.StatusReturn.ASSIGN_RETURN_ROUTE_Return Then
                                ResponseFrame.Received = True
                            Else
                                ResponseFrame.Error_Abort = True
                            End If
                            Response(ResponseKey) = ResponseFrame
                        End If
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_ASSIGN_SUC_RETURN_ROUTE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Tracks a delete-return-route through the same two steps as the assign handlers. The Response
    ''' frame marks acceptance or rejection, and the callback Request reports the transmit status
    ''' matched by send id.
    ''' </summary>
    Private Sub RR_ZW_DELETE_RETURN_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            Dim ResponseKey As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ResponseKey.FuncID = FUNC.ZW_DELETE_RETURN_ROUTE
            If RR = ZW_ControllerConst.RR.Response Then
                ResponseKey.SendID = DELETE_RETURN_ROUTE_FuncID
            Else
                Try
                    ResponseKey.SendID = Frame(3)
                Catch ex As Exception
                End Try
            End If
            If (Response(ResponseKey) Is Nothing) Then
                Util.LogDebug(gFriendlyName & ": ZW_DELETE_RETURN_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Return
            End If

            Dim ResponseFrame As Response_Frame_Object = Response(ResponseKey)
            If ResponseFrame IsNot Nothing Then
                Select Case RR
                    Case ZW_ControllerConst.RR.Request
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": REQUEST: ZW_DELETE_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_DELETE_RETURN_ROUTE Then
                            ResponseFrame.Frame = Frame
                            ResponseFrame.StatusReturn.Status = Frame(4)
                            If ResponseFrame.StatusReturn.DELETE_RETURN_ROUTE_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                                ResponseFrame.Complete = True
                            Else
                                ResponseFrame.Received = True
                            End If
                        End If
                        ' This write-back sits outside the FuncID test, so the entry is stored
                        ' again even when its FuncID does not match and none of its fields have
                        ' changed.
                        Response(ResponseKey) = ResponseFrame
                    Case ZW_ControllerConst.RR.Response
                        If gDebugLog Then
                            Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_DELETE_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                        End If
                        If ResponseFrame.FuncID = FUNC.ZW_DELETE_RETURN_ROUTE Then
                            ResponseFrame.StatusReturn.Retrn = Frame(3)
                            If ResponseFrame.StatusReturn.DELETE_RETURN_ROUTE_Return Then
                                ResponseFrame.Received = True
                            Else
                                ResponseFrame.Error_Abort = True
                            End If
                        End If
                        ' As in the Request branch, the entry is written back whether or not its
                        ' FuncID matched, after Received or Error_Abort has been chosen from byte
                        ' 3.
                        Response(ResponseKey) = ResponseFrame
                End Select
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_DELETE_RETURN_ROUTE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

#End Region

End Class
End Namespace
