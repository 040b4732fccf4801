' Handles the controller's serial API frames for seven function IDs: NVR value reads, the host
' memory offset, application node information, network updates, node info requests, node protocol
' info and random bytes. Each handler looks up a pending Response_Frame_Object in the Response
' table by ResponseKey (function ID plus a second value). If no entry is found, the frame is
' dropped, so the sender must register the entry before the controller replies. On a Request or
' Response frame the handler logs the frame, fills in the object's data and sets its Received,
' Complete and Error_Abort flags for whoever is waiting. Exceptions are logged and not rethrown.
' Protocol info and random bytes also update the shared GetNodeProtocolInfo, LocalRoot, network
' root and RandomBuffer state.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO.Ports
Imports Scheduler
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports VB = Microsoft.VisualBasic
Imports Newtonsoft.Json.Linq

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

    ''' <summary>
    ''' Request frames are only logged. A Response frame has its payload copied into
    ''' StatusReturn.SetBytes, and the pending entry is then marked Received and Complete.
    ''' </summary>
    Private Sub RR_NVR_GET_VALUE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            ' An entry must already be registered under this key (second part 0). Otherwise both
            ' frame kinds are discarded untouched.
            If Response(ResponseKey(FUNC.NVR_GET_VALUE, 0)) Is Nothing Then
                Util.LogDebug(gFriendlyName & ": NVR_GET_VALUE " & RR.ToString() & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": REQUEST: NVR_GET_VALUE, Frame=" & Debug_Frame(Frame))
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": RESPONSE: NVR_GET_VALUE, Frame=" & Debug_Frame(Frame))
                End If
                Dim RespObj As Response_Frame_Object = Response(ResponseKey(FUNC.NVR_GET_VALUE, 0))
                If RespObj IsNot Nothing Then
                    RespObj.Frame = Frame
                    Try
                        ' The payload is everything between the 4 leading bytes and the last byte.
                        ' For example, an 8-byte frame gives DataLen 3 and copies Frame(4) to
                        ' Frame(6). A shorter frame sets only Error_Abort and leaves Received and
                        ' Complete False, so a waiter sees an abort rather than a completion.
                        Dim DataLen As Integer = Frame.Length - 5
                        If DataLen < 1 Then
                            RespObj.Error_Abort = True
                            Exit Sub
                        End If
                        Dim Data(DataLen - 1) As Byte
                        Array.Copy(Frame, 4, Data, 0, DataLen)
                        RespObj.StatusReturn.SetBytes = Data
                        Util.LogDebug("  ")
                        ' The node and home ID logged here are the controller's own stored values,
                        ' not anything read from the frame.
                        Util.LogDebug("NVR_GET_VALUE Response received: NodeID=" & mvarCTRL_Node.ToString() & ", HomeID=" & Util.HomeIDRawToString(mvarCTRL_HomeID))
                        Util.LogDebug("  ")
                    Catch ex As Exception
                        ' A failed copy aborts before Received is set, the same as a frame that is
                        ' too short.
                        RespObj.Error_Abort = True
                        Exit Sub
                    End Try
                    ' These flags are set only after SetBytes holds the data, so a caller that
                    ' sees Complete can read the bytes at once.
                    RespObj.Received = True
                    RespObj.Complete = True
                    Response(ResponseKey(FUNC.NVR_GET_VALUE, 0)) = RespObj
                End If
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing NVR_GET_VALUE/" & RR.ToString() & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same path as the NVR_GET_VALUE handler: Request frames are only logged, and a
    ''' Response frame's payload goes into StatusReturn.SetBytes before the entry is marked Received
    ''' and Complete.
    ''' </summary>
    Private Sub RR_SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            If Response(ResponseKey(FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET, 0)) Is Nothing Then
                Util.LogDebug(gFriendlyName & ": SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET " & RR.ToString() & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": REQUEST: SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET, Frame=" & Debug_Frame(Frame))
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": RESPONSE: SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET, Frame=" & Debug_Frame(Frame))
                End If
                Dim RespObj As Response_Frame_Object = Response(ResponseKey(FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET, 0))
                If RespObj IsNot Nothing Then
                    RespObj.Frame = Frame
                    Try
                        ' Skips the 4 leading bytes and the final byte. For example, a 6-byte
                        ' frame yields 1 byte, at index 4. A frame under 6 bytes aborts.
                        Dim DataLen As Integer = Frame.Length - 5
                        If DataLen < 1 Then
                            RespObj.Error_Abort = True
                            Exit Sub
                        End If
                        Dim Data(DataLen - 1) As Byte
                        Array.Copy(Frame, 4, Data, 0, DataLen)
                        RespObj.StatusReturn.SetBytes = Data
                        Util.LogDebug("  ")
                        Util.LogDebug("SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET Response received: NodeID=" & mvarCTRL_Node.ToString() & ", HomeID=" & Util.HomeIDRawToString(mvarCTRL_HomeID))
                        Util.LogDebug("  ")
                    Catch ex As Exception
                        RespObj.Error_Abort = True
                        Exit Sub
                    End Try
                    ' This point is reached only when the payload was copied. Both early exits
                    ' above leave the entry aborted with Received still False.
                    RespObj.Received = True
                    RespObj.Complete = True
                    Response(ResponseKey(FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET, 0)) = RespObj
                End If
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET/" & RR.ToString() & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' No payload is parsed. Either a Request or a Response frame whose entry carries this function
    ''' ID marks the entry Received and Complete, so whichever frame arrives first ends the wait.
    ''' </summary>
    Private Sub RR_SERIAL_API_APPL_NODE_INFORMATION(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            If Response(ResponseKey(FUNC.SERIAL_API_APPL_NODE_INFORMATION, 0)) Is Nothing Then
                Util.LogDebug(gFriendlyName & ": SERIAL_API_APPL_NODE_INFORMATION " & RR.ToString() & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": REQUEST: SERIAL_API_APPL_NODE_INFORMATION, Frame=" & Debug_Frame(Frame))
                End If
                Dim ReqObj As Response_Frame_Object = Response(ResponseKey(FUNC.SERIAL_API_APPL_NODE_INFORMATION, 0))
                ' The FuncID check skips an entry found under this key that belongs to a different
                ' function. In that case the frame changes nothing.
                If ReqObj IsNot Nothing AndAlso ReqObj.FuncID = FUNC.SERIAL_API_APPL_NODE_INFORMATION Then
                    ReqObj.Received = True
                    ReqObj.Complete = True
                    Response(ResponseKey(FUNC.SERIAL_API_APPL_NODE_INFORMATION, 0)) = ReqObj
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": RESPONSE: SERIAL_API_APPL_NODE_INFORMATION, Frame=" & Debug_Frame(Frame))
                End If
                Dim RespObj As Response_Frame_Object = Response(ResponseKey(FUNC.SERIAL_API_APPL_NODE_INFORMATION, 0))
                If RespObj IsNot Nothing AndAlso RespObj.FuncID = FUNC.SERIAL_API_APPL_NODE_INFORMATION Then
                    RespObj.Received = True
                    RespObj.Complete = True
                    Response(ResponseKey(FUNC.SERIAL_API_APPL_NODE_INFORMATION, 0)) = RespObj
                End If
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing SERIAL_API_APPL_NODE_INFORMATION/" & RR.ToString() & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works in two phases under a key whose second part is ZW_RequestNetworkUpdate_FuncID. First
    ''' the Response frame reports whether the controller accepted the call, which sets only
    ''' Received. Later a Request (callback) frame carries the outcome, and only ZW_SUC_UPDATE_DONE
    ''' sets Complete.
    ''' </summary>
    Private Sub RR_ZW_REQUEST_NETWORK_UPDATE(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim RespObj As Response_Frame_Object
        Try
            If Response(ResponseKey(FUNC.ZW_REQUEST_NETWORK_UPDATE, ZW_RequestNetworkUpdate_FuncID)) Is Nothing Then
                Util.LogDebug(gFriendlyName & ": ZW_REQUEST_NETWORK_UPDATE " & RR.ToString() & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            ' The entry is fetched once and shared by both branches below.
            RespObj = Response(ResponseKey(FUNC.ZW_REQUEST_NETWORK_UPDATE, ZW_RequestNetworkUpdate_FuncID))
            If RR = ZW_ControllerConst.RR.Request Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": REQUEST: ZW_REQUEST_NETWORK_UPDATE, Frame=" & Debug_Frame(Frame))
                End If
                If RespObj IsNot Nothing AndAlso RespObj.FuncID = FUNC.ZW_REQUEST_NETWORK_UPDATE Then
                    ' The callback's status is read from Frame(4). A frame too short to reach it
                    ' raises an exception, which the outer handler logs, and no flag is changed.
                    RespObj.StatusReturn.Status = Frame(4)
                    ' Every status other than ZW_SUC_UPDATE_DONE, including values not listed,
                    ' sets Received together with Error_Abort. A waiter can then tell that the
                    ' callback came but the update did not succeed.
                    Select Case RespObj.StatusReturn.REQUEST_NETWORK_UPDATE_Status
                        Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE
                            RespObj.Received = True
                            RespObj.Complete = True
                        Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_ABORT
                            RespObj.Received = True
                            RespObj.Error_Abort = True
                        Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_WAIT
                            RespObj.Received = True
                            RespObj.Error_Abort = True
                        Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DISABLED
                            RespObj.Received = True
                            RespObj.Error_Abort = True
                        Case ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_OVERFLOW
                            RespObj.Received = True
                            RespObj.Error_Abort = True
                        Case Else
                            RespObj.Received = True
                            RespObj.Error_Abort = True
                    End Select
                    Response(ResponseKey(FUNC.ZW_REQUEST_NETWORK_UPDATE, ZW_RequestNetworkUpdate_FuncID)) = RespObj
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_REQUEST_NETWORK_UPDATE, Frame=" & Debug_Frame(Frame))
                End If
                If RespObj IsNot Nothing AndAlso RespObj.FuncID = FUNC.ZW_REQUEST_NETWORK_UPDATE Then
                    ' The return value is read from Frame(3). A true return sets Received without
                    ' Complete, meaning the call was accepted and the callback is still to come. A
                    ' false return aborts at once.
                    RespObj.StatusReturn.Retrn = Frame(3)
                    If RespObj.StatusReturn.REQUEST_NETWORK_UPDATE_Return Then
                        RespObj.Received = True
                    Else
                        RespObj.Error_Abort = True
                    End If
                    Response(ResponseKey(FUNC.ZW_REQUEST_NETWORK_UPDATE, ZW_RequestNetworkUpdate_FuncID)) = RespObj
                End If
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_REQUEST_NETWORK_UPDATE/" & RR.ToString() & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only the Response frame is acted on. Its return byte decides between Received plus Complete
    ''' and Error_Abort. Request frames are only logged.
    ''' </summary>
    Private Sub RR_ZW_REQUEST_NODE_INFO(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            If Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO, 0)) Is Nothing Then
                Util.LogDebug(gFriendlyName & ": ZW_REQUEST_NODE_INFO " & RR.ToString() & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": REQUEST: ZW_REQUEST_NODE_INFO, Frame=" & Debug_Frame(Frame))
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_REQUEST_NODE_INFO, Frame=" & Debug_Frame(Frame))
                End If
                Dim RespObj As Response_Frame_Object = Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO, 0))
                If RespObj IsNot Nothing AndAlso RespObj.FuncID = FUNC.ZW_REQUEST_NODE_INFO Then
                    ' Unlike the network update handler, an accepted return completes the entry
                    ' right away, because no later callback is handled here.
                    RespObj.StatusReturn.Retrn = Frame(3)
                    If RespObj.StatusReturn.REQUEST_NODE_INFO_Return Then
                        RespObj.Received = True
                        RespObj.Complete = True
                    Else
                        RespObj.Error_Abort = True
                    End If
                    Response(ResponseKey(FUNC.ZW_REQUEST_NODE_INFO, 0)) = RespObj
                End If
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_REQUEST_NODE_INFO/" & RR.ToString() & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' GetNodeProtocolInfo holds the node whose protocol info is awaited, and 0 means nothing is
    ''' pending, so any frame is then ignored. The lookup key's second part is that node number.
    ''' </summary>
    Private Sub RR_ZW_GET_NODE_PROTOCOL_INFO(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Dim Key As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Try
            If GetNodeProtocolInfo = 0 Then Exit Sub
            Key = ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, GetNodeProtocolInfo)
            ' When no entry is found, the handler waits one second, once, in case the entry is
            ' being registered at the same moment. If it is still missing after that, the frame is
            ' dropped.
            If Response(Key) Is Nothing Then Util.DoWait(1000)
            If Response(Key) Is Nothing Then
                Util.LogDebug(gFriendlyName & ": ZW_GET_NODE_PROTOCOL_INFO " & RR.ToString() & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": REQUEST: ZW_GET_NODE_PROTOCOL_INFO, Frame=" & Debug_Frame(Frame))
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_GET_NODE_PROTOCOL_INFO, Frame=" & Debug_Frame(Frame))
                End If
                Dim RespObj As Response_Frame_Object = Response(Key)
                If RespObj IsNot Nothing AndAlso RespObj.FuncID = FUNC.ZW_GET_NODE_PROTOCOL_INFO Then
                    Dim AffectedNode As Byte
                    Dim Net As clsZWNetwork_V3dot0
                    Dim Node As Byte
                    Try
                        ' Clearing the pending node before any processing means later frames are
                        ' ignored until a new request sets it again. This holds even if processing
                        ' below aborts.
                        GetNodeProtocolInfo = 0
                    Catch ex As Exception
                    End Try
                    RespObj.Frame = Frame
                    RespObj.Received = True
                    ' The node number comes from the pending entry's Node_Affected, not from the
                    ' frame. The six data bytes are assumed to belong to that node.
                    AffectedNode = RespObj.Node_Affected
                    RespObj.StatusReturn.SetNode = AffectedNode
                    ' StatusBytes holds Frame(3) to Frame(8) only when the frame has at least 9
                    ' bytes. For example, a 10-byte frame copies indices 3 to 8, and a shorter
                    ' frame leaves StatusBytes as it was.
                    If Frame.Length > 8 Then
                        RespObj.StatusBytes = New Byte(5) {}
                        Array.Copy(Frame, 3, RespObj.StatusBytes, 0, 6)
                    End If
                    Try
                        ' This logging has its own Try, so a frame too short for these indexes
                        ' does not stop the processing that follows.
                        Util.LogDebug("ProcessNodeInfo->Node: " & AffectedNode.ToString() & ", Capabilities: " & vblib.Hex(Frame(3)) & " basic: " & Frame(6).ToString() & " generic: " & Frame(7).ToString())
                    Catch ex As Exception
                    End Try
                    ' An invalid node ends with Error_Abort and leaves LocalRoot and the network
                    ' root untouched. Received is still True from above.
                    If ZWave_Utils.InvalidNode(AffectedNode) Then
                        Util.LogDebug("ProcessNodeInfo->Node: " & AffectedNode.ToString() & " is invalid and is not going to be processed.")
                        RespObj.Error_Abort = True
                        Response(ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, 0)) = RespObj
                        Exit Sub
                    End If
                    Net = Nothing
                    Try
                        ' If the network object cannot be obtained, only LocalRoot is updated.
                        Net = MyNetwork()
                    Catch ex As Exception
                        Net = Nothing
                    End Try
                    Node = AffectedNode
                    Try
                        If ZWave_Utils.ValidNode(Node) Then
                            ' A missing local root is created on demand with the controller's home
                            ' ID.
                            If LocalRoot(Node) Is Nothing Then LocalRoot(Node) = New clsZWaveRoot_3dot0(Node, mvarCTRL_HomeID)
                            If LocalRoot(Node) Is Nothing Then
                                Util.LogError(gFriendlyName & ": Error, ProcessNodeInfo exception - ZWRoot(Local) for " & Node.ToString() & " is Nothing.")
                                RespObj.Error_Abort = True
                                Response(ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, 0)) = RespObj
                                Exit Sub
                            End If
                            ' The fixed frame layout maps byte 3 to Capability, 4 to Security, 5
                            ' to Reserved, 6 to BasicType, 7 to GenericType (cast to the library's
                            ' GenericDevices.Types) and 8 to SpecificType. A frame shorter than 9
                            ' bytes throws here and the entry is aborted.
                            LocalRoot(Node).Exists = True
                            LocalRoot(Node).Capability = Frame(3)
                            LocalRoot(Node).Security = Frame(4)
                            LocalRoot(Node).Reserved = Frame(5)
                            LocalRoot(Node).BasicType = Frame(6)
                            LocalRoot(Node).GenericType = CType(Frame(7), Zensys.ZWave.GenericDevices.Types)
                            LocalRoot(Node).SpecificType = Frame(8)
                            If Net IsNot Nothing Then
                                ' If the network has no root for the node, it is given the same
                                ' LocalRoot object. Otherwise each of the seven fields is copied
                                ' into the existing network root, so any other state that root
                                ' holds is kept.
                                If Net.ZWRoot(Node) Is Nothing Then
                                    Net.ZWRoot(Node) = LocalRoot(Node)
                                Else
                                    Net.ZWRoot(Node).Exists = True
                                    Net.ZWRoot(Node).Capability = LocalRoot(Node).Capability
                                    Net.ZWRoot(Node).Security = LocalRoot(Node).Security
                                    Net.ZWRoot(Node).Reserved = LocalRoot(Node).Reserved
                                    Net.ZWRoot(Node).BasicType = LocalRoot(Node).BasicType
                                    Net.ZWRoot(Node).GenericType = LocalRoot(Node).GenericType
                                    Net.ZWRoot(Node).SpecificType = LocalRoot(Node).SpecificType
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Util.LogError(gFriendlyName & ": Error, ProcessNodeInfo exception - " & ex.Message)
                        RespObj.Error_Abort = True
                        Response(ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, 0)) = RespObj
                        Exit Sub
                    End Try
                    ' Received was set earlier, so an aborted entry shows Received with
                    ' Error_Abort, and only a clean pass shows Complete.
                    If Not RespObj.Error_Abort Then RespObj.Complete = True
                    Response(ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, 0)) = RespObj
                End If
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_GET_NODE_PROTOCOL_INFO/" & RR.ToString() & "=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The frame is checked in stages: that it exists, its length, the return byte, a nonzero count
    ''' and that the count fits in the frame. Each failed check clears RandomBuffer, sets
    ''' Error_Abort, stores the entry and exits. On success, RandomBuffer and StatusBytes hold the
    ''' generated bytes.
    ''' </summary>
    Private Sub RR_ZW_GET_RANDOM(ByVal RR As ZW_ControllerConst.RR, ByVal Frame() As Byte)
        Try
            If Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) Is Nothing Then
                Util.LogDebug(gFriendlyName & ": ZW_GET_RANDOM " & RR.ToString() & " received, Response not set - frame NOT processed.")
                Exit Sub
            End If
            If RR = ZW_ControllerConst.RR.Request Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": REQUEST: ZW_GET_RANDOM, Frame=" & Debug_Frame(Frame))
                End If
            ElseIf RR = ZW_ControllerConst.RR.Response Then
                If Globals.gDebugLog Then
                    Util.LogDebug(gFriendlyName & ": RESPONSE: ZW_GET_RANDOM, Frame=" & Debug_Frame(Frame))
                End If
                Dim RespObj As Response_Frame_Object = Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0))
                If RespObj IsNot Nothing AndAlso RespObj.FuncID = FUNC.ZW_GET_RANDOM Then
                    RespObj.Frame = Frame
                    ' Received is set before any check, so every outcome past this point, aborted
                    ' or not, shows Received.
                    RespObj.Received = True
                    If Frame Is Nothing Then
                        Util.LogDebug("ZW_RANDOM Failed - buffer was nothing.")
                        RandomBuffer = Nothing
                        RespObj.Error_Abort = True
                        Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = RespObj
                        Exit Sub
                    End If
                    ' At least 5 bytes are needed to read the return byte at index 3 and the count
                    ' at index 4.
                    If Frame.Length < 5 Then
                        Util.LogDebug("ZW_RANDOM Failed - buffer length was too short.")
                        RandomBuffer = Nothing
                        RespObj.Error_Abort = True
                        Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = RespObj
                        Exit Sub
                    End If
                    RespObj.StatusReturn.Retrn = Frame(3)
                    If Not RespObj.StatusReturn.GET_RANDOM_Return Then
                        Util.LogDebug("ZW_RANDOM Failed - False indicated from controller: " & vblib.Hex(Frame(3)))
                        RandomBuffer = Nothing
                        RespObj.Error_Abort = True
                        Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = RespObj
                        Exit Sub
                    End If
                    RespObj.StatusReturn.Status = Frame(4)
                    ' A count of 0 is treated as a failure, even though the controller returned
                    ' true.
                    If RespObj.StatusReturn.GET_RANDOM_Status < 1 Then
                        Util.LogDebug("ZW_RANDOM Failed - Number of bytes generated invalid: " & vblib.Hex(Frame(4)))
                        RandomBuffer = Nothing
                        RespObj.Error_Abort = True
                        Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = RespObj
                        Exit Sub
                    End If
                    ' The frame must hold the count bytes starting at index 5 plus at least one
                    ' more byte. For example, a count of 8 needs a length of 14 or more, and bytes
                    ' 5 to 12 are copied.
                    If Frame.Length < RespObj.StatusReturn.GET_RANDOM_Status + 6 Then
                        Util.LogDebug("ZW_RANDOM Failed - Number of bytes generated was not in the frame: " & vblib.Hex(Frame(4)) & " called for, frame length = " & (Frame.Length - 4).ToString())
                        RandomBuffer = Nothing
                        RespObj.Error_Abort = True
                        Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = RespObj
                        Exit Sub
                    End If
                    ' This allocation is replaced below by StatusBytes itself. After a successful
                    ' copy, RandomBuffer and StatusBytes refer to the same array.
                    RandomBuffer = New Byte(RespObj.StatusReturn.GET_RANDOM_Status - 1) {}
                    Try
                        RespObj.StatusBytes = New Byte(RespObj.StatusReturn.GET_RANDOM_Status - 1) {}
                        Array.Copy(Frame, 5, RespObj.StatusBytes, 0, RespObj.StatusReturn.GET_RANDOM_Status)
                        RandomBuffer = RespObj.StatusBytes
                    Catch ex As Exception
                        Util.LogDebug("ZW_RANDOM Failed - Copying buffer exception: " & ex.Message)
                        RandomBuffer = Nothing
                        RespObj.Error_Abort = True
                        Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = RespObj
                        Exit Sub
                    End Try
                    ' Complete is reached only after RandomBuffer holds exactly the number of
                    ' bytes the controller reported.
                    RespObj.Complete = True
                    Response(ResponseKey(FUNC.ZW_GET_RANDOM, 0)) = RespObj
                End If
            End If
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception processing ZW_GET_RANDOM/" & RR.ToString() & "=" & ex.Message)
        End Try
    End Sub

End Class
End Namespace
