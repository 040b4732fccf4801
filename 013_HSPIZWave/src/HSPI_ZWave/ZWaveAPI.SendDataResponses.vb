Option Strict Off
Imports Zensys.ZWave.Enums
Imports System.Threading
Imports System.Reflection

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

#Region "NETWORK/NODE/COMM MANAGEMENT related"

#Region "RR Frame Processing - Requests/Responses"

#Region "Controller Management"

#Region "ZW_DELETE_SUC_RETURN_ROUTE"
    ''' <summary>
    ''' Handles both the controller's direct response and its later callback request for deleting
    ''' SUC return routes. Each marks the matching pending entry.
    ''' </summary>
    Private Sub RR_ZW_DELETE_SUC_RETURN_ROUTE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        '/** Remove specified node from SUC return routes
        'This function clears the routing table in the SUC for return routes to the specified node.
        '\ingroup CTRL
        ' * <b>
        ' * 	routine = ZW_DeleteReturnRoute(nodeID,funcID)
        ' * 	returns false if command queue full
        ' *
        ' * <i>
        ' * 	byte funcID				    Register callback function
        ' * 	true on sucessful start of operation
        ' * </i>
        ' * </b>*/

        Try
            Dim rfk As ZW_ConstantsEnums.ZW_Response_Frame_Keys = New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim RFO As Response_Frame_Object
            ' Requests are keyed by function plus the callback ID in Frame(3). Responses are keyed
            ' by the ID stored when the command was sent.
            rfk.FuncID = FUNC.ZW_DELETE_SUC_RETURN_ROUTE
            If RR = ZW_ControllerConst.RR.Response Then
                rfk.SendID = DELETE_SUC_RETURN_ROUTE_FuncID
            Else
                ' If the frame is too short, SendID keeps its prior value. The lookup below then
                ' normally finds nothing and the frame is dropped.
                Try
                    rfk.SendID = Frame(3)
                Catch ex As Exception
                End Try
            End If
            ' Frames with no pending entry are logged and ignored, so an unexpected callback never
            ' creates state.
            If Response(rfk) Is Nothing Then
                LogDebug(gFriendlyName & ": ZW_DELETE_SUC_RETURN_ROUTE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            RFO = Response(rfk)
            If RFO Is Nothing Then Exit Sub
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": REQUEST: ZW_DELETE_SUC_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                End If
                If RFO.FuncID = FUNC.ZW_DELETE_SUC_RETURN_ROUTE Then
                    RFO.Frame = Frame
                    RFO.StatusReturn.Status = Frame(4)
                    ' Only TRANSMIT_COMPLETE_OK ends the operation. Any other status sets just
                    ' Received, so the entry stays pending without Error_Abort.
                    Select Case RFO.StatusReturn.DELETE_RETURN_ROUTE_Status
                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                            RFO.Complete = True
                        Case Else
                            RFO.Received = True
                    End Select
                End If
                Response(rfk) = RFO
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": RESPONSE: ZW_DELETE_SUC_RETURN_ROUTE, Frame=" & Debug_Frame(Frame))
                End If
                If RFO.FuncID = FUNC.ZW_DELETE_SUC_RETURN_ROUTE Then
                    RFO.StatusReturn.Retrn = Frame(3)
                    If RFO.StatusReturn.DELETE_RETURN_ROUTE_Return = False Then
                        RFO.Error_Abort = True
                    Else
                        RFO.Received = True
                    End If
                End If
                Response(rfk) = RFO
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing ZW_DELETE_RETURN_ROUTE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
#End Region

