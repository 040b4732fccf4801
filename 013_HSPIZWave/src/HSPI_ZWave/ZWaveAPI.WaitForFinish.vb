' Queues Z-Wave API calls for a worker thread and lets callers block until a queued call has
' started and then finished. ZWaveAPIEnqueue puts a Response_Frame_Object on a normal or a
' priority queue and sets ZWaveAPIThread_MRE to wake the worker; while the network is optimizing,
' it rejects most functions by marking them aborted. WaitForFinish then polls the shared Response
' table, looking the item up by its function ID and send ID. It waits first for the item to
' appear, then for it to start, then for Complete, Error_Abort or its timeout.
' Set_Response_Frame_Timeout gives that timeout a per-function default in milliseconds when none
' is set.
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums

Imports HomeSeerAPI

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

    'this thread will process the commands to be enqueued so we don't hang the HS proper application when the zwave's busy handling the pile of interrupt-initiated zwave function calls.

    Friend Function WaitForFinish(ByVal Keys As ZW_ConstantsEnums.ZW_Response_Frame_Keys, ByVal sFrom As String, Optional ByVal Silent As Boolean = False, Optional ByVal WaitForStartOnly As Boolean = False) As Boolean
        ' sFrom appears only in log text and in the NAK check below, so Nothing is replaced to
        ' keep the string comparison and concatenation working.
        If sFrom Is Nothing Then sFrom = "(Unspecified" & ")"

        ' An undefined function ID is only logged; the wait still goes ahead with these keys.
        If Not [Enum].IsDefined(GetType(FUNC), Keys.FuncID) Then
            Util.LogError(gFriendlyName & ": Invalid Function ID in WaitForFinish: " & Keys.FuncID.ToString)
        End If

        Dim Item As Response_Frame_Object
        Dim Finished As Boolean

        ' Response(Keys) is re-read on every pass throughout, because the table entry can be
        ' replaced or removed by other code while this method waits.
        Item = Response(Keys)
        If Item Is Nothing Then
            'NOTE: sometimes we call WaitForFinish before we have a chance to Enqueue the command to be called!
            'so WAIT A SECOND before calling WaitForPrevious!
            Dim StartTime As Date = Date.Now
            ' Polls every 1 ms for up to 60 s for the entry to appear; if it never does, execution
            ' falls past the End If into Errored and returns False.
            Do
                Item = Response(Keys)
                If Item IsNot Nothing Then
                    Exit Do
                Else
                    Threading.Thread.Sleep(1)
                End If
                Dim Diff As TimeSpan = Date.Now.Subtract(StartTime)
                If Diff.TotalSeconds >= 60 Then Exit Do
            Loop
        End If
        If Item Is Nothing Then
            If gDebugLog Then
                Util.LogDebug(gFriendlyName & ": WaitForFinish Item never Materialized = " & Keys.FuncID.ToString & "/" & Keys.SendID.ToString)
            End If
        Else
            If gDebugLog Then
                Util.LogDebug(gFriendlyName & " ENTERING WaitForFinish (" & sFrom & ") with " & Keys.FuncID.ToString & "/" & Keys.SendID.ToString)
            End If
            ' An item that is already complete returns True, and one already aborted returns
            ' False, without any waiting.
            If Item.Complete Then GoTo Done
            If Item.Error_Abort = True Then GoTo Errored

            Dim TimeWait As New Stopwatch
            Dim LogIt As Boolean = False
            ' LastLog holds the rounded elapsed second of the last warning, so that several polls
            ' within the same logging window produce only one message.
            Dim LastLog As Integer = -1
            Dim MSG As String = ""

            ' Start phase: waits in 5 ms steps until the worker marks the item Started, or until
            ' it completes, aborts or disappears.
            If Not Item.Started Then
                'make sure this thing has STARTED to send before we wait for it.
                'everything that gets enqueued MUST get started reasonably soon, or we will have hung threads that pile up on the queue until OOM.
                '... the only time a command doesn't start is when there's a super-high-priority command ahead of it, something ... abnormal is happening.
                '... put a 120-second total timeout on waiting for prioritized commands to start.

                TimeWait.Start()
                Dim LastMsg As String = ""
                Do Until Item.Started
                    Threading.Thread.Sleep(5)
                    Item = Response(Keys)
                    If Item Is Nothing Then Exit Do
                    If Item.Complete Or Item.Error_Abort Then Exit Do

                    ' Progress warnings begin only after 10 s, and only when debug logging is on
                    ' and the caller did not pass Silent.
                    If TimeWait.ElapsedMilliseconds > 10000 Then
                        If gDebugLog Then
                            If Not Silent Then
                                Dim s As Integer = Convert.ToInt32(TimeWait.Elapsed.TotalSeconds)
                                ' Logs only in the first 100 ms after each 10-second mark of the
                                ' Seconds component. For example, at 20.05 s the values are
                                ' Seconds=20 (Mod 10 = 0), ms=50 and s=20, so it logs; at 20.08 s,
                                ' s is still 20, which equals LastLog, so it stays quiet.
                                LogIt = Util.IIf((TimeWait.Elapsed.Seconds Mod 10) = 0 AndAlso (TimeWait.Elapsed.Milliseconds < 100) AndAlso (s <> LastLog), True, False)
                                If LogIt Then
                                    LastLog = s

                                    Dim CmdString As String = Item.FuncID.ToString.Replace("ZW_", "").Replace("SERIAL_API_", "")

                                    If (Item.Node_Affected > 0) Then CmdString &= ", Node=" & Item.Node_Affected.ToString

                                    ' The command class is added only when the Command value is a
                                    ' defined command class type.
                                    If ([Enum].IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), Item.Command)) Then
                                        CmdString &= ", Cmd=" & Item.Command.ToString.Replace("COMMAND_CLASS_", "")
                                    End If

                                    MSG = gFriendlyName & ": A Z-Wave command (" & CmdString & ") on interface " & gFriendlyName & " is still waiting to be started after " & TimeWait.Elapsed.TotalSeconds.ToString("0000") & " seconds."
                                    ' LastMsg suppresses repeating the exact same text.
                                    If (MSG <> LastMsg) Then
                                        Util.LogWarning(MSG)
                                        LastMsg = MSG
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' After 120 s without a start the wait gives up and returns False. The item
                    ' itself is neither removed nor flagged here.
                    If (TimeWait.Elapsed.TotalSeconds > 120) Then
                        Util.LogError(gFriendlyName & ": A Z-Wave command on interface " & gFriendlyName & " did not start after two minutes and is being discarded - Z-Wave may not be operational.")
                        Util.LogDebug("03=" & Keys.FuncID.ToString & "/" & Keys.SendID.ToString)
                        GoTo Errored
                    End If
                    If Item Is Nothing Then Exit Do
                    If Item.Complete Or Item.Error_Abort Then Exit Do

                Loop
            End If

            ' After the start phase, a vanished item counts as success. With WaitForStartOnly the
            ' caller gets True as soon as the item has started.
            If Item Is Nothing Then GoTo Done
            If Item.Error_Abort = True Then GoTo Errored
            If Item.Complete Then GoTo Done
            If WaitForStartOnly Then GoTo Done

            Item = Response(Keys)
            If Item Is Nothing Then GoTo Done
            ' A default timeout is filled in only when none was set, and the result is written
            ' back through Response(Keys) so other readers of the table see it.
            If Item.FuncTimeout < 1 Then
                Set_Response_Frame_Timeout(Item)
                Response(Keys) = Item
            End If
            ' The timer restarts here, so the completion timeout counts from the start of sending,
            ' not from enqueueing.
            TimeWait.Reset()
            TimeWait.Start()
            LastLog = -1
            Dim LastMsg2 As String = ""
            Do
                Item = Response(Keys)
                If Item Is Nothing Then GoTo Done
                Finished = Item.Complete Or Item.Error_Abort
                ' If GotNak is set, any caller other than MASTER_Send_Data_REAL gets status 10 on
                ' the item's StatusReturn and a False result.
                If GotNak Then
                    If sFrom <> "MASTER_Send_Data_REAL" Then
                        Item.StatusReturn.Status = 10
                        GoTo Errored
                    End If
                End If
                ' Same 10-second throttle as in the start phase, applied only while the item is
                ' unfinished.
                If (TimeWait.ElapsedMilliseconds > 10000) And (Not Finished) Then
                    If gDebugLog Then
                        If Not Silent Then
                            Dim s As Integer = Convert.ToInt32(TimeWait.Elapsed.TotalSeconds)
                            LogIt = Util.IIf((TimeWait.Elapsed.Seconds Mod 10) = 0 AndAlso (TimeWait.Elapsed.Milliseconds < 100) AndAlso (s <> LastLog), True, False)
                            ' ASSIGN_RETURN_ROUTE and REQUEST_NODE_NEIGHBOR_UPDATE normally run
                            ' long, so their early warnings are held back: until 15 s and 30 s
                            ' respectively.
                            If (Item.FuncID = FUNC.ZW_ASSIGN_RETURN_ROUTE And TimeWait.Elapsed.Seconds < 15) Then LogIt = False
                            If (Item.FuncID = FUNC.ZW_REQUEST_NODE_NEIGHBOR_UPDATE And TimeWait.Elapsed.TotalSeconds < 30) Then LogIt = False

                            If LogIt Then
                                LastLog = s

                                ' Remaining is the timeout minus the elapsed time. For example, a
                                ' 60000 ms timeout at 20000 ms elapsed gives 40 s left.
                                Dim Remaining As New TimeSpan(0, 0, 0, 0, Item.FuncTimeout - TimeWait.ElapsedMilliseconds)

                                Dim LongTimeout As String = ""
                                ' A timeout above 20000 ms is called long in the message text.
                                If Item.FuncTimeout > 20000 Then LongTimeout = " and it has a long timeout period, " Else LongTimeout = ", "

                                Dim CmdString As String = Item.FuncID.ToString.Replace("ZW_", "").Replace("SERIAL_API_", "").Replace("_", " ")

                                If (Item.Node_Affected > 0) Then CmdString &= ", Node=" & Item.Node_Affected.ToString

                                If ([Enum].IsDefined(GetType(Zensys.ZWave.CommandClasses.Types), Item.Command)) Then
                                    CmdString &= ", Cmd=" & Item.Command.ToString.Replace("COMMAND_CLASS_", "")
                                End If

                                ' The closing figure is the full timeout in seconds. For example,
                                ' a FuncTimeout of 15000 shows "(15)".
                                MSG = gFriendlyName & ": A Z-Wave command (" & CmdString & ") on interface " & gFriendlyName & " is still in progress" & LongTimeout & Util.FormatTimeSpan(Remaining, True, True) & " to timeout. (" & (Item.FuncTimeout / 1000).ToString & ")"
                                If (MSG <> LastMsg2) Then
                                    Util.LogWarning(MSG)
                                    LastMsg2 = MSG
                                End If
                            End If
                        End If
                    End If
                End If

                If Item Is Nothing Then GoTo Done
                Finished = Item.Complete Or Item.Error_Abort

                'now we have to make sure we actually returned something!
                If (Finished) Or (TimeWait.ElapsedMilliseconds > Item.FuncTimeout) Then
                    Exit Do
                End If
                ' A 1 ms sleep between polls keeps the loop from spinning a core.
                Threading.Thread.Sleep(1)
            Loop

            ' Final read: only a Complete item returns True. An aborted or timed-out item falls
            ' through to Errored and returns False.
            Item = Response(Keys)
            If Item Is Nothing Then GoTo Done
            If Item.Complete Then GoTo Done

        End If

