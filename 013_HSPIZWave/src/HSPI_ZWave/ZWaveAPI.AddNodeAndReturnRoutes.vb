' Runs a network optimize for one node on this Z-Wave interface and holds the helpers it needs: a
' secure send wrapper, a return-route reset, a watchdog for the API command thread, and a timeout
' estimate for adding a node. An optimize first waits until this interface's outgoing queues
' drain, then pings the node and requests a neighbor update. After that it may move the node to a
' better interface and, for non-Slave nodes, calls DS_Set_Reset_Return_Route, which deletes the
' node's return routes and then reassigns them. ZWaveAPIThread_Queue, which
' ZWaveAPIThread_Start_Check creates, is one of the queues the optimize waits on. Add_Node_Timeout
' turns the node counts from Add_Node_Numbers into a time allowance.
Imports HSPI_ZWave.ZW_ConstantsEnums
Imports System.Linq
Imports System.Threading
Imports System.Collections.Concurrent

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI




#Region "Zensys_API Definitions"

#End Region
#Region "HS Z-Wave Network Nodes and Network use configuration definitions"


    ' this holds root level and routed nodes. This count from 1 includes only regular network devices

#End Region


    ''' <summary>
    ''' Returns one RNNU_ARR_Returns value that combines the neighbor update result with the return
    ''' route result. Each failure appends the node ID and a space to ErrorList. Quietly suppresses
    ''' only the warnings; debug logging still happens. TimeToWait is used only in log text. A
    ''' SkipARR above zero stops after the update and the interface check.
    ''' </summary>
    Private Function DS_RequestNodeNeighborUpdate_ProcessNode(ByRef zd As clsZWaveDevice, ByRef ErrorList As String, ByRef ContinueDoo As Boolean, ByRef RemoteIFUpdated As Boolean, ByRef ReturnRouteAdded As Boolean, ByRef TimeToWait As TimeSpan, ByVal SkipARR As Integer, Quietly As Boolean, Optional ByRef Res As ControllerFunction = Nothing) As RNNU_ARR_Returns

        If zd Is Nothing Then
            Return RNNU_ARR_Returns.Invalid_Environment
        End If

        With zd

            Dim QueueCount As Integer

            Dim sw As Stopwatch
            Dim arrres As ARR_Returns
            Dim isBattery As Boolean

            If .API Is Nothing Then
                Return RNNU_ARR_Returns.Invalid_Environment
            End If

            ' A disabled interface fails at once, before any waiting or traffic.
            If .API.Disabled Then
                ErrorList &= zd.Node_ID & " "
                If Not Quietly Then
                    Util.LogWarning(gFriendlyName & ": Unable to optimize node " & zd.Node_ID.ToString & ", " & Util.DeviceName(zd.dvRef) & ", the interface it uses is disabled or disconnected. ", Res, "#D58000")
                End If
                Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
            End If

            ' The total counts the device's own interface TransmitQ plus this instance's API
            ' thread queues. A queue that is Nothing counts as empty.
            QueueCount = 0
            If .API.TransmitQ IsNot Nothing Then
                QueueCount += .API.TransmitQ.Count
            End If
            If ZWaveAPIThread_Queue IsNot Nothing Then
                QueueCount += ZWaveAPIThread_Queue.Count
            End If
            If ZWaveAPIThread_Priority IsNot Nothing Then
                QueueCount += ZWaveAPIThread_Priority.Count
            End If

            ' Polls every 100 ms. When all three counts reach zero it goes on; after 60 seconds it
            ' gives up and returns RNNU_NoStart_ARR_Not_Done.
            If QueueCount > 0 Then
                ' Let's pause while waiting for all other queued traffic to complete before starting an ARR
                Dim TimeStart As Date = Date.Now
                Dim TwoMinuteWarning As Integer = 1
                Do
                    DoWait(100)
                    QueueCount = 0
                    If .API.TransmitQ IsNot Nothing Then
                        QueueCount += .API.TransmitQ.Count
                    End If
                    If ZWaveAPIThread_Queue IsNot Nothing Then
                        QueueCount += ZWaveAPIThread_Queue.Count
                    End If
                    If ZWaveAPIThread_Priority IsNot Nothing Then
                        QueueCount += ZWaveAPIThread_Priority.Count
                    End If
                    If QueueCount = 0 Then
                        Exit Do
                    End If
                    If Date.Now.Subtract(TimeStart).TotalSeconds > 60 Then
                        ErrorList &= zd.Node_ID & " "
                        If Not Quietly Then
                            Util.LogWarning(gFriendlyName & ": Unable to optimize node " & zd.Node_ID.ToString & ", " & Util.DeviceName(zd.dvRef) & ", the interface it uses has been busy for a minute. ", Res, "#D58000")
                        End If
                        Return RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done
                    End If
                    Dim CurrDiff As TimeSpan = Date.Now.Subtract(TimeStart)
                    ' Seconds is the 0–59 component, and TwoMinuteWarning starts at 1. So the
                    ' first poll, at second 0, logs the warning and stores 0. The poll at second
                    ' 30 logs again and stores 30, and the 60 second limit ends the loop soon
                    ' after.
                    If CurrDiff.Seconds Mod 30 = 0 AndAlso CurrDiff.Seconds <> TwoMinuteWarning Then
                        TwoMinuteWarning = CurrDiff.Seconds
                        Util.LogWarning(gFriendlyName & ": is waiting to start an optimize until the interface commands to be transmitted empties.  Will wait until " & TimeStart.AddMinutes(5).ToLongTimeString(), Res, "#D58000")
                    End If
                Loop
            End If
            sw = New Stopwatch
            sw.Reset()
            sw.Start()

            Try

                Dim tmp As ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status = 0
                Dim rf As Response_Frame_Object = Nothing
                Dim res2 As ZW_ConstantsEnums.ZW_Response_Frame_Keys
                Dim waiting As Boolean
                Dim NNUCount As Integer

                NNUCount = 0
                ' The node must answer a NO_OPERATION before a neighbor update is requested; a
                ' node that does not answer is reported as RNNU_Cannot_Reach.
                If Not .API.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True) Then
                    ErrorList &= zd.Node_ID & " "
                    Return RNNU_ARR_Returns.RNNU_Cannot_Reach
                End If

                ' Each pass sends the request and waits twice with different flags. If the second
                ' wait returns True, control jumps to Waiting2 with waiting still True. Every
                ' other exit from this loop passes the line that sets waiting to False, so only
                ' the Waiting2 path can reach the status Select below.
                Do
                    res2 = .API.FUNC_ID_ZW_RequestNodeNeighborUpdate(zd.Node_ID, True)
                    waiting = True
                    WaitForFinish(res2, "DS_RequestNodeNeighborUpdate_ProcessNode(WaitForStart)", True, True)
                    If WaitForFinish(res2, "DS_RequestNodeNeighborUpdate_ProcessNode", False, False) Then
                        GoTo Waiting2
                    End If
                    waiting = False
                    rf = Response(res2)
                    If rf Is Nothing Then
                        tmp = ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_FAILED
                        GoTo UpdateManager1
                    End If
                    If rf.StatusReturn.StatusSet Then
                        tmp = rf.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status
                        ' A FAILED status gets one retry after 250 ms. On the second pass NNUCount
                        ' is 1, so a repeated FAILED leaves the loop.
                        If tmp = ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_FAILED Then
                            ' if the status is fail, try again
                            If NNUCount > 0 Then
                                Exit Do
                            End If
                            System.Threading.Thread.Sleep(250)
                            NNUCount += 1
                        Else
                            Exit Do
                        End If
                    Else
                        If gDebugLog Then
                            LogDebug("NODE NEIGHBOR UPDATE RETURNED, STATUS NOT SET!")
                        End If
                        GoTo UpdateManager1
                    End If
                Loop
                If gDebugLog Then
                    LogDebug("NODE NEIGHBOR UPDATE STATUS RETURNED=" & rf.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status.ToString)
                End If
                GoTo UpdateManager1
