' Decides per node whether a Z-Wave command goes out secure or unsecured, builds and queues
' multicast send-data frames, and sends the abort request. It also saves and restores the
' controller's association tables, empties the transmit queues, checks home IDs, builds backup
' file names and writes the node backup files. Shared state includes the network tables in
' MyNetwork, the two association SortedLists, the queues and the send ID counter, which is guarded
' by SendLock. AssKey reads the controller home ID and node number, so those must be known before
' associations are saved or restored. Otherwise the same key would cover every controller.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI


Imports HSPI_ZWave.BackupRestoreNodes


Namespace HSPI_ZWave
Partial Class ZWaveAPI

    '
    ' Global variables
    '





    '
    ' Peer network variables -- the one we are either acting like a slave on,
    ' or that we are cloning from the physical board when acting in the Slave mode
    ' 
    'Internal use only
    'v2.8.0.14
    'v2.8.0.33



    '


    Friend Sub MASTER_Send_Data_Set_Security(ByRef NodeID As Byte, ByRef CMD As Byte, ByRef CC As Zensys.ZWave.CommandClasses.Types, ByRef Secure As ZW_ConstantsEnums.ZWSecureTrans)
        ' Secure is ByRef and is only assigned on a branch that reaches a decision. If no rule
        ' matches, or an exception is swallowed here, the caller's value comes back unchanged.
        Try
            Dim isDone As Boolean = False

            ' The S0 Security command class itself is always sent secure, whatever the node's
            ' tables say.
            If CC = Zensys.ZWave.CommandClasses.Types.Security Then
                isDone = True
                Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
            End If

            If isDone = False Then
                If MyNetwork IsNot Nothing Then
                    ' The rules below only run when the node's unsecured class list has more than
                    ' one entry. A node with no list or a single entry keeps the incoming Secure
                    ' value.
                    If MyNetwork.Classes_Supported(NodeID) IsNot Nothing AndAlso MyNetwork.Classes_Supported(NodeID).Length > 1 Then
                        'Check if SecurityS2 exists in the unsecured list
                        If MyNetwork.Classes_Supported(NodeID) IsNot Nothing AndAlso MyNetwork.Classes_Supported(NodeID).Contains(Zensys.ZWave.CommandClasses.Types.SecurityS2) Then

                            If CC = Zensys.ZWave.CommandClasses.Types.SecurityS2 Then
                                ' For the S2 class, command numbers 4, 5 and 8 go unsecured and 2
                                ' and 3 go secure. Any other command number falls through to the
                                ' general list checks below.
                                Select Case CMD
                                    'Secure Unsecured Commands
                                    Case 4, 5, 8 '0x04, 0x05, 0x08
                                        Secure = ZW_ConstantsEnums.ZWSecureTrans.UnSecured
                                        isDone = True
                                    Case 2, 3 '0x02, 0x03
                                        Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
                                        isDone = True
                                End Select

                            End If

                        End If

                        'Check if SecurityS2 exists in the secured list
                        If isDone = False Then
                            ' This is the same S2 command rule, used when S2 is found only in the
                            ' node's secure class list.
                            If MyNetwork.Classes_Supported_Secure(NodeID) IsNot Nothing AndAlso MyNetwork.Classes_Supported_Secure(NodeID).Contains(Zensys.ZWave.CommandClasses.Types.SecurityS2) Then
                                If CC = Zensys.ZWave.CommandClasses.Types.SecurityS2 Then
                                    Select Case CMD
                                        'Secure Unsecured Commands
                                        Case 4, 5, 8 '0x04, 0x05, 0x08
                                            Secure = ZW_ConstantsEnums.ZWSecureTrans.UnSecured
                                            isDone = True
                                        Case 2, 3 '0x02, 0x03
                                            Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
                                            isDone = True
                                    End Select
                                End If
                            End If
                        End If

                        'Check to see if the NodeID contains the CC
                        If isDone = False Then
                            ' The secure list is checked before the unsecured list. A class
                            ' present in both lists is therefore sent secure.
                            If MyNetwork.Classes_Supported_Secure(NodeID) IsNot Nothing AndAlso MyNetwork.Classes_Supported_Secure(NodeID).Contains(CC) Then
                                Secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
                                isDone = True
                            End If
                        End If
                        If isDone = False Then

                            ' This is the last rule: a class listed only as unsecured is sent
                            ' unsecured. A class found in neither list leaves Secure unchanged.
                            If MyNetwork.Classes_Supported(NodeID) IsNot Nothing AndAlso MyNetwork.Classes_Supported(NodeID).Contains(CC) Then
                                Secure = ZW_ConstantsEnums.ZWSecureTrans.UnSecured
                                isDone = True
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Builds a multicast send-data request, either the bridge-library variant or the plain one. It
    ''' stamps the request with a fresh send ID, resets the response tracker for the resulting keys
    ''' and queues the frame (at priority if asked). It returns the FuncID/SendID keys so the caller
    ''' can match the reply.
    ''' </summary>
    Public Function FUNC_ID_ZW_SEND_DATA_MULTI(ByVal NodeList As Byte(), ByVal frame As Byte(), ByVal txoptions As ZW_ControllerConst.transmit_options_values, ByVal Priority As Boolean, ByRef S2Followup As Boolean) As ZW_ConstantsEnums.ZW_Response_Frame_Keys

        '-------
        'this function sends the command class to the target multicast device(s). 
        'The string has the number of destinations followed by the list of their respective nodeIDs.
        'the rest of the string contains the command class
        '--------
        ' result 0x14022302f870f4325c1ab5 sends "2c1ab5" to nodes 3 and 240()
        '-------

        Dim NodeCount As Byte
        ' Frame layout: byte 0 is the length, byte 1 is 0, and byte 2 is the function. Next come,
        ' for the bridge variant only, the source node, then the node count and node IDs, the
        ' payload length and payload, the transmit options and the send ID.
        Dim outgoing() As Byte
        Dim idx As Byte
        Dim i As Byte
        Dim RFO As Response_Frame_Object = Nothing

        Dim Response_Frame_Keys As New ZW_ConstantsEnums.ZW_Response_Frame_Keys


        Try


            ' A null node list returns Nothing before anything is queued.
            If NodeList Is Nothing Then Return Nothing

            ' More than 255 nodes makes Convert.ToByte throw. The Catch then finds RFO still
            ' Nothing and returns Nothing.
            NodeCount = Convert.ToByte(NodeList.Length)

            RFO = New Response_Frame_Object

            'v2.7.0.5
            If IsBridgeLib = True Then
                'real controller
                ' 0xAB COMMAND_NUMBER_CMC_SEND_DATA_EXHAUSTIVE
                'AB 00 03 FF 51 AA 03 02 62 01 20 05 00 00 00 = 10 bytes + 1
                ReDim outgoing(7 + frame.Length + NodeList.Length + 1 + 1) 'leave room for checksum and senddataid
                ' Bridge example with nodes {3, 240} and a 3-byte payload: the node IDs sit at
                ' indexes 5 and 6, the payload length at 7 and the payload at 8 to 10. The tx
                ' options go at 11, the send ID at 12, and the length byte is 13.
                outgoing(1) = 0
                outgoing(2) = ZW_Controller_Enums.FUNC.VIRTUAL_SLAVE_SEND_DATA_MULTI_EXHAUSTIVE '0xAB 
                outgoing(3) = mvarCTRL_Node    '
                outgoing(4) = NodeCount
                For idx = 0 To NodeCount - 1
                    outgoing(4 + 1 + idx) = NodeList(idx)
                Next

                ' i is the running write index after the node list. It is a Byte, so the whole
                ' frame must stay within 255 bytes.
                i = Convert.ToByte(4 + 1 + NodeCount)
                outgoing(i) = Convert.ToByte(frame.Length)
                i = Convert.ToByte(i + 1)
                If (frame.Length > 0) Then
                    For idx = 0 To Convert.ToByte(frame.Length - 1)
                        outgoing(i) = frame(idx)
                        i = Convert.ToByte(i + 1)
                    Next
                End If
                'move to the next byte
                outgoing(i) = txoptions
                ' The increment and read of the shared zw_Send_ID happen under SendLock. Without
                ' it, two concurrent senders could stamp the same ID and their replies could not
                ' be told apart.
                SyncLock SendLock
                    ZW_Send_ID_Inc()
                    outgoing(i + 1) = zw_Send_ID
                End SyncLock
                ' The length byte counts the length byte itself through the send ID, that is i + 2
                ' bytes. Room for the checksum is left after that.
                outgoing(0) = Convert.ToByte(i + 2)

                RFO.FuncID = ZW_Controller_Enums.FUNC.VIRTUAL_SLAVE_SEND_DATA_MULTI_EXHAUSTIVE
            Else
                ' In the non-bridge layout there is no source-node byte, so every field shifts one
                ' index lower. With nodes {3, 240} and a 3-byte payload, the send ID lands at 11
                ' and the length byte is 12.
                ReDim outgoing(6 + frame.Length + NodeList.Length + 1 + 1) 'leave room for checksum and senddataid
                outgoing(1) = 0
                outgoing(2) = ZW_Controller_Enums.FUNC.SEND_DATA_MULTI '0x14
                outgoing(3) = NodeCount
                For idx = 0 To NodeCount - 1
                    outgoing(3 + 1 + idx) = NodeList(idx)
                Next

                i = Convert.ToByte(3 + 1 + NodeCount)
                outgoing(i) = Convert.ToByte(frame.Length)
                i = Convert.ToByte(i + 1)
                If (frame.Length > 0) Then
                    For idx = 0 To Convert.ToByte(frame.Length - 1)
                        outgoing(i) = frame(idx)
                        i = Convert.ToByte(i + 1)
                    Next
                End If
                'move to the next byte
                outgoing(i) = txoptions
                SyncLock SendLock
                    ZW_Send_ID_Inc()
                    outgoing(i + 1) = zw_Send_ID
                End SyncLock
                outgoing(0) = Convert.ToByte(i + 2)

                RFO.FuncID = ZW_Controller_Enums.FUNC.SEND_DATA_MULTI
            End If

            RFO.SendID = outgoing(i + 1)

            'v2.7.0.8
            Response_Frame_Keys.FuncID = RFO.FuncID

            Response_Frame_Keys.SendID = outgoing(i + 1)

            RFO.SendMultiCount = NodeCount
            RFO.Outgoing = outgoing
            RFO.OutgoingLen = i + 2
            ' The first payload byte is recorded as the frame's command class.
            If (frame IsNot Nothing) AndAlso (frame.Length > 0) Then
                RFO.Command = CType(frame(0), Zensys.ZWave.CommandClasses.Types)
            End If

            ' The response tracker is reset for these keys before the frame is queued, so the
            ' reset always comes ahead of the send.
            Me.Response.Reset(Response_Frame_Keys)


            ZWaveAPIEnqueue(RFO, Priority)

            FUNC_ID_ZW_SEND_DATA_MULTI = Response_Frame_Keys

        Catch ex As Exception
            ' Once RFO exists, a failure marks it aborted and still returns the keys, which hold
            ' whatever was filled in before the exception.
            If RFO IsNot Nothing Then
                RFO.Error_Abort = True
                'v2.7.0.5
                FUNC_ID_ZW_SEND_DATA_MULTI = Response_Frame_Keys
            Else
                FUNC_ID_ZW_SEND_DATA_MULTI = Nothing
            End If
        End Try


    End Function

    ''' <summary>
    ''' Sends the controller's send-data-abort request. SendLock is held for the whole call,
    ''' including the 5-second sleep, so other work that takes SendLock (such as send ID generation)
    ''' waits that long. Exit Sub inside SyncLock still releases the lock.
    ''' </summary>
    Private Sub FUNC_ID_ZW_SEND_DATA_ABORT()

        'v2.6.7.3

        SyncLock SendLock

            Dim outString() As Byte

            'v2.8.0.14
            If InitCOM = False Or InitFull = False Then
                LogDebug("Not sending Z-Wave about since interface is currently down, status: " & PortInitStatus, Nothing, "")
                Exit Sub
            End If


            ReDim outString(2)
            ' The length byte is 3, the array's own length. The Transmit result is not acted on.
            outString(0) = outString.Length   '
            outString(1) = 0
            outString(2) = ZW_Controller_Enums.FUNC.SEND_DATA_ABORT '0x16
            If Transmit(outString, outString.Length) = False Then
            End If
            Threading.Thread.Sleep(5000)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the INI key from the controller's home ID and node number, so each controller on each
    ''' network keeps its own association entries.
    ''' </summary>
    Private Function AssKey() As String
        Return "Net_" & CTRL_HomeID & "_Node_" & CTRL_Node.ToString
    End Function

    Friend Sub SaveAssociations()

        Try

            ' Each table is serialized to bytes and hex-encoded so it fits in an INI string value.
            ' A table that is Nothing is skipped, which leaves any earlier INI value for it in
            ' place.
            If (AssociatedNodes IsNot Nothing) Then
                Dim bytes() As Byte = Nothing
                SerializeObject(AssociatedNodes, bytes)
                SaveINISetting("ControllerAssociations", AssKey(), EncodeHex(bytes))
            End If


            If (MCAssociatedNodesEndPoints IsNot Nothing) Then
                Dim bytes() As Byte = Nothing
                SerializeObject(MCAssociatedNodesEndPoints, bytes)
                SaveINISetting("ControllerMCAssociations", AssKey(), EncodeHex(bytes))

            End If

        Catch ex As Exception
            LogError("Exception in SaveAssociations, controller associations were not saved: " & ex.Message, Nothing, "")
        End Try

    End Sub

    Friend Sub RestoreAssociations()

        Try

            Dim data As String
            Dim bytes() As Byte

            ' An empty setting means nothing was saved, so the table is not touched. Each table
            ' has its own Try, so a bad entry for one table still lets the other restore; decode
            ' and deserialize errors are dropped silently.
            data = GetINISetting("ControllerAssociations", AssKey(), "")
            If data <> "" Then
                bytes = DecodeHex(data)
                Try
                    DeSerializeObject(bytes, AssociatedNodes)
                Catch ex As Exception
                End Try
            End If

            data = GetINISetting("ControllerMCAssociations", AssKey(), "")
            If data <> "" Then
                bytes = DecodeHex(data)
                Try
                    DeSerializeObject(bytes, MCAssociatedNodesEndPoints)

                Catch ex As Exception

                End Try
            End If


        Catch ex As Exception

        End Try

    End Sub

    Friend Sub ResetAssociations()
        Try

            ' If either table is Nothing, Clear throws and the Catch replaces both with new empty
            ' SortedLists. The result is two usable, empty tables either way.
            AssociatedNodes.Clear()
            MCAssociatedNodesEndPoints.Clear()

        Catch ex As Exception

            AssociatedNodes = New SortedList
            MCAssociatedNodesEndPoints = New SortedList

        End Try
    End Sub


    'v2.8.0.11
    Friend Sub RemoveAssociationNode(ByVal NodeID As Byte)
        'this function is supposed to remove previous
        'association information when a device is removed
        'from a group

        Try
            ' NodeID is looked up as a Byte key. Each removal has its own Try, so a failure on the
            ' first table still lets the second be cleaned and is only logged.
            If (AssociatedNodes.ContainsKey(NodeID) = True) Then
                Try
                    AssociatedNodes.Remove(NodeID)
                Catch ex As Exception
                    LogDebug("Exception in RemoveAssociationNode/AssociatedNodes for node " & NodeID.ToString & ":=" & ex.Message, Nothing, "")
                End Try
            End If
            If (MCAssociatedNodesEndPoints.ContainsKey(NodeID) = True) Then
                Try
                    MCAssociatedNodesEndPoints.Remove(NodeID)
                Catch ex As Exception
                    LogDebug("Exception in RemoveAssociationNode/MCAssociatedNodesEndPoints for node " & NodeID.ToString & ":=" & ex.Message, Nothing, "")
                End Try
            End If
        Catch ex As Exception
            LogDebug("Exception in RemoveAssociationNode for node " & NodeID.ToString & ":=" & ex.Message, Nothing, "")
        End Try

    End Sub


    ''' <summary>
    ''' Empties four queues, each in its own Try so a failure on one does not stop the rest. Command
    ''' entries are marked failed and completed, and queued response frames are flagged as aborted
    ''' and complete. The poll queue is simply replaced.
    ''' </summary>
    Friend Sub ClearZWQueues()
        'v2.8.0.7
        'stop any pending Z-Wave transmissions
        'so that all queues are empty and waiting

        Try
            If (zwCmdQ IsNot Nothing) Then
                Dim req As zwque_entry = Nothing
                'Remove all objects from the queue.
                While (zwCmdQ.Count > 0)
                    ' TryDequeue can return False if another consumer took the item between the
                    ' Count check and the dequeue. The loop just checks Count again.
                    If (zwCmdQ.TryDequeue(req) = False) Then
                        Continue While
                    End If

                    ' Setting completed with a False result lets anything waiting on this entry
                    ' stop waiting and see a failure.
                    req.Result = False
                    req.response_boolean = False
                    req.completed = True

                End While
            End If
        Catch ex As Exception

        End Try


        Try
            If (zwPollDeviceQ IsNot Nothing) Then
                ' Swapping in a new instance drops pending poll entries without marking them. Code
                ' still holding the old queue keeps its items.
                Me.zwPollDeviceQ = New Collections.Concurrent.ConcurrentQueue(Of zwque_entry)
            End If
        Catch ex As Exception

        End Try


        Try
            If (ZWaveAPIThread_Priority IsNot Nothing) Then

                Dim rfo As Response_Frame_Object
                While (ZWaveAPIThread_Priority.Count > 0)
                    ' Dequeue returns Object, hence the CType. Null entries are skipped.
                    rfo = CType(ZWaveAPIThread_Priority.Dequeue(), Response_Frame_Object)

                    If (rfo Is Nothing) Then
                        Continue While
                    End If

                    rfo.Error_Abort = True
                    rfo.Complete = True
                End While

            End If
        Catch ex As Exception

        End Try

        Try
            If (ZWaveAPIThread_Queue IsNot Nothing) Then

                Dim rfo As Response_Frame_Object
                While (ZWaveAPIThread_Queue.Count > 0)

                    rfo = CType(ZWaveAPIThread_Queue.Dequeue(), Response_Frame_Object)

                    If (rfo Is Nothing) Then
                        Continue While
                    End If

                    rfo.Error_Abort = True
                    rfo.Complete = True
                End While

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Formats bytes as upper-case two-digit hex joined by dashes, for example {0x01, 0xAB, 0x0C}
    ''' becomes "01-AB-0C". A null or empty array gives an empty string.
    ''' </summary>
    Friend Shared Function Debug_Frame(ByVal Frame As Byte()) As String

        If Frame Is Nothing Then Return ""
        If Frame.Length < 1 Then Return ""

        Try

            Dim msg As String = ""
            Dim idx As Integer
            For idx = 0 To Frame.Length - 1
                ' An empty msg only happens before the first byte is added, so this picks the
                ' first byte to go in without a leading dash.
                If msg.Trim = "" Then
                    msg = Frame(idx).ToString("x2").ToUpper
                Else
                    msg = msg & "-" & Frame(idx).ToString("x2").ToUpper
                End If
            Next

            Debug_Frame = msg

        Catch ex As Exception

            Debug_Frame = "ERROR"


        End Try

    End Function

    ''' <summary>
    ''' A home ID is invalid when missing or when its first four bytes are all zero.
    ''' </summary>
    Friend Function ValidHomeID() As Boolean

        If mvarCTRL_HomeID Is Nothing Then
            ValidHomeID = False
        ElseIf mvarCTRL_HomeID(0) = &H0 And _
        mvarCTRL_HomeID(1) = &H0 And _
        mvarCTRL_HomeID(2) = &H0 And _
        mvarCTRL_HomeID(3) = &H0 Then
            ValidHomeID = False
        Else
            ValidHomeID = True
        End If

    End Function

    ''' <summary>
    ''' This overload also requires exactly four bytes. An array of any other length is invalid.
    ''' </summary>
    Friend Function ValidHomeID(ByVal HomeID As Byte()) As Boolean

        If HomeID Is Nothing Then
            ValidHomeID = False
        ElseIf HomeID.Length <> 4 Then
            ValidHomeID = False
        ElseIf HomeID(0) = &H0 And _
        HomeID(1) = &H0 And _
        HomeID(2) = &H0 And _
        HomeID(3) = &H0 Then
            ValidHomeID = False
        Else
            ValidHomeID = True
        End If

    End Function


    ''' <summary>
    ''' Returns the backup file name. An invalid home ID gives "INVALID_" plus the current time as
    ''' yyyy-MM-dd_HH.mm.ss plus ".nodes". Otherwise the name is the friendly name (if any), an
    ''' underscore and the home ID, with ".zwave" when the library string contains 6.01 or 4.05 and
    ''' ".nodes" otherwise.
    ''' </summary>
    Friend Function Get_ZWave_Filename() As String
        'v2.8.0.14
        'v2.8.0.43
        Dim Ext As String = ""
        Dim FriendlyName As String = ""
        If ValidHomeID() = False Then
            'build a default filename
            Dim NewFileName As String = "INVALID_" & DateTime.Now.ToString("yyyy-MM-dd" & "_" & "HH.mm.ss") & ".nodes"
            Get_ZWave_Filename = NewFileName
            Exit Function
        End If

        If CTRL_ZWLibrary.Contains("6.01") = True Or CTRL_ZWLibrary.Contains("4.05") = True Then
            Ext = ".zwave"
        Else
            Ext = ".nodes"
        End If


        Try
            ' A failing or null friendly-name lookup is treated as no friendly name.
            FriendlyName = DM.GetFriendly(Me.CTRL_HomeID)
        Catch ex As Exception
            FriendlyName = ""
        End Try
        If FriendlyName Is Nothing Then FriendlyName = ""
        If String.IsNullOrEmpty(FriendlyName.Trim) Then
            Return CTRL_HomeID & Ext
        Else
            Dim NewFileName As String = FriendlyName & "_" & CTRL_HomeID & Ext
            ' Only the friendly-name form is stripped of characters the file system rejects. For
            ' example "Up/Down" becomes "UpDown_" followed by the home ID and extension.
            For Each C In IO.Path.GetInvalidFileNameChars()
                If NewFileName.Contains(C) Then NewFileName = NewFileName.Replace(C, "")
            Next
            Return NewFileName

        End If

    End Function

    ''' <summary>
    ''' Same naming rules as Get_ZWave_Filename, with the time as yyyy-MM-dd_HH.mm.ss inserted
    ''' before the extension so repeated backups get distinct names. The time uses dots rather than
    ''' colons.
    ''' </summary>
    Friend Function Get_ZWave_Filename_Append_Date() As String
        'v2.8.0.33

        Dim FriendlyName As String = ""
        Dim Ext As String = ""
        If ValidHomeID() = True Then

            If CTRL_ZWLibrary.Contains("6.01") = True Or CTRL_ZWLibrary.Contains("4.05") = True Then
                Ext = ".zwave"
            Else
                Ext = ".nodes"
            End If

            Try
                FriendlyName = DM.GetFriendly(Me.CTRL_HomeID)
            Catch ex As Exception
                FriendlyName = ""
            End Try

            If FriendlyName Is Nothing Then FriendlyName = ""
            If String.IsNullOrEmpty(FriendlyName.Trim) Then
                Return CTRL_HomeID & "_" & DateTime.Now.ToString("yyyy-MM-dd" & "_" & "HH.mm.ss") & Ext
            Else
                Dim NewFileName As String = FriendlyName & "_" & CTRL_HomeID & "_" & DateTime.Now.ToString("yyyy-MM-dd" & "_" & "HH.mm.ss") & Ext
                For Each C In System.IO.Path.GetInvalidFileNameChars()
                    If NewFileName.Contains(C) Then NewFileName = NewFileName.Replace(C, "")
                Next
                Return NewFileName
            End If
        Else
            'build a default filename
            Dim NewFileName As String = "INVALID_" & DateTime.Now.ToString("yyyy-MM-dd" & "_" & "HH.mm.ss") & ".nodes"
            Get_ZWave_Filename_Append_Date = NewFileName
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Writes two backups. The JSON backup always goes under the ".nodes" name, and the plain-text
    ''' node table goes under the ".zwave" name. It returns False and fills Res on failure.
    ''' </summary>
    Friend Function SaveNodeInfoToFile(ByVal fname As String, ByRef Res As ControllerFunction) As Boolean
        'v2.5.0.7


        'v3.0.8.3
        Dim Tstring As String
        Dim Node As Integer


        'v3.0.8.3
        Dim ProtocolVersion As String = Me.CTRL_ZWLibrary

        'try to derive the SDK version from the protocol version. we'll need this number to write the correct backup file version
        If ProtocolVersion.ToLower.Trim.StartsWith("z-wave ") Then ProtocolVersion = ProtocolVersion.Trim.Substring(6).Trim

        ' A library string such as "Z-Wave 6.01" is trimmed to "6.01" before the SDK version is
        ' derived. Substring(6) leaves the space, which the final Trim removes.
        Dim sdkVersion As String = GenerateSdkVersionFromProtocolVersion(ProtocolVersion)


        Dim jsonfilename As String = fname
        If jsonfilename.EndsWith(".zwave") Then jsonfilename = fname.Replace(".zwave", ".nodes")
        ' The JSON backup is written before the Res and fname checks below. A call that later
        ' returns False may still have produced the JSON file.
        CreateJsonBackupFile(jsonfilename, MyNetwork, Me.LocalRoot, Me.mvarCTRL_HomeID, Me.mvarCTRL_Node, sdkVersion)


        If fname.EndsWith(".nodes") Then fname = fname.Replace(".nodes", ".zwave")

        If Res Is Nothing Then Return False
        If fname Is Nothing Then Return False
        If String.IsNullOrEmpty(fname.Trim) Then Return False

        'v2.7.7.1
        fname = FixPath(fname)


        Dim FirmwareVersion As String = ""
        Dim calibrate As clsZWNetwork_V3dot0 = Nothing

        Try

            Try
                ' A failure to get the network object is handled the same as a missing one: it is
                ' logged, stored in Res, and the function returns False.
                calibrate = MyNetwork()
            Catch ex As Exception
                calibrate = Nothing
            End Try


            'v2.8.0.14
            If calibrate Is Nothing Then
                LogError(gFriendlyName & ": Could not save Z-Wave network information for HomeID " & HomeIDRawToString(Me.mvarCTRL_HomeID) & " as the main Home Network object was not found.", Nothing, "")
                Res.ErrorString = "Could not save Z-Wave network information for HomeID " & HomeIDRawToString(Me.mvarCTRL_HomeID) & " as the main Home Network object was not found."
                Res.Result = False
                Return False
            End If

            ' Each existing node from 1 to 232 adds one comma-separated line with its node number,
            ' capability, security, reserved, basic, generic and specific values. For example,
            ' node 5 with types 4, 16 and 1 ends its line with ",4,16,1".
            For Node = 1 To 232
                If LocalRoot(Node) Is Nothing Then
                ElseIf LocalRoot(Node).Exists Then

                    'VER V1.2.8
                    FirmwareVersion = FirmwareVersion & Node.ToString & "," & _
                        Me.LocalRoot(Node).Capability.ToString & "," & _
                        Me.LocalRoot(Node).Security.ToString & "," & _
                        Me.LocalRoot(Node).Reserved.ToString & "," & _
                        Convert.ToByte(Me.LocalRoot(Node).BasicType).ToString & "," & _
                        Convert.ToByte(Me.LocalRoot(Node).GenericType).ToString & "," & _
                        Convert.ToByte(Me.LocalRoot(Node).SpecificType).ToString & vbCrLf

                End If
            Next Node

            'v2.7.7.1
            Tstring = Hex(Me.mvarCTRL_HomeID(0))
            ' Hex gives one digit for bytes below 0x10, so a zero is prefixed, turning 0x0A into
            ' "0A". The first write does not append, which starts the file fresh. The four bytes
            ' then form one eight-character line, followed by the controller node line and the
            ' node lines.
            If Len(Tstring) = 1 Then Tstring = "0" & Tstring
            My.Computer.FileSystem.WriteAllText(fname, Tstring, False)
            Tstring = Hex(Me.mvarCTRL_HomeID(1))
            If Len(Tstring) = 1 Then Tstring = "0" & Tstring
            My.Computer.FileSystem.WriteAllText(fname, Tstring, True)
            Tstring = Hex(Me.mvarCTRL_HomeID(2))
            If Len(Tstring) = 1 Then Tstring = "0" & Tstring
            My.Computer.FileSystem.WriteAllText(fname, Tstring, True)
            Tstring = Hex(Me.mvarCTRL_HomeID(3))
            If Len(Tstring) = 1 Then Tstring = "0" & Tstring
            My.Computer.FileSystem.WriteAllText(fname, Tstring & vbCrLf, True)
            'v2.7.7.1
            My.Computer.FileSystem.WriteAllText(fname, Me.mvarCTRL_Node.ToString & vbCrLf, True)

            My.Computer.FileSystem.WriteAllText(fname, FirmwareVersion, True)


        Catch ex As Exception
            ' Node shows how far the loop got. If it reads 233, the loop finished and the failure
            ' happened while writing the file.
            LogError("Saving Z-Wave node information to file(" & Erl().ToString & ") index=" & Node.ToString & ": " & ex.Message, Nothing, "")
            Res.ErrorString = "Saving Z-Wave node information to file(" & Erl().ToString & ") index=" & Node.ToString & ": " & ex.Message
            Res.Result = False
            Return False
        End Try

        Return True

    End Function

    'v3.0.2.6
    Friend Function IsHomeSeerBrandedController() As Boolean
        'v2.8.0.33
        'this is timewasted on wording, 
        'but it has different hex numbers between a Generic and a HomeSeer branded controller

        If ((Me.CTRL_MFG = &H1E) And (Me.CTRL_MFG_ProdID = 2) And (Me.CTRL_MFG_ProdType = 5)) Or _
            ((Me.CTRL_MFG = 0) And (Me.CTRL_MFG_ProdID = 1) And (Me.CTRL_MFG_ProdType = 1)) Or _
            ((Me.CTRL_MFG = &H16) And (Me.CTRL_MFG_ProdID = 1) And (Me.CTRL_MFG_ProdType = 4)) Then
            Return True
        Else
            ' Outside the three listed manufacturer, product ID and product type combinations, any
            ' controller reporting serial API version 6 or 8 is also counted as a match.
            If ((Me.CTRL_SerialAPIVersion = 6) Or (Me.CTRL_SerialAPIVersion = 8)) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

End Class
End Namespace
