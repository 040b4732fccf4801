Imports System.Text
Imports System.Collections.Concurrent
Imports HomeSeerAPI
Imports Scheduler
Imports System.Security.Cryptography
Imports System.Threading

Namespace HSPI_ZWave
Partial Class ZWaveAPI

#Region "Global Variables and Types"

    Private Shared ReadOnly inCGI_Lock As New Object

#End Region


#Region "Public Methods - Actions without returns"

    ''' <summary>
    ''' Takes the inCGI busy flag, checked and set under inCGI_Lock, polling every 50 ms; False if
    ''' another caller still holds it after 3000 ms.
    ''' </summary>
    Private Function Take_inCGI() As Boolean
        Dim SW As New Stopwatch()
        SW.Start()
        Do
            SyncLock inCGI_Lock
                If Not inCGI Then
                    inCGI = True
                    Return True
                End If
            End SyncLock
            If SW.ElapsedMilliseconds > 3000 Then Return False
            DoWait(50)
        Loop
    End Function

    ''' <summary>
    ''' Reads this controller's home ID and node ID, then the protocol info of every known node, or
    ''' of NodeAdded only. Returns False if another call is still busy after 3 s, on shutdown, or if
    ''' the controller gives no answer. It returns True only after the main-interface check has run.
    ''' </summary>
    Friend Function GetControllerInfo_SimpleUpdate(ResetAllNodes As Boolean, Optional NodeAdded As Byte = 0) As Boolean

        ' This function gets the basic initialization information (Z-Wave HomeID, NodeID), and the
        ' static data from the NodeInfo table in the EEPROM, which is vales that don't change during runtime.
        ' Rather than loading the static data in the SerialAPIGetInitData call like we did with XMLs,
        ' we call a third function, ZW_GetNodeProtocolInfo - the data cannot be changed thereafter.

        ' inCGI is a busy flag shared by callers. A second caller polls every 50 ms for up to
        ' 3000 ms, then gives up without taking the flag.
        If Not Take_inCGI() Then Return False
        ' From here on, every exit must clear inCGI. Both the normal return and the ShutDown label
        ' do so, and the Catch jumps to ShutDown.
        LogDebug(gFriendlyName & ":  =============================================================")
        LogDebug(gFriendlyName & ": PROCEDURE: GetControllerInfo_Simple - START")
        Dim MayNotBeReady As Boolean = False
        Try

            ' If init started under 2000 ms ago, or has no recorded start, wait 2000 ms before
            ' sending anything.
            If initTime = Date.MinValue Then
                'This shouldn't happen, InitZWave() should have started at startup and initTime should be something.
                'for now assume that the inits are starting and it is not ready - it wouldn't have returned yet if it were.
                MayNotBeReady = True
            ElseIf Date.Now.Subtract(initTime).TotalMilliseconds < 2000 Then
                MayNotBeReady = True
            End If
            If HSPI.mvarShutDown Then GoTo ShutDown
            If MayNotBeReady Then DoWait(2000)
            ' For a Date, Nothing equals Date.MinValue. So an init time that is still unset after
            ' the wait also ends here with False.
            If initTime = Nothing Then 'may have been shutdown
                GoTo ShutDown
            End If

            Dim Temp As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            ' The frame queue may not exist yet. Poll every 20 ms until Count reaches 99, about
            ' 1980 ms, then give up.
            If FramesQ Is Nothing Then
                Dim Count As Integer = 0
                Do
                    DoWait(20)
                    Count += 1
                    If HSPI.mvarShutDown Then GoTo ShutDown
                Loop Until FramesQ IsNot Nothing Or Count > 98
            End If
            If FramesQ Is Nothing Then
                GoTo ShutDown
            End If
            ' Let pending frames drain for up to 99 x 10 ms, about 990 ms. The request below is
            ' sent even if frames remain.
            If FramesQ.Count > 0 Then
                Dim LCount As Integer = 0
                Do
                    DoWait(10)
                    If HSPI.mvarShutDown Then GoTo ShutDown
                    LCount += 1
                Loop Until FramesQ.Count < 1 Or LCount > 98
            End If

            LogDebug(gFriendlyName & ": PROCEDURE: GetControllerInfo_Simple - MEMORY_GET_ID")
            '===========================================
            '  FUNC_ID_MEMORY_GET_ID - This gets the HomeID & Node (if alreay stored in the SDK and not assigned yet, it will be 3 bytes long)

            Temp = FUNC_ID_MEMORY_GET_ID(True) 'Gets the (permanent) state of the API to send, receive, and send commands to the stick
            ' MEMORY_GET_ID is tried twice. Only a second silent reply aborts the whole procedure.
            If Not WaitForFinish(Temp, "GetControllerInfo_Simple", True) Then  'we were waiting for completion so permit delete of the response data
                LogDebug(gFriendlyName & ": The " & gFriendlyName & " interface did not respond to the request for the HomeID and Node - it may be disconnected or malfunctioning (4).")
                Temp = FUNC_ID_MEMORY_GET_ID(True) 'Gets the (permanent) state of the API to send, receive, and send commands to the stick
                If Not WaitForFinish(Temp, "GetControllerInfo_Simple", True) Then 'Not sure why we need to replicate, but seemingly we do.
                    LogError(gFriendlyName & ": The " & gFriendlyName & " interface did not respond to the request for the HomeID and Node - it may be disconnected or malfunctioning (5).")
                    GoTo ShutDown
                End If
            End If

            Dim clsNet As clsZWNetwork_V3dot0 = Nothing

            Try
                clsNet = MyNetwork()
            Catch ex As Exception
                clsNet = Nothing
            End Try

            Dim clsMaster As clsZWDataManager.clsZWStuff = Nothing

            If clsNet IsNot Nothing Then
                clsMaster = clsNet.GetStuff
            End If

            ' Every node from 1 to 232 is marked as not existing; GET_INIT_DATA below marks the
            ' controller's nodes again. Errors from the array are swallowed.
            Dim TheNode As Byte
            If ResetAllNodes Then
                For TheNode = 1 To 232
                    Try
                        If LocalRoot(TheNode) IsNot Nothing Then LocalRoot(TheNode).Exists = False
                    Catch ex As Exception
                    End Try
                Next
            End If
            'Step 2
            If HSPI.mvarShutDown Then GoTo ShutDown
            'We have the nodeid and homeid of this controller now.
            LogDebug(gFriendlyName & ": PROCEDURE: GetControllerInfo_Simple - FUNC_ID_SERIAL_API_GET_INIT_DATA")
            Temp = FUNC_ID_SERIAL_API_GET_INIT_DATA()
            If Not WaitForFinish(Temp, "GetControllerInfo_2", False) Then
                LogWarning(gFriendlyName & ": In Z-Wave init(A), no response getting initialization information.")
                GoTo ShutDown
            End If
            ' The network and data manager are fetched again after GET_INIT_DATA, and both must
            ' exist to go on. The copies from before the call are not reused.
            clsNet = Nothing
            clsMaster = Nothing

            Try
                clsNet = MyNetwork()
            Catch ex As Exception
                clsNet = Nothing
            End Try

            If clsNet IsNot Nothing Then
                clsMaster = clsNet.GetStuff
            End If

            If clsNet Is Nothing OrElse clsMaster Is Nothing Then GoTo ShutDown

            'Step 3
            'For each node, get the basic protocol information - this step is normally done in GetControllerInfo_2 (XML Files)

            If ResetAllNodes Then

                ' TheNode is a Byte that runs from 1 to 233. 233 ends the loop, well below 255, so
                ' the increment cannot overflow.
                TheNode = 1


                Do

                    If HSPI.mvarShutDown Then GoTo ShutDown
                    Try
                        ' The controller's own entry is taken from the network if present, or else
                        ' created from CTRL_Node and CTRL_HomeIDRaw. It is then queried even if
                        ' not flagged as existing.
                        If TheNode = CTRL_Node Then
                            'The SIS should add itself if it doesn't exist.
                            If MyNetwork.ZWRoot(TheNode) IsNot Nothing Then
                                If LocalRoot(TheNode) Is Nothing Then LocalRoot(TheNode) = MyNetwork.ZWRoot(TheNode)
                            End If
                            If LocalRoot(TheNode) Is Nothing Then
                                LocalRoot(TheNode) = New clsZWaveRoot_3dot0(CTRL_Node, CTRL_HomeIDRaw)
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    If LocalRoot(TheNode) IsNot Nothing Then
                        ' Only nodes flagged Exists, plus the controller, are queried. A node that
                        ' does not answer is skipped and the scan goes on.
                        If LocalRoot(TheNode).Exists Or (TheNode = CTRL_Node) Then
                            LogDebug(gFriendlyName & ": PROCEDURE: GetControllerInfo_Simple - FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO for node " & TheNode.ToString)
                            Temp = FUNC_ID_ZW_GetNodeProtocolInfo(TheNode, True)
                            WaitForFinish(Temp, "GetControllerInfo_Simple Node=" & TheNode.ToString, False)
                        End If
                    End If
                    TheNode += 1

                Loop Until TheNode > 232

            Else

                ' In single-node mode, NodeAdded must be a valid node and already have a LocalRoot
                ' entry, or no request is sent.
                If ValidNode(NodeAdded) Then
                    If LocalRoot(NodeAdded) IsNot Nothing Then
                        LogDebug(gFriendlyName & ": PROCEDURE: GetControllerInfo_Simple - FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO for node " & NodeAdded.ToString)
                        Temp = FUNC_ID_ZW_GetNodeProtocolInfo(NodeAdded, True)
                        WaitForFinish(Temp, "GetControllerInfo_Simple Node=" & NodeAdded.ToString, False)
                    End If
                End If

            End If

            ' A failed node-list update is swallowed so that the main-interface check below still
            ' runs.
            Try
                clsNet.UpdateNodeList()
                Dim i As Integer = clsNet.NodeCount
            Catch ex As Exception
            End Try
            If HSPI.mvarShutDown Then GoTo ShutDown
            'Now, update the main interface object(if alive) and call a check for objects.
            GetControllerInfo_CheckNodeInMain()
            LogDebug(gFriendlyName & ": PROCEDURE: GetControllerInfo_Simple - FINISHED OK")
            LogDebug(gFriendlyName & ":  =============================================================")
        Catch ex As Exception
            LogDebug(gFriendlyName & ": PROCEDURE: GetControllerInfo_Simple - FINISHED (ERROR): " & ex.Message)
            LogDebug(gFriendlyName & ":  =============================================================")
            GoTo ShutDown
        End Try
        inCGI = False
        Return True
ShutDown:
        inCGI = False
        LogDebug(gFriendlyName & ": PROCEDURE: GetControllerInfo_Simple - FINISHED (ERROR)")
        LogDebug(gFriendlyName & ":  =============================================================")
        Return False

    End Function

    ''' <summary>
    ''' Returns False if there is no network or data manager, if the interface cannot be removed, or
    ''' if the default command fails or is not recognised. Otherwise it returns the result of the
    ''' final GetControllerInfo.
    ''' </summary>
    Friend Function EraseController(NodeReset As Boolean, SimplyErase As Boolean, ProgramClasses As Boolean, ByRef Res As ControllerFunction) As Boolean

        LogInfo("Z-Wave Interface " & gFriendlyName & " (" & CTRL_Node.ToString & ") has been reset to its defaults.", Res)

        If MyNetwork() Is Nothing Then Return False
        ' Returns before the SetDefault call leave ControllerResetState at RESET_STARTING.
        ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_STARTING
        Dim Temp As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        'Storing these to check the main interface at the end for a restart.

        Dim clsMaster As clsZWDataManager.clsZWStuff = Nothing

        clsMaster = MyNetwork.GetStuff
        If clsMaster Is Nothing Then Return False

        ' The node ID is saved before the reset. After the reset it is used to remove this
        ' controller's old node from the interface at index 0.
        Dim OldCTRLNode As Byte = CTRL_Node

        Dim SISWasReset As Boolean = False
        Dim SIS As ZWaveAPI = Nothing
        ' SISWasReset is set when index 0 holds an interface other than this one. Only then is the
        ' old node removed from that interface afterwards.
        If Not SimplyErase Then
            'Determine if we will reset the SIS, which is always at index 0.
            SIS = clsMaster.IFace_Get_ByIndex(0)
            If SIS Is Nothing Then Return False
            If SIS.Equals(Me) = False Then
                SISWasReset = True
            End If
        End If

        'clear the app's list by sending the event
        App.DEVICE_RESET_LOCALLY_DEVICE_RESET_LOCALLY_NOTIFICATION()
        'First clear the associations
        ResetAssociations()
        'Note - we do not delete the devices of reset interfaces now.
        If Not clsMaster.IFace_Remove(CTRL_Node) Then
            'remove the interface first
            Return False
        End If

        'remove the root node's data
        For i As Integer = 0 To LocalRoot.Length - 1
            ' Every entry, including 0, is cleared. The array length stays the same.
            LocalRoot(i) = Nothing
        Next

        'reset data in the controller
        Temp = FUNC_ID_ZW_SetDefault() 'Set back to factory-programmed default state
        ' A reply whose FuncID is not in the FUNC enum is not a usable answer. The API is then
        ' shut down and False is returned.
        If System.Enum.IsDefined(GetType(Zensys.ZWave.Enums.FUNC), Temp.FuncID) Then

            If Not WaitForFinish(Temp, "EraseController_1") Then
                LogError(gFriendlyName & ": The command to set the interface to its defaults failed.", Res)
                ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_FAILED
                Return False
            Else

                If Not SimplyErase Then
                    ' Waits 10 s after the default command before anything is read back.
                    DoWait(10000)
                    ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_COMPLETE

                    If IsLinux Then 'We need to do a soft reset on Linux to see the change.
                        GetControllerInfo(True, True)
                    Else

                        ' A SIGMA_UZB on a non-Linux host is not re-read here. The final
                        ' GetControllerInfo call at the end still reads it.
                        If gInterface.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB Then

                        Else
                            GetControllerInfo(True, True)
                        End If
                    End If

                    'we need to add this back in.
                    MyNetwork.UpdateNodeList()

                    Dim NC As Integer = MyNetwork.NodeCount

                End If

            End If

        Else
            ' The serial API in the controller is a special sigma unit, very likely
            '  Needing to be restarted.
            ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_COMPLETE
            LogError("A valid function return was not received from the ERASE API call - please restart the controller.", Res)
            DoWait(5000)
            ShutDown_ZWaveAPI()

            Return False
        End If

        If Not SimplyErase Then

            Globals.DM.IFStuff_Verify()

            'first remove the old NODE from the main zwave interface
            If SISWasReset Then
                If SIS IsNot Nothing Then
                    If OldCTRLNode <> SIS.CTRL_Node Then
                        ' Removal happens only if the old node ID differs from the other
                        ' controller's own ID and is a valid node. That controller is re-read only
                        ' when the removal is confirmed.
                        If ValidNode(OldCTRLNode) Then
                            LogInfo("Removing old controller node from main interface...", Res)
                            Temp = SIS.Public_FUNC_ID_ZW_RemoveFailedNode(OldCTRLNode, False, True)
                            SIS.WaitForFinish(Temp, "EraseController_2", True, True)
                            If SIS.WaitForFinish(Temp, "EraseController_2") Then
                                SIS.GetControllerInfo(True, True)
                                SIS.MyNetwork.UpdateNodeList()
                            End If
                            Dim NC As Integer = SIS.MyNetwork.NodeCount
                        End If
                    End If
                End If
            End If

        End If

        ControllerResetState = ZW_ControllerConst.Controller_Reset_States.RESET_COMPLETE
        ' The final re-read runs on every successful path, and NodeReset is passed through to it.
        Return GetControllerInfo(True, NodeReset)

    End Function

    ''' <summary>
    ''' Queues a controller-info request for the command worker and blocks for up to 60000 ms. The
    ''' outcome is not checked.
    ''' </summary>
    Friend Sub GetControllerInfoQueued()

        Dim QE As New zwque_entry
        QE.command_type = ZW_ConstantsEnums.command_type_values.GET_CONTROLLER_INFO
        QE.response_boolean = False
        QE.dest_nodeid = CTRL_Node
        zwCmdQ.Enqueue(QE)
        ' Signals the worker waiting on ARE so that the new entry is picked up.
        ARE.Set()
        WaitForCommandCompletion(QE, 60000)

    End Sub

    Friend Sub Reset_Replication_Flags()
        Const MyProcName As String = "PROCEDURE: Reset Replication Flags"
        LogDebug(MyProcName)
    End Sub

    ''' <summary>
    ''' With no Res or no APITarget, the method exits silently and Res.Result is left unchanged. Any
    ''' status outside the four listed ones fails with an ErrorString.
    ''' </summary>
    Friend Sub Replicate_or_AddNode_Finish(ByRef Res As ControllerFunction, ByRef TheNode As Byte, RepDirection As ZW_ConstantsEnums.transfer_modes)
        If Res Is Nothing Then Exit Sub
        If Res.APITarget Is Nothing Then Exit Sub

        Dim MsgText As New StringBuilder

        Try

            Select Case m_replicationStatus
                Case ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED, ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_LEARNED_PROTOCOL_DONE,
                ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO, ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_SEND_APP_INFO
                    'valid
                Case Else
                    LogDebug("Replicate_Finish_Proc exiting due to improper status: " & m_replicationStatus.ToString)
                    Res.ErrorString = "The replication status is " & m_replicationStatus.ToString & " which is unexpected at this stage of replication or node add/remove."
                    Res.Result = False
                    Exit Sub
            End Select

            If m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO Then
                ' Only in RECEIVE_APP_INFO, wait 5000 ms before re-reading the controller.
                DoWait(5000)
                'This sleep is in place to simulate the secondary receiving and processing the single node's information before 
                'the app info notifications begin to come in.
            End If

            If MyNetwork() Is Nothing Then
                Res.ErrorString = "Replicate Finish error - could not get a reference to the Z-Wave Network"
                Res.Result = False
                Exit Sub
            End If

            'The secondary, at this stage, will be storing the new node ID somewhere and perhaps waiting for a SUC to update it.
            'our primary replication (for following SUCs) has taken place earlier.
            'now import and create or retrieve the device(s).

            Res.Status.Add("Reloading (importing) node information...")
            GetControllerInfo(True, True)

            Try
                Globals.DM.IFStuff_Verify()
            Catch ex As Exception
            End Try

            Res.Status.Add("Synchronizing node information with HomeSeer and creating new device(s) as necessary...")
            Dim dv As clsZWaveDevice
            ' RECEIVE_APP_INFO re-initialises and synchronises all devices. Every other accepted
            ' status synchronises only TheNode.
            If m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO Then
                'We got all app info in one burst, therefore:
                InitProc()
                gZWave.Devices_00_Start(False, Res, SyncType.Full, dv)
            Else
                gZWave.Devices_00_Start(False, Res, SyncType.Full, dv, TheNode)
            End If

            Check_Devices()


            'Good to go?
            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
            Res.Status.Add("Finished.")
            LogDebug("Reset Replication Flags Call 6")
            Reset_Replication_Flags()
            Res.Result = True

        Catch ex As Exception
            LogError("Exception in Replication Finish Proc: " & ex.Message)
            Res.Result = False
        End Try

    End Sub

    ''' <summary>
    ''' For a node above 0 that is listening, this loads its protocol info if its classes are
    ''' missing. If this controller is the SIS, it sends the node the SUC ID. It then synchronises
    ''' devices and re-reads the controller.
    ''' </summary>
    Friend Sub Create_Inclusion_Finish(ByRef Res As ControllerFunction, ByRef TheNode As Byte, RepDirection As ZW_ConstantsEnums.transfer_modes)

        If Res Is Nothing Then Exit Sub
        If Res.APITarget Is Nothing Then Exit Sub

        Dim MsgText As New StringBuilder

        Try

            Select Case m_replicationStatus
                Case ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED, ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_LEARNED_PROTOCOL_DONE,
                ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_RECEIVE_APP_INFO, ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_SEND_APP_INFO
                    'valid
                Case Else
                    LogDebug("Create_Inclusion_Finish exiting due to improper status: " & m_replicationStatus.ToString)
                    Res.ErrorString = "The replication status is " & m_replicationStatus.ToString & " which is unexpected at this stage of replication or node add/remove."
                    Res.Result = False
                    Exit Sub
            End Select

            If MyNetwork() Is Nothing Then
                Res.ErrorString = "Create Inclusion Finish error - could not get a reference to the Z-Wave Network"
                Res.Result = False
                Exit Sub
            End If

            If TheNode > 0 Then

                If IsListening(TheNode) Then

                    If MyNetwork.Classes_Present(TheNode) = False Then

                        Dim Temp As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_GetNodeProtocolInfo(TheNode)
                        WaitForFinish(Temp, "Replicate_Finish")
                    End If

                    ' APP_INFO_COMPLETE is set only once the classes are present. The status is
                    ' set back to REPLICATION_STARTED before the method returns.
                    If MyNetwork.Classes_Present(TheNode) Then
                        m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_APP_INFO_COMPLETE
                        Dim Msg As String = ""
                        Msg &= "Basic=" & BasicTypeName(LocalRoot(TheNode).BasicType)
                        Msg &= ", Generic=" & GenericTypeName(LocalRoot(TheNode).GenericType)
                        Msg &= ", Specific=" & SpecificTypeName(LocalRoot(TheNode).GenericType, LocalRoot(TheNode).SpecificType)
                        LogDebug("Node Info: " & Msg)
                    End If

                    If MyNetwork.SISNodeIDRetrieved = True And MyNetwork.SISNodeID = CTRL_Node Then
                        'Use the primary network helper.
                        LogInfo(gFriendlyName & " is sending its SIS Node ID to the controller at node " & TheNode.ToString, Res)
                        Dim Temp As ZW_ConstantsEnums.ZW_Response_Frame_Keys
                        Temp = New ZW_ConstantsEnums.ZW_Response_Frame_Keys
                        Temp = FUNC_ID_ZW_SendSUCID(TheNode, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)
                        WaitForFinish(Temp, "SendSUCID to " & TheNode.ToString)
                        ' The response is looked up even if the wait failed. A missing or aborted
                        ' response only logs a warning and does not stop the inclusion.
                        Dim res2 As Response_Frame_Object = Response.Item(Temp)
                        If res2 Is Nothing OrElse res2.Error_Abort Then
                            LogWarning(gFriendlyName & " transmitted its SIS Node ID to Node " & TheNode.ToString & " but an error was reported by the protocol.  Thew new controller at node " & TheNode.ToString & " may be a secondary controller and not a secondary inclusion controller.", Res, "#D58000")
                        End If
                    End If

                End If
            End If

            Try
                ' Check_Devices runs on a pool thread. It may overlap with the device
                ' synchronisation and re-read below, with no set order.
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf Check_Devices, Me)
            Catch ex As Exception
            End Try

            If TheNode > 0 Then
                Res.Status.Add("Synchronizing node information with HomeSeer and creating new device(s) as necessary...")
                ' 3.0.6.4 Fix empty imports when done in a trhead.
                gZWave.Devices_00_Start(False, Res, SyncType.Full, Nothing, TheNode)
            End If

            Res.Status.Add("Reloading (importing) node information...")
            ' The controller re-read is tried once more after 2000 ms. A second failure is not
            ' reported.
            If Not GetControllerInfo(True, True) Then
                DoWait(2000)
                GetControllerInfo(True, True)
            End If

            LogDebug(" ") ' 3.0.8.4
            LogDebug("Create_Inclusion_Finish is waiting after reloading controller info (2).")
            LogDebug(" ") ' 3.0.8.4

            Try
                Globals.DM.IFStuff_Verify()
            Catch ex As Exception
            End Try

            'Good to go?
            m_replicationStatus = ZW_ControllerConst.HOMESEER_REPLICATION_Status.REPLICATION_STARTED
            Res.Status.Add("Finished.")
            LogDebug("Reset Replication Flags Call 6-I")
            Reset_Replication_Flags()
            Res.Result = True

        Catch ex As Exception
            LogError("Exception in Create Inclusion Finish Proc: " & ex.Message)
            Res.Result = False
        End Try

    End Sub

    ''' <summary>
    ''' Res.Result is set only on an exception. A run that completes leaves it as the caller set it.
    ''' </summary>
    Friend Sub Remove_Node_Finish(ByRef Res As ControllerFunction)

        If Res Is Nothing Then Exit Sub

        Try
            Try
                Res.Status.Add("Reloading (importing) node information...")
            Catch ex As Exception
            End Try
            GetControllerInfo(False, True)
            Try
                Globals.DM.IFStuff_Verify()
            Catch ex As Exception
            End Try
            ' 3.0.6.4 Fix empty devices when done
            Check_Devices()
            ' Node 0 is passed, so no single node is targeted.
            gZWave.Devices_00_Start(False, Res, SyncType.Full, Nothing, 0)
            Reset_Replication_Flags()
        Catch ex As Exception
            Res.ErrorString = "Exception in Add_Remove_Node_Finish: " & ex.Message
            Res.Status.Add(Res.ErrorString)
            Res.Result = False
        End Try
    End Sub

    Friend Function RequestNodeNeighborUpdate_ProcessNode(ByRef dv As clsZWaveDevice, ByRef ErrorList As String,
                                                    ByRef ContinueDoo As Boolean, ByRef RemoteIFUpdated As Boolean, ByRef ReturnRouteAdded As Boolean,
                                                    ByRef TimeToWait As TimeSpan, SkipARR As Integer, Optional ByRef Res As ControllerFunction = Nothing) As ZW_ConstantsEnums.RNNU_ARR_Returns
        ' Forwards every argument and adds a fixed True before Res.
        Return Me.DS_RequestNodeNeighborUpdate_ProcessNode(dv, ErrorList, ContinueDoo,
                                                    RemoteIFUpdated, ReturnRouteAdded, TimeToWait,
                                                    SkipARR, True, Res)
    End Function

#End Region

End Class

End Namespace
