' Handles association and return-route work for Z-Wave nodes through one shared ZWaveAPI instance.
' Route assignment requests are placed on the API's command queue, and the caller then polls the
' queue entry until it is marked completed or 10 seconds pass. Association group names and info
' are fetched by sending Association Group Info frames and checking the reply, and names are
' cached in the device's AGI table. Incoming association set and remove frames edit the API's
' AssociatedNodes and MCAssociatedNodesEndPoints lists, and the report builders write those same
' lists back out, so a report shows whatever the last set or remove left there.
Imports HSPI_ZWave.Util
Imports Zensys.ZWave
Imports Zensys.ZWave.Xml
Imports HSPI_ZWave.ZW_ConstantsEnums
Imports HSPI_ZWave.ZW_ControllerConst
Imports HSPI_ZWave.Globals
Imports HSPI_ZWave.ZWave_Utils
Imports HSPI_ZWave.Database_Utils

Namespace HSPI_ZWave
Partial Friend Class ZWApplication
    ''' <summary>
    ''' Set once by the constructor, which rejects Nothing, so later methods can use it for sending
    ''' and for association state without a null check.
    ''' </summary>
    Private mvarAPI As ZWaveAPI = Nothing

    Public Shared LastValveSet() As Byte = New Byte(255) {}
    ''' <summary>
    ''' ByRef here only stores the reference. A Nothing API throws at once, so an instance never
    ''' exists without one.
    ''' </summary>
    Public Sub New(ByRef API As ZWaveAPI)
        If API Is Nothing Then
            Throw New Exception("ZWApplication must be provided a valid ZWaveAPI in its initialization.")
        Else
            mvarAPI = API
        End If
    End Sub

    Private ConfigNode As Byte
    Private ConfigNodeWhen As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Returns True only if the worker marks the entry completed within 10 seconds. On timeout it
    ''' returns False, but the entry stays in zwCmdQ and may still run later.
    ''' </summary>
    Friend Function AssignReturnRoutes_Queued(ByRef zd As clsZWaveDevice, ByVal dest_nodeid As Integer) As Boolean
        Dim qe As New zwque_entry
        Dim tmr As New Stopwatch

        Try
            qe.command_type = command_type_values.ADD_RETURN_ROUTES
            qe.NodeID = zd.Node_ID
            qe.Priority = False
            qe.dest_nodeid = dest_nodeid
            qe.wait = False
            qe.zd = zd
            ' The debug log has its own Try, so a failure while building the message cannot stop
            ' the enqueue. The count it logs is taken before this entry is added.
            Try
                If gDebugLog Then LogDebug("Thread zwQ: " & Threading.Thread.CurrentThread.Name & " (" & Threading.Thread.CurrentThread().ManagedThreadId.ToString & ") is adding the " & qe.command_type.ToString & " command from AssignReturnRoutes_Queued for node " & qe.NodeID.ToString & " to the zwCmdQ, which now has " & mvarAPI.zwCmdQ.Count.ToString & " entries.")
            Catch ex As Exception

            End Try

            ' The entry is enqueued before ARE is set, so it is already in zwCmdQ when the signal
            ' fires.
            mvarAPI.zwCmdQ.Enqueue(qe)
            mvarAPI.ARE.Set()

            'And now wait for upto 10 secs for its completion, will use Timer to track
            tmr.Start()
            ' Polls the shared entry's completed flag every 50 ms. Example: a worker that finishes
            ' after 1.2 s is seen within about 50 ms of that, and the method returns True.
            Do
                If qe.completed Then
                    Return True
                End If
                DoWait(50)
            Loop Until tmr.ElapsedMilliseconds >= 10000
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            LogError("Z-Wave AddReturnRoutesQueued failed, " & ex.Message)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same enqueue-and-poll pattern as AssignReturnRoutes_Queued, but with no destination node. It
    ''' returns True only if the entry is completed within 10 seconds.
    ''' </summary>
    Friend Function AssignSUCReturnRoutes_Queued(ByRef zd As clsZWaveDevice) As Boolean
        Dim qe As New zwque_entry
        Dim tmr As New Stopwatch

        Try
            qe.command_type = command_type_values.ADD_SUC_RETURN_ROUTES
            qe.NodeID = zd.Node_ID
            qe.Priority = False
            qe.wait = False
            qe.zd = zd
            Try
                If gDebugLog Then LogDebug("Thread zwQ: " & Threading.Thread.CurrentThread.Name & " (" & Threading.Thread.CurrentThread().ManagedThreadId.ToString & ") is adding the " & qe.command_type.ToString & " command from AssignSUCReturnRoutes_Queued for node " & qe.NodeID.ToString & " to the zwCmdQ, which now has " & mvarAPI.zwCmdQ.Count.ToString & " entries.")
            Catch ex As Exception

            End Try

            mvarAPI.zwCmdQ.Enqueue(qe)
            mvarAPI.ARE.Set()

            'And now wait for upto 10 secs for its completion, will use Timer to track
            tmr.Start()
            Do
                If qe.completed Then
                    Return True
                End If
                DoWait(50)
            Loop Until tmr.ElapsedMilliseconds >= 10000
        Catch ex As Threading.ThreadAbortException
        Catch ex As Exception
            LogError("Z-Wave AssignSUCReturnRoutes_Queued failed, " & ex.Message)
        End Try

        Return False

    End Function
