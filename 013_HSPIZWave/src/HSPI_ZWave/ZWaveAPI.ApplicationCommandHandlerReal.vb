' Decodes one incoming Z-Wave application command frame and routes it to the code that acts on it.
' The frame layout it reads is: source node at frame(4), data length at frame(5), command class at
' frame(6), command at frame(7), and parameters from frame(8) on. The method builds a ReportData,
' updates the node's last-communication time and logs the frame. It then branches on the command
' class to App handlers, gZWave.NodeChangeEvent, thread-pool workers or its own transport-service
' reassembly, which calls the method again once a datagram is complete. Duplicate-detection fields
' and TransPortSessions persist between calls. A CCUse-driven stage at the end decides whether a
' frame that was not exited early also goes to NodeChangeEvent and the report queue.
Imports HomeSeerAPI
Imports HSPI_ZWave.Globals
Imports System.Threading
Imports System.Web
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
Partial Friend Class ZWaveAPI

    ''' <summary>
    ''' Each Exit Sub in this method ends all processing of the frame. It skips any later logging,
    ''' the LastComm update if it comes before it, and the CCUse stage that starts at the
    ''' "IsNodeChangeEvent Or IsReportQ" test. Callers get no result back; the effects are the
    ''' handler calls and the queued work.
    ''' </summary>
    Private Sub ApplicationCommandHandler_Real(ByVal frame() As Byte, ByVal ReceiveFlags As ReceiveFlags)

        ' Taken from frame(5) inside the Try; it is declared here so the error log in the Catch
        ' can report it.
        Dim data_len As Integer
        Dim gMyClass As Zensys.ZWave.CommandClasses.Types
        ' Fetched once and reused for LastComm and for the HomeID in every debug line. The log
        ' lines read zwNetwork.HomeID without a null check, and a failure there lands in the outer
        ' Catch.
        Dim zwNetwork As clsZWNetwork_V3dot0 = Me.MyNetwork()

        ' While a node restore runs, the frame is dropped before anything is recorded, including
        ' LastComm.
        If NodeRestoreInProgress Then
            Exit Sub
        End If

        ' When inCGI is set, the frame is dropped in the same way, before any decoding.
        If inCGI Then Exit Sub

        If Globals.MyHSPI IsNot Nothing Then
            If Globals.MyHSPI.ControllerPage IsNot Nothing Then
                ' Frames are discarded while the controller page is in either optimize-network
                ' manage mode. Device reports arriving during that mode are lost rather than
                ' deferred.
                If Globals.MyHSPI.ControllerPage.MyManageModeInProgress = True AndAlso (Globals.MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.cc_Optimize_Network Or Globals.MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.cc_Optimize_Network_Full) Then
                    Exit Sub
                End If
            End If
        End If

        ' This read sits outside every Try, so a frame shorter than five bytes raises to the
        ' caller instead of being logged here.
        Dim rnode As Byte = frame(4)

        Try

            ' Any byte value converts to the enum. Values with no matching Case fall to Case Else,
            ' or skip the class switch entirely when CCUse does not list them.
            gMyClass = CType(frame(6), Zensys.ZWave.CommandClasses.Types)

            ' rdata is filled only when data_len is positive. It is later handed to the report
            ' queue by the SECURITY case or by the CCUse stage.
            Dim rdata As New ReportData(ReceiveFlags)

            Try

                If Globals.MyHSPI IsNot Nothing Then
                    If Globals.MyHSPI.FirmwareUpdateInProgress = True Then
                        If Not gMyClass = Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE_MD_V5 And Not gMyClass = Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE_MD_V5 And gMyClass = Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE_MD_V5 Then
                            Exit Sub
                        End If
                    End If
                End If


                ''BinaryDataReport: 2012-05-30 22:17:34,408: da,9; 44,3; 40,3; 25,42; 
                ''Generated an error: Index and length must refer to a location within the string.
                ''Parameter name: length
                ''Uses: Formatting.bindata = Split(mvarCommand.Substring(3), ";")
                ''ApplicationCommandHandler GENERIC time: Sat 02:39:46 Central Daylight Time
                ''BinaryDataReport: 2012-05-31 02:39:46,556: f,3; 42,3; 33,42; 39,42; 00,42; 00,42; 

                data_len = frame(5)

                ' A zero length leaves rdata empty and also skips the duplicate check below, so
                ' such frames are never suppressed as repeats.
                If data_len > 0 Then
                    rdata.ReportNode = rnode
                    rdata.ReportFunction = frame(6)
                    ' ReDim takes an upper bound, so the buffer holds data_len + 1 bytes. For
                    ' data_len = 3, ReportBuffer has 4 elements: frame(6..8) are copied and the
                    ' last stays 0.
                    ReDim rdata.ReportBuffer(data_len)
                    For i As Integer = 0 To data_len - 1
                        ' ReportBuffer starts at the command class byte, not at the command.
                        rdata.ReportBuffer(i) = frame(6 + i)
                    Next

                    Try
                        rdata.InterfaceNode = Me.CTRL_Node

                        ' A frame is treated as a repeat when it has the same node, command class
                        ' and buffer length as the previous frame but arrived through a different
                        ' interface node. Contents are not compared. Clearing rdReportNode means
                        ' only the first repeat is dropped. For example, node 5 class &H25 length
                        ' 4 via interface 1 is accepted; the same via interface 2 is dropped; a
                        ' third copy via interface 3 no longer matches and is accepted.
                        If rdata.ReportNode = rdReportNode And rdata.ReportFunction = rdReportFunction And rdata.ReportBuffer.Length = rdReportBuffLen And rdata.InterfaceNode <> rdInterfaceNode Then
                            rdReportNode = 0
                            Exit Sub
                        End If
                        ' Record this frame as the reference for the repeat check on the next
                        ' call. These fields are shared across calls and interfaces.
                        rdInterfaceNode = rdata.InterfaceNode
                        rdReportNode = rdata.ReportNode
                        rdReportFunction = rdata.ReportFunction
                        rdReportBuffLen = rdata.ReportBuffer.Length

                    Catch ex As Exception
                    End Try

                    Select Case gMyClass
                        Case Zensys.ZWave.CommandClasses.Types.SECURITY
                    End Select
                End If

            Catch ex As Exception
                ' A failure while preparing the buffer is logged, but the frame still goes on to
                ' LastComm, logging and dispatch.
                Util.LogError("In ApplicationCommandHandler preparing buffer: data_len: " & data_len.ToString & " Frame len: " & frame.Length.ToString & ex.Message, Nothing, "")


            End Try

            Try
                ' Only node IDs accepted by ZWave_Utils.ValidNode get a LastComm timestamp. Any
                ' exception here is swallowed so dispatch continues.
                If ZWave_Utils.ValidNode(rnode) Then
                    If zwNetwork IsNot Nothing Then zwNetwork.LastComm(rnode) = DateTime.Now
                End If
            Catch ex As Exception
            End Try

            ' payload spans frame(6) to the end of the frame, whatever data_len says. A 12-byte
            ' frame gives a 6-byte payload holding frame(6..11), with the command class at
            ' payload(0) and the command at payload(1).
            Dim payload(frame.Length - 7) As Byte
            Try
                ' A failed copy is ignored; payload then keeps zeros where bytes were not copied.
                Array.Copy(frame, 6, payload, 0, frame.Length - 6)
            Catch ex As Exception
            End Try

            ' If formatting the payload throws, the same line is logged without the payload.
            If gDebugLog Then
                Try
                    Util.LogDebug(gFriendlyName & ": Network: " & zwNetwork.HomeID & ": " & "ApplicationCommandHandler from node " & rnode.ToString & " HANDLING: " & gMyClass.ToString & ", Payload=" & ZWaveAPI.Debug_Frame(payload), Nothing, "")
                Catch
                    Util.LogDebug(gFriendlyName & ": Network: " & zwNetwork.HomeID & ": " & "ApplicationCommandHandler from node " & rnode.ToString & " HANDLING: " & gMyClass.ToString & " (no PL)", Nothing, "")
                End Try
            End If

            ' This log reads frame(7), so with device debugging on, a frame of fewer than eight
            ' bytes raises into the outer Catch and is not dispatched at all.
            If Globals.gDeviceDebug Then
                Util.LogInfo("ApplicationCommandHandler from Network: " & zwNetwork.HomeID & " Node: " & rnode.ToString & " HANDLING: " & gMyClass.ToString & " Frame(7)=" & frame(7).ToString, Nothing, "#008000")
                Util.LogInfo("Frame: " & ZWaveAPI.Debug_Frame(payload), Nothing, "")

            End If

            ' Only classes CCUse marks as controlled or supported enter the class switch. Every
            ' other class goes straight to the CCUse stage below.
            If Globals.CCUse.IsControlled(gMyClass) OrElse Globals.CCUse.IsSupported(gMyClass) Then

                Select Case gMyClass

                    ' Commands are chosen by frame(7): 1 set, 2 and 5 reply handlers, 4 remove;
                    ' other values do nothing here. No branch exits, so the frame also reaches the
                    ' CCUse stage afterwards.
                    Case Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_ASSOCIATION_V3  ''Real
                        If frame(7) = 4 Then
                            App.MULTICHANNEL_ASSOCIATION_REMOVE(frame, rnode)
                        ElseIf frame(7) = 5 Then
                            App.MULTI_CHANNEL_ASSOCIATION_REPORT(rnode, ReceiveFlags)
                        ElseIf frame(7) = 2 Then
                            App.MULTI_CHANNEL_ASSOCIATION_GET_REPORT(rnode, ReceiveFlags)
                        ElseIf frame(7) = 1 Then
                            App.MULTI_CHANNEL_ASSOCIATION_SET(frame, rnode)
                        End If

                    ' Of these commands, only 11 ends processing; 1, 2, 4 and 5 continue into the
                    ' CCUse stage after their handler runs.
                    Case Zensys.ZWave.CommandClasses.Types.ASSOCIATION_V2  ''Real
                        If frame(7) = 1 Then
                            App.ASSOCIATION_SET(frame, rnode)
                        ElseIf frame(7) = 2 Then
                            App.ASSOCIATION_GET_REPORT(rnode, ReceiveFlags)
                        ElseIf frame(7) = 4 Then
                            App.ASSOCIATION_REMOVE(frame, rnode)
                        ElseIf frame(7) = 5 Then
                            App.ASSOCIATION_GROUPINGS_REPORT(rnode, ReceiveFlags)
                        ElseIf frame(7) = 11 Then
                            'We have to get the association specific group the device belongs to
                            App.ASSOCIATION_ASSOCIATION_SPECIFIC_GROUP_REPORT(rnode, ReceiveFlags)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.ASSOCIATION_GRP_INFO_V3  ''Real
                        If frame(7) = 1 Then

                            ' The group number is the first parameter byte, right after the
                            ' command.
                            Dim groupnumber As Byte = frame(8)
                            App.ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_NAME_REPORT(groupnumber, rnode, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 3 Then
                            ' g receives frame(6..9): the class, the command and the first two
                            ' parameter bytes.
                            Dim g(3) As Byte
                            Array.Copy(frame, 6, g, 0, 4)
                            App.ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_INFO_REPORT(rnode, g, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 5 Then
                            ' Only frame(9) is passed on; frame(8) is not used by this branch.
                            Dim ListLen As Byte = frame(9)
                            App.ASSOCIATION_GRP_INFO_ASSOCIATION_GROUP_COMMAND_LIST_REPORT(rnode, ListLen, ReceiveFlags)
                            Exit Sub
                        End If

                    ' Commands 4 and 7 are answered and end processing; any other command
                    ' continues to the CCUse stage.
                    Case Zensys.ZWave.CommandClasses.Types.CLIMATE_CONTROL_SCHEDULE_V3  ''Real
                        If frame(7) = 4 Then
                            App.CLIMATE_CONTROL_SCHEDULE_SCHEDULE_CHANGED_REPORT_ScheduleDisabled(rnode, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 7 Then
                            App.CLIMATE_CONTROL_SCHEDULE_SCHEDULE_OVERRIDE_REPORT(rnode, ReceiveFlags)
                            Exit Sub
                        End If

                    ' Command 5 is answered by App.CLOCK_CLOCK_REPORT; other commands of this
                    ' class fall through.
                    Case Zensys.ZWave.CommandClasses.Types.CLOCK_V1  ''Real
                        If frame(7) = 5 Then
                            App.CLOCK_CLOCK_REPORT(rnode, ReceiveFlags)
                            Exit Sub
                        End If

                    ' Command 1 is passed to App with only the node ID, and processing ends.
                    Case Zensys.ZWave.CommandClasses.Types.DEVICE_RESET_LOCALLY_V1
                        If frame(7) = 1 Then
                            App.Handle_DEVICE_RESET_LOCALLY_DEVICE_RESET_LOCALLY_NOTIFICATION(rnode)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.FIRMWARE_UPDATE_MD_V5
                        If frame(7) = 5 Then
                            'The only thing I see that can be passed back is other nodes on the network requesting the firmware update status
                            'ApplicationCommandHandler from Network: Ctrl_Node: Node: 9 HANDLING: FIRMWARE_UPDATE_MD ,Payload= 7A, 04, 00, 06, 00, 02, 00, 
                            'We will need to set a flag and increment this number for every node -- so that we only respond to nodes on the same ctrl node, and only respond per flash
                            'In addition, we should only respond to nodes that we have actually responded to recently -- i.e. within 1-2 minutes, so that
                            'if the same firmware is loaded more than once, we are prepared to send
                            Util.LogDebug(ZW_ConstantsEnums.ZW_FIRMWARE_UPDATE_MD.FIRMWARE_UPDATE_MD_GET.ToString & " Received, calling REPORT for node " & rnode.ToString, Nothing, "")
                            ' The helper needs at least five payload bytes; shorter requests are
                            ' logged and dropped, but Exit Sub still follows.
                            If payload Is Nothing OrElse payload.Length < 5 Then
                                Util.LogDebug("BAD PAYLOAD for FIRMWARE_UPDATE_MD_GET from node " & rnode.ToString, Nothing, "")
                            Else

                                ' The node, payload and receive flags are packed in this order
                                ' into one object array, because QueueUserWorkItem passes a single
                                ' state object. The report is then built on a pool thread while
                                ' this handler returns.
                                Dim o(2) As Object
                                o(0) = rnode
                                o(1) = payload
                                o(2) = ReceiveFlags
                                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf Me.App.FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_MD_REPORT_HELPER, o)
                            End If
                            Exit Sub
                        ElseIf frame(7) = 7 Then
                            ' Command 7 passes the payload to the status handler and, unlike
                            ' command 5, continues into the CCUse stage.
                            App.FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_STATUS_REPORT(rnode, payload)
                        End If

                    ' No class-specific action for this class or for MULTI_CMD below; both
                    ' continue to the CCUse stage.
                    Case Zensys.ZWave.CommandClasses.Types.MANUFACTURER_PROPRIETARY

                    Case Zensys.ZWave.CommandClasses.Types.MANUFACTURER_SPECIFIC  ''Real
                        If frame(7) = 5 Then
                            ' Command 5 gets the raw frame, while command 4 gets only the node ID
                            ' and flags.
                            App.Handle_MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_REPORT(frame)
                        ElseIf frame(7) = 4 Then
                            App.MANUFACTURER_SPECIFIC_MANUFACTURER_SPECIFIC_REPORT(rnode, ReceiveFlags)
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.MULTI_CMD

                    Case Zensys.ZWave.CommandClasses.Types.MULTI_CHANNEL_V4

                        ' The guards require at least three payload bytes (class, command,
                        ' endpoint), and four for every command except 9.
                        If payload Is Nothing Then Exit Sub
                        If payload.Length < 3 Then Exit Sub
                        If payload(1) = 9 Then
                            'capability report does not require length 4
                        Else
                            If payload.Length < 4 Then Exit Sub
                        End If

                        Dim cc9 As Boolean = False
                        ' Command 6 from a device that clsZwave.Is2GigCT100 recognises is flagged.
                        ' Its command byte is then rewritten to &HD so it is decoded by the
                        ' four-byte-header branch instead of the three-byte one.
                        If payload(0) = &H60 And payload(1) = &H6 Then 'COMMAND_CLASS_MULTI_CHANNEL_V3
                            Dim dv As clsZWaveDevice
                            dv = Nothing
                            Try
                                dv = gZWave.Find_Root_Device_Using_ZWave_NodeID(rnode)
                            Catch ex As Exception
                                dv = Nothing
                            End Try
                            If dv IsNot Nothing Then
                                Try
                                    If clsZwave.Is2GigCT100(dv) Then cc9 = True
                                Catch ex As Exception
                                End Try
                            End If
                        End If

                        ' payload is changed in place, so the CCUse stage later sees &HD rather
                        ' than 6 for these devices.
                        If cc9 = True Then payload(1) = &HD

                        ' For command 6 the endpoint is payload(2) unmasked and the inner command
                        ' starts at payload(3). Payload 60 06 02 25 03 FF gives endpoint 2 and
                        ' cBuf 25 03 FF, which is reported as class &H25 on that endpoint.
                        If payload(0) = &H60 And payload(1) = &H6 Then 'COMMAND_CLASS_MULTI_CHANNEL_V4

                            Dim cBuf(payload.Length - 4) As Byte
                            Try
                                Array.Copy(payload, 3, cBuf, 0, cBuf.Length)
                            Catch ex As Exception
                                Util.LogError("In ApplicationCommandHandler Creating NewLoad: " & ex.Message, Nothing, "")
                                Exit Sub
                            End Try

                            Try
                                Dim cEndPoint As Byte
                                cEndPoint = payload(2)
                                gZWave.NodeChangeEvent(rnode, CType(cBuf(0), Zensys.ZWave.CommandClasses.Types), Me.mvarCTRL_Node, cEndPoint, cBuf, ReceiveFlags)
                            Catch ex As Exception
                                Util.LogError("In ApplicationCommandHandler (Multi_Instance): " & ex.Message, Nothing, "")
                            End Try

                        ElseIf payload(0) = &H60 And payload(1) = &HD Then

                            Dim cEndPoint As Byte
                            ' For command &HD only the low seven bits of payload(2) form the
                            ' endpoint, payload(3) is skipped, and the inner command starts at
                            ' payload(4). Payload 60 0D 81 02 25 03 FF gives endpoint 1 and cBuf
                            ' 25 03 FF.
                            cEndPoint = payload(2) And &H7F
                            ' With a four-byte payload cBuf is empty. Reading cBuf(0) below then
                            ' throws, and the Catch logs it.
                            Dim cBuf(payload.Length - 5) As Byte

                            Try
                                Array.Copy(payload, 4, cBuf, 0, cBuf.Length)
                            Catch ex As Exception
                                Util.LogError("In ApplicationCommandHandler Creating NewLoad: " & ex.Message, Nothing, "")
                                Exit Sub
                            End Try

                            Try
                                gZWave.NodeChangeEvent(rnode, CType(cBuf(0), Zensys.ZWave.CommandClasses.Types), Me.mvarCTRL_Node, cEndPoint, cBuf, ReceiveFlags)
                            Catch ex As Exception
                                Util.LogError("In ApplicationCommandHandler (Multi_Channel): " & ex.Message, Nothing, "")
                            End Try
                        End If

                        ' This is a separate If after the branches above, so a capability request
                        ' (command 9) is answered for the masked endpoint. A False return is only
                        ' logged as a warning.
                        If payload(0) = &H60 And payload(1) = &H9 Then
                            Dim cEndPoint As Byte
                            cEndPoint = payload(2) And &H7F
                            If Not App.MULTI_CHANNEL_MULTI_CHANNEL_CAPABILITY_REPORT(rnode, cEndPoint, ReceiveFlags) Then
                                Util.LogWarning("Node " & rnode.ToString & " requested multi channel capability for endpoint " & cEndPoint.ToString & " but there was an error generated in responding.", Nothing, "")
                            End If
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.POWERLEVEL  ''Real
                        ' For command 1, frame(8) is the power level and must be at most 9, and
                        ' frame(9) is a duration. The normal-power deadline is duration + 1
                        ' seconds from now; for example, frame(9) = 10 sets it 11 seconds ahead.
                        If frame(7) = 1 Then
                            If frame(8) > 9 Then
                                Exit Sub
                            End If

                            Me.ZW_RFPowerLevelSet_ReturnNormal_Date = vblib.Now.AddSeconds(CDbl(frame(9) + 1))
                            ' The deadline is written before the level is set. The set is then
                            ' waited on, and only after that is
                            ' FUNC_ID_ZW_RFPowerLevelSet_ReturnNormal queued with Me as its state.
                            Dim ret As ZW_ConstantsEnums.ZW_Response_Frame_Keys = Me.FUNC_ID_ZW_RFPowerLevelSet(CType(frame(8), ZW_ConstantsEnums.ZW_POWERLEVEL_Level), True)

                            Me.WaitForFinish(ret, "FUNC_ID_ZW_RFPowerLevelSet", True, False)
                            Threading.ThreadPool.QueueUserWorkItem(AddressOf FUNC_ID_ZW_RFPowerLevelSet_ReturnNormal, Me)
                            Exit Sub

                        ElseIf frame(7) = 2 Then
                            ' A power-level get from the controller's own node ID is not answered.
                            If rnode = Me.CTRL_Node Then
                                Exit Sub
                            End If
                            Me.FUNC_ID_ZW_RFPowerLevelGet_SendToNode(rnode, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 4 Then
                            ' A test-node request needs at least 12 frame bytes: target node at
                            ' frame(8), power level at frame(9) and a big-endian frame count at
                            ' frame(10..11).
                            If Not (frame.Length >= 12) Then Exit Sub 'This should not be a set
                            ' For example, frame(10) = &H01 and frame(11) = &H2C give a count of
                            ' 300.
                            Dim LD As UInt16 = CUShort(frame(10)) << 8
                            LD += frame(11)
                            Dim sendTestNode As New Class_NoObfuscation.clsSendTestNode
                            sendTestNode.Count = LD ' 0 To &HFF
                            sendTestNode.NodeID = frame(8)
                            sendTestNode.PowerLevel = CType(frame(9), ZW_ConstantsEnums.ZW_POWERLEVEL_Level)
                            ' The test frames are sent on a pool thread, so the count loop does
                            ' not hold up this handler.
                            Threading.ThreadPool.QueueUserWorkItem(AddressOf Me.SendTestFrame_For_Count, sendTestNode)
                            Exit Sub

                        ElseIf frame(7) = 5 Then
                            ' Command 5 sends a test-node report and falls through to the CCUse
                            ' stage.
                            App.POWERLEVEL_POWERLEVEL_TEST_NODE_REPORT_Send(rnode, ReceiveFlags)
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF_V1 ''Real
                        ' Command 2 is answered by the scene-configuration handler. Command 3 is
                        ' forwarded as a node change on endpoint 0 with the whole payload. Both
                        ' end processing.
                        If frame(7) = 2 Then
                            Me.gZWave.Handle_SceneConfiguration_Request(rnode, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 3 Then
                            Util.LogDebug("NodeChangeEvent being called from CLASS_SCENE_ACTUATOR_CONF:SCENE_ACTUATOR_REPORT of ApplicationCommandHandler", Nothing, "")
                            gZWave.NodeChangeEvent(rnode, gMyClass, mvarCTRL_Node, 0, payload, ReceiveFlags)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.ENTRY_CONTROL  ''Real
                        ' Only command 1 is forwarded, on endpoint 0; other commands of this class
                        ' continue to the CCUse stage.
                        If frame(7) = 1 Then
                            Util.LogDebug("NodeChangeEvent being called from CLASS_ENTRY_CONTROL:NOTIFICATION of ApplicationCommandHandler", Nothing, "")
                            gZWave.NodeChangeEvent(rnode, gMyClass, mvarCTRL_Node, 0, payload, ReceiveFlags)
                            Exit Sub
                        End If

                    ' No class-specific action; the frame continues to the CCUse stage.
                    Case Zensys.ZWave.CommandClasses.Types.SECURITY_2

                    Case Zensys.ZWave.CommandClasses.Types.SECURITY

                        Try
                            'ApplicationCommandHandler from Network: Ctrl_Node: Node: 8 HANDLING: SECURITY ,Payload= 98, 81, 80, 83, 38, 82, 
                            Dim newpayload(frame.Length - 4) As Byte
                            Try
                                ' newpayload is frame(3) to the end, so the source node sits at
                                ' index 1 and the command class at index 3. A 12-byte frame gives
                                ' 9 bytes holding frame(3..11).
                                Array.Copy(frame, 3, newpayload, 0, newpayload.Length)
                            Catch ex As Exception
                            End Try
                            'S2 Frames will route through this command class

                            '98 Security
                            Select Case CType(frame(7), ZW_ConstantsEnums.ZW_SECURITY) '152
                                ' The rdata built earlier is queued here. The CCUse stage skips
                                ' SECURITY, so this is the only place a SECURITY frame enters the
                                ' report queue.
                                Case ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_REPORT, ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_REPORT, ZW_ConstantsEnums.ZW_SECURITY.NETWORK_KEY_VERIFY, ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_INHERIT
                                    'This may be an expected reply -- otherwise will flush automatically when the function reads the ReportQ
                                    gZWave.ReportQAdd(rdata)
                            End Select
                            'This is where work is done
                            Select Case CType(frame(7), ZW_ConstantsEnums.ZW_SECURITY) '152
                                Case ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_GET, ZW_ConstantsEnums.ZW_SECURITY.SECURITY_COMMANDS_SUPPORTED_REPORT, ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_GET, ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_REPORT, ZW_ConstantsEnums.ZW_SECURITY.NETWORK_KEY_SET, ZW_ConstantsEnums.ZW_SECURITY.NETWORK_KEY_VERIFY, ZW_ConstantsEnums.ZW_SECURITY.SECURITY_SCHEME_INHERIT, ZW_ConstantsEnums.ZW_SECURITY.SECURITY_NONCE_GET, ZW_ConstantsEnums.ZW_SECURITY.SECURITY_NONCE_REPORT, ZW_ConstantsEnums.ZW_SECURITY.SECURITY_MESSAGE_ENCAPSULATION, ZW_ConstantsEnums.ZW_SECURITY.SECURITY_MESSAGE_ENCAPSULATION_NONCE_GET
                                    ' Each listed command is handed to ProcessIncomingSecure on a
                                    ' pool thread with the copied bytes and False. Command values
                                    ' not listed are dropped without a log entry.
                                    System.Threading.ThreadPool.QueueUserWorkItem(Sub(a0 As Object) ProcessIncomingSecure(CType(a0, Byte()), False), newpayload)
                            End Select

                        Catch ex As Exception
                            ' Errors in copying or queuing are logged. The frame then goes on to
                            ' the CCUse stage because this Case has no Exit Sub.
                            Util.LogError("In ApplicationCommandHandler Security Class: " & ex.Message, Nothing, "")
                        End Try

                    Case Zensys.ZWave.CommandClasses.Types.TIME_V2 'CLASS_TIME 0x8A
                        '========================================================================================================
                        If frame(7) = 1 Then
                            App.TIME_TIME_REPORT(rnode, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 3 Then
                            App.TIME_DATE_REPORT(rnode, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 6 Then
                            App.TIME_TIME_OFFSET_REPORT(rnode, ReceiveFlags)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.TIME_PARAMETERS_V1 'CLASS_TIME_PARAMETERS 0x8B
                        '========================================================================================================
                        If frame(7) = 2 Then
                            App.TIME_PARAMETERS_TIME_PARAMETERS_REPORT(rnode)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.VERSION_V2 'CLASS_VERSION 0x86
                        '========================================================================================================
                        If frame(7) = 17 Then
                            'We placed the reciepient in rnode
                            App.VERSION_VERSION_REPORT(rnode, ReceiveFlags)
                            Exit Sub
                        ElseIf frame(7) = 19 Then
                            'We placed the reciepient in rnode
                            App.VERSION_VERSION_COMMAND_CLASS_REPORT(rnode, CType(frame(8), Zensys.ZWave.CommandClasses.Types), ReceiveFlags)
                            Exit Sub
                        End If

                    Case Zensys.ZWave.CommandClasses.Types.WAKE_UP_V2  ''Real

                        Try

                            ' Only command 7 is handled; other commands of this class reach the
                            ' CCUse stage without any wake-up processing.
                            If frame(7) = 7 Then
                                'Push Notifications earlier -- this is processed too late -- after the controller
                                'has already flashed a node, and then when it gets set to awake, the controller again
                                'triggers FW all over again.

                                Util.LogDebug("CLASS_WAKE_UP:WAKE_UP_NOTIFICATION received from node " & rnode.ToString & " in ApplicationCommandHandler", Nothing, "")

                                If Globals.MyHSPI IsNot Nothing Then
                                    If Globals.MyHSPI.ControllerPage IsNot Nothing Then
                                        ' Wake-ups are ignored while an add-node manage mode runs.
                                        ' Exit Sub also skips WakeUpProcessing_Start and the CCUse
                                        ' stage.
                                        If Globals.MyHSPI.ControllerPage.MyManageModeInProgress = True AndAlso (Globals.MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node Or Globals.MyHSPI.ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure) Then
                                            Exit Sub
                                        End If
                                    End If
                                End If

                                ' Once zwWakeUp_OK is set, every notification is logged and
                                ' queued. The log goes to info when the network logs poll errors,
                                ' and also when reading that setting fails; otherwise it goes to
                                ' debug only with gDebugLog on.
                                If Me.gZWave.zwWakeUp_OK Then
                                    Dim gLogZWPollErrors As Boolean = False
                                    Try
                                        gLogZWPollErrors = MyNetwork().gLogZWPollErrors
                                    Catch ex As Exception
                                        gLogZWPollErrors = True
                                    End Try

                                    If gLogZWPollErrors Then Util.LogInfo(gFriendlyName & ": " & "Z-Wave Wake-Up Notification Received for Node " & rnode.ToString, Nothing, "") Else If gDebugLog Then Util.LogDebug(gFriendlyName & ": " & "Z-Wave Wake-Up Notification Received for Node " & rnode.ToString, Nothing, "")

                                    WakeUpNotification_Queued(rnode)
                                Else
                                    ' Before the first accepted wake-up, an unset start time,
                                    ' which equals the default Date, is replaced with the program
                                    ' start time.
                                    If Me.gZWave.zwWakeUp_Start = #12:00:00 AM# Then Me.gZWave.zwWakeUp_Start = Globals.gProgStartTime
                                    ' Notifications from controller interface nodes are not queued
                                    ' in this startup window.
                                    If Not Me.gZWave.IsControllerInterface(rnode) Then
                                        ' Wake-ups within 10 seconds of the start time are dropped
                                        ' as buffered. The first one after that is queued and sets
                                        ' zwWakeUp_OK so later ones take the branch above. For
                                        ' example, a notification 7 seconds after start is
                                        ' ignored, while one at 12 seconds is queued.
                                        If DateTime.Now.Subtract(Me.gZWave.zwWakeUp_Start).TotalSeconds > 10 Then
                                            WakeUpNotification_Queued(rnode)
                                            Me.gZWave.zwWakeUp_OK = True
                                        Else
                                            Util.LogInfo(gFriendlyName & ": " & "Buffered Wake-Up signal from node " & rnode.ToString & " is being ignored.", Nothing, "")
                                        End If
                                    End If
                                End If
                                ' Runs for every notification that was not exited above, whether
                                ' it was queued or ignored.
                                Me.gZWave.WakeUpProcessing_Start()
                            End If

                        Catch ex As Exception
                            Util.LogError("In ApplicationCommandHandler Wake-Up Class: " & ex.Message, Nothing, "")
                        End Try

                    Case Zensys.ZWave.CommandClasses.Types.ZWAVEPLUS_INFO_V2 'CLASS_ZWAVEPLUS_INFO 0x5e
                        '========================================================================================================
                        If frame(7) = 1 Then
                            App.ZWAVEPLUS_INFO_REPORT(rnode, ReceiveFlags) 'rnode is the realID and CTRL_Node is the longID
                            Exit Sub

                        ElseIf frame(7) = 2 Then
                            'This is an incoming request from the node, We would except to respond

                        End If

                    Case Zensys.ZWave.CommandClasses.Types.TRANSPORT_SERVICE_V2  ''Real
                        Try
                            ' The upper five bits of frame(7) select the transport command and the
                            ' lower three are the high bits of the datagram size. For example,
                            ' frame(7) = &HC1 selects 24, and with frame(8) = &H2C the size is 1 ×
                            ' 256 + 44 = 300.
                            Select Case frame(7) >> 3
                                ''Transport service
                                Case TransportFirstSegmentCommand
                                    Dim datagramSize As Integer
                                    'data len is including the first 3 bytes. (Two from the header and the command specific)

                                    datagramSize = (frame(7) And 7) << 8
                                    datagramSize += frame(8)

                                    ' The session ID is the upper nibble of frame(9).
                                    Dim sessionId As Byte = frame(9) >> 4

                                    Dim ts As New TransportSession
                                    ' The buffer is sized to the whole announced datagram, so
                                    ' later segments can be placed at their offsets.
                                    ts.Payload = New Byte(datagramSize - 1) {}

                                    ' The first segment's data starts at frame(11). The CRC is the
                                    ' two bytes at Length-3 and Length-2, and the final frame byte
                                    ' is not part of either. A 30-byte frame gives 16 data bytes
                                    ' frame(11..26) and CRC bytes frame(27) and frame(28).
                                    Dim datagram(frame.Length - 12 - 2 - 1) As Byte
                                    Array.Copy(frame, 11, datagram, 0, datagram.Length)

                                    Dim crc(1) As Byte
                                    crc(0) = frame(frame.Length - 3)
                                    crc(1) = frame(frame.Length - 2)

                                    Dim calcedCRC() As Byte
                                    ' The computed checksum is compared byte by byte, with its
                                    ' first byte matched against frame(Length-3).
                                    calcedCRC = CalculateCRC16Checksum(datagram)
                                    If calcedCRC(0) = crc(0) And calcedCRC(1) = crc(1) Then
                                        ' A first segment larger than the announced size is
                                        ' dropped and no session is created.
                                        If datagram.Length > ts.Payload.Length Then Exit Sub
                                        Array.Copy(datagram, 0, ts.Payload, 0, datagram.Length)
                                        ts.BytesReceived += datagram.Length
                                        ' Storing by session ID replaces any earlier session with
                                        ' the same ID.
                                        TransPortSessions(sessionId) = ts
                                        ' A datagram that fits in one segment completes here:
                                        ' completion is sent to the node and the reassembled
                                        ' command is dispatched at once.
                                        If ts.BytesReceived = datagramSize Then
                                            TransportSendSegmentComplete(rnode, sessionId)
                                            ' The rebuilt frame holds 6 header bytes, the n
                                            ' reassembled bytes and one trailing zero byte. With n
                                            ' = 300 it is 307 bytes long.
                                            Dim asemLoad As Byte() = New Byte(5 + ts.BytesReceived + 1) {}
                                            ' The rebuilt frame keeps this frame's first six
                                            ' header bytes, so frame(4) is still the source node
                                            ' and the inner command class lands at index 6.
                                            ' frame(5) is then set to the rebuilt data length.
                                            Array.Copy(frame, 0, asemLoad, 0, 6)
                                            Array.Copy(ts.Payload, 0, asemLoad, 6, ts.BytesReceived)
                                            ' The length byte is capped at 255. For n = 300, the
                                            ' recursive call copies only 255 bytes into
                                            ' ReportBuffer, while its payload, which runs to the
                                            ' frame end, carries all of them.
                                            asemLoad(5) = CByte(Math.Min(ts.BytesReceived, Byte.MaxValue))
                                            ' The recursive call runs the full pipeline on the
                                            ' inner command, including the early exits, the repeat
                                            ' check and the CCUse stage.
                                            Me.ApplicationCommandHandler_Real(asemLoad, ReceiveFlags)
                                        End If
                                    Else
                                        'Error in frame -- probably worth programming a retry
                                        Dim paysegRequest As New ZWave.CommandClasses.COMMAND_CLASS_TRANSPORT_SERVICE_V2.COMMAND_SEGMENT_REQUEST
                                        ' The request asks for offset 0 of this session. The
                                        ' rejected segment's data is not stored, and no session is
                                        ' created on this path.
                                        paysegRequest.datagramOffset2 = 0
                                        paysegRequest.properties2.sessionId = sessionId
                                        Dim segRequestPayload As Byte() = CType(paysegRequest, Byte())
                                        'This should clear up stalled sends and halt waiting on a lost message.
                                        'However, for fuller implementation we need to read the report for checksum error and recall the send.
                                        Me.FUNC_ID_ZW_SEND_DATA(rnode, segRequestPayload, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                                    End If

                                Case TransportSubsequentSegmentCommand
                                    Dim datagramSize As Integer
                                    ' Subsequent segments announce the same size bits as the first
                                    ' segment.
                                    datagramSize = (frame(7) And 7) << 8
                                    datagramSize += frame(8)

                                    Dim sessionId As Byte = frame(9) >> 4

                                    ' A segment for a session that was never opened is dropped
                                    ' without a reply.
                                    If TransPortSessions(sessionId) Is Nothing Then
                                        'This is a malformed packet - We probably need to capture session ID initialization
                                    Else
                                        Dim ts As TransportSession = TransPortSessions(sessionId)

                                        Dim datagramOffset As Integer
                                        ' The offset is the low three bits of frame(9) followed by
                                        ' frame(10). For example, frame(9) = &H21 and frame(10) =
                                        ' &H28 give session 2 and offset 296.
                                        datagramOffset = (frame(9) And 7) << 8
                                        datagramOffset += frame(10)

                                        ' Data starts one byte later than in the first segment, at
                                        ' frame(12); the CRC positions are the same.
                                        Dim datagram(frame.Length - 13 - 2 - 1) As Byte
                                        Array.Copy(frame, 12, datagram, 0, datagram.Length)

                                        Dim crc(1) As Byte
                                        crc(0) = frame(frame.Length - 3)
                                        crc(1) = frame(frame.Length - 2)

                                        Dim calcedCRC() As Byte
                                        calcedCRC = CalculateCRC16Checksum(datagram)
                                        If calcedCRC(0) = crc(0) And calcedCRC(1) = crc(1) Then
                                            ' The segment is dropped if the session size differs
                                            ' from this announced size, if the segment would run
                                            ' past the buffer, or if the received total would
                                            ' exceed it. For example, size 300, offset 296 and a
                                            ' 5-byte segment gives 301 > 300, so it is dropped.
                                            If ts.Payload Is Nothing OrElse datagramSize <> ts.Payload.Length OrElse datagramOffset + datagram.Length > ts.Payload.Length OrElse ts.BytesReceived + datagram.Length > ts.Payload.Length Then Exit Sub
                                            Array.Copy(datagram, 0, ts.Payload, datagramOffset, datagram.Length)
                                            ts.BytesReceived += datagram.Length
                                            ' Completion is judged by the byte count alone; once
                                            ' the counts add up to the announced size, the
                                            ' datagram is dispatched.
                                            If ts.BytesReceived = datagramSize Then
                                                TransportSendSegmentComplete(rnode, sessionId)
                                                ' This rebuilt frame holds 6 header bytes plus the n
                                                ' reassembled bytes. frame(5) is capped at 255 as in
                                                ' the first-segment path.
                                                Dim asemLoad As Byte() = New Byte(5 + ts.BytesReceived) {}

                                                Array.Copy(frame, 0, asemLoad, 0, 6)
                                                Array.Copy(ts.Payload, 0, asemLoad, 6, ts.BytesReceived)
                                                asemLoad(5) = CByte(Math.Min(ts.BytesReceived, Byte.MaxValue))

                                                ApplicationCommandHandler_Real(asemLoad, ReceiveFlags)

                                            End If
                                        Else
                                            'Error in frame -- probably worth programming a retry
                                            Dim paysegRequest As New ZWave.CommandClasses.COMMAND_CLASS_TRANSPORT_SERVICE_V2.COMMAND_SEGMENT_REQUEST
                                            paysegRequest.datagramOffset2 = 0
                                            paysegRequest.properties2.sessionId = sessionId
                                            Dim segRequestPayload As Byte() = CType(paysegRequest, Byte())
                                            'This should clear up stalled sends and halt waiting on a lost message.
                                            'However, for fuller implementation we need to read the report for checksum error and recall the send.
                                            Me.FUNC_ID_ZW_SEND_DATA(rnode, segRequestPayload, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                                        End If
                                    End If


                                Case TransportSegmentCompleteCommand
                                    'We don't have to handle the complete request
                                Case TransportSegmentWaitCommand
                                    'We don't have to handle the request request

                            End Select
                        Catch ex As Exception
                            Util.LogError("In ApplicationCommandHandler Transport Service: " & ex.Message, Nothing, "")
                        End Try
                        ' Every transport-service frame ends here, so the CCUse stage never sees
                        ' the outer segment; only the recursive call for the inner command does.
                        Exit Sub

                    Case Zensys.ZWave.CommandClasses.Types.INCLUSION_CONTROLLER
                        Dim ts As Threading.Thread
                        ' The whole frame is passed to InclusionTH on a new dedicated thread, and
                        ' this handler returns without waiting.
                        ts = New System.Threading.Thread(AddressOf Me.InclusionTH)
                        ts.Start(frame)
                        Exit Sub


                    Case Else

                        ' Unmatched classes only get a default friendly name, the model name plus
                        ' the controller node ID, when none is set. They then continue to the
                        ' CCUse stage.
                        If gFriendlyName Is Nothing Then gFriendlyName = ""
                        If String.IsNullOrEmpty(gFriendlyName.Trim) Then gFriendlyName = gInterface.ZModelName & " Node " & CTRL_Node.ToString

                End Select
            End If

            ' This stage runs for every frame not exited above, including classes that were
            ' already handled in the switch.
            If Globals.CCUse.IsNodeChangeEvent(gMyClass) Or Globals.CCUse.IsReportQ(gMyClass) Then

                Dim hsDev As clsZWaveDevice = Nothing
                Try
                    ' The root device is only needed for the dimmer scene-activation test below; a
                    ' lookup failure leaves it Nothing.
                    hsDev = gZWave.Find_Root_Device_Using_ZWave_NodeID(rnode)
                Catch ex As Exception
                    hsDev = Nothing
                End Try

                ' Within this block, a class marked only as a device class reaches NodeChangeEvent
                ' only if it is also a report-queue class. Scene activation is forwarded only for
                ' devices that clsZwave.IsFibaroDimmer2 recognises. The event is raised on
                ' endpoint 0 with the full payload.
                If Globals.CCUse.IsNodeChangeEvent(gMyClass) OrElse Globals.CCUse.IsDevice(gMyClass) OrElse (clsZwave.IsFibaroDimmer2(hsDev) And gMyClass = Zensys.ZWave.CommandClasses.Types.SCENE_ACTIVATION) Then
                    Try
                        gZWave.NodeChangeEvent(rnode, gMyClass, mvarCTRL_Node, 0, payload, ReceiveFlags)
                    Catch ex As Exception
                        Util.LogError("In ApplicationCommandHandler (All Else): " & ex.Message, Nothing, "")
                    End Try
                End If

                If Globals.CCUse.IsReportQ(gMyClass) Then
                    ' SECURITY frames were already queued in their own case, so they are not
                    ' queued a second time.
                    If gMyClass <> Zensys.ZWave.CommandClasses.Types.SECURITY Then
                        gZWave.ReportQAdd(rdata)
                    End If
                End If

            Else

                ' Window-covering frames outside CCUse are ignored. Any other class only gets the
                ' default friendly name set.
                If gMyClass = Zensys.ZWave.CommandClasses.Types.BASIC_WINDOW_COVERING Then
                    'Ignore message
                Else
                    If gFriendlyName Is Nothing Then gFriendlyName = ""
                    If String.IsNullOrEmpty(gFriendlyName.Trim) Then gFriendlyName = gInterface.ZModelName & " Node " & CTRL_Node.ToString
                End If

            End If

        Catch ex As Exception
            ' Any unexpected failure ends processing of this frame after a log entry; nothing is
            ' rethrown to the caller.
            Util.LogError("In Z-Wave application command handler: " & ex.Message, Nothing, "")
        End Try

    End Sub


End Class
End Namespace
