' Builds Z-Wave association and barrier operator command frames, sends them through
' mvarAPI.MASTER_Send_Data and interprets the replies. The association methods resolve a device to
' its parent device, check its supported command classes there, and then pick a plain association
' frame or a multi-channel one. In a multi-channel frame, node-only entries come first and
' node/endpoint pairs follow a zero marker byte. Both association get methods parse the report the
' same way, and the device-based one also writes the parsed list into the parent's cached group
' and saves the device. The barrier methods reduce any target value to 0 or 255 and either send it
' at once or queue the frame on the device's wake-up queue.
#Region "Imports"

Imports Zensys.ZWave
Imports System.IO.Ports
Imports System.Text
Imports Scheduler
Imports System.Threading
Imports HomeSeerAPI
Imports System.Security.Cryptography
Imports System.Linq
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports HSPI_ZWave.Class_NoObfuscation

Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports System.Security
Imports System.Net.Sockets
Imports Microsoft.VisualBasic.CallType

#End Region

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

#Region "API"

#End Region

#Region "Association"

    ''' <summary>
    ''' Sends a multi-channel association removal (class byte 142, command 4) to the parent device.
    ''' Result always receives a message for the caller, and True means the frame was sent. Entries
    ''' whose Node is 0 are dropped, and an empty list or group 0 produces a frame with no node
    ''' list, which the messages below report as removing all associations.
    ''' </summary>
    Friend Function MULTI_CHANNEL_ASSOCIATION_ASSOCIATION_REMOVE(ByRef zdFrom As clsZWaveDevice, ByVal group As Byte, ByVal RemoveNodes As AssNodeEnd(), ByRef Result As String) As Boolean
        If zdFrom Is Nothing Then
            Result = "Error, device to remove associations from is NOTHING"
            Return False
        End If
        If zdFrom.ZWData Is Nothing Then
            Result = "Error, device to remove associations from has DATA that is NOTHING"
            Return False
        End If
        ' A device that is not itself a parent is replaced by its parent. The class check and the
        ' send both use the parent's node id, so a child device's removal goes out on its root
        ' node.
        Dim zdParent As clsZWaveDevice = Nothing
        If zdFrom.PARENT Then
            zdParent = zdFrom
        Else
            zdParent = zdFrom.GetParent()
        End If
        If zdParent Is Nothing Then
            Result = "Error, could not find the parent device for the device to remove associations from."
            Return False
        End If
        If Not zdParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
            Result = "Node " & Util.DeviceName(zdParent) & " does not support Multi-Channel Association."
            Return False
        End If

        Dim bteFrame() As Byte
        Dim bteReturn() As Byte = Nothing
        Dim lstRemove As New List(Of AssNodeEnd)
        Dim sNodes As String = ""
        Dim iEndpoints As Integer = 0
        Try
            ' Builds the text list for the result message and counts the entries that carry an
            ' endpoint. For example, [5, 7 endpoint 2, 9] gives sNodes "5, 7(2), 9", iEndpoints 1
            ' and three entries in lstRemove.
            If RemoveNodes IsNot Nothing AndAlso RemoveNodes.Length > 0 Then
                For Each AN As AssNodeEnd In RemoveNodes
                    If AN.Node > 0 Then
                        If lstRemove.Count = 0 Then
                            If AN.Endpoint > 0 Then
                                iEndpoints += 1
                                sNodes = AN.Node.ToString & "(" & AN.Endpoint.ToString & ")"
                            Else
                                sNodes = AN.Node.ToString
                            End If
                        Else
                            If AN.Endpoint > 0 Then
                                iEndpoints += 1
                                sNodes = sNodes & ", " & AN.Node.ToString & "(" & AN.Endpoint.ToString & ")"
                            Else
                                sNodes = sNodes & ", " & AN.Node.ToString
                            End If
                        End If
                        lstRemove.Add(AN)
                    End If
                Next
            End If

            Dim iPos As Integer
            Dim iNodeCount As Integer
            Dim iEPBytes As Integer
            ' With no usable nodes, or with group 0, the frame is only class, command and group.
            ' Any nodes that were passed are then ignored.
            If lstRemove.Count = 0 Or group = 0 Then
                bteFrame = New Byte(2) {}
                bteFrame(0) = 142
                bteFrame(1) = 4
                bteFrame(2) = group
            Else
                ' Endpoint entries take two bytes each, plus one shared marker byte. For the
                ' example above, iNodeCount = 2 and iEPBytes = 3, so the upper bound is 2 + 3 + 2
                ' = 7, which makes 8 bytes: 142, 4, 1, 5, 9, 0, 7, 2.
                If iEndpoints > 0 Then
                    iNodeCount = lstRemove.Count - iEndpoints
                    iEPBytes = (iEndpoints * 2) + 1
                    bteFrame = New Byte(iNodeCount + iEPBytes + 2) {}
                Else
                    bteFrame = New Byte(lstRemove.Count + 2) {}
                End If
                bteFrame(0) = 142
                bteFrame(1) = 4
                bteFrame(2) = group
                iPos = 3
                ' Plain node ids must all come before the zero marker. The loop below writes the
                ' node/endpoint pairs only after that marker.
                For Each AN As AssNodeEnd In lstRemove
                    If AN.Endpoint = 0 Then
                        bteFrame(iPos) = AN.Node
                        iPos += 1
                    End If
                Next
                If iEndpoints > 0 Then
                    bteFrame(iPos) = 0
                    iPos += 1
                    For Each AN As AssNodeEnd In lstRemove
                        If AN.Endpoint > 0 Then
                            bteFrame(iPos) = AN.Node
                            iPos += 1
                            ' Masking with 127 keeps bit 7 clear, so the endpoint byte is a single
                            ' endpoint number. The report parser in this class reads a set bit 7
                            ' as an endpoint bit mask instead.
                            bteFrame(iPos) = CByte(AN.Endpoint And 127)
                            iPos += 1
                        End If
                    Next
                End If
            End If

            ' Unlike the get methods, no reply is awaited here: the wait flag is False and no
            ' expected reply bytes are given. Success therefore only means the send itself
            ' succeeded.
            If Not mvarAPI.MASTER_Send_Data(zdParent.Node_ID, -1, bteFrame, False, 0, Nothing, bteReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
                Result = "Removing Association failed"
                Return False
            End If

            ' Group 0 is checked first, so it is reported as removing every association from the
            ' device even when nodes were listed.
            If lstRemove.Count = 0 Or group = 0 Then
                If group = 0 Then
                    Result = "All associations have been removed from " & Util.DeviceName(zdFrom)
                    Util.LogInfo(Result, Nothing, "")
                    Return True
                End If
                Result = "All associations have been removed from group " & group.ToString & " on " & Util.DeviceName(zdFrom)
                Util.LogInfo(Result, Nothing, "")
                Return True
            End If
            Result = "Associations " & sNodes & " have been removed from group " & group.ToString & " on " & Util.DeviceName(zdFrom)
            Util.LogInfo(Result, Nothing, "")
            Return True

        Catch exAbort As ThreadAbortException
            Result = "Aborted"
            Return False
        Catch ex As Exception
            Result = "Removing Association failed" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one destination, optionally with an endpoint, to a group on zd. It returns a status
    ''' string, which starts with "ERROR" on validation or send failure and is "Association set
    ''' successfully" otherwise.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATION_SET(ByRef zd As clsZWaveDevice, ByVal dest_id As AssNodeEnd, ByVal group As Byte, Optional ByVal Priority As Boolean = False) As String
        Dim bteFrame() As Byte
        Dim sReturn As String = ""
        Dim sResult As String = ""
        Dim bteReturn() As Byte = Nothing
        Dim zdParent As clsZWaveDevice = Nothing
        Dim bMultiChannel As Boolean = False
        Try
            If zd Is Nothing Then
                Return "ERROR - Invalid source node provided to add association command."
            End If
            If ZWave_Utils.InvalidNode(dest_id.Node) Then
                Return "ERROR - Invalid destination node id " & dest_id.ToString
            End If
            If zd.PARENT Then
                zdParent = zd
            Else
                zdParent = zd.GetParent()
            End If
            If zdParent Is Nothing Then
                Return "ERROR - Could not find parent device for " & Util.DeviceName(zd)
            End If
            ' The parent must support either the plain or the multi-channel association class.
            ' Without an endpoint, the plain frame is used even when multi-channel is available.
            If Not (zdParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Or zdParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION)) Then
                Return "ERROR - node " & zd.Node_ID.ToString & " (" & Util.DeviceName(zd.dvRef) & ") does not support Associations."
            End If
            ' An endpoint can only be carried by a multi-channel frame. Both supported branches
            ' give the same result, and a device with only plain association support is rejected
            ' here.
            If dest_id.Endpoint > 0 Then
                If zdParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) AndAlso zdParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) Then
                    bMultiChannel = True
                ElseIf zdParent.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_ASSOCIATION_V2) Then
                    bMultiChannel = True
                Else
                    Return "ERROR - node " & zd.Node_ID.ToString & " (" & Util.DeviceName(zd.dvRef) & ") does not support Multi_Channel_Associations and an Endpoint was specified."
                End If
            End If

            If mvarAPI Is Nothing Then
                Util.LogError("HomeSeer cannot handle a Z-Wave command (SET ASSOCIATION) because the requested Z-Wave interface is not operational.", Nothing, "")
                Return "ERROR - HomeSeer cannot handle a Z-Wave command (SET ASSOCIATION) because the requested Z-Wave interface is not operational."
            End If

            ' Multi-channel set frame: class 142, command 1, group, zero marker, then the single
            ' node/endpoint pair. The endpoint is masked to 7 bits, as in the removal frame.
            If bMultiChannel Then
                bteFrame = New Byte() {142, 1, group, 0, dest_id.Node, CByte(127 And dest_id.Endpoint)}
            Else
                bteFrame = Zensys.ZWave.FrameGenerator.Zw_AssociationSetFrame(group, New Byte() {dest_id.Node})
            End If

            Try
                ' The frame goes to zd's own node id, while the class checks above were made on
                ' the parent.
                If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, bteFrame, False, 0, Nothing, bteReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
                    Return "ERROR - Association failed. Device may not support associations or could not be contacted."
                End If
            Catch ex As Exception
                Return "ERROR - Association failed. " & ex.Message
            End Try

            Util.LogDebug("SET ASSOCIATION FROM " & zd.Node_ID.ToString & " TO " & dest_id.Node.ToString & "/" & dest_id.Endpoint.ToString & " FOR GROUP " & group.ToString, Nothing, "")

            Try
                ' A reply buffer whose bytes decode to the text "ERROR" counts as failure. A
                ' missing reply still counts as success, and any decoding exception is ignored.
                If bteReturn Is Nothing Then
                    sResult = ""
                Else
                    sResult = Encoding.Default.GetString(bteReturn)
                End If
                If sResult Is Nothing Then sResult = ""
                If sResult = "ERROR" Then
                    Return "ERROR - Association failed. Device may not support associations or could not be contacted."
                End If
            Catch ex As Exception
            End Try

            If zd IsNot Nothing Then
                ' Fixed pauses before the return route step: 2.5 seconds when the root's
                ' manufacturer id is 64, and 1 second more for a device
                ' clsZwave.IsCooperSceneController accepts.
                If zd.ZWRoot.Manufacturer_ID = 64 Then Util.DoWait(2500)
                If clsZwave.IsCooperSceneController(zdParent) Then Util.DoWait(1000)
            End If

            Try
                ' Failures here are swallowed, so the association is still reported as set.
                mvarAPI.DS_Set_Reset_Return_Route(zdParent, Priority)
            Catch ex As Exception
            End Try

            Return "Association set successfully"

        Catch exAbort As ThreadAbortException
        Catch ex As Exception
            sReturn = "Association failed. " & ex.Message
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Reads one association group from a node given by id, with no parent lookup and no caching.
    ''' The returned GAR always has GroupID set, and Success is True only when a matching report was
    ''' parsed.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATIONS_GET_Node(ByVal NodeID As Byte, ByVal group As Byte, ByVal MultiChannel As Boolean) As ZW_ConstantsEnums.Get_Associations_Return
        Dim bteFrame() As Byte
        Dim bteReturn() As Byte = Nothing
        Dim sResult As String = ""
        Dim GAR As ZW_ConstantsEnums.Get_Associations_Return
        GAR = New ZW_ConstantsEnums.Get_Associations_Return
        Dim bCommandClass As Byte
        ' The byte in bCommandClass is passed to the send as the expected reply class, together
        ' with the reply prefix {3, group}. The multi-channel get uses class 142 and command 2.
        If MultiChannel Then
            bteFrame = New Byte(2) {}
            bteFrame(0) = 142
            bteFrame(1) = 2
            bteFrame(2) = group
            bCommandClass = 142
        Else
            bteFrame = Zensys.ZWave.FrameGenerator.Zw_AssociationGetFrame(group)
            bCommandClass = 133
        End If
        GAR.GroupID = group
        GAR.Success = False
        ' These checks run after the frame is built. Any failure returns GAR with Success False
        ' and no NodeList.
        If ZWave_Utils.InvalidNode(NodeID) Then Return GAR
        If mvarAPI Is Nothing Then Return GAR
        If mvarAPI.LocalRoot(NodeID) Is Nothing Then Return GAR
        If Not mvarAPI.LocalRoot(NodeID).Exists Then Return GAR

        Dim lstNodes As List(Of AssNodeEnd)
        Dim bMarker As Boolean
        Dim AN As AssNodeEnd
        Dim iIndex As Integer
        Try
            Dim bOK As Boolean = True
            ' The wait flag is True, so bteReturn should hold the matching report. A reply that
            ' decodes to the text "ERROR", or a failed send, ends with failure.
            bOK = mvarAPI.MASTER_Send_Data(NodeID, -1, bteFrame, True, CType(bCommandClass, Zensys.ZWave.CommandClasses.Types), New Byte() {3, group}, bteReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
            If Not bOK Or bteReturn Is Nothing Then
                sResult = "ERROR"
            Else
                sResult = Encoding.Default.GetString(bteReturn)
            End If
            If sResult = "ERROR" Then Return GAR
        Catch ex As Exception
            bteReturn = Nothing
        End Try

        If bteReturn Is Nothing Then Return GAR
        ' Report layout: [class, 3, group, max nodes, reports to follow, node ids...]. The node
        ' list starts at index 5. The report buffer ends with one pad byte, which is no node.
        If bteReturn.Length < 5 Then Return GAR
        ' The reply must be a report (command 3) for the group that was asked for. A report for
        ' another group is rejected instead of being parsed.
        If Not (bteReturn(1) = 3) Then Return GAR
        If Not (bteReturn(2) = group) Then Return GAR

        lstNodes = New List(Of AssNodeEnd)
        GAR.MaxNodes = bteReturn(3)
        ' A group with a maximum of zero members counts as a failed read, not as an empty group.
        If GAR.MaxNodes = 0 Then
            GAR.NodeList = Nothing
            GAR.Success = False
            Return GAR
        End If

        bMarker = False
        iIndex = 5
        ' The loop stops one short of the end, so the trailing pad byte is never read as a node.
        ' Before the marker each byte is one node id, and after it the index moves two bytes per
        ' node/endpoint pair.
        Do While iIndex < bteReturn.Length - 1
            Dim ANEP As AssNodeEnd
            ' The zero marker is only recognised in multi-channel mode. Stepping back one and then
            ' forward two moves the index just one byte, onto the first node of the first pair.
            If MultiChannel AndAlso bteReturn(iIndex) = 0 Then
                bMarker = True
                iIndex -= 1
            Else
                AN = New AssNodeEnd
                Try
                    AN.Node = bteReturn(iIndex)
                Catch ex As Exception
                    AN.Node = 0
                End Try
                If bMarker Then
                    Try
                        ' With bit 7 clear, the low 7 bits are a single endpoint. With bit 7 set,
                        ' bits 0 to 6 mark endpoints 1 to 7, so node 7 with byte 133 (bits 0 and
                        ' 2) adds 7/1 and 7/3. An index past the end of the buffer is caught, and
                        ' that pair is skipped.
                        If (bteReturn(iIndex + 1) And 128) = 0 Then
                            AN.Endpoint = CByte(bteReturn(iIndex + 1) And 127)
                            lstNodes.Add(AN)
                        Else
                            For bit As Byte = 0 To 6
                                If (bteReturn(iIndex + 1) And CInt(2 ^ bit)) <> 0 Then
                                    ANEP = New AssNodeEnd
                                    ANEP.Node = AN.Node
                                    ANEP.Endpoint = CByte(bit + 1)
                                    lstNodes.Add(ANEP)
                                End If
                            Next
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    lstNodes.Add(AN)
                End If
            End If
            iIndex = iIndex + Util.IIf(bMarker, 2, 1)
        Loop

        GAR.NodeList = lstNodes.ToArray
        GAR.Success = True
        Return GAR
    End Function

    ''' <summary>
    ''' Works like the node-id version but starts from a device. It resolves the parent, reads the
    ''' group from zdx's own node id, and stores the result on the parent.
    ''' </summary>
    Friend Function ASSOCIATION_ASSOCIATIONS_GET(ByRef zdx As clsZWaveDevice, ByVal group As Byte, ByVal MultiChannel As Boolean) As ZW_ConstantsEnums.Get_Associations_Return
        Dim GAR As ZW_ConstantsEnums.Get_Associations_Return
        GAR = New ZW_ConstantsEnums.Get_Associations_Return
        GAR.Success = False
        If zdx Is Nothing Then Return GAR
        If ZWave_Utils.InvalidNode(zdx.Node_ID) Then Return GAR

        Dim zdParent As clsZWaveDevice = Nothing
        If zdx.PARENT Then
            zdParent = zdx
        Else
            zdParent = zdx.GetParent()
        End If
        If zdParent Is Nothing OrElse zdParent.ZWData Is Nothing Then Return GAR

        Dim bteFrame() As Byte
        Dim bteReturn() As Byte = Nothing
        Dim sResult As String = ""
        ' For a parent with manufacturer id 271, group 3 is always read with the plain association
        ' frame, whatever the caller asked for.
        If zdParent.ZWRoot.Manufacturer_ID = 271 AndAlso group = 3 Then MultiChannel = False
        Dim bCommandClass As Byte
        If MultiChannel Then
            bteFrame = New Byte(2) {}
            bteFrame(0) = 142
            bteFrame(1) = 2
            bteFrame(2) = group
            bCommandClass = 142
        Else
            bteFrame = Zensys.ZWave.FrameGenerator.Zw_AssociationGetFrame(group)
            bCommandClass = 133
        End If
        GAR.GroupID = group
        GAR.Success = False
        If mvarAPI Is Nothing Then Return GAR
        ' LocalRoot is looked up by zdx's node id, which is also where the get is sent, not by the
        ' parent's id.
        If mvarAPI.LocalRoot(zdx.Node_ID) Is Nothing Then Return GAR
        If Not mvarAPI.LocalRoot(zdx.Node_ID).Exists Then Return GAR

        Dim lstNodes As List(Of AssNodeEnd)
        Dim bMarker As Boolean
        Dim AN As AssNodeEnd
        Dim iIndex As Integer
        Try
            Dim bOK As Boolean = True
            bOK = mvarAPI.MASTER_Send_Data(zdx.Node_ID, -1, bteFrame, True, CType(bCommandClass, Zensys.ZWave.CommandClasses.Types), New Byte() {3, group}, bteReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
            If Not bOK Or bteReturn Is Nothing Then
                sResult = "ERROR"
            Else
                sResult = Encoding.Default.GetString(bteReturn)
            End If
            If sResult = "ERROR" Then Return GAR
        Catch ex As Exception
            bteReturn = Nothing
        End Try

        If bteReturn Is Nothing Then Return GAR
        If bteReturn.Length < 5 Then Return GAR
        If Not (bteReturn(1) = 3) Then Return GAR
        If Not (bteReturn(2) = group) Then Return GAR

        lstNodes = New List(Of AssNodeEnd)
        GAR.MaxNodes = bteReturn(3)
        If GAR.MaxNodes = 0 Then
            GAR.NodeList = Nothing
            GAR.Success = False
            Return GAR
        End If

        bMarker = False
        iIndex = 5
        Do While iIndex < bteReturn.Length - 1
            Dim ANEP As AssNodeEnd
            If MultiChannel AndAlso bteReturn(iIndex) = 0 Then
                bMarker = True
                iIndex -= 1
            Else
                AN = New AssNodeEnd
                Try
                    AN.Node = bteReturn(iIndex)
                Catch ex As Exception
                    AN.Node = 0
                End Try
                If bMarker Then
                    Try
                        If (bteReturn(iIndex + 1) And 128) = 0 Then
                            AN.Endpoint = CByte(bteReturn(iIndex + 1) And 127)
                            lstNodes.Add(AN)
                        Else
                            For bit As Byte = 0 To 6
                                If (bteReturn(iIndex + 1) And CInt(2 ^ bit)) <> 0 Then
                                    ANEP = New AssNodeEnd
                                    ANEP.Node = AN.Node
                                    ANEP.Endpoint = CByte(bit + 1)
                                    lstNodes.Add(ANEP)
                                End If
                            Next
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    lstNodes.Add(AN)
                End If
            End If
            iIndex = iIndex + Util.IIf(bMarker, 2, 1)
        Loop

        ' The parsed list replaces the parent's cached entry for this group only if that entry
        ' already exists. The device is saved to the database in either case, and any error here
        ' is ignored, so the caller still gets Success True.
        If zdParent IsNot Nothing Then
            Try
                Dim AssDetail As clsAssInformationV3.clsAssDetailMultiV2 = Nothing
                AssDetail = zdParent.ZWRoot.Associations(group)
                If AssDetail IsNot Nothing Then
                    AssDetail.ClearAssNodes()
                    AssDetail.Associations = lstNodes
                    zdParent.ZWRoot.Associations(group) = AssDetail
                End If
                Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zdParent, zdParent.dvRef)
            Catch ex As Exception
            End Try
        End If

        GAR.NodeList = lstNodes.ToArray
        GAR.Success = True
        Return GAR
    End Function

#End Region

#Region "Barrier Operator"

    ''' <summary>
    ''' Sends a barrier operator set (class byte 102, command 1) at once to the device's command
    ''' class instance. It returns True only if the send succeeded, and a send failure or exception
    ''' is logged.
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SET(ByVal Node As clsZWaveDevice, ByVal Target_Value As Byte) As Boolean
        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(Node.Node_ID) Then Return False

        Dim bteFrame(2) As Byte
        Dim bteReturn() As Byte = Nothing
        Try
            bteFrame(0) = 102
            bteFrame(1) = 1
            ' Target 0 stays 0, 1 to 49 becomes 0 and 50 or more becomes 255. For example, 30 is
            ' sent as 0 and 75 as 255.
            If Target_Value > 0 And Target_Value < 50 Then Target_Value = 0
            If Target_Value > 49 Then Target_Value = 255
            bteFrame(2) = Target_Value
            If Not mvarAPI.MASTER_Send_Data(Node.Node_ID, Node.ZWData.CommandClass_Instance, bteFrame, False, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR, Nothing, bteReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
                Util.LogWarning("Error setting BARRIER for " & Util.DeviceName(Node) & ", Send failed.", Nothing, "")
                Return False
            End If
            Return True
        Catch ex As Exception
            Util.LogError("Exception sending BARRIER SET command for " & Util.DeviceName(Node) & ":=" & ex.Message, Nothing, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same set frame as BARRIER_OPERATOR_BARRIER_OPERATOR_SET but does not send it. It
    ''' adds the frame to the root's wake-up queue as a generic send item, and True means it was
    ''' queued.
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_SET_WakeUp(ByVal Node As clsZWaveDevice, ByVal Target_Value As Byte) As Boolean
        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(Node.Node_ID) Then Return False

        Dim bteFrame(2) As Byte
        Dim bteReturn() As Byte = Nothing
        Dim WQI As clsWakeUp_Queue_Item
        Try
            bteFrame(0) = 102
            bteFrame(1) = 1
            If Target_Value > 0 And Target_Value < 50 Then Target_Value = 0
            If Target_Value > 49 Then Target_Value = 255
            bteFrame(2) = Target_Value
            ' The wake-up queue is created on first use. Items added here stay in it until other
            ' code drains the queue.
            If Node.ZWRoot.WakeUp_CQ Is Nothing Then Node.ZWRoot.WakeUp_CQ = New System.Collections.Queue
            WQI = New clsWakeUp_Queue_Item
            WQI.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.GENERIC_SEND_BYTES
            WQI.send_bytes = bteFrame
            Node.ZWRoot.WakeUp_CQ.Enqueue(WQI)
            ' The log calls value 0 "Close" and any other value "Open", which after the mapping
            ' above can only be 255.
            Util.LogInfo(Node.API(Nothing).gFriendlyName & ": Barrier Command " & Util.IIf(Target_Value = 0, "Close", "Open") & " has been added to the Wake-Up queue for " & Util.DeviceName(Node), Nothing, "")
            Return True
        Catch ex As Exception
            Util.LogError("Exception sending BARRIER SET Wake-Up command for " & Util.DeviceName(Node) & ":=" & ex.Message, Nothing, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requests the barrier state (command 2), and bteReturn is passed by reference to receive the
    ''' report. On an exception, bteReturn is set to Nothing.
    ''' </summary>
    Friend Function BARRIER_OPERATOR_BARRIER_OPERATOR_GET(ByVal Node As clsZWaveDevice, ByRef bteReturn() As Byte, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot) As Boolean
        If Node Is Nothing Then Return False
        If Node.ZWData Is Nothing Then Return False
        If ZWave_Utils.InvalidNode(Node.Node_ID) Then Return False

        Dim bteFrame(1) As Byte
        Try
            bteFrame(0) = 102
            bteFrame(1) = 2
            ' The wait flag follows eWait, and the expected reply is command 3 of the barrier
            ' operator class.
            If Not mvarAPI.MASTER_Send_Data(Node.Node_ID, Node.ZWData.CommandClass_Instance, bteFrame, Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_BARRIER_OPERATOR, New Byte() {3}, bteReturn, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then
                Return False
            End If
            ' Without waiting, True means only that the request was sent, and bteReturn is not
            ' inspected.
            If eWait = ZW_ConstantsEnums.eWaitOrNot.DoNotWait Then Return True
            If bteReturn.Length = 5 AndAlso Encoding.Default.GetString(bteReturn) = "ERROR" Then Return False
            If bteReturn Is Nothing Then Return False
            If bteReturn.Length < 3 Then Return False
            ' Success needs a reply of at least three bytes that starts with the barrier class
            ' byte and command 3. The caller reads the state from bteReturn.
            If bteReturn(0) = 102 And bteReturn(1) = 3 Then Return True
            Return False
        Catch ex As Exception
            Util.LogError("Exception sending or processing BARRIER_GET for " & Util.DeviceName(Node) & ":=" & ex.Message, Nothing, "")
            bteReturn = Nothing
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
