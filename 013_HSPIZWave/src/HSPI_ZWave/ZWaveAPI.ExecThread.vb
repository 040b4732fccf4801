' Runs a background loop that drains three concurrent queues of Z-Wave work: a command queue, a
' cooperative indicator queue and a device poll queue, in that priority order, handling at most
' one entry per pass. Each dequeued command or poll entry is dispatched by its command_type to the
' controller call it needs, and its Result, response fields and completed flag are filled in for
' whoever queued it. Entries whose ExecuteAfter lies in the future go back to the tail, and most
' types are handed to RequeueCommand until InitFull is set. Polls, indicator work and neighbor
' updates are held back while Globals.CreatingDevices is set, and a 15-minute trap clears that
' flag if it stays set while work is waiting. ExecThreadProc_Start_Check creates or recreates the
' thread, the loop asks gZWave to check its poll thread every 30 seconds, and InPollQueue lets
' callers see whether a device already has a poll waiting.
Imports System.Collections.Concurrent
Imports System.Threading
Imports HomeSeerAPI
Imports ZW = Zensys.ZWave
Imports System.IO.Compression

Imports Enums = Zensys.ZWave.Enums
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization


Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

    ''' <summary>
    ''' Reports whether a poll entry for the same device, matched by dvRef, is already waiting in
    ''' zwPollDeviceQ. A Nothing argument gives False, entries without a device are skipped, and any
    ''' exception also yields False. Enumerating a ConcurrentQueue walks a snapshot, so concurrent
    ''' adds or removes do not throw, but the answer can be stale by the time the caller acts on it.
    ''' </summary>
    Friend Function InPollQueue(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        Try
            If zwPollDeviceQ Is Nothing Then
                ' Creating the queue here leaves one in place for the Count checks in
                ' ExecThread_Proc, which read zwPollDeviceQ without a Nothing test.
                zwPollDeviceQ = New ConcurrentQueue(Of zwque_entry)
                Return False
            End If
            For Each i As zwque_entry In zwPollDeviceQ
                If i.zd Is Nothing Then Continue For
                ' Matching is by dvRef, not by object identity: a waiting entry for device ref 42
                ' returns True for any device object whose dvRef is 42.
                If i.zd.dvRef = zd.dvRef Then Return True
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Body of the command execution thread. Each pass checks the watchdog, takes at most one entry
    ''' from the command, indicator or poll queue and runs it; passes with no queued work wait up to
    ''' 100 ms on ARE. Other exceptions are logged inside the loop so a failing command does not end
    ''' the thread.
    ''' </summary>
    Sub ExecThread_Proc()
        ' Registers this thread with Util.ManagedThreadAdd before any work starts.
        Util.ManagedThreadAdd(ExecThread)
        ' Receives the return value of the neighbor update routines; it is written and read within
        ' the same FULL_PROCESS pass.
        Dim Cmd_DequeueResult As ZW_ConstantsEnums.RNNU_ARR_Returns
        ' Tag passed to the debug log and to RequeueCommand; both the command and poll branches
        ' set it to "Command" before dispatch.
        Dim cSource As String = ""
        ' These three stopwatches are created lazily on the first pass that finds gZWave and a
        ' network, so they stay Nothing until then.
        Dim execWDT As Stopwatch = Nothing
        Dim execCmdQ As Stopwatch = Nothing
        ' Measures how long CreatingDevices has stayed set while work is queued; the SyncNodes
        ' traps read it.
        Dim execPollQ As Stopwatch = Nothing
        ' Endless loop; it ends only when an exception escapes the handlers below, such as a
        ' ThreadAbortException, which the runtime raises again at the end of its catch block.
        Do
            Try

                'Failure Modes Handling

                If (gZWave IsNot Nothing) AndAlso (MyNetwork() IsNot Nothing) Then

                    'Create Stopwatches
                    If execWDT Is Nothing Then
                        ' Started at creation, so the first watchdog check comes about 30 seconds
                        ' after the network first appears.
                        execWDT = New Stopwatch
                        execWDT.Start()
                    End If
                    If execCmdQ Is Nothing Then
                        execCmdQ = New Stopwatch
                    End If
                    ' Restarts the watchdog if it was left stopped; the watchdog block below stops
                    ' it only for the instant before Reset and Start.
                    If Not execWDT.IsRunning Then execWDT.Start()
                    If execPollQ Is Nothing Then
                        execPollQ = New Stopwatch
                    End If

                    ' Created here because the emptiness test below reads zwCooperIndicatorQ.Count
                    ' and would fail on Nothing.
                    If zwCooperIndicatorQ Is Nothing Then zwCooperIndicatorQ = New ConcurrentQueue(Of clsZWCI_Data)

                    'Monitor watchdog timer
                    If (
                                execWDT.Elapsed.TotalSeconds > 30 And
                                InitFull
                            ) AndAlso (Not Globals.MyHSPI.bShutDown) _
                    AndAlso (gZWave IsNot Nothing) Then
                        ' Fires once more than 30 seconds have passed, only after InitFull and
                        ' while the plugin is not shutting down; if 30 seconds passed before
                        ' InitFull, the stopwatch keeps running and the check fires on the first
                        ' pass after InitFull is set.
                        gZWave.PollThread_Start_Check()
                        ' Stop, Reset and Start restart the count from zero, so on a busy loop
                        ' checks come roughly every 30 seconds, e.g. near 30, 60 and 90 s.
                        execWDT.Stop()
                        execWDT.Reset()
                        execWDT.Start()
                    End If

                    ' execCmdQ is stopped at the dequeue step of each busy pass, so this restarts
                    ' it from zero at the start of the next pass.
                    If Not execCmdQ.IsRunning Then
                        execCmdQ.Reset()
                        execCmdQ.Start()
                    End If

                    ' When all three queues are empty, dispatch is skipped and the pass falls
                    ' through to the trap and the wait below.
                    If (zwCmdQ.Count < 1) And (zwPollDeviceQ.Count < 1) And (zwCooperIndicatorQ.Count < 1) Then
                        'Nothing to process
                    Else

                        ' While CreatingDevices is set and work is waiting, execPollQ keeps
                        ' running across passes without a reset, so it accumulates time spent in
                        ' that state; once the flag clears it is stopped and zeroed, so a later
                        ' creation run starts from zero.
                        If Globals.CreatingDevices Then
                            If Not execPollQ.IsRunning Then
                                execPollQ.Reset()
                                execPollQ.Start()
                            End If
                        Else
                            If execPollQ.IsRunning Then
                                execPollQ.Stop()
                                execPollQ.Reset()
                            End If
                        End If

                        ' Reset every pass so the entry of an earlier pass is not dispatched again
                        ' in this one.
                        Dim zqent As zwque_entry = Nothing

                        'zwCmdQ dequeue
                        If zwCmdQ.Count > 0 Then
                            ' The queue length is logged only with debug logging on and more than
                            ' four entries waiting, e.g. from 5 entries upward.
                            If Globals.gDebugLog Then
                                'Spam when there are more than just a couple in the command queue
                                If zwCmdQ.Count > 4 Then
                                    Util.LogDebug("The Z-Wave command queue has " & zwCmdQ.Count.ToString & " entries.", Nothing, "")
                                End If
                            End If
                            Try
                                ' TryDequeue can fail if the queue emptied after the Count test;
                                ' the entry is then Nothing and the next line ends the pass.
                                If Not zwCmdQ.TryDequeue(zqent) Then zqent = Nothing
                            Catch ex As Exception
                                zqent = Nothing
                            End Try
                            ' This Exit Try leaves the outer Try, so the rest of the pass,
                            ' including the wait at the bottom, is skipped.
                            If zqent Is Nothing Then Exit Try
                            ' A default (Nothing) ExecuteAfter means run at once; otherwise the
                            ' entry waits until Now reaches it. An entry due 2 seconds from now
                            ' gives a difference near -2000 ms and is put back.
                            If zqent.ExecuteAfter <> Nothing _
                            AndAlso (Now.Subtract(zqent.ExecuteAfter).TotalMilliseconds < 0) Then
                                'It is not time yet...
                                zwCmdQ.Enqueue(zqent)
                                ' Re-enqueued at the tail so entries behind it run first; ARE is
                                ' signalled so a later WaitOne returns at once instead of idling
                                ' 100 ms, keeping the deferred entry under frequent review.
                                ARE.Set()
                                Exit Try
                            End If
                            cSource = "Command"

                            'zwCooperIndicatorQ dequeue
                        ElseIf zwCooperIndicatorQ.Count > 0 AndAlso Not Globals.CreatingDevices Then
                            ' Indicator entries are handled only when the command queue is empty
                            ' and no devices are being created. Recheck_Cooper_Indicators runs in
                            ' place and zqent stays Nothing, so nothing is dispatched below for
                            ' this pass; exceptions are logged at debug level and swallowed.
                            Try
                                Util.LogDebug("Handling INDICATORS", Nothing, "")
                                Dim ci As clsZWCI_Data = Nothing
                                If Not zwCooperIndicatorQ.TryDequeue(ci) Then ci = Nothing
                                If ci IsNot Nothing Then
                                    Recheck_Cooper_Indicators(ci)
                                End If
                            Catch ex As Exception
                                Util.LogDebug("Exception in ExecThreadProc checking indicators: " & ex.Message, Nothing, "")
                            End Try
                            'zwPollDeviceQ dequeue
                        ElseIf (zwPollDeviceQ.Count > 0) AndAlso (Not Globals.CreatingDevices) _
                        AndAlso (Not Globals.MyHSPI.ControllerPage.MyManageModeInProgress) Then
                            ' Served last: only with the command queue empty, devices not being
                            ' created and no manage mode in progress on the controller page; when
                            ' not creating devices and both hold entries, the indicator queue goes
                            ' first.
                            Try
                                ' A failed TryDequeue leaves the inner Try with zqent still
                                ' Nothing, so the next test ends the pass.
                                If Not zwPollDeviceQ.TryDequeue(zqent) Then Exit Try
                            Catch ex As Exception
                                zqent = Nothing
                            End Try
                            ' With polling disabled the dequeued entry is not put back, so it is
                            ' dropped from the queue.
                            If (zqent Is Nothing) Or Not Globals.gEnablePolling Then Exit Try
                            ' Same deferral rule as for commands: the entry goes back to the tail
                            ' and the pass ends, here without signalling ARE.
                            If zqent.ExecuteAfter <> Nothing _
                            AndAlso (Now.Subtract(zqent.ExecuteAfter).TotalMilliseconds < 0) Then
                                'It is not time yet...
                                zwPollDeviceQ.Enqueue(zqent)
                                Exit Try
                            End If
                            Util.LogDebug("Handling POLL item", Nothing, "")
                            cSource = "Command"
                        End If
                        ' Stops the per-pass stopwatch once the dequeue step is over, whichever
                        ' branch ran.
                        execCmdQ.Stop()
                        ' Only the command and poll branches set zqent; indicator passes and empty
                        ' dequeues skip dispatch.
                        If zqent IsNot Nothing Then
                            If Globals.gDebugLog Then
                                'Debug logging of item about to be processed.
                                Dim sSCMD As String = ""
                                Try
                                    ' Enum.GetName returns Nothing for an unnamed value, which the
                                    ' next line turns into a marker string; an exception gives
                                    ' "Unknown".
                                    sSCMD = [Enum].GetName(GetType(ZW_ConstantsEnums.command_type_values), zqent.command_type)
                                Catch ex As Exception
                                    sSCMD = "Unknown"
                                End Try
                                If String.IsNullOrEmpty(sSCMD) Then sSCMD = "EXCEPTION NULL SCMD"
                                ' A NodeID below 1 is filled from the attached device's Node_ID;
                                ' this also changes the entry that the dispatch below reads, but
                                ' only when debug logging is on.
                                If zqent.NodeID < 1 Then
                                    If zqent.zd IsNot Nothing Then
                                        zqent.NodeID = zqent.zd.Node_ID
                                    End If
                                End If
                                Util.LogDebug("Handling COMMAND=" & cSource & ", " & "sub-type=" & sSCMD & " " &
                                        "Node=" & zqent.NodeID.ToString & " Wait=" & zqent.wait.ToString &
                                        Util.IIf(zqent.zd IsNot Nothing, " Device=" & Util.DeviceName(zqent.zd), "").ToString, Nothing, "")
                            End If
                            ' Most cases hand the entry to RequeueCommand while InitFull is false;
                            ' otherwise they set Result, response_boolean and completed for the
                            ' caller that queued it.
                            Select Case zqent.command_type
                                Case ZW_ConstantsEnums.command_type_values.EXEC_DEVICE
                                    If Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        'CAPIControl
                                        If (zqent.CAPIControl IsNot Nothing) AndAlso (zqent.CAPIControl.Count > 0) Then ExecNow_ZWave(zqent.CAPIControl, True)
                                        zqent.completed = True
                                    End If
                                Case ZW_ConstantsEnums.command_type_values.ERASE_CONTROLLER
                                    If Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        ' The Boolean returned by EraseController is copied into
                                        ' both Result and response_boolean.
                                        zqent.Result = EraseController(False, False, False, Nothing)
                                        zqent.response_boolean = zqent.Result
                                        zqent.completed = True
                                    End If
                                Case ZW_ConstantsEnums.command_type_values.GET_CONTROLLER_INFO
                                    ' Runs even before InitFull; this case has no InitFull test.
                                    zqent.Result = GetControllerInfo(False, True)
                                    zqent.response_boolean = zqent.Result
                                    zqent.completed = True

                                Case ZW_ConstantsEnums.command_type_values.ADD_RETURN_ROUTES
                                    If Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        If zqent.zd IsNot Nothing Then
                                            Util.LogInfo("Assigning return route from node " & zqent.dest_nodeid.ToString & " to " & Util.DeviceName(zqent.zd), Nothing, "")
                                        Else
                                            Util.LogInfo("Assigning return route from node " & zqent.dest_nodeid.ToString & " to node " & zqent.NodeID.ToString, Nothing, "")
                                        End If

                                        ' The FuncID in the returned keys is checked against
                                        ' Enums.FUNC; a value outside the enum fails the entry
                                        ' without waiting. CByte requires dest_nodeid to be within
                                        ' 0 to 255.
                                        Dim rval As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_AssignReturnRoute(zqent.NodeID, CByte(zqent.dest_nodeid), zqent.Priority)
                                        If [Enum].IsDefined(GetType(Enums.FUNC), rval.FuncID) Then
                                            Dim zr As Response_Frame_Object
                                            ' Success needs WaitForFinish to return True and the
                                            ' stored response to exist and be Complete; every
                                            ' other outcome sets Result False while still marking
                                            ' the entry completed.
                                            Dim bres As Boolean = WaitForFinish(rval, "ExecThreadProc_0", True, False)
                                            zr = Response(rval)
                                            If bres AndAlso (zr IsNot Nothing) AndAlso zr.Complete Then
                                                Try
                                                    zqent.Result = True
                                                    zqent.completed = True
                                                Catch ex As Exception
                                                    Util.LogDebug("Exception processing result bytes for ADD_RETURN_ROUTES: " & ex.Message, Nothing, "")
                                                    zqent.Result = False
                                                    zqent.completed = True
                                                End Try
                                            Else
                                                zqent.Result = False
                                                zqent.completed = True
                                            End If
                                        Else
                                            zqent.Result = False
                                            zqent.completed = True
                                        End If
                                        zqent.response_boolean = zqent.Result
                                    End If
                                Case ZW_ConstantsEnums.command_type_values.ADD_SUC_RETURN_ROUTES
                                    If Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        If zqent.zd IsNot Nothing Then
                                            Util.LogInfo("Assigning SUC return route from " & Util.DeviceName(zqent.zd), Nothing, "")
                                        Else
                                            Util.LogInfo("Assigning SUC return route from node " & zqent.NodeID.ToString, Nothing, "")
                                        End If

                                        ' Same request, wait and Complete test as
                                        ' ADD_RETURN_ROUTES, with only the node and priority
                                        ' passed.
                                        Dim rval As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_AssignSUCReturnRoute(zqent.NodeID, zqent.Priority)
                                        If [Enum].IsDefined(GetType(Enums.FUNC), rval.FuncID) Then
                                            Dim zr As Response_Frame_Object
                                            Dim bres As Boolean = WaitForFinish(rval, "ExecThreadProc_0", True, False)
                                            zr = Response(rval)
                                            If bres AndAlso (zr IsNot Nothing) AndAlso zr.Complete Then
                                                Try
                                                    zqent.Result = True
                                                    zqent.completed = True
                                                Catch ex As Exception
                                                    Util.LogDebug("Exception processing result bytes for ADD_SUC_RETURN_ROUTE: " & ex.Message, Nothing, "")
                                                    zqent.Result = False
                                                    zqent.completed = True
                                                End Try
                                            Else
                                                zqent.Result = False
                                                zqent.completed = True
                                            End If
                                        Else
                                            zqent.Result = False
                                            zqent.completed = True
                                        End If
                                        zqent.response_boolean = zqent.Result
                                    End If

                                Case ZW_ConstantsEnums.command_type_values.GET_ROUTING_INFO
                                    If Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        ' The entry's three Remove flags are forwarded; the last
                                        ' argument is False here.
                                        Dim rval As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_GetRoutingInfo(zqent.NodeID, zqent.RemoveNonRepeatingNodes, zqent.RemoveBadRoutes, zqent.Remove9600Nodes, False)
                                        If [Enum].IsDefined(GetType(Enums.FUNC), rval.FuncID) Then
                                            Dim zr As Response_Frame_Object
                                            Dim bres As Boolean = WaitForFinish(rval, "ExecThreadProc_2", True, False)
                                            zr = Response(rval)
                                            ' A frame longer than 31 bytes is required so the
                                            ' fallback copy below can read up to Frame(31).
                                            If bres AndAlso (zr IsNot Nothing) AndAlso (zr.Frame IsNot Nothing) AndAlso (zr.Frame.Length > 31) Then
                                                ' StatusBytes are preferred when they hold at least
                                                ' 29 bytes, and are stored at whatever length they
                                                ' have.
                                                If (zr.StatusBytes IsNot Nothing) AndAlso (zr.StatusBytes.Length > 28) Then
                                                    zqent.response_bytes = zr.StatusBytes
                                                    zqent.Result = True
                                                    zqent.completed = True
                                                Else
                                                    Try
                                                        ' Fallback copies 29 bytes from frame positions 3 to
                                                        ' 31 into positions 0 to 28, e.g. Frame(3) lands in
                                                        ' ba(0) and Frame(31) in ba(28); the array has 30
                                                        ' elements, so ba(29) stays 0.
                                                        Dim ba(29) As Byte
                                                        For i As Integer = 0 To 28
                                                            ba(i) = zr.Frame(i + 3)
                                                        Next
                                                        zqent.response_bytes = ba
                                                        zqent.Result = True
                                                        zqent.completed = True
                                                    Catch ex As Exception
                                                        Util.LogDebug("Exception processing result bytes for GET_ROUTING_INFO: " & ex.Message, Nothing, "")
                                                        zqent.Result = False
                                                        zqent.completed = True
                                                    End Try
                                                End If
                                            Else
                                                zqent.Result = False
                                                zqent.completed = True
                                            End If
                                        Else
                                            zqent.Result = False
                                            zqent.completed = True
                                        End If
                                        zqent.response_boolean = zqent.Result
                                    End If

                                Case ZW_ConstantsEnums.command_type_values.GET_NODEINFO
                                    ' Runs even before InitFull; success needs a defined FuncID,
                                    ' WaitForFinish returning True and a Complete response, as in
                                    ' the return route cases.
                                    Dim rval As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_RequestNodeInfo(zqent.NodeID, False, zqent.Priority)
                                    If [Enum].IsDefined(GetType(Enums.FUNC), rval.FuncID) Then
                                        Dim zr As Response_Frame_Object
                                        Dim bres As Boolean = WaitForFinish(rval, "ExecThreadProc_3", True, False)
                                        zr = Response(rval)
                                        If bres AndAlso (zr IsNot Nothing) AndAlso zr.Complete Then
                                            Try
                                                zqent.Result = True
                                                zqent.completed = True
                                            Catch ex As Exception
                                                Util.LogDebug("Exception processing result for REQUEST_NODE_INFO: " & ex.Message, Nothing, "")
                                                zqent.Result = False
                                                zqent.completed = True
                                            End Try
                                        Else
                                            zqent.Result = False
                                            zqent.completed = True
                                        End If
                                    Else
                                        zqent.Result = False
                                        zqent.completed = True
                                    End If
                                    zqent.response_boolean = zqent.Result
                                Case ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE
                                    ' Neighbor updates are put back while devices are being
                                    ' created or before InitFull.
                                    If Globals.CreatingDevices Then
                                        'Cannot create the network until the controller has completed the neighbor list.
                                        RequeueCommand(zqent, cSource)
                                    ElseIf Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        Dim zn As Byte = 0
                                        ' Node choice: the entry's NodeID when InvalidNode accepts
                                        ' it, otherwise the attached device's Node_ID when that is
                                        ' accepted; with neither, the entry fails at once. For
                                        ' example a rejected NodeID with zd.Node_ID 12 accepted
                                        ' gives zn = 12.
                                        If ZWave_Utils.InvalidNode(zqent.NodeID) Then
                                            If zqent.zd Is Nothing Then
                                                zqent.Result = False
                                                zqent.completed = True
                                                zqent.response_boolean = zqent.Result
                                                Exit Select
                                            ElseIf ZWave_Utils.InvalidNode(zqent.zd.Node_ID) Then
                                                zqent.Result = False
                                                zqent.completed = True
                                                zqent.response_boolean = zqent.Result
                                                Exit Select
                                            Else
                                                zn = zqent.zd.Node_ID
                                            End If
                                        Else
                                            zn = zqent.NodeID
                                        End If
                                        Dim rval As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_RequestNodeNeighborUpdate(zn, True)
                                        ' Whatever WaitForFinish returns, the outcome comes from
                                        ' the stored response: its neighbor update status goes to
                                        ' response_byte, and Result becomes True only when the
                                        ' request Started and did not hit Error_Abort. With no
                                        ' stored response, response_byte is left unchanged.
                                        If Not WaitForFinish(rval, "ExecThreadProc_4", True, False) Then
                                            ' This path clears Result first; the other path leaves
                                            ' Result as the entry had it unless the response test
                                            ' sets it True.
                                            zqent.Result = False
                                            Dim zr As Response_Frame_Object = Response(rval)
                                            If zr IsNot Nothing Then
                                                zqent.response_byte = CByte(zr.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status)
                                                If Not zr.Error_Abort And zr.Started Then zqent.Result = True
                                            End If
                                        Else
                                            Dim zr As Response_Frame_Object = Response(rval)
                                            If zr IsNot Nothing Then
                                                zqent.response_byte = CByte(zr.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status)
                                                If Not zr.Error_Abort And zr.Started Then zqent.Result = True
                                            End If
                                        End If
                                        zqent.response_boolean = zqent.Result
                                        zqent.completed = True
                                    End If
                                ' Four variants share one body: FULL variants pass 0 and NoARR
                                ' variants pass 1 as the seventh argument, and the Quietly
                                ' variants call DS_RequestNodeNeighborUpdate_ProcessNode with an
                                ' extra True. bFail, bARFail, bARNeeded and response_string are
                                ' read after the call to build the outcome.
                                Case ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS, ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly, ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS, ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly
                                    If Globals.CreatingDevices Then
                                        'Cannot create the network until the controller has completed the neighbor list.
                                        RequeueCommand(zqent, cSource)
                                    ElseIf Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        Try
                                            ' Without a device the entry fails; Exit Select sets
                                            ' Result and completed but leaves response_boolean as
                                            ' it was.
                                            If zqent.zd Is Nothing Then
                                                zqent.Result = False
                                                zqent.completed = True
                                                Exit Select
                                            End If
                                            Dim bFail As Boolean = False
                                            Dim bARFail As Boolean = False
                                            Dim bARNeeded As Boolean = False
                                            Dim tSpan As TimeSpan
                                            ' The wait span comes from Get_Optimize_WaitTime using
                                            ' the node count and the device's BeamingNodeCount; a
                                            ' node count of 0 is replaced by 120, so it yields the
                                            ' span computed for 120 nodes.
                                            Dim n As Integer = gZWave.GetNumberOfNodes
                                            If n = 0 Then n = 120
                                            tSpan = ZWave_Utils.Get_Optimize_WaitTime(n, zqent.zd.API(Nothing).BeamingNodeCount)
                                            If zqent.command_type = ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS Then

                                                Cmd_DequeueResult = RequestNodeNeighborUpdate_ProcessNode(
                                                                          zqent.zd,
                                                                          zqent.response_string,
                                                                          bFail,
                                                                          bARFail,
                                                                          bARNeeded,
                                                                          tSpan,
                                                                          0,
                                                                          Nothing)

                                            ElseIf zqent.command_type = ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS_Quietly Then
                                                Cmd_DequeueResult =
                                                    DS_RequestNodeNeighborUpdate_ProcessNode(
                                                                          zqent.zd,
                                                                          zqent.response_string,
                                                                          bFail,
                                                                          bARFail,
                                                                          bARNeeded,
                                                                          tSpan,
                                                                          0,
                                                                          True,
                                                                          Nothing)
                                            ElseIf zqent.command_type = ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS Then

                                                Cmd_DequeueResult = RequestNodeNeighborUpdate_ProcessNode(
                                                                          zqent.zd,
                                                                          zqent.response_string,
                                                                          bFail,
                                                                          bARFail,
                                                                          bARNeeded,
                                                                          tSpan,
                                                                          1,
                                                                          Nothing)
                                            ElseIf zqent.command_type = ZW_ConstantsEnums.command_type_values.REQUEST_NEIGHBOR_UPDATE_NoARR_PROCESS_Quietly Then
                                                Cmd_DequeueResult =
                                                    DS_RequestNodeNeighborUpdate_ProcessNode(
                                                                          zqent.zd,
                                                                          zqent.response_string,
                                                                          bFail,
                                                                          bARFail,
                                                                          bARNeeded,
                                                                          tSpan,
                                                                          1,
                                                                          True,
                                                                          Nothing)
                                            End If

                                            ' The routine's return value is kept as a number in
                                            ' returned_level.
                                            zqent.returned_level = CInt(Cmd_DequeueResult)
                                            ' Outcome mapping: bFail gives False; otherwise True
                                            ' when bARFail and bARNeeded are both set, True with
                                            ' response_string replaced by "Add Return Route
                                            ' Failed" when bARNeeded is False, and False when
                                            ' bARNeeded is set and bARFail is clear.
                                            If bFail = True Then
                                                zqent.response_boolean = False
                                            Else
                                                If bARFail AndAlso bARNeeded Then
                                                    zqent.response_boolean = True
                                                ElseIf bARNeeded = False Then
                                                    zqent.response_string = "Add Return Route Failed"
                                                    zqent.response_boolean = True
                                                Else
                                                    zqent.response_boolean = False
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ' An exception gives False with its message in
                                            ' response_string; Result then mirrors
                                            ' response_boolean below.
                                            zqent.response_boolean = False
                                            zqent.response_string = "REQUEST_NEIGHBOR_UPDATE_FULL_PROCESS Exception: " & ex.Message
                                        End Try

                                        zqent.Result = zqent.response_boolean
                                        zqent.completed = True

                                    End If
                                ' POLL_NODE and GET_NODE_LEVEL share one body and are put back
                                ' while devices are being created or before InitFull.
                                Case ZW_ConstantsEnums.command_type_values.POLL_NODE, ZW_ConstantsEnums.command_type_values.GET_NODE_LEVEL
                                    If Globals.CreatingDevices Then
                                        'do not poll the network until the controller has completed the neighbor list...
                                        RequeueCommand(zqent, cSource)
                                    ElseIf Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        If Globals.gDeviceDebug AndAlso zqent.zd IsNot Nothing Then Util.LogInfo("Polling device: " & zqent.zd.Name, Nothing, "")
                                        Dim zz As clsZWNetwork_V3dot0 = Nothing
                                        ' The network lookup uses zd.HomeIDRaw; a missing device
                                        ' or a failed lookup leaves zz Nothing and the controller
                                        ' test is skipped.
                                        Try
                                            zz = Globals.DM.Network_Get(zqent.zd.HomeIDRaw)
                                        Catch ex As Exception
                                            zz = Nothing
                                        End Try
                                        If zz IsNot Nothing Then
                                            ' When the polled node is the controller interface
                                            ' itself, its PollRate is set to 0; exceptions from
                                            ' that step are ignored.
                                            If zz.gZWave.IsControllerInterface(zqent.zd.Node_ID) Then
                                                Try
                                                    zqent.zd.ZWData.PollRate = 0
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        End If
                                        If zqent.zd IsNot Nothing Then
                                            If zqent.command_type = ZW_ConstantsEnums.command_type_values.GET_NODE_LEVEL Then

                                                ' GET_NODE_LEVEL reads the device level and stores
                                                ' it in returned_level.
                                                Dim oldval As Double = App.Request_Node_Level_Real(zqent.zd, True, True)
                                                ' For Manufacturer_ID 5 with Manufacturer_Prod_Type
                                                ' above 18496 and a positive first reading, the
                                                ' level is read again up to five times, 750 ms
                                                ' apart, until a reading equals the previous one.
                                                ' Readings 40, 55, 55 stop on the second retry with
                                                ' 55; five differing retries keep the last, after
                                                ' about 3.75 s of waiting.
                                                If (zqent.zd.ZWRoot.Manufacturer_ID = 5) And (zqent.zd.ZWRoot.Manufacturer_Prod_Type > 18496) Then
                                                    If oldval > 0 Then
                                                        'Fix Honeywell bug of returning more than one value.
                                                        Dim startval As Integer = CInt(oldval)
                                                        For i As Integer = 1 To 5
                                                            Util.DoWait(750)
                                                            oldval = App.Request_Node_Level_Real(zqent.zd, True, True)
                                                            If oldval = startval Then Exit For
                                                            startval = CInt(oldval)
                                                        Next
                                                    End If
                                                End If

                                                zqent.returned_level = oldval
                                            Else
                                                ' POLL_NODE on a parent refreshes all children with
                                                ' persistence; on a child it processes levels
                                                ' without waiting or persisting; a device that is
                                                ' neither issues no read here yet still reports
                                                ' success.
                                                If zqent.zd.PARENT Then
                                                    'Get levels on all children and persist.
                                                    App.GetAllLevels(zqent.zd, ZW_ConstantsEnums.eWaitOrNot.DoNotWait, True, True, Nothing)
                                                ElseIf zqent.zd.CHILD Then
                                                    'check the parent value
                                                    'Get the parent, dont wait, no persist.
                                                    If zqent.zd.ZWData IsNot Nothing Then
                                                        App.GetAllLevels_Process(zqent.zd, ZW_ConstantsEnums.eWaitOrNot.DoNotWait, False)
                                                    End If
                                                End If
                                            End If
                                            ' PollCounter is set back to PollRate after every
                                            ' poll, whichever branch ran; for the controller
                                            ' interface both are 0 when the lookup above found its
                                            ' network.
                                            If zqent.zd.ZWData IsNot Nothing Then zqent.zd.ZWData.PollCounter = zqent.zd.ZWData.PollRate
                                            zqent.Result = True
                                            zqent.response_boolean = True
                                        Else
                                            ' With no device attached the poll reports False.
                                            zqent.Result = False
                                            zqent.response_boolean = False
                                        End If
                                        zqent.completed = True
                                    End If
                                Case ZW_ConstantsEnums.command_type_values.SEND_RAW_BYTES_MULTI
                                    If Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        Dim tbool As Boolean
                                        ' The send fills tbool, which is not consulted here;
                                        ' success depends on a defined FuncID and WaitForFinish
                                        ' returning True.
                                        Dim rval As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_SEND_DATA_MULTI(zqent.NodesMulti, zqent.data_bytes, zqent.TransmitOptions, zqent.Priority, tbool)
                                        If [Enum].IsDefined(GetType(Enums.FUNC), rval.FuncID) Then
                                            Dim bres As Boolean = WaitForFinish(rval, "ExecThreadProc_5", True, False)
                                            If bres Then
                                                zqent.Result = True
                                            Else
                                                zqent.Result = False
                                            End If
                                        Else
                                            zqent.Result = False
                                        End If
                                        zqent.response_boolean = zqent.Result
                                        zqent.completed = True
                                    End If
                                Case ZW_ConstantsEnums.command_type_values.SET_INDICATOR
                                    If Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        ' data_bytes must hold at least one byte; only its first
                                        ' is sent, and the call's Boolean result becomes the
                                        ' outcome.
                                        zqent.response_boolean = App.INDICATOR_INDICATOR_SET(zqent.NodeID, zqent.data_bytes(0))
                                        zqent.Result = zqent.response_boolean
                                        zqent.completed = True
                                    End If
                                Case ZW_ConstantsEnums.command_type_values.GET_INDICATOR
                                    If Not InitFull Then
                                        RequeueCommand(zqent, cSource)
                                    Else
                                        ' Reads the indicator with waiting and -1 as the last
                                        ' argument; Result is True regardless of the value, which
                                        ' is left in returned_level.
                                        zqent.returned_level = App.INDICATOR_INDICATOR_GET(zqent.NodeID, ZW_ConstantsEnums.eWaitOrNot.Wait, -1)
                                        zqent.Result = True
                                        zqent.response_boolean = zqent.Result
                                        zqent.completed = True
                                    End If
                                Case Else
                                    ' An unknown command type is only logged; the entry is not
                                    ' marked completed and gets no result.
                                    Util.LogDebug("ExecThreadProc processed an unknown command: " & zqent.command_type.ToString, Nothing, "")
                            End Select
                            ' SyncNodes trap on the busy path: once execPollQ shows more than 899
                            ' seconds (just under 15 minutes) with CreatingDevices still set, the
                            ' flag is cleared so queued polls, indicators and neighbor updates run
                            ' again.
                            If Globals.CreatingDevices Then
                                If execPollQ.IsRunning Then
                                    If execPollQ.Elapsed.TotalSeconds > 899 Then
                                        Util.LogWarning("SyncNodes Trap 1: HomeSeer thinks it is still synchronizing nodes after 15 minutes - the command queue processing will now be resumed.", Nothing, "")
                                        Globals.CreatingDevices = False
                                        execPollQ.Stop()
                                        execPollQ.Reset()
                                    End If
                                End If
                            End If
                        End If
                        ' Whenever any queue held entries, this skips the creation trap and the
                        ' wait below, so the next pass starts at once. The loop only sleeps when
                        ' all three queues are empty.
                        Exit Try
                    End If
                End If

                ' The same trap, for passes that get here: those with no network yet, or with all
                ' three queues empty.
                If (gZWave IsNot Nothing) AndAlso Globals.CreatingDevices Then
                    ' On idle passes execPollQ is not started, so only time already accumulated on
                    ' busy passes can trip this 899-second limit.
                    If execPollQ.IsRunning Then
                        If execPollQ.Elapsed.TotalSeconds > 899 Then
                            Util.LogWarning("SyncNodes Trap 1: HomeSeer thinks it is still synchronizing nodes after 15 minutes - the command queue processing will now be resumed.", Nothing, "")
                            Globals.CreatingDevices = False
                            execPollQ.Stop()
                            execPollQ.Reset()
                        End If
                    End If

                End If

                ' Reached only on passes without dispatched work, it waits up to 100 ms unless a
                ' command arrived meanwhile; ARE.Set from any thread ends the wait early.
                If zwCmdQ.Count < 1 Then
                    ARE.WaitOne(100, True)
                End If

            Catch ex As ThreadAbortException
                ' During shutdown an abort is expected and not logged; otherwise it is logged as
                ' an error and at debug level. The runtime raises the abort again when this
                ' handler ends, so the loop stops either way.
                If Not Globals.MyHSPI.bShutDown Then
                    Util.LogError("Z-Wave Queue Proc experienced thread abort error , " & ex.Message, Nothing, "")
                    Util.LogDebug("Z-Wave Queue Proc experienced thread abort error , " & ex.Message, Nothing, "")
                End If
            Catch ex As Exception
                Util.LogError("Z-Wave Queue Proc experienced error , " & ex.Message, Nothing, "")
                Util.LogDebug("Z-Wave Queue Proc experienced error , " & ex.Message, Nothing, "")
                ' Any other error clears CreatingDevices, so a failure during device creation does
                ' not keep polls and indicators held back; the loop then continues with the next
                ' pass.
                Globals.CreatingDevices = False
            End Try
        Loop
    End Sub
    ''' <summary>
    ''' Starts the command execution thread when none exists, when the existing one is not alive, or
    ''' when its ThreadState equals one of the listed states; otherwise it does nothing. The old
    ''' Thread reference is simply replaced by the new one.
    ''' </summary>
    Sub ExecThreadProc_Start_Check()
        Dim bStart As Boolean = False
        Try
            If ExecThread Is Nothing Then
                bStart = True
            Else
                If Not ExecThread.IsAlive Then
                    bStart = True
                End If
                ' The Select compares the whole ThreadState value, so a combined value such as
                ' Background with Stopped matches no case; the IsAlive test above still flags such
                ' a dead thread.
                Select Case ExecThread.ThreadState
                    Case ThreadState.StopRequested,
                         ThreadState.SuspendRequested,
                         ThreadState.Unstarted,
                         ThreadState.Stopped,
                         ThreadState.Suspended,
                         ThreadState.AbortRequested,
                         ThreadState.Aborted
                        ' Only the listed states are logged as errors; a thread that is not alive
                        ' but in another state restarts without this message.
                        Util.LogError(gFriendlyName & ": " & "Z-Wave Command Execution thread was in a bad state - restarting: " & ExecThread.ThreadState.ToString, Nothing, "")
                        bStart = True
                    Case Else
                        'Fine, continue
                End Select
            End If
            If bStart Then
                ' The thread name joins a fixed prefix, the friendly name or "Main" when it is
                ' empty, and the value of Util.GTS().
                ExecThread = New Thread(AddressOf ExecThread_Proc)
                ExecThread.Name = "(System)_Z-Wave Commands_" & Util.IIf(String.IsNullOrEmpty(gFriendlyName), "Main", gFriendlyName).ToString & "_" & Util.GTS()
                ExecThread.Start()
                Util.LogInfo(gFriendlyName & ": " & "The Z-Wave Command Execution Thread was Started or Restarted.", Nothing, "")
            End If
        Catch ex As Exception
            ' Failures to create or start the thread are logged and not rethrown, so callers get
            ' no exception.
            Util.LogError(gFriendlyName & ": " & "Exception starting the Z-Wave Command Execution Thread: " & ex.Message, Nothing, "")
            Util.LogDebug("Exception starting the Z-Wave Command Execution Thread: " & ex.Message, Nothing, "")
        End Try
    End Sub

End Class
End Namespace
