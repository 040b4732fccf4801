Imports System.Collections.Concurrent
Imports System.Threading
Imports HomeSeerAPI
Imports Zensys.ZWave.Enums
Imports Command_Classes = Zensys.ZWave.CommandClasses


Namespace HSPI_ZWave
Partial Class ZWaveAPI


    ' The main ZWave Interface Thread function, this thread function serves as the "gate" for Tx of commands 
    ' to the Z-Wave network via the ZWave_Send() function, only one command may be sent at a given time.
    ' After threads submit commands, they should wait for the response and do not proceed until it is received
    ' or a timeout occurs.   Response frames (unsolicited incoming and responses to previously submitted commands)
    ' are handled in the Incoming() received subroutine which comes in via event call back from the Controller Class.
    Private Sub ZWaveAPIThreadProc()
        Dim TXItem, TXItemResponse As Response_Frame_Object
        Dim TXResponseKey As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim TimeoutCount As Integer
        Dim ReturnRes As Boolean
        Dim NoReponseCount As Integer

        ManagedThreadAdd(ZWaveAPIThread)
        While True
            Try

                ' Make Sure the queues are initialized
                If ZWaveAPIThread_Queue Is Nothing Then ZWaveAPIThread_Queue = New Queue
                If ZWaveAPIThread_Priority Is Nothing Then ZWaveAPIThread_Priority = New Queue

                ' Check if this is a priority item, would probably take priority after being de-queued
                ' but if there are both priority items and non-priority items on the Queue this simply gives
                ' priority items the opportunity to be excuted first, without getting stuck at the end of the queue.
                APIQueueCount = ZWaveAPIThread_Queue.Count + ZWaveAPIThread_Priority.Count
                ' Reset before WaitOne makes the wait block until a producer calls Set. The 200 ms
                ' timeout means the queues are re-polled at least that often even without a Set.
                If APIQueueCount < 1 Then
                    ' There are no command in the queue to process at the moment, 
                    ' so set the event lock to block any calls to the below dequeue commands until new commands come in
                    ZWaveAPIThread_MRE.Reset()
                    ZWaveAPIThread_MRE.WaitOne(200, True)
                End If

                ' If the event lock is released the just check one more time if the queue has items before trying
                ' to dequeue them
                APIQueueCount = ZWaveAPIThread_Queue.Count + ZWaveAPIThread_Priority.Count
                ' WaitOne also returns on its 200 ms timeout, so the counts are checked again
                ' before Dequeue, which would throw on an empty queue.
                If APIQueueCount < 1 Then
                    ' There are no actual items in the queue so just restart the loop (on the unlikely event
                    ' that there is a spurious return from the event lock)
                    Continue While
                End If

                ' Check to see if there are any priority items that require processing
                ' or if we are only dealing with the main queue
                If (ZWaveAPIThread_Priority.Count > 0) Then
                    ' Either the main queue is empty or we found a priority item
                    ' either way process the prority queue
                    TXItem = ZWaveAPIThread_Priority.Dequeue
                Else
                    ' We are only processing the main queue
                    TXItem = ZWaveAPIThread_Queue.Dequeue
                End If

                If TXItem Is Nothing Then
                    ' Somehow this item is not on the queue list
                    LogError(gFriendlyName & ": Error, ZWave API Item: Invalid Item (Nothing)")
                    Continue While
                ElseIf Not [Enum].IsDefined(GetType(Zensys.ZWave.Enums.FUNC), TXItem.FuncID) Or TXItem.FuncID = &HFF Then
                    ' Somehow there is an invalid Function ID from the queue
                    LogError(gFriendlyName & ": Error, ZWave API Item: Invalid Func_ID: " & TXItem.FuncID.ToString)
                    Continue While
                End If

                ' An item with no outgoing bytes is dropped, because Transmit and OutgoingLen both
                ' need the array.
                If TXItem.Outgoing Is Nothing Then
                    LogError(gFriendlyName & ": Error, ZWave API Item: Invalid message (null): " & TXItem.FuncID.ToString)
                    Continue While
                End If

                TimeoutCount = 0

                ' Finally!!! Start processing the ITEM

                TXResponseKey = ResponseKey(TXItem)

                ' Response slots are keyed by FuncID and SendID, so an item with the same key
                ' still in flight must finish first. Otherwise its reply could be matched to this
                ' item.
                If Response(TXResponseKey) IsNot Nothing Then
                    WaitForPrevious(TXItem.FuncID, TXItem.SendID)
                End If

                ' A non-empty transmit queue means bytes from an earlier frame are still waiting
                ' on the serial link. Sending now would interleave two frames.
                If TransmitQ IsNot Nothing Then
                    If TransmitQ.Count > 0 Then
                        ' Must be a serial based controller
                        If InitCOM Then
                            ' We are initialized so we can wait
                            ' Wait for the Serial Port to become available once again 
                            ' We can simply wait for the queued items 
                            ' so that we do not get command collisions on the serial interface
                            Dim SP_Timeout_stopWatch As Stopwatch = New Stopwatch
                            SP_Timeout_stopWatch.Start()
                            ' This polls every 10 ms for at most 20 000 ms. The item is not sent
                            ' until the queue drains or the limit passes.
                            Do
                                DoWait(10)
                            Loop While TransmitQ.Count > 0 And SP_Timeout_stopWatch.ElapsedMilliseconds < 20000
                            ' After a timeout the item goes to the back of the main queue, even if
                            ' it came from the priority queue, so other items can run first.
                            ' TransmitInterval is never reset on success, so the error is logged
                            ' on every third timeout overall and then the count restarts.
                            If TransmitQ IsNot Nothing AndAlso TransmitQ.Count > 0 Then
                                TransmitInterval += 1
                                If TransmitInterval > 2 Then
                                    LogError(gFriendlyName & ": Error, the Z-Wave API Transmit Queue is not empty after waiting 20 seconds - the interface may be disconnected or not operational (" & gFriendlyName & ").")
                                    TransmitInterval = 0
                                    ' GotSOF is cleared when the interface looks unresponsive, so
                                    ' the next exchange does not rely on an old start-of-frame.
                                    GotSOF = False
                                End If
                                ' Just put the item back on the end of the API Queue
                                ZWaveAPIThread_Queue.Enqueue(TXItem)
                                ZWaveAPIThread_MRE.Set()
                                Continue While
                            End If
                        Else
                            ' We are not initialized on a serial port so just clear the transmit queue
                            If TransmitQ.Count > 0 Then
                                Dim dumpItem As New transmitq_item
                                While TransmitQ.Count > 0
                                    TransmitQ.TryDequeue(dumpItem)
                                End While
                            End If
                            Continue While
                        End If
                    End If
                End If

                ' The slot is cleared before sending so that a leftover result from an earlier
                ' command with the same key cannot satisfy this item's wait.
                Response.Reset(TXResponseKey)

                ' An OutgoingLen of zero or less means "send the whole array". For example, a
                ' 10-byte Outgoing with OutgoingLen 0 is sent as 10 bytes.
                If TXItem.OutgoingLen < 1 Then
                    TXItem.OutgoingLen = TXItem.Outgoing.Length
                End If

                TXItem.Started = True

                Select Case TXItem.FuncID

                    Case FUNC.FUNC_ID_ZW_SEND_DATA,
                         FUNC.FUNC_ID_ZW_SEND_DATA_MULTI,
                         FUNC.FUNC_ID_ZW_SEND_DATA_META,
                         FUNC.FUNC_ID_ZW_SEND_DATA_BRIDGE,
                         FUNC.FUNC_ID_ZW_SEND_DATA_MULTI_BRIDGE

                        ' Deal with API commands that can either Succeed or fail
                        ' we may need to repeat these commands

                        NoReponseCount = 0
                        ' Only a NAK status loops back to re-send. With the counter starting at 0
                        ' and the exit test at 3, a command is sent at most 4 times: the first
                        ' send plus 3 retries. Every other status reaches Exit Do after a single
                        ' send.
                        Do

                            ' The slot is filled before Transmit, so a reply that arrives during
                            ' or just after Transmit already finds the item it belongs to.
                            Response(TXResponseKey) = TXItem ' We must set the response to the TXItem to wait for in the WaitForFinish function

                            ' Send the Command Now
                            ReturnRes = Me.Transmit(TXItem.Outgoing, TXItem.OutgoingLen)

                            ' A failed Transmit is not retried. Error_Abort is stored in the slot
                            ' so that a caller waiting on this key sees the failure, and the loop
                            ' moves on to the next item.
                            If ReturnRes = False Then

                                ' There was an error with the transmit command so just instantly exit the API loop
                                If TXItem.Node_Affected > 0 Then
                                    LogError(gFriendlyName & ": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent for node " & TXItem.Node_Affected.ToString & ".")
                                Else
                                    LogError(gFriendlyName & ": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent.")
                                End If

                                TXItem.Started = True
                                TXItem.Error_Abort = True
                                Response(TXResponseKey) = TXItem
                                Continue While

                            End If

                            TXItem.Started = True
                            Response(TXResponseKey) = TXItem

                            ' This is a Z-wave command
                            ReturnRes = WaitForFinish(TXResponseKey, TXResponseKey.FuncID.ToString & "/" & TXResponseKey.SendID.ToString & " of ZWaveAPIThreadProc", False, False)

                            ' The Incoming event from the Z-Wave Controller object will populate the TXItem 
                            ' with the response obtained in Incoming (as it is a byRef integer), this subroutine
                            ' will not be allowed to end until that has occured
                            TXItemResponse = Response(TXResponseKey)

                            If TXItemResponse Is Nothing Then
                                If gDebugLog Then LogDebug("SEND_DATA (Item Nothing, SEND ABORT)=" & ResponseKeyString(TXResponseKey))
                                FUNC_ID_ZW_SEND_DATA_ABORT()
                            Else
                                Select Case TXItemResponse.StatusReturn.SEND_DATA_Status

                                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_OK

                                        ' The message was transmitted successfully.
                                        ' This indicates that the transmit option was ACK and an ACK was received from the destination node.

                                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NO_ACK

                                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_FAIL

                                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_ROUTING_NOT_IDLE

                                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NOROUTE

                                    ' The empty cases above, and this one, take no action and fall
                                    ' through to Exit Do. Only NAK retries, and only Unset or an
                                    ' unlisted status sends an abort.
                                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_0_FAIL,
                                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_1_FAIL,
                                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_2_FAIL,
                                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_3_FAIL,
                                         ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_HOP_4_FAIL

                                    ' GotNak is cleared on each NAK so the next send starts with
                                    ' the flag down. The counter rises 0, 1, 2, 3 across
                                    ' successive NAKs, and the fourth NAK in a row ends the loop.
                                    Case ZW_ControllerConst.SEND_DATA_Status.TRANSMIT_COMPLETE_NAK
                                        GotNak = False
                                        If NoReponseCount >= 3 Then
                                            Exit Do
                                        End If
                                        NoReponseCount = NoReponseCount + 1
                                        Continue Do

                                    ' No status was filled in before WaitForFinish returned, so
                                    ' the controller is told to abort the pending send. This keeps
                                    ' it from still being busy when the next queued item goes out.
                                    Case ZW_ControllerConst.SEND_DATA_Status.Unset

                                        If gDebugLog Then LogDebug("SEND_DATA Timeout (Not Complete, SEND ABORT)=" & ResponseKeyString(TXResponseKey))
                                        FUNC_ID_ZW_SEND_DATA_ABORT()
                                    Case Else

                                        If gDebugLog Then LogDebug("SEND_DATA Timeout (Not Complete, SEND ABORT)=" & ResponseKeyString(TXResponseKey))
                                        FUNC_ID_ZW_SEND_DATA_ABORT()

                                End Select
                            End If

                            Exit Do
                        Loop
                        ' ReturnRes here is the result of the last WaitForFinish call. A failed
                        ' wait flags the object read back from the slot, then stores TXItem in the
                        ' slot. If the slot was empty, nothing is flagged.
                        If ReturnRes = False Then
                            If TXItemResponse IsNot Nothing Then
                                TXItemResponse.Error_Abort = True
                                Response(TXResponseKey) = TXItem
                            End If
                        End If

                    ' These functions get no completion callback. The item is marked Complete as
                    ' soon as Transmit succeeds, so a caller waiting on the slot does not time
                    ' out.
                    Case FUNC.FUNC_ID_SERIAL_API_APPL_NODE_INFORMATION,
                         FUNC.FUNC_ID_STORE_HOMEID

                        If gDebugLog Then LogDebug(gFriendlyName & " STARTING API COMMAND: " & TXItem.FuncID.ToString)

                        Response(TXResponseKey) = TXItem
                        ReturnRes = Me.Transmit(TXItem.Outgoing, TXItem.OutgoingLen)
                        If ReturnRes = False Then
                            If TXItem.Node_Affected > 0 Then
                                LogError(gFriendlyName & ": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent for node " & TXItem.Node_Affected.ToString & ".")
                            Else
                                LogError(gFriendlyName & ": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent.")
                            End If
                            TXItem.Error_Abort = True
                            Response(TXResponseKey) = TXItem
                            Continue While
                        End If
                        ' These items complete very quickly, there is no call back
                        ' so we simply indicate complete and continue
                        ' (as a catch all to prevent timeouts here)
                        TXItem.Started = True
                        TXItem.Complete = True

                        Response(TXResponseKey) = TXItem

                    Case Else

                        If gDebugLog Then LogDebug(gFriendlyName & " STARTING API COMMAND: " & TXItem.FuncID.ToString)

                        ' Send the Command Now
                        Response(TXResponseKey) = TXItem ' We must set the response to the TXItem to wait for in the WaitForFinish function
                        ReturnRes = Me.Transmit(TXItem.Outgoing, TXItem.OutgoingLen)

                        If ReturnRes = False Then

                            ' There was an error with the transmit command so just instantly exit the API loop

                            If TXItem.Node_Affected > 0 Then
                                LogError(gFriendlyName & ": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent for node " & TXItem.Node_Affected.ToString & ".")
                            Else
                                LogError(gFriendlyName & ": Error, Z-Wave API Command Transmit failure - a Z-Wave command failed to be sent.")
                            End If
                            TXItem.Error_Abort = True
                            Response(TXResponseKey) = TXItem
                            Continue While

                        End If

                        TXItem.Started = True
                        Response(TXResponseKey) = TXItem

                        ' A failed wait flags the object read back from the slot, then puts TXItem
                        ' back into the slot.
                        ReturnRes = WaitForFinish(TXResponseKey, TXResponseKey.FuncID.ToString & "/" & TXResponseKey.SendID.ToString & " of ZWaveAPIThreadProc", False, False)
                        TXItemResponse = Response(TXResponseKey)
                        If ReturnRes = False Then
                            If TXItemResponse IsNot Nothing Then
                                TXItemResponse.Error_Abort = True
                                Response(TXResponseKey) = TXItem
                            End If
                        End If

                End Select

            Catch ex As ThreadAbortException

                ' The thread is normally stopped by Abort, which lands here. Any other exception is
                ' logged and the loop goes on with the next item.
                If gDebugLog Then LogDebug(gFriendlyName & ": ZWaveAPI Thread is aborted/aborting")
                Exit While

            Catch ex As Exception
                LogError(gFriendlyName & ": Error in the Z-Wave API thread: " & ex.Message)
            End Try

        End While

    End Sub

    ' Most of the commands in the main HSPI are exec command strings but only in a few cases
    ' (local and trigger EXECs etc) do they pass a CAPI object instead.  We move the processing here
    ' for these cases.
    Friend Sub Exec_ZWave(ByVal colZ As List(Of CAPI.CAPIControl))
        ' A null or empty list is ignored without logging.
        If colZ Is Nothing Then Exit Sub
        If colZ.Count < 1 Then Exit Sub
        ' The lock keeps this build-and-enqueue step from running alongside other code that locks
        ' on this instance.
        SyncLock Me
            Try

                If gDebugLog Then LogDebug("Exec with " & colZ.Count.ToString & " CAPI Control objects for Z-Wave interface " & gFriendlyName & " (" & CTRL_Node.ToString & ")")

                Dim zwqueitem As zwque_entry = New zwque_entry
                With zwqueitem
                    .command_type = ZW_ConstantsEnums.command_type_values.EXEC_DEVICE
                    ' The items are copied into a new list, so later changes to the caller's list
                    ' do not alter what was queued.
                    .CAPIControl = New List(Of CAPI.CAPIControl)
                    For Each capictrl As CAPI.CAPIControl In colZ
                        .CAPIControl.Add(capictrl)
                    Next
                End With
                zwCmdQ.Enqueue(zwqueitem)
                ' ARE wakes the consumer of zwCmdQ. Without Set, the item waits until that
                ' consumer next looks at the queue.
                ARE.Set()

            Catch ex As Exception
                LogError("Z-Wave Exec error, command not queued properly for Z-Wave interface " & gFriendlyName & " (Node " & CTRL_Node.ToString & ")-(" & Erl.ToString & "): " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ' This is the generic function that allows an immediate execution from Sub Exec or any process that receives
    ' requests to control the device
    ' It configures a RunTime object to do the work in a thread and replies immediately stating
    ' whether the command was successful or not
    ' We assume that by the time we are here, any conditionals have been properly processed

    Friend Sub ExecNow_ZWave(ByRef colZ As List(Of CAPI.CAPIControl), ByVal No_Queue As Boolean)
        ' Nothing is sent until the interface is initialised. Requests made before then are
        ' discarded, not queued.
        If Not InitCOM Then Exit Sub
        If colZ Is Nothing Then Exit Sub
        If colZ.Count < 1 Then Exit Sub

        Dim Obj1 As CAPI.CAPIControl, Obj2 As clsZWaveDevice = Nothing, Objx As clsZWaveDevice = Nothing
        Dim CCItems As Command_Classes.Types
        Dim CCList As New List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim CCMsg As String
        Dim CCListList As List(Of List(Of ZW_ConstantsEnums.ZWExecSet))
        Dim CCSubList As List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim CCSubListPart2 As List(Of ZW_ConstantsEnums.ZWExecSet)
        Dim CCSubListList As List(Of List(Of ZW_ConstantsEnums.ZWExecSet))
        Dim SplitByValue As Double
        Dim SplitByType As HomeSeerAPI.Enums.CAPIControlType
        Dim TotalExecd, TotalItems, RemainingItems As Integer
        Dim failedexecs As Boolean

        Dim Item2 As ZW_ConstantsEnums.ZWExecSet


        ' Simple case, 1 item in the list, don't do all the fancy sorting through the command classes stuff
        If colZ.Count = 1 Then
            Obj1 = colZ(0)
            If Obj1 Is Nothing Then Exit Sub
            ' Do we have the device ?
            Try
                ' A lookup that throws is treated as "no such device", so one bad reference cannot
                ' stop the whole call.
                Obj2 = DM.Device_Get(Obj1.Ref)
            Catch ex As Exception
                Obj2 = Nothing
            End Try
            If Obj2 Is Nothing Then Exit Sub
            Item2 = New ZW_ConstantsEnums.ZWExecSet
            Item2.Do_Update = True
            Item2.zd = Obj2
            Item2.CC = Obj2.ZWData.CommandClass
            Item2.Node = Obj2.Node_ID
            Item2.Instance = Obj2.ZWData.CommandClass_Instance
            If gDebugLog Then LogDebug("Device=" & DeviceName(Obj2) & ", Ref=" & Obj2.dvRef.ToString & ", CC=" & Item2.CC.ToString & ", Node=" & Item2.Node.ToString & ", EndPoint=" & Obj2.ZWData.CommandClass_Instance.ToString & ", CAPI=" & Obj1.ControlType.ToString)
            If InvalidNode(Obj2.Node_ID) Then Exit Sub
            Item2.CAPI = Obj1
            CCList.Add(Item2)
            ExecNow_ZWave_Util(CCList, No_Queue)
            Exit Sub
        End If

        CCMsg = ""
        CCListList = New List(Of List(Of ZW_ConstantsEnums.ZWExecSet))
        CCSubList = New List(Of ZW_ConstantsEnums.ZWExecSet)
        CCSubListPart2 = New List(Of ZW_ConstantsEnums.ZWExecSet)
        For Each Obj1 In colZ
            If Obj1 Is Nothing Then
                Continue For
            End If
            ' Do we have the device ?
            Obj2 = Nothing
            Try
                Obj2 = DM.Device_Get(Obj1.Ref)
            Catch ex As Exception
                Obj2 = Nothing
            End Try

            If Obj2 Is Nothing Then
                Continue For
            End If

            Item2 = New ZW_ConstantsEnums.ZWExecSet
            Item2.Do_Update = True

            Item2.zd = Obj2
            Item2.CC = Obj2.ZWData.CommandClass
            If gDebugLog Then LogDebug("Device=" & DeviceName(Obj2) & ", Ref=" & Obj2.dvRef.ToString & ", CC=" & Item2.CC.ToString & ", Node=" & Obj2.Node_ID.ToString & ", EndPoint=" & Obj2.ZWData.CommandClass_Instance.ToString & ", CAPI=" & Obj1.ControlType.ToString)
            ' Requests for invalid nodes are dropped here, so the grouping below only sees
            ' sendable items.
            If InvalidNode(Obj2.Node_ID) Then
                Continue For
            End If
            Item2.Node = Obj2.Node_ID
            Item2.Instance = Obj2.ZWData.CommandClass_Instance
            Item2.CAPI = Obj1
            CCList.Add(Item2)
        Next

        ' Organize the commands into groups 
        ' The colZ collection can be any group of changes made by either a Exec CMD or Trigger,
        ' so also based on the way that Exec_ZWave() is called it might not have a mixture
        ' of command classes OR Node-Instance IDs, the whole point is that are lots of devices already here
        ' and some device Exec commands may not have changed from the current value

        ' Really, we SHOULD organize the commands in the que to prevent not having
        ' to operate on the same CC device through a battery device prematurely
        ' in particularly the battery based devics are not queued and idle, so wate
        ' little time releasing control to process the non-battery devices (but we 
        ' still have to send the get command to review the battery state

        ' This step assumes that multiple commands are being sent to the same device
        ' we don't want to execute commands before a previous executed command has had time
        ' to complete, feed back to the device via Updated_Device_by_name and
        ' onto the Web page.  In most cases, the state control mechanisms will prevent
        ' multiple changes anyways and will only force state requests until they all
        ' come back and the device is in the state requested.

        While (1 > 0)
            ' The first pass groups items by command class in first-seen order. The first item's
            ' CC opens a group, items with the same CC join it, and the rest are carried to the
            ' next pass. Example: CCs A, B, A, C give groups [A, A], [B], [C].
            CCItems = Command_Classes.Types.NOT_AVAILABLE
            CCSubList = Nothing
            CCSubList = New List(Of ZW_ConstantsEnums.ZWExecSet)
            CCSubListPart2 = Nothing
            CCSubListPart2 = New List(Of ZW_ConstantsEnums.ZWExecSet)
            For Each Item2 In CCList
                If CCItems = Command_Classes.Types.NOT_AVAILABLE Then
                    CCItems = Item2.CC
                    CCSubList.Add(Item2)
                Else
                    If CCItems = Item2.CC Then
                        CCSubList.Add(Item2)
                    Else
                        CCSubListPart2.Add(Item2)
                    End If
                End If
            Next
            CCListList.Add(CCSubList)

            CCList = Nothing
            CCList = New List(Of ZW_ConstantsEnums.ZWExecSet)
            ' The loop ends once a pass leaves nothing behind. Each pass removes at least the item
            ' that opened its group, so the loop always ends.
            If CCSubListPart2.Count < 1 Then
                ' We are done adding commands to the list
                Exit While
            End If

            ' We have a sublist of additional commands so step through them
            For Each Item2 In CCSubListPart2
                CCList.Add(Item2)
            Next

            If CCList.Count < 1 Then
                ' We are done adding commands to the list
                Exit While
            End If
        End While

        ' Now I have lists of lists where each list is a CC type
        CCSubListList = New List(Of List(Of ZW_ConstantsEnums.ZWExecSet))
        CCList = Nothing
        SplitByValue = -1
        SplitByType = -1
        ' The second pass splits each CC group by the pair (ControlValue, ControlType) in the same
        ' way. Example: values 0, 99, 0 of one type give [0, 0] and [99]. A value of -1 is used as
        ' the "no reference yet" marker.
        For Each CCList In CCListList
            ' Step through the list with a predifined split value 

            While (1 > 0)
                CCSubListPart2 = Nothing
                CCSubListPart2 = New List(Of ZW_ConstantsEnums.ZWExecSet)
                CCSubList = Nothing
                CCSubList = New List(Of ZW_ConstantsEnums.ZWExecSet)
                For Each Item2 In CCList
                    If SplitByValue = -1 Then
                        ' We have no reference split value yet
                        Try
                            SplitByValue = Item2.CAPI.ControlValue
                        Catch ex As Exception
                            SplitByValue = -1
                            Continue For
                        End Try
                        SplitByType = Item2.CAPI.ControlType
                        CCSubList.Add(Item2)
                    Else
                        ' We have a value already set, so are we changing the value?
                        ' If we are operating on the same type and value then keep executing
                        ' set this one up to execute below
                        If SplitByValue = Item2.CAPI.ControlValue And SplitByType = Item2.CAPI.ControlType Then
                            CCSubList.Add(Item2)
                        Else
                            ' This is a change to the value, so do not include it in 
                            ' the current list
                            ' put it on a new list
                            CCSubListPart2.Add(Item2)
                        End If
                    End If
                Next
                CCSubListList.Add(CCSubList)
                If CCSubListPart2.Count > 0 Then
                    ' Go through the list again
                    CCList = Nothing
                    CCList = New List(Of ZW_ConstantsEnums.ZWExecSet)
                    For Each Item2 In CCSubListPart2
                        CCList.Add(Item2)
                    Next
                    ' The reference is cleared only when items remain for another pass over the
                    ' same CC group.
                    SplitByValue = -1
                    SplitByType = -1
                Else
                    Exit While
                End If
            End While
        Next

        ' We have all the info we need to send a Z-Wave command 

        CCList = Nothing
        failedexecs = False
        ' Sublists run in the order they were built, each through one ExecNow_ZWave_Util call.
        ' TotalExecd is the number it reports as executed.
        For Each CCList In CCSubListList
            RemainingItems = 0
            TotalExecd = 0
            If CCList Is Nothing Then Continue For
            ' Now Go through the next parse and start sending commands this is where we define the list object
            RemainingItems = CCList.Count
            TotalExecd = TotalExecd + ExecNow_ZWave_Util(CCList, No_Queue)
            If TotalExecd < RemainingItems Then failedexecs = True
            TotalItems = TotalItems + (RemainingItems - TotalExecd)
        Next


    End Sub

    ''' <summary>
    ''' Maps a colour code 0 to 7 to three capability entries with levels of 0 or 255 only.
    ''' Capability IDs 2, 3 and 4 are red, green and blue. The colour being switched on comes first
    ''' in the array. Example: code 5 (yellow) gives red 255, green 255, blue 0.
    ''' </summary>
    Private Function ConvertColorControlValueForHSM200(ByVal dValue As Double) As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR()
        ' An upper bound of 2 gives three elements. Every case fills all three so that unused
        ' colours are explicitly set to 0.
        Dim values(2) As Class_NoObfuscation.COLOR_CONTROL_CAPABILITY_PAIR

        ' Assumptions here -- but since we normally get an ON/OFF/DIM value through HomeSeer we'll make some assumptions about color factoring
        ' I'd expect this to translate to similar devices, but depending on their proprietary application and their
        ' service processing methodologies I'd expect some inconsistent behavior with other devices.

        Select Case dValue
            ' A code outside 0 to 7 matches no case, and the array is returned as it was
            ' allocated.
            Case 0
                ' Black/Off
                ' This is a turn off -- force all values to zero
                values(0).Capability_State = 0
                values(0).Capability_ID = 2 'Red
                values(1).Capability_State = 0
                values(1).Capability_ID = 3 'Green
                values(2).Capability_State = 0
                values(2).Capability_ID = 4 'Blue

            Case 1
                ' Red
                values(0).Capability_State = 255 ' Red
                values(0).Capability_ID = 2 'Red
                values(1).Capability_State = 0 ' Green
                values(1).Capability_ID = 3 'Green
                values(2).Capability_State = 0 ' Blue
                values(2).Capability_ID = 4 'Blue
            Case 2
                ' Green
                values(0).Capability_State = 255 ' Green
                values(0).Capability_ID = 3
                values(1).Capability_State = 0 ' Red
                values(1).Capability_ID = 2
                values(2).Capability_State = 0 ' Blue
                values(2).Capability_ID = 4
            Case 3
                ' Blue
                values(0).Capability_State = 255 ' Blue
                values(0).Capability_ID = 4
                values(1).Capability_State = 0 ' Red
                values(1).Capability_ID = 2
                values(2).Capability_State = 0 ' Green
                values(2).Capability_ID = 3
            Case 4
                ' Violet
                values(0).Capability_State = 255 ' Red
                values(0).Capability_ID = 2
                values(1).Capability_State = 255 ' Blue
                values(1).Capability_ID = 4
                values(2).Capability_State = 0 ' Green
                values(2).Capability_ID = 3
            Case 5
                ' Yellow
                values(0).Capability_State = 255 ' Red
                values(0).Capability_ID = 2
                values(1).Capability_State = 255 ' Green
                values(1).Capability_ID = 3
                values(2).Capability_State = 0 ' Blue
                values(2).Capability_ID = 4
            Case 6
                'Aqua
                values(0).Capability_State = 255 ' Green
                values(0).Capability_ID = 3
                values(1).Capability_State = 255 ' Blue
                values(1).Capability_ID = 4
                values(2).Capability_State = 0 ' Red
                values(2).Capability_ID = 2
            Case 7
                ' White
                values(0).Capability_State = 255 ' Red
                values(0).Capability_ID = 2
                values(1).Capability_State = 255 ' Green
                values(1).Capability_ID = 3
                values(2).Capability_State = 255 ' Blue
                values(2).Capability_ID = 4
        End Select

        Return values
    End Function
End Class
End Namespace