' Waiting stays True unless the response was aborted or its status is not DONE. When no response
' object exists, tmp keeps its last value, 0 or an earlier status, for the Select.
Waiting2:
                rf = Response(res2)
                If rf IsNot Nothing Then
                    tmp = rf.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status
                    If rf.Error_Abort Then
                        waiting = False
                    ElseIf rf.StatusReturn.REQUEST_NODE_NEIGHBOR_UPDATE_status <> ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_DONE Then
                        waiting = False
                    End If
                End If
UpdateManager1:
                ' Not-waiting covers no response, an unset status, a failed ping loop and an
                ' aborted or non-DONE result. ContinueDoo is set only here. The soft reset and its
                ' pause are skipped when the status is FAILED.
                If Not waiting Then
                    ErrorList &= zd.Node_ID & " "
                    If Not Quietly Then
                        If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BATTERY) Then
                            Util.LogWarning(gFriendlyName & ": Unable to optimize node " & zd.Node_ID.ToString & ", " & Util.DeviceName(zd.dvRef) & ", it did not respond. This battery powered device needs to be awake to use this Z-Wave feature.", Res, "#D58000")
                        Else
                            Util.LogWarning(gFriendlyName & ": Unable to optimize node " & zd.Node_ID.ToString & ", " & Util.DeviceName(zd.dvRef) & ", it did not respond. ", Res, "#D58000")
                        End If
                    End If
                    ContinueDoo = True

                    If tmp <> ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_FAILED Then
                        .API.FUNC_ID_SERIAL_API_SOFT_RESET()
                        DoWait(SOFT_RESET_TIME)
                    End If

                    Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
                Else
                    ' VB takes the first Case that matches, so a value of 33 is handled by the Is
                    ' < 34 branch and never by 33 To 35. Only DONE continues past this Select;
                    ' every other status returns here, and most of them soft-reset the interface
                    ' first.
                    Select Case tmp

                        Case ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_DONE
                            sw.Stop()
                            LogDebug("Optimize: " & "Time=" & sw.Elapsed.ToString & ", Allowed=" & TimeToWait.ToString & " for device " & Util.DeviceName(zd.dvRef))

                        Case Is < 34 ' timeout
                            If Not Quietly Then
                                Util.LogWarning(gFriendlyName & ": Unable to optimize node " & zd.Node_ID.ToString & ", " & Util.DeviceName(zd.dvRef) & ", there was no indication that the node neighbor update started. ", Res, "#D58000")
                            End If
                            ErrorList &= zd.Node_ID & " "
                            Try
                                .API.FUNC_ID_SERIAL_API_SOFT_RESET()
                                DoWait(SOFT_RESET_TIME)
                            Catch ex As Exception

                            End Try
                            Return RNNU_ARR_Returns.RNNU_NoStart_ARR_Not_Done

                        Case 33 To 35 ' timeout, done waiting, or aborted
                            If Not Quietly Then
                                Util.LogWarning(gFriendlyName & ": Unable to optimize node " & zd.Node_ID.ToString & ", " & Util.DeviceName(zd.dvRef) & ", the node neighbor update has exceeded the time period.", Res, "#D58000")
                            End If
                            ErrorList &= zd.Node_ID & " "
                            Try
                                .API.FUNC_ID_SERIAL_API_SOFT_RESET()
                                DoWait(SOFT_RESET_TIME)
                            Catch ex As Exception

                            End Try
                            Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done

                        Case ZW_ControllerConst.REQUEST_NODE_NEIGHBOR_UPDATE_status.REQUEST_NEIGHBOR_UPDATE_FAILED
                            If Not Quietly Then
                                Util.LogWarning(gFriendlyName & ": Unable to optimize node " & zd.Node_ID.ToString & ", " & Util.DeviceName(zd.dvRef) & ", the node neighbor update failed. ", Res, "#D58000")
                            End If
                            sw.Stop()
                            LogDebug("Optimize: " & "Time=" & sw.Elapsed.ToString & ", Allowed=" & TimeToWait.ToString & " for device " & Util.DeviceName(zd.dvRef))
                            ' Failure confirmed by Silicon Labs as a failure.
                            ErrorList &= zd.Node_ID & " "
                            Try
                                .API.FUNC_ID_SERIAL_API_SOFT_RESET()
                                DoWait(SOFT_RESET_TIME)
                            Catch ex As Exception

                            End Try
                            Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done

                        ' Unexpected statuses return without a soft reset.
                        Case Else
                            If Not Quietly Then
                                Util.LogWarning(gFriendlyName & ": Unable to optimize node " & zd.Node_ID.ToString & ", " & Util.DeviceName(zd.dvRef) & ", the node neighbor update had an unexpected status=" & tmp.ToString, Res, "#D58000")
                            End If
                            ErrorList &= zd.Node_ID & " "
                            Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done

                    End Select
                End If

            Catch ex As Exception
                ErrorList &= zd.Node_ID & " "
                LogDebug("Optimize: exception for node " & zd.Node_ID.ToString & ": " & ex.Message)
                Return RNNU_ARR_Returns.RNNU_Error_ARR_Not_Done
            End Try


            Try
                ' With a single interface the node's network entry is set to 0. With more
                ' interfaces, Find_Best_Interface runs only when the node asks for a remote
                ' interface or its entry is 254. Any exception here reports RemoteIFUpdated as
                ' True.
                If gZWave.IFace_Count < 2 Then
                    MyNetwork(zd.Node_ID) = 0
                Else
                    If gZWave.IFace_Count > 1 Then
                        If zd.ZWRoot.Set_Remote_Interface Or MyNetwork(zd.Node_ID) = 254 Then
                            gZWave.Find_Best_Interface(zd, RemoteIFUpdated, True)
                        End If
                    Else
                        RemoteIFUpdated = True
                    End If
                End If
            Catch ex As Exception
                RemoteIFUpdated = True
            End Try

            ' When SkipARR is above zero, the neighbor update counts as done and the return routes
            ' are left untouched.
            If SkipARR > 0 Then
                Return RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
            End If

            ReturnRouteAdded = False
            ' ARR process
            isBattery = True
            Try
                If .API.LocalRoot(zd.Node_ID).BasicType = Zensys.ZWave.Xml.BasicDeviceClass.Slave Then
                    isBattery = False
                End If
            Catch ex As Exception

            End Try
            ' DS_Set_Reset_Return_Route itself returns ARR_Not_Applicable for Slave nodes; the
            ' check here avoids the call entirely.
            If isBattery Then
                arrres = DS_Set_Reset_Return_Route(zd, True)
                If arrres = ARR_Returns.Successful Then
                    ReturnRouteAdded = True
                End If
            Else
                arrres = ARR_Returns.ARR_Not_Applicable
            End If
            If ReturnRouteAdded Then
                Return RNNU_ARR_Returns.Successful
            End If
            ' Maps the return route result onto the combined value. Controller_No_Function maps to
            ' NoRoute, and Invalid_Environment and Unknown map to Error. A value not listed falls
            ' through to Unknown at the end.
            Select Case arrres
                Case ARR_Returns.ARR_Not_Applicable
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_Not_Applicable
                Case ARR_Returns.ARR_Error
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_Error
                Case ARR_Returns.ARR_NoRoute
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute
                Case ARR_Returns.ARR_Not_Done
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_Not_Done
                Case ARR_Returns.Controller_No_Function
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_NoRoute
                Case ARR_Returns.Invalid_Environment
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_Error
                Case ARR_Returns.Unknown
                    Return RNNU_ARR_Returns.RNNU_Success_ARR_Error
            End Select
        End With
        Return RNNU_ARR_Returns.Unknown

    End Function

    ''' <summary>
    ''' Sends through MASTER_Send_Data_REAL with fixed arguments: normal transmit, undefined secure
    ''' and CRC16 modes, and the two trailing flags True and False. Before the interface is fully
    ''' initialised it returns TRANSMIT_COMPLETE_FAIL without sending.
    ''' </summary>
    Friend Function MASTER_Send_Data_Security(nodeid As Integer, byteData() As Byte, META As Boolean) As ZW_ControllerConst.SEND_DATA_Status
        Dim o As ZW_ControllerConst.SEND_DATA_Status
        Dim rfArray() As Byte = Nothing
        If Not InitFull Then
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End If

        Try

            LogDebug("SEND DATA Secure, nodeid: " & nodeid.ToString & " using interface " & gFriendlyName & " (" & CTRL_Node.ToString & ")")
            o = 0
            o = MASTER_Send_Data_REAL(nodeid, byteData, False, 0, Nothing, rfArray, META, NormalTX, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, True, False)
            Return o

        Catch exa As ThreadAbortException
            MASTER_Send_Data_REAL_Busy = False
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        Catch ex As Exception
            MASTER_Send_Data_REAL_Busy = False
            LogError("Sending Z-Wave data (B): " & ex.Message)
            Return ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL
        End Try

    End Function


    'Deletes all routes for the node, and assigns new ones. 
    Friend Function DS_Set_Reset_Return_Route(ByRef zd As clsZWaveDevice, Priority As Boolean) As ARR_Returns

        ' Returns Controller_No_Function for nodes that take no return routes. These are nodes
        ' matched by the two clsZwave device checks, nodes this instance's LocalRoot lists as
        ' Controller or StaticController, and nodes reporting the scene controller configuration
        ' class.
        If zd Is Nothing Then
            Return ARR_Returns.Invalid_Environment
        End If
        With zd
            If ZWave_Utils.InvalidNode(.Node_ID) Then
                Return ARR_Returns.Invalid_Environment
            End If

            If clsZwave.IsCooperSceneController(zd) Or clsZwave.IsLevitonWallController(zd) Then
                Return ARR_Returns.Controller_No_Function
            End If

            ' This check uses this instance's LocalRoot, while the Slave check below uses the
            ' LocalRoot of the node's own interface, .API.
            If LocalRoot(.Node_ID) IsNot Nothing AndAlso (LocalRoot(.Node_ID).BasicType = Zensys.ZWave.Xml.BasicDeviceClass.StaticController Or LocalRoot(.Node_ID).BasicType = Zensys.ZWave.Xml.BasicDeviceClass.Controller) Then
                Return ARR_Returns.Controller_No_Function
            End If

            Try
                ' An exception from CheckClass is ignored and the reset goes on.
                If .ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then
                    Return ARR_Returns.Controller_No_Function
                End If
            Catch ex As Exception
            End Try

            Try
                ' A node that its interface does not know, or that is a Slave, gets
                ' ARR_Not_Applicable. An exception during this lookup is ignored.
                If .API.LocalRoot(.Node_ID) Is Nothing Then
                    Return ARR_Returns.ARR_Not_Applicable
                End If
                If .API.LocalRoot(.Node_ID).BasicType = Zensys.ZWave.Xml.BasicDeviceClass.Slave Then
                    Return ARR_Returns.ARR_Not_Applicable
                End If
            Catch ex As Exception

            End Try

            Dim resid As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Dim foundnodetmp As Boolean = False
            Try
                LogDebug("Removing current return routes for node " & .Node_ID.ToString)
                If .API Is Nothing Then
                    LogError("HomeSeer cannot handle a Z-Wave command (SET/RESET RETURN ROUTE) because the requested Z-Wave interface is not operational.")
                    Return Nothing
                End If
                ' Deletion must succeed before assignment. If the wait reports failure or anything
                ' throws, ARR_Error is returned and no new routes are assigned.
                resid = .API.FUNC_ID_ZW_DeleteReturnRoute(.Node_ID, Priority)
                foundnodetmp = WaitForFinish(resid, "DS_Set_Reset_Return_Route", True, False)
                If Not foundnodetmp Then
                    LogDebug("Delete Return Route for all routes in node " & .Node_ID.ToString & " FAILED")
                    LogWarning("Delete (current) Return Routes for " & DeviceName(zd) & " (" & .Node_ID.ToString & ") failed, Add Return Route will not be attempted.")
                    Return ARR_Returns.ARR_Error
                End If
            Catch ex As Exception
                LogDebug("Delete Return Route for all routes in node " & .Node_ID.ToString & " FAILED: " & ex.Message)
                Return ARR_Returns.ARR_Error
            End Try
            ' The final result is whatever DS_AssignRoutesForAllDestNodes reports.
            Return App.DS_AssignRoutesForAllDestNodes(zd, Priority)

        End With
    End Function


    ''' <summary>
    ''' Creates the event, left unsignalled, and the command queue on first use. It then starts a
    ''' new API command thread when none exists, when the current one is not alive, or when its
    ''' state is exactly one of the listed values. The priority queue is not created here.
    ''' </summary>
    Friend Sub ZWaveAPIThread_Start_Check()
        Dim Restart As Boolean = False
        Try
            If ZWaveAPIThread_MRE Is Nothing Then
                ZWaveAPIThread_MRE = New ManualResetEvent(False)
            End If
            If ZWaveAPIThread_Queue Is Nothing Then
                ZWaveAPIThread_Queue = New Queue
            End If

            If ZWaveAPIThread Is Nothing Then
                Restart = True
            Else
                If Not ZWaveAPIThread.IsAlive Then
                    Restart = True
                End If
                ' Being more restrictive on "Bad" thread states
                Select Case ZWaveAPIThread.ThreadState
                    ' ThreadState is a flags value and Select Case matches only exact values, so a
                    ' combined state matches none of these cases. A dead thread is still caught by
                    ' the IsAlive check above.
                    Case ThreadState.StopRequested, ThreadState.Unstarted, ThreadState.Stopped, ThreadState.AbortRequested, ThreadState.Aborted
                        LogError(gFriendlyName & ": Z-Wave API Command Execution thread was in a bad state - restarting: " & ZWaveAPIThread.ThreadState.ToString)
                        Restart = True
                End Select
            End If

            If Restart Then
                ZWaveAPIThread = New Thread(AddressOf ZWaveAPIThreadProc)
                ' The name ends in gFriendlyName, or in "Main" when that name is empty.
                ZWaveAPIThread.Name = "(System)_" & Util.GTS & "_Z-Wave_API_Commands_" & IIf(String.IsNullOrEmpty(gFriendlyName), "Main", gFriendlyName).ToString
                ZWaveAPIThread.Start()
                LogInfo(gFriendlyName & ": The Z-Wave API Execution Thread was Started or Restarted.")
            End If
        Catch ex As Exception
            LogError(gFriendlyName & ": Exception starting the Z-Wave API Execution Thread: " & ex.Message)
            LogDebug("Exception starting the Z-Wave API Execution Thread: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Sorts each existing node into exactly one bucket. Listening nodes that also beam count as
    ''' FLIRS, other listening nodes count as listening, and all remaining nodes count as
    ''' non-listening. Empty buckets are not set to zero before the early exits, so on a missing
    ''' network or an empty node list the caller's values stay unchanged.
    ''' </summary>
    Private Sub Add_Node_Numbers(ByRef TotalNodes As Byte, ByRef ListenNodes As Byte, ByRef NonListenNodes As Byte, ByRef FLIRSNodes As Byte)
        Dim lMyNetwork As clsZWNetwork_V3dot0
        lMyNetwork = MyNetwork()
        If lMyNetwork Is Nothing Then Exit Sub
        Dim GetNodes As clsZWaveRoot_3dot0() = Nothing
        GetNodes = lMyNetwork.GetNodeList
        If GetNodes Is Nothing Then Exit Sub
        If GetNodes.Length < 1 Then Exit Sub
        ' Counters are reset only once a non-empty node list is known to exist.
        TotalNodes = 0
        ListenNodes = 0
        NonListenNodes = 0
        FLIRSNodes = 0
        For Each Node In GetNodes
            If Node Is Nothing Then Continue For
            If Not Node.Exists Then Continue For
            TotalNodes += 1
            If IsListening(Node.NodeID) Then
                If IsBeamingNode(Node.NodeID) Then
                    FLIRSNodes += 1
                Else
                    ListenNodes += 1
                End If
            Else
                NonListenNodes += 1
            End If
        Next
        If Not ((ListenNodes + NonListenNodes) + FLIRSNodes) = TotalNodes Then
            LogWarning(gFriendlyName & ": The total nodes on interface " & gFriendlyName & " does not calculate properly within the totals of the node listening types.")
        End If
    End Sub

    ''' <summary>
    ''' Builds the allowance from the counts of listening, FLIRS and total nodes; the non-listening
    ''' count is read but not used. When Item.Outgoing is longer than 3 bytes, the total node count
    ''' is added as well. Example: 10 listening, 2 FLIRS and 15 total with a long Outgoing gives
    ''' 76000 + 2170 + 7034 + 10980 = 96184.
    ''' </summary>
    Private Function Add_Node_Timeout(ByRef Item As Response_Frame_Object) As Integer
        Dim TimeAllowed As Integer
        Dim nodetotal, nodefirst, nodenor, nodeflirs As Byte
        Try
            Add_Node_Numbers(nodetotal, nodefirst, nodenor, nodeflirs)
            ' Counts start at zero, so an empty or missing network gives a total of 1 and one
            ' listening node. The result is then 76217, or 76949 with a long Outgoing.
            If nodetotal = 0 Then nodetotal = 1
            If (nodefirst + nodenor + nodeflirs) = 0 Then nodefirst = nodetotal
            If Item.Outgoing IsNot Nothing AndAlso Item.Outgoing.Length > 3 Then
                TimeAllowed = 76000 + (nodefirst * 217) + (nodeflirs * 3517) + (nodetotal * 732)
            Else
                TimeAllowed = 76000 + (nodefirst * 217) + (nodeflirs * 3517)
            End If
        Catch ex As Exception
            ' Any exception, including a null Item, returns this fixed value instead.
            TimeAllowed = 79734
        End Try
        Return TimeAllowed
    End Function

End Class
End Namespace
