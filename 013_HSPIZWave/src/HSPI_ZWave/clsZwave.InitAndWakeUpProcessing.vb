' Decodes Notification report frames, answers scene configuration requests, finishes class
' initialization against the first fully initialized interface, drains the wake-up queue on a
' background thread, reads scene controller button settings and associations into scene objects,
' and sends multicast frames split by interface. Init_clsZWave and Init_More share initDone and
' the wake-up tracking fields zwWakeUp_Start and zwWakeUp_OK. WakeUpProcessing_Start,
' WakeUpProcessingNotify and WakeUpProcessing_Proc share WakeUpProcessingThread,
' WakeUpProcessingARE and zwWakeUpQ. Either of the first two must run before the worker exists,
' and Notify creates it on demand. Handle_SceneConfiguration_Request reads LastSceneSet and
' LastSceneLevel and resets LastSceneSet after a successful send.
Imports System.Threading
Imports Scheduler
Imports System.Collections.Concurrent
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports HomeSeerAPI
Imports ZWave_Company
Imports HSPI_ZWave.ZW_ConstantsEnums

Namespace HSPI_ZWave
    Partial Friend Class clsZwave

        'Stuff to track wake up events that lag or do not complete

#Region "Class Variables"

#End Region

#Region "Classwide Functions"
        ''' <summary>
        ''' Parses a Notification report and returns the decoded fields through the ByRef
        ''' parameters. It returns True on a recognized frame and False on a wrong class or command,
        ''' a short frame, or an exception. Outputs the chosen path does not assign keep whatever
        ''' value the caller passed in.
        ''' </summary>
        Friend Function Handle_Notification_Report(ByVal bteIN As Byte(), ByVal SourceNode As Byte, ByRef AlarmType As ZW_NOTIFICATION_TYPE, ByRef AlarmLevel As Byte, ByRef AlarmStatus As Byte, _
                              ByRef AlarmStatusType As Byte, ByRef AlarmStatusEvent As Byte, ByRef EventParms As Byte(), ByRef Sequence As Byte, ByRef Version1 As Boolean) As Boolean


            'normal minimum lenth for a report frame is
            '3 bytes for v1
            '7 bytes for v2+ (all three v2 data types, and zero Event_Parms)

            If bteIN Is Nothing Then Return False
            ' Four bytes is the least that holds class, command, type and level, which are all the
            ' fields the version 1 path reads.
            If bteIN.Length < 4 Then Return False
            If bteIN(0) <> Command_Classes.NOTIFICATION Then Return False
            If bteIN(1) <> NOTIFICATION_CMD.REPORT Then Return False

            Try
                ' For longer frames this type from byte 2 is overwritten by byte 6 below.
                AlarmType = CByte(Convert.ToInt32(bteIN(2)))
                AlarmLevel = bteIN(3)
                ' A frame under 8 bytes is reported as version 1. Only AlarmType and AlarmLevel
                ' are filled, and the method returns before the summary log line.
                If bteIN.Length < 8 Then
                    'this a a Version 1 device
                    Version1 = True
                    Return True
                Else
                    ' From here the code reads byte 5 as status, byte 6 as notification type
                    ' (written to both AlarmType and AlarmStatusType), byte 7 as the event, and
                    ' byte 8 as a properties byte.
                    Version1 = False
                    AlarmStatus = bteIN(5) '1=on, 0=off
                    AlarmType = bteIN(6)
                    AlarmStatusType = bteIN(6)
                    AlarmLevel = bteIN(3) 'This is actually the Notification status
                    AlarmStatusEvent = bteIN(7) 'Actually Alarm Event

                    'In version 2 devices AlarmLevel contains the status of the device, if it is on or off
                    If bteIN(8) > 0 Then
                        ' Example: byte 8 = 0x83 gives a length of 3 (0x83 And 0x1F). Bit 0x80 is
                        ' set, so Sequence is byte 12 (8 + 3 + 1), the byte just after the
                        ' parameters in bytes 9 to 11.
                        Dim intEventParmLen As Integer = bteIN(8) And &H1F  'On v2 Event_Parm_Length, Bits 6-4 are reserved, only lower five bits used

                        'This bit is 1 if there is a sequence field
                        If (bteIN(8) And &H80) <> 0 Then Sequence = bteIN(8 + intEventParmLen + 1)

                        'Get the event parms for this event
                        If intEventParmLen > 0 Then
                            ' The buffer is sized to the declared length exactly, so EventParms
                            ' holds only the parameter bytes.
                            ReDim EventParms(intEventParmLen - 1)
                            Try
                                'note that frame number 9 is the first element that represents event parameters
                                Array.Copy(bteIN, 9, EventParms, 0, intEventParmLen)
                            Catch ex As Exception
                                ' If the frame is shorter than its declared parameter length,
                                ' Array.Copy throws. EventParms is then cleared, and the method
                                ' still goes on to return True with the other fields decoded.
                                LogDebug("Exception decoding EventParms from event notification frame " & ZWaveAPI.Debug_Frame(bteIN) & " : " & ex.Message)
                                EventParms = Nothing
                            End Try
                        End If
                    End If
                End If

            Catch ex As Exception

                ' Fields assigned before the failure stay in the ByRef outputs even though False
                ' is returned.
                LogDebug("Exception processing ALARM REPORT from " & SourceNode.ToString)
                Return False
            End Try

            ' Reached only on the version 2+ path.
            LogDebug("Notification Report from " & SourceNode.ToString & ": Type=" & AlarmType.ToString & ", Level=0x" & Hex(AlarmLevel) & ", Status=0x" & _
                        Hex(AlarmStatus) & ", StatusType=0x" & Hex(AlarmStatusType) & ", Event=0x" & Hex(AlarmStatusEvent))

            Return True

        End Function

        ''' <summary>
        ''' Replies to the node with a Scene Actuator Configuration report built from LastSceneSet
        ''' and LastSceneLevel. It returns "ERROR" on a send failure or exception, otherwise the
        ''' returned bytes decoded as text, or "" when none came back.
        ''' </summary>
        Friend Function Handle_SceneConfiguration_Request(ByVal nodeid As Byte, ByRef ReceiveFlags As ReceiveFlags) As String
            'echo the last set back to the main controller
            Dim bRet(12) As Byte
            Dim RetBytes() As Byte = Nothing
            Dim sStr As String = ""
            Dim zwCRC16 As ZWCRC16Trans = ZWCRC16Trans.Undefined
            Dim zwSecure As ZWSecureTrans = ZWSecureTrans.Undefined

            ' Mirrors the request's encapsulation, so a request that arrived secure or
            ' CRC16-wrapped is answered the same way. With no flags both stay Undefined.
            If Not ReceiveFlags Is Nothing Then
                If ReceiveFlags.IsCRC16 Then zwCRC16 = ZWCRC16Trans.CRC16
                If ReceiveFlags.IsSecurity Then zwSecure = ZWSecureTrans.Secure
            End If

            ' The scene id is forced to 0 when the level is 0. Example: LastSceneSet 5 and
            ' LastSceneLevel 99 give scene 5 at level 99, while level 0 gives scene 0 at level 0.
            ' The last argument is a duration of 0.
            bRet = Zensys.ZWave.FrameGenerator.Zw_SceneActuatorConfReportFrame(Util.IIf(LastSceneLevel = 0, 0, LastSceneSet), LastSceneLevel, 0)

            Dim zAPI As ZWaveAPI = Nothing
            ' Picks the interface that serves this node. If none is found, the send call below
            ' throws and the method returns "ERROR".
            zAPI = Globals.DM.GetNodeIF(nodeid, MyNetwork.HomeID)

            Try
                Dim b As Boolean
                ' Sent with the route/ack option. RetBytes is filled by the call.
                b = zAPI.MASTER_Send_Data(nodeid, -1, bRet, False, Nothing, Nothing, RetBytes, False, zwSecure, zwCRC16, ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK, False, False)
                If Not b Then Return "ERROR"
                If RetBytes Is Nothing Then
                    sStr = ""
                Else
                    ' Bytes are turned into text with the system default code page.
                    sStr = System.Text.Encoding.Default.GetString(RetBytes)
                End If
            Catch ex As Exception
                Return "ERROR"
            End Try

            ' Cleared only after a successful send, so a failed reply leaves LastSceneSet in place
            ' for the next request.
            LastSceneSet = 0
            Return sStr

        End Function

        ''' <summary>
        ''' Returns "" both when setup completed and when no usable interface exists yet. It returns
        ''' a message when an interface is unusable, too old, or an exception occurs. Callers can
        ''' call it again, and it finishes setup once an interface reports InitFull.
        ''' </summary>
        Friend Function Init_clsZWave() As String

            Dim eMsg As String = ""
            Dim tempCom As ZWaveAPI = Nothing

            Init_clsZWave = ""

            Try

                ' Reset on every call, including repeat calls after setup is done.
                OptomizeAllStatus = enumOptomizeAllStatus.Inactive

                ' Once set up, a later call only restarts wake-up tracking through Init_More and
                ' skips the interface checks.
                If initDone Then
                    Init_More()
                    Return ""
                End If

                Try
                    ' Index 0 is tried first. A throw here is treated as having no interfaces.
                    tempCom = IFace_Get_ByIndex(0)
                Catch ex As Exception
                    tempCom = Nothing
                End Try

                If tempCom Is Nothing Then
                    'No interfaces
                    Return ""
                End If

                If tempCom IsNot Nothing Then
                    If tempCom.InitCOM AndAlso tempCom.InitFull Then
                        Init_More()
                    Else
                        Try
                            ' A rescan happens only when more than one interface exists. It starts
                            ' again at index 0 and stops at the first one with both InitCOM and
                            ' InitFull.
                            If IFace_Count() > 1 Then
                                Dim iLast As Integer = IFace_Count_MinusOne()

                                For i As Integer = 0 To iLast
                                    Try
                                        tempCom = IFace_Get_ByIndex(i)
                                    Catch ex As Exception
                                        Continue For
                                    End Try
                                    ' tempCom keeps whatever the last lookup gave. After a scan
                                    ' that finds nothing, the checks below judge the last
                                    ' interface inspected, or Nothing.
                                    If tempCom Is Nothing Then Continue For
                                    If tempCom.InitCOM AndAlso tempCom.InitFull Then
                                        Init_More()
                                        Exit For
                                    End If
                                Next

                            End If
                        Catch ex As Exception

                        End Try
                    End If
                End If


                ' These two messages separate a missing interface from one whose port did not
                ' initialize.
                If tempCom Is Nothing Then Return "No valid interface was found."
                If Not tempCom.InitCOM Then Return "The interface found was not initialized."

                ' initDone is set only once the interface is fully initialized, so later
                ' calls rescan until a fully initialized one is found.
                If tempCom.InitFull = False Then Return ""
                ' Set before SyncPolling and the version check. The version check below clears it
                ' again when it rejects the interface.
                initDone = True

                'ALL Good, finish full initialization
                SyncPolling()

                ' Rejects Serial API versions 1 and 2. A reported version of 0 is not rejected
                ' here.
                If tempCom.CTRL_SerialAPIVersion > 0 And tempCom.CTRL_SerialAPIVersion < 3 Then
                    'version 2 and earlier is no longer supported
                    Util.LogError("============================================================")
                    Util.LogError("============================================================")
                    Util.LogError("  Your interface Serial API version (2) is too old and is")
                    Util.LogError("      NOT supported by this version of HomeSeer.")
                    Util.LogError("============================================================")
                    Util.LogError("============================================================")

                    Try
                        ' A failure while shutting the interface down is ignored so that the
                        ' rejection message still gets returned.
                        tempCom.ShutDown_ZWaveAPI()
                    Catch ex As Exception

                    End Try

                    ' Cleared so that the next Init_clsZWave call runs the interface checks again
                    ' instead of taking the already-done shortcut.
                    initDone = False
                    Return "Your interface Serial API version (2) is too old and is NOT supported by this version of HomeSeer."
                End If

            Catch ex As Exception
                ' The two messages differ only in whether Util.Erl reports a nonzero value.
                If Util.Erl() = 0 Then
                    LogError("Exception initializing Z-Wave class: Ex=" & ex.Message)
                Else
                    LogError("Exception initializing Z-Wave class: () Ex=" & ex.Message)
                End If
                Return ex.Message
            End Try

        End Function

        ''' <summary>
        ''' Restarts wake-up tracking by stamping the current time as the start and marking wake-up
        ''' as not yet OK. It runs on every successful or repeated initialization.
        ''' </summary>
        Private Sub Init_More()

            Try
                zwWakeUp_Start = Date.Now
                zwWakeUp_OK = False

            Catch ex As Exception
                LogError("In Z-Wave Init: " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Starts the wake-up worker if there is no thread, if the thread has ended, or if it was
        ''' aborted, and also when checking its state throws. A live thread is left alone, so
        ''' repeated calls start at most one worker.
        ''' </summary>
        Friend Sub WakeUpProcessing_Start()
            Dim bStartIt As Boolean = False
            Try
                If WakeUpProcessingThread Is Nothing Then
                    bStartIt = True
                Else
                    If Not WakeUpProcessingThread.IsAlive Then
                        bStartIt = True
                    Else
                        If WakeUpProcessingThread.ThreadState = ThreadState.Aborted Then bStartIt = True
                    End If
                End If
            Catch ex As Exception
                bStartIt = True
            End Try

            ' The event is created before the thread starts, so the worker and
            ' WakeUpProcessingNotify share the same instance.
            If WakeUpProcessingARE Is Nothing Then WakeUpProcessingARE = New AutoResetEvent(True)
            If bStartIt Then
                ' A fresh Thread object replaces the old reference, because a finished thread
                ' cannot be started again.
                WakeUpProcessingThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf WakeUpProcessing_Proc))
                WakeUpProcessingThread.Name = "(System)_" & Util.GTS & "_WakeUp_Processing"
                WakeUpProcessingThread.Start()
            End If

        End Sub

        ''' <summary>
        ''' Wakes the worker early so queued wake-ups are handled without waiting out its 5-second
        ''' poll. If the event does not exist yet, the worker is started first.
        ''' </summary>
        Friend Sub WakeUpProcessingNotify()
            If WakeUpProcessingARE Is Nothing Then WakeUpProcessing_Start()
            WakeUpProcessingARE.Set()

        End Sub

        ''' <summary>
        ''' Worker loop. It processes zwWakeUpQ whenever items are present, and otherwise sleeps
        ''' until notified or 5 seconds pass.
        ''' </summary>
        Private Sub WakeUpProcessing_Proc()
            Util.ManagedThreadAdd(WakeUpProcessingThread)

            If WakeUpProcessingARE Is Nothing Then WakeUpProcessingARE = New AutoResetEvent(True)

            ' Any exception ends the loop silently and the thread exits. A later
            ' WakeUpProcessing_Start sees it is not alive and starts a new one.
            Try
                While True
                    ' The queue is created lazily, so items can be handled even when no one
                    ' created it before the worker started.
                    If zwWakeUpQ Is Nothing Then zwWakeUpQ = New ConcurrentQueue(Of WakeUp_Object)
                    If zwWakeUpQ.Count > 0 Then HandleWakeUpQ()

                    If zwWakeUpQ.Count < 1 Then
                        ' The event is reset before waiting, so only a Set that arrives after this
                        ' point wakes it early. The 5-second timeout means items queued without a
                        ' notify are still picked up within that time.
                        WakeUpProcessingARE.Reset()
                        WakeUpProcessingARE.WaitOne(5000, True)
                    End If

                End While
            Catch ex As Exception

            End Try

        End Sub


        ''' <summary>
        ''' Reads each scene controller button's scene settings from the device and merges the
        ''' associated nodes into the button's scene object. When button is greater than 0, only
        ''' that button is handled. It returns "" on success or the last "unable to contact"
        ''' warning, and returns an error text immediately on the first button whose controller read
        ''' fails.
        ''' </summary>
        Friend Function LoadSceneControllerInfo(ByRef dvIN As clsZWaveDevice, Optional button As Integer = 0) As String
            Dim sMsg As String = ""
            Dim SceneName As String = ""
            Dim SceneController As clsZWaveDevice = Nothing
            Dim NET As clsZWNetwork_V3dot0 = Nothing
            Dim zAPI As ZWaveAPI = Nothing
            Dim AssociationReturn As Get_Associations_Return


            'if a button has been specificed in the scene controller button press event, then only look up THAT button for faster processing
            If dvIN Is Nothing Then Return "Error, could not load scene controller information because an invalid device was passed to the interrogation procedure."

            Dim btnDevice() As clsZWaveDevice = Nothing
            Try
                'get the button device information
                If dvIN.CHILD Then
                    SceneController = Nothing
                    Try
                        SceneController = dvIN.GetParent()
                    Catch ex As Exception
                        SceneController = Nothing
                    End Try
                    If SceneController Is Nothing Then Return "(B) Could not find parent controller Z-Wave device for " & DeviceName(dvIN.dvRef)

                    ' Fast path: if the child passed in is itself the requested button, the search
                    ' for sibling button devices is skipped.
                    If button > 0 Then
                        If dvIN.ZWData.CommandClass = Command_Classes.SCENE_CONTROLLER_CONF AndAlso dvIN.ZWData.Scene_Button = button Then
                            ReDim btnDevice(0)
                            btnDevice(0) = dvIN
                            GoTo jLoadButtons
                        End If
                    End If

                Else
                    ' A root device passed in is treated as the controller itself.
                    SceneController = dvIN
                    If SceneController Is Nothing Then Return "(D) Could not find parent controller Z-Wave device for " & DeviceName(dvIN.dvRef)
                End If

                Dim tmpDevice() As clsZWaveDevice = Nothing
                Dim tmpBtnDevice As New List(Of clsZWaveDevice)

                'See if child button devices have been added to controller
                If SceneController.HSDV.AssociatedDevices_Count(Globals.hs) < 1 Then Return "There are no button devices associated with this controller.(1)  Please Re-Sync the controller."

                ' Every device that shares the controller's node id is a candidate. Only scene
                ' controller configuration entries with a button number above 0 are kept.
                tmpDevice = Find_Devices_Using_ZWave_NodeID(SceneController.Node_ID)
                If tmpDevice Is Nothing Then Return "There are no button devices associated with this controller.(2)  Please Re-Sync the controller."
                If tmpDevice.Length < 1 Then Return "There are no button devices associated with this controller.(3)  Please Re-Sync the controller."

                ' Example: with button = 3, the loop keeps the first candidate whose Scene_Button
                ' is 3 and stops. With button = 0, every numbered button is kept.
                For z = 0 To tmpDevice.Length - 1
                    If tmpDevice(z).ZWData.CommandClass = Command_Classes.SCENE_CONTROLLER_CONF Then
                        If tmpDevice(z).ZWData.Scene_Button > 0 Then
                            If button > 0 Then
                                If tmpDevice(z).ZWData.Scene_Button = button Then
                                    tmpBtnDevice.Add(tmpDevice(z))
                                    Exit For
                                End If
                            Else
                                tmpBtnDevice.Add(tmpDevice(z))
                            End If
                        End If
                    End If
                Next
                btnDevice = tmpBtnDevice.ToArray

                If btnDevice Is Nothing Then Return "There are no button devices associated with this controller.(4)  Please Re-Sync the controller."
                If btnDevice.Length < 1 Then Return "There are no button devices associated with this controller.(5)  Please Re-Sync the controller."

jLoadButtons:
                'loop each button
                Dim var As clsZWaveDevice
                For i = 0 To btnDevice.Length - 1
                    var = btnDevice(i)
                    If var Is Nothing Then Continue For
                    ' Only child scene controller configuration devices are processed. Anything
                    ' else in the list is skipped.
                    If Not var.CHILD Then Continue For
                    If var.ZWData.CommandClass <> Command_Classes.SCENE_CONTROLLER_CONF Then Continue For

                    If var.ZWData.Scene_Button = 0 Then
                        'is the root ZWaveClass a controller itself?
                        If IsSceneControllerButton(var) Then Continue For
                    End If

                    ' Captured here because the name is also checked at the end of the loop body.
                    SceneName = var.ZWData.Scene.SceneName

                    ' A button bound to a saved, named, non-manual scene keeps its stored scene.
                    ' It is logged and not re-read from the device.
                    If Not var.ZWData.Scene.IsManual Then
                        If Not String.IsNullOrEmpty(var.ZWData.Scene.SceneName.Trim) Then
                            Dim MyScene As clsZWScene = Nothing
                            Try
                                MyScene = var.ZWData.Scene
                            Catch ex As Exception
                                MyScene = Nothing
                            End Try
                            If MyScene IsNot Nothing Then
                                LogInfo("Device " & DeviceName(var.dvRef) & ", button " & var.ZWData.Scene_Button.ToString & " is configured to use Saved Scene " & var.ZWData.Scene.SceneName)
                                Continue For
                            End If
                        End If
                    End If

                    LogInfo("Getting scene configuration for device " & DeviceName(var.dvRef) & ", button " & var.ZWData.Scene_Button.ToString)
                    ' Configuration for every button is read through the controller's own
                    ' interface.
                    zAPI = SceneController.API()

                    '** get scene configuration from controller
                    Dim bytReport() As Byte = zAPI.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_GET(SceneController, var.ZWData.Scene_Button)
                    ' A Nothing reply is replaced with a one-byte array so the length test below
                    ' handles it as a failed read.
                    If bytReport Is Nothing Then ReDim bytReport(0)

                    'bytReport(0) = NodeID of the device
                    'bytReport(1) = Group_ID (Button ID)
                    'bytReport(2) = Scene ID (1-255)
                    'bytReport(3) = Light State
                    'bytReport(4) = dim rate (0-255 seconds directly to the target value)

                    If bytReport.Length < 6 Then
                        ' Returning here abandons any buttons not yet processed.
                        LogWarning("Unable to contact controller to retrieve scene configuration")
                        Return "Unable to contact controller to retrieve scene configuration"
                    End If

                    '*** get scene associations (usually these are devices that are turned ON/OFF by the scene controller button)
                    If Associations_Need_Updating(SceneController, var.ZWData.Scene_Button) Then
                        ' Associations are read from the device only when
                        ' Associations_Need_Updating says so. Multi-channel association is used
                        ' when the controller supports it.
                        LogInfo("Getting scene associations for device " & DeviceName(SceneController) & ", button " & var.ZWData.Scene_Button.ToString)
                        AssociationReturn = zAPI.App.ASSOCIATION_ASSOCIATIONS_GET(SceneController, var.ZWData.Scene_Button, SceneController.ZWRoot.CheckClass(Command_Classes.MULTI_CHANNEL_ASSOCIATION))
                    Else
                        ' Otherwise the reply is built from the cached association group for this
                        ' button, with its max node count and member list.
                        AssociationReturn.Success = True
                        AssociationReturn.GroupID = var.ZWData.Scene_Button
                        AssociationReturn.MaxNodes = SceneController.ZWRoot.Associations(AssociationReturn.GroupID).MaxThisGroup
                        AssociationReturn.NodeList = SceneController.ZWRoot.Associations(AssociationReturn.GroupID).Associations.ToArray()
                    End If

                    ' A failed or empty-listed association result also ends the whole call.
                    If Not AssociationReturn.Success Or AssociationReturn.NodeList Is Nothing Then
                        LogWarning("Device did not return enough information for scene configuration")
                        Return "Device did not return enough information for scene configuration"
                    End If

                    '*** update the scene object with this new information
                    Dim IsLink_CntrlIF As Boolean = False       'does this scene control our controller?
                    Dim NodeData As clsZWSceneData = Nothing    '(scene settings based on nodeID)
                    Dim intAssociatedNodeID As Integer
                    ' Each valid associated node gets a fresh clsZWSceneData. Its Level is 255
                    ' whenever the real level cannot or should not be read.
                    For m = 0 To AssociationReturn.NodeList.Length - 1
                        If ValidNode(AssociationReturn.NodeList(m).Node) Then

                            intAssociatedNodeID = AssociationReturn.NodeList(m).Node
                            Dim AssociatedNodeID As Byte = AssociationReturn.NodeList(m).Node

                            NodeData = New clsZWSceneData       'Create a new clsZWSceneData for every group association
                            NodeData.NodeID = intAssociatedNodeID

                            '*** get the current light level for the device
                            Dim AssociatedDevice As clsZWaveDevice = Find_Root_Device_Using_ZWave_NodeID(intAssociatedNodeID)
                            Dim AssociatedDeviceName As String = "Node " & intAssociatedNodeID.ToString

                            If AssociatedDevice IsNot Nothing Then
                                AssociatedDeviceName = DeviceName(AssociatedDevice)
                                NodeData.dvRef = AssociatedDevice.dvRef
                            End If

                            ' Level stays 255 for an invalid node, a node missing from ZWMain's
                            ' local list or not existing there, and the controller interface
                            ' itself.
                            If InvalidNode(intAssociatedNodeID) Then
                                NodeData.Level = 255
                            Else
                                If ZWMain Is Nothing OrElse ZWMain.LocalRoot(intAssociatedNodeID) Is Nothing Then
                                    NodeData.Level = 255
                                Else
                                    If Not ZWMain.LocalRoot(intAssociatedNodeID).Exists Then
                                        NodeData.Level = 255
                                    Else
                                        If IsControllerInterface(AssociatedNodeID) Then
                                            NodeData.Level = 255
                                        Else
                                            LogInfo("Getting scene setting for " & AssociatedDeviceName)

                                            ' Nodes supporting Scene Actuator Configuration are
                                            ' asked for their stored setting. Index 3 of the
                                            ' controller reply is passed as the scene id, and
                                            ' index 3 of that node's reply becomes Level.
                                            If AssociatedDevice IsNot Nothing AndAlso AssociatedDevice.ZWData IsNot Nothing AndAlso AssociatedDevice.ZWRoot.CheckClass(Command_Classes.SCENE_ACTUATOR_CONF) Then

                                                '*** query the node for the current value and the scene configuration
                                                zAPI = Globals.DM.GetNodeIF(intAssociatedNodeID, MyNetwork.HomeID)
                                                Dim bytTemp() As Byte = zAPI.App.SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_GET(intAssociatedNodeID, MyNetwork.HomeID, bytReport(3))
                                                If bytTemp Is Nothing Then
                                                    LogWarning("Unable to contact " & AssociatedDeviceName & " to retrieve scene settings")
                                                    ' Recorded but not fatal. The method keeps going and
                                                    ' returns the last such message at the end.
                                                    sMsg = "Unable to contact " & AssociatedDeviceName & " to retrieve scene settings"
                                                    NodeData.Level = 255
                                                Else
                                                    'bytTemp(0) = NodeID of the device
                                                    'bytTemp(1) = not used
                                                    'bytTemp(2) = SceneID (1-255)
                                                    'bytTemp(3) = Light State
                                                    'bytTemp(4) = dim rate (0-255 seconds directly to the target value)
                                                    NodeData.Level = bytTemp(3)
                                                End If
                                            Else
                                                '*** query the node (usually a sitting device)
                                                NodeData.NonSceneCapable = True
                                                ' Nodes without scene actuator support are flagged
                                                ' NonSceneCapable, and their current level is polled
                                                ' instead. A failed or impossible poll gives 255.
                                                If AssociatedDevice Is Nothing Then
                                                    NodeData.Level = 255    'we will try the associated node in the scene trigger proces
                                                Else
                                                    zAPI = AssociatedDevice.API()
                                                    ' Falls back to the main interface when the device
                                                    ' reports no interface of its own.
                                                    If zAPI Is Nothing Then zAPI = ZWMain
                                                    Dim result As IPlugInAPI.PollResultInfo = zAPI.Request_Node_Level(AssociatedDevice)
                                                    If result.Result = IPlugInAPI.enumPollResult.OK Then
                                                        NodeData.Level = result.Value
                                                    Else
                                                        NodeData.Level = 255    'we will try the associated node in the scene trigger proces
                                                    End If
                                                End If
                                            End If
                                        End If


                                    End If
                                End If
                            End If

                            ' When the network lookup for the controller node is below 1 or equal
                            ' to 254, the main interface's node id is compared. Otherwise the
                            ' looked-up value is compared.
                            If MyNetwork(SceneController.Node_ID) < 1 Or MyNetwork(SceneController.Node_ID) = 254 Then
                                If AssociatedNodeID = ZWMain.CTRL_Node Then IsLink_CntrlIF = True
                            Else
                                If AssociatedNodeID = MyNetwork(SceneController.Node_ID) Then IsLink_CntrlIF = True
                            End If

                            ' only store node data for scenes that we are adding to the scene system
                            ' if done now, these will be imported later in the part about if valid scene in HomeSeer database
                            If NodeData IsNot Nothing AndAlso ValidNode(NodeData.NodeID) Then

                                ' Merging keeps user settings. If the scene already has an entry
                                ' for this node, its Delay is carried over, and so is its dvRef
                                ' when none was found. The old entry is then deleted and replaced,
                                ' so each node appears once.
                                Dim TempScene As clsZWSceneData = Nothing
                                Try
                                    If ValidNode(intAssociatedNodeID) Then TempScene = var.ZWData.Scene.NodeData(AssociatedNodeID)
                                Catch ex As Exception
                                    TempScene = Nothing
                                End Try

                                If TempScene Is Nothing Then
                                    var.ZWData.Scene.AddDevice(NodeData)
                                Else
                                    NodeData.Delay = TempScene.Delay
                                    If NodeData.dvRef = 0 Then NodeData.dvRef = TempScene.dvRef
                                    var.ZWData.Scene.NodeDataDelete(AssociatedNodeID)
                                    var.ZWData.Scene.AddDevice(NodeData)
                                End If
                            End If

                        Else
                            intAssociatedNodeID = -1
                        End If

                    Next

                    Dim bLinkToZWCS As Boolean = False
                    ' Index 3 of the controller reply becomes HomeScene and index 4 becomes
                    ' RampRate.
                    var.ZWData.Scene.HomeScene = bytReport(3) 'homeseer scene
                    var.ZWData.Scene.RampRate = bytReport(4) 'homeseer ramp rate


                    ' The network object is reused across buttons and fetched again only when its
                    ' HomeID differs from the button's.
                    If NET IsNot Nothing Then
                        If NET.HomeID <> var.HomeID Then
                            NET = Globals.DM.Network_Get(var.HomeIDRaw)
                        End If
                    Else
                        NET = Globals.DM.Network_Get(var.HomeIDRaw)
                    End If
                    If NET Is Nothing Then
                        bLinkToZWCS = False
                    Else
                        ' When there is no network object, this is treated the same as gNoHSZWave
                        ' being False.
                        bLinkToZWCS = NET.gNoHSZWave
                    End If

                    If Not bLinkToZWCS Then
                        '*** determine if the scene is controlling our controller (?)
                        For zz = 0 To AssociationReturn.NodeList.Length - 1

                            ' Same node comparison as earlier, applied here to every entry in the
                            ' association list.
                            If MyNetwork(SceneController.Node_ID) < 1 Or MyNetwork(SceneController.Node_ID) = 254 Then
                                If AssociationReturn.NodeList(zz).Node = ZWMain.CTRL_Node Then
                                    IsLink_CntrlIF = True
                                    Exit For
                                End If
                            Else
                                If AssociationReturn.NodeList(zz).Node = MyNetwork(SceneController.Node_ID) Then
                                    IsLink_CntrlIF = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If


                    If SceneName Is Nothing Then SceneName = ""

                    'only create a scene in HomeSeer if it does not exist
                    If Not String.IsNullOrEmpty(SceneName.Trim) Then
                        If var.ZWData.Scene.HomeScene > 0 And var.ZWData.Scene.HomeScene < 256 Then
                            If Not var.ZWData.Scene.IsManual Then
                                If Not String.IsNullOrEmpty(var.ZWData.Scene.SceneName.Trim) Then

                                    '*** get scene data from Homeseer
                                    If MyNetwork.Scene_Count = 0 Then
                                        '*** we will have a problem if the user has not mapped the ZWCS scenes

                                    Else
                                        Dim ExistingScene As clsZWScene = Nothing
                                        Try
                                            ExistingScene = var.ZWData.Scene
                                        Catch ex As Exception
                                            ExistingScene = Nothing
                                        End Try

                                        If ExistingScene IsNot Nothing Then
                                            'now add the parameters of the exisitng scene to our new scene.  No matter if the scene was imported into HomeSeer or not
                                            '*** note that the Json portion has already been deleted, and then added back in (AddDevice(NodeData)
                                            var.ZWData.Scene.Clear()
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If


                Next i

            Catch ex As Exception
                ' Any unexpected failure ends the call with this message, and the scene changes
                ' for buttons already processed stay in place.
                LogError("LoadSceneControllerInfo error, : " & ex.Message & ", " & ex.Source)
                Return "LoadSceneControllerInfo error, " & ex.Message
            End Try

            ' Empty unless some associated node could not be contacted.
            Return sMsg

        End Function

        ''' <summary>
        ''' Converts a manufacturer id to its short name through the ZW_Company.MFG type. It returns
        ''' "" when the name is missing, blank, or the lookup throws.
        ''' </summary>
        Friend Shared Function MfgIDToString(id As Integer) As String

            Dim sMfg As String = ""

            ' The integer id is converted to the MFG type before the name is looked up.
            Dim tmfg As ZW_Company.MFG = id

            Try
                sMfg = tmfg.ShortName
            Catch ex As Exception
                LogDebug("Exception getting MFG to String: " & ex.Message)
            End Try

            If sMfg Is Nothing Then sMfg = ""
            ' Whitespace-only names are turned into "".
            If String.IsNullOrEmpty(sMfg.Trim()) Then Return ""

            Return sMfg

        End Function

        ''' <summary>
        ''' Derives node speed. Bit 0 of the second byte means 100 kbit/s and takes priority.
        ''' Otherwise bits 3 to 5 of NodeCap are used, where value 1 means 9600 and value 2 means
        ''' 40000, and anything else gives Unknown.
        ''' </summary>
        Friend Shared Function NodeSpeed(NodeCap As Byte, reserved As Byte) As ZWave_Node_Speed

            'Node Capability [0-2] Node Speed
            '0 Reserved
            '1 9 600 bits / second
            '2 40 000 bits / second
            '3-7 Reserved
            '[3-5] Node Speed
            'Routing Slave / Routing End Node (Version 2+)

            If (reserved And 1) <> 0 Then Return ZWave_Node_Speed.Speed_100000

            ' Example: NodeCap 0x93 And 0x38 = 0x10 = 2 << 3, so 40000. NodeCap 0x0B gives 0x08,
            ' so 9600.
            Select Case NodeCap And &H38

                Case 1 << 3 : Return ZWave_Node_Speed.Speed_9600
                Case 2 << 3 : Return ZWave_Node_Speed.Speed_40000
                Case Else : Return ZWave_Node_Speed.Unknown

            End Select

        End Function


        ''' <summary>
        ''' Multicasts one payload to many nodes. With one interface it sends everything through
        ''' ZWMain. Otherwise it groups nodes by the interface that serves them and sends one
        ''' multicast per group. S2FollowUp is passed to every send, and the response frame is not
        ''' inspected.
        ''' </summary>
        Friend Function SEND_DATA_MULTI_by_Interface(ByVal Nodes() As Byte, ByVal byteData As Byte(), ByVal Length As Integer, ByVal NoSingleCasts As Boolean, ByRef S2FollowUp As Boolean) As Boolean
            Dim q As New zwque_entry

            SEND_DATA_MULTI_by_Interface = False    'assume we will fail
            Dim zAPI As ZWaveAPI = Nothing

            LogDebug("SEND RAW BYTES MULTICAST, nodeid: " & ZWaveAPI.Debug_Frame(Nodes))

            Dim result As ZW_Response_Frame_Keys 'response
            ' Nothing returns False, while an empty list returns True with nothing sent.
            If Nodes Is Nothing Then Return False
            If Nodes.Count < 1 Then Return True

            ' With a single interface, an exception is the only failure reported, as False.
            If MyNetwork.GetStuff.IFace_Count = 1 Then
                zAPI = ZWMain

                Try
                    result = zAPI.FUNC_ID_ZW_SEND_DATA_MULTI(Nodes, byteData, ZW_ControllerConst.transmit_options_values.TRANSMIT_NO_OPTIONS, False, S2FollowUp)
                Catch ex As Exception
                    LogError("Z-Wave SEND_DATA_MULTI_by_Interface failed, " & ex.Message)
                    Return False
                End Try

            Else

                Dim HID As String = MyNetwork.HomeID


                ' Groups are keyed by each interface's controller node id. Nodes served by the
                ' same interface end up in one list.
                Dim API_AND_NODE As New Hashtable
                For Each z As Byte In Nodes

                    zAPI = Globals.DM.GetNodeIF(z, HID)

                    ' The updated group record is written back by removing and re-adding its key.
                    If API_AND_NODE.ContainsKey(zAPI.CTRL_Node) Then
                        Dim sw As API_and_Nodes = API_AND_NODE(zAPI.CTRL_Node)
                        If sw.Nodes Is Nothing Then sw.Nodes = New List(Of Byte)
                        sw.Nodes.Add(z)
                        API_AND_NODE.Remove(zAPI.CTRL_Node)
                        API_AND_NODE.Add(zAPI.CTRL_Node, sw)
                    Else
                        Dim sw As New API_and_Nodes
                        sw.API = zAPI
                        sw.Nodes = New List(Of Byte)
                        sw.Nodes.Add(z)
                        API_AND_NODE.Add(zAPI.CTRL_Node, sw)
                    End If

                Next

                ' The order in which groups are sent follows Hashtable enumeration and is not
                ' fixed.
                For Each z As DictionaryEntry In API_AND_NODE

                    Dim sw As API_and_Nodes = z.Value

                    If sw.API Is Nothing Then Continue For
                    If sw.Nodes Is Nothing Then Continue For
                    If sw.Nodes.Count < 1 Then Continue For

                    Try
                        result = sw.API.FUNC_ID_ZW_SEND_DATA_MULTI(sw.Nodes.ToArray, byteData, ZW_ControllerConst.transmit_options_values.TRANSMIT_NO_OPTIONS, False, S2FollowUp)
                    Catch ex As Exception
                        ' A failure on one interface is logged, and the remaining groups are still
                        ' sent.
                        LogError("Z-Wave SEND_DATA_MULTI_by_Interface failed to interface " & sw.API.gFriendlyName & ", " & ex.Message)
                    End Try
                Next

            End If

            ' Reached after any multi-interface run regardless of individual send failures, and
            ' after a single-interface send that did not throw.
            Return True

        End Function
#End Region

    End Class
End Namespace