#Region "ZW_Set_SUC_NodeID"
    ''' <summary>
    ''' Handles the response and callback for setting the SUC node ID. A false return or any failed
    ''' status sets Error_Abort.
    ''' </summary>
    Private Sub RR_ZW_SET_SUC_NODEID(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        '/** Set a node id to be a SUC node id. The node id must be
        'in the node list
        '\ingroup CTRL
        ' *	routine = ZW_SetSUCNodeID(nodeID,funcID)
        ' *	returns false if command queue full
        ' *
        ' *<i>
        ' *	byte nodeID				node id to set to be SUC node
        ' *	byte funcID				Register callback function
        ' * 	true on sucessful start of operation
        ' *</i>
        ' *</b>*/


        Try
            Dim rfk As ZW_ConstantsEnums.ZW_Response_Frame_Keys = New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim RFO As Response_Frame_Object
            rfk.FuncID = FUNC.ZW_SET_SUC_NODEID
            If RR = ZW_ControllerConst.RR.Response Then
                rfk.SendID = SetSUCNodeID_FuncID
            Else
                ' Same guard as elsewhere: a frame shorter than four bytes leaves SendID unset
                ' rather than throwing.
                Try
                    rfk.SendID = Frame(3)
                Catch ex As Exception
                End Try
            End If
            RFO = Response(rfk)
            If RFO Is Nothing Then
                LogDebug(gFriendlyName & ": ZW_Set_SUC_NodeID " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RFO Is Nothing Then Exit Sub
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": REQUEST: ZW_Set_SUC_NodeID, Frame=" & Debug_Frame(Frame))
                End If
                ' Both branches require the stored FuncID to match. An entry found under the same
                ' key for another function is left untouched.
                If RFO.FuncID <> FUNC.ZW_SET_SUC_NODEID Then Exit Sub
                RFO.Frame = Frame
                RFO.StatusReturn.Status = Frame(4)
                ' Any status other than SET_SUCCEEDED aborts. Success sets Received and Complete
                ' together because this callback is final.
                If RFO.StatusReturn.SET_SUC_NODEID_Status = ZW_ControllerConst.SET_SUC_NODEID_Status.SET_SUCCEEDED Then
                    RFO.Received = True
                    RFO.Complete = True
                Else
                    ' "The SUC/SIS function was not successfully enabled in the node, maybe because the maximum number of SUC/SIS nodes (32) has been reached."
                    RFO.Error_Abort = True
                End If
                Response(rfk) = RFO
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": RESPONSE: ZW_Set_SUC_NodeID, Frame=" & Debug_Frame(Frame))
                End If
                If RFO.FuncID <> FUNC.ZW_SET_SUC_NODEID Then Exit Sub
                RFO.StatusReturn.Retrn = Frame(3)
                If RFO.StatusReturn.SET_SUC_NODEID_Return Then
                    '' Special case, first return response will create a ZW_SetSUC REQUEST with a new/different callbackID
                    '' response NOT keyed by FuncID/CallBackID but by FuncID since this is 'technically' allowed BY the docs
                    If SetSUCNodeID_Node = CTRL_Node Then
                        RFO.Received = True
                        ' The forced status makes StatusReturn look like a finished callback to
                        ' whoever reads it.
                        RFO.StatusReturn.Status = 5 ' Controller is responding directly to a Set_SUC_Nodeid for its-self, so force complete.
                        RFO.Complete = True
                    Else
                        RFO.Received = True
                    End If
                Else
                    RFO.Error_Abort = True
                End If
                Response(rfk) = RFO
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing ZW_Set_SUC_NodeID/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' A neighbor update reports twice under one callback ID, first STARTED and then DONE or
    ''' FAILED. The entry must stay registered until the second callback.
    ''' </summary>
    Private Sub RR_ZW_REQUEST_NODE_NEIGHBOR_UPDATE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        '/*======================= ZW_REQUEST_NODE_NEIGHBOR_UPDATE ==============
        '**    The controller requests a neighbor update from a node.
        '\ingroup CTRL
        'This function instructs the node to perform a Neighbor Discovery. This includes all 
        'routing slaves and enhanced slaves.
        '\param bNodeID   in   node id for node to start a neighbor update.
        '\param bFuncID   in   The callback function to call to return the result.This callback function will be called with, first when the neighbor update operation is started and then again when it has completed. This is an indication that the node and controller are available again for communication.
        '\return   void
        ' *<b>
        ' * 	routine = ZW_RequestNewNodeInfo(nodeID,funcID)
        ' * 	returns false if command queue full
        ' *
        ' * <i>
        ' * 	byte nodeID				node id to ask for info
        ' * 	byte funcID				Register callback function
        ' * 	true on sucessful start of operation
        ' * </i>
        ' * </b>*/
        Try
            Dim rfk As ZW_ConstantsEnums.ZW_Response_Frame_Keys = New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim RFO As Response_Frame_Object
            rfk.FuncID = FUNC.ZW_REQUEST_NODE_NEIGHBOR_UPDATE
            ' SendID always comes from Frame(3), for responses too. Only request frames update the
            ' entry, and a response is just logged.
            Try
                rfk.SendID = Frame(3)
            Catch ex As Exception
            End Try
            If Response(rfk) Is Nothing Then
                LogDebug(gFriendlyName & ": ZW_REQUEST_NODE_NEIGHBOR_UPDATE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            RFO = Response(rfk)
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": REQUEST: ZW_REQUEST_NODE_NEIGHBOR_UPDATE, Frame=" & Debug_Frame(Frame))
                End If
                If RFO Is Nothing Then Exit Sub
                If RFO.FuncID <> FUNC.ZW_REQUEST_NODE_NEIGHBOR_UPDATE Then Exit Sub
                RFO.Frame = Frame
                ' Received is set for every callback. STARTED leaves the entry pending until a
                ' later DONE or FAILED callback arrives for the same callback ID.
                RFO.Received = True
                RFO.StatusReturn.Status = Frame(4)
                If RFO.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status = ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_DONE Then
                    RFO.Complete = True
                ElseIf RFO.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status = ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_FAILED Then
                    RFO.Error_Abort = True
                ElseIf RFO.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status = ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_STARTED Then
                    RFO.Received = True
                End If

                Response(rfk) = RFO
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": RESPONSE: ZW_REQUEST_NODE_NEIGHBOR_UPDATE, Frame=" & Debug_Frame(Frame))
                End If

            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing ZW_REQUEST_NODE_NEIGHBOR_UPDATE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Request frames are passed to ApplicationCommandHandler, except those with Frame(3) = 8,
    ''' which are dropped here. Responses are only logged.
    ''' </summary>
    Private Sub RR_APPLICATION_COMMAND_HANDLER(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        ''e.g. 'Mini Remote' 
        'Frame(3) 8=Basic SET 0-127; 0 Basic Set=Zero; 254,1 Basic SET minus-128-0
        Try
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": REQUEST: APPLICATION_COMMAND_HANDLER, Frame=" & Debug_Frame(Frame))
                End If
                If Frame(3) <> 8 Then ''Basic Set=>0
                    ApplicationCommandHandler(Frame)
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": RESPONSE: APPLICATION_COMMAND_HANDLER, Frame=" & Debug_Frame(Frame))
                End If
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing APPLICATION_COMMAND_HANDLER/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves all send-data variants. Which selects the function byte used for matching
    ''' and keying, and both request callbacks and direct responses come through here.
    ''' </summary>
    Private Sub RR_ZW_SEND_DATA(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte, ByVal Which As ZW_ControllerConst.SDMetaMulti)
        Try
            Dim SendDataType As Byte
            Select Case Which
                Case ZW_ControllerConst.SDMetaMulti.SendData
                    SendDataType = &H13
                Case ZW_ControllerConst.SDMetaMulti.SendData_Meta
                    SendDataType = &H18
                Case ZW_ControllerConst.SDMetaMulti.SendData_Multi
                    SendDataType = &H14
                Case ZW_ControllerConst.SDMetaMulti.SendData_Multi_Bridge
                    SendDataType = &HAB
                Case ZW_ControllerConst.SDMetaMulti.SendData_Bridge
                    SendDataType = &HA9
            End Select

            Dim RFO As Response_Frame_Object = Nothing
            If RR = ZW_ControllerConst.RR.Request Then
                Select Case Which
                    Case ZW_ControllerConst.SDMetaMulti.SendData
                        If gDebugLog Then
                            LogDebug(gFriendlyName & ": REQUEST: ZW_SEND_DATA, Frame=" & Debug_Frame(Frame))
                        End If
                    Case ZW_ControllerConst.SDMetaMulti.SendData_Meta
                        If gDebugLog Then
                            LogDebug(gFriendlyName & ": REQUEST: ZW_SEND_DATA_META, Frame=" & Debug_Frame(Frame))
                        End If
                    Case ZW_ControllerConst.SDMetaMulti.SendData_Multi
                        If gDebugLog Then
                            LogDebug(gFriendlyName & ": REQUEST: ZW_SEND_DATA_MULTI, Frame=" & Debug_Frame(Frame))
                        End If
                End Select

                Dim CallbackID As Byte = 0

                'Process all request message REQUEST frame responses.
                If Frame.Length > 4 AndAlso (Frame(2) = Convert.ToByte(SendDataType)) AndAlso Frame(1) = 0 Then
                    CallbackID = Frame(3)
                End If
                If CallbackID = 0 Then Exit Sub

                RFO = Nothing
                ' The function byte chosen above doubles as the FUNC part of the key. Each Which
                ' value must map to the same byte the sender registered under.
                RFO = Response(ResponseKey(CType(SendDataType, FUNC), CallbackID))
                ' The entry is accepted only if its FuncID agrees with Which. A callback for one
                ' send variant cannot complete an entry of another variant that shares the
                ' callback ID.
                If RFO IsNot Nothing AndAlso ((RFO.FuncID = FUNC.ZW_SEND_DATA And Which = ZW_ControllerConst.SDMetaMulti.SendData) Or (RFO.FuncID = FUNC.ZW_SEND_DATA_META And Which = ZW_ControllerConst.SDMetaMulti.SendData_Meta) Or (RFO.FuncID = FUNC.ZW_SEND_DATA_MULTI And Which = ZW_ControllerConst.SDMetaMulti.SendData_Multi) Or (RFO.FuncID = FUNC.ZW_SEND_DATA_MULTI_BRIDGE And Which = ZW_ControllerConst.SDMetaMulti.SendData_Multi_Bridge) Or (RFO.FuncID = FUNC.ZW_SEND_DATA_BRIDGE And Which = ZW_ControllerConst.SDMetaMulti.SendData_Bridge)) Then
                    RFO.Frame = Frame
                    RFO.Received = True
                    RFO.StatusReturn.Status = Frame(4)
                    ' Complete is set whatever the status byte says. Callers must read
                    ' StatusReturn.Status to tell a delivered frame from a failed one.
                    RFO.Complete = True
                    ' Note: the source node can resend the command up to NUM_TX_ATTEMPTS=2 more times
                    ' makes up the 3 total
                    If gDebugLog Then
                        LogDebug("SEND COMPLETE FOR " & SendDataType.ToString & "/" & CallbackID.ToString)
                    End If
                    Response(ResponseKey(CType(SendDataType, FUNC), CallbackID)) = RFO
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                Select Case Which
                    Case ZW_ControllerConst.SDMetaMulti.SendData
                        If gDebugLog Then
                            LogDebug(gFriendlyName & ": RESPONSE: ZW_SEND_DATA, Frame=" & Debug_Frame(Frame))
                        End If
                    Case ZW_ControllerConst.SDMetaMulti.SendData_Meta
                        If gDebugLog Then
                            LogDebug(gFriendlyName & ": RESPONSE: ZW_SEND_DATA_META, Frame=" & Debug_Frame(Frame))
                        End If
                    Case ZW_ControllerConst.SDMetaMulti.SendData_Multi
                        If gDebugLog Then
                            LogDebug(gFriendlyName & ": RESPONSE: ZW_SEND_DATA_MULTI, Frame=" & Debug_Frame(Frame))
                        End If
                    Case ZW_ControllerConst.SDMetaMulti.SendData_Multi_Bridge
                        If gDebugLog Then
                            LogDebug(gFriendlyName & ": RESPONSE: ZW_SEND_DATA_MULTI_BRIDGE, Frame=" & Debug_Frame(Frame))
                        End If
                End Select

                RFO = Nothing
                ' A response carries no callback ID, so the pending entry is fetched by function
                ' alone.
                RFO = Response.GetSendResultResponseObject(CType(SendDataType, FUNC))
                If RFO IsNot Nothing AndAlso ((RFO.FuncID = FUNC.ZW_SEND_DATA And Which = ZW_ControllerConst.SDMetaMulti.SendData) Or (RFO.FuncID = FUNC.ZW_SEND_DATA_META And Which = ZW_ControllerConst.SDMetaMulti.SendData_Meta) Or (RFO.FuncID = FUNC.ZW_SEND_DATA_MULTI And Which = ZW_ControllerConst.SDMetaMulti.SendData_Multi) Or (RFO.FuncID = FUNC.ZW_SEND_DATA_MULTI_BRIDGE And Which = ZW_ControllerConst.SDMetaMulti.SendData_Multi_Bridge) Or (RFO.FuncID = FUNC.ZW_SEND_DATA_BRIDGE And Which = ZW_ControllerConst.SDMetaMulti.SendData_Bridge)) Then
                    RFO.Frame = Frame
                    RFO.Received = True
                    RFO.StatusReturn.Retrn = Frame(3)
                    If Frame.Length > 3 Then
                        ' A false return means the controller did not accept the send. The entry
                        ' is marked both Received and Error_Abort.
                        If RFO.StatusReturn.SEND_DATA_Return Then
                            RFO.Received = True
                        Else
                            RFO.Error_Abort = True
                        End If
                    End If
                    ' The key is rebuilt from the entry itself, because no callback ID is
                    ' available from a response frame.
                    Response(ResponseKey(RFO)) = RFO
                End If
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception (" & Erl().ToString & ") processing ZW_SEND_DATA_" & Which.ToString & "/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Handles the response and callback for sending a node information frame. The callback status
    ''' decides between complete, abort, or still pending.
    ''' </summary>
    Private Sub RR_ZW_SEND_NODE_INFORMATION(RR As ZW_ControllerConst.RR, Frame() As Byte)
        '/** Send a node information frame
        'This function is used to transmit a Z-Wave Node Information Frame by broadcasting it to all
        '1-hop neighboring nodes supporting the specified transmitOptions.
        'The Node Information Frame will only contain the application generic device class and the
        'application specific device class as well as the command classes supportedcommand classes
        'on a node.
        '\ingroup CTRL   \param destNodeID Destination node ID, NODE_BROADCAST or NODE_BROADCAST_(NO_ACK).
        '\param txOptions Transmission options. \param func Transmission complete callback function.
        ' * The transmission complete callback function returns the result of the request.
        ' * @return TRUE if valid parameters and space in command queue otherwise FALSE. */
        '    bool ZW_SEND_NODE_INFORMATION(
        '        /* IN */ BYTE bDestNodeID,
        '        /* IN */ BYTE bTxOptions,
        '        /* IN */ VOID_CALLBACKFUNC(completedFunc)(BYTE bTxStatus));

        Try
            Dim rfk As ZW_ConstantsEnums.ZW_Response_Frame_Keys = New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim RFO As Response_Frame_Object
            rfk.FuncID = FUNC.ZW_SEND_NODE_INFORMATION
            ' A short frame leaves SendID unset; the exception is swallowed so the lookup can
            ' still run.
            Try
                If RR = ZW_ControllerConst.RR.Response Then
                    rfk.SendID = SEND_NODE_INFORMATION_FuncID
                Else
                    rfk.SendID = Frame(3)
                End If
            Catch ex As Exception
            End Try
            If Response(rfk) Is Nothing Then
                LogDebug(gFriendlyName & ": ZW_SEND_NODE_INFORMATION " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            RFO = Response(rfk)
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": REQUEST: ZW_SEND_NODE_INFORMATION, Frame=" & Debug_Frame(Frame))
                End If
                If RFO IsNot Nothing AndAlso RFO.FuncID = FUNC.ZW_SEND_NODE_INFORMATION Then
                    RFO.Frame = Frame
                    ' Received is set before the status is read. TRANSMIT_ROUTING_NOT_IDLE and
                    ' Unset therefore leave the entry received but neither complete nor aborted,
                    ' so it keeps waiting.
                    RFO.Received = True
                    RFO.StatusReturn.Status = Frame(4)
                    Select Case RFO.StatusReturn.SEND_DATA_Status
                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK
                            RFO.Complete = True

                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE
                            '' may not succeed, immediately back off
                            RFO.Error_Abort = True
                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NO_ACK
                            '' may work if there, back off in case the do work
                            RFO.Error_Abort = True
                        ' Every hop failure is treated like a missing acknowledgement, and the
                        ' request aborts.
                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_0_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_1_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_2_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_3_FAIL, ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_4_FAIL
                            '' may work if there, back off in case the do work
                            RFO.Error_Abort = True
                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_ROUTING_NOT_IDLE
                            ' special case: this is not really an error for us, just means the chip is actively engaged in sending some other command
                        Case ZW_ControllerConst.SEND_DATA_Status.Unset
                        Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
                            '' may work if there, back off in case the do work
                            RFO.Error_Abort = True
                    End Select
                    Response(rfk) = RFO
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": RESPONSE: ZW_SEND_NODE_INFORMATION, Frame=" & Debug_Frame(Frame))
                End If
                If RFO IsNot Nothing AndAlso RFO.FuncID = FUNC.ZW_SEND_NODE_INFORMATION Then
                    RFO.Frame = Frame
                    ' Received is set even when the return byte is false. A false return adds
                    ' Error_Abort, and a frame of three bytes or fewer changes nothing else.
                    RFO.Received = True
                    If Frame.Length > 3 Then
                        RFO.StatusReturn.Retrn = Frame(3)
                        If RFO.StatusReturn.SEND_DATA_Return Then
                            RFO.Received = True
                        Else
                            RFO.Error_Abort = True
                        End If
                    End If
                    Response(rfk) = RFO
                End If
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing ZW_SEND_NODE_INFORMATION/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    '' OBSOLETE
    Private Sub RR_ZW_SET_LEARN_MODE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        '-------------------------- ZW_SET_LEARN_MODE ------------------------------
        ''*****************************************************************************
        '* DESCRIPTION:  Put Controller into LEARN_MODE and receive ID of it's neighbor
        ' *		This function puts the static controller into learn mode.
        ' *		If another controller in the network has it's learn mode enabled and
        ' *		transmits it's node ID and routing info to the controller, this static
        ' *		controller will update it's own routing and neighbor information
        ' *		accordingly, assign itself to a zensys network and receive a home id and
        ' *		a new node id from the inclusion controller. If this allready has been
        ' *		performed, it will only update it's node id and routes (direct
        ' *		neighbors only). If mode is equal to LEARN_MODE_EXPLORE (2), a NodeInfo
        ' *		Frame will be broadcasted. Doing this, the controller will exchange
        ' *		routing information in the same manner as if the node ID changed (see
        ' *		Explorer Frames). The variable flags has the following bit assignments:
        ' *			ZW_SET_LEARN_MODE_CLASSIC     0x01
        ' *			ZW_SET_LEARN_MODE_NWI      0x02
        ' *			ZW_SET_LEARN_MODE_NWE      0x04
        ' *			ZW_SET_LEARN_MODE_EXPLORE  0x80
        ' * PARAMETERS:  [IN] func = Pointer to receive reporting function
        ' *		[IN] ldMode = LEARN_MODE_CLASSIC=1 : Take (part) in network wide inclusion
        '         *      LEARN_MODE_NWI=2 : Take (part) in network wide inclusion
        ' *		LEARN_MODE_NWE=4 : Take (part) in network wide exclusion
        ' *		LEARN_MODE_EXPLORE=0x80: Use this mode obfunctionsolete. It is just works exactly
        ' *					like LEARN_MODE_CLASSIC and LEARN_MODE_NWI.
        ' * RETURN VALUE: BOOL (nr of my buffers if more than one/zero if queue full)
        ' ****************************************************************************/
        Try

            Dim rfk As ZW_ConstantsEnums.ZW_Response_Frame_Keys = New ZW_ConstantsEnums.ZW_Response_Frame_Keys

            Dim ForcedOption As Byte
            ' The callback ID for the key is read from the frame itself. A null or too-short frame
            ' falls back to key 0.
            If Frame IsNot Nothing AndAlso Frame.Length > 2 Then ForcedOption = Frame(3) Else ForcedOption = 0
            rfk = ResponseKey(FUNC.ZW_SET_LEARN_MODE, ForcedOption)
            If Response(rfk) Is Nothing Then
                LogDebug(gFriendlyName & ": ZW_SET_LEARN_MODE " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": REQUEST: ZW_SET_LEARN_MODE, Frame=" & Debug_Frame(Frame))
                End If

                Dim zRFO As Response_Frame_Object = Response(rfk)
                If zRFO Is Nothing Then Exit Sub
                If zRFO.FuncID <> FUNC.ZW_SET_LEARN_MODE Then Exit Sub
                zRFO.Frame = Frame
                zRFO.Received = True
                zRFO.StatusReturn.Status = Frame(4)
                ' Only DONE completes and only FAILED aborts. STARTED and DELETED leave the entry
                ' pending with Received set.
                Select Case zRFO.StatusReturn.LEARN_MODE_Status
                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DONE
                        zRFO.Complete = True
                        ' Frame(5) is read only on DONE and kept as SetNode for the caller.
                        zRFO.StatusReturn.SetNode = Frame(5)
                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_DELETED
                        'no response here, this is the call with TID=255 - we saw DELETED immediately after issuing the request TID=255 

                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_FAILED
                        zRFO.Error_Abort = True
                    Case ZW_ControllerConst.LEARN_MODE_Status.LEARN_MODE_STARTED
                End Select
                Response(rfk) = zRFO

            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": RESPONSE: ZW_SET_LEARN_MODE, Frame=" & Debug_Frame(Frame))
                End If
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing ZW_SET_LEARN_MODE/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the response and callback for sending the SUC ID to a node. The response gives
    ''' acceptance, and the callback gives the transmit result.
    ''' </summary>
    Private Sub RR_ZW_SendSUCID(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        '/*======================= ZW_SEND_SUC_ID ==============
        '       This function sends a SUC/SIS ID update to a specified node
        '       For change of SUC Node ID
        '       Send command                     -> receive response
        '                                           receive SendID received
        '                                        <- receive SendID complete
        '       Receive Frames
        '       		-> 34 ff 57 C0 00 14 20 01 00 00 03 00 00 F5  on send
        '\ingroup CTRL
        'This function assigns a SUC/SIS ID to a node in the network that is not assigned
        '   a SUC/SIS ID (or needs to be informed of the SUC/SIS ID). This can e.g. be
        '   used in case a primary controller intends to assign another controller in the
        '   network as the SUC/SIS but not necessarily transfer its routing table
        '   information to it.
        '\param destNodeID Destination node ID\param txOptions Transmission options. \param func Completed callback
        ' *\return  TRUE if command added to the queue else FALSE (queue errors)
        '    bool ZW_SendSUCID(
        '        /*IN */ BYTE bDestNodeID,
        '        /*IN */ BYTE bTxOptions,
        '        /*IN */VOID_CALLBACKFUNC(completedFunc)(BYTE bTxStatus));
        Try
            Dim rfk As ZW_ConstantsEnums.ZW_Response_Frame_Keys = New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim ForcedOption As Byte
            ' Keying works as for learn mode: the frame's own Frame(3) is the callback ID, and a
            ' missing frame uses 0.
            If Frame IsNot Nothing AndAlso Frame.Length > 2 Then ForcedOption = Frame(3) Else ForcedOption = 0
            rfk = ResponseKey(FUNC.ZW_SendSUCID, ForcedOption)
            If Response(rfk) Is Nothing Then
                LogDebug(gFriendlyName & ": ZW_SendSUCID " & RR.ToString & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            Dim RFO As Response_Frame_Object = Response(rfk)
            If RFO Is Nothing Then Exit Sub
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": REQUEST: ZW_SendSUCID, Frame=" & Debug_Frame(Frame))
                End If
                If RFO.FuncID <> FUNC.ZW_SendSUCID Then Exit Sub
                RFO.Frame = Frame
                RFO.StatusReturn.Status = Frame(4)
                ' Unlike send-node-information, every status other than TRANSMIT_COMPLETE_OK
                ' aborts here, including a busy router.
                If RFO.StatusReturn.SendSUCID_Status = ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                    RFO.Received = True
                    RFO.Complete = True
                Else
                    RFO.Error_Abort = True
                End If
                Response(rfk) = RFO
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": RESPONSE: ZW_SendSUCID, Frame=" & Debug_Frame(Frame))
                End If
                If RFO.FuncID <> FUNC.ZW_SendSUCID Then Exit Sub
                RFO.StatusReturn.Retrn = Frame(3)
                ' A false return aborts at once, so no callback is waited for. A true return only
                ' marks Received until the callback arrives.
                If RFO.StatusReturn.SendSUCID_Return Then
                    RFO.Received = True
                Else
                    RFO.Error_Abort = True
                End If
                Response(rfk) = RFO
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing ZW_SendSUCID/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the factory-reset reply. Node reset runs either for an internal bulk reset or for a
    ''' matching pending request.
    ''' </summary>
    Private Sub RR_ZW_SET_DEFAULT(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        '-------------------------- ZW_SET_DEFAULT ------------------------------
        '*****************************************************************************
        '* DESCRIPTION:  Reset Controller
        ' *		Sets the controller to factory default state. NOTE: This function
        ' *		should only be called when the controller is inclusion candidate or
        ' *		connected to configuration. Resets Node Table, Node ID = 0xFF, Asic
        ' *		Slave Command Timeout = 0, Asic Slave Security Bits = 0x70,
        ' *		VRC Security Bits = 0x00, VRC NetworkkeyMAC = 16x0, VRC Network Keys =
        ' *		0xBB.... VRC Transmit Power = 0x00, Suc/SIS Node ID = 0x00 and VRC
        ' *		Autorize = 0 (unautorized). This function returns a SerialAPI Comman
        ' *		## SERIALAPI_SET_DEFAULTS that resets Slave NodeInfo List, RF Power
        ' *		Level = 24 (0 dBm), all LED's are off,the NVM network and application
        ' *		parameters are set to default values (see table AppParam Default
        ' *		Values), the watchdog is initialized, tick function is disabled, all
        ' *		TransmitQueues are emptied, all Timer Functions are disabled and all
        ' *		callback functions and RF Receive buffers are cleared. There is no
        ' *		sideeffects on MemorySettings like Association Table, Polling List and
        ' *		backgroundevents. When the reset is done you should set the default
        ' *		"returnroutes" for the CTRL in all nodes associted with in order to
        ' *		ensure that all nodes always can communicate EACH OTHER!
        ' * PARAMETERS:  [IN] func = Pointer to receive reportingfunction
        ' *		otherwise FALSE
        '  ****************************************************************************/
        Try
            Dim RFO As Response_Frame_Object
            ' Every lookup here uses the fixed callback ID 69, not an ID read from the frame. Only
            ' an entry registered under that key is matched, and only one such reset can be
            ' pending at a time.
            RFO = Response(ResponseKey(FUNC.ZW_SET_DEFAULT, zw_SetDefault_FuncID))
            ' With no pending entry, ResetNodes runs for every SET_DEFAULT frame, request or
            ' response, and nothing is marked.
            If RFO Is Nothing Then
                'ONLY THE INTERNAL BULK RESET WILL FALL HERE
                ResetNodes()
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": REQUEST: ZW_SET_DEFAULT, Frame=" & Debug_Frame(Frame))
                End If
                RFO = Response(ResponseKey(FUNC.ZW_SET_DEFAULT, zw_SetDefault_FuncID))
                ' With a pending entry, only a request frame resets the nodes and completes the
                ' entry. The response branch below only logs.
                If RFO IsNot Nothing AndAlso RFO.FuncID = FUNC.ZW_SET_DEFAULT Then
                    RFO.Frame = Frame
                    RFO.Received = True
                    RFO.Complete = True
                    ResetNodes()
                    Response(ResponseKey(FUNC.ZW_SET_DEFAULT, zw_SetDefault_FuncID)) = RFO
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If gDebugLog Then
                    LogDebug(gFriendlyName & ": RESPONSE: ZW_SET_DEFAULT, Frame=" & Debug_Frame(Frame))
                End If
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception processing ZW_SET_DEFAULT/" & RR.ToString & "=" & ex.Message)
        End Try
    End Sub

#End Region

#End Region

#End Region

End Class
End Namespace
