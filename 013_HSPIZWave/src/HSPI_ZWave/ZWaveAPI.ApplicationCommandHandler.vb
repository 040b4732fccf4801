' Handles frames that arrive from the Z-Wave interface. Node information updates refresh the
' node's type and command-class records in the local and network models, save the network, and
' then queue a level request, a poll or wake-up processing for the device. Application command
' frames are handed to a lazily started background thread through a concurrent queue and a
' ManualResetEvent. Encapsulated commands are unwrapped into plain frames, and the ReceiveFlags
' passed along record which layers were removed. All these frames put the node ID at byte 4, the
' command length at byte 5 and the command class at byte 6.
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.Threading
Imports System.IO.Ports
Imports System.Web.UI
Imports System.Web.UI.HtmlTextWriter
Imports Zensys
Imports Zensys.ZWave

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

#Region "Functions/Subs in ZWaveAPI"


#End Region

    ''' <summary>
    ''' Returns True when the frame was processed, including when the node record is only refreshed.
    ''' Returns False for a missing or short frame, an invalid node, status 129, or any exception
    ''' thrown during processing.
    ''' </summary>
    Private Function ProcessControllerUpdate(ByVal frame() As Byte) As Boolean
        Dim NodeID As Byte
        Dim ClassCount As Integer
        Dim SupportedCCs As List(Of Zensys.ZWave.CommandClasses.Types)
        Dim ControlledCCs As List(Of Zensys.ZWave.CommandClasses.Types)
        Dim CC As Zensys.ZWave.CommandClasses.Types
        Dim bMark As Boolean
        Dim bClassesPresent As Boolean
        Dim bNewNode As Boolean

        ' A missing frame is rejected before any byte is indexed.
        If frame Is Nothing Then
            Util.LogDebug("Z-Wave Process Controller Update called with a bad frame.", Nothing, "")
            Return False
        End If
        ' The length check applies only to status 132. That status reads the type bytes at 6 to 8,
        ' so the frame needs at least 9 bytes.
        If frame(3) = 132 And frame.Length < 9 Then
            Util.LogDebug("Z-Wave Process Controller Update called with a short frame.", Nothing, "")
            Return False
        End If
        NodeID = frame(4)
        If ZWave_Utils.InvalidNode(NodeID) Then
            Util.LogDebug("Z-Wave Process Controller Update called with a bad Node ID:=" & NodeID.ToString(), Nothing, "")
            Return False
        End If

        If frame(3) = 132 Then
            If Globals.gDeviceDebug Then
                Util.LogInfo("Node info frame from node " & NodeID.ToString(), Nothing, "")
            End If
        ElseIf frame(3) = 129 Then
            ' Status 129 carries no node information to record, so it ends here with False.
            Return False
        End If

        SupportedCCs = New List(Of Zensys.ZWave.CommandClasses.Types)
        ControlledCCs = New List(Of Zensys.ZWave.CommandClasses.Types)
        bMark = False
        bNewNode = False

        Try
            ' This check repeats the InvalidNode test above, so the Else branch returning False is
            ' reached only if the two helpers disagree.
            If ZWave_Utils.ValidNode(NodeID) Then
                bNewNode = False
                ' The node counts as new when it has no local root, when its root belongs to
                ' another home ID, or when the root is not yet marked as existing. In each of
                ' these cases the class list below is parsed again.
                If LocalRoot(NodeID) Is Nothing Then
                    LocalRoot(NodeID) = New clsZWaveRoot_3dot0(NodeID, CTRL_HomeIDRaw)
                    bNewNode = True
                Else
                    ' A root left over from a different network is replaced rather than reused, so
                    ' its stale classes are not carried over.
                    If LocalRoot(NodeID).HomeID <> CTRL_HomeID Then
                        LocalRoot(NodeID) = New clsZWaveRoot_3dot0(NodeID, CTRL_HomeIDRaw)
                        bNewNode = True
                    End If
                End If
                If Not LocalRoot(NodeID).Exists Then bNewNode = True
                LocalRoot(NodeID).Exists = True
                LocalRoot(NodeID).BasicType = frame(6)
                LocalRoot(NodeID).GenericType = CType(frame(7), Zensys.ZWave.GenericDevices.Types)
                LocalRoot(NodeID).SpecificType = frame(8)
                ' The network's own root entry is given the local object when empty; otherwise its
                ' type fields are copied, so both models report the same basic, generic and
                ' specific types.
                If MyNetwork() IsNot Nothing Then
                    If MyNetwork().ZWRoot(NodeID) Is Nothing Then
                        MyNetwork().ZWRoot(NodeID) = LocalRoot(NodeID)
                    Else
                        MyNetwork().ZWRoot(NodeID).Exists = True
                        MyNetwork().ZWRoot(NodeID).BasicType = frame(6)
                        MyNetwork().ZWRoot(NodeID).GenericType = CType(frame(7), Zensys.ZWave.GenericDevices.Types)
                        MyNetwork().ZWRoot(NodeID).SpecificType = frame(8)
                    End If
                End If
                ' Refreshing the node list is best effort: an exception here is swallowed so the
                ' class parsing below still runs.
                Try
                    If bNewNode Then
                        MyNetwork().UpdateNodeList()
                        Dim NodeCount As Integer = MyNetwork().NodeCount
                    End If
                Catch ex As Exception
                End Try
                ' Without a network object the classes are treated as present, so only a new node
                ' triggers class parsing.
                If MyNetwork() IsNot Nothing Then
                    bClassesPresent = MyNetwork().Classes_Present(NodeID)
                Else
                    bClassesPresent = True
                End If

                If Globals.gDeviceDebug Then
                    ' Byte 5 counts the bytes from the class byte at index 6 onward. Subtracting 4
                    ' leaves the index of the last class relative to index 9, and the loop runs
                    ' inclusively. For example, a byte 5 of 7 gives ClassCount 3, and bytes 9 to
                    ' 12 are read.
                    ClassCount = frame(5) - 4
                    Try
                        ' This loop only logs. It has no length check, so a short frame ends it
                        ' through the swallowed exception.
                        For i As Integer = 0 To ClassCount
                            CC = CType(frame(9 + i), Zensys.ZWave.CommandClasses.Types)
                            If Globals.gDeviceDebug Or Globals.gDebugLog Or Not bClassesPresent Then
                                If bMark Then
                                    Util.LogInfo(gFriendlyName & ": Node " & NodeID.ToString() & " controls class: " & CC.ToString(), Nothing, "")
                                Else
                                    Util.LogInfo(gFriendlyName & ": Node " & NodeID.ToString() & " supports class: " & CC.ToString(), Nothing, "")
                                End If
                            End If
                            ' Classes after the MARK entry are those the node controls rather than
                            ' supports.
                            If CC = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK Then bMark = True
                        Next
                    Catch ex As Exception
                    End Try
                End If

                ' Classes are stored only for a new node, or when the network has no class list
                ' for it yet. A repeated node info frame for a known node skips this work.
                If bNewNode Or Not bClassesPresent Then
                    ClassCount = frame(5) - 4
                    bMark = False
                    If Not bClassesPresent Then
                        Util.LogInfo(gFriendlyName & ": Node " & NodeID.ToString() & " is reporting " & ClassCount.ToString() & " command classes in the node information.", Nothing, "")
                    End If
                    If Globals.gDebugLog Then
                        Util.LogDebug(gFriendlyName & ": Node " & NodeID.ToString() & " is reporting " & ClassCount.ToString() & " command classes in the node information.", Nothing, "")
                    End If
                    ' Needs the last class index, 9 + ClassCount, to lie inside the frame. With
                    ' ClassCount 3 the frame must be at least 13 bytes long, or nothing is stored.
                    If frame.Length - 1 < ClassCount + 9 Then
                        Util.LogWarning(gFriendlyName & ": Z-Wave class information for node " & NodeID.ToString() & " was incomplete in the node information frame.", Nothing, "")
                        Util.LogDebug("Z-Wave class information for node " & NodeID.ToString() & " was incomplete in the node information frame.", Nothing, "")
                    Else
                        For i As Integer = 0 To ClassCount
                            CC = CType(frame(9 + i), Zensys.ZWave.CommandClasses.Types)
                            If Globals.gDeviceDebug Or Globals.gDebugLog Or Not bClassesPresent Then
                                If bMark Then
                                    Util.LogInfo(gFriendlyName & ": Node " & NodeID.ToString() & " CONTROLS class: " & CC.ToString(), Nothing, "")
                                Else
                                    Util.LogInfo(gFriendlyName & ": Node " & NodeID.ToString() & " supports class: " & CC.ToString(), Nothing, "")
                                End If
                            End If
                            ' The MARK entry itself is added to the controlled list, because bMark
                            ' is set before the add below.
                            If CC = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK Then
                                Util.LogDebug("Node " & NodeID.ToString() & " MARK command class encountered - NO MORE COMMAND CLASSES WILL BE LOADED", Nothing, "")
                                bMark = True
                            End If
                            If bMark Then
                                ControlledCCs.Add(CC)
                            Else
                                SupportedCCs.Add(CC)
                            End If
                        Next
                        If MyNetwork() IsNot Nothing Then
                            If MyNetwork().ZWRoot(NodeID) Is Nothing Then MyNetwork().ZWRoot(NodeID) = LocalRoot(NodeID)
                            ' Classes_Present is set only when at least one supported class was
                            ' found. A node listing only controlled classes is therefore parsed
                            ' again on its next node info frame.
                            If SupportedCCs.Count > 0 Then
                                MyNetwork().Classes_Supported(NodeID) = SupportedCCs.ToArray()
                                MyNetwork().Classes_Present(NodeID) = True
                            End If
                            If ControlledCCs.Count > 0 Then MyNetwork().Classes_Controlled(NodeID) = ControlledCCs.ToArray()
                        End If
                    End If
                    ' The network is saved after every class refresh; a failed save is ignored.
                    Try
                        Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, MyNetwork(), 0)
                    Catch ex As Exception
                    End Try
                End If
            Else
                Return False
            End If

            ' This second stage decides what to request from the device now that its node
            ' information has arrived.
            If MyNetwork() IsNot Nothing AndAlso ZWave_Utils.ValidNode(NodeID) Then
                Dim dm As clsZWaveDevice = Nothing
                Dim dn As clsZWNetwork_V3dot0 = MyNetwork()
                If dn IsNot Nothing AndAlso dn.gZWave IsNot Nothing Then
                    Try
                        dm = dn.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
                    Catch ex As Exception
                        dm = Nothing
                    End Try
                    If dm IsNot Nothing Then
                        ' Controller interfaces and scene controllers get no follow-up request.
                        If Not dn.gZWave.IsControllerInterface(NodeID) AndAlso Not clsZwave.IsSceneController(dm) Then
                            If dm.ZWData IsNot Nothing Then
                                ' And and AndAlso share precedence, so this reads as ((value > 0
                                ' And value < 254) AndAlso value <> CTRL_Node). The follow-up runs
                                ' only when the value from dn for this node is 0, 254 or more, or
                                ' equals CTRL_Node.
                                If Not (dn(NodeID) > 0 And dn(NodeID) < 254 AndAlso Not (dn(NodeID) = CTRL_Node)) Then
                                    ' The device's setting chooses one of three paths: a queued
                                    ' level request, a poll for listening nodes, or wake-up
                                    ' processing for sleeping nodes with queued commands.
                                    If ZWave_Utils.IsPolledorGetLevelByNIFReceipt(dm) = ZW_ConstantsEnums.PollNode_or_GetLevel.Get_Level Then
                                        Dim QEntry As zwque_entry
                                        QEntry = New zwque_entry
                                        QEntry.zd = dm
                                        QEntry.NodeID = NodeID
                                        QEntry.command_type = ZW_ConstantsEnums.command_type_values.GET_NODE_LEVEL
                                        ' For a multilevel switch, the level request is delayed 3
                                        ' seconds, so the queued entry carries an ExecuteAfter
                                        ' time.
                                        If dm.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_MULTILEVEL) Then QEntry.ExecuteAfter = DateTime.Now.AddSeconds(3)
                                        Try
                                            If dm.API(Nothing).MyNetwork().gLogZWPollErrors Then
                                                If Util.OKToLog(dm) Then
                                                    Util.LogInfo(Util.DeviceName(dm) & " signal received, requesting status.", Nothing, "")
                                                End If
                                            End If
                                            Util.LogDebug(Util.DeviceName(dm) & " NIF Received, issuing GET_NODE_LEVEL", Nothing, "")
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            dm.API(Nothing).zwCmdQ.Enqueue(QEntry)
                                            ' Setting ARE wakes the command-queue consumer, so the
                                            ' entry is not left waiting for a timeout.
                                            dm.API(Nothing).ARE.Set()
                                        Catch ex As Exception
                                        End Try
                                    ElseIf ZWave_Utils.IsPolledorGetLevelByNIFReceipt(dm) = ZW_ConstantsEnums.PollNode_or_GetLevel.Poll_Node Then
                                        ' Only listening nodes are polled directly. A sleeping
                                        ' node can be reached only through its wake-up command
                                        ' queue.
                                        If dn.gZWave.IsListener(dm) Then
                                            Dim PollEntry As New zwque_entry
                                            PollEntry.zd = dm
                                            PollEntry.NodeID = NodeID
                                            PollEntry.command_type = ZW_ConstantsEnums.command_type_values.POLL_NODE
                                            Try
                                                If dm.API(Nothing).MyNetwork().gLogZWPollErrors Then
                                                    If Util.OKToLog(dm) Then
                                                        Util.LogInfo(Util.DeviceName(dm) & " signal received, polling node.", Nothing, "")
                                                    End If
                                                End If
                                                Util.LogDebug(Util.DeviceName(dm) & " NIF Received, issuing POLL_NODE", Nothing, "")
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                ' A poll entry is queued without signalling any
                                                ' event, unlike the level request above.
                                                dm.API(Nothing).zwPollDeviceQ.Enqueue(PollEntry)
                                            Catch ex As Exception
                                            End Try
                                        Else
                                            ' A wake-up entry is created only when the device has
                                            ' commands waiting. The shared wake-up queue is
                                            ' created on first use, and WakeUpProcessingNotify is
                                            ' called after each enqueue.
                                            If dm.ZWRoot.WakeUp_CQ IsNot Nothing AndAlso dm.ZWRoot.WakeUp_CQ.Count > 0 Then
                                                Dim WakeObj As ZW_ConstantsEnums.WakeUp_Object = Nothing
                                                If dn.gZWave.zwWakeUpQ Is Nothing Then dn.gZWave.zwWakeUpQ = New System.Collections.Concurrent.ConcurrentQueue(Of ZW_ConstantsEnums.WakeUp_Object)
                                                WakeObj.zd = dm
                                                WakeObj.DateTime = DateTime.Now
                                                dn.gZWave.zwWakeUpQ.Enqueue(WakeObj)
                                                dn.gZWave.WakeUpProcessingNotify()
                                            End If
                                        End If
                                    Else
                                        ' When the device requests neither a level nor a poll, a
                                        ' sleeping node with pending commands is still handed to
                                        ' wake-up processing.
                                        If Not dn.gZWave.IsListener(dm) Then
                                            If dm.ZWRoot.WakeUp_CQ IsNot Nothing AndAlso dm.ZWRoot.WakeUp_CQ.Count > 0 Then
                                                Dim WakeObj As ZW_ConstantsEnums.WakeUp_Object = Nothing
                                                If dn.gZWave.zwWakeUpQ Is Nothing Then dn.gZWave.zwWakeUpQ = New System.Collections.Concurrent.ConcurrentQueue(Of ZW_ConstantsEnums.WakeUp_Object)
                                                WakeObj.zd = dm
                                                WakeObj.DateTime = DateTime.Now
                                                dn.gZWave.zwWakeUpQ.Enqueue(WakeObj)
                                                dn.gZWave.WakeUpProcessingNotify()
                                            End If
                                        End If
                                    End If
                                    ' LastNodeInfo is reset after the follow-up is queued, on
                                    ' every path through this block.
                                    dn.LastNodeInfo = 0
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' True is returned even when no device is found or no follow-up applies, because the
            ' node record itself was updated.
            Return True
        Catch ex As Exception
            ' Exceptions are not logged while the API is still starting.
            If Not Globals.StartingAPI Then
                Util.LogWarning(gFriendlyName & ": Exception processing node information for node " & NodeID.ToString() & " :" & ex.Message, Nothing, "")
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps a bare command from the security layer in the three-byte header
    ''' ApplicationCommandHandler expects. A 5-byte input becomes an 8-byte frame with byte 0 set to
    ''' 8, byte 1 set to 0 and byte 2 set to 4, and the input begins at index 3.
    ''' </summary>
    Friend Sub ApplicationCommandHandler_Stuffer(ByVal ShortFrame() As Byte)
        Try
            If ShortFrame Is Nothing Then Exit Sub
            If ShortFrame.Length < 4 Then Exit Sub
            ' VB array bounds are inclusive, so this allocates ShortFrame.Length + 3 bytes.
            Dim NewFrame(ShortFrame.Length + 2) As Byte
            Array.Copy(ShortFrame, 0, NewFrame, 3, ShortFrame.Length)
            ' CByte throws above 255. An input longer than 252 bytes therefore ends in the Catch
            ' and is only written to the console.
            NewFrame(0) = CByte(NewFrame.Length)
            NewFrame(2) = 4
            Util.LogDebug("STUFFING frame from security layer into ApplicationCommandHandler: " & Debug_Frame(NewFrame), Nothing, "")
            ApplicationCommandHandler(NewFrame)
        Catch ex As Exception
            Console.WriteLine("Error in ApplicationCommandHandler_Stuffer: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a frame for the worker thread, creating the queue, the event and the thread on first
    ''' use. The thread is recreated if it has died.
    ''' </summary>
    Private Sub ApplicationCommandHandler(ByVal frame() As Byte)
        Dim bStart As Boolean = False
        Try
            ' The thread check comes before the null-frame exit, so passing Nothing only makes
            ' sure the worker is running.
            If ACH_Thread Is Nothing Then
                bStart = True
            Else
                If Not ACH_Thread.IsAlive Then bStart = True
            End If
            If ACH_Queue Is Nothing Then ACH_Queue = New System.Collections.Concurrent.ConcurrentQueue(Of Byte())
            If ACH_MRE Is Nothing Then ACH_MRE = New System.Threading.ManualResetEvent(False)
            If bStart Then
                ACH_Thread = New Thread(New ThreadStart(AddressOf ApplicationCommandHandler_Proc))
                ' The thread name falls back to "Main" when there is no friendly name, and
                ' Util.GTS() is appended to it.
                ACH_Thread.Name = "ApplicationCommandHandler_" & Util.IIf(String.IsNullOrEmpty(gFriendlyName), "Main", gFriendlyName).ToString() & "_" & Util.GTS()
                ACH_Thread.Start()
            End If
            If frame Is Nothing Then Exit Sub
            ACH_Queue.Enqueue(frame)
            ' The event is set after the enqueue, so the worker wakes to find the frame already
            ' queued.
            ACH_MRE.Set()
        Catch ex As Exception
            Util.LogError(gFriendlyName & ": Exception starting Application Command Handler: " & ex.Message, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the frame with one recognised encapsulation removed, or the input unchanged for
    ''' classes it does not unwrap. Returns Nothing when the frame was fully handled here, was
    ''' rejected, or caused an exception. ReceiveFlags is passed ByRef and is created here when
    ''' missing, so the caller gets the flags that were set.
    ''' </summary>
    Private Function ApplicationCommandHandler_SetReceiveEncapsulations(ByRef frameIN() As Byte, ByRef ReceiveFlags As ReceiveFlags) As Byte()
        Dim CmdIndex As Integer
        Dim CmdCount As Byte
        Dim NodeID As Byte = frameIN(4)
        ' CmdClass is given a value before the Try, so it is defined even if reading byte 6
        ' throws.
        Dim CmdClass As Zensys.ZWave.CommandClasses.Types = CType(0, Zensys.ZWave.CommandClasses.Types)
        Dim NewFrame() As Byte = Nothing
        Try
            CmdClass = CType(frameIN(6), Zensys.ZWave.CommandClasses.Types)
            If ReceiveFlags Is Nothing Then ReceiveFlags = New ReceiveFlags()
            Select Case CmdClass
                ' Only command 1 of class 108 is unwrapped. Any other command of this class falls
                ' out of the Select and returns Nothing.
                Case CType(108, Zensys.ZWave.CommandClasses.Types)
                    If frameIN(7) = 1 Then
                        ' Byte 5 gives the length of the command starting at byte 6. The inner
                        ' length sits at payload index 3 (frame byte 9), and the inner command
                        ' follows it.
                        Dim Length As Byte = frameIN(5)
                        If Length < frameIN.Length Then
                            Dim Payload(Length - 1) As Byte
                            Array.Copy(frameIN, 6, Payload, 0, Length)
                            Length = CByte(Length - 3)
                            Dim Index As Byte = 3
                            ' For example, when byte 5 is 7 and byte 9 is 3, bytes 10 to 12 are
                            ' the inner command.
                            Dim Encapsulated(Payload(Index) - 1) As Byte
                            Array.Copy(Payload, Index + 1, Encapsulated, 0, Payload(Index))
                            ' The rebuilt frame keeps header bytes 0 to 5, replaces byte 5 with
                            ' the inner length, and puts the inner command at 6. With a 3-byte
                            ' inner command it is 9 bytes long.
                            NewFrame = New Byte(5 + Encapsulated.Length) {}
                            Array.Copy(frameIN, 0, NewFrame, 0, 6)
                            NewFrame(5) = CByte(Encapsulated.Length)
                            Array.Copy(Encapsulated, 0, NewFrame, 6, Encapsulated.Length)
                        End If
                        Dim bStatusUpdates As Boolean
                        ' Byte 8 splits into a flag in its top bit and a session ID in its low 7
                        ' bits.
                        If (frameIN(8) And 128) <> 0 Then bStatusUpdates = True
                        Dim SessionID As Integer = frameIN(8) And 127
                        ' NewFrame stays Nothing when the declared length is not shorter than the
                        ' frame, so such a frame yields Nothing.
                        Return NewFrame
                    End If

                ' The CRC covers the bytes from index 6 through frame length minus 4. The high CRC
                ' byte sits at length minus 3, the low byte at length minus 2, and the final byte
                ' is outside the check.
                Case CType(86, Zensys.ZWave.CommandClasses.Types)
                    ReceiveFlags.SetCRC16()
                    Dim CrcLow As Byte = frameIN(frameIN.Length - 2)
                    Dim CrcHigh As Byte = frameIN(frameIN.Length - 3)
                    ' The bounds are inclusive, so this holds Length − 9 bytes. For a 14-byte
                    ' frame, bytes 6 to 10 are checked against bytes 11 (high) and 12 (low).
                    Dim CrcData(frameIN.Length - 10) As Byte
                    Array.Copy(frameIN, 6, CrcData, 0, frameIN.Length - 9)
                    Dim Crc As Short = Zensys.Utils.Util.CalcCrc16(New List(Of Byte)(CrcData))
                    ' The And terms bind before Or, so the frame is accepted when both CRC bytes
                    ' match, or when the computed CRC is 0.
                    If (Crc And &HFF00) >> 8 = CrcHigh And (Crc And &HFF) = CrcLow Or Crc = 0 Then
                        ' The output is two bytes shorter than the input. Bytes 0 to 4 are kept,
                        ' the inner command moves from index 8 to index 6, and byte 5 drops by 4
                        ' (class, command and two CRC bytes).
                        NewFrame = New Byte(frameIN.Length - 3) {}
                        Array.Copy(frameIN, 0, NewFrame, 0, 5)
                        NewFrame(5) = CByte(frameIN(5) - 4)
                        Array.Copy(frameIN, 8, NewFrame, 6, frameIN.Length - 8)
                        Return NewFrame
                    End If
                    Console.WriteLine("Bad CRC from node " & NodeID.ToString())
                    If Globals.gDebugLog Then
                        Util.LogError("Bad CRC from CRC16_ENCAP frame from node " & NodeID.ToString(), Nothing, "")
                    End If
                    ' A frame that fails the CRC check is dropped.
                    Return Nothing

                ' Each embedded command is handled directly here through
                ' ApplicationCommandHandler_Real. The shared ReceiveFlags carries the
                ' multi-command mark to each of them.
                Case CType(143, Zensys.ZWave.CommandClasses.Types)
                    ReceiveFlags.SetMultiCommand()
                    Dim SubFrame() As Byte = Nothing
                    Try
                        ' Byte 8 holds the command count. Each command at Pos starts with its own
                        ' length byte. For example, a length of 3 at byte 9 puts that command at
                        ' bytes 10 to 12, and the next one starts at Pos 13.
                        Dim Pos As Integer = 9
                        CmdCount = frameIN(8)
                        For CmdIndex = 1 To CmdCount
                            ' Both bounds checks abandon the remaining commands, and any already
                            ' dispatched are not undone.
                            If Pos > frameIN.Length - 1 Then
                                Util.LogError(gFriendlyName & ": In processing of MULTI_CMD frame from Node " & NodeID.ToString() & ", the frame reports " & CmdCount.ToString() & " commands but the frame is not long enough to start processing command #" & CmdIndex.ToString(), Nothing, "")
                                Return Nothing
                            End If
                            If Pos + frameIN(Pos) > frameIN.Length - 1 Then
                                Util.LogError(gFriendlyName & ": In processing of MULTI_CMD frame from Node " & NodeID.ToString() & ", the frame reports " & CmdCount.ToString() & " commands but the frame is not long enough to process command #" & CmdIndex.ToString(), Nothing, "")
                                Return Nothing
                            End If
                            ' The sub-frame is 7 + len bytes: header bytes 0 to 4, the length at
                            ' 5, the command from 6, and one trailing zero byte.
                            SubFrame = New Byte(6 + frameIN(Pos)) {}
                            Array.Copy(frameIN, 0, SubFrame, 0, 5)
                            SubFrame(5) = frameIN(Pos)
                            Array.Copy(frameIN, Pos + 1, SubFrame, 6, frameIN(Pos))
                            Pos = Pos + (frameIN(Pos) + 1)
                            If SubFrame IsNot Nothing AndAlso SubFrame.Length > 7 Then
                                Dim SubCC As Zensys.ZWave.CommandClasses.Types = CType(SubFrame(6), Zensys.ZWave.CommandClasses.Types)
                                ' A zero-length command gives a 7-byte sub-frame and is skipped. A
                                ' command is also skipped when its byte at index 7 is 0, or when
                                ' its class is neither supported nor controlled in CCUse.
                                If SubFrame(7) > 0 AndAlso (Globals.CCUse.IsSupported(SubCC) Or Globals.CCUse.IsControlled(SubCC)) Then
                                    If Globals.gDebugLog Then
                                        Util.LogDebug(gFriendlyName & ": ApplicationCommandHandler calling itself for MULTI_CMD frame " & CmdIndex.ToString() & " out of " & CmdCount.ToString() & ", CC=" & SubCC.ToString() & ", frame=" & Debug_Frame(SubFrame), Nothing, "")
                                    End If
                                    ApplicationCommandHandler_Real(SubFrame, ReceiveFlags)
                                End If
                            End If
                        Next
                        ' Returning Nothing means the outer multi-command frame yields no frame of
                        ' its own.
                        Return Nothing
                    Catch ex As Exception
                        Util.LogError(gFriendlyName & ": Exception processing MULTI_CMD frame, Frame=" & Debug_Frame(frameIN), Nothing, "")
                        Util.LogError(gFriendlyName & ": Exception processing MULTI_CMD frame, Cmd=" & CmdIndex.ToString() & " out of " & CmdCount.ToString(), Nothing, "")
                        Util.LogError(gFriendlyName & ": Exception processing MULTI_CMD frame, Exception=" & ex.Message, Nothing, "")
                        Return Nothing
                    End Try

                ' The payload taken from byte 6 is indexed as class at 0, command at 1, and
                ' endpoint or instance at 2.
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL
                    ' Inclusive bounds give Length − 6 bytes, which is the whole frame from the
                    ' class byte onward.
                    Dim Payload(frameIN.Length - 7) As Byte
                    Try
                        Array.Copy(frameIN, 6, Payload, 0, frameIN.Length - 6)
                    Catch ex As Exception
                    End Try
                    ReceiveFlags.SetMultiChannel()
                    If Payload Is Nothing Then
                        Return Nothing
                    End If
                    ' Every command needs at least 3 bytes. Commands other than 9 need a fourth
                    ' byte as well.
                    If Payload.Length < 3 Then
                        Return Nothing
                    End If
                    If Payload(1) <> 9 Then
                        If Payload.Length < 4 Then
                            Return Nothing
                        End If
                    End If
                    Dim bCT100 As Boolean = False
                    If Payload(0) = 96 And Payload(1) = 6 Then
                        Dim Device As clsZWaveDevice = Nothing
                        Try
                            Device = gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
                        Catch ex As Exception
                            Device = Nothing
                        End Try
                        If Device IsNot Nothing Then
                            Try
                                If clsZwave.Is2GigCT100(Device) Then bCT100 = True
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                    If bCT100 Then Payload(1) = 13

                    ' Command 6 has the inner command at payload index 3. Payload(2) is passed to
                    ' NodeChangeEvent as the instance number.
                    If Payload(0) = 96 And Payload(1) = 6 Then
                        ' This array holds Payload.Length − 3 bytes, which is everything after the
                        ' instance byte.
                        Dim NewLoad(Payload.Length - 4) As Byte
                        Try
                            Array.Copy(Payload, 3, NewLoad, 0, NewLoad.Length)
                        Catch ex As Exception
                            Util.LogError("In ApplicationCommandHandler Creating NewLoad: " & ex.Message, Nothing, "")
                            Return Nothing
                        End Try
                        Try
                            Dim Instance As Byte = Payload(2)
                            gZWave.NodeChangeEvent(NodeID, CType(NewLoad(0), Zensys.ZWave.CommandClasses.Types), mvarCTRL_Node, Instance, NewLoad, ReceiveFlags)
                            Return Nothing
                        Catch ex As Exception
                            Util.LogError("In ApplicationCommandHandler (Multi_Instance): " & ex.Message, Nothing, "")
                            Return Nothing
                        End Try
                    End If

                    ' Command 13 has the inner command at payload index 4. Only the low 7 bits of
                    ' Payload(2) are kept as the endpoint, so the top bit is dropped.
                    If Payload(0) = 96 And Payload(1) = 13 Then
                        Dim EndPoint As Byte = CByte(Payload(2) And 127)
                        ' An inner class 108 command is first wrapped into a frame with the inner
                        ' command at index 6, then unwrapped recursively. The result is shifted
                        ' left by 2 bytes, so its inner command lands at index 4, where the next
                        ' step reads it.
                        If Payload(4) = 108 Then
                            Dim SupFrame(Payload.Length + 6) As Byte
                            Array.Copy(Payload, 4, SupFrame, 6, Payload.Length - 4)
                            SupFrame(4) = frameIN(4)
                            SupFrame(5) = CByte(frameIN(5) - 4)
                            Payload = ApplicationCommandHandler_SetReceiveEncapsulations(SupFrame, ReceiveFlags)
                            Array.Copy(Payload, 2, Payload, 0, Payload.Length - 2)
                        End If
                        ' This array holds Payload.Length − 4 bytes, the inner command with its
                        ' class first, and the event is reported for the endpoint rather than the
                        ' root.
                        Dim NewLoad(Payload.Length - 5) As Byte
                        Try
                            Array.Copy(Payload, 4, NewLoad, 0, NewLoad.Length)
                        Catch ex As Exception
                            Util.LogError("In ApplicationCommandHandler Creating NewLoad: " & ex.Message, Nothing, "")
                            Return Nothing
                        End Try
                        Try
                            gZWave.NodeChangeEvent(NodeID, CType(NewLoad(0), Zensys.ZWave.CommandClasses.Types), mvarCTRL_Node, EndPoint, NewLoad, ReceiveFlags)
                            Return Nothing
                        Catch ex As Exception
                            Util.LogError("In ApplicationCommandHandler (Multi_Channel): " & ex.Message, Nothing, "")
                            Return Nothing
                        End Try
                    End If

                    ' Command 9 is answered here through App and then reaches the final Return
                    ' Nothing. Other multi-channel commands are returned unchanged with only the
                    ' multi-channel flag set.
                    If Payload(0) = 96 And Payload(1) = 9 Then
                        Dim EndPoint As Byte = CByte(Payload(2) And 127)
                        If Not App.MULTI_CHANNEL_MULTI_CHANNEL_CAPABILITY_REPORT(NodeID, EndPoint, ReceiveFlags) Then
                            Util.LogWarning("Node " & NodeID.ToString() & " requested multi channel capability for endpoint " & EndPoint.ToString() & " but there was an error generated in responding.", Nothing, "")
                        End If
                    Else
                        Return frameIN
                    End If

                ' The transport class is only flagged here; the frame is returned unchanged for
                ' the caller to process.
                Case CType(85, Zensys.ZWave.CommandClasses.Types)
                    ReceiveFlags.SetTransport()
                    Return frameIN

                ' Security frames are only flagged here, and their decryption is not done in this
                ' function.
                Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY
                    ReceiveFlags.SetSecurity()
                    Return frameIN

                ' Classes not listed pass through unchanged, with no flag set.
                Case Else
                    Return frameIN
            End Select
            ' This return is reached by class 108 when the command is not 1, and by multi-channel
            ' command 9 after its reply.
            Return Nothing
        Catch ex As Exception
            Util.LogWarning("Exception processing received application frame for encapsulation: " & ex.Message, Nothing, "")
            Return Nothing
        End Try
    End Function

End Class
End Namespace
