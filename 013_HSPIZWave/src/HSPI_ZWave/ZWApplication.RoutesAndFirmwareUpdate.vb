' Sends Z-Wave command-class frames to nodes through mvarAPI.MASTER_Send_Data and the
' per-interface APIs, and interprets the replies or incoming reports. It covers a door-lock
' logging count query, return-route assignment, protocol node-info requests, alarm set commands,
' single associations and the firmware-update metadata exchange. Most methods validate their
' input, send one frame and wait for a reply whose command-class and command bytes must match
' before they use any field. The firmware path has an order: request firmware metadata, then send
' an update request; the device then asks for fragments, which the report handler cuts from the
' firmware image cached on the device object, and it posts status reports whose fields are stored
' back on that same object.
Imports System.IO
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports HomeSeerAPI.Enums
Imports System.Web

Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave

Namespace HSPI_ZWave
Partial Friend Class ZWApplication

#Region "DOOR_LOCK_LOGGING Command Class Implementation"

    ''' <summary>
    ''' Returns the record count from the node's reply, or -1 on an invalid node, a send failure or
    ''' exception, or a reply that is missing, short, the literal "ERROR" or has the wrong header.
    ''' </summary>
    Friend Function DOOR_LOCK_LOGGING_DOOR_LOCK_LOGGING_RECORDS_SUPPORTED_GET(ByVal Node_ID As Byte, ByVal eWait As ZW_ConstantsEnums.eWaitOrNot, Optional ByVal Instance As Integer = -1) As Short

        ' -1 doubles as the error value, so callers cannot tell a failure from a valid count by
        ' type alone.
        If InvalidNode(Node_ID) Then Return -1

        ' The frame is two bytes: command class followed by the get command.
        Dim sData() As Byte = New Byte(1) {}
        Dim RetData() As Byte = Nothing

        sData(0) = 76
        sData(1) = 1

        Try

            ' The wait flag comes from eWait, and {2} is the reply command to wait for; RetData
            ' receives that reply.
            If Not mvarAPI.MASTER_Send_Data(Node_ID, Instance, sData, Util.IIf(eWait = ZW_ConstantsEnums.eWaitOrNot.Wait, True, False), Types.DOOR_LOCK_LOGGING, New Byte() {2}, RetData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then Return -1

        Catch ex As Exception
            Return -1
        End Try

        ' At least three bytes are needed, because the count is read from index 2.
        If RetData Is Nothing Then Return -1
        If RetData.Length < 3 Then Return -1

        ' The transport may return the five ASCII bytes "ERROR" instead of a frame, so that text
        ' is rejected before any header check.
        If RetData.Length = 5 And System.Text.Encoding.ASCII.GetString(RetData) = "ERROR" Then Return -1

        ' The reply must echo the class byte 76 with command 2; the third byte becomes the count,
        ' which is widened so 0-255 fits alongside -1.
        If RetData(0) = 76 And RetData(1) = 2 Then Return Convert.ToInt16(RetData(2))

        Return -1

    End Function

#End Region

    ''' <summary>
    ''' Routes are assigned for the root device, whether zd is the root or one of its children,
    ''' toward every associated destination, then toward the SUC/SIS when present, and finally
    ''' toward the controller if no association already pointed there. With Priority set, each
    ''' assignment is a direct call followed by a 150 ms pause; otherwise it is queued.
    ''' </summary>
    Friend Function DS_AssignRoutesForAllDestNodes(ByRef zd As clsZWaveDevice, ByVal Priority As Boolean) As ZW_ConstantsEnums.ARR_Returns

        Dim ReturnStatus As ZW_ConstantsEnums.ARR_Returns = ZW_ConstantsEnums.ARR_Returns.Successful
        Dim TargetZD As clsZWaveDevice
        Dim Node_List As List(Of Byte)
        Dim ControllerIsTarget As Boolean = False

        ' A missing device or missing network API ends the call with Invalid_Environment before
        ' any route work is done.
        If zd Is Nothing Then Return ZW_ConstantsEnums.ARR_Returns.Invalid_Environment

        Dim api2 As clsZWNetwork_V3dot0 = Nothing

        If zd.API(api2) Is Nothing Then Return ZW_ConstantsEnums.ARR_Returns.Invalid_Environment

        TargetZD = Nothing

        ' Only a parent device holds the associations and routes, so a child is replaced by its
        ' parent.
        If zd.PARENT Then
            TargetZD = zd
        Else
            TargetZD = zd.GetParent
        End If

        If TargetZD Is Nothing Then Return ZW_ConstantsEnums.ARR_Returns.Invalid_Environment

        Try

            ' make sure that the incoming parameter is not an Enhanced or Portable Controller

            Try

                ' BasicType 1 or 2 marks a controller, and these get no routes. If reading
                ' BasicType throws, the exception is logged and the method carries on.
                If TargetZD.ZWRoot.BasicType = 2 Or TargetZD.ZWRoot.BasicType = 1 Then

                    LogDebug("AddRoutesForAllDestNodes is exiting as the source node " & DeviceName(zd) & " is a Controller")
                    Return ZW_ConstantsEnums.ARR_Returns.Controller_No_Function

                End If

            Catch ex As Exception
                LogDebug("ERROR in AddRoutesForAllDestNodes for node " & DeviceName(zd) & ": " & ex.Message)
                ' probably a Controller, which won't have a BasicType.
            End Try

            Try

                ' BasicType 3 returns ARR_Not_Applicable, and any exception from this check is
                ' ignored.
                If TargetZD.ZWRoot.BasicType = 3 Then

                    Return ZW_ConstantsEnums.ARR_Returns.ARR_Not_Applicable

                End If

            Catch ex As Exception

            End Try

            ' get all associated destination nodes
            Node_List = GetAllNodesForAllGroups(TargetZD)

            ' When no association groups give any destination, nothing is assigned and
            ' ARR_Not_Done is returned.
            If Node_List Is Nothing OrElse Node_List.Count < 1 Then
                LogDebug("AddRoutesForAllDestNodes for node " & DeviceName(zd) & " cannot complete - no node list available.")
                Return ZW_ConstantsEnums.ARR_Returns.ARR_Not_Done
            End If

            ' Each destination is checked against the controller interface so the controller route
            ' at the end is not added twice.
            For Each DestNodeID As Byte In Node_List

                If mvarAPI.gZWave.IsControllerInterface(DestNodeID) Then
                    ControllerIsTarget = True
                End If

                If Priority Then

                    LogInfo("Assigning return route from node " & DestNodeID.ToString & " to " & DeviceName(zd))

                    ' In the direct path a failed assignment aborts every remaining destination,
                    ' including the SIS and controller routes.
                    If Not TargetZD.API.Friend_FUNC_ID_ZW_AssignReturnRoute(TargetZD.Node_ID, DestNodeID, True) Then
                        Return ZW_ConstantsEnums.ARR_Returns.ARR_Error
                    End If

                    ' The 150 ms pause spaces out consecutive direct route commands to the
                    ' controller.
                    Util.DoWait(150)

                Else

                    ' When queuing fails the method returns ReturnStatus, which is still
                    ' Successful at this point, and the remaining steps are skipped.
                    If Not TargetZD.API.App.AssignReturnRoutes_Queued(TargetZD, DestNodeID) Then
                        Return ReturnStatus
                    End If

                End If

            Next

            ' is there a SUC in the network?  If so, set it up to communicate with this node

            If mvarAPI.gZWave.MyNetwork.SISNodeID > 0 Then
                ' The SUC route is only attempted when a SIS node ID is known and the controller
                ' reports support for ZW_ASSIGN_SUC_RETURN_ROUTE.
                If mvarAPI.ControllerSupports.Supports(FUNC.ZW_ASSIGN_SUC_RETURN_ROUTE) Then
                    If Priority Then

                        LogInfo("Assigning SIS return route for " & DeviceName(TargetZD))

                        ' The result of the direct SUC assignment is ignored, so a failure here
                        ' does not change the returned status.
                        If Not TargetZD.API.Friend_FUNC_ID_ZW_AssignSUCReturnRoute(TargetZD.Node_ID, True) Then ' not necessarily error, may not have SUC
                        End If

                        Util.DoWait(150)

                    Else

                        If Not TargetZD.API.App.AssignSUCReturnRoutes_Queued(TargetZD) Then
                            Return ReturnStatus
                        End If

                    End If

                End If
            End If

            ' is the CTRL node in the Node List?  If not, add it in
            If Not ControllerIsTarget Then

                ' This runs only when no association destination was the controller, so the device
                ' can still reach CTRL_Node.
                If Priority Then

                    LogInfo("Assigning return route from " & DeviceName(TargetZD) & " to HomeSeer.")

                    ' Here the destination is the API's own controller node instead of an
                    ' associated node.
                    If Not TargetZD.API.Friend_FUNC_ID_ZW_AssignReturnRoute(TargetZD.Node_ID, TargetZD.API.CTRL_Node, True) Then
                        Return ZW_ConstantsEnums.ARR_Returns.ARR_Error
                    End If

                    Util.DoWait(150)

                Else

                    ' This queued form matches the per-destination queue call, with CTRL_Node as
                    ' the target.
                    If Not TargetZD.API.App.AssignReturnRoutes_Queued(TargetZD, TargetZD.API.CTRL_Node) Then
                        Return ReturnStatus
                    End If

                End If

            End If

            ' Reaching here means every direct assignment succeeded or every queue call was
            ' accepted.
            Return ReturnStatus

        Catch ex As Exception
            LogError("Adding return routes for all destination nodes of a device: " & ex.Message)
            LogDebug("Z-Wave Error Adding return routes for all destination nodes of a device: " & ex.Message)
        End Try

        ' Only reached after an exception inside the main Try, which is logged at both error and
        ' debug level.
        Return ZW_ConstantsEnums.ARR_Returns.Unknown

    End Function

    ''' <summary>
    ''' Asks the controller for a node information frame on this node; the result is False when no
    ''' interface is available, otherwise whatever the request call returns.
    ''' </summary>
    Friend Function DS_Get_Protocol_NodeInfo(ByVal nodeid As Integer) As Boolean

        LogDebug("Get_Protocol_NodeInfo, nodeid: " & nodeid.ToString)

        If mvarAPI Is Nothing Then
            LogDebug("HomeSeer cannot handle a Z-Wave command (Get Protocol Node Info) because the requested Z-Wave interface is not operational.")
            LogError("HomeSeer cannot handle a Z-Wave command (Get Protocol Node Info) because the requested Z-Wave interface is not operational.")
            Return False
        End If

        ' The two flags are passed as-is to the request call on the active interface.
        Return mvarAPI.Public_FUNC_ID_ZW_REQUEST_NODE_INFO(nodeid, False, True)

    End Function

    ''' <summary>
    ''' Sends the alarm set frame to the listed nodes and returns 1 for a null or empty list, -1
    ''' when an interface is missing or any unicast fails, and 0 otherwise. Every node also gets its
    ''' own unicast, whether or not a broadcast or multicast was sent first.
    ''' </summary>
    Friend Function DS_Send_Alarm_Report(ByVal NodeList() As Byte, ByVal Enabled As Boolean, Optional ByVal Broadcast As Boolean = False) As Integer

        If NodeList Is Nothing Then Return 1
        If NodeList.Length < 1 Then Return 1

        Dim command() As Byte = New Byte(3) {}
        Dim RetData() As Byte = Nothing

        Dim node As Byte
        Dim api As ZWaveAPI = Nothing
        Dim targets() As ZW_ConstantsEnums.ZWAPINodes
        Dim Message_failed_nodes As String
        Dim rslt As Boolean = False

        ' The frame is class byte, ALARM_SET command, a fixed 1, then 255 for enabled or 0 for
        ' disabled.
        command(0) = 113
        command(1) = 5      'ALARM_SET
        command(2) = 1
        command(3) = Util.IIf(Enabled, 255, 0)

        ' set the IgnoreHAIL flag for this node so we won't include it in the neighbor list during health checks or other events
        For Each node In NodeList
            ' IgnoreHAIL is set per listed node only when enabling, and a failure for one node is
            ' swallowed so the rest are still marked.
            If Enabled Then
                Try
                    mvarAPI.gZWave.IgnoreHAIL(node) = True
                Catch ex As Exception
                End Try
            End If
        Next
        ' Disabling clears IgnoreHAIL for node IDs 1 through 233, not just the listed ones.
        If Not Enabled Then
            For nodeNum As Integer = 1 To 233
                mvarAPI.gZWave.IgnoreHAIL(nodeNum) = False
            Next
        End If

        api = Nothing
        RetData = Nothing

        ' Broadcast groups the nodes by the interface that owns them and sends one frame to node
        ' 255 on each interface with at least one matched node; rslt only records the outcome of
        ' the last such send.
        If Broadcast Then

            ' this code only executes when all nodes are assigned to SIS

            targets = mvarAPI.gZWave.MatchNodesToZWAPI(NodeList)

            If targets IsNot Nothing Then

                If targets.Length > 0 Then
                    For [Interface] As Integer = 0 To targets.Length - 1
                        If targets([Interface]).ZWAPI IsNot Nothing Then
                            If targets([Interface]).colNodes.Count > 0 Then
                                ' No reply is awaited (False, no expected command), so rslt
                                ' reflects transmission only.
                                rslt = targets([Interface]).ZWAPI.MASTER_Send_Data(255, -1, command, False, CType(0, Types), Nothing, RetData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                            End If
                        End If
                    Next

                End If

            End If

            ' The log counts every listed node, even those left unmatched to an interface.
            LogDebug("Broadcast ALARM_SET sent to " & NodeList.Count.ToString & " nodes, transmission " & Util.IIf(rslt, "was completed successfully.", "failed.").ToString)

        Else

            ' p-to-p vs p-to-group

            If NodeList.Length > 1 Then

                ' Multicast is only used for two or more nodes, with one multicast per interface
                ' covering that interface's matched nodes.
                targets = mvarAPI.gZWave.MatchNodesToZWAPI(NodeList)

                If targets IsNot Nothing Then

                    If targets.Length > 0 Then
                        For [Interface] As Integer = 0 To targets.Length - 1
                            If targets([Interface]).ZWAPI IsNot Nothing Then
                                If targets([Interface]).colNodes.Count > 0 Then
                                    ' The node count is cast to a byte, which assumes an
                                    ' interface's matched nodes fit in 0-255.
                                    targets([Interface]).ZWAPI.MASTER_Send_Multicast(CByte(targets([Interface]).colNodes.Count), targets([Interface]).colNodes.ToArray, command, ZW_ControllerConst.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE, True)
                                End If
                            End If
                        Next

                    End If

                End If
            End If
        End If

        Message_failed_nodes = ""
        Dim iError As Integer = 0
        Dim iError2 As Integer = 0

        ' Every node gets its own unicast as well, and those results decide the return value.
        For Each node In NodeList

            api = Nothing
            Try
                api = mvarAPI.gZWave.GetInterfaceZWAPI(node)
            Catch ex As Exception
                api = Nothing
            End Try

            If api Is Nothing Then
                LogDebug("HomeSeer cannot handle a Z-Wave command (SEND NOTIFICATION REPORT) because the requested Z-Wave interface is not operational.")
                LogError("HomeSeer cannot handle a Z-Wave command (SEND NOTIFICATION REPORT) because the requested Z-Wave interface is not operational.")
                Return -1
            End If

            ' Each failed send lowers iError by one and appends the node ID to a comma-separated
            ' list, so the log names every failed node.
            If api.MASTER_Send_Data(node, -1, command, False, CType(0, Types), Nothing, RetData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then
                iError = iError - 1
                If Message_failed_nodes.Trim = "" Then
                    Message_failed_nodes = node.ToString
                Else
                    Message_failed_nodes = Message_failed_nodes & ", " & node.ToString
                End If
            End If

        Next

        ' Failures are logged once; the return value is -1 whether or not Enabled is set.
        If iError < 0 Then
            LogError("Failed sending Z-Wave command to some nodes of a multi-node Notification command.  Failed to send to: " & Message_failed_nodes)
            If Enabled = False Then
                Return -1
            End If
        End If

        If iError < 0 Then
            Return -1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns an error string for invalid node IDs or an unknown source; otherwise it hands the
    ''' result from ASSOCIATION_ASSOCIATION_SET straight to the caller.
    ''' </summary>
    Friend Function DS_Set_Association_Add_SingleNode(ByVal source_id As Byte, ByVal dest_id As Class_NoObfuscation.AssNodeEnd, ByVal group As Byte, Optional ByVal Priority As Boolean = False) As String

        If InvalidNode(source_id) Then Return "ERROR - Invalid source node id " & source_id.ToString
        ' Only the destination's Node field is validated, while the message prints the whole
        ' destination value.
        If InvalidNode(dest_id.Node) Then Return "ERROR - Invalid destination node id " & dest_id.ToString

        Dim zd As clsZWaveDevice = Nothing

        Try
            zd = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(source_id)
        Catch ex As Exception
            zd = Nothing
        End Try

        ' A lookup failure and a source that is not found both give the same "does not support
        ' Associations" text.
        If zd Is Nothing Then Return "ERROR - node " & source_id.ToString & " does not support Associations."

        ' The association is set on the root device of the source, and Priority passes through
        ' unchanged.
        Return ASSOCIATION_ASSOCIATION_SET(zd, dest_id, group, Priority)

    End Function

#Region "Firmware_Update"

    ''' <summary>
    ''' Returns the raw metadata report (class, command 2, then at least four data bytes) or the
    ''' ASCII bytes "ERROR"; it never returns Nothing, so callers must check for that text.
    ''' </summary>
    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_GET(ByRef zd As clsZWaveDevice) As Byte()

        'Cmd Class: 	FIRMWARE_UPDATE_MD
        'V1 Commands:	0x01 FIRMWARE_UPDATE_MD_GET (CC 122)
        'V1 Reports:	0x02 FIRMWARE_UPDATE_MD_REPORT (CC 122)

        Dim dataout() As Byte = Nothing
        ' Built once and returned by every failure path below.
        Dim errret() As Byte = System.Text.Encoding.ASCII.GetBytes("ERROR")
        Dim RetData() As Byte

        If zd Is Nothing Then Return errret
        If zd.ZWData Is Nothing Then Return errret
        ' Nodes that do not list FIRMWARE_UPDATE_MD in their root class list are rejected before
        ' anything is sent.
        If Not zd.ZWRoot.CheckClass(Types.FIRMWARE_UPDATE_MD) Then Return errret

        ' RetData holds the outgoing get frame here, and the reply arrives in dataout.
        RetData = FrameGenerator.Zw_FirmwareMdGetFrame()

        ' Sent with wait enabled, expecting reply command 2 of the same class.
        If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, RetData, True, Types.FIRMWARE_UPDATE_MD, New Byte() {2}, dataout, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then Return errret

        If dataout Is Nothing Then Return errret
        ' At least six bytes are required, otherwise "ERROR" is returned even for a well-formed
        ' header.
        If dataout.Length < 6 Then Return errret
        If dataout(0) <> Types.FIRMWARE_UPDATE_MD Then Return errret
        If dataout(1) <> 2 Then Return errret

        Return dataout

    End Function

    ''' <summary>
    ''' Sends the update request built from three 2-byte fields and returns the status byte from the
    ''' device's reply, or BAD_ERROR on bad input, a missing class, a send failure or a malformed
    ''' reply.
    ''' </summary>
    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_REQUEST_GET(ByRef zd As clsZWaveDevice, ByVal MFGID() As Byte, ByVal FirmwareID() As Byte, ByVal Checksum() As Byte) As ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS

        'Cmd Class: 	FIRMWARE_UPDATE_MD
        'V1 Commands:	0x03 FIRMWARE_UPDATE_MD_REQUEST_GET (CC 122)
        'V1 Reports:	0x04 FIRMWARE_UPDATE_MD_REQUEST_REPORT (CC 122)

        Dim dataout() As Byte = New Byte(7) {}
        Dim RetData() As Byte = Nothing

        If zd Is Nothing Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If zd.ZWData Is Nothing Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If Not zd.ZWRoot.CheckClass(Types.FIRMWARE_UPDATE_MD) Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR

        dataout(0) = Types.FIRMWARE_UPDATE_MD
        dataout(1) = 3
        If MFGID Is Nothing Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        ' Each field must be exactly two bytes; anything else fails without sending.
        If MFGID.Length <> 2 Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If FirmwareID Is Nothing Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If FirmwareID.Length <> 2 Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If Checksum Is Nothing Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If Checksum.Length <> 2 Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR

        ' The manufacturer ID is copied in array order, while the firmware ID and checksum are
        ' copied in reverse order.
        dataout(2) = MFGID(0)
        dataout(3) = MFGID(1)
        ' Example: FirmwareID = {&H34, &H12} goes out as &H12, &H34, so these two arrays are
        ' expected least-significant byte first.
        dataout(4) = FirmwareID(1)
        dataout(5) = FirmwareID(0)
        dataout(6) = Checksum(1)
        dataout(7) = Checksum(0)

        ' Waits for reply command 4 of the same class.
        If Not mvarAPI.MASTER_Send_Data(zd.Node_ID, -1, dataout, True, Types.FIRMWARE_UPDATE_MD, New Byte() {4}, RetData, False, ZW_ConstantsEnums.ZWSecureTrans.Undefined, ZW_ConstantsEnums.ZWCRC16Trans.Undefined, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR

        If RetData Is Nothing Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If RetData.Length < 3 Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If RetData(0) <> Types.FIRMWARE_UPDATE_MD Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR
        If RetData(1) <> 4 Then Return ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.BAD_ERROR

        ' The third byte is cast straight to the status enum, so a value not defined in the enum
        ' passes through unchanged.
        Return CType(RetData(2), ZW_ConstantsEnums.FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS)

    End Function

    ''' <summary>
    ''' Handles an incoming status report: it stores the status byte and the wait time on the root
    ''' device of the sending node and returns False when the frame or the device is not valid.
    ''' </summary>
    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_STATUS_REPORT(ByVal NodeID As Byte, ByVal Payload() As Byte) As Boolean

        'Report: 0x07 (payload size: 6) - UploadStatus, WaitTimeMSB, WaitTimeLSB

        If Payload Is Nothing Then Return False
        ' Five bytes are enough here: class, command, status and the two wait-time bytes.
        If Payload.Length < 5 Then Return False
        If Payload(0) <> 122 Then Return False
        If Payload(1) <> 7 Then Return False

        Dim zd As clsZWaveDevice = Nothing
        Dim WaitTime As Integer

        Try
            zd = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
        Catch ex As Exception
            zd = Nothing
        End Try

        If zd Is Nothing Then Return False

        ' The raw status byte is stored without being mapped to any enum.
        zd.Firmware_Completion_Status = Payload(2)
        WaitTime = Payload(3)
        Try
            ' Wait time is read big-endian: Payload(3)=&H01 and Payload(4)=&H2C give 300.
            WaitTime <<= 8
            WaitTime = WaitTime Or Payload(4)
            ' It is capped at 60 seconds, so the 300 above is stored as 60.
            If WaitTime > 60 Then WaitTime = 60
            zd.Firmware_Update_Wait_Time_Secs = WaitTime
        Catch ex As Exception

        End Try

        Return True

    End Function


    ''' <summary>
    ''' Lets the fragment-request handler be called with a single Object array; the items must be in
    ''' the order node ID, payload, receive flags.
    ''' </summary>
    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_MD_REPORT_HELPER(ByVal parms() As Object) As Boolean

        ' Each element is converted implicitly to its target type, so a wrong type or missing
        ' element throws here.
        Dim NodeID As Byte = parms(0)
        Dim Payload() As Byte = parms(1)
        Dim ReceiveFlags As ReceiveFlags = parms(2)

        Return FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_MD_REPORT(NodeID, Payload, ReceiveFlags)

    End Function

    ''' <summary>
    ''' Answers a device's request for firmware fragments by sending NumberOfReports consecutive
    ''' fragments starting at the requested report number, each carrying a CRC-16, and returns True
    ''' only when every requested fragment was sent.
    ''' </summary>
    Friend Function FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_MD_REPORT(ByVal NodeID As Byte, ByVal Payload() As Byte, ByRef ReceiveFlags As ReceiveFlags) As Boolean

        ' Receive by the target device.  Signifies a request to send a piece of data
        '   NodeID is the node OTA firmware should be sent to.
        'Report: 0x06 (payload size: 7) – : NumberOfReports, ReportNumber1, ReportNumber2, Data1 – NUMBER_OF_REPORTS

        If Payload Is Nothing Then Return False
        ' The request frame is class 122 with command 5, and reply frames use command 6.
        If Payload.Length < 5 Then Return False  ' must have payload numreports reportnum1 and 2, and 0 data bytes
        If Payload(0) <> 122 Then Return False
        If Payload(1) <> 5 Then Return False

        Dim crc16 As ZW_ConstantsEnums.ZWCRC16Trans = ZW_ConstantsEnums.ZWCRC16Trans.Undefined
        Dim secure As ZW_ConstantsEnums.ZWSecureTrans = ZW_ConstantsEnums.ZWSecureTrans.Undefined

        ' Reply frames use the same security and CRC-16 transport that the request arrived with;
        ' without flags both stay Undefined.
        If ReceiveFlags IsNot Nothing Then        'receiveflags may not always be available - legacy calls from older code
            If ReceiveFlags.IsCRC16 Then crc16 = ZW_ConstantsEnums.ZWCRC16Trans.CRC16
            If ReceiveFlags.IsSecurity Then secure = ZW_ConstantsEnums.ZWSecureTrans.Secure
        End If

        Dim zd As clsZWaveDevice = Nothing
        Dim NumberOfReports As Byte
        Dim ReportNumberMSB As Byte
        Dim ReportNumberLSB As Byte
        Dim MaxFragSize As Integer
        Dim Mess() As Byte
        Dim bRet As Boolean
        Dim ReportNum As UInt16 = 0
        Dim CheckSumData() As Byte = Nothing
        Dim ByteOffset As Integer = 0
        Dim CacheKey As String = ""
        Dim HashKey As String = ""
        Dim BytesThisFrag As Integer
        Dim CRC16Data() As Byte

        Try
            zd = mvarAPI.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
        Catch ex As Exception
            zd = Nothing
        End Try

        If zd Is Nothing Then Return False

        ' The fragment size comes from the device object, and each frame reserves 4 header bytes
        ' plus 2 CRC bytes around it.
        MaxFragSize = zd.Firmware_Max_Frag_Size
        ' New Byte(n) has n+1 elements, so MaxFragSize+5 gives MaxFragSize+6 bytes: header, data
        ' and CRC.
        Mess = New Byte(MaxFragSize + 5) {}
        bRet = True

        ReportNum = 0

        CheckSumData = Nothing
        ByteOffset = 0
        CacheKey = ""
        HashKey = ""

        ' The CRC input is the header plus the data, MaxFragSize+4 bytes, with the CRC bytes
        ' excluded.
        CRC16Data = New Byte(MaxFragSize + 3) {}


        Try

            ' An abort flag on the device ends the transfer at the next request, and is checked
            ' again before each fragment.
            If zd.Firmware_Abort Then
                LogWarning("Received a request for a firmware record to be sent to " & DeviceName(zd) & " but the firmware upload has been ABORTED.")
                Return False
            End If

            ' make sure the Firmware_Update has been populated for this device.  It is reset to "nothing" when a new file is created
            ' and remains populated between selections of files on that same node

            If zd.FIRMWARE_UPDATE Is Nothing OrElse zd.FIRMWARE_UPDATE.Length <= 1000 Then

                ' The image is reloaded from the path stored in the INI file under the key
                ' HomeID_NodeID whenever the cached copy is missing or 1000 bytes or smaller.
                CacheKey = zd.ZWRoot.HomeID & "_" & NodeID.ToString
                HashKey = GetINISetting("Firmware_Update", CacheKey, "").Trim

                If HashKey Is Nothing Then HashKey = ""

                ' A missing INI entry or a missing file ends the request with False.
                If String.IsNullOrEmpty(HashKey.Trim) Then Return False
                If Not File.Exists(Util.FixPath(HashKey)) Then Return False

                Try
                    zd.FIRMWARE_UPDATE = My.Computer.FileSystem.ReadAllBytes(Util.FixPath(HashKey))
                Catch ex As Exception
                    zd.FIRMWARE_UPDATE = Nothing
                End Try

                ' Images of 1000 bytes or less are rejected even after a successful read.
                If zd.FIRMWARE_UPDATE Is Nothing OrElse zd.FIRMWARE_UPDATE.Length <= 1000 Then
                    Return False   ' exits if file is not really a "real" Z-Wave file
                End If

            End If

            ' Bytes 2-4 are the count and the 15-bit starting report number.
            NumberOfReports = Payload(2)
            ReportNumberMSB = Payload(3)
            ReportNumberLSB = Payload(4)

            ' Exit Function here returns the Boolean default, False.
            If NumberOfReports < 1 Then
                LogError("Error, FIRMWARE_UPDATE_MD_GET received that is requesting 0 reports.  Can not continue, too confused.")
                Exit Function
            End If

            'report number is a UINT16 number, not a fragment letter.
            ' this request is asking for multiple reports - byNumberOfReports=1 is a request for 1 report.

            Try

                ' The class version is read from the cache, and if it is 1 or lower the node is
                ' queried and the cache is updated; exceptions in this lookup are swallowed.
                If zd.API.MyNetwork.CCVersion(zd.Node_ID, Types.FIRMWARE_UPDATE_MD) > 1 Then
                    bRet = True
                Else
                    Try
                        ' Queries the node for its FIRMWARE_UPDATE_MD class version.
                        Dim EndPointResponseVersion As Byte = VERSION_VERSION_COMMAND_CLASS_GET(NodeID, Types.FIRMWARE_UPDATE_MD, False)
                        If EndPointResponseVersion > 1 Then
                            bRet = True
                        End If
                        ' Caching the answer means later fragment requests skip this query.
                        zd.API.MyNetwork.CCVersion(zd.Node_ID, Types.FIRMWARE_UPDATE_MD) = EndPointResponseVersion
                    Catch ex As Exception
                    End Try
                End If

            Catch ex2 As Exception

            End Try

            ' The top bit is masked off: MSB &H81 with LSB &H05 gives (&H01 << 8) Or 5 = 261.
            ReportNum = CUShort((CInt(ReportNumberMSB) And &H7F) << 8)
            ReportNum = ReportNum Or ReportNumberLSB

            ' Report numbers start at 1, so 0 is rejected.
            If ReportNum < 1 Then
                Return False
            End If

            ' The bounds are set once, so incrementing ReportNum inside the loop moves through the
            ' same range as x.
            For x As Integer = ReportNum To ReportNum + (NumberOfReports - 1)

                If zd.Firmware_Abort Then
                    LogWarning("Received a request for a firmware record to be sent to " & DeviceName(zd) & " but the firmware upload has been ABORTED.")
                    Return False
                End If

                ' Report 1 starts at byte 0; with MaxFragSize 40, report 261 starts at 10400.
                ByteOffset = ((ReportNum - 1) * MaxFragSize)

                ' A start offset past the end of the image stops the whole request with False.
                If ByteOffset > (zd.FIRMWARE_UPDATE.Length - 1) Then
                    Return False
                End If

                BytesThisFrag = MaxFragSize
                ' The byte offset is published as progress before the fragment is sent.
                zd.Firmware_Byte_Count = ByteOffset

                ' When this fragment reaches or passes the end of the image, only the remaining
                ' bytes are sent and the frame is shrunk to fit them.
                If (ByteOffset + MaxFragSize) >= zd.FIRMWARE_UPDATE.Length Then
                    'this is the last fragment
                    BytesThisFrag = zd.FIRMWARE_UPDATE.Length - ByteOffset
                    ' Example: a 10410-byte image with MaxFragSize 40 gives report 261 ten data
                    ' bytes and a 16-byte frame.
                    Mess = New Byte(BytesThisFrag + 5) {}

                    ' set the most significant bit to one to indicate the last report.
                    ReportNum = CUShort(ReportNum Or &H8000)
                End If

                ' construct the packet
                Mess(0) = &H7A   ' command class (122)
                Mess(1) = &H6 ' command (06 is report - has reportnum1, reportnum2, reportdata bytes
                ' Bytes 2 and 3 carry the report number big-endian, including the last-report bit
                ' when it is set.
                Mess(2) = Convert.ToByte((ReportNum And 65280) >> 8)
                Mess(3) = Convert.ToByte(ReportNum And &HFF)

                ' copy from the appropriate segment of the firmware file to the message payload
                If BytesThisFrag <> MaxFragSize Then CRC16Data = New Byte(BytesThisFrag + 3) {}
                Try
                    ' CRC16Data was shrunk above for a short last fragment so that the CRC covers
                    ' only header plus data. This copy fills bytes 4 onward with the fragment.
                    System.Array.Copy(zd.FIRMWARE_UPDATE, ByteOffset, Mess, 4, BytesThisFrag)
                Catch ex As Exception
                    LogError("Exception copying firmware data for firmware update to node " & NodeID.ToString & ", Report=" & ReportNum.ToString & ", O=" & ByteOffset.ToString & ", S=" & BytesThisFrag.ToString & ", L=" & zd.FIRMWARE_UPDATE.Length.ToString & " Ex=" & ex.Message)
                    Return False
                End Try

                If bRet = True Then
                    Dim CRC As Short = 0

                    Try
                        ' The CRC input is the first BytesThisFrag+4 bytes of the frame.
                        System.Array.Copy(Mess, 0, CRC16Data, 0, BytesThisFrag + 4)
                    Catch ex As Exception
                        LogError("Exception copying firmware output for CRC calculation for node " & NodeID.ToString & ", Out=" & Mess.Length.ToString & ", S=" & (BytesThisFrag + 4).ToString & ", L=" & CRC16Data.Length.ToString & " Ex=" & ex.Message)
                        Return False
                    End Try

                    ' The 16-bit CRC is stored in the last two frame bytes, MSB first.
                    CRC = Zensys.Utils.Util.CalcCrc16(New List(Of Byte)(CRC16Data))
                    Dim MSB As Byte = (CRC And &HFF00) >> 8
                    Mess(Mess.Length - 2) = MSB
                    MSB = (CRC And &HFF)
                    Mess(Mess.Length - 1) = MSB
                End If

                ' Fragments are sent without waiting for a reply; a failed send ends the request,
                ' leaving the remaining fragments unsent.
                If mvarAPI.MASTER_Send_Data(NodeID, -1, Mess, False, Types.FIRMWARE_UPDATE_MD, Nothing, CheckSumData, False, secure, crc16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False) = False Then
                    'bad push
                    Return False
                Else
                    'good push
                    Try
                        ' Records the last report number sent, including the last-report bit when
                        ' it is set.
                        zd.Firmware_Record_Sent = ReportNum
                    Catch ex As Exception

                    End Try

                End If

                ' Advances to the next fragment; the offset and the last-report check are
                ' recomputed from the new number.
                ReportNum += 1

            Next

            ' True means every fragment in the requested range was sent.
            Return True

        Catch ex As Exception
            ' Exceptions are logged with the current report number and turned into False.
            LogError("Exception sending firmware report #" & ReportNum.ToString & " for node " & NodeID.ToString & ", Ex=" & ex.Message)
            Return False
        End Try

    End Function

#End Region

End Class

End Namespace