' Errored is reached both by GoTo and by falling through from the cases above that did not finish.
Errored:
        If gDebugLog Then
            Util.LogDebug(gFriendlyName & " LEAVING WaitForFinish FALSE (" & sFrom & ") with " & ResponseKeyString(Keys).Replace("-", "/"))
        End If
        Return False

Done:
        If gDebugLog Then
            Util.LogDebug(gFriendlyName & " LEAVING WaitForFinish TRUE  (" & sFrom & ") with " & ResponseKeyString(Keys).Replace("-", "/"))
        End If
        Return True

    End Function

    ''' <summary>
    ''' Sets FuncTimeout in milliseconds by function ID, but only when it is below 1, so a timeout
    ''' the caller already set is kept. Exceptions are swallowed, and the item keeps whatever value
    ''' it had at that point.
    ''' </summary>
    Private Sub Set_Response_Frame_Timeout(ByRef Item As Response_Frame_Object)

        If Item Is Nothing Then Exit Sub

        Try
            If Item.FuncTimeout < 1 Then
                Select Case Item.FuncID
                    Case FUNC.ZW_REQUEST_NETWORK_UPDATE
                        Item.FuncTimeout = 65000
                        Exit Select
                    Case FUNC.ZW_SEND_NODE_INFORMATION
                        Item.FuncTimeout = 15000
                        Exit Select
                    Case FUNC.ZW_SEND_DATA, FUNC.ZW_SEND_DATA_META, FUNC.ZW_SEND_DATA_BRIDGE
                        Item.FuncTimeout = gSendTimeout
                    ' Multi-node sends allow 1000 ms per node, capped at 20000. For example,
                    ' SendMultiCount 5 gives 5000 ms and 30 gives 20000 ms; fewer than 2 nodes
                    ' uses gSendTimeout.
                    Case FUNC.ZW_SEND_DATA_MULTI
                        If Item.SendMultiCount < 2 Then
                            Item.FuncTimeout = gSendTimeout
                        Else
                            Try
                                Item.FuncTimeout = 1000 * Item.SendMultiCount
                                If Item.FuncTimeout > 20000 Then Item.FuncTimeout = 20000
                            Catch ex As Exception
                                Item.FuncTimeout = 8000
                            End Try
                        End If
                    Case FUNC.MEMORY_PUT_BUFFER, FUNC.NVM_BACKUP_RESTORE
                        Item.FuncTimeout = 16000
                    Case FUNC.MEMORY_GET_BUFFER, FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET, FUNC.NVR_GET_VALUE
                        Item.FuncTimeout = 8000
                    Case FUNC.ZW_ARE_NODES_NEIGHBOURS
                        Item.FuncTimeout = 1000
                    Case FUNC.ZW_ASSIGN_RETURN_ROUTE, FUNC.ZW_ASSIGN_SUC_RETURN_ROUTE
                        Item.FuncTimeout = 8000
                    Case FUNC.ZW_ADD_NODE_TO_NETWORK
                        ' Add-node and controller-change share the timeout computed by
                        ' Add_Node_Timeout for this item.
                        Item.FuncTimeout = Add_Node_Timeout(Item)
                    Case FUNC.ZW_CONTROLLER_CHANGE
                        Item.FuncTimeout = Add_Node_Timeout(Item)
                    Case FUNC.ZW_DELETE_RETURN_ROUTE, FUNC.ZW_DELETE_SUC_RETURN_ROUTE
                        Item.FuncTimeout = 8000
                    Case FUNC.ZW_REMOVE_FAILED_NODE_ID
                        Item.FuncTimeout = 45000
                        Exit Select
                    Case FUNC.ZW_REPLACE_FAILED_NODE
                        Item.FuncTimeout = 120000
                    Case FUNC.ZW_REPLICATION_SEND_DATA
                        Item.FuncTimeout = 20000
                    Case FUNC.ZW_REQUEST_NODE_INFO
                        Item.FuncTimeout = 15000
                        Exit Select
                    Case FUNC.ZW_REQUEST_NODE_NEIGHBOR_UPDATE
                        ' Every branch currently yields 60000 ms per node before the scaling
                        ' below.
                        If ZWave_Utils.ValidNode(Item.Node_Affected) Then
                            If IsBeamingNode(Item.Node_Affected) Then
                                Item.FuncTimeout = 60000
                            Else
                                Item.FuncTimeout = 60000
                            End If
                        Else
                            Item.FuncTimeout = 60000
                        End If
                        ' The timeout is scaled by CTRL_NodeCountLocal and capped at 690000 ms.
                        ' For example, 5 nodes give 300000 ms; 12 nodes give 720000, which is
                        ' capped to 690000.
                        If CTRL_NodeCountLocal > 1 Then Item.FuncTimeout = Item.FuncTimeout * CTRL_NodeCountLocal
                        If Item.FuncTimeout > 690000 Then Item.FuncTimeout = 690000
                    Case FUNC.ZW_SEND_SUC_ID
                        Item.FuncTimeout = 15000
                    Case FUNC.ZW_SET_DEFAULT
                        Item.FuncTimeout = 5000
                    Case FUNC.ZW_SET_LEARN_MODE
                        Item.FuncTimeout = 360000
                    Case FUNC.ZW_SET_SUC_NODE_ID
                        Item.FuncTimeout = 8000
                    Case FUNC.STORE_HOMEID
                        Item.FuncTimeout = 20000
                    Case FUNC.STORE_NODEINFO
                        Item.FuncTimeout = 20000
                End Select

                ' Functions not listed here, or a listed case that produced a value below 1 (for
                ' example, gSendTimeout being 0), fall back to 15000 ms.
                If Item.FuncTimeout < 1 Then Item.FuncTimeout = 15000
            End If

        Catch Ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds the lookup key for the Response table from an item's function ID and send ID; a
    ''' Nothing item yields Nothing.
    ''' </summary>
    Friend Shared Function ResponseKey(ByRef Item As Response_Frame_Object) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        If Item Is Nothing Then Return Nothing
        Return New ZW_ConstantsEnums.ZW_Response_Frame_Keys With {.FuncID = Item.FuncID, .SendID = Item.SendID}
    End Function

    ''' <summary>
    ''' Formats a key as the function name, a dash and the send ID in hex. For example, ZW_SEND_DATA
    ''' with send ID 31 gives "ZW_SEND_DATA-1F"; WaitForFinish swaps the dash for a slash in its
    ''' logs.
    ''' </summary>
    Friend Shared Function ResponseKeyString(ByRef Keys As ZW_ConstantsEnums.ZW_Response_Frame_Keys) As String
        Return Keys.FuncID.ToString & "-" & Hex(Keys.SendID)
    End Function

    ''' <summary>
    ''' Overload that builds the same key from raw values, used when no item object is at hand.
    ''' </summary>
    Friend Shared Function ResponseKey(ByVal FID As FUNC, ByVal SendID As Byte) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Keys.FuncID = FID
        Keys.SendID = SendID
        Return Keys
    End Function

    ''' <summary>
    ''' The queues are shared state read by the worker thread that ZWaveAPIThread_MRE wakes. The
    ''' item is passed ByRef so that Error_Abort set here is seen by whoever waits on it.
    ''' </summary>
    Private Sub ZWaveAPIEnqueue(ByRef Item As Response_Frame_Object, ByVal Priority As Boolean)
        'this function will enqueue an item to be sent to the ZWaveAPI without making the calling routine wait while it's waaaay down in the stack to get done processing... 
        '  ... side effect: you can't get a result or return code from the ZWave API function as the calling function doesn't wait for the function to complete...

        If Item Is Nothing Then Exit Sub
        ' The queues are created lazily on the first enqueue.
        If ZWaveAPIThread_Queue Is Nothing Then ZWaveAPIThread_Queue = New Queue
        If ZWaveAPIThread_Priority Is Nothing Then ZWaveAPIThread_Priority = New Queue
        Try
            Dim Keys As ZW_ConstantsEnums.ZW_Response_Frame_Keys
            Keys = ResponseKey(Item.FuncID, Item.SendID)
            ' If an entry with the same key is already in the Response table, a normal-priority
            ' enqueue blocks in WaitForPrevious first; priority items skip this wait.
            If Response(Keys) IsNot Nothing Then
                If Priority = False Then
                    WaitForPrevious(Item.FuncID, Item.SendID)
                End If
            End If

            Try
                ' While the network is optimizing, only the functions listed below may be queued.
                If MyNetwork() IsNot Nothing AndAlso MyNetwork().Optimizing Then
                    'we should only log this if the command we're trying to send REQUIRES optimization to be OFF
                    Dim Allowed As Boolean = True

                    Select Case Item.FuncID
                        ' This case has an empty body, so Allowed stays True for every function
                        ' listed in it.
                        Case FUNC.SERIAL_API_GET_INIT_DATA,
                            FUNC.SERIAL_API_APPL_NODE_INFORMATION,
                            FUNC.ZW_GET_CONTROLLER_CAPABILITIES,
                            FUNC.SERIAL_API_GET_CAPABILITIES,
                            FUNC.SERIAL_API_SOFT_RESET,
                            FUNC.SERIAL_API_SETUP,
                            FUNC.MEMORY_GET_ID,
                            FUNC.MEMORY_GET_BYTE,
                            FUNC.MEMORY_PUT_BYTE,
                            FUNC.MEMORY_GET_BUFFER,
                            FUNC.MEMORY_PUT_BUFFER,
                            FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET,
                            FUNC.NVR_GET_VALUE,
                            FUNC.NVM_BACKUP_RESTORE,
                            FUNC.ZW_GET_NODE_PROTOCOL_INFO,
                            FUNC.ZW_ASSIGN_RETURN_ROUTE,
                            FUNC.ZW_DELETE_RETURN_ROUTE,
                            FUNC.ZW_REQUEST_NODE_NEIGHBOR_UPDATE,
                            FUNC.ZW_ASSIGN_SUC_RETURN_ROUTE,
                            FUNC.ZW_DELETE_SUC_RETURN_ROUTE,
                            FUNC.ZW_REDISCOVERY_NEEDED,
                            FUNC.ZW_REQUEST_NODE_NEIGHBOR_UPDATE_OPTIONS,
                            FUNC.ZW_REQUEST_NEW_ROUTE_DESTINATIONS,
                            FUNC.ZW_IS_NODE_WITHIN_DIRECT_RANGE,
                            FUNC.ZW_GET_ROUTING_TABLE_LINE,
                            FUNC.LOCK_ROUTE_RESPONSE,
                            FUNC.ZW_GET_PRIORITY_ROUTE,
                            FUNC.ZW_GET_NEIGHBOR_COUNT,
                            FUNC.ZW_ARE_NODES_NEIGHBOURS,
                            FUNC.ZW_GET_PROTOCOL_STATUS,
                            FUNC.ZW_SET_ROUTING_MAX,
                            FUNC.ZW_GET_ROUTING_MAX

                        ' Plain and bridge sends are allowed only for NO_OPERATION and the
                        ' association command classes; every other command class is refused.
                        Case FUNC.ZW_SEND_DATA, FUNC.ZW_SEND_DATA_BRIDGE
                            Select Case Item.Command
                                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NO_OPERATION
                                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION,
                                    Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION_GRP_INFO,
                                    Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION
                                    'association commands may still be sent
                                Case Else
                                    Allowed = False
                            End Select

                        Case Else
                            Allowed = False
                    End Select
                    If Allowed = False Then
                        If Item.Node_Affected > 0 Then
                            Util.LogWarning("Z-Wave Command " & Item.FuncID.ToString.Replace("ZW_", "").Replace("SERIAL_API_", "").Replace("_", " ") & "(Node " & Item.Node_Affected.ToString & ") cannot be carried out while network optimization is taking place.")
                        Else
                            Util.LogWarning("Z-Wave Command " & Item.FuncID.ToString.Replace("ZW_", "").Replace("SERIAL_API_", "").Replace("_", " ") & " cannot be carried out while network optimization is taking place.")
                        End If
                        ' A refused item is flagged Error_Abort and is never queued, so a later
                        ' WaitForFinish on it returns False immediately.
                        Item.Error_Abort = True
                        Exit Sub
                    End If

                End If
            Catch ex As Exception

            End Try

            ' Any exception from the optimization check is swallowed by the inner Try, so the item
            ' is still queued.
            If Priority Then
                ZWaveAPIThread_Priority.Enqueue(Item)
            Else
                ZWaveAPIThread_Queue.Enqueue(Item)
            End If

            ZWaveAPIThread_MRE.Set() 'this thread will wake up if it's in the wait state.

        Catch ex As Exception
            ' On an enqueue failure the item is flagged Error_Abort, so a caller waiting on it
            ' gets False instead of waiting out the timeouts.
            If Not (Item Is Nothing) Then
                Util.LogError("API Enqueue Exception, Func=" & Item.FuncID.ToString.Replace("ZW_", "").Replace("SERIAL_API_", "").Replace("_", " ") & ", Ex=: " & ex.Message)
                Item.Error_Abort = True
            Else
                Util.LogError("API Enqueue Exception: " & ex.Message)
            End If
        End Try
    End Sub

End Class
End Namespace
