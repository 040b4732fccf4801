' Handles ongoing Z-Wave device upkeep for one network: reacting to incoming level frames, queuing
' work for sleeping nodes, refreshing neighbor routes across the whole network, and polling
' devices in the background. PollThread_Start_Check launches PollThreadProc, which wakes about
' once a second on PollThread_MREV. On each pass it counts every device's PollCounter down by the
' elapsed seconds. When a device is due, a listening node is put in its interface's zwPollDeviceQ,
' and a wake-up-capable node gets a POLL_NODE item in WakeUp_CQ. Optimize_All_Nodes_Real first
' queues ADD_RETURN_ROUTE wake-up items for sleeping nodes through
' Add_Return_Route_WakeUp_Enqueue, then updates listening nodes one at a time and reports progress
' in OptomizeAllStatus.
#Region "Imports"
Imports System.Threading
Imports Newtonsoft.Json
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.GenericDevices
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Xml.Application
Imports HSPI_ZWave.ZW_ConstantsEnums
Imports System.Data.SQLite

#End Region

Namespace HSPI_ZWave
#Region "clsZwave Related Code"

    Partial Class clsZwave

#Region "Variables"
        ''' <summary>
        ''' PollThreadProc reads this flag on the network's clsZwave instance; while it is True each
        ''' pass skips the device scan and only waits for the next tick.
        ''' </summary>
        Friend PollingSuspended As Boolean = False
        ''' <summary>
        ''' The background thread running PollThreadProc. PollingRunning and PollThread_Start_Check
        ''' treat Nothing, or a thread that has ended, as not running.
        ''' </summary>
        Friend PollThread As Thread
        ''' <summary>
        ''' Paces the poll loop. Each pass resets it and then waits up to 999 ms on it, so
        ''' signalling it from elsewhere ends the wait early.
        ''' </summary>
        Friend PollThread_MREV As New ManualResetEvent(False)
        ''' <summary>
        ''' Progress of the whole-network optimization. While nodes remain it holds Any_Nodes_Left
        ''' plus the number still queued; it is set to Aborted, Incomplete_Error or a Complete_
        ''' value as the run ends.
        ''' </summary>
        Friend OptomizeAllStatus As enumOptomizeAllStatus
#End Region

#Region "Functions / Subs"
        ''' <summary>
        ''' See if we need to do a fast value change rather than doing a set level 
        ''' </summary>
        ''' <remarks>This routine is specifically for Merten Dimmers</remarks>
        Friend Sub NodeChangeEvent_SetLevel(ByRef zd As clsZWaveDevice, NodeID As Byte, Frame() As Byte)

            Dim s As String

            ' A device with manufacturer ID 64 that reports the multi-channel class has all its
            ' endpoint levels re-read with a waiting GetAllLevels, and the incoming frame is not
            ' applied. The early exit also skips the poll-failure reset below.
            If (zd.ZWRoot.Manufacturer_ID = 64) Then
                If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL) Then
                    zd.API.App.GetAllLevels(zd, eWaitOrNot.Wait, False, False, Nothing)
                    Exit Sub
                End If
            End If
            '122 = 0x000000000000007A - Merten
            If (zd.ZWRoot.Manufacturer_ID = 122) Then
                ' Manufacturer 122 multi-channel devices get the same full level refresh, plus an
                ' info log line asking for feedback on whether their status updates arrive.
                If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL) Then
                    s = "Test function for Schneider Electric/Merten Dimmer Switch. Contact Contoso if the Status Updates properly for " & DeviceName(zd)
                    LogInfo(s, Nothing, "#FFFFFF")
                    zd.API.App.GetAllLevels(zd, eWaitOrNot.Wait, False, False, Nothing)
                    Exit Sub
                End If
            End If

            ' Only devices that reach this point have the Basic-class frame queued as a new level,
            ' and their poll failure count is cleared because a frame has just arrived from the
            ' node.
            zd.ZWData.Poll_Failures = 0
            LogDebugNC("SET_NEW_LEVEL (2) called from NodeChangeEvent_SetLevel handling " & DeviceName(zd.dvRef))
            Set_New_Level_Enqueue(zd, Zensys.ZWave.CommandClasses.Types.Basic, Frame, -1)
        End Sub
        ''' <summary>
        ''' This function adds an Add Return Route DiscNode item to the Z-Wave WakeUp_Queue. Note that any existing
        ''' Add Return Route DiscNode item will be removed first. There should only be one at a time.
        ''' </summary>
        ''' <param name="MSG">Optional message to output to the log (e.,g., I am queuing the item...etc.)</param>
        Private Function Add_Return_Route_WakeUp_Enqueue(ByRef zd As clsZWaveDevice, MSG As String, ByRef Res As ControllerFunction) As Boolean
            Dim i As Integer
            Dim wq() As clsWakeUp_Queue_Item = Nothing
            Dim wi As clsWakeUp_Queue_Item = Nothing
            Dim iftf As Boolean
            Try
                ' A missing device or missing device data gives False. A device without the WakeUp
                ' class also ends with False, because the function result is never set on that
                ' path.
                If zd Is Nothing Then
                    Return False
                End If
                If zd.ZWData Is Nothing Then
                    Return False
                End If
                ' Only wake-up-capable nodes can hold deferred work, so only they get the item.
                ' The queue is created on first use so later code can enqueue into it.
                If (zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.WakeUp) = True) Then
                    If MSG Is Nothing Then MSG = ""
                    If zd.ZWRoot.WakeUp_CQ Is Nothing Then zd.ZWRoot.WakeUp_CQ = New Queue
                    iftf = False
                    ' The queue is copied into an array and scanned, which leaves the real queue
                    ' unchanged. Finding any ADD_RETURN_ROUTE item ends the search, which keeps at
                    ' most one such item per node.
                    If zd.ZWRoot.WakeUp_CQ.Count > 0 Then
                        ReDim wq(zd.ZWRoot.WakeUp_CQ.Count - 1)
                        zd.ZWRoot.WakeUp_CQ.CopyTo(wq, 0)
                        If Not (wq Is Nothing) Then
                            If wq.Length > 0 Then
                                Dim newq(wq.Length - 1) As clsWakeUp_Queue_Item
                                For i = 0 To wq.Length - 1
                                    newq(i) = wq(i)
                                Next
                                For Each wi In newq
                                    If wi Is Nothing Then
                                        Continue For
                                    Else
                                        If wi.item_type = enumWakeUp_Queue_Item_Types.ADD_RETURN_ROUTE Then
                                            iftf = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' An item that is already queued counts as success, and no duplicate is
                        ' added.
                        If iftf = True Then
                            Add_Return_Route_WakeUp_Enqueue = True
                            Return True
                        End If
                    End If
                    wi = New clsWakeUp_Queue_Item()
                    wi.item_type = enumWakeUp_Queue_Item_Types.ADD_RETURN_ROUTE

                    ' MSG was replaced by "" above when Nothing, so Trim cannot fail here. A blank
                    ' message queues the item without logging anything.
                    If Not String.IsNullOrEmpty(MSG.Trim) Then
                        LogInfo(MSG, Res)
                    End If
                    ' The item stays in WakeUp_CQ until the node wakes and its queue is processed.
                    zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
                    Add_Return_Route_WakeUp_Enqueue = True
                End If
            Catch ex As Exception
                ' Any exception makes the function return False. The exception is logged only when
                ' debug logging is on.
                If gDebugLog Then LogDebug("Exception in Add Return Route WakeUp Enqueue: " & ex.Message)
                Add_Return_Route_WakeUp_Enqueue = False
            End Try
        End Function
        ''' <summary>
        ''' Performs Z-Wave optimization on all nodes in the Z-Wave network.
        ''' </summary>
        ''' <param name="SkipARR">
        ''' By using the SkipARR you force all devices to not perform an Add Return Route which is extremely slow and can take 60 or more seconds 
        ''' per device.
        ''' Adding a return route is already performed when interview Z-Wave devices or including Z-Wave devices into the network.
        ''' In most cases the Add Return Route is for Z-Wave devices that are having communication problems or routing problems.
        ''' If you are having communication problems, try re-interviewing the device which usually solves the problem.  Re-interviewing the
        ''' device causes an Add Return Route to be done automatically for that device.
        ''' </param>
        Friend Sub Optimize_All_Nodes_Real(SkipARR As Integer, ByRef Res As ControllerFunction, RunningInOwnThread As Boolean)
            Dim zd As clsZWaveDevice
            Dim NeedRebuild As String
            Dim clr As String = ""
            Dim ct As Integer
            Dim ctz As Integer
            Dim NeighborRating As ZW_ConstantsEnums.strNeighbor_Rating
            Dim FailedNodes As String

            ' The status stays Inactive through the early checks. It becomes Starting only when
            ' listening nodes are about to be processed.
            OptomizeAllStatus = enumOptomizeAllStatus.Inactive

            LogInfo("Starting Z-Wave node neighbor update for all Z-Wave devices...", Res)
            NeedRebuild = ""
            FailedNodes = ""

            ctz = 0
            NeighborRating = Nothing

            ' With no devices at all the routine returns at once, leaving the status Inactive and
            ' Res untouched.
            If DM.Device_Count() < 1 Then
                LogInfo("There are no devices in the system to optimize.")
                Exit Sub
            End If

            Dim sFailedNodes As String = ""
            Dim NL As Queue = Nothing
            Dim NLNonListeners As Queue = Nothing
            Dim waittime As TimeSpan
            Dim BeamingNodes As Integer
            Dim blPollErrorEvents As Boolean = True

            Try
                ' Builds two work lists: listening nodes, which get a live neighbor update, and
                ' non-listening nodes, which can only be given an Add Return Route when they next
                ' wake. Their combined size, ctz, is passed to Neighbor_Count_Rating.
                NL = Get_Optimize_Node_List(sFailedNodes, False)
                NLNonListeners = Get_Optimize_NonListeners_ARR_List()

                If NL Is Nothing And NLNonListeners Is Nothing Then GoTo alldone
                If Not (NL Is Nothing) Then ctz = NL.Count
                If Not NLNonListeners Is Nothing Then ctz += NLNonListeners.Count
                If ctz = 0 Then GoTo alldone

                ' If the beaming node count cannot be read, 1 is used so the wait-time calculation
                ' still has a value.
                Try
                    BeamingNodes = ZWMain.BeamingNodeCount 'This should be the count of listening or FLiRS devices only - beaming node count doesn't include a Z-Wave controller (only slaves).
                Catch ex As Exception
                    BeamingNodes = 1
                End Try

                ' The network's poll-error logging setting decides whether per-node messages are
                ' logged below. It stays True when there is no network object.
                If MyNetwork() Is Nothing Then
                Else
                    blPollErrorEvents = MyNetwork.gLogZWPollErrors
                End If

                If Not NLNonListeners Is Nothing Then
                    If NLNonListeners.Count > 0 Then
                        ' Drains the sleeping-node list completely. Each node rated Acceptable or
                        ' Excellent gets an ADD_RETURN_ROUTE wake-up item. When logging is off,
                        ' clr is blank, so the enqueue writes nothing to the log.
                        Do
                            zd = DirectCast(NLNonListeners.Dequeue(), clsZWaveDevice)

                            If zd Is Nothing Then
                                Continue Do
                            End If

                            If zd.ZWData Is Nothing Then
                                Continue Do
                            Else

                                NeighborRating = Neighbor_Count_Rating(zd, ctz)
                                If (NeighborRating.Rating = eNeighbor_Rating.Acceptable Or NeighborRating.Rating = eNeighbor_Rating.Excellent) Then
                                    clr = ""
                                    If blPollErrorEvents Then clr = DeviceName(zd) & " (" & zd.Node_ID.ToString & ") is a sleeping node but has an acceptable or excellent neighbor rating. Queuing Add Return Route for the next time the device wakes up."
                                    Add_Return_Route_WakeUp_Enqueue(zd, clr, Res)
                                End If

                            End If
                        Loop While NLNonListeners.Count > 0
                    End If
                End If

                ' With no listening nodes the routine jumps to the completion code without marking
                ' the network as optimizing.
                If NL Is Nothing Then GoTo alldone
                If NL.Count < 1 Then GoTo alldone
                ' The wait time comes from the listening-node count and the beaming count, and
                ' every RequestNodeNeighborUpdate_ProcessNode call below receives it. The log
                ' shows only its Minutes and Seconds fields, so any whole hours are not printed.
                waittime = Get_Optimize_WaitTime(NL.Count, BeamingNodes)
                LogInfo("Optimize complete wait time is " & waittime.Minutes.ToString & ":" & waittime.Seconds.ToString)
                Dim recrout As String = ""
                Dim allrout As String = ""
                Dim RNNUActualStatus As String = ""
                LogInfo("There are approximately " & NL.Count.ToString & " nodes to optimize.", Res)

                ' Optimizing is set on the network only past this check. Code at alldone clears it
                ' whether the loop finishes, is aborted or throws.
                If Me.MyNetwork() Is Nothing Then
                    LogError("Network cannot be optimized - the network object is currently invalid.", Res)
                    GoTo alldone
                End If
                Me.MyNetwork.Optimizing = True
                OptomizeAllStatus = enumOptomizeAllStatus.Starting
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
                While NL.Count > 0
                    ' Res.OperationTime is stamped with the current time as each node starts.
                    If Not Res Is Nothing Then Res.OperationTime = Now
                    zd = DirectCast(NL.Dequeue, clsZWaveDevice)

                    If zd Is Nothing Then
                        Continue While
                    End If

                    ' With five nodes queued, dequeuing the first sets the status to
                    ' Any_Nodes_Left + 4, so the value counts down to Any_Nodes_Left for the last
                    ' node.
                    OptomizeAllStatus = enumOptomizeAllStatus.Any_Nodes_Left + NL.Count
                    Dim p1 As Boolean = False
                    Dim p2 As Boolean = False
                    Dim anyfail As Boolean = False
                    Dim myifacenow As Integer = -9
                    Dim myifacestart As Integer
                    LogInfo("Optimizing node " & zd.Node_ID.ToString & " (" & DeviceName(zd.dvRef) & ")...", Res)

                    ' The running failure list is moved into sFailedNodes and FailedNodes is
                    ' emptied, so the call below fills it with this node's failures only. The two
                    ' are joined again after the call.
                    sFailedNodes = FailedNodes
                    FailedNodes = ""
                    ' Records the node's remote interface before the update, so a change can be
                    ' reported after it.
                    myifacenow = MyNetwork.Current_Remote_Node_ARR_Iface(zd.Node_ID)
                    ' SkipARR sets the starting Add Return Route mode, but binary and multilevel
                    ' switches are always given Add_Return_No_Excl.
                    myifacestart = SkipARR

                    If zd.API.LocalRoot(zd.Node_ID).GenericType = eGenericClassType.SwitchMultiLevel Or zd.API.LocalRoot(zd.Node_ID).GenericType = eGenericClassType.SwitchBinary Then
                        myifacestart = enumAddReturnRoute.Add_Return_No_Excl
                    End If

                    ' An inclusion controller whose last network update is more than 11.9 hours
                    ' old asks the SIS for a new one. A failed request is only logged and the
                    ' optimization goes on; an unset date skips the request.
                    If zd.API.CTRL_IsInclusion Then
                        If zd.API.Last_Network_Update <> Nothing Then
                            If Now.Subtract(zd.API.Last_Network_Update).TotalHours > 11.9 Then
                                LogInfo("Requesting a network update from the SIS for interface " & zd.API.gFriendlyName)
                                Dim nu_result As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status = ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.REQUEST_NETWORK_UPDATE_DUMMY_MAXINT
                                nu_result = zd.API.Friend_FUNC_ID_ZW_RequestNetworkUpdate()
                                If nu_result <> ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE Then
                                    LogInfo(zd.API.gFriendlyName & " failed to get a network update but the optimization will continue.")
                                Else
                                    LogInfo(zd.API.gFriendlyName & " received a network update successfully.")
                                End If
                            End If
                        End If
                    End If
                    clr = "#000000"
                    Dim rnnures As RNNU_ARR_Returns
                    ' The result code chooses the status text and colour below. Successful and the
                    ' ARR-related RNNU codes keep just "Done." in black; unknown codes are shown
                    ' in red with a generic message.
                    rnnures = zd.API.RequestNodeNeighborUpdate_ProcessNode(zd, FailedNodes, p1, p2, anyfail, waittime, myifacestart, Res)
                    If blPollErrorEvents Then RNNUActualStatus = ""
                    RNNUActualStatus = "Done.  "
                    Select Case rnnures
                        Case RNNU_ARR_Returns.RNNU_Cannot_Reach
                            RNNUActualStatus += "The optimization was not executed as the node cannot be reached.  "
                            clr = "#FF0000"
                        Case RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable
                            RNNUActualStatus += "The optimization was successful, Add Return Route is not applicable for this node.  "
                            clr = "#000000"
                        Case RNNU_ARR_Returns.Controller_No_Function
                            RNNUActualStatus += "The operation did not complete because it is not applicable to a controller.  "
                            clr = "#000080"
                        Case RNNU_ARR_Returns.Invalid_Environment
                            clr = "#FF0000"
                            RNNUActualStatus += "The operation was not started because of an environmental error (e.g. Bad node number).  "
                        Case RNNU_ARR_Returns.Successful
                        Case RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
                        Case RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done
                        Case RNNU_ARR_Returns.RNNU_Success_ARR_Error
                        Case RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute
                        Case RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
                        Case Else
                            clr = "#FF0000"
                            RNNUActualStatus += "The results could not be determined due to an unknown error.  Check the log for any additional information.  "
                    End Select

                    ' Joins the earlier failures and this node's failures: if earlier nodes left A
                    ' and this node adds B, FailedNodes becomes A followed by B.
                    Dim sX As String = sFailedNodes 'all nodes that failed are stored here for priority re-optimization.
                    sX &= FailedNodes
                    FailedNodes = sX

                    ' When p2 is set, the node's entry is non-negative or 254, and there is more
                    ' than one interface, a change from the interface recorded before the update
                    ' is added to the status text.
                    If p2 Then
                        If MyNetwork()(zd.Node_ID) >= 0 Or MyNetwork()(zd.Node_ID) = 254 Then
                            If IFace_Count() > 1 Then
                                If myifacenow <> MyNetwork()(zd.Node_ID) Then RNNUActualStatus += "The remote ZW interface to use was updated.  "
                            End If
                        End If
                    End If

                    If blPollErrorEvents Then
                        If RNNUActualStatus <> "" Then LogInfo(RNNUActualStatus, Res, clr)
                    End If

                    ' Routing info is refreshed only when this interface is a SUC, SIS or primary
                    ' and is either an enhanced slave library or serial API version 5 or later. A
                    ' result longer than 28 bytes is stored with a timestamp, saved to the
                    ' database, and its neighbor list added to Res.Status.
                    If zd.API.CTRL_IsSUCorSISorPrimary Then
                        If zd.API.m_LibType = Libraries.Enhanced_Slave Or zd.API.CTRL_SerialAPIVersion >= 5 Then
                            ' Every failure inside this block is swallowed, so a routing or
                            ' database problem on one node does not stop the optimization.
                            Try
                                Dim RouteInfo() As Byte = zd.API.GetRoutingInfo(zd.Node_ID, True, True, False)
                                ' RouteInfo may be nothing if the SIS is not present, unreachable or the node is an SIS.
                                If (Not RouteInfo Is Nothing) Then
                                    If RouteInfo.Length > 28 Then
                                        zd.ZWRoot.Neighbor_Info = RouteInfo
                                        zd.ZWRoot.Neighbor_Info_Updated = Date.Now
                                        Try
                                            DoDBConfigItem(DBDoWhat.SaveZWDevice, zd, zd.dvRef)
                                        Catch
                                        End Try
                                        Try
                                            Dim LastNeighborList As String = zd.API.App.Get_Neighbor_List(zd, False)
                                            If Not Res Is Nothing Then
                                                Res.Status.Add("Node " & zd.Node_ID.ToString & " Neighbor Status: " & LastNeighborList)
                                            End If
                                        Catch
                                        End Try
                                    End If
                                End If
                            Catch

                            End Try
                        End If
                    End If

                    LogInfo("------------------------------------------------------", Res)
                    ' Abort is checked only after a node is fully processed, so the current node
                    ' always finishes. The status is then set to Aborted and the loop ends.
                    If Not Res Is Nothing Then
                        If Res.Abort Then
                            LogWarning("Z-Wave Optimization of the entire network was aborted early.", Res)
                            OptomizeAllStatus = enumOptomizeAllStatus.Aborted
                            Exit While
                        End If
                    End If
                End While
                ' A loop that ends normally resets the status to Inactive; the final Complete_
                ' value is chosen after alldone.
                If Not Me.OptomizeAllStatus = enumOptomizeAllStatus.Aborted Then OptomizeAllStatus = enumOptomizeAllStatus.Inactive
            Catch ex As Exception
                ' An exception mid-run sets Incomplete_Error and then falls through to alldone
                ' like the other paths.
                LogError("In node neighbor update for entire network: " & ex.Message, Res)
                OptomizeAllStatus = enumOptomizeAllStatus.Incomplete_Error
            End Try

alldone:
            ' Any error is ignored here, because the network object may be Nothing when this runs.
            Try : MyNetwork.Optimizing = False : Catch : End Try
            If Not Res Is Nothing Then Res.OperationTime = Now
            If Not Res Is Nothing Then
                ' A pending abort is cleared here and the routine returns without the completion
                ' log, so OptomizeAllStatus keeps its current value, such as Aborted.
                If Res.Abort Then
                    Res.Abort = False
                    Exit Sub
                End If
            End If

            LogInfo("Optimization complete.", Res, "#000080")
            ' NeedRebuild is never written in this routine, so the first two branches decide: a
            ' blank clr gives Complete_All_OK, and any other clr gives Complete_Some_Failed. clr
            ' holds whatever the last processed node or sleeping-node message set.
            If clr.Trim = "" And NeedRebuild.Trim = "" Then
                OptomizeAllStatus = enumOptomizeAllStatus.Complete_All_OK
            ElseIf NeedRebuild.Trim = "" Then
                OptomizeAllStatus = enumOptomizeAllStatus.Complete_Some_Failed

            ElseIf clr.Trim = "" Then
                OptomizeAllStatus = enumOptomizeAllStatus.Complete_All_OK
            Else
                OptomizeAllStatus = enumOptomizeAllStatus.Complete_Some_Failed
            End If

        End Sub
        ''' <summary>
        ''' True only when a poll thread exists and is still alive; a thread that has exited counts
        ''' as not running.
        ''' </summary>
        Friend Function PollingRunning() As Boolean
            If PollThread Is Nothing Then Return False
            If Not PollThread.IsAlive Then Return False
            Return True
        End Function
        ''' <summary>
        ''' Starts a new poll thread only when none exists or the last one has ended; a live thread
        ''' is left alone. The pacing event is recreated if it has been cleared.
        ''' </summary>
        Friend Sub PollThread_Start_Check()
            Dim NeedThread As Boolean = False
            Dim sHomeID As String
            Try
                If PollThread Is Nothing Then
                    NeedThread = True
                Else
                    If Not PollThread.IsAlive Then NeedThread = True
                End If
                If NeedThread Then
                    sHomeID = ""

                    ' The home ID is used only in the log line. A failure leaves it blank, and
                    ' Nothing is shown as "(ERROR)".
                    Try
                        sHomeID = MyNetwork.HomeID
                        If sHomeID Is Nothing Then sHomeID = "(ERROR)"
                    Catch ex As Exception
                    End Try

                    LogInfo("Starting Z-Wave Polling for Network " & sHomeID & "...")
                    PollThread = New Thread(AddressOf PollThreadProc)
                    PollThread.Name = "(System)_" & GTS() & "_Z-Wave Polling"
                    PollThread.Start()
                End If
                If PollThread_MREV Is Nothing Then
                    PollThread_MREV = New ManualResetEvent(False)
                End If
            Catch ex As Exception
                LogError("Starting Z-Wave Polling, exception is: " & ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Empties every interface's pending poll queue by dequeuing until Count reaches zero, and
        ''' the dequeued entries are dropped. An error on one interface is swallowed so the rest are
        ''' still cleared.
        ''' </summary>
        Friend Sub ClearPollQueues()
            Dim z As ZWaveAPI = Nothing
            Dim q As zwque_entry = Nothing
            Try
                For i As Integer = 0 To IFace_Count() - 1
                    z = IFace_Get_ByIndex(i)
                    If z Is Nothing Then
                        Continue For
                    End If
                    If (z.zwPollDeviceQ Is Nothing) = False Then
                        Try
                            If (z.zwPollDeviceQ.Count > 0) Then
                                Do
                                    z.zwPollDeviceQ.TryDequeue(q)
                                Loop While z.zwPollDeviceQ.Count > 0
                            End If
                        Catch
                        End Try
                    End If
                Next
            Catch ex As Exception
                If gDebugLog Then LogDebug("Exception clearing the poll queues: " & ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Goes through every network's interfaces and asks each inclusion controller for a network
        ''' update once its last one is more than 12 hours old. The result is not used and
        ''' per-interface exceptions are ignored. The poll loop calls this on every pass where it
        ''' has devices.
        ''' </summary>
        Private Sub SyncRemoteInterfaces()
            Dim myhomenet As clsZWNetwork_V3dot0 = Nothing
            Dim myhomenetworks() As clsZWNetwork_V3dot0 = Nothing
            Dim myifaceW As ZWaveAPI = Nothing
            Dim myifacS As clsZWDataManager.clsZWStuff = Nothing

            If DM.Network_Count() <= 0 Then
                Exit Sub
            End If

            myhomenetworks = DM.Network_Get_All()
            If myhomenetworks Is Nothing Then Exit Sub

            For Each myhomenet In myhomenetworks
                If myhomenet Is Nothing Then
                    Continue For
                End If

                Try
                    myifacS = DM.IFStuff_Get(myhomenet.HomeID)
                Catch ex As Exception
                    myifacS = Nothing
                End Try

                If Not (myifacS Is Nothing) Then
                    If Not (myifacS.gZWave Is Nothing) Then
                        For i As Integer = 0 To myifacS.IFace_Count_MinusOne()
                            myifaceW = myifacS.IFace_Get_ByIndex(i)
                            If myifaceW Is Nothing Then
                                Continue For
                            End If
                            Try
                                If myifaceW.CTRL_IsInclusion Then
                                    If myifaceW.Last_Network_Update.AddHours(12) < Date.Now Then
                                        Dim nu_result As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status = ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.REQUEST_NETWORK_UPDATE_DUMMY_MAXINT
                                        nu_result = myifaceW.Friend_FUNC_ID_ZW_RequestNetworkUpdate()
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Poll thread body. It runs until shutdown, with passes about a second apart, and
        ''' schedules polls rather than sending them.
        ''' </summary>
        Private Sub PollThreadProc()
            Dim zd As clsZWaveDevice = Nothing
            Dim found As Boolean = False
            Dim MYDEVICES As List(Of clsZWaveDevice)
            Dim DQ As zwque_entry = Nothing
            Dim lastrun As Date = Date.Now
            Dim e As Integer = 0

            ManagedThreadAdd(Me.PollThread)

            Do
                ' The shutdown flag, checked at the top of each pass, is the only way out of the
                ' loop.
                If MyHSPI.bShutDown Then Exit Sub

                ' A missing network, suspended polling or an empty device list skips to the wait
                ' without updating lastrun. For example, after ten seconds suspended, the next
                ' scan gets e = 10 and every counter drops by 10.
                If MyNetwork() Is Nothing Then GoTo nextintervalpart
                If MyNetwork.gZWave Is Nothing Then GoTo nextintervalpart
                If MyNetwork.gZWave.PollingSuspended Then GoTo nextintervalpart
                MYDEVICES = Nothing
                MYDEVICES = MyNetwork.MyDevices()

                If MYDEVICES Is Nothing Then GoTo nextintervalpart
                If MYDEVICES.Count < 1 Then GoTo nextintervalpart
                SyncRemoteInterfaces()
                Try

                    ' e is the whole number of seconds since the last scan, rounded by
                    ' Convert.ToInt32: 1.4 s gives 1, while 0.4 s gives 0, so the scan is skipped
                    ' and lastrun is kept.
                    e = System.Convert.ToInt32(Date.Now.Subtract(lastrun).TotalSeconds)
                    If e < 1 Then GoTo nextintervalpart
                    lastrun = Date.Now

                    For Each zd In MYDEVICES
                        With zd.ZWData

                            If zd Is Nothing Then Continue For
                            If zd.ZWRoot Is Nothing Then Continue For
                            If zd.ZWData Is Nothing Then Continue For
                            If zd.API Is Nothing Then Continue For
                            If zd.API.Disabled Then Continue For
                            If Not zd.API.InitFull Then Continue For
                            If Not MyHSPI Is Nothing Then
                                If MyHSPI.FirmwareUpdateInProgress Then Continue For
                            End If

                            If InvalidNode(zd.Node_ID) Then Continue For
                            ' A device with no scheduled rate changes and a rate of 0 is never
                            ' polled.
                            If .PollChanges.Count < 1 And .PollRate = 0 Then
                                Continue For
                            End If

                            ' Handle changing the PollRate
                            Dim oldpollrate As Integer = .PollRate

                            ' The scheduled rate replaces the current one. A rate of 0 turns
                            ' polling off and zeroes the counter.
                            .PollRate = Class_NoObfuscation.PollChanges_GetCurrent(.PollChanges, .PollRate)
                            If .PollRate = 0 Then
                                .PollCounter = 0
                            Else

                                ' A rate change shifts the remaining countdown by the difference
                                ' between the rates. A counter of 20 becomes 260 when the rate
                                ' goes from 60 to 300; a counter of 250 becomes 10 when it goes
                                ' from 300 to 60.
                                If .PollRate <> oldpollrate Then
                                    Dim rateChange As Integer = 0
                                    If oldpollrate < .PollRate Then
                                        ' increasing the poll rate
                                        rateChange = .PollRate - oldpollrate
                                        .PollCounter += rateChange
                                    Else
                                        'decrease the poll rate
                                        rateChange = oldpollrate - .PollRate
                                        .PollCounter -= rateChange
                                    End If
                                End If


                                Try

                                    ' Counts down by the elapsed seconds; a positive result means
                                    ' the device is not due yet.
                                    .PollCounter -= e
                                    If .PollCounter > 0 Then Continue For 'Not time to poll this device yet, on to the next.

                                    ' A due listening node gets a non-waiting POLL_NODE entry on
                                    ' its interface's poll queue, and its counter restarts at
                                    ' PollRate. If the node is already queued, the counter stays
                                    ' at or below zero and is checked again next pass.
                                    If IsListener(zd) Then
                                        'Device is a listening node; we can poll it any time
                                        If Not zd.API.InPollQueue(zd) Then

                                            ' A negative rate is clamped to zero before it is
                                            ' copied into the counter, so the restarted countdown
                                            ' is never negative.
                                            If .PollRate < 0 Then .PollRate = 0

                                            DQ = New zwque_entry()
                                            DQ.command_type = command_type_values.POLL_NODE
                                            DQ.NodeID = zd.Node_ID
                                            DQ.wait = False
                                            DQ.zd = zd

                                            zd.API.zwPollDeviceQ.Enqueue(DQ)
                                            zd.ZWData.PollCounter = .PollRate

                                            If .PollCounter < 0 Then .PollCounter = 0

                                        End If

                                    ElseIf zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.WakeUp) = True Then
                                        'Either a non-listening node (FLiRS, sensors, door locks) or a listening node that is currently sleeping 
                                        Dim bQNeedsWakeUp_CQ As Boolean = False
                                        ' A wake-up-capable node that is not listening is not
                                        ' polled directly. A POLL_NODE item carrying its device
                                        ' ref goes into WakeUp_CQ, and the queue is created here
                                        ' if it is missing.
                                        If zd.ZWRoot.WakeUp_CQ Is Nothing Then
                                            zd.ZWRoot.WakeUp_CQ = New Queue
                                            bQNeedsWakeUp_CQ = True
                                        ElseIf zd.ZWRoot.WakeUp_CQ.Count < 1 Then
                                            bQNeedsWakeUp_CQ = True
                                        End If
                                        Dim wi As clsWakeUp_Queue_Item = Nothing
                                        ' When the queue has items, a copy is scanned for a
                                        ' POLL_NODE item with this device ref. Because this branch
                                        ' never resets the counter, the check repeats every pass,
                                        ' and this scan keeps a second item from being added.
                                        If Not bQNeedsWakeUp_CQ Then
                                            Dim wq() As clsWakeUp_Queue_Item = Nothing
                                            found = False
                                            If zd.ZWRoot.WakeUp_CQ.Count > 0 Then
                                                ReDim wq(zd.ZWRoot.WakeUp_CQ.Count - 1)
                                                zd.ZWRoot.WakeUp_CQ.CopyTo(wq, 0)
                                                If Not (wq Is Nothing) Then
                                                    If wq.Length > 0 Then
                                                        For Each wi In wq
                                                            If wi Is Nothing Then
                                                                Continue For
                                                            Else
                                                                If wi.item_type = enumWakeUp_Queue_Item_Types.POLL_NODE And wi.poll_ref = zd.dvRef Then
                                                                    found = True
                                                                    Exit For
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' Adds the item when the queue was new or empty, or when
                                        ' no matching item was found.
                                        If bQNeedsWakeUp_CQ Or found = False Then
                                            wi = New clsWakeUp_Queue_Item()
                                            wi.item_type = enumWakeUp_Queue_Item_Types.POLL_NODE
                                            wi.poll_ref = zd.dvRef
                                            zd.ZWRoot.WakeUp_CQ.Enqueue(wi)
                                        End If
                                    Else
                                        'not listening but also not support a Wakeup CC; ignore this device as we cannot poll it.
                                    End If
                                Catch ex As Exception
                                    ' A failure on one device is logged as a warning and the loop
                                    ' moves on to the next device.
                                    Dim sTxt As String = "In Z-Wave polling: " & ex.Message
                                    LogWarning(sTxt)
                                End Try
                            End If
                        End With
                    Next
                Catch exta As System.Threading.ThreadAbortException
                    ' A thread abort outside shutdown is logged as an error; during shutdown it is
                    ' silent.
                    If Not MyHSPI.bShutDown Then 'Possible internal System.Threading or database error
                        LogError("Z-Wave Poll Thread abort exception: " & exta.Message)
                        LogDebug("Z-Wave Poll Thread abort exception: " & exta.Message)
                    End If
                Catch ex As Exception
                    LogWarning("In Z-Wave polling, error enumerating devices:" & ex.Message)
                End Try
nextintervalpart:
                Try
                    ' Resetting the event before waiting means only a signal given during this
                    ' wait ends it early. Because e measures real elapsed time, a slow pass is
                    ' still fully counted on the next one.
                    PollThread_MREV.Reset()
                    PollThread_MREV.WaitOne(999, True)
                Catch
                End Try
            Loop

        End Sub
        ''' <summary>
        ''' Marks a remote node ID as failed (so it can be removed), starts the remove process BUT it does not Complete the Remove process.
        ''' </summary>
        ''' <param name="nodeid">The remote Node ID to remove</param>
        ''' <returns>RFNSObject containing the results of the operaion including any notes, return codes, status, operation time and any exceptions.</returns>
        ''' <remarks>Completes the Remove process by calling Remove_Failed_Nodes_Zwave_Lib(e)</remarks>
        Friend Function RemoveFailedNode(nodeid As Byte) As RFNSObject
            ' The object that carried out the step is returned, so the caller reads that object's
            ' recorded status and codes.
            Dim z As New RFNSObject(MyNetwork())
            Call z.RemoveFailedNode(nodeid)
            Return z
        End Function

#End Region

    End Class
#End Region

End Namespace
