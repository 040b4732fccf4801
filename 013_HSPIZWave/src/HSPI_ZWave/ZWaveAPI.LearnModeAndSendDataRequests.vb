' Builds Z-Wave serial API request frames for route deletion, learn mode, SUC ID, factory default,
' home ID and node info storage, random bytes and node data sends, and queues them with
' ZWaveAPIEnqueue. Each builder fills a byte frame laid out as length, a 0 request byte, a
' function code, parameters and often a rolling callback ID. It wraps the frame in a
' Response_Frame_Object and returns a ZW_Response_Frame_Keys carrying the same FuncID and SendID,
' so callers can find the reply through Response and WaitForFinish. Most builders call
' Response.Reset with those keys before enqueueing, so the reply slot is cleared before the frame
' can be sent. Data sends share zw_Send_ID, which ZW_Send_ID_Inc advances under SendLock. The soft
' reset routine drains the transmit queue, writes its frame directly and, for some USB sticks on
' Windows, tears down and reinitialises the API.
Imports System.Threading
Imports System.Xml.Serialization
Imports Scheduler
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Xml.Application


Namespace HSPI_ZWave

    Partial Friend Class ZWaveAPI


        '***NOW SETUP IN THIS API******************
        '***NOW SETUP IN THIS API******************




#Region "Sorted/Not Categorized"


        ''' <summary>
        ''' Asks the controller to delete the return routes of NodeID, unless LocalRoot lists that
        ''' node as a static or primary controller. The returned keys pair
        ''' FUNC_ID_ZW_DELETE_RETURN_ROUTE with the callback ID that was just issued.
        ''' </summary>
        Private Function FUNC_ID_ZW_DeleteReturnRoute(ByVal NodeID As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim OutB(4) As Byte
            Dim myResp As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            'SET frame(0) TO length
            'SET frame(1) TO message type

            Dim zResp As Response_Frame_Object = Nothing
            Try
                ' Keeps the callback ID between 1 and 255, so 0 is never sent. For example, 254
                ' becomes 255, and 255 wraps to 0 and then becomes 1.
                If DELETE_RETURN_ROUTE_FuncID = 255 Then DELETE_RETURN_ROUTE_FuncID = 0
                DELETE_RETURN_ROUTE_FuncID += 1
                ' The five-byte frame stores its own length, 5, in byte 0.
                OutB(0) = OutB.Length
                OutB(1) = 0                 'Request
                OutB(2) = FUNC.FUNC_ID_ZW_DELETE_RETURN_ROUTE
                OutB(3) = NodeID
                OutB(4) = DELETE_RETURN_ROUTE_FuncID  'This Global is used to track DCB' Time out Timer

                zResp = New Response_Frame_Object
                zResp.FuncID = FUNC.FUNC_ID_ZW_DELETE_RETURN_ROUTE
                zResp.SendID = OutB(4)

                ' The caller gets the same FuncID/SendID pair as the queued object, which is how
                ' its response is looked up later.
                myResp.FuncID = zResp.FuncID
                myResp.SendID = OutB(4)


                zResp.Outgoing = OutB
                zResp.OutgoingLen = OutB.Length
                zResp.Node_Affected = NodeID

                ' Or evaluates both LocalRoot lookups. The callback ID has already been used up at
                ' this point, even if the request is skipped.
                If LocalRoot(NodeID).BasicType = ZW_ConstantsEnums.Basic_Device_Class_Values.BASIC_TYPE_STATIC_CONTROLLER Or LocalRoot(NodeID).BasicType = ZW_ConstantsEnums.Basic_Device_Class_Values.BASIC_TYPE_PRIMARY_CONTROLLER Then
                    Util.LogDebug("Delete Return Route called for node " & NodeID.ToString & " which is a controller - skipping request.")
                    ' The object is flagged but never enqueued, and Response.Reset is not called,
                    ' so keys are returned with no request behind them.
                    zResp.Error_Abort = True
                    Return myResp
                End If

                ' Reset comes before enqueue so that the slot is cleared before the new frame can
                ' produce a reply.
                Response.Reset(myResp) 'Reset expected response, and other flags
                ZWaveAPIEnqueue(zResp, Priority)
                Return myResp
            Catch ex As Exception
                ' Keys are returned only if the object was already created when the exception
                ' happened.
                If zResp IsNot Nothing Then
                    zResp.Error_Abort = True
                    Return myResp
                End If
            End Try
        End Function

        ''' <summary>
        ''' Works the same way as FUNC_ID_ZW_DeleteReturnRoute, but uses
        ''' FUNC_ID_ZW_DELETE_SUC_RETURN_ROUTE and its own counter, DELETE_SUC_RETURN_ROUTE_FuncID.
        ''' It also skips nodes that are static or primary controllers.
        ''' </summary>
        Private Function FUNC_ID_ZW_DeleteSUCReturnRoute(ByVal NodeID As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim OutB(4) As Byte
            Dim myResp As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            'SET frame(0) TO length
            'SET frame(1) TO message type

            Dim zResp As Response_Frame_Object = Nothing
            Try
                ' Same 1 to 255 wrap as the other counters, but separate from them, so IDs can
                ' repeat across different function codes.
                If DELETE_SUC_RETURN_ROUTE_FuncID = 255 Then DELETE_SUC_RETURN_ROUTE_FuncID = 0
                DELETE_SUC_RETURN_ROUTE_FuncID += 1
                OutB(0) = OutB.Length
                OutB(1) = 0                 'Request
                OutB(2) = FUNC.FUNC_ID_ZW_DELETE_SUC_RETURN_ROUTE
                OutB(3) = NodeID
                OutB(4) = DELETE_SUC_RETURN_ROUTE_FuncID  'This Global is used to track DCB' Time out Timer

                zResp = New Response_Frame_Object
                zResp.FuncID = FUNC.FUNC_ID_ZW_DELETE_SUC_RETURN_ROUTE
                zResp.SendID = OutB(4)

                myResp.FuncID = zResp.FuncID
                myResp.SendID = OutB(4)


                zResp.Outgoing = OutB
                zResp.OutgoingLen = OutB.Length

                zResp.Node_Affected = NodeID
                ' Node_Affected is already set on this object when the controller check skips it.
                If LocalRoot(NodeID).BasicType = ZW_ConstantsEnums.Basic_Device_Class_Values.BASIC_TYPE_STATIC_CONTROLLER Or LocalRoot(NodeID).BasicType = ZW_ConstantsEnums.Basic_Device_Class_Values.BASIC_TYPE_PRIMARY_CONTROLLER Then
                    Util.LogDebug("Delete SUC Return Route called for node " & NodeID.ToString & " which is a controller - skipping request.")
                    zResp.Error_Abort = True
                    Return myResp
                End If

                Response.Reset(myResp) 'Reset expected response, and other flags
                ZWaveAPIEnqueue(zResp, Priority)
                Return myResp
            Catch ex As Exception
                If zResp IsNot Nothing Then
                    zResp.Error_Abort = True
                    Return myResp
                End If
            End Try
        End Function

        ''' <summary>
        ''' Complete Reset interface
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub FUNC_ID_SERIAL_API_SOFT_RESET()

            ' The same message goes to the warning log and to the debug log.
            Util.LogWarning("A Z-Wave interface on the system is being restarted - some Z-Wave signals could be missed.")
            Util.LogDebug("A Z-Wave interface on the system is being restarted - some Z-Wave signals could be missed.")

            Try
                ' The queues are cleared first, and any failure here is ignored so the reset still
                ' continues.
                ClearZWQueues()
            Catch ex As Exception

            End Try

            Try
                ' Polls every 50 ms for up to about 1500 ms so that TransmitQ can drain on its
                ' own. Whatever is left after that is dequeued and thrown away.
                If Not TransmitQ Is Nothing AndAlso TransmitQ.Count > 0 Then
                    Dim st2 As New Stopwatch
                    st2.Start()
                    Do
                        Util.DoWait(50) 'wait for transmitQ to empty
                    Loop Until TransmitQ.Count < 1 Or st2.ElapsedMilliseconds > 1500
                    'now force queue to clear if nothing processed
                    Try
                        If TransmitQ.Count > 0 Then
                            Dim i As New transmitq_item
                            Do
                                ' TryDequeue writes each item into i, which is never used
                                ' afterwards. The loop exists only to empty the queue.
                                TransmitQ.TryDequeue(i)
                            Loop While TransmitQ.Count > 0
                        End If

                    Catch ex As Exception

                    End Try
                End If
            Catch ex As Exception

            End Try

            ' A three-byte frame: length 3, request 0 and the soft reset function code, with no
            ' callback ID.
            Dim b(2) As Byte
            Try
                b(0) = b.Length
                b(1) = 0
                b(2) = FUNC.FUNC_ID_SERIAL_API_SOFT_RESET
                ' Transmit sends the frame directly instead of going through ZWaveAPIEnqueue, so
                ' it does not wait behind other queued work.
                Transmit(b, 3)
            Catch ex As Exception

            End Try

            If Globals.IsWindows Then

                'A Serial_API_Soft_Reset will NOT reinitialize a UZB controller stick either, so we need to destroy the port and try it again

                Try
                    ' Only the three listed UZB interface models go through the full shutdown and
                    ' reinitialisation below. Other interfaces rely on the soft reset frame alone.
                    If gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Or gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.ZWAVE_ME_UZB Or gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.HS_UZB Then
                        Try
                            ' A shorter drain window of about 500 ms before the port is shut down.
                            If Not TransmitQ Is Nothing AndAlso TransmitQ.Count > 0 Then
                                Dim st2 As New Stopwatch
                                st2.Start()
                                Do
                                    Util.DoWait(50) 'wait for transmitQ to empty
                                Loop Until TransmitQ.Count < 1 Or st2.ElapsedMilliseconds > 500
                            End If
                        Catch ex As Exception

                        End Try
                        ShutDown_ZWaveAPI()

                        If gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then
                            Util.LogInfo(gFriendlyName & ": Sigma Designs UZB reset, waiting for reset to complete.", Nothing, "#000080")
                        End If
                        ' Waits 7000 ms after shutdown so the stick can finish resetting before
                        ' the port is opened again.
                        Util.DoWait(7000)
                        ' Clears PortInitStatus so that Init_ZWaveAPI starts from an empty
                        ' initialisation status.
                        PortInitStatus = ""

                        'clear any outstanding transmits since a reset is required for the device
                        Try
                            ' Anything queued while the stick was resetting is discarded before
                            ' reinitialisation.
                            If TransmitQ.Count > 0 Then
                                Dim i As New transmitq_item
                                Do
                                    TransmitQ.TryDequeue(i)
                                Loop While TransmitQ.Count > 0
                            End If

                        Catch ex As Exception

                        End Try

                        ' Rebuilds the API on the same interface. Each earlier step has its own
                        ' Try, so a failure in one step does not block this call.
                        Init_ZWaveAPI()

                    End If
                Catch ex As Exception

                End Try
            End If

        End Sub

        ''' <summary>
        ''' Puts the controller into the requested learn mode. The mode byte sits at index 3 and the
        ''' SET_LEARN_MODE_FuncID callback ID at index 4.
        ''' </summary>
        Private Function FUNC_ID_ZW_SetLearnMode(ByVal mode As ZW_ControllerConst.LEARN_MODE_Mode) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim OutB(4) As Byte
            Dim myResp As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            'SET frame(0) TO length
            'SET frame(1) TO message type

            Dim zResp As Response_Frame_Object = Nothing
            Try
                If SET_LEARN_MODE_FuncID = 255 Then SET_LEARN_MODE_FuncID = 0
                SET_LEARN_MODE_FuncID += 1
                OutB(0) = OutB.Length
                OutB(1) = 0                 'Request
                OutB(2) = FUNC.FUNC_ID_ZW_SET_LEARN_MODE
                OutB(3) = mode
                OutB(4) = SET_LEARN_MODE_FuncID  'This Global is used to track DCB' Time out Timer

                zResp = New Response_Frame_Object
                zResp.FuncID = FUNC.FUNC_ID_ZW_SET_LEARN_MODE
                zResp.SendID = OutB(4)

                myResp.FuncID = zResp.FuncID
                myResp.SendID = zResp.SendID

                zResp.Outgoing = OutB
                zResp.OutgoingLen = OutB.Length

                Response.Reset(myResp) 'Reset expected response, and other flags
                ' Learn mode requests are always enqueued with priority True.
                ZWaveAPIEnqueue(zResp, True)
                Return myResp
            Catch ex As Exception
                If zResp IsNot Nothing Then
                    zResp.Error_Abort = True
                    Return myResp
                End If
            End Try
        End Function

        ''' <summary>
        ''' Sends the SUC ID to ToNode with the given transmit options. The frame has six bytes,
        ''' with the callback ID last at index 5, and is always enqueued with priority.
        ''' </summary>
        Private Function FUNC_ID_ZW_SendSUCID(ByVal ToNode As Byte, TXOption As ZW_ControllerConst.transmit_options_values) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim OutB(5) As Byte
            Dim myResp As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            'SET frame(0) TO length
            'SET frame(1) TO message type

            Dim zResp As Response_Frame_Object = Nothing
            Try
                If SendSUCID_FuncID = 255 Then SendSUCID_FuncID = 0
                SendSUCID_FuncID += 1
                OutB(0) = OutB.Length
                OutB(1) = 0                 'Request
                OutB(2) = FUNC.FUNC_ID_ZW_SEND_SUC_ID
                OutB(3) = ToNode
                OutB(4) = TXOption
                OutB(5) = SendSUCID_FuncID  'This Global is used to track DCB' Time out Timer

                zResp = New Response_Frame_Object
                zResp.FuncID = FUNC.FUNC_ID_ZW_SEND_SUC_ID
                zResp.SendID = OutB(5)

                myResp.FuncID = zResp.FuncID
                myResp.SendID = zResp.SendID

                zResp.Outgoing = OutB
                zResp.OutgoingLen = OutB.Length

                Response.Reset(myResp) 'Reset expected response, and other flags
                ZWaveAPIEnqueue(zResp, True)
                Return myResp
            Catch ex As Exception
                If zResp IsNot Nothing Then
                    zResp.Error_Abort = True
                    Return myResp
                End If
            End Try
        End Function


        ''' <summary>
        ''' Resets the controller to factory defaults. It first forgets the SIS node if that node is
        ''' this controller.
        ''' </summary>
        Private Function FUNC_ID_ZW_SetDefault() As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim OutB(3) As Byte
            Dim zResp As Response_Frame_Object = Nothing
            Dim myresp As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Try
                ' The SIS node ID is cleared only when it is set and equals CTRL_Node.
                ' SISNodeIDRetrieved is cleared too, so the SIS node is looked up again
                ' afterwards.
                If MyNetwork.SISNodeID > 0 And MyNetwork.SISNodeID = CTRL_Node Then
                    MyNetwork.SISNodeID = 0
                    MyNetwork.SISNodeIDRetrieved = False
                End If
            Catch ex As Exception

            End Try
            Try
                OutB(0) = OutB.Length
                OutB(1) = 0                 'Request
                OutB(2) = FUNC.FUNC_ID_ZW_SET_DEFAULT
                ' zw_SetDefault_FuncID is sent as it is, without being advanced. The same value
                ' goes into SendID, so the reply can be matched.
                OutB(3) = zw_SetDefault_FuncID 'this will be ignored in the DCB
                zResp = New Response_Frame_Object
                zResp.FuncID = FUNC.FUNC_ID_ZW_SET_DEFAULT
                myresp.FuncID = zResp.FuncID
                myresp.SendID = zw_SetDefault_FuncID
                zResp.SendID = zw_SetDefault_FuncID

                zResp.Outgoing = OutB
                zResp.OutgoingLen = OutB.Length
                ' Unlike the route and learn mode builders, this one does not call Response.Reset
                ' before enqueueing.
                ZWaveAPIEnqueue(zResp, True)
                Return myresp
            Catch ex As Exception
                If zResp IsNot Nothing Then
                    zResp.Error_Abort = True
                    Return myresp
                End If
            End Try
        End Function

        ''' <summary>
        ''' Stores a four-byte home ID and a node ID in the controller with an eight-byte frame that
        ''' has no callback ID.
        ''' </summary>
        Private Function FUNC_ID_ZW_StoreHomeID(ByVal HID() As Byte, ByVal TheNode As Byte) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim OutB(7) As Byte
            Dim zResp As Response_Frame_Object = Nothing
            Dim myresp As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ' A null home ID, one that is not exactly 4 bytes long, or an invalid node makes the
            ' function return default keys with nothing enqueued.
            If HID Is Nothing Then Return myresp
            If Not HID.Length = 4 Then Return myresp
            If ZWave_Utils.InvalidNode(TheNode) Then Return myresp
            Try
                OutB(0) = OutB.Length
                OutB(1) = 0                 'Request
                OutB(2) = FUNC.FUNC_ID_STORE_HOMEID
                OutB(3) = HID(0)
                OutB(4) = HID(1)
                OutB(5) = HID(2)
                OutB(6) = HID(3)
                OutB(7) = TheNode
                zResp = New Response_Frame_Object
                zResp.FuncID = FUNC.FUNC_ID_STORE_HOMEID
                ' SendID 0 matches the frame, which carries no callback byte, so only the FuncID
                ' identifies the reply.
                zResp.SendID = 0
                myresp.FuncID = zResp.FuncID
                myresp.SendID = zResp.SendID

                zResp.Outgoing = OutB
                zResp.OutgoingLen = OutB.Length
                ZWaveAPIEnqueue(zResp, True)
                Return myresp

            Catch ex As Exception
                If zResp IsNot Nothing Then
                    zResp.Error_Abort = True
                    Return myresp
                End If
            End Try
        End Function

        ''' <summary>
        ''' Not Supported on most Z-stick (some later), UZB sticks and on some real SIS like HS3MUS 1.06/2.01, 4.92/5.30
        ''' </summary>
        ''' <param name="TheNode"></param>
        ''' <param name="Capability"></param>
        ''' <param name="Security"></param>
        ''' <param name="Reserved"></param>
        ''' <param name="Basic"></param>
        ''' <param name="Generic"></param>
        ''' <param name="Specific"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function FUNC_ID_ZW_StoreNodeInfo(ByVal TheNode As Byte, ByVal Capability As Byte, ByVal Security As Byte, ByVal Reserved As Byte, ByVal Basic As Byte, ByVal Generic As Byte, ByVal Specific As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ' The eleven-byte frame is laid out as node, capability, security, reserved, basic,
            ' generic and specific class bytes, followed by the STORE_NODEINFO_FuncID callback ID
            ' at index 10.
            Dim OutB(10) As Byte
            Dim zResp As Response_Frame_Object = Nothing
            Dim myresp As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ' An invalid node returns default keys, and no request is queued.
            If ZWave_Utils.InvalidNode(TheNode) Then Return myresp
            Try
                If STORE_NODEINFO_FuncID = 255 Then STORE_NODEINFO_FuncID = 0
                STORE_NODEINFO_FuncID += 1
                OutB(0) = OutB.Length
                OutB(1) = 0                 'Request
                OutB(2) = FUNC.FUNC_ID_STORE_NODEINFO
                OutB(3) = TheNode
                OutB(4) = Capability
                OutB(5) = Security
                OutB(6) = Reserved
                OutB(7) = Basic
                OutB(8) = Generic
                OutB(9) = Specific
                OutB(10) = STORE_NODEINFO_FuncID

                zResp = New Response_Frame_Object
                zResp.FuncID = FUNC.FUNC_ID_STORE_NODEINFO
                zResp.SendID = STORE_NODEINFO_FuncID
                myresp.FuncID = zResp.FuncID
                myresp.SendID = zResp.SendID


                zResp.Outgoing = OutB
                zResp.OutgoingLen = OutB.Length


                ZWaveAPIEnqueue(zResp, Priority)
                Return myresp

            Catch ex As Exception
                If zResp IsNot Nothing Then
                    zResp.Error_Abort = True
                    Return myresp
                End If
            End Try
        End Function

        ''' <summary>
        ''' Asks the controller for NumBytes random bytes with a four-byte frame that has no
        ''' callback ID. The returned SendID is 0, so the reply is matched by FuncID alone.
        ''' </summary>
        Private Function FUNC_ID_ZW_GET_RANDOM(ByVal NumBytes As Byte, Optional ByVal Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim OutB(3) As Byte
            Dim myresp As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim zResp As Response_Frame_Object = Nothing
            Try
                OutB(0) = OutB.Length
                OutB(1) = 0                 'Request
                OutB(2) = FUNC.FUNC_ID_ZW_GET_RANDOM
                OutB(3) = NumBytes

                zResp = New Response_Frame_Object
                zResp.FuncID = FUNC.FUNC_ID_ZW_GET_RANDOM
                myresp.FuncID = zResp.FuncID
                myresp.SendID = 0
                zResp.Outgoing = OutB
                zResp.OutgoingLen = OutB.Length

                ZWaveAPIEnqueue(zResp, Priority)
                Return myresp
            Catch ex As Exception
                If zResp IsNot Nothing Then
                    zResp.Error_Abort = True
                    Return myresp
                End If
            End Try
        End Function

        ''' <summary>
        ''' Add on for support of meta_frames into controller
        ''' </summary>
        ''' <param name="nodeid"></param>
        ''' <param name="frame"></param>
        ''' <param name="txoptions"></param>
        ''' <param name="Priority"></param>
        ''' <param name="WaitLonger"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function FUNC_ID_ZW_SEND_DATA_META(nodeid As Byte, frame() As Byte, txoptions As ZW_ControllerConst.transmit_options_values, Optional Priority As Boolean = False, Optional WaitLonger As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

            ' A null or empty payload returns Nothing without building a frame.
            If frame Is Nothing Then Return Nothing
            If frame.Length < 1 Then Return Nothing
            'setup the frame
            'SET frame(0) TO length
            'SET frame(1) TO message type

            Dim zResp As Response_Frame_Object = Nothing

            Dim myresp As ZW_ConstantsEnums.ZW_Response_Frame_Keys

            Try
                ' The buffer holds 8 bytes of header and trailer plus the payload. Only indx + 2
                ' bytes are counted as the outgoing frame.
                Dim OutB(7 + frame.Length) As Byte
                Dim indx As Integer

                OutB(1) = 0                 'Request
                OutB(2) = FUNC.FUNC_ID_ZW_SEND_DATA_META
                OutB(3) = nodeid

                ' Convert.ToByte throws for a payload longer than 255 bytes, so such frames end up
                ' in the Catch block.
                OutB(4) = Convert.ToByte(frame.Length)

                'SET rH to 5th Position in frame to start filling
                indx = 5

                'START REPEAT LOOP
                If frame.Length > 0 Then
                    For i As Integer = 0 To frame.Length - 1
                        OutB(indx) = frame(i)
                        indx += 1
                    Next
                End If

                ' indx now points just past the payload. For example, a 3-byte payload fills
                ' indices 5 to 7 and leaves indx at 8 for the transmit options.
                OutB(indx) = txoptions

                ' Only the increment and the copy of zw_Send_ID are locked here. Building and
                ' enqueueing the frame happen outside SendLock.
                SyncLock SendLock
                    ZW_Send_ID_Inc()
                    OutB(indx + 1) = zw_Send_ID  'This Global is used to track DCB' Time out Timer
                End SyncLock
                ' The length byte counts bytes 0 to indx + 1. For a 3-byte payload that is 10, so
                ' the last byte of the 11-byte buffer is not sent.
                OutB(0) = Convert.ToByte(indx + 2) 'length

                zResp = New Response_Frame_Object
                zResp.FuncID = FUNC.FUNC_ID_ZW_SEND_DATA_META
                myresp.FuncID = zResp.FuncID
                zResp.SendID = OutB(indx + 1)
                myresp.SendID = OutB(indx + 1)
                zResp.Outgoing = OutB
                zResp.OutgoingLen = indx + 2
                zResp.Node_Affected = nodeid
                If frame IsNot Nothing Then
                    If frame.Length > 0 Then
                        ' The first payload byte is recorded as Command on the response object.
                        zResp.Command = frame(0)
                    End If
                End If


                ' WaitLonger raises FuncTimeout to 15000 for replies that are slow to arrive.
                If WaitLonger Then zResp.FuncTimeout = 15 * 1000

                Response.Reset(myresp) 'Reset expected response, and other flags
                ZWaveAPIEnqueue(zResp, Priority)
                Return myresp

            Catch ex As Exception
                If zResp IsNot Nothing Then
                    zResp.Error_Abort = True
                    Return myresp
                End If

            End Try

        End Function

        ''' <summary>
        ''' Advances the shared zw_Send_ID from 255 back to 1, so its values run from 1 to 255 and 0
        ''' is never used. Callers hold SendLock while calling it.
        ''' </summary>
        Private Sub ZW_Send_ID_Inc()
            Try
                If zw_Send_ID = 255 Then
                    zw_Send_ID = 1
                Else
                    zw_Send_ID += 1
                End If

            Catch ex As Exception
                zw_Send_ID = 1
            End Try

        End Sub

        ''' <summary>
        ''' Returns a CRC-16 over all but the last two bytes of cmd, high byte first. For example, a
        ''' CRC of &amp;H1234 gives {&amp;H12, &amp;H34}. cmd must hold 2 to 257 bytes, or CByte
        ''' throws.
        ''' </summary>
        Private Function CalculateCRC16Checksum(cmd() As Byte) As Byte()

            'ASSUMPTION: cmd array has enough space at the end for the CRC :) 

            Dim crc As UInt16 = Tools.ZW_CreateCrc16(Nothing, 0, cmd, CByte(cmd.Length - 2))

            Return New Byte() {Convert.ToByte(crc >> 8), Convert.ToByte(crc And 255)}

        End Function

        ''' <summary>
        ''' Send a raw byte array to a node.  Frame(1) is where things start to get interesting.
        ''' </summary>
        ''' <param name="nodeid">0 to 232</param>
        ''' <param name="frame">This will always be one or more bytes, as it is generally assumed you're talking to ZW_CmdClass_Handler.Send_Data
        ''' as an external entry.  Internally, anything is possible here as you're sending a FUNC_ID_ZW_SEND_DATA to a node.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function FUNC_ID_ZW_SEND_DATA(nodeid As Byte, frame() As Byte, txoptions As ZW_ControllerConst.transmit_options_values, Optional Priority As Boolean = False, Optional WaitLonger As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

            If frame Is Nothing Then Return Nothing
            If frame.Length < 1 Then Return Nothing
            ' The whole build, ID increment and enqueue run under SendLock. Concurrent senders
            ' therefore get distinct zw_Send_ID values and enqueue in the same order as their IDs.
            SyncLock SendLock
                'setup the frame
                'SET frame(0) TO length
                'SET frame(1) TO message type


                Dim zResp As Response_Frame_Object = Nothing

                Dim myresp As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
                ' The object is created before the Try, so the Catch block can always flag it and
                ' return the keys.
                zResp = New Response_Frame_Object
                Try
                    ' Same layout as the meta variant: 8 bytes plus the payload, of which indx + 2
                    ' are used as OutgoingLen.
                    Dim OutB(7 + frame.Length) As Byte

                    Dim indx As Integer

                    OutB(1) = 0                 'Request
                    OutB(2) = FUNC.FUNC_ID_ZW_SEND_DATA
                    OutB(3) = nodeid

                    OutB(4) = Convert.ToByte(frame.Length)

                    'SET rH to 5th Position in frame to start filling
                    indx = 5

                    'START REPEAT LOOP
                    If frame.Length > 0 Then
                        For i As Integer = 0 To frame.Length - 1
                            OutB(indx) = frame(i)
                            indx += 1
                        Next
                    End If

                    OutB(indx) = txoptions

                    ' The ID is incremented inside the outer SendLock, so its value cannot change
                    ' between the increment and its copy into the frame.
                    ZW_Send_ID_Inc()
                    OutB(indx + 1) = zw_Send_ID  'This Global is used to track DCB' Time out Timer
                    OutB(0) = Convert.ToByte(indx + 2) 'length


                    zResp.FuncID = FUNC.FUNC_ID_ZW_SEND_DATA
                    myresp.FuncID = FUNC.FUNC_ID_ZW_SEND_DATA
                    myresp.SendID = OutB(indx + 1)
                    ' The status starts at WAIT, so anyone waiting sees a pending state until the
                    ' reply arrives.
                    zResp.StatusReturn.Status = XmlConfigData.cConfigDataIndex.zStatusTypes.WAIT
                    zResp.SendID = OutB(indx + 1)
                    zResp.Outgoing = OutB
                    zResp.OutgoingLen = indx + 2
                    zResp.Node_Affected = nodeid
                    If frame IsNot Nothing Then
                        If frame.Length > 0 Then
                            zResp.Command = frame(0)
                        End If
                    End If


                    ' Same 15000 FuncTimeout override as the meta send.
                    If WaitLonger Then zResp.FuncTimeout = 15 * 1000

                    Response.Reset(myresp) 'Reset expected response, and other flags
                    ZWaveAPIEnqueue(zResp, Priority)
                    Return myresp

                Catch ex As Exception
                    If zResp IsNot Nothing Then
                        zResp.Error_Abort = True
                        Return myresp
                    End If

                End Try

            End SyncLock

        End Function


        ''' <summary>
        ''' Sends node information synchronously. It builds and queues the request, blocks in
        ''' WaitForFinish and then reports whether the matching response object completed.
        ''' </summary>
        Friend Function Public_FUNC_ID_ZW_SEND_NODE_INFORMATION(ByVal DestinationNode As Byte, txoptions As ZW_ControllerConst.transmit_options_values, Optional Priority As Boolean = False) As Boolean

            Dim Resp As Response_Frame_Object = Nothing
            Dim myresp As ZW_ConstantsEnums.ZW_Response_Frame_Keys


            myresp = FUNC_ID_ZW_SEND_NODE_INFORMATION(DestinationNode, txoptions, Priority)

            ' If the wait fails, the function returns False and never looks up the response.
            If Not WaitForFinish(myresp, "Public_FUNC_ID_ZW_SEND_NODE_INFORMATION", True, False) Then
                Return False
            End If

            ' The response is looked up with the FuncID/SendID keys from the send. A missing entry
            ' counts as a failure.
            Resp = Response(myresp)

            If Resp Is Nothing Then Return False

            Return Resp.Complete

        End Function

        ''' <summary>
        ''' </summary>
        ''' <param name="DestinationNode"></param>
        ''' <param name="txoptions">As of SDK 6.6 this should be set to &H1 (transmit_options_ack) according to specifications</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function FUNC_ID_ZW_SEND_NODE_INFORMATION(ByVal DestinationNode As Byte, txoptions As ZW_ControllerConst.transmit_options_values, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

            Dim myResp As ZW_ConstantsEnums.ZW_Response_Frame_Keys

            Dim OutB(19) As Byte
            OutB(0) = &H1
            OutB(1) = &H1
            OutB(2) = &HC9
            OutB(3) = &HC
            OutB(4) = &H0
            OutB(5) = &H10
            OutB(6) = &H3
            OutB(7) = &H25
            OutB(8) = &H27
            OutB(9) = &H2B
            OutB(10) = &H2C
            OutB(11) = &H85
            OutB(12) = &H72
            OutB(13) = &H86
            OutB(14) = &H91
            OutB(15) = &H77
            OutB(16) = &H73
            OutB(17) = &HEF
            OutB(18) = &H82
            OutB(19) = &H55
            ' The payload is a fixed 20-byte frame sent to DestinationNode through FUNC_ID_ZW_SEND_DATA.
            ' It shares SendLock and zw_Send_ID with every other data frame.
            myResp = FUNC_ID_ZW_SEND_DATA(DestinationNode, OutB, txoptions, Priority, False)


            Return myResp

        End Function

        ''' <summary>
        ''' Sends node information through the controller function FUNC_ID_ZW_SEND_NODE_INFORMATION
        ''' instead of through a data frame. The frame has six bytes, with the
        ''' SEND_NODE_INFORMATION_FuncID callback ID at index 5.
        ''' </summary>
        Private Function FUNC_ID_ZW_SEND_NODE_INFORMATION_CONTROLLER(ByVal DestinationNode As Byte, txoptions As ZW_ControllerConst.transmit_options_values, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim OutB(5) As Byte
            Dim myResp As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
            'SET frame(0) TO length
            'SET frame(1) TO message type

            Dim zResp As Response_Frame_Object = Nothing
            Try
                If SEND_NODE_INFORMATION_FuncID = 255 Then SEND_NODE_INFORMATION_FuncID = 0
                SEND_NODE_INFORMATION_FuncID += 1
                OutB(0) = OutB.Length
                OutB(1) = 0                 'Request
                OutB(2) = FUNC.FUNC_ID_ZW_SEND_NODE_INFORMATION
                ' A destination of 0 is replaced with 255. The changed value is also what gets
                ' recorded in Node_Affected.
                If DestinationNode = 0 Then DestinationNode = 255 'this wont work in SIS
                OutB(3) = DestinationNode
                OutB(4) = txoptions
                OutB(5) = SEND_NODE_INFORMATION_FuncID  'This Global is used to track DCB' Time out Timer

                zResp = New Response_Frame_Object
                zResp.FuncID = FUNC.FUNC_ID_ZW_SEND_NODE_INFORMATION
                zResp.SendID = OutB(5)

                myResp.FuncID = zResp.FuncID
                myResp.SendID = OutB(5)

                zResp.Outgoing = OutB
                zResp.OutgoingLen = OutB.Length
                zResp.Node_Affected = DestinationNode

                Response.Reset(myResp) 'Reset expected response, and other flags
                ' Priority is passed through from the caller, so the request is queued normally
                ' unless the caller asks for priority.
                ZWaveAPIEnqueue(zResp, Priority)
                Return myResp
            Catch ex As Exception
                If zResp IsNot Nothing Then
                    zResp.Error_Abort = True
                    Return myResp
                End If
            End Try
        End Function


#End Region

    End Class

End Namespace
