' Handles inclusion-controller frames from other controllers, acknowledges transport-service
' segments, and runs node level polls and neighbor-update optimizations through the command queue.
' It also writes a stored node's information into an installer-library interface.
' Request_Node_Level and Optimize_Node follow the same pattern: build a zwque_entry, put it on
' zwCmdQ, call ARE.Set, then poll the entry's completed flag until a time budget runs out. Each
' then turns the entry's returned_level into its own result enum. Add_Node_to_Installer_Interface
' first waits up to about four seconds for the transmit and API queues to empty, then stores the
' node information and retries once if that fails.
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.BasicApplication
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums

Namespace HSPI_ZWave
Partial Class ZWaveAPI

#Region "Separate Threads and Events"

    ''' <summary>
    ''' Reads its fields by fixed position: byte 4 is sent back in the reply, and byte 7 selects the
    ''' layout. For value 1, the session id is at byte 8 and the step id at byte 9. For value 2, the
    ''' step id is at byte 8 and the status at byte 9. Any exception, including an index error from
    ''' a frame that is too short, is swallowed, so a bad frame is dropped silently.
    ''' </summary>
    Private Sub InclusionTH(ByVal frame As Byte())
        Try
            Dim cmdClass As Byte = frame(4)
            Select Case frame(7)
                Case 1
                    Dim sessionId As Byte = frame(8)
                    Dim stepId As ZW_ConstantsEnums.ZW_INCLUSION_STEPID = frame(9)
                    Select Case stepId
                        Case ZW_ConstantsEnums.ZW_INCLUSION_STEPID.PROXY_INCLUSION
                            ' Waits two seconds, reloads controller information, then starts a
                            ' device import tagged with the incoming session id. The reply below
                            ' is built only after Devices_00_Start returns.
                            System.Threading.Thread.Sleep(2000)

                            GetControllerInfo(True, True)

                            gZWave.Devices_00_Start(True, Nothing, SyncType.From_Import, Nothing, sessionId)
                            ' The COMPLETE reply has status 1 and echoes the received step id. It
                            ' is converted to bytes by assignment and sent S2-secured with the
                            ' route-ack option, with byte 4 of the incoming frame as
                            ' MASTER_Send_Data's first argument.
                            Dim complete As New COMMAND_CLASS_INCLUSION_CONTROLLER.COMPLETE()
                            complete.status = 1

                            complete.stepId = stepId
                            Dim paramsNode() As Byte = complete
                            MASTER_Send_Data(cmdClass, 0, paramsNode, False, Command_Classes.INCLUSION_CONTROLLER, Nothing, Nothing, False, ZW_ConstantsEnums.ZWSecureTrans.SecureS2, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                        Case ZW_ConstantsEnums.ZW_INCLUSION_STEPID.PROXY_INCLUSION_REPLACE
                        Case ZW_ConstantsEnums.ZW_INCLUSION_STEPID.S0_INCLUSION
                    End Select

                Case 2
                    Dim stepId As ZW_ConstantsEnums.ZW_INCLUSION_STEPID = frame(8)
                    Dim inclusionStatus As ZW_ConstantsEnums.ZW_INCLUSION_COMPLETE_STATUS = frame(9)
                    If inclusionStatus = ZW_ConstantsEnums.ZW_INCLUSION_COMPLETE_STATUS.STEP_OK Then
                        Select Case stepId
                            Case ZW_ConstantsEnums.ZW_INCLUSION_STEPID.PROXY_INCLUSION
                            Case ZW_ConstantsEnums.ZW_INCLUSION_STEPID.PROXY_INCLUSION_REPLACE
                            Case ZW_ConstantsEnums.ZW_INCLUSION_STEPID.S0_INCLUSION
                        End Select
                    End If
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds a Transport Service V2 segment-complete command carrying the caller's session id in
    ''' properties2, converts it to bytes and sends it to nodeid through FUNC_ID_ZW_SEND_DATA with
    ''' the route-ack option. Send errors are swallowed, so the caller gets no sign of failure.
    ''' </summary>
    Private Sub TransportSendSegmentComplete(ByVal nodeid As Byte, sessionid As Byte)
        Try
            Dim FirstSegmentComplete As New COMMAND_CLASS_TRANSPORT_SERVICE_V2.COMMAND_SEGMENT_COMPLETE
            FirstSegmentComplete.properties2.sessionId = sessionid
            Dim buf = CType(FirstSegmentComplete, Byte())
            FUNC_ID_ZW_SEND_DATA(nodeid, buf, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
        Catch ex As Exception

        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Returns Device_not_found when zd is Nothing or its node ID is invalid. Returns
    ''' Error_Occurred for a manufacturer-26 node that IgnoreHAIL reports. With DoNotWait, it queues
    ''' a POLL_NODE entry on zwPollDeviceQ and returns at once. Otherwise it queues GET_NODE_LEVEL
    ''' on zwCmdQ and blocks the calling thread for up to ten seconds waiting for the result.
    ''' </summary>
    Friend Function Request_Node_Level(ByRef zd As clsZWaveDevice, Optional ByVal DoNotWait As Boolean = False, Optional ByVal WaitBeforeRequest As Boolean = False) As IPlugInAPI.PollResultInfo
        Dim zep As zwque_entry = New zwque_entry
        Dim PollResult As New IPlugInAPI.PollResultInfo

        PollResult = Nothing

        Dim sw As New Stopwatch

        PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Unknown

        If zd Is Nothing Then

            Util.LogWarning("A request to get a Z-Wave node level (1) did not complete because the device reference passed was nothing.")
            PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Device_not_found
            Return PollResult

        Else

            Dim nodeMasterID As Byte = zd.Node_ID

            If (InvalidNode(nodeMasterID)) Then
                Util.LogWarning("A request to get a Z-Wave node level (2) did not complete because the node ID could not be determined for " & Util.DeviceName(zd.dvRef))
                PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Device_not_found
                Return PollResult

            Else

                ' The alarm-operation guard applies only when the node's local root exists and the
                ' device's manufacturer ID is 26; other nodes skip straight to queuing.
                If (LocalRoot(nodeMasterID) IsNot Nothing) Then
                    If (LocalRoot(nodeMasterID).Exists) Then
                        If (zd.ZWRoot.Manufacturer_ID = 26) Then
                            If (gZWave.IgnoreHAIL(nodeMasterID)) Then
                                Util.LogWarning("A request to get a Z-Wave node level did not complete because the device referenced is currently a part of an Alarm operation.")
                                PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Error_Occurred
                                Return PollResult
                            End If
                        End If
                    End If
                End If

                ' Time budget, in milliseconds, for the blocking path; the DoNotWait path never
                ' uses it.
                Dim wait As Integer = 10000

                Try

                    ' The command type decides which consumer handles the entry: POLL_NODE goes
                    ' with zwPollDeviceQ below, GET_NODE_LEVEL with zwCmdQ.
                    If (DoNotWait) Then
                        zep.command_type = ZW_ConstantsEnums.command_type_values.POLL_NODE
                    Else
                        zep.command_type = ZW_ConstantsEnums.command_type_values.GET_NODE_LEVEL
                    End If

                    zep.zd = zd
                    zep.NodeID = nodeMasterID

                    Try
                        Util.LogDebug("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & zep.command_type.ToString & " command from Request_Node_Level for node " & zep.NodeID.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
                    Catch

                    End Try

                    ' Set before the DoNotWait branch, so both queue paths get the four-second
                    ' ExecuteAfter stamp.
                    If (WaitBeforeRequest) Then
                        zep.ExecuteAfter = Date.Now.AddMilliseconds(4000)
                    End If

                    ' Fire-and-forget path: the returned result carries no Value, and the caller
                    ' cannot see when the poll finishes.
                    If (DoNotWait) Then
                        zwPollDeviceQ.Enqueue(zep)

                        PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Complete_Polling_Later_Waiting
                        Return PollResult

                    End If

                    ' The entry is enqueued before ARE.Set is called, so whatever the signal wakes
                    ' already finds it in the queue.
                    zwCmdQ.Enqueue(zep)
                    ARE.Set()

                    ' Checks completed every 10 ms. If ten seconds pass first, the caller gets
                    ' Complete_Polling_Later_Waiting with no Value, and the entry is left for the
                    ' queue to finish later.
                    sw.Start()
                    Do
                        If zep.completed Then
                            Exit Do
                        End If
                        Thread.Sleep(10)
                    Loop While sw.ElapsedMilliseconds < wait

                    If (sw.ElapsedMilliseconds >= wait) Then

                        PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Complete_Polling_Later_Waiting
                        Return PollResult

                    End If

                    ' Negative returned_level values are status codes: -2 means waiting, -3
                    ' asleep, -4 error and -5 communication failure. Anything else, including
                    ' other negatives, counts as a real level; for example, 99 gives Complete with
                    ' Value 99.
                    If (zep.returned_level = -2) Then

                        PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Complete_Polling_Later_Waiting
                        PollResult.Value = zep.returned_level
                        Return PollResult

                    ElseIf (zep.returned_level = -3) Then

                        PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Device_Asleep
                        PollResult.Value = zep.returned_level
                        Return PollResult

                    ElseIf (zep.returned_level = -4) Then

                        PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Error_Occurred
                        PollResult.Value = zep.returned_level
                        Return PollResult

                    ElseIf (zep.returned_level = -5) Then

                        PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Comm_Failure
                        PollResult.Value = zep.returned_level
                        Return PollResult

                    Else

                        PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Complete
                        PollResult.Value = zep.returned_level
                        Return PollResult

                    End If

                Catch exa As ThreadAbortException

                Catch ex As Exception
                    ' Any other exception is logged and reported as Error_Occurred; the entry may
                    ' still be in the queue.
                    Util.LogError("Z-Wave GetNodeLevel error " & ex.Message)
                    PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Error_Occurred
                    Return PollResult
                End Try

            End If

        End If

        ' Only reachable after the empty ThreadAbortException handler, because every other path
        ' returns earlier.
        PollResult.Result = HomeSeerAPI.IPlugInAPI.enumPollResult.Unknown
        Return PollResult

    End Function


    ''' <summary>
    ''' Runs a neighbor update, optionally followed by Add Return Route, for a root node, either
    ''' directly or through zwCmdQ. Invalid_Environment is returned if the root device or its ZWData
    ''' or API is missing, if the API is not fully initialised, if the node ID does not match, or if
    ''' the device is a child. Unless DoNonListener is set, non-listening nodes are also rejected.
    ''' Unexpected exceptions are logged and give Unknown.
    ''' </summary>
    Friend Function Optimize_Node(ByVal nodeid As Byte, ByVal SkipARR As Boolean, Optional Quietly As Boolean = False, Optional DoNonListener As Boolean = False, Optional NoQueue As Boolean = False) As ZW_ConstantsEnums.RNNU_ARR_Returns

        'Adds an optimization to the command queue so that when the command queue is ready, it will be processed.
        'Optimization is disabled for Non Listening Sensors.

        Try

            Dim cZ As clsZWaveDevice = Nothing

            cZ = gZWave.Find_Root_Device_Using_ZWave_NodeID(nodeid)

            If (cZ Is Nothing) Then
                Return ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment

            ElseIf (cZ.ZWData Is Nothing) Then
                Return ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment

            ElseIf (cZ.API Is Nothing) Then
                Return ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment

            ElseIf (cZ.API.InitFull = False) Then
                Return ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment

            ElseIf (Not cZ.Node_ID = nodeid) Then
                Return ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment

            ElseIf (cZ.CHILD) Then
                Return ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment

            End If

            ' With DoNonListener False, three checks apply: the node must be a listener, must have
            ' a LocalRoot entry, and must not be flagged IgnorantNonListener.
            If (DoNonListener = False) Then
                If (Not gZWave.IsListener(cZ)) Then
                    Return ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment

                ElseIf (cZ.API.LocalRoot(nodeid) Is Nothing) Then
                    Return ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment

                ElseIf (cZ.ZWRoot.IgnorantNonListener) Then
                    Return ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment

                End If
            End If

            If (InvalidNode(nodeid)) Then
                Return ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment
            End If

            ' A single 105-second budget serves both paths. It is passed to the direct processing
            ' call and also bounds the wait loop on the queued path.
            Dim ts As New TimeSpan(0, 0, 105)

            ' Static and remote controllers never get Add Return Route: SkipARR is forced True for
            ' them even when the caller asked for it.
            If (SkipARR = False) Then

                If (cZ.API.LocalRoot(cZ.Node_ID).GenericType = GenericDevices.Types.Static_Controller Or
                    cZ.API.LocalRoot(cZ.Node_ID).GenericType = GenericDevices.Types.Remote_Controller) Then

                    SkipARR = True

                End If

            End If

            Dim complete As Boolean = True
            Dim message As String = ""
            Dim ReturnCode As ZW_ConstantsEnums.RNNU_ARR_Returns

            ' NoQueue runs the update on the caller's thread, passing SkipARR as 1 or 0. An
            ' exception from that call becomes Invalid_Environment and then goes through the same
            ' logging and neighbor refresh below.
            If (NoQueue = True) Then

                Try

                    ReturnCode = DS_RequestNodeNeighborUpdate_ProcessNode(cZ, message, complete, Nothing, Nothing, ts, Util.IIf(SkipARR, 1, 0), Quietly)

                Catch
                    ReturnCode = ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment

                End Try

            Else

                ' Quietly and SkipARR together choose one of four command types. For example,
                ' Quietly True with SkipARR False gives
                ' REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly. The response fields are cleared so
                ' that stale values cannot be read back.
                Dim zep As zwque_entry = New zwque_entry
                zep.zd = cZ
                If (Quietly) Then
                    If (SkipARR) Then
                        zep.command_type = ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly
                    Else
                        zep.command_type = ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly
                    End If
                Else
                    If (SkipARR) Then
                        zep.command_type = ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS
                    Else
                        zep.command_type = ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS
                    End If
                End If
                zep.response_boolean = False
                zep.response_string = ""
                zep.returned_level = 0

                Try
                    Util.LogDebug("Thread zwQ: " & Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & zep.command_type.ToString & " command from Optimize_Node for node " & zep.NodeID.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
                Catch
                End Try

                zwCmdQ.Enqueue(zep)
                ARE.Set()

                ' Checks every 100 ms until the entry completes or 105 seconds pass. On timeout,
                ' returned_level still holds its starting value of 0, and that value is converted
                ' the same way.
                Dim ts1 As New TimeSpan
                Dim dt1 As New DateTime
                Dim dt2 As DateTime
                dt1 = Date.Now

                Do
                    If (zep.completed) Then
                        Exit Do
                    End If
                    Util.DoWait(100)
                    dt2 = Date.Now
                    ts1 = dt2.Subtract(dt1)
                Loop While ts1 < ts

                ReturnCode = CInt(zep.returned_level)

                ' An undefined return value ends the method early with Unknown, skipping both the
                ' result logging and the neighbor-info refresh.
                If (Not System.Enum.IsDefined(GetType(ZW_ConstantsEnums.RNNU_ARR_Returns), Convert.ToInt32(zep.returned_level))) Then
                    Util.LogError("Device " & Util.DeviceName(cZ.dvRef) & " Optimization and Add Route result could not be determined.")
                    Return ZW_ConstantsEnums.RNNU_ARR_Returns.Unknown
                End If

            End If

            ' Quiet runs log nothing here. Otherwise the severity follows the outcome: info for
            ' success or cases that do not apply, warning for no return route or an invalid
            ' environment, and error for failures.
            If (Quietly = False) Then

                Select Case ReturnCode

                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Cannot_Reach
                        Util.LogInfo(gFriendlyName & ": Device " & Util.DeviceName(cZ.dvRef) & " Optimization not executed, the node cannot be reached.")

                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable
                        Util.LogInfo(gFriendlyName & ": Device " & Util.DeviceName(cZ.dvRef) & " Optimization succeeded, Add Route is not applicable for this node.")

                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.Controller_No_Function
                        Util.LogInfo(gFriendlyName & ": Optimization of " & Util.DeviceName(cZ.dvRef) & " was not done. (Controller)")

                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment
                        Util.LogWarning(Util.DeviceName(cZ.dvRef) & " optimization was not done due to an invalid environment problem.")

                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
                        Util.LogError("Device " & Util.DeviceName(cZ.dvRef) & " Optimization encountered an error, Add Route was not attempted.")

                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done
                        Util.LogError("Device " & Util.DeviceName(cZ.dvRef) & " Optimization did NOT start successfully, Add Route was not attempted.")

                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Error
                        Util.LogError("Device " & Util.DeviceName(cZ.dvRef) & " Optimization succeeded, Add Route experienced a failure.")

                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute
                        Util.LogWarning("Device " & Util.DeviceName(cZ.dvRef) & " Optimization succeeded, Add Route could not find a return route.")

                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
                        Util.LogInfo(gFriendlyName & ": Device " & Util.DeviceName(cZ.dvRef) & " Optimization succeeded, Add Return Route was not done.")

                    Case ZW_ConstantsEnums.RNNU_ARR_Returns.Successful
                        Util.LogInfo(gFriendlyName & ": Device " & Util.DeviceName(cZ.dvRef) & " Optimization and Add Route completed successfully.")

                    Case Else
                        Util.LogError("Device " & Util.DeviceName(cZ.dvRef) & " Optimization and Add Route result could not be determined.")

                End Select

            End If

            ' Runs after both paths and whatever the result. Routing info is stored, with its
            ' timestamp, only when it is longer than 28 bytes, and the device is then saved.
            ' Failures here are swallowed so they never change ReturnCode.
            Try
                Dim Neighbor_Info() As Byte = GetRoutingInfo(cZ.Node_ID, True, True, False)

                If Neighbor_Info IsNot Nothing Then
                    If (Neighbor_Info.Length > 28) Then
                        cZ.ZWRoot.Neighbor_Info = Neighbor_Info
                        cZ.ZWRoot.Neighbor_Info_Updated = DateTime.Now
                        Try
                            DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, cZ, cZ.dvRef)
                        Catch
                        End Try
                    End If
                End If

            Catch
            End Try

            Return ReturnCode

        Catch ex As Exception
            Util.LogError("In optimize: " & ex.Message)
        End Try

        ' Only reached when the outer handler caught an exception.
        Return ZW_ConstantsEnums.RNNU_ARR_Returns.Unknown

    End Function

    ''' <summary>
    ''' Pushes one node's stored capability and type bytes into the controller. This happens only
    ''' when the API runs the installer library and a network exists for the node's home ID. Returns
    ''' True once the store succeeds, on the first try or on a retry one second later.
    ''' </summary>
    Friend Function Add_Node_to_Installer_Interface(ByRef Node As clsZWaveRoot_3dot0) As Boolean

        If Node Is Nothing Then Return False
        If (InvalidNode(Node.NodeID)) Then Return False
        If Me.m_LibType <> Zensys.ZWave.Enums.Libraries.InstallerLib Then Return False

        Dim NetworkExists As Boolean = False
        Dim TargetNetwork As clsZWNetwork_V3dot0 = Nothing

        Try

            ' A lookup exception is treated like a missing network. The network object is only
            ' checked for existence and is never used further.
            TargetNetwork = Globals.DM.Network_Get(Node.HomeIDRaw)

        Catch ex As Exception

            TargetNetwork = Nothing

        End Try

        If TargetNetwork Is Nothing Then Return False

        Dim nodeIDtoSend As Byte = Node.NodeID

        Try

            ' Before storing, polls every 50 ms until both TransmitQ and the API queue count are
            ' empty, or until just over four seconds pass. The store goes ahead either way.
            If (TransmitQ IsNot Nothing AndAlso TransmitQ.Count > 0) Or APIQueueCount > 0 Then

                Dim dt1 As New DateTime
                Dim dt2 As DateTime
                dt1 = vblib.Now
                Dim ts1 As TimeSpan
                Dim bIsComplete As Boolean
                Do
                    Util.DoWait(50)
                    bIsComplete = TransmitQ.Count < 1 AndAlso APIQueueCount < 1
                    dt2 = vblib.Now
                    ts1 = dt2.Subtract(dt1)
                Loop Until bIsComplete Or ts1.TotalMilliseconds > 3999

            End If

            Dim result As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_StoreNodeInfo(nodeIDtoSend,
                                                                                              Node.Capability,
                                                                                              Node.Security,
                                                                                              Node.Reserved,
                                                                                              Node.BasicType,
                                                                                              Convert.ToByte(Node.GenericType),
                                                                                              Node.SpecificType, True)

            ' The retry resends the same node values once. A second WaitForFinish failure logs the
            ' node ID and returns False.
            If Not WaitForFinish(result, "Add_Node_to_Installer_Interface", False, False) Then

                Util.DoWait(1000)

                result = FUNC_ID_ZW_StoreNodeInfo(nodeIDtoSend,
                                                  Node.Capability,
                                                  Node.Security,
                                                  Node.Reserved,
                                                  Node.BasicType,
                                                  Node.GenericType,
                                                  Node.SpecificType, True)

                If Not WaitForFinish(result, "Add_Node_to_Installer_Interface", False, False) Then
                    Util.LogError(gFriendlyName & ": Send of node information for " & nodeIDtoSend.ToString() & " to interface " & gFriendlyName & " failed.")
                    Return False
                Else
                    Util.LogInfo(gFriendlyName & ": Sent information for node " & nodeIDtoSend.ToString() & " to " & gFriendlyName & " successfully.")
                End If

            Else
                Util.LogInfo(gFriendlyName & ": Sent information for node " & nodeIDtoSend.ToString() & " to " & gFriendlyName & " successfully.")
            End If

            ' A fixed half-second pause follows every successful store before True is returned.
            Util.DoWait(500)

            Return True

        Catch ex As Exception
            ' Exceptions are logged with Util.Erl and the interface name, and give False.
            Util.LogError(gFriendlyName & ": Exception sending single node information to interface(" & Util.Erl.ToString & ") (" & gFriendlyName & ") : " & ex.Message)
            Return False
        End Try

    End Function


End Class
End Namespace
