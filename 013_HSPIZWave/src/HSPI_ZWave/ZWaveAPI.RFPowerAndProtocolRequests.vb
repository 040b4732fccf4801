' Builds the request frames that the Z-Wave controller is sent for network updates, node protocol
' info, RF power and region, test frames, application node information and ending add, remove,
' learn and controller-change operations. Most functions fill a byte array (its own length, a
' zero, a command code, then parameters) and wrap it in a Response_Frame_Object. They queue it
' with ZWaveAPIEnqueue and return a ZW_Response_Frame_Keys built from the same FuncID and SendID,
' which callers hand to WaitForFinish and Response to get the reply. The terminate and finish subs
' skip the queue and call Transmit directly. SendTestFrame_For_Count and
' FUNC_ID_ZW_RFPowerLevelGet_SendToNode build on these requests, waiting on each reply before
' acting on it.
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums
Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI
#Region "Classes"
#Region "ZWave API CALLS"
    ''' <summary>
    ''' Returns Nothing without sending when this interface is not an inclusion controller.
    ''' Otherwise it queues the request at priority and returns its key; Silent only suppresses the
    ''' log lines.
    ''' </summary>
    Private Function FUNC_ID_ZW_RequestNetworkUpdate(Optional Silent As Boolean = False) As ZW_Response_Frame_Keys
        Dim OutgoingData(3) As Byte
        Dim O As Response_Frame_Object = Nothing
        Dim rf As New ZW_Response_Frame_Keys
        If (Not CTRL_IsInclusion) Then
            If (Not Silent) Then Call LogError("A network update was requested by interface " & gFriendlyName & ", but this interface is not an Inclusion Controller.")
            Return Nothing
        End If

        ' Keeps the frame ID in the range 1 to 255: from 255, (255 + 1) Mod 256 gives 0, which the
        ' next line turns into 1. The ID goes in the last byte and is also the SendID, so the
        ' reply is matched by it.
        ZW_RequestNetworkUpdate_FuncID = CByte((ZW_RequestNetworkUpdate_FuncID + 1) Mod 256)
        If ZW_RequestNetworkUpdate_FuncID = 0 Then ZW_RequestNetworkUpdate_FuncID = 1

        If (Not Silent) Then Call LogInfo(gFriendlyName & ": Contacting the SIS at node " & MyNetwork.SISNodeID.ToString & " to get the latest network topology.")

        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H53
            OutgoingData(3) = ZW_RequestNetworkUpdate_FuncID
            O = New Response_Frame_Object
            O.FuncID = FUNC.ZW_REQUEST_NETWORK_UPDATE
            O.SendID = ZW_RequestNetworkUpdate_FuncID
            rf.FuncID = O.FuncID
            rf.SendID = ZW_RequestNetworkUpdate_FuncID

            O.Outgoing = OutgoingData
            O.OutgoingLen = OutgoingData.Length
            ' Always queued with priority True. Unlike most requests here, Response.Reset is not
            ' called on the key first.
            Call ZWaveAPIEnqueue(O, True)
            Return rf
        Catch ex As Exception
            If (O IsNot Nothing) Then
                O.Error_Abort = True

                Return rf
            End If
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The reply key is (ZW_GET_NODE_PROTOCOL_INFO, nodeid), so a request can be waited on per
    ''' node. The shared field GetNodeProtocolInfo holds the node whose request is still
    ''' outstanding; 0 means none.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetNodeProtocolInfo(ByVal nodeid As Byte, Optional ByVal Priority As Boolean = False) As ZW_Response_Frame_Keys
        Dim OutgoingData(3) As Byte
        Dim O As Response_Frame_Object = Nothing
        Dim rf As New ZW_Response_Frame_Keys
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H41
            OutgoingData(3) = nodeid
            O = New Response_Frame_Object
            O.FuncID = FUNC.ZW_GET_NODE_PROTOCOL_INFO
            rf.FuncID = O.FuncID

            ' If another node's request is still outstanding, this polls every 10 ms for up to
            ' about 10 seconds for it to clear.
            If (GetNodeProtocolInfo <> 0) Then
                Dim BeginTime As Date = Now
                Do
                    Call DoWait(10)
                    If GetNodeProtocolInfo = 0 Then Exit Do
                    If Now.Subtract(BeginTime).TotalSeconds > 10 Then Exit Do
                Loop
                ' If it has still not cleared, the older request's response entry is flagged
                ' Error_Abort and written back, so its waiter stops instead of taking this node's
                ' reply.
                If (GetNodeProtocolInfo <> 0) Then
                    Dim R As Response_Frame_Object = Nothing
                    Dim rkey As ZW_Response_Frame_Keys = ResponseKey(FUNC.ZW_GET_NODE_PROTOCOL_INFO, GetNodeProtocolInfo)
                    R = Response(rkey)
                    If (R IsNot Nothing) Then
                        R.Error_Abort = True
                        Response(rkey) = R
                    End If
                End If
            End If
            ' Claims the shared slot for this node before queueing. The reply handling is expected
            ' to reset it to 0.
            GetNodeProtocolInfo = nodeid

            O.SendID = nodeid
            rf.SendID = O.SendID
            O.Outgoing = OutgoingData
            O.OutgoingLen = OutgoingData.Length
            O.Node_Affected = nodeid
            ' The key is reset before the request is queued, so the reset cannot happen after the
            ' reply arrives.
            Response.Reset(rf)
            Call ZWaveAPIEnqueue(O, Priority)
            Return rf
        Catch ex As Exception
            If (O IsNot Nothing) Then
                O.Error_Abort = True

                Return rf
            End If
        End Try
        Return Nothing
    End Function
#End Region
#Region "RF Power API Calls"
    ''' <summary>
    ''' Sends the level as the only parameter. FuncID is set from the literal &amp;H1E, not from a
    ''' FUNC constant. SendID is 0 and Response.Reset is not called, so the key is the same on every
    ''' call.
    ''' </summary>
    Private Function FUNC_ID_ZW_RFPowerLevelRediscoverySet(ByVal PowerLevel As ZW_POWERLEVEL_Level, Optional ByVal Priority As Boolean = False) As ZW_Response_Frame_Keys
        Dim OutgoingData(3) As Byte
        Dim O As Response_Frame_Object = Nothing
        Dim rf As New ZW_Response_Frame_Keys
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H1E
            OutgoingData(3) = PowerLevel
            O = New Response_Frame_Object
            O.FuncID = &H1E
            rf.FuncID = O.FuncID
            O.SendID = 0
            rf.SendID = O.SendID
            O.Outgoing = OutgoingData
            O.OutgoingLen = OutgoingData.Length
            Call ZWaveAPIEnqueue(O, Priority)
            Return rf
        Catch ex As Exception
            If (O IsNot Nothing) Then
                O.Error_Abort = True

                Return rf
            End If
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' A SERIAL_API_SETUP request with subcommand &amp;H40 followed by the region byte. Its key
    ''' (SERIAL_API_SETUP, 0) is the same as the one FUNC_ID_ZW_RFRegionGet uses.
    ''' </summary>
    Public Function FUNC_ID_ZW_RFRegionSet(ByVal region As ZW_REGION, Optional ByVal Priority As Boolean = False) As ZW_Response_Frame_Keys
        Dim OutgoingData(4) As Byte
        Dim O As Response_Frame_Object = Nothing
        Dim rf As New ZW_Response_Frame_Keys
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &HB
            OutgoingData(3) = &H40
            OutgoingData(4) = region
            O = New Response_Frame_Object
            O.FuncID = FUNC.SERIAL_API_SETUP
            rf.FuncID = O.FuncID
            O.SendID = 0
            rf.SendID = O.SendID
            O.Outgoing = OutgoingData
            O.OutgoingLen = OutgoingData.Length
            Response.Reset(rf)
            Call ZWaveAPIEnqueue(O, Priority)
            Return rf
        Catch ex As Exception
            If (O IsNot Nothing) Then
                O.Error_Abort = True

                Return rf
            End If
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' A SERIAL_API_SETUP request with subcommand &amp;H20 and no further parameters. The reply is
    ''' found under (SERIAL_API_SETUP, 0).
    ''' </summary>
    Public Function FUNC_ID_ZW_RFRegionGet(Optional ByVal Priority As Boolean = False) As ZW_Response_Frame_Keys
        Dim OutgoingData(3) As Byte
        Dim O As Response_Frame_Object = Nothing
        Dim rf As New ZW_Response_Frame_Keys
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &HB
            OutgoingData(3) = &H20
            O = New Response_Frame_Object
            O.FuncID = FUNC.SERIAL_API_SETUP
            rf.FuncID = O.FuncID
            O.SendID = 0
            rf.SendID = O.SendID
            O.Outgoing = OutgoingData
            O.OutgoingLen = OutgoingData.Length
            Response.Reset(rf)
            Call ZWaveAPIEnqueue(O, Priority)
            Return rf
        Catch ex As Exception
            If (O IsNot Nothing) Then
                O.Error_Abort = True

                Return rf
            End If
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Sets the controller's transmit power level, with the level as the single parameter byte.
    ''' Used by FUNC_ID_ZW_RFPowerLevelSet_ReturnNormal to go back to normal power.
    ''' </summary>
    Private Function FUNC_ID_ZW_RFPowerLevelSet(ByVal PowerLevel As ZW_POWERLEVEL_Level, Optional ByVal Priority As Boolean = False) As ZW_Response_Frame_Keys
        Dim OutgoingData(3) As Byte
        Dim O As Response_Frame_Object = Nothing
        Dim rf As New ZW_Response_Frame_Keys
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H17
            OutgoingData(3) = PowerLevel
            O = New Response_Frame_Object
            O.FuncID = FUNC.ZW_RF_POWER_LEVEL_SET
            rf.FuncID = O.FuncID
            O.SendID = 0
            rf.SendID = O.SendID
            O.Outgoing = OutgoingData
            O.OutgoingLen = OutgoingData.Length
            Response.Reset(rf)
            Call ZWaveAPIEnqueue(O, Priority)
            Return rf
        Catch ex As Exception
            If (O IsNot Nothing) Then
                O.Error_Abort = True

                Return rf
            End If
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Restores normal RF power, either at once or after waiting for the time held in
    ''' ZW_RFPowerLevelSet_ReturnNormal_Date. Every exception is swallowed, so the caller gets no
    ''' failure signal.
    ''' </summary>
    Private Sub FUNC_ID_ZW_RFPowerLevelSet_ReturnNormal()
        Try
            Dim pResult As ZW_Response_Frame_Keys
            ' With no date set, normal power is requested at priority straight away, and the sub
            ' blocks until WaitForFinish returns.
            If (ZW_RFPowerLevelSet_ReturnNormal_Date = Nothing) Then
                pResult = FUNC_ID_ZW_RFPowerLevelSet(ZW_POWERLEVEL_Level.m0_NORMAL_POWER, True)
                Call WaitForFinish(pResult, "RFPowerLevelSet Return to Normal", True, False)
            Else
                ' Polls every 50 ms. It stops when the date is cleared, when it is set to
                ' Date.MaxValue, or when Now has reached it. For example, a date 3 seconds ahead
                ' gives about 60 polls. Each of those exits still sends the normal-power request
                ' below.
                Do While True
                    Call Threading.Thread.Sleep(50)
                    If (ZW_RFPowerLevelSet_ReturnNormal_Date = Nothing) Then Exit Do
                    If (ZW_RFPowerLevelSet_ReturnNormal_Date = Date.MaxValue) Then Exit Do
                    Dim ts As TimeSpan = Now.Subtract(ZW_RFPowerLevelSet_ReturnNormal_Date)
                    If (ts.TotalMilliseconds >= 0) Then Exit Do
                Loop
                pResult = FUNC_ID_ZW_RFPowerLevelSet(ZW_POWERLEVEL_Level.m0_NORMAL_POWER, True)
                Call WaitForFinish(pResult, "RFPowerLevelSet Return to Normal", True, False)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The frame is only three bytes because the get takes no parameter. The current level is read
    ''' later from StatusReturn.RF_POWER_LEVEL_GET_Return.
    ''' </summary>
    Private Function FUNC_ID_ZW_RFPowerLevelGet(Optional ByVal Priority As Boolean = False) As ZW_Response_Frame_Keys
        Dim OutgoingData(2) As Byte
        Dim O As Response_Frame_Object = Nothing
        Dim rf As New ZW_Response_Frame_Keys
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &HBA
            O = New Response_Frame_Object
            O.FuncID = FUNC.ZW_RF_POWER_LEVEL_GET
            rf.FuncID = O.FuncID
            O.SendID = 0
            rf.SendID = O.SendID
            O.Outgoing = OutgoingData
            O.OutgoingLen = OutgoingData.Length
            Response.Reset(rf)
            Call ZWaveAPIEnqueue(O, Priority)
            Return rf
        Catch ex As Exception
            If (O IsNot Nothing) Then
                O.Error_Abort = True

                Return rf
            End If
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads the controller's current power level and sends it to the node that asked for it. The
    ''' CRC16 and security modes of the incoming frame are copied into the reply, and they stay
    ''' Undefined when ReceiveFlags is Nothing.
    ''' </summary>
    Private Sub FUNC_ID_ZW_RFPowerLevelGet_SendToNode(ByVal SendToNode As Byte, ByRef ReceiveFlags As ReceiveFlags)
        Dim pResult As ZW_Response_Frame_Keys
        Dim pObj As Response_Frame_Object = Nothing
        Dim RequestNode As Byte
        Try
            If (InvalidNode(SendToNode)) Then Exit Sub
            RequestNode = SendToNode
            Dim CRC16 As ZWCRC16Trans = ZWCRC16Trans.Undefined
            Dim Security As ZWSecureTrans = ZWSecureTrans.Undefined
            If (ReceiveFlags IsNot Nothing) Then
                If (ReceiveFlags.IsCRC16) Then CRC16 = ZWCRC16Trans.CRC16
                If (ReceiveFlags.IsSecurity()) Then Security = ZWSecureTrans.Secure
            End If
            ' Reads at priority and waits. Any failed, aborted or incomplete response, or a level
            ' above 9, ends the sub without sending anything.
            pResult = FUNC_ID_ZW_RFPowerLevelGet(True)
            If Not WaitForFinish(pResult, "FUNC_ID_ZW_RFPowerLevelGet_SendToNode", True, False) Then
                Call LogDebug("Failed to get RF Power Level to send it to requesting node " & RequestNode.ToString)
                Exit Sub
            End If
            pObj = Response(pResult)
            If (pObj Is Nothing) Then Exit Sub
            If (pObj.Error_Abort) Then Exit Sub
            If (pObj.Complete = False) Then Exit Sub
            If pObj.StatusReturn.RF_POWER_LEVEL_GET_Return > 9 Then Exit Sub
            ' Four bytes: two fixed header values, the current level in byte 2, and in byte 3 the
            ' seconds left before the level goes back to normal.
            Dim data(3) As Byte
            Dim ev As Byte() = Nothing
            data(0) = 115
            data(1) = 3
            data(2) = pObj.StatusReturn.RF_POWER_LEVEL_GET_Return
            ' Byte 3 is only worked out for a non-zero level. It stays 0 when no return date is
            ' set, when the date is Date.MaxValue, or when the date has passed.
            If (data(2) > 0) Then
                If (ZW_RFPowerLevelSet_ReturnNormal_Date = Nothing) Then
                    data(3) = 0
                ElseIf ZW_RFPowerLevelSet_ReturnNormal_Date = Date.MaxValue Then
                    data(3) = 0
                Else
                    Try
                        Dim td As Integer = ZW_RFPowerLevelSet_ReturnNormal_Date.Subtract(Now).TotalSeconds
                        If (td < 0) Then
                            data(3) = 0
                        Else
                            ' Only the low 8 bits of the seconds count are kept, so 300 seconds
                            ' left would be reported as 44.
                            data(3) = td And 255
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' Sent with the route-ack option and the security and CRC16 modes found above. The
            ' boolean result is not acted on.
            If Not MASTER_Send_Data(RequestNode, -1, data, False, CommandClasses.Types.CC_POWER_LEVEL, Nothing, ev, False, Security, CRC16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
            End If
        Catch ex As Exception
            Call LogError("Exception getting RF Power Level and Sending to Node " & RequestNode.ToString & ":=" & ex.Message)
        End Try
    End Sub
#End Region
#Region "Send Test API Calls"
    ''' <summary>
    ''' The frame carries the target node, the power level and a rolling ID. The ID becomes the
    ''' SendID, so each test frame's reply has its own key.
    ''' </summary>
    Private Function FUNC_ID_ZW_SendTestFrame(ByVal NodeID As Byte, ByVal PowerLevel As ZW_POWERLEVEL_Level, Optional ByVal Priority As Boolean = False) As ZW_Response_Frame_Keys
        Dim OutgoingData(5) As Byte
        Dim O As Response_Frame_Object = Nothing
        Dim rf As New ZW_Response_Frame_Keys
        Try

            ' Cycles the ID through 1 to 255: at 255 it is reset to 0 and then incremented to 1.
            If (SendTestFrame_FuncID = 255) Then SendTestFrame_FuncID = 0
            SendTestFrame_FuncID += 1
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &HBE
            OutgoingData(3) = NodeID
            OutgoingData(4) = PowerLevel
            OutgoingData(5) = SendTestFrame_FuncID

            O = New Response_Frame_Object
            O.FuncID = FUNC.ZW_SEND_TEST_FRAME
            rf.FuncID = O.FuncID
            O.SendID = OutgoingData(5)
            rf.SendID = O.SendID
            O.Outgoing = OutgoingData
            O.OutgoingLen = OutgoingData.Length
            Call ZWaveAPIEnqueue(O, Priority)
            Return rf
        Catch ex As Exception
            If (O IsNot Nothing) Then
                O.Error_Abort = True

                Return rf
            End If
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs one power-level test of Args.Count frames and records the outcome in the shared
    ''' Test_Results. It takes an Object so it can be started as a thread procedure, and it exits
    ''' quietly when the argument is not a clsSendTestNode.
    ''' </summary>
    Private Sub SendTestFrame_For_Count(ByVal ProcData As Object)
        Dim Args As Class_NoObfuscation.clsSendTestNode = Nothing
        Try
            Args = DirectCast(ProcData, Class_NoObfuscation.clsSendTestNode)
        Catch ex As Exception
            Args = Nothing
        End Try

        If (Args Is Nothing) Then
            Exit Sub
        End If
        Try

            ' Another test is treated as still running only if its status is in progress, it has a
            ' start time but no completion time, and it started 2 minutes ago or less. In that
            ' case this call returns without touching it; otherwise the old results are replaced.
            If (Test_Results IsNot Nothing) Then
                If Test_Results.Status = ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_FAILED Then
                ElseIf Test_Results.Status = ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_SUCCESS Then
                ElseIf Test_Results.Status = ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_INPROGRESS Then
                    If (Test_Results.Complete = Nothing) Then
                        If (Test_Results.Start = Nothing) Then
                        Else
                            Dim ts As TimeSpan = Now.Subtract(Test_Results.Start)
                            If ts.TotalMinutes <= 2 Then
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            End If

            ' Test_Results is replaced before the node check, so an invalid node leaves a fresh,
            ' unfilled result object behind.
            Test_Results = New Class_NoObfuscation.clsSendTestNode

            If (InvalidNode(Args.NodeID)) Then
                Exit Sub
            End If
            Test_Results.NodeID = Args.NodeID
            Test_Results.PowerLevel = Args.PowerLevel
            Test_Results.Start = Now
            Test_Results.Complete = Nothing
            Test_Results.Count = Args.Count
            ' A count below 1 is recorded as a failed test with no frames sent.
            If Args.Count < 1 Then
                Test_Results.Status = ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_FAILED
                Exit Sub
            End If
            Dim pResult As New ZW_Response_Frame_Keys
            Dim pObj As Response_Frame_Object = Nothing
            ' Frames are sent one at a time and each one is waited on. A frame counts as a success
            ' only if its response exists, is not aborted, is complete and reports
            ' TRANSMIT_COMPLETE_OK.
            For indx As Integer = 1 To Args.Count
                Test_Results.Status = ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_INPROGRESS
                pResult = FUNC_ID_ZW_SendTestFrame(Args.NodeID, Args.PowerLevel, Args.Priority)
                If WaitForFinish(pResult, "SendTestFrame/" & Args.NodeID.ToString & "/" & indx.ToString & "_of_" & Args.Count.ToString, False, False) Then
                    pObj = Nothing
                    pObj = Response(pResult)
                    If (pObj Is Nothing) Then
                        Continue For
                    End If
                    If (pObj.Error_Abort) Then
                        Continue For
                    End If

                    If pObj.Complete Then
                        If pObj.StatusReturn.SEND_DATA_Status = SEND_DATA_Status.TRANSMIT_COMPLETE_OK Then
                            Test_Results.Success += 1
                        End If
                    End If
                End If
            Next
            Test_Results.Complete = Now
            ' One successful frame is enough for ZW_TEST_SUCCESS. For example, 1 success out of 10
            ' still reports success, with Success = 1 and Count = 10.
            If Test_Results.Success > 0 Then
                Test_Results.Status = ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_SUCCESS
            Else
                Test_Results.Status = ZW_POWERLEVEL_TEST_NODE_RESULT.ZW_TEST_FAILED
            End If
        Catch ex As Exception
            Call LogError("Exception sending test frame to node " & Args.NodeID.ToString & ":=" & ex.Message)
        End Try
    End Sub
#End Region
#Region "Application Node Information API Calls"
    ''' <summary>
    ''' Builds the controller's command class list and sends it with
    ''' SERIAL_API_APPL_NODE_INFORMATION. The list starts with &amp;H5E and ends with &amp;HEF. In
    ''' between it holds every non-zero CommandClasses.Types value that CCUse.IsSupported accepts,
    ''' with duplicates left out.
    ''' </summary>
    Private Function FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION(Optional ByVal Priority As Boolean = False) As ZW_Response_Frame_Keys
        Dim O As Response_Frame_Object = Nothing
        Dim rf As New ZW_Response_Frame_Keys
        Call LogDebug("PROCEDURE: ApplicationNodeInformation - START")
        Try
            Dim CCList As New List(Of Byte)
            CCList.Add(CByte(&H5E))
            Dim OutgoingData() As Byte
            Dim CCArray() As Byte
            For Each CC As CommandClasses.Types In [Enum].GetValues(GetType(CommandClasses.Types))
                If CByte(CC) = 0 Then
                Else
                    ' &H5E is skipped here because it was already added as the first entry.
                    If CShort(CByte(CC)) = CShort(&H5E) Then
                        Continue For
                    End If
                    If CCUse.IsSupported(CC) Then
                        If Not CCList.Contains(CByte(CC)) Then CCList.Add(CByte(CC))
                    End If
                End If
            Next
            CCList.Add(CByte(&HEF))
            ' The array has 7 + CCList.Count elements: seven header bytes and then the list. With
            ' two supported classes the list holds 4 bytes, the array has 11 elements and byte 6
            ' is 4.
            ReDim OutgoingData(6 + CCList.Count)
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H3
            OutgoingData(3) = CByte(3)
            ' Bytes 4 and 5 depend on the controller library type. Portable and installer
            ' libraries, the static library, and all other types each get their own pair.
            Select Case m_LibType
                Case Libraries.PortableController, Libraries.InstallerController
                    OutgoingData(4) = 1
                    OutgoingData(5) = 3
                Case Libraries.StaticController
                    OutgoingData(4) = 2
                    OutgoingData(5) = 1
                Case Else
                    OutgoingData(4) = 1
                    OutgoingData(5) = 1
            End Select
            ' Convert.ToByte throws if the list ever passes 255 entries. That exception is handled
            ' by the catch below.
            OutgoingData(6) = Convert.ToByte(CCList.Count)
            ReDim CCArray(CCList.Count - 1)
            ' The ReDim above is overwritten here, because ToArray returns a new array of the
            ' list's exact size.
            CCArray = CCList.ToArray
            Array.Copy(CCArray, 0, OutgoingData, 7, CCArray.Length)
            O = New Response_Frame_Object
            O.FuncID = FUNC.SERIAL_API_APPL_NODE_INFORMATION
            rf.FuncID = O.FuncID
            ' Only the key's SendID is set; the object's SendID is left at its default.
            rf.SendID = 0
            O.Outgoing = OutgoingData
            O.OutgoingLen = OutgoingData.Length
            Call ZWaveAPIEnqueue(O, Priority)
            Return rf
        Catch ex As Exception
            If (O IsNot Nothing) Then
                O.Error_Abort = True

                Return rf
            End If
        End Try
        Return Nothing
    End Function
#End Region
#Region "Controller Change Protocol Finish API Calls"
    ''' <summary>
    ''' Sends the controller-change finish frame (mode byte 5 plus the caller's FuncID) directly
    ''' with Transmit, bypassing the queue, so nothing waits for a reply. A failed send is only
    ''' logged, and exceptions are swallowed.
    ''' </summary>
    Private Sub ControllerChangeProtocolWaitForFinish(ByVal FuncID As Byte)
        Dim OutgoingData(4) As Byte
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H4D
            OutgoingData(3) = 5
            OutgoingData(4) = FuncID
            If Not Transmit(OutgoingData, OutgoingData.Length) Then
                Call LogError(gFriendlyName & ": Error, Controller Change Protocol Finish signal failed to be sent - RESTART the controller at end of the operation.")
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same command and mode byte as ControllerChangeProtocolWaitForFinish, but without a FuncID
    ''' byte, so the frame is four bytes.
    ''' </summary>
    Private Sub ControllerChangeProtocolTerminate()
        Dim OutgoingData(3) As Byte
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H4D
            OutgoingData(3) = 5
            If Not Transmit(OutgoingData, OutgoingData.Length) Then
                Call LogError(gFriendlyName & ": Error, Controller Change Protocol Terminate signal failed to be sent - RESTART the controller at end of the operation.")
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region
#Region "Set Learn Mode Protocol Finish API Calls"

    ''' <summary>
    ''' Sends the learn-mode command with a 0 parameter straight through Transmit. A failure is only
    ''' logged.
    ''' </summary>
    Private Sub LearnModeProtocolTerminate()
        Dim OutgoingData(3) As Byte
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H50
            OutgoingData(3) = 0
            If Not Transmit(OutgoingData, OutgoingData.Length) Then
                Call LogError(gFriendlyName & ": Error, Set Learn Mode Protocol Terminate signal failed to be sent - RESTART the controller at end of the operation.")
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Add Protocol Finish API Calls"

    ''' <summary>
    ''' Add-node counterpart of ControllerChangeProtocolWaitForFinish: command &amp;H4A, mode byte 5
    ''' and the caller's FuncID, sent directly without queueing.
    ''' </summary>
    Private Sub AddProtocolWaitForFinish(ByVal FuncID As Byte)
        Dim OutgoingData(4) As Byte
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H4A
            OutgoingData(3) = 5
            OutgoingData(4) = FuncID
            If Not Transmit(OutgoingData, OutgoingData.Length) Then
                Call LogError(gFriendlyName & ": Error, Add Node Protocol Finish signal failed to be sent - RESTART the controller at end of the operation.")
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Four-byte add-node frame with mode byte 5 and no FuncID, sent directly. A failed send is
    ''' logged with a note to restart the controller.
    ''' </summary>
    Private Sub AddProtocolTerminate()
        Dim OutgoingData(3) As Byte
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H4A
            OutgoingData(3) = 5
            If Not Transmit(OutgoingData, OutgoingData.Length) Then
                Call LogError(gFriendlyName & ": Error, Add Node Protocol Terminate signal failed to be sent - RESTART the controller at end of the operation.")
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region
#Region "Remove Protocol Finish API Calls"
    ''' <summary>
    ''' Remove-node counterpart of AddProtocolTerminate using command &amp;H4B. It has no FuncID
    ''' byte, and exceptions are swallowed.
    ''' </summary>
    Private Sub RemoveProtocolTerminate()
        Dim OutgoingData(3) As Byte
        Try
            OutgoingData(0) = OutgoingData.Length
            OutgoingData(1) = 0
            OutgoingData(2) = &H4B
            OutgoingData(3) = 5
            If Not Transmit(OutgoingData, OutgoingData.Length) Then
                Call LogError(gFriendlyName & ": Error, Remove Node Protocol Terminate signal failed to be sent - RESTART the controller at end of the operation.")
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region
#End Region
End Class
End Namespace