#Region "Association Group Info - Name Get (1) - Version 3"
    ''' <summary>
    ''' Accepts either a device object or a devices-info object. A device resolves to its parent
    ''' (itself if it is the parent), and that parent's node ID is queried. A non-empty name is
    ''' stored in the AGI table for the endpoint and group, and is written to the database only on
    ''' the device path.
    ''' </summary>
    Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_NAME_GET(ByRef obj As Object, ByVal GroupID As Byte, ByVal EP As Byte) As String
        If obj Is Nothing Then Return ""

        Dim NodeID As Byte
        Dim zd As clsZWaveDevice = Nothing
        Dim zd_parent As clsZWaveDevice = Nothing
        Dim Node As clsDevicesInfo = Nothing
        Dim tmp As String = ""

        Try
            If TypeOf obj Is clsZWaveDevice Then
                zd = DirectCast(obj, clsZWaveDevice)
                If zd Is Nothing Then Return ""
                ' Names are kept on the parent device, so a child endpoint device is mapped to its
                ' parent before the node ID and cache are read.
                If zd.PARENT Then
                    zd_parent = zd
                Else
                    zd_parent = zd.GetParent()
                End If
                NodeID = zd_parent.Node_ID
                If zd_parent.ZWData Is Nothing Then Return ""

            ElseIf TypeOf obj Is clsDevicesInfo Then
                Node = DirectCast(obj, clsDevicesInfo)
                If Node Is Nothing Then Return ""
                NodeID = Node.Node_ID
            Else
                Return ""
            End If

        Catch ex As Exception
            Return ""
        End Try

        If InvalidNode(NodeID) Then Return ""

        tmp = ""
        Try
            tmp = ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_NAME_GET_Real(NodeID, GroupID, EP)
            ' An empty or whitespace-only name returns "" and leaves the cached AGI entry
            ' untouched.
            If tmp Is Nothing Then Return ""
            If String.IsNullOrEmpty(tmp.Trim) Then Return ""
            If zd_parent IsNot Nothing Then
                Dim AGI As Class_NoObfuscation.clsAssInformationV3.clsAGITable = zd_parent.ZWRoot.Associations.AGIEndPoint(EP, GroupID)
                ' The AGI entry is created for this group if the endpoint has none yet, then
                ' assigned back so the new entry is stored.
                If AGI Is Nothing Then AGI = New Class_NoObfuscation.clsAssInformationV3.clsAGITable(GroupID)
                AGI.GroupName = tmp
                zd_parent.ZWRoot.Associations.AGIEndPoint(EP, GroupID) = AGI
                DoDBConfigItem(DBDoWhat.SaveZWDevice, zd_parent, zd_parent.dvRef)
            ElseIf Node IsNot Nothing Then
                Dim AGI As Class_NoObfuscation.clsAssInformationV3.clsAGITable = Node.Associations.AGIEndPoint(EP, GroupID)
                If AGI Is Nothing Then AGI = New Class_NoObfuscation.clsAssInformationV3.clsAGITable(GroupID)
                AGI.GroupName = tmp
                Node.Associations.AGIEndPoint(EP, GroupID) = AGI
            End If
            Return tmp
        Catch ex As Exception
            LogError("Exception in ASSOCIATION GROUP INFO NAME GET for Node " & NodeID.ToString & ", Group=" & GroupID.ToString & ", Ex=" & ex.Message)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Sends a name-get frame and waits for command 0x02 of the Association Group Info class. The
    ''' reply must be at least 5 bytes, echo the class (0x59), command 2 and the requested group,
    ''' and carry a name length in ret(3) that fits in the remaining bytes.
    ''' </summary>
    Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_NAME_GET_Real(ByVal Node_ID As Byte, ByVal GroupID As Byte, ByVal EP As Byte) As String
        If InvalidNode(Node_ID) Then Return ""
        Try
            Dim command() As Byte = Nothing
            Dim ret As Byte() = Nothing
            command = FrameGenerator.Zw_AssociationGroupNameGetFrame(GroupID)
            If command Is Nothing OrElse command.Length < 1 Then Return ""
            Dim EndPointId As Integer
            ' Endpoint 0 is passed as -1 and any other endpoint as itself.
            EndPointId = IIf(EP > 0, EP, -1)
            If Not mvarAPI.MASTER_Send_Data(Node_ID, EndPointId, command, True, CommandClasses.Types.COMMAND_CLASS_ASSOCIATION_GRP_INFO, New Byte() {&H2}, ret) Then Return ""
            If ret Is Nothing Then Return ""
            If ret.Length < 5 Then Return ""
            If ret(0) <> &H59 Then Return ""
            If ret(1) <> 2 Then Return ""
            If ret(2) <> GroupID Then Return ""
            If ret(3) < 1 Then Return ""
            ' Length check example: with ret = 59 02 03 04 followed by 4 name bytes, ret.Length is
            ' 8 and 4 <= 8 - 4, so the 4 bytes from index 4 are decoded as UTF-8. A length of 5
            ' would be rejected.
            If ret(3) > ret.Length - 4 Then Return ""
            Dim tmp() As Byte = New Byte(ret(3) - 1) {}
            Array.Copy(ret, 4, tmp, 0, ret(3))
            Return System.Text.Encoding.UTF8.GetString(tmp)
        Catch ex As Exception
            If gDebugLog Then
                LogDebug("Error processing association group info name for node " & Node_ID.ToString & ": " & ex.Message)
            End If
            Return ""
        End Try

    End Function
#End Region
#Region "Association Group Info - Info Get (3) - Version 3"

    ''' <summary>
    ''' Returns the raw reply frame (command 0x04) or Nothing. Callers parse the group info
    ''' themselves. Example: list mode with Refresh_Cache sends 59 03 C0 00.
    ''' </summary>
    Friend Function ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_INFO_GET(ByVal Node_ID As Byte, ByVal GroupID As Byte, ByVal EP As Byte, ByVal List_Mode_All As Boolean, Optional ByVal Refresh_Cache As Boolean = False) As Byte()
        If InvalidNode(Node_ID) Then Return Nothing
        Dim outpacket() As Byte = New Byte(3) {}
        Dim ret As Byte() = Nothing

        Dim flags As Byte = 0
        Try
            If Refresh_Cache Then
                'Refresh cache.  Setting this bit in the query means that the information 
                'should be refreshed and therefore the cache should not be used.

                flags = flags Or &H80
            End If

            If List_Mode_All Then
                ' get ALL groups 0 - FF
                flags = flags Or &H40
                ' In list mode the group byte is always sent as 0, whatever GroupID the caller
                ' passed.
                GroupID = 0
            Else
                ' get a single group
                If GroupID = 0 Then Return Nothing
                ' Clears bit 0x40 so single-group mode never carries the list flag. Only bit 0x80
                ' can remain set.
                flags = flags And &HBF
            End If

            outpacket(0) = &H59
            outpacket(1) = 3
            outpacket(2) = flags
            outpacket(3) = GroupID
            Dim EndPointId As Integer
            EndPointId = IIf(EP > 0, EP, -1)

            If Not mvarAPI.MASTER_Send_Data(Node_ID, EndPointId, outpacket, True, CommandClasses.Types.COMMAND_CLASS_ASSOCIATION_GRP_INFO, New Byte() {&H4}, ret) Then Return Nothing

            Return ret
        Catch ex As Exception
            If gDebugLog Then
                LogDebug("Error in ASSOCIATION_GROUP_INFO_GET for node " & Node_ID.ToString & ", Ex=" & ex.Message)
            End If
            Return Nothing
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Parses an incoming multi-channel association set. Node IDs before the first 0 byte go to
    ''' AssociatedNodes, and the bytes after it are read as node/endpoint pairs into
    ''' MCAssociatedNodesEndPoints. The lists are then saved. If a guard fails it returns False
    ''' without saving. Otherwise it saves and returns True, even when parsing threw.
    ''' </summary>
    Friend Function MULTI_CHANNEL_ASSOCIATION_SET(ByRef frame() As Byte, ByVal srcnode As Byte) As Boolean

        Dim ii, num_nodes As Integer
        Dim BitAddress As Boolean

        Try
            If mvarAPI Is Nothing Then Exit Function
            If Not mvarAPI.InitFull Then Exit Function
            If mvarAPI.MyNetwork Is Nothing Then Exit Function

            ' The list length comes from frame(5) minus 3, capped by the bytes actually present
            ' after index 9. Example: frame(5) = 7 in a 15-byte frame gives min(4, 6) = 4 list
            ' bytes at frame(9) to frame(12).
            num_nodes = Math.Min(CInt(frame(5)) - 3, frame.Length - 9)

            Select Case frame(8) '..cmd
                Case 1          'ASSOCIATION_SET
                    For ii = 0 To num_nodes - 1
                        ' Trace for list 5, 0, 7, 2: ii=0 adds 5 as a plain node. At ii=1 the 0
                        ' marker is skipped and BitAddress is set. Node 7 is read at ii=2 and
                        ' endpoint 2 at ii=3. The loop then ends, leaving endpoint 2 under node 7.
                        If BitAddress Or frame(9 + ii) = 0 Then
                            If Not BitAddress Then
                                ii += 1
                                BitAddress = True
                            End If
                            ' A trailing node with no endpoint byte after it ends the loop instead
                            ' of reading past the list.
                            If ii + 1 >= num_nodes Then Exit For
                            Dim associatednodeid As Byte = frame(9 + ii)
                            ii += 1
                            Dim src_mcendpoint As Byte = frame(9 + ii)
                            If mvarAPI.MCAssociatedNodesEndPoints.ContainsKey(associatednodeid) Then
                                Try
                                    ' Each node's endpoints are kept in a SortedList keyed by
                                    ' endpoint. Adding a duplicate endpoint throws, and the
                                    ' exception is ignored, so repeats are dropped.
                                    mvarAPI.MCAssociatedNodesEndPoints(associatednodeid).add(src_mcendpoint, src_mcendpoint)
                                Catch ex As Exception
                                End Try
                            Else
                                Dim tmp As New SortedList
                                tmp.Add(src_mcendpoint, src_mcendpoint)
                                mvarAPI.MCAssociatedNodesEndPoints.Add(associatednodeid, tmp)
                            End If
                        Else  ' regular association
                            Try
                                ' A duplicate plain node makes Add throw. The empty Catch drops
                                ' it, so each node appears only once.
                                mvarAPI.AssociatedNodes.Add(frame(9 + ii), frame(9 + ii))
                            Catch ex As Exception
                            End Try
                        End If
                    Next
            End Select

        Catch ex As Exception
        End Try
        mvarAPI.SaveAssociations()
        Return True
    End Function

    ''' <summary>
    ''' Handles only command 1 in frame(8), adding each listed node that is not already present. Any
    ''' other command changes nothing. It always returns True and does not save.
    ''' </summary>
    Friend Function ASSOCIATION_SET(ByRef frame() As Byte, ByVal srcnode As Byte) As Boolean

        Dim ii, num_nodes As Integer

        Try
            Select Case frame(8) '..cmd
                Case 1          'ASSOCIATION_SET
                    num_nodes = Math.Min(CInt(frame(5)) - 3, frame.Length - 9)
                    For ii = 0 To num_nodes - 1
                        If Not mvarAPI.AssociatedNodes.ContainsKey(frame(9 + ii)) Then mvarAPI.AssociatedNodes.Add(frame(9 + ii), frame(9 + ii))
                    Next
            End Select

        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A frame(5) of 2 or 3 means no node list is present, and both lists are cleared. Otherwise
    ''' plain node IDs are removed until a 0 marker, and the bytes after it are read as
    ''' node/endpoint pairs. A node whose last endpoint is removed is dropped from
    ''' MCAssociatedNodesEndPoints.
    ''' </summary>
    Friend Function MULTICHANNEL_ASSOCIATION_REMOVE(ByRef frame() As Byte, ByVal srcnode As Byte) As Boolean

        Dim ii, num_nodes As Integer
        Dim ByteAdress As Boolean

        Try
            If mvarAPI Is Nothing Then Exit Function
            If Not mvarAPI.InitFull Then Exit Function
            If mvarAPI.MyNetwork Is Nothing Then Exit Function

            num_nodes = CInt(frame(5)) - 3
            If frame(5) = 2 Or frame(5) = 3 Then
                mvarAPI.AssociatedNodes.Clear()
                mvarAPI.MCAssociatedNodesEndPoints.Clear()
                Return True
            End If

            ' frame(8)=0 with no list clears both collections. A list is removed entry by entry below.
            If frame(8) = 0 And num_nodes <= 0 Then
                mvarAPI.AssociatedNodes.Clear()
                mvarAPI.MCAssociatedNodesEndPoints.Clear()
                Return True
            End If

            ' Trace for list 4, 0, 7, 2: ii=0 removes 4. At ii=1 the marker sets ByteAdress, and
            ' the For step moves past it. At ii=2 node 7 is read and its endpoint 2 is removed. A
            ' node or endpoint that is not present throws, and the exception is swallowed.
            For ii = 0 To Math.Min(num_nodes, frame.Length - 9) - 1
                If ByteAdress Then
                    If ii + 1 >= Math.Min(num_nodes, frame.Length - 9) Then Exit For
                    Dim associatednodeid As Byte = frame(9 + ii)
                    ii += 1
                    Dim associatedendpoint As Byte = frame(9 + ii)

                    Try
                        mvarAPI.MCAssociatedNodesEndPoints(associatednodeid).remove(associatedendpoint)
                        If mvarAPI.MCAssociatedNodesEndPoints(associatednodeid).count = 0 Then
                            mvarAPI.MCAssociatedNodesEndPoints.Remove(associatednodeid)
                        End If
                    Catch ex As Exception
                    End Try

                Else
                    If frame(9 + ii) = 0 Then
                        ByteAdress = True
                    Else
                        Try
                            mvarAPI.AssociatedNodes.Remove(frame(9 + ii))
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Only the plain AssociatedNodes list is changed. Multi-channel endpoints are left as they
    ''' are. If a guard fails it returns False, otherwise True.
    ''' </summary>
    Friend Function ASSOCIATION_REMOVE(ByRef frame() As Byte, ByVal srcnode As Byte) As Boolean

        Dim ii, num_nodes As Integer

        Try
            If mvarAPI Is Nothing Then Exit Function
            If Not mvarAPI.InitFull Then Exit Function
            If mvarAPI.MyNetwork Is Nothing Then Exit Function

            num_nodes = CInt(frame(5)) - 3
            ' With an empty list, frame(8) of 0 or 1 clears all nodes. A list is applied only when
            ' frame(8) is 0 or 1. Other combinations change nothing.
            If frame(8) = 0 And num_nodes = 0 Then
                mvarAPI.AssociatedNodes.Clear()
            ElseIf frame(8) = 1 And num_nodes = 0 Then
                mvarAPI.AssociatedNodes.Clear()
            ElseIf (frame(8) = 0 Or frame(8) = 1) And num_nodes > 0 Then
                ' Removing a node that is not in the SortedList does nothing, so listed IDs that
                ' were never associated are harmless. Example: list 3, 9 with only 3 present
                ' removes 3.
                For ii = 0 To Math.Min(num_nodes, frame.Length - 9) - 1
                    mvarAPI.AssociatedNodes.Remove(frame(9 + ii))
                Next
            End If
        Catch ex As Exception
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Builds a report from both lists: the plain nodes, then a 0 marker only if endpoints exist,
    ''' then one node/endpoint pair per stored endpoint. Example: nodes 3, 5 and node 7 with
    ''' endpoints 1, 2 give 142 3 1 16 0 3 5 0 7 1 7 2, so Index_GetHdr ends at 7 and the array is
    ''' trimmed to 12 bytes.
    ''' </summary>
    Friend Function MULTI_CHANNEL_ASSOCIATION_GET_REPORT(ByVal DestID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean

        Try
            '[COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2, MULTI_CHANNEL_ASSOCIATION_REPORT_V2, 1, 1, 16, 0, 1, 1]
            If mvarAPI Is Nothing Then Return False
            If Not mvarAPI.InitFull Then Return False
            If mvarAPI.MyNetwork Is Nothing Then Return False

            '... set reply type to response to zwave request 
            Dim crc16tran As ZWCRC16Trans = ZWCRC16Trans.Undefined
            Dim secure As ZWSecureTrans = ZWSecureTrans.Undefined
            ' The reply uses CRC16 and security only when the incoming frame did, so it matches
            ' how it was asked.
            If ReceiveFlags IsNot Nothing Then
                If ReceiveFlags.IsCRC16 Then crc16tran = ZWCRC16Trans.CRC16
                If ReceiveFlags.IsSecurity Then secure = ZWSecureTrans.Secure
            End If

            '... send data
            Dim ret() As Byte = Nothing
            ' The fixed 256-byte buffer holds the 5 header bytes and the list, and it is trimmed
            ' to the used length before sending.
            Dim reply(255) As Byte

            reply(0) = 142  ' multichannel
            reply(1) = 3    ' association  report

            reply(2) = 1

            reply(3) = 16    ' max 256 groups, 0 IS reserved

            reply(4) = 0
            Dim Index_GetHdr, Index_SetHdr As Integer
            ' After this loop Index_GetHdr equals the plain node count (0 when empty), so the
            ' marker and pairs follow straight after the plain nodes.
            For Index_GetHdr = 0 To mvarAPI.AssociatedNodes.Count - 1
                reply(5 + Index_GetHdr) = CByte(mvarAPI.AssociatedNodes.GetByIndex(Index_GetHdr))
            Next
            If mvarAPI.MCAssociatedNodesEndPoints.Count > 0 Then
                reply(5 + Index_GetHdr) = 0
                Index_GetHdr += 1
            End If
            For MCs As Integer = 0 To mvarAPI.MCAssociatedNodesEndPoints.Count - 1
                Dim tmp As SortedList = CType(mvarAPI.MCAssociatedNodesEndPoints.GetByIndex(MCs), SortedList)
                If tmp IsNot Nothing Then
                    For Index_SetHdr = 0 To tmp.Count - 1
                        reply(5 + Index_GetHdr) = CType(mvarAPI.MCAssociatedNodesEndPoints.GetKey(MCs), Byte)
                        Index_GetHdr += 1
                        reply(5 + Index_GetHdr) = CType(tmp.GetByIndex(Index_SetHdr), Byte)
                        Index_GetHdr += 1
                    Next
                End If
            Next
            ReDim Preserve reply(5 + Index_GetHdr - 1)

            If Not mvarAPI.MASTER_Send_Data(DestID, -1, reply, False, CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION, Nothing, ret,
                                            False, secure, crc16tran, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then Return False

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sends the two-byte frame 90 1 to every node in AssociatedNodes. A failure for one node is
    ''' swallowed so the rest are still sent, and send results are not checked.
    ''' </summary>
    Friend Sub DEVICE_RESET_LOCALLY_DEVICE_RESET_LOCALLY_NOTIFICATION()
        If mvarAPI Is Nothing Then Exit Sub
        If Not mvarAPI.InitFull Then Exit Sub
        If mvarAPI.MyNetwork Is Nothing Then Exit Sub
        Dim ii As Integer
        If mvarAPI.AssociatedNodes IsNot Nothing Then
            For ii = 0 To mvarAPI.AssociatedNodes.Count - 1
                Try
                    Dim Node_ID As Byte = CByte(mvarAPI.AssociatedNodes.GetByIndex(ii))

                    Dim ret() As Byte = Nothing
                    Dim reply(1) As Byte
                    reply(0) = 90   ' device reset locally
                    reply(1) = 1

                    mvarAPI.MASTER_Send_Data(Node_ID, -1, reply, False, CommandClasses.Types.COMMAND_CLASS_DEVICE_RESET_LOCALLY, Nothing, ret,
                                           False, ZWSecureTrans.Undefined, ZWCRC16Trans.Undefined, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK)


                Catch ex As Exception
                End Try
            Next
        End If
    End Sub
    ''' <summary>
    ''' The reply is sized to exactly 5 header bytes plus one byte per associated node. Example:
    ''' nodes 3 and 5 give 133 3 1 16 0 3 5. With no nodes the header is sent alone.
    ''' </summary>
    Friend Function ASSOCIATION_GET_REPORT(ByVal DestID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean

        Try
            If mvarAPI Is Nothing Then Return False
            If Not mvarAPI.InitFull Then Return False
            If mvarAPI.MyNetwork Is Nothing Then Return False

            '... set reply type to response to zwave request 
            Dim crc16tran As ZWCRC16Trans = ZWCRC16Trans.Undefined
            Dim secure As ZWSecureTrans = ZWSecureTrans.Undefined
            If ReceiveFlags IsNot Nothing Then
                If ReceiveFlags.IsCRC16 Then crc16tran = ZWCRC16Trans.CRC16
                If ReceiveFlags.IsSecurity Then secure = ZWSecureTrans.Secure
            End If

            '... send data
            Const ASSOCIATION_REPORT As Byte = 3
            Dim ret() As Byte = Nothing
            Dim reply(5 + (mvarAPI.AssociatedNodes.Count - 1)) As Byte

            reply(0) = 133  '/* COMMAND_CLASS_ASSOCIATION */
            reply(1) = ASSOCIATION_REPORT '/* ASSOCIATION_REPORT */

            reply(2) = 1
            reply(3) = 16    ' max 256 groups, 0 IS reseved

            reply(4) = 0
            For ii As Integer = 0 To mvarAPI.AssociatedNodes.Count - 1
                reply(5 + ii) = CByte(mvarAPI.AssociatedNodes.GetByIndex(ii))
            Next

            If Not mvarAPI.MASTER_Send_Data(DestID, -1, reply, False, CommandClasses.Types.COMMAND_CLASS_ASSOCIATION, Nothing, ret,
                                           False, secure, crc16tran, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then Return False

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sends a fixed three-byte frame, 142 6 1, with security and CRC matching the incoming
    ''' request. It returns False if the send fails or throws.
    ''' </summary>
    Friend Function MULTI_CHANNEL_ASSOCIATION_REPORT(ByVal DestID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
        Try
            '[COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2, MULTI_CHANNEL_ASSOCIATION_REPORT_V2, 1, 1, 16, 0, 1, 1]
            '... set reply type to response to zwave request 
            Dim crc16tran As ZWCRC16Trans = ZWCRC16Trans.Undefined
            Dim secure As ZWSecureTrans = ZWSecureTrans.Undefined
            If ReceiveFlags IsNot Nothing Then
                If ReceiveFlags.IsCRC16 Then crc16tran = ZWCRC16Trans.CRC16
                If ReceiveFlags.IsSecurity Then secure = ZWSecureTrans.Secure
            End If

            '... send data
            Dim ret() As Byte = Nothing
            Dim reply(2) As Byte

            reply(0) = 142  ' multichanel
            reply(1) = 6    ' association group 

            reply(2) = 1

            If Not mvarAPI.MASTER_Send_Data(DestID, -1, reply, False, CommandClasses.Types.COMMAND_CLASS_ASSOCIATION, Nothing, ret,
                                           False, secure, crc16tran, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then Return False

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends a fixed three-byte frame, 133 6 1, with the same security and CRC choice as the other
    ''' reports. The result shows only whether the send succeeded.
    ''' </summary>
    Friend Function ASSOCIATION_GROUPINGS_REPORT(ByVal DestID As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean
        '[COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2, MULTI_CHANNEL_ASSOCIATION_REPORT_V2, 1, 1, 16, 0, 1, 1]
        Try

            '... set reply type to response to zwave request 
            Dim crc16tran As ZWCRC16Trans = ZWCRC16Trans.Undefined
            Dim secure As ZWSecureTrans = ZWSecureTrans.Undefined
            If ReceiveFlags IsNot Nothing Then
                If ReceiveFlags.IsCRC16 Then crc16tran = ZWCRC16Trans.CRC16
                If ReceiveFlags.IsSecurity Then secure = ZWSecureTrans.Secure
            End If

            '... send data
            Dim ret() As Byte = Nothing
            Dim reply(2) As Byte

            reply(0) = 133   ' association
            reply(1) = 6    ' association group 

            reply(2) = 1

            If Not mvarAPI.MASTER_Send_Data(DestID, -1, reply, False, CommandClasses.Types.COMMAND_CLASS_ASSOCIATION, Nothing, ret,
                                           False, secure, crc16tran, transmit_options_values.HOMESEER_OPTION_ROUTE_ACK) Then Return False

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
End Class
End Namespace
