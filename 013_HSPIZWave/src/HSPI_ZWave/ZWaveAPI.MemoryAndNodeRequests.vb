' Builds Z-Wave serial API request frames for controller memory and NVM access and for network
' management (adding, removing and replacing nodes, neighbor updates, routing info, return
' routes), wraps each frame in a Response_Frame_Object and hands it to ZWaveAPIEnqueue. Each
' builder returns a key of FuncID plus SendID, which callers use with Response(key) and
' WaitForFinish to find the matching reply. Network-management builders draw SendID from
' per-command callback counters that cycle through 1 to 255 and call Response.Reset on the key
' before enqueueing. The Friend wrappers call a private builder, wait on the returned key, then
' turn the stored response into a status or a Boolean.
Imports Zensys.ZWave.Enums

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI
    '***** Memory and NVM Commands

    Private Function FUNC_ID_MEMORY_GET_BUFFER(ByVal Offset As UShort, ByVal NumBytes As Byte, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        'FUNC_ID_MEMORY_GET_BUFFER()
        'sends
        '0xNN frame length
        '0x00 request
        '0x23 FUNC_ID_MEMORY_GET_BUFFER()
        '0xNN MSB Offset
        '0xNN LSB Offset
        '0xNN number of bytes to read
        Dim data(5) As Byte
        Dim resp As Response_Frame_Object = Nothing
        ' The key is a value whose fields start at their defaults after being set to Nothing; only
        ' FuncID and SendID are filled in, and callers match replies on exactly these two fields.
        Dim Key_MemoryGetBuffer As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Key_MemoryGetBuffer = Nothing

        Try
            ' The length byte counts itself: this six-element array yields 6, so the receiver sees
            ' the length, the request byte and four payload bytes.
            data(0) = data.Length
            data(1) = 0
            ' FUNC.MEMORY_GET_BUFFER is &H23, the function byte the header lists for this call. The same
            ' value is stored as FuncID below, so the key matches whatever response carries that
            ' ID.
            data(2) = FUNC.MEMORY_GET_BUFFER
            ' The 16-bit offset is split big-endian; for example, Offset &H1234 gives data(3) =
            ' &H12 and data(4) = &H34.
            data(3) = ((Offset >> 8) And &HFF)
            data(4) = Offset And &HFF
            ' The count is a single byte, so one request can ask for at most 255 bytes.
            data(5) = NumBytes

            resp = New Response_Frame_Object

            resp.FuncID = FUNC.MEMORY_GET_BUFFER
            Key_MemoryGetBuffer.FuncID = resp.FuncID
            ' SendID is MemID rather than a per-call counter, so every memory-buffer read uses the
            ' same key and a newer reply can satisfy a wait started for an earlier read.
            Key_MemoryGetBuffer.SendID = MemID
            resp.SendID = MemID
            resp.Outgoing = data
            resp.OutgoingLen = data.Length
            ' Memory reads get 5000 as their timeout; the NVR read below uses 60000.
            resp.FuncTimeout = 5000
            ZWaveAPIEnqueue(resp, Priority)

            Return Key_MemoryGetBuffer
        Catch ex As Exception
            ' If the frame object already exists it is flagged Error_Abort and the partly filled
            ' key is still returned, so the caller can look it up; an exception before that point
            ' returns a default key, which the Friend wrappers reject with their Enum.IsDefined
            ' check.
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return Key_MemoryGetBuffer
            Else
                Return Nothing
            End If
        End Try


    End Function

    ''' <summary>
    ''' Sends a request that has no parameters, only length, request byte and function byte. The
    ''' key's SendID is fixed at 0, so every call produces the same key.
    ''' </summary>
    Private Function SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET(Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        'SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET()
        'sends
        '0xNN frame length
        '0x00 request
        '0x25 SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET()
        Dim data(2) As Byte
        Dim resp As Response_Frame_Object = Nothing
        Dim Key_SerialApiGetApplHostMemoryOffset As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Key_SerialApiGetApplHostMemoryOffset = Nothing

        Try
            data(0) = data.Length
            data(1) = 0
            ' The function byte is written as the literal &H25, which matches the header comment,
            ' while FuncID is taken from the FUNC constant.
            data(2) = &H25

            resp = New Response_Frame_Object
            resp.FuncID = FUNC.SERIAL_API_GET_APPL_HOST_MEMORY_OFFSET
            Key_SerialApiGetApplHostMemoryOffset.FuncID = resp.FuncID
            Key_SerialApiGetApplHostMemoryOffset.SendID = 0
            resp.Outgoing = data
            resp.OutgoingLen = data.Length
            resp.FuncTimeout = 5000
            ZWaveAPIEnqueue(resp, Priority)

            Return Key_SerialApiGetApplHostMemoryOffset
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return Key_SerialApiGetApplHostMemoryOffset
            Else
                Return Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reads from the NVR area using a one-byte offset, so it reaches only offsets 0 to 255, unlike
    ''' the UShort offsets of the memory-buffer calls; the frame is [5, 0, &amp;H28, Offset,
    ''' NumBytes].
    ''' </summary>
    Private Function FUNC_ID_NVRGetValue(ByVal Offset As Byte, ByVal NumBytes As Byte, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim data(4) As Byte
        Dim resp As Response_Frame_Object = Nothing
        Dim Key_NvrGetValue As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Key_NvrGetValue = Nothing
        Try
            data(0) = data.Length
            data(1) = 0
            data(2) = &H28
            data(3) = Offset
            data(4) = NumBytes

            resp = New Response_Frame_Object

            resp.FuncID = FUNC.Flash_Func_NVR_Get_Value
            Key_NvrGetValue.FuncID = resp.FuncID
            Key_NvrGetValue.SendID = 0
            resp.Outgoing = data
            resp.OutgoingLen = data.Length
            ' This timeout is twelve times the 5000 given to the memory-buffer reads.
            resp.FuncTimeout = 60000
            ZWaveAPIEnqueue(resp, Priority)

            Return Key_NvrGetValue
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return Key_NvrGetValue
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses one function byte, &amp;H2E, for all backup and restore steps, with the operation byte
    ''' choosing the step. Open and close carry nothing more, while write adds a length, a
    ''' big-endian 16-bit offset and the payload. The key uses MemID like the memory calls, the
    ''' frame is always enqueued without priority and no FuncTimeout is set here.
    ''' </summary>
    Friend Function FUNC_ID_NVRAM_BACKUP_RESTORE(ByVal offset As Integer, ByVal data() As Byte, ByVal operation As NVM_BACKUP_OPERATION) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim RetData() As Byte
        Dim arrbuf As New List(Of Byte)
        Dim resp As Response_Frame_Object = Nothing
        Dim Key_Nvram_Backup_Restore As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Key_Nvram_Backup_Restore = Nothing
        Try
            Select Case operation
                Case NVM_BACKUP_OPERATION.NVM_OPEN, NVM_BACKUP_OPERATION.NVM_CLOSE
                    arrbuf.Add(&H0)
                    arrbuf.Add(&H2E)
                    arrbuf.Add(CByte(operation))
                Case NVM_BACKUP_OPERATION.NVM_WRITE
                    ' A write with no data returns the default key without building or enqueueing
                    ' anything.
                    If data Is Nothing Then Return Key_Nvram_Backup_Restore
                    If data.Length < 1 Then Return Key_Nvram_Backup_Restore
                    ' The payload length must fit in one byte because it is sent as a single
                    ' length field.
                    Dim byteLen As Byte = data.Length
                    arrbuf.Add(&H0)
                    arrbuf.Add(&H2E)
                    arrbuf.Add(CByte(operation))
                    arrbuf.Add(byteLen)
                    ' Only the low 16 bits of the Integer offset are sent; for example, offset
                    ' &H0140 gives &H01 then &H40.
                    arrbuf.Add(offset >> 8 And &HFF) ' MSB offset
                    arrbuf.Add(offset And &HFF) ' LSB offset
                    arrbuf.AddRange(data)

            End Select
            ' The frame length is counted after the body is built, plus one for the length byte,
            ' then inserted at the front; for example, a 3-byte write has 6 + 3 = 9 body bytes and
            ' a length byte of 10, and open or close gives 4.
            Dim dataLen As Integer = arrbuf.Count
            dataLen += 1
            arrbuf.Insert(0, dataLen And &HFF)
            RetData = arrbuf.ToArray

            resp = New Response_Frame_Object
            resp.FuncID = FUNC.Flash_Func_NVR_Backup_Restore
            Key_Nvram_Backup_Restore.FuncID = resp.FuncID
            Key_Nvram_Backup_Restore.SendID = MemID
            resp.SendID = MemID
            resp.Outgoing = RetData
            resp.OutgoingLen = RetData.Length
            ZWaveAPIEnqueue(resp, False)

            Return Key_Nvram_Backup_Restore
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return Key_Nvram_Backup_Restore
            Else
                Return Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes a buffer into controller memory, using a two-byte big-endian offset and a two-byte
    ''' big-endian count ahead of the data, and shares the MemID key with the memory read.
    ''' </summary>
    Private Function FUNC_ID_MEMORY_PUT_BUFFER(ByVal Offset As UShort, ByVal Data() As Byte, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        'FUNC_ID_MEMORY_PUT_BUFFER
        'FuncID =  0x24
        'sends
        '0xNN frame length
        '0x00 request
        '0x24 FUNC_ID_MEMORY_PUT_BUFFER()
        '0xNN MSB Offset
        '0xNN LSB Offset
        '0xNN number of bytes  MSB
        '0xNN number of bytes  LSB
        '0x.. data

        Dim msg_data() As Byte
        Dim arrbuf As New List(Of Byte)
        Dim resp As Response_Frame_Object = Nothing

        Dim Key_MemoryPutBuffer As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Key_MemoryPutBuffer = Nothing

        Try
            ' Null or empty input returns the default key without sending anything.
            If Data Is Nothing Then Return Key_MemoryPutBuffer
            If Data.Length < 1 Then Return Key_MemoryPutBuffer
            ' The count is held as UShort so it can go in two bytes, unlike the one-byte count of
            ' the read.
            Dim NumBytes As UShort = Data.Length

            arrbuf.Add(&H0)
            arrbuf.Add(&H24) 'FUNC_ID_MEMORY_PUT_BUFFER
            arrbuf.Add((Offset >> 8) And &HFF) 'MSB
            arrbuf.Add(Offset And &HFF) '(LSB)
            arrbuf.Add((NumBytes >> 8) And &HFF)
            arrbuf.Add(NumBytes And &HFF)
            For i = 0 To Data.Length - 1
                arrbuf.Add(Data(i))
            Next

            ' For example, a 4-byte write has 6 header bytes + 4 data bytes = 10, and the length
            ' byte is 11; the value is masked to its low eight bits before insertion.
            Dim len As Integer = arrbuf.Count
            len += 1
            arrbuf.Insert(0, len And &HFF)

            msg_data = arrbuf.ToArray

            resp = New Response_Frame_Object
            resp.FuncID = FUNC.FUNC_ID_MEMORY_PUT_BUFFER
            Key_MemoryPutBuffer.FuncID = resp.FuncID
            Key_MemoryPutBuffer.SendID = MemID
            resp.SendID = MemID
            resp.Outgoing = msg_data
            resp.OutgoingLen = msg_data.Length
            ZWaveAPIEnqueue(resp, Priority)

            Return Key_MemoryPutBuffer
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return Key_MemoryPutBuffer
            Else
                Return Nothing
            End If
        End Try

    End Function
    '***** ZW functions *****
    Private Function FUNC_ID_ZW_AddNodeToNetwork() As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        ' Each call takes a fresh callback ID, so the key names this request alone and not earlier
        ' add-node attempts.
        Dim msg_data() As Byte = Nothing
        Dim resp As Response_Frame_Object = Nothing

        Dim KEY_AddNodeToNetwork As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        KEY_AddNodeToNetwork = Nothing

        Try

            ' The counter cycles through 1 to 255 and never sends 0: a value of 254 becomes 255,
            ' and 255 becomes 0 and then 1.
            If ADD_NODE_TO_NETWORK_FuncID = 255 Then ADD_NODE_TO_NETWORK_FuncID = 0
            ADD_NODE_TO_NETWORK_FuncID += 1
            ReDim msg_data(4)
            msg_data(0) = msg_data.Length
            msg_data(1) = 0
            msg_data(2) = &H4A
            ' The mode byte is sent as a fixed constant; this builder takes no parameters.
            msg_data(3) = &HC1

            msg_data(4) = ADD_NODE_TO_NETWORK_FuncID
            resp = New Response_Frame_Object
            resp.FuncID = FUNC.Func_ID_ZW_AddNodeToNetwork
            KEY_AddNodeToNetwork.FuncID = resp.FuncID
            ' The callback ID doubles as SendID, so a reply is matched by function and by this
            ' specific callback.
            resp.SendID = msg_data(4)
            KEY_AddNodeToNetwork.SendID = msg_data(4)
            resp.Outgoing = msg_data
            resp.OutgoingLen = msg_data.Length

            'reset so we only match one message per call back ID basis
            Response.Reset(KEY_AddNodeToNetwork)

            ' Add-node frames are always enqueued with priority True; no caller can choose
            ' otherwise.
            ZWaveAPIEnqueue(resp, True)
            Return KEY_AddNodeToNetwork

        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return KEY_AddNodeToNetwork
            Else
                Return Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Same frame shape as add-node, [5, 0, &amp;H4D, &amp;H2, callback], with its own counter. The
    ''' key variable keeps its add-node name but carries the ControllerChange FuncID.
    ''' </summary>
    Private Function FUNC_ID_ZW_ControllerChange() As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim data(4) As Byte
        Dim resp As Response_Frame_Object = Nothing
        Dim KEY_AddNodeToNetwork As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        KEY_AddNodeToNetwork = Nothing

        Try

            If CONTROLLER_CHANGE_FuncID = 255 Then CONTROLLER_CHANGE_FuncID = 0
            CONTROLLER_CHANGE_FuncID += 1
            data(0) = data.Length
            data(1) = 0
            data(2) = &H4D
            data(3) = &H2
            data(4) = CONTROLLER_CHANGE_FuncID

            resp = New Response_Frame_Object
            resp.FuncID = FUNC.Func_ID_ZW_ControllerChange
            resp.SendID = data(4)
            KEY_AddNodeToNetwork.FuncID = resp.FuncID
            KEY_AddNodeToNetwork.SendID = data(4)

            resp.Outgoing = data
            resp.OutgoingLen = data.Length

            'reset so we only match one message per call back ID basis
            Response.Reset(KEY_AddNodeToNetwork)

            ZWaveAPIEnqueue(resp, True)
            Return KEY_AddNodeToNetwork
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return KEY_AddNodeToNetwork
            Else
                Return Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds [5, 0, &amp;H4B, &amp;H1, callback] using its own callback counter and always
    ''' enqueues with priority True.
    ''' </summary>
    Private Function FUNC_ID_ZW_RemoveNodeFromNetwork() As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim data(4) As Byte
        Dim resp As Response_Frame_Object = Nothing
        Dim KEY_RemoveNodeFromNetwork As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        KEY_RemoveNodeFromNetwork = Nothing
        Try

            If REMOVE_NODE_FROM_NETWORK_FuncID = 255 Then REMOVE_NODE_FROM_NETWORK_FuncID = 0
            REMOVE_NODE_FROM_NETWORK_FuncID += 1
            data(0) = data.Length
            data(1) = 0
            data(2) = &H4B
            data(3) = &H1
            data(4) = REMOVE_NODE_FROM_NETWORK_FuncID

            resp = New Response_Frame_Object
            resp.FuncID = FUNC.Func_ID_ZW_RemoveNodeFromNetwork
            resp.SendID = data(4)
            KEY_RemoveNodeFromNetwork.FuncID = resp.FuncID
            KEY_RemoveNodeFromNetwork.SendID = data(4)
            resp.Outgoing = data
            resp.OutgoingLen = data.Length
            'reset so we only match one message per call back ID basis
            Response.Reset(KEY_RemoveNodeFromNetwork)

            ZWaveAPIEnqueue(resp, True)
            Return KEY_RemoveNodeFromNetwork
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return KEY_RemoveNodeFromNetwork
            Else
                Return Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Asks the controller to refresh one node's neighbors. Unlike add and remove, the priority is
    ''' chosen by the caller and defaults to False.
    ''' </summary>
    Private Function FUNC_ID_ZW_RequestNodeNeighborUpdate(ByVal nodeid As Byte, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim data(4) As Byte
        Dim resp As Response_Frame_Object = Nothing

        Dim KEY_RequestNodeNeighborUpdate As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        KEY_RequestNodeNeighborUpdate = Nothing
        Try

            If REQUEST_NODE_NEIGHBOR_UPDATE_FuncID = 255 Then REQUEST_NODE_NEIGHBOR_UPDATE_FuncID = 0
            REQUEST_NODE_NEIGHBOR_UPDATE_FuncID += 1
            data(0) = data.Length
            data(1) = 0
            data(2) = &H48
            data(3) = nodeid
            data(4) = REQUEST_NODE_NEIGHBOR_UPDATE_FuncID

            resp = New Response_Frame_Object()
            resp.FuncID = FUNC.Func_ID_ZW_RequestNodeNeighborUpdate
            KEY_RequestNodeNeighborUpdate.FuncID = resp.FuncID
            resp.SendID = data(4)
            KEY_RequestNodeNeighborUpdate.SendID = data(4)
            resp.Outgoing = data
            resp.OutgoingLen = data.Length
            ' Node_Affected records which node the request concerns, alongside the key used to
            ' match the reply.
            resp.Node_Affected = nodeid

            'reset so we only match one message per call back ID basis
            Response.Reset(KEY_RequestNodeNeighborUpdate)


            ZWaveAPIEnqueue(resp, Priority)

            Return KEY_RequestNodeNeighborUpdate
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return KEY_RequestNodeNeighborUpdate
            Else
                Return Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Passes straight through to RemoveProtocolTerminate so callers outside the class can end a
    ''' remove operation.
    ''' </summary>
    Friend Sub Public_FUNC_ID_ZW_RemoveProtocolTerminate()
        RemoveProtocolTerminate()
    End Sub
    ''' <summary>
    ''' Optionally sends the node two no-operation frames, then starts either a failed-node removal
    ''' or a replacement and returns that request's key. Priority applies only to the no-ops,
    ''' because both private builders always enqueue with priority True.
    ''' </summary>
    Friend Function Public_FUNC_ID_ZW_RemoveFailedNode(ByVal NodeID As Byte, Optional ByVal Priority As Boolean = False, Optional ByVal SendNoOps As Boolean = False, Optional ByVal Replacing As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        If SendNoOps Then
            ' The two no-ops go through App with the caller's Priority and are issued before the
            ' removal frame is built.
            App.NO_OPERATION_NO_OPERATION_SET(NodeID, Priority)
            App.NO_OPERATION_NO_OPERATION_SET(NodeID, Priority)
        End If

        ' Replacing picks the replace function (&H63) instead of remove (&H61); both take the same
        ' node ID and share one callback counter.
        If Replacing Then
            Return FUNC_ID_ZW_ReplaceFailedNode(NodeID)
        Else
            Return FUNC_ID_ZW_RemoveFailedNode(NodeID)
        End If
    End Function
    Private Function FUNC_ID_ZW_RemoveFailedNode(ByVal nodeid As Byte) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim data(4) As Byte
        Dim resp As Response_Frame_Object = Nothing
        Dim KEY_REMOVE_FAILED_NODE_ID As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        KEY_REMOVE_FAILED_NODE_ID = Nothing
        Try

            ' This counter is shared with FUNC_ID_ZW_ReplaceFailedNode, so a remove followed by a
            ' replace gets consecutive callback IDs and different keys.
            If REMOVE_FAILED_NODE_FuncID = 255 Then REMOVE_FAILED_NODE_FuncID = 0
            REMOVE_FAILED_NODE_FuncID += 1
            data(0) = data.Length
            data(1) = 0
            data(2) = &H61
            data(3) = nodeid
            data(4) = REMOVE_FAILED_NODE_FuncID

            resp = New Response_Frame_Object()
            resp.FuncID = FUNC.Func_ID_ZW_RemoveFailedNode
            resp.SendID = data(4)
            KEY_REMOVE_FAILED_NODE_ID.FuncID = resp.FuncID
            KEY_REMOVE_FAILED_NODE_ID.SendID = data(4)
            resp.Outgoing = data
            resp.OutgoingLen = data.Length
            resp.Node_Affected = nodeid

            'reset so we only match one message per call back ID basis
            Response.Reset(KEY_REMOVE_FAILED_NODE_ID)

            ZWaveAPIEnqueue(resp, True)
            Return KEY_REMOVE_FAILED_NODE_ID
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return KEY_REMOVE_FAILED_NODE_ID
            Else
                Return Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Has the same frame shape as the remove builder, [5, 0, &amp;H63, nodeid, callback], and
    ''' advances the same REMOVE_FAILED_NODE_FuncID counter.
    ''' </summary>
    Private Function FUNC_ID_ZW_ReplaceFailedNode(ByVal nodeid As Byte) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim data(4) As Byte
        Dim resp As Response_Frame_Object = Nothing
        Dim Key_REMOVE_FAILED_NODE_ID As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Key_REMOVE_FAILED_NODE_ID = Nothing

        Try

            If REMOVE_FAILED_NODE_FuncID = 255 Then REMOVE_FAILED_NODE_FuncID = 0
            REMOVE_FAILED_NODE_FuncID += 1
            data(0) = data.Length
            data(1) = 0
            data(2) = &H63
            data(3) = nodeid
            data(4) = REMOVE_FAILED_NODE_FuncID

            resp = New Response_Frame_Object()
            resp.FuncID = FUNC.Func_ID_ZW_ReplaceFailedNode
            resp.SendID = data(4)
            Key_REMOVE_FAILED_NODE_ID.FuncID = resp.FuncID
            Key_REMOVE_FAILED_NODE_ID.SendID = data(4)
            resp.Outgoing = data
            resp.OutgoingLen = data.Length
            resp.Node_Affected = nodeid

            'reset so we only match one message per call back ID basis
            Response.Reset(Key_REMOVE_FAILED_NODE_ID)

            ZWaveAPIEnqueue(resp, True)
            Return Key_REMOVE_FAILED_NODE_ID
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return Key_REMOVE_FAILED_NODE_ID
            Else
                Return Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Requests the routing (neighbor) table of one node. The frame is [7, 0, &amp;H80, node, 0,
    ''' options, node], and the options byte is built from the three Boolean filters.
    ''' </summary>
    Private Function FUNC_ID_ZW_GetRoutingInfo(ByVal src_nodeid As Integer, ByVal RemoveNonRepeatingNodes As Boolean, ByVal RemoveBadRoutes As Boolean, ByVal Remove9600Nodes As Boolean, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        'FUNC_ID_ZW_GetRoutingInfo
        'sends
        '    length 00 80 nodeid 00 options nodeid

        Dim data(6) As Byte
        Dim resp As Response_Frame_Object = Nothing
        Dim KEY_GetRoutingInfoId As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        KEY_GetRoutingInfoId = Nothing
        Try
            data(0) = data.Length
            data(1) = 0
            data(2) = &H80
            ' The source node is written twice, here and in the last byte, as the header layout
            ' shows.
            data(3) = src_nodeid 'get neighbor info on THIS node

            data(4) = 0   'no option flags

            '&H2 returns only repeating nodes
            '&h1 removes nodes whose routes are bad
            data(5) = 0
            ' The flags combine with Or; for example, RemoveNonRepeatingNodes and Remove9600Nodes
            ' together give &H2 Or &H4 = &H6.
            If RemoveNonRepeatingNodes Then data(5) = data(5) Or &H2
            If RemoveBadRoutes Then data(5) = data(5) Or &H1
            If Remove9600Nodes Then data(5) = data(5) Or &H4
            data(6) = src_nodeid


            resp = New Response_Frame_Object()
            resp.FuncID = FUNC.Func_ID_ZW_GetRoutingInfo
            ' No callback counter is used, so SendID is 0 and every routing-info request shares
            ' one key; the Reset below clears any earlier reply under that key.
            resp.SendID = 0
            KEY_GetRoutingInfoId.FuncID = resp.FuncID
            KEY_GetRoutingInfoId.SendID = 0
            resp.Outgoing = data
            ' The hard-coded 7 equals the length of the seven-element array.
            resp.OutgoingLen = 7
            resp.Node_Affected = src_nodeid

            'reset so we only match one message per call back ID basis
            Response.Reset(KEY_GetRoutingInfoId)
            ZWaveAPIEnqueue(resp, Priority)

            Return KEY_GetRoutingInfoId
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return KEY_GetRoutingInfoId
            Else
                Return Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Starts a network update, waits for it and returns the reported status. Last_Network_Update
    ''' is set before sending and is only kept when the update finishes with ZW_SUC_UPDATE_DONE or
    ''' the wait times out. An invalid key or a missing response object returns
    ''' REQUEST_NETWORK_UPDATE_DUMMY_MAXINT.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_RequestNetworkUpdate() As ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status
        Dim success As Boolean = False
        Dim temp_last_network_update As DateTime = Last_Network_Update
        ' The old timestamp is saved first so it can be put back if the controller reports
        ' anything other than done.
        Last_Network_Update = Now()
        Dim ret As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_RequestNetworkUpdate(False)
        ' Enum.IsDefined rejects a key whose FuncID is not a FUNC member, such as a default key
        ' returned from a builder's Catch before FuncID was set.
        If [Enum].IsDefined(GetType(FUNC), ret.FuncID) Then
            'now be sure we wait for this command to finish before doing anything else
            success = WaitForFinish(ret, "Friend_FUNC_ID_ZW_RequestNetworkUpdate", True, False)
            If Not success Then
                'started ok but no call backs (no network response after X seconds)
                Return ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE
            Else
                ' The response object is fetched by the same FuncID and SendID key the builder
                ' returned.
                Dim resp_obj As Response_Frame_Object = Response(ret)
                If resp_obj Is Nothing Then
                    Return ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.REQUEST_NETWORK_UPDATE_DUMMY_MAXINT
                Else
                    ' The empty Then branch keeps the new timestamp on ZW_SUC_UPDATE_DONE; every
                    ' other status restores the saved one.
                    If resp_obj.StatusReturn.REQUEST_NETWORK_UPDATE_Status = ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.ZW_SUC_UPDATE_DONE Then

                    Else
                        Last_Network_Update = temp_last_network_update
                    End If
                    Return resp_obj.StatusReturn.REQUEST_NETWORK_UPDATE_Status
                End If
            End If
        Else
            Return ZW_ControllerConst.REQUEST_NETWORK_UPDATE_Status.REQUEST_NETWORK_UPDATE_DUMMY_MAXINT
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the key is valid, WaitForFinish succeeds, a response object exists
    ''' for the key and that object is marked Complete; every other outcome returns False.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_AssignReturnRoute(ByVal src_nodeid As Byte, ByVal dest_node As Byte, Optional Priority As Boolean = False) As Boolean
        Dim success As Boolean = False
        Dim ret As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_AssignReturnRoute(src_nodeid, dest_node, Priority)
        If [Enum].IsDefined(GetType(FUNC), ret.FuncID) Then
            'wait for this command to finish before doing anything else
            success = WaitForFinish(ret, "Friend_FUNC_ID_ZW_ASSIGN_RETURN_ROUTE", True, False)
            'And be sure they call back,... if they don't they are either dead or not able to receive RF messages
            If Not success Then
                'started ok but no call backs (no network response after X seconds)
                Return False
            Else
                Dim resp_obj As Response_Frame_Object = Response(ret)
                ' Complete is checked in addition to the wait result, so a response that exists
                ' but is not marked complete still counts as failure.
                If Not resp_obj Is Nothing AndAlso resp_obj.Complete Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Works like Friend_FUNC_ID_ZW_AssignReturnRoute but for a route to the SUC, so it needs only
    ''' the source node. The result is True only for a valid key, a successful wait and a complete
    ''' response.
    ''' </summary>
    Friend Function Friend_FUNC_ID_ZW_AssignSUCReturnRoute(ByVal src_nodeid As Byte, Optional Priority As Boolean = False) As Boolean
        Dim success As Boolean = False
        Dim ret As ZW_ConstantsEnums.ZW_Response_Frame_Keys = FUNC_ID_ZW_AssignSUCReturnRoute(src_nodeid, Priority)
        If [Enum].IsDefined(GetType(FUNC), ret.FuncID) Then
            'wait for this command to finish before doing anything else
            success = WaitForFinish(ret, "Friend_FUNC_ID_ZW_AssignSUCReturnRoute", True, False)
            'And be sure they call back,... if they don't they are either dead or not able to receive RF messages
            If Not success Then
                'started ok but no call backs (no network response after X seconds)
                Return False
            Else
                Dim resp_obj As Response_Frame_Object = Response(ret)
                If Not resp_obj Is Nothing AndAlso resp_obj.Complete Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds [6, 0, 70, src, dest, callback], with the function byte written in decimal, and uses
    ''' its own callback counter as SendID.
    ''' </summary>
    Private Function FUNC_ID_ZW_AssignReturnRoute(ByVal src_nodeid As Byte, ByVal dest_node As Byte, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim resp As Response_Frame_Object = Nothing
        Dim KEY_AssignReturnRoute As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        KEY_AssignReturnRoute = Nothing

        Dim data(5) As Byte
        ' The debug log is written before the Try, so it appears even if building the frame later
        ' fails.
        Util.LogDebug("Adding a return route from node " & src_nodeid.ToString & " to node " & dest_node.ToString, Nothing, "")


        Try
            If ASSIGN_RETURN_ROUTE_FuncID = 255 Then ASSIGN_RETURN_ROUTE_FuncID = 0
            ASSIGN_RETURN_ROUTE_FuncID += 1 ' increment func id
            data(0) = data.Length
            data(1) = 0
            data(2) = 70
            data(3) = src_nodeid
            data(4) = dest_node
            data(5) = ASSIGN_RETURN_ROUTE_FuncID

            resp = New Response_Frame_Object()
            resp.FuncID = FUNC.Func_ID_ZW_ASSIGN_RETURN_ROUTE
            resp.SendID = data(5)
            KEY_AssignReturnRoute.FuncID = resp.FuncID
            KEY_AssignReturnRoute.SendID = data(5)
            resp.Outgoing = data
            resp.OutgoingLen = data.Length
            ' Node_Affected is the source node, the one being given the route, not the
            ' destination.
            resp.Node_Affected = src_nodeid

            'reset so we only match one message per call back ID basis
            Response.Reset(KEY_AssignReturnRoute)
            ZWaveAPIEnqueue(resp, Priority)

            Return KEY_AssignReturnRoute

        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return KEY_AssignReturnRoute
            Else
                Return Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds [5, 0, 81, src, callback], with the function byte in decimal. It differs from the
    ''' plain return-route builder only by having no destination byte and using its own counter.
    ''' </summary>
    Private Function FUNC_ID_ZW_AssignSUCReturnRoute(ByVal src_nodeid As Byte, Optional Priority As Boolean = False) As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        Dim resp As Response_Frame_Object = Nothing
        Dim KEY_AssignSUCReturnRoute As ZW_ConstantsEnums.ZW_Response_Frame_Keys
        KEY_AssignSUCReturnRoute = Nothing

        Dim data(4) As Byte
        Util.LogDebug("Adding a SUC return route from node " & src_nodeid.ToString, Nothing, "")
        Try
            If ASSIGN_SUC_RETURN_ROUTE_FuncID = 255 Then ASSIGN_SUC_RETURN_ROUTE_FuncID = 0
            ASSIGN_SUC_RETURN_ROUTE_FuncID += 1
            data(0) = data.Length
            data(1) = 0
            data(2) = 81
            data(3) = src_nodeid
            data(4) = ASSIGN_SUC_RETURN_ROUTE_FuncID

            resp = New Response_Frame_Object()
            resp.FuncID = FUNC.Func_ID_ZW_ASSIGN_SUC_RETURN_ROUTE
            resp.SendID = data(4)
            KEY_AssignSUCReturnRoute.FuncID = resp.FuncID
            KEY_AssignSUCReturnRoute.SendID = data(4)
            resp.Outgoing = data
            resp.OutgoingLen = data.Length
            resp.Node_Affected = src_nodeid

            'reset so we only match one message per call back ID basis
            Response.Reset(KEY_AssignSUCReturnRoute)

            ' Priority comes from the caller and defaults to False, matching the plain
            ' return-route builder.
            ZWaveAPIEnqueue(resp, Priority)
            Return KEY_AssignSUCReturnRoute
        Catch ex As Exception
            If Not resp Is Nothing Then
                resp.Error_Abort = True
                Return KEY_AssignSUCReturnRoute
            Else
                Return Nothing
            End If
        End Try

    End Function
End Class
End Namespace
