' Sends a payload to a Z-Wave node under the normal-key secure scheme. It asks the node for a
' nonce, builds a 16-byte IV from a fresh nonce of ours and the node's nonce, then encrypts the
' payload, tags it with a MAC, wraps it in an encapsulation frame and sends it through the
' controller, blocking until the controller reports a result. Payloads of 21 bytes or more are
' split: the first frame carries the first 21 bytes and asks the receiver for its next nonce, and
' the second-frame routine encrypts and sends the rest under that nonce or a freshly requested
' one. These steps share the Nonces store, the sequence counter, CTRL_Node and the controller
' response table read through Response(NS).
Imports System.IO.Ports
Imports Scheduler
Imports HomeSeerAPI
Imports System.Threading
Imports System.Threading.Thread
Imports Newtonsoft.Json
Imports Zensys.ZWave
Imports System.Dynamic

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

#Region "Master_to_Slave_communication_over_MultiChannel_End_Point"
#Region "Slave Nodes that require/request for Security keys (normal or s2)"


#Region "Send Secure Data (normal keys)"



    ''' <summary>
    ''' Returns the controller's send status. Every early failure returns TRANSMIT_COMPLETE_FAIL or
    ''' RESPONSE_ERROR instead of throwing, and the outer Catch maps any exception to
    ''' TRANSMIT_COMPLETE_FAIL. META picks FUNC_ID_ZW_SEND_DATA_META over FUNC_ID_ZW_SEND_DATA for
    ''' every frame sent, the second frame included.
    ''' </summary>
    Friend Function ZW_SendDataSecure(ByVal nodeId As Byte, ByVal data() As Byte, ByVal dataLength As Byte, ByVal META As Boolean) As ZW_ControllerConst.SEND_DATA_Status
        Try
            ' Init_ZWSecurity is tried if either flag is unset, and the checks after it decide
            ' whether it worked. Exceptions here are swallowed. If Nonces is still missing after
            ' that, the next Try throws and the call ends as TRANSMIT_COMPLETE_FAIL.
            If Not bSecurityDone Then Init_ZWSecurity()
            If Nonces Is Nothing Then Init_ZWSecurity()
            If Not bSecurityDone Then
                Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
            End If
            If Nonces Is Nothing Then
                Return ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
            End If
        Catch exR As Exception
        End Try

        Dim tempIN() As Byte
        Dim tempByteArrPart2() As Byte
        Dim senddata() As Byte
        Dim tempMAC() As Byte
        Dim Result As ZW_ControllerConst.SEND_DATA_Status
        Dim Item As Response_Frame_Object = Nothing
        Dim tempByteArrPart1() As Byte
        Dim SecurityData As New Classes_Other_Security.ZWaveSecurityAuthData
        Dim SecurityResult As Boolean
        Try
            LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure: START", Nothing, "")
            'Code to wait for a previous nonce request to succeed
            Dim NonceWaitWatch As Stopwatch = Nothing
            ' If another nonce exchange with this node is still active, poll every 250 ms for up
            ' to 15 seconds so the two exchanges don't overlap. Still active after that means
            ' TRANSMIT_COMPLETE_FAIL. Because the elapsed check follows the wait, the worst case
            ' is about 15.25 s.
            If (Nonces.NodeNonceActivity(nodeId)) Then
                NonceWaitWatch = New Stopwatch
                NonceWaitWatch.Start()
                Do
                    DoWait(250) ' Every quarter second, check for a nonce answer from the nodeId
                    If Not (Nonces.NodeNonceActivity(nodeId)) Then
                        Exit Do
                    End If
                    If Not (NonceWaitWatch.ElapsedMilliseconds < 15000) Then
                        Exit Do
                    End If
                Loop
                If (Nonces.NodeNonceActivity(nodeId) = True) Then
                    'Running for over 15000 milliseconds; no nonce answer has been received
                    LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning FAILURE for node " & nodeId.ToString, Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                End If
            End If

            Dim tempReceivedNonceId As Byte = 0
            Dim tempReceivedNonce() As Byte = Nothing

            LogDebugSecure("(N" & nodeId.ToString & ")Requesting Nonce from node " & nodeId.ToString, Nothing, "")
            ' Blocks until the node answers the nonce request or the wait state gives up. False
            ' means the request wasn't delivered or no reply came.
            SecurityResult = ZW_SecurityNonceGet(nodeId, data, dataLength)
            If SecurityResult = False Then
                LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request Returned FALSE for node " & nodeId.ToString, Nothing, "")
                Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
            End If

            tempReceivedNonceId = Nonces.RetrieveTheirNonce(nodeId, tempReceivedNonce)
            ' A usable nonce has a non-zero index and exactly 8 bytes. Anything else triggers one
            ' repeat request, and a second miss fails the send.
            If tempReceivedNonceId = 0 OrElse tempReceivedNonce Is Nothing OrElse tempReceivedNonce.Length <> 8 Then
                LogDebugSecure("(N" & nodeId.ToString & ")SECOND ATTEMPT: Requesting Nonce from node " & nodeId.ToString, Nothing, "")
                SecurityResult = ZW_SecurityNonceGet(nodeId, data, dataLength)
                If SecurityResult = False Then
                    LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request (2nd Attempt) Returned FALSE for node " & nodeId.ToString, Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                End If
                tempReceivedNonceId = Nonces.RetrieveTheirNonce(nodeId, tempReceivedNonce)
                If tempReceivedNonceId = 0 OrElse tempReceivedNonce Is Nothing OrElse tempReceivedNonce.Length <> 8 Then
                    LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request (2nd Attempt) Returned EMPTY NONCE for node " & nodeId.ToString, Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                End If
            End If

            LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure: Receiver's Nonce Index=" & tempReceivedNonceId.ToString, Nothing, "")

            Try
                ' The IV holds our 8 bytes at 0–7 and the receiver's 8 bytes at 8–15. A failed
                ' copy is ignored, leaving those IV bytes as they were.
                Array.Copy(tempReceivedNonce, 0, SecurityData.IV, 8, 8)
            Catch ex As Exception
            End Try

            ' A new nonce of ours is made for each frame. It goes into the IV and is also handed
            ' to the frame builder, which copies it into the frame unencrypted.
            tempIN = Nonces.CreateOurNonce(nodeId)
            Try
                Array.Copy(tempIN, 0, SecurityData.IV, 0, 8)
            Catch ex As Exception
            End Try
            ' =================================
            tempByteArrPart1 = New Byte() {0}
            Dim Send2Frames As Boolean = False
            ' Split case, 21 or more data bytes. The first plaintext is 22 bytes: a sequence byte
            ' (&H10 plus the counter) followed by data(0..20). The leftover stays unencrypted in
            ' tempByteArrPart1 behind the header &H20 plus the same counter, to be encrypted later
            ' under the second frame's IV. Example: 30 data bytes give a 22-byte first plaintext
            ' and a 10-byte second part (header plus data(21..29)).
            If data.Length >= 21 Then
                Dim tempArr(0 To 21) As Byte
                ' #1 Add Sequence Byte
                Dim tempSEQ As Integer = GetSequenceCounter()
                tempArr(0) = Convert.ToByte(&H10 + tempSEQ)
                ' # 2 Add Data bytes
                For k As Integer = 1 To 21
                    tempArr(k) = data(k - 1)
                Next
                ' #3 Encrypt payload
                tempByteArrPart2 = EncryptPayload(tempArr, tempArr.Length, SecurityData.IV)
                ' dataLength now describes the first encrypted frame (22 bytes), and it is the
                ' length fed into the MAC data below.
                dataLength = tempArr.Length
                ' An upper bound of data.Length - 21 gives data.Length - 20 elements: one header
                ' byte plus every byte from index 21 on. With exactly 21 data bytes the array
                ' holds only the header.
                ReDim tempByteArrPart1(data.Length - 21)

                ' #5 Set Sequence to incorporate 2nd frame
                tempByteArrPart1(0) = Convert.ToByte(&H20 + tempSEQ)
                For k As Integer = 21 To data.Length - 1
                    tempByteArrPart1(k - 21 + 1) = data(k)
                Next

                Send2Frames = True
                LogDebugSecure("ZW_SendDataSecure: Sending to Node " & nodeId.ToString & " is being sent in TWO frames.", Nothing, "")
            Else
                ' Single-frame case. A zero sequence byte is prepended and dataLength + 1 bytes
                ' are encrypted; dataLength is then raised to match for the MAC. Example: 5 data
                ' bytes with dataLength 5 encrypt a 6-byte plaintext and report length 6.
                Dim tempByteArr(0 To data.Length) As Byte
                tempByteArr(0) = 0
                data.CopyTo(tempByteArr, 1)
                tempByteArrPart2 = EncryptPayload(tempByteArr, dataLength + 1, SecurityData.IV)
                dataLength += 1
            End If
            ' Split sends use the nonce-requesting header so the node returns its next nonce in
            ' answer to the first frame. The second frame can then use that nonce without a
            ' separate request.
            If Send2Frames = True Then
                SecurityData.SH = Get_Security_Header(SecurityHeaderType.Message_with_NReq)
            Else
                SecurityData.SH = Get_Security_Header(SecurityHeaderType.Message)
            End If

            ' #4 Add Message Authorization Code 
            SecurityData.SenderNodeId = CTRL_Node
            ' Sender, receiver, header and the encrypted length all go into the authentication
            ' data, so the tag is tied to this controller, this node and this exact ciphertext
            ' length.
            SecurityData.ReceiverNodeId = nodeId
            SecurityData.PayloadLength = dataLength

            LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure: Sender=" & CTRL_Node & ", Receiver=" & nodeId.ToString & ", Length=" & dataLength.ToString, Nothing, "")
            ' The tag is computed from the encrypted bytes plus SecurityData, not from the
            ' plaintext.
            tempMAC = MakeAuthTag(tempByteArrPart2, SecurityData)
            LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure: Authentication Tag=" & DisplayAsBytes(tempMAC), Nothing, "")

            If Send2Frames = True Then
                ' The split variant of the frame builder pairs with the nonce-requesting header
                ' chosen above. Both variants receive our 8-byte nonce, the ciphertext, the
                ' receiver's nonce index and the tag.
                senddata = ZW_SecurityEncapsulationMessageNonceGetFrame(tempIN, tempByteArrPart2, tempReceivedNonceId, tempMAC)
            Else
                senddata = ZW_SecurityEncapsulationMessageFrame(tempIN, tempByteArrPart2, tempReceivedNonceId, tempMAC)
            End If
            LoadKeys()

            temporaryExchangeNodeId = 0

            LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure ENCRYPTED PAYLOAD for node " & nodeId.ToString, Nothing, "")
            Dim NS As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            If Send2Frames = True Then ' ReInitialize the tracking status for THIS PAYLOAD, otherwise a delayed previous nonce can foul things up.
                ' WaitForTheirNonce after a successful send reads this freshly reset state, so
                ' only a nonce sent after this point counts.
                Nonces.WaitForTheirNonce_Reset(nodeId)
            End If
            If META = True Then
                NS = FUNC_ID_ZW_SEND_DATA_META(nodeId, senddata, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, True, True)
            Else
                NS = FUNC_ID_ZW_SEND_DATA(nodeId, senddata, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, True, True)
            End If
            ' WaitForFinish blocks until the controller reports on key NS, and Response(NS) holds
            ' the outcome. A failed wait or a missing result aborts the controller's send and
            ' fails the call.
            Dim tSuccess As Boolean = WaitForFinish(NS, "(N" & nodeId.ToString & ")SendDataSecure-Sending Encrypted Payload", True, False)
            Item = Response(NS)
            If tSuccess = False OrElse Item Is Nothing Then
                LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning FAILURE(g) for node " & nodeId.ToString, Nothing, "")
                FUNC_ID_ZW_SEND_DATA_ABORT()
                Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
            End If
            ' Only a complete, non-aborted TRANSMIT_COMPLETE_OK counts as delivered. A single
            ' frame returns here. A split send picks up the nonce it asked for, or clears both
            ' values so the second-frame routine fetches or requests one itself.
            If Item.Complete = True And Item.Error_Abort = False And Item.StatusReturn.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                If Send2Frames = True Then
                    If Nonces.WaitForTheirNonce(nodeId) = Classes_Other_Security.NonceWaitState.Got_It Then
                        tempReceivedNonceId = Nonces.RetrieveTheirNonce(nodeId, tempReceivedNonce)
                    Else
                        tempReceivedNonceId = 0
                        tempReceivedNonce = Nothing
                    End If
                Else
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                End If
            Else
                ' Abort and not-complete both cancel the controller send and return the reported
                ' status. The listed transmit errors and NOROUTE return their status without
                ' calling abort. Unset becomes TRANSMIT_COMPLETE_FAIL. Any other status calls
                ' abort and is returned.
                If Item.Error_Abort = True Then
                    LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure PAYLOAD Returning ERROR ABORT for node " & nodeId.ToString, Nothing, "")
                    FUNC_ID_ZW_SEND_DATA_ABORT()
                    Return Item.StatusReturn.SEND_DATA_Status
                Else
                    If Item.Complete = False Then
                        LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure PAYLOAD Returning NOT COMPLETE for node " & nodeId.ToString, Nothing, "")
                        FUNC_ID_ZW_SEND_DATA_ABORT()
                        Return Item.StatusReturn.SEND_DATA_Status
                    Else
                        Select Case Item.StatusReturn.SEND_DATA_Status
                            Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NO_ACK, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_ROUTING_NOT_IDLE, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_0_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_1_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_2_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_3_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_4_FAIL, ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                                LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure PAYLOAD Returning " & Item.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                                Return Item.StatusReturn.SEND_DATA_Status
                            Case ZW_ControllerConst.SEND_DATA_Status.Unset
                                Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                            Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE 'Added for Aeotec Siren
                                LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure PAYLOAD Returning " & Item.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                                Return Item.StatusReturn.SEND_DATA_Status
                            Case Else
                                LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure PAYLOAD Returning " & Item.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                                FUNC_ID_ZW_SEND_DATA_ABORT()
                                Return Item.StatusReturn.SEND_DATA_Status
                        End Select
                    End If
                End If
            End If

            'Possible issue with fnct below: This Payload gets held up trying to get the Nonce of the second frame being sent, it should be sent on another thread
            'and let this One return any timeout errors.

            If Send2Frames = True Then

                ' Result starts as Unset, so a second-frame routine that never sets it counts as
                ' failure. Arguments go ByRef: the leftover plaintext tempByteArrPart1 lands in
                ' the callee's tempByteArrPart2 parameter, the caller's tempByteArrPart2 is
                ' overwritten with the second ciphertext, and Item is replaced by the second
                ' frame's response.
                Result = ZW_ControllerConst.SEND_DATA_Status.Unset
                ' An Integer copy is used because the callee's ByRef length parameter is Integer
                ' while dataLength is Byte; the new length is copied back afterwards.
                Dim dataLength_Val As Integer = dataLength
                ZW_SendDataSecure_SecondFrame(nodeId, tempReceivedNonceId, tempReceivedNonce, data, dataLength_Val, Item, tempIN, tempByteArrPart2, tempByteArrPart1, tempMAC, senddata, META, Result)
                dataLength = dataLength_Val
                If Result = ZW_ControllerConst.SEND_DATA_Status.Unset Then
                    LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning FAILURE(h) for node " & nodeId.ToString, Nothing, "")
                    Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                ElseIf Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL Then
                    LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning FAILURE(i) for node " & nodeId.ToString, Nothing, "")
                    Return Result
                End If

            End If

            ' For split sends that get past the two checks above, the status returned is read from
            ' Item, which now holds the second frame's response, not from Result.
            If Not (Item Is Nothing) Then
                LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning " & Item.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                Return Item.StatusReturn.SEND_DATA_Status
            End If
            LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Returning FAILURE(j) for node " & nodeId.ToString, Nothing, "")
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL

        Catch ex As Exception
            ' Any exception, including from array work outside the inner Try blocks, is logged to
            ' both the error and the secure-debug logs and ends as TRANSMIT_COMPLETE_FAIL.
            LogError("Exception while sending secure Z-Wave message (" & Util.Erl().ToString & "): " & ex.Message, Nothing, "")
            LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure: EXCEPTION: (" & Util.Erl().ToString & "): " & ex.Message, Nothing, "")
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End Try
    End Function
    ''' <summary>
    ''' Encrypts and sends the leftover part of a split payload as one ordinary frame and reports
    ''' through the ByRef Result instead of a return value. The names differ from the caller's:
    ''' tempByteArrPart2 here is the unencrypted leftover (header byte plus remaining data), and
    ''' tempEncPayload receives its ciphertext.
    ''' </summary>
    Private Sub ZW_SendDataSecure_SecondFrame(ByRef nodeId As Byte, ByRef receiversNonceIndex As Byte, ByRef receiversNonce() As Byte, ByRef Data() As Byte, ByRef dataLength As Integer, ByRef Item As Response_Frame_Object, ByRef tempIN() As Byte, ByRef tempEncPayload() As Byte, ByRef tempByteArrPart2() As Byte, ByRef tempMAC() As Byte, ByRef senddata() As Byte, ByVal META As Boolean, ByRef Result As ZW_ControllerConst.SEND_DATA_Status)
        Dim NS As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim SecurityData As Classes_Other_Security.ZWaveSecurityAuthData
        Dim SecurityResult As Boolean
        Try
            SecurityData = New Classes_Other_Security.ZWaveSecurityAuthData
            ' The nonce collected after the first frame is used when valid. Otherwise the routine
            ' tries the store, then makes up to two explicit requests, as for the first frame.
            If receiversNonceIndex = 0 OrElse receiversNonce Is Nothing OrElse receiversNonce.Length <> 8 Then
                receiversNonceIndex = Nonces.RetrieveTheirNonce(nodeId, receiversNonce)
            End If
            If receiversNonceIndex = 0 OrElse receiversNonce Is Nothing OrElse receiversNonce.Length <> 8 Then
                LogDebugSecure("(N" & nodeId.ToString & ")Requesting Nonce from node " & nodeId.ToString, Nothing, "")
                ' ZW_SecurityNonceGet only records Data and dataLength in the request context. The
                ' Integer dataLength is converted to Byte on this call.
                SecurityResult = ZW_SecurityNonceGet(nodeId, Data, dataLength)
                If SecurityResult = False Then
                    LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request Returned FALSE for node " & nodeId.ToString, Nothing, "")
                    Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                    Exit Sub
                End If
                receiversNonceIndex = Nonces.RetrieveTheirNonce(nodeId, receiversNonce)
                If receiversNonceIndex = 0 OrElse receiversNonce Is Nothing OrElse receiversNonce.Length <> 8 Then
                    LogDebugSecure("(N" & nodeId.ToString & ")SECOND ATTEMPT: Requesting Nonce from node " & nodeId.ToString, Nothing, "")
                    SecurityResult = ZW_SecurityNonceGet(nodeId, Data, dataLength)
                    If SecurityResult = False Then
                        LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request (2nd Attempt) Returned FALSE for node " & nodeId.ToString, Nothing, "")
                        Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                        Exit Sub
                    End If
                    receiversNonceIndex = Nonces.RetrieveTheirNonce(nodeId, receiversNonce)
                    If receiversNonceIndex = 0 OrElse receiversNonce Is Nothing OrElse receiversNonce.Length <> 8 Then
                        LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure Nonce Request (2nd Attempt) Returned EMPTY NONCE for node " & nodeId.ToString, Nothing, "")
                        Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                        Exit Sub
                    End If
                End If
            End If
            LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure (Second Frame): Receiver's Nonce Index=" & receiversNonceIndex.ToString, Nothing, "")
            Try
                ' The IV is rebuilt with the receiver's new nonce and a newly created nonce of
                ' ours, so neither half is reused from the first frame.
                Array.Copy(receiversNonce, 0, SecurityData.IV, 8, 8)
            Catch ex As Exception

            End Try

            tempIN = Nonces.CreateOurNonce(nodeId)
            Try
                Array.Copy(tempIN, 0, SecurityData.IV, 0, 8)
            Catch ex As Exception

            End Try
            ' The whole leftover array is encrypted, header byte included, and its length becomes
            ' the MAC length. Convert.ToByte throws above 255, which the Catch turns into
            ' TRANSMIT_COMPLETE_FAIL.
            tempEncPayload = EncryptPayload(tempByteArrPart2, Convert.ToByte(tempByteArrPart2.Length), SecurityData.IV)
            dataLength = Convert.ToByte(tempByteArrPart2.Length)

            ' Plain message header: this is the last frame, so no further nonce is requested.
            SecurityData.SH = Get_Security_Header(SecurityHeaderType.Message)

            ' #4 Add Message Authorization Code 
            SecurityData.SenderNodeId = CTRL_Node
            SecurityData.ReceiverNodeId = nodeId
            SecurityData.PayloadLength = dataLength

            LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure (SECOND FRAME): Sender=" & CTRL_Node & ", Receiver=" & nodeId.ToString & ", Length=" & dataLength.ToString, Nothing, "")
            tempMAC = MakeAuthTag(tempEncPayload, SecurityData)
            LogDebugSecure("ZW_SendDataSecure (SECOND FRAME): Authentication Tag=" & DisplayAsBytes(tempMAC), Nothing, "")

            ' The non-requesting frame layout always applies here, matching the header above.
            senddata = ZW_SecurityEncapsulationMessageFrame(tempIN, tempEncPayload, receiversNonceIndex, tempMAC)
            temporaryExchangeNodeId = 0

            If gDebugLog = True Then LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure (SECOND FRAME): NONCE REQUESTED AND RECEIVED - SENDING ENCRYPTED PAYLOAD to Node " & nodeId.ToString, Nothing, "")
            LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) for node " & nodeId.ToString, Nothing, "")
            If META = True Then
                NS = FUNC_ID_ZW_SEND_DATA_META(nodeId, senddata, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, True, True)
            Else
                NS = FUNC_ID_ZW_SEND_DATA(nodeId, senddata, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, True, True)
            End If
            Dim tSuccess1 As Boolean = WaitForFinish(NS, "(N" & nodeId.ToString & ")SendDataSecure-SECOND FRAME Sending Encrypted Payload", True, False)

            ' Status mapping mirrors the first frame, with two differences: an error abort becomes
            ' TRANSMIT_COMPLETE_FAIL, and not-complete becomes RESPONSE_ERROR, instead of the
            ' reported status.
            Item = Response(NS)
            If Item Is Nothing Then
                LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (SECOND FRAME) Returning FAILURE for node " & nodeId.ToString, Nothing, "")
                FUNC_ID_ZW_SEND_DATA_ABORT()
                Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                Exit Sub
            End If
            If Item.Complete = True And Item.Error_Abort = False And Item.StatusReturn.SEND_DATA_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
            Else
                If Item.Error_Abort = True Then
                    LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) Returning ERROR ABORT for node " & nodeId.ToString, Nothing, "")
                    FUNC_ID_ZW_SEND_DATA_ABORT()
                    Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                    Exit Sub
                Else
                    If Item.Complete = False Then
                        LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) Returning NOT COMPLETE for node " & nodeId.ToString, Nothing, "")
                        FUNC_ID_ZW_SEND_DATA_ABORT()
                        Result = ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                        Exit Sub
                    Else
                        Select Case Item.StatusReturn.SEND_DATA_Status
                            Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NO_ACK, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_ROUTING_NOT_IDLE, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_0_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_1_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_2_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_3_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_4_FAIL, ZW_ControllerConst.SEND_DATA_Status.RESPONSE_ERROR
                                LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) Returning " & Item.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                                Result = Item.StatusReturn.SEND_DATA_Status
                                Exit Sub
                            Case ZW_ControllerConst.SEND_DATA_Status.Unset
                                Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                                Exit Sub
                            Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                                LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) Returning " & Item.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                                Result = Item.StatusReturn.SEND_DATA_Status
                                Exit Sub
                            Case Else
                                LogDebugSecure("(N" & nodeId.ToString & ")SendDataSecure (2nd Frame, PAYLOAD) Returning " & Item.StatusReturn.SEND_DATA_Status.ToString & " for node " & nodeId.ToString, Nothing, "")
                                FUNC_ID_ZW_SEND_DATA_ABORT()
                                Result = Item.StatusReturn.SEND_DATA_Status
                                Exit Sub
                        End Select
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception, including a Convert.ToByte overflow, ends as TRANSMIT_COMPLETE_FAIL.
            LogDebugSecure("(N" & nodeId.ToString & ")ZW_SendDataSecure (SecondFrame) Exception: " & ex.Message, Nothing, "")
            Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the nonce-get frame is sent with TRANSMIT_COMPLETE_OK and the store
    ''' then reports Got_It. The nonce itself is read afterwards by the caller through
    ''' RetrieveTheirNonce.
    ''' </summary>
    Private Function ZW_SecurityNonceGet(ByVal NodeID As Byte, ByVal Data() As Byte, ByVal dataLength As Byte) As Boolean
        Dim Result As ZW_ControllerConst.SEND_DATA_Status
        Dim nonceReport As Byte()
        Try
            ' The node's request context is filled in before sending: the data, the length plus
            ' one, the node and a life counter of 15.
            Nonces.RequestTheirNonce(NodeID).nrqData = Data
            Nonces.RequestTheirNonce(NodeID).nrqLen = dataLength + 1
            Nonces.RequestTheirNonce(NodeID).nrqNodeId = NodeID
            Nonces.RequestTheirNonce(NodeID).nrqLifeLeft = 15
            nonceReport = Zensys.ZWave.FrameGenerator.Zw_SecurityNonceGetFrame()
            If Globals.gDebugLog = True Then
                LogDebugSecure("(N" & NodeID.ToString & ")SendDataSecure Nonce Request for node " & NodeID.ToString, Nothing, "")
            End If

            ' The reset comes before the send, so the wait below reflects only this request and a
            ' reply can't arrive before the state is cleared.
            Nonces.WaitForTheirNonce_Reset(NodeID)

            Result = MASTER_Send_Data_Security(NodeID, nonceReport, False)
            ' A send that doesn't complete OK skips the wait and returns False at once.
            If Result = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                If Nonces.WaitForTheirNonce(NodeID) = Classes_Other_Security.NonceWaitState.Got_It Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            If Globals.gDebugLog = True Then LogDebugSecure("Exception in ZW_SecurityNonceGet for node " & NodeID.ToString & " := " & ex.Message, Nothing, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the encapsulation frame in this order: two fixed command bytes, the bytes passed as
    ''' IV, the ciphertext, the receiver's nonce index and the MAC. Callers pass tempIN, our 8-byte
    ''' nonce, not the 16-byte IV. Example: an 8-byte nonce, 22-byte ciphertext and 8-byte MAC give
    ''' 2 + 8 + 22 + 1 + 8 = 41 bytes.
    ''' </summary>
    Private Function ZW_SecurityEncapsulationMessageFrame(ByVal IV() As Byte, ByVal encryptedPayload() As Byte, ByVal receiversNonceId As Byte, ByVal MAC() As Byte) As Byte()
        Dim byteArrayIndex As Integer = 0
        Dim byteArray() As Byte
        If encryptedPayload IsNot Nothing Then
            ' ReDim takes an upper bound, hence the - 1 on MAC.Length; the array length is 2 + IV
            ' + payload + 1 + MAC.
            ReDim byteArray(0 To (2 + IV.Length + encryptedPayload.Length + 1 + (MAC.Length - 1)))
        Else
            ReDim byteArray(0 To (IV.Length + 1 + (MAC.Length - 1)))
        End If

        byteArray(byteArrayIndex) = CType(&H98, Byte)
        byteArrayIndex += 1
        byteArray(byteArrayIndex) = &H81
        byteArrayIndex += 1

        For i As Integer = 0 To IV.Length - 1
            byteArray(byteArrayIndex) = IV(i)
            byteArrayIndex += 1
        Next

        For i As Integer = 0 To encryptedPayload.Length - 1
            byteArray(byteArrayIndex) = encryptedPayload(i)
            byteArrayIndex += 1
        Next

        ' The nonce index sits between the ciphertext and the MAC, and is the single byte counted
        ' as the "+ 1" in the size above.
        byteArray(byteArrayIndex) = receiversNonceId
        byteArrayIndex += 1

        For i As Integer = 0 To (MAC.Length - 1)
            byteArray(byteArrayIndex) = MAC(i)
            byteArrayIndex += 1
        Next
        Return byteArray
    End Function

#End Region ' Send Encrypted data (normal keys)

#End Region ' Slave Nodes that require/request for Security keys (normal or s2)

#End Region 'Master_to_Slave_communication_over_MultiChannel_End_Point - Send Encapsulation encrypted with Normal Security

End Class
End Namespace
