' Builds an HTML audit of scene controller buttons and queues and handles incoming Z-Wave node
' change events. LoadSceneControllerInfo_ForAudit resolves the controller, walks its scene
' controller button children and appends to a shared StringBuilder what HomeSeer has stored for
' each button, followed by the scene ID, ramp rate and member levels read back from the controller
' and its associated nodes. NodeChangeEvent is the producer side of a queue: it lazily creates the
' ConcurrentQueue, the AutoResetEvent and the worker thread, enqueues each event and signals.
' NodeChangeEvent_Proc drains that queue one item at a time into NodeChangeEvent_Real.
' NodeChangeEvent_LevelChange turns start/stop level change messages from one device type into a
' level update and saves the device.
Imports HomeSeerAPI
Imports HSPI_ZWave.Web_UI_Util
Imports System.Collections.Concurrent
Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums


Namespace HSPI_ZWave
    Partial Class clsZwave


        Friend Sub LoadSceneControllerInfo_ForAudit(ByRef dvIN As clsZWaveDevice, ByRef bup As Text.StringBuilder, ByVal Priority As Boolean)
            ' With no output buffer there is nothing to write to, so the audit is skipped
            ' silently.
            If bup Is Nothing Then Exit Sub
            Dim nNodeID As Integer = dvIN.Node_ID
            Dim sSceneString As String = ""
            Dim sSceneActuatorString As String = ""
            Dim dvParent As clsZWaveDevice = Nothing
            Dim bouRaisedInfo As Boolean = False
            Dim Associations As ZW_ConstantsEnums.Get_Associations_Return = Nothing

            ' A button child is audited through its parent, because the parent holds the node ID,
            ' the associations and the API used for the controller; any other device is treated as
            ' the master itself.
            If IsSceneControllerButton(dvIN) And dvIN.CHILD Then
                dvParent = dvIN.GetParent
                If dvParent Is Nothing Then
                    bup.Append(HTML_StartFont("#FF0000") & "The parent device for this node could not be found.</font>")
                    Exit Sub
                End If
            Else
                dvParent = dvIN 'this is the master device
            End If

            Dim dvs() As clsZWaveDevice = Nothing
            Dim dvsHS() As clsZWaveDevice = Nothing
            Try
                ' Gets every device sharing the controller's node ID, meaning the controller and
                ' its button children; both a null and an empty result end the audit with a
                ' re-sync hint.
                dvs = Find_Devices_Using_ZWave_NodeID(dvParent.Node_ID)
                If dvs Is Nothing Then
                    bup.Append(HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                    Exit Sub
                End If
                If dvs.Length < 1 Then
                    bup.Append(HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                    Exit Sub
                End If

                ' dvsHS refers to the same array as dvs, so these checks repeat the ones above on
                ' the same data.
                dvsHS = dvs
                If dvsHS Is Nothing Then
                    bup.Append(HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                    Exit Sub
                End If
                If dvsHS.Length < 1 Then
                    bup.Append(HTML_StartFont("#FF0000") & "There are no button devices associated with this controller. Please Re-Sync the controller.</font>")
                    Exit Sub
                End If

                ' Each device is filtered down to child devices of class SCENE_CONTROLLER_CONF.
                ' Every button that passes then goes through the Saved, Get and Manual Scene
                ' sections, which decide bouRaisedInfo, before its live configuration is read from
                ' the controller.
                For t As Integer = 0 To dvsHS.Length - 1
                    Dim dvChild As clsZWaveDevice = dvsHS(t)
                    If dvChild Is Nothing Then
                        GoTo NextButton
                    End If

                    ' Devices of other classes, such as the controller itself, jump straight to
                    ' the separator at NextButton.
                    If dvChild.ZWData.CommandClass <> CommandClasses.Types.SCENE_CONTROLLER_CONF Then
                        GoTo NextButton
                    End If
                    If dvChild.CHILD = False Then
                        GoTo NextButton
                    End If

                    ' Reset for each button so the "Has No Manual or Saved Scene" warning reflects
                    ' only this button.
                    bouRaisedInfo = False

                    Dim nArrayByteOut() As Byte = Nothing
                    Try
                        ' The saved scene path needs four things: the scene is not manual, it has
                        ' a non-blank name, HomeScene is in 1..255, and the network has at least
                        ' one saved scene.
                        If dvChild.ZWData.Scene.IsManual = False Then
#Region "Saved Scene"
                            If String.IsNullOrEmpty(dvChild.ZWData.Scene.SceneName.Trim()) = False Then
                                'yes we have a scene name
                                If dvChild.ZWData.Scene.HomeScene > 0 And dvChild.ZWData.Scene.HomeScene < 256 Then
                                    'yes we have an assigned scene
                                    If MyNetwork.Scene_Count = 0 Then
                                        'no scenes saved in homeseer, so skip
                                    Else
                                        Dim scene As clsZWScene = Nothing
                                        ' Any exception while reading the scene is treated as
                                        ' having no scene.
                                        Try
                                            scene = dvChild.ZWData.Scene
                                        Catch ex As Exception
                                            'ignore execption and return a null scene
                                            scene = Nothing
                                        End Try

                                        ' On success the button is reported and displayed, then
                                        ' GoTo skipinfo bypasses the Get and Manual sections. If
                                        ' scene is Nothing, the code falls through and
                                        ' Scene_KeepManual is called instead.
                                        If scene IsNot Nothing Then
                                            bup.Append(HTML_StartFont("#000080") & AddNBSP(6) & "Device " & Util.DeviceName(dvChild) & ", button " & dvChild.ZWData.Scene_Button.ToString & " is configured to use Saved Scene " & dvChild.ZWData.Scene.SceneName & "</font>")
                                            bouRaisedInfo = True
                                            DisplaySavedScene_ForAudit(dvChild, scene, bup)
                                            GoTo skipinfo
                                        End If 'scene is not nothing
                                        'no scene available - keep it manual
                                        dvChild.ZWData.Scene_KeepManual()
                                    End If 'no scenes saved
                                End If
                            End If
#End Region
                        End If
                    Catch ex As Exception
                        ' Each section has its own handler, so a failure here is written into the
                        ' report and the remaining sections for this button still run.
                        bup.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000"))
                        bup.Append("Exception in Saved Scene section of Scene Controller Audit: " & ex.Message)
                        bup.Append("</font><br>" & vbCrLf)
                    End Try

                    Try
                        ' A scene object with no entries means HomeSeer holds nothing for the
                        ' button, so the HomeSeer association is queried. A True result counts as
                        ' having raised info.
                        If dvChild.ZWData.Scene IsNot Nothing AndAlso dvChild.ZWData.Scene.Count = 0 Then
#Region "Get Scene"
                            'no scene information, get from HomeSeer
                            If MyNetwork.gZWave Is Nothing Then
                                'skip this
                            Else
                                ' Scene controller buttons use their button number as the
                                ' association group; any other device uses group 1.
                                Dim nButtonNumber As Byte = 0
                                If IsSceneControllerButton(dvChild) Then
                                    nButtonNumber = dvChild.ZWData.Scene_Button
                                Else
                                    nButtonNumber = 1
                                End If
                                If dvChild.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(dvChild, nButtonNumber, False, False) = True Then
                                    bouRaisedInfo = True
                                End If
                            End If
#End Region
                        End If
                    Catch ex As Exception
                        bup.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000"))
                        bup.Append("Exception in Scene check section of Scene Controller Audit: " & ex.Message)
                        bup.Append("</font><br>" & vbCrLf)
                    End Try

                    Try
                        ' The manual scene path runs only when the scene has entries. Each entry
                        ' is checked before the scene is shown.
                        If dvChild.ZWData.Scene.IsManual = True AndAlso dvChild.ZWData.Scene.Count > 0 Then
#Region "Manual Scene"
                            'ensure the underlying devices are still available
                            Dim bouOK As Boolean = True
                            ' Each non-null entry must have a valid node ID. It must also either
                            ' resolve through the device manager by dvRef, or have no dvRef and be
                            ' the controller interface. The first entry that fails sets bouOK to
                            ' False and stops the check.
                            For Each sceneData As clsZWSceneData In dvChild.ZWData.Scene.AllSceneData_Array()
                                If sceneData Is Nothing Then Continue For
                                If ZWave_Utils.InvalidNode(sceneData.NodeID) Then
                                    bouOK = False
                                    Exit For
                                End If
                                If sceneData.dvRef < 1 Then
                                    'device referenced by node
                                    If IsControllerInterface(sceneData.NodeID) Then
                                    Else
                                        'no device reference and not homeseer
                                        bouOK = False
                                        Exit For
                                    End If
                                Else
                                    'device referenced by ID
                                    Dim dvRef As clsZWaveDevice = Nothing
                                    Try
                                        ' A lookup exception is handled the same as a missing
                                        ' device.
                                        dvRef = Globals.DM.Device_Get(sceneData.dvRef)
                                    Catch ex As Exception
                                        dvRef = Nothing
                                    End Try
                                    If dvRef Is Nothing Then
                                        'invalid device reference
                                        bouOK = False
                                        Exit For
                                    End If
                                End If
                            Next

                            ' If every member checks out, the manual scene is reported as stored.
                            If bouOK Then
                                bup.Append(HTML_StartFont("#000080") & AddNBSP(6) & "Device " & Util.DeviceName(dvChild) & ", button " & dvChild.ZWData.Scene_Button.ToString & " is configured for a Manual Scene</font>")
                                bouRaisedInfo = True
                                DisplayManualScene_ForAudit(dvChild, bup)
                            Else
                                ' Otherwise the parent's HomeSeer association for this button's
                                ' group is checked, with the caller's Priority flag. On True the
                                ' manual scene is still shown, and HomeSeer is listed as a member.
                                If dvParent IsNot Nothing Then
                                    If dvParent.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(dvParent, dvChild.ZWData.Scene_Button, Priority, False) = True Then
                                        bup.Append(HTML_StartFont("#000080") & AddNBSP(6) & "Device " & Util.DeviceName(dvChild) & ", button " & dvChild.ZWData.Scene_Button.ToString & " is configured for a Manual Scene</font>")
                                        bouRaisedInfo = True
                                        DisplayManualScene_ForAudit(dvChild, bup)
                                        bup.Append(AddNBSP(10) & "Scene Member: " & HTML_StartFont("#008000") & "HomeSeer</font><br>" & vbCrLf & vbCrLf)
                                    End If
                                End If
                            End If
                        End If
#End Region
                    Catch ex As Exception
                        bup.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000"))
                        bup.Append("Exception in Manual Scene section of Scene Controller Audit: " & ex.Message)
                        bup.Append("</font><br>" & vbCrLf)
                    End Try


                    ' Cleared so the controller read below starts from nothing.
                    nArrayByteOut = Nothing
#Region "Get Scene and Dim Info"
' Reached either by falling through or by the GoTo from a saved scene. This section always runs
' for a qualifying button.
skipinfo:
                    Try 'Get Scene and Dim Info
                        If bouRaisedInfo = False Then
                            bup.Append(HTML_StartFont("#FF0000") & AddNBSP(6) & "Device " & Util.DeviceName(dvChild) & ", button " & dvChild.ZWData.Scene_Button.ToString & " Has No Manual or Saved Scene in the HomeSeer Device.</font><br>" & vbCrLf & vbCrLf)
                        End If
                        ' The header line is left open, because the scene ID and ramp rate text is
                        ' appended to it further down.
                        bup.Append(HTML_StartFont("#000080") & AddNBSP(6) & "Device " & Util.DeviceName(dvChild) & ", button " & dvChild.ZWData.Scene_Button.ToString & " Configuration Data from the Controller:</font>" & vbCrLf)
                        ' The button's configuration is read from the controller. Byte 3 of the
                        ' reply is used as the scene ID and byte 4 as the ramp rate, and fewer
                        ' than six bytes counts as a failure.
                        nArrayByteOut = dvChild.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_GET(dvChild, dvChild.ZWData.Scene_Button)
                        ' A null reply becomes a one-byte array, so the single length check covers
                        ' both null and short replies.
                        If nArrayByteOut Is Nothing Then ReDim nArrayByteOut(0)
                        If nArrayByteOut.Length < 6 Then
                            bup.Append("<br>" & vbCrLf)
                            bup.Append(HTML_StartFont("#FF0000") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & Util.DeviceName(dvChild) & ", button " & dvChild.ZWData.Scene_Button.ToString & " ACTUAL SCENE INFORMATION COULD NOT BE RETRIEVED.</font><br>" & vbCrLf & vbCrLf)
                            ' Exit Sub here ends the whole audit: later buttons are not reported,
                            ' and the NextButton separator is skipped.
                            Exit Sub
                        End If

                        'next get the association data from the controller
                        If Util.Associations_Need_Updating(dvParent, dvChild.ZWData.Scene_Button) Then
                            Associations = dvParent.API.App.ASSOCIATION_ASSOCIATIONS_GET(dvParent, dvChild.ZWData.Scene_Button, dvParent.ZWRoot.CheckClass(CommandClasses.Types.MULTI_INSTANCE_ASSOCIATION))
                        Else
                            Associations.Success = True
                            Associations.GroupID = dvChild.ZWData.Scene_Button
                            Associations.MaxNodes = dvParent.ZWRoot.Associations(Associations.GroupID).MaxThisGroup
                            Associations.NodeList = dvParent.ZWRoot.Associations(Associations.GroupID).Associations.ToArray
                        End If

                        ' A failed request or a missing node list ends the whole audit, in the
                        ' same way as the short configuration reply above.
                        If Associations.Success = False Or Associations.NodeList Is Nothing Then
                            bup.Append("<br>" & vbCrLf)
                            bup.Append(HTML_StartFont("#FF0000") & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Device " & Util.DeviceName(dvChild) & ", button " & dvChild.ZWData.Scene_Button.ToString & " ASSOCIATED NODE INFORMATION COULD NOT BE RETRIEVED.</font><br>" & vbCrLf & vbCrLf)
                            Exit Sub
                        End If

                        Dim sRampRate As String = ""
                        ' Ramp rate decoding: 0 is instant, 1..127 is seconds, and 128..254 is
                        ' minutes counted from 127, so a byte of 130 reads as "3 Minutes". 255
                        ' means the device default.
                        Dim nRampRate As Int32 = Convert.ToInt32(nArrayByteOut(4))

                        If nRampRate = 0 Then
                            sRampRate = "Instant"
                        ElseIf nRampRate >= 1 AndAlso nRampRate <= 127 Then
                            sRampRate = Convert.ToInt32(nArrayByteOut(4)).ToString & " Seconds"
                        ElseIf nRampRate >= 128 AndAlso nRampRate <= 254 Then
                            sRampRate = (Convert.ToInt32(nArrayByteOut(4)) - 127).ToString & " Minutes"
                        ElseIf nRampRate = 255 Then
                            sRampRate = "Device Default"
                        End If

                        bup.Append(" Scene ID " & nArrayByteOut(3).ToString & ", with a Ramp Rate of " & sRampRate & ", and has these nodes in the scene: <br>" & vbCrLf & vbCrLf)

                        Dim sNodeString As String = ""
                        Dim bouUseScene As Boolean = False
                        Dim nNode As Integer

                        Dim since As String = ""
                        Dim sdimString As String = ""

                        ' Each associated node with a valid ID is listed as a scene member.
                        ' Invalid entries only set nNode to -1 and add no output.
                        For u As Integer = 0 To Associations.NodeList.Length - 1
                            If ZWave_Utils.ValidNode(Associations.NodeList(u).Node) = True Then
                                nNode = Associations.NodeList(u).Node
                                ' sNodeString builds a comma list such as "5-,12-" from the valid
                                ' node IDs.
                                If sNodeString <> "" Then sNodeString &= ","
                                sNodeString &= Associations.NodeList(u).Node.ToString & "-"

                                'now find out how this device is scened
                                Dim dvAssoc As clsZWaveDevice = Find_First_Device_Using_ZWave_NodeID(CType(nNode, Byte))
                                If dvAssoc Is Nothing Then
                                    since = ""
                                    'no device ref
                                    since = Get_ZWave_Node_Reference(CByte(nNode))
                                    ' A node with no device gets its reference text. That text is
                                    ' shown green unless it contains "INVALID".
                                    If since.ToUpper.Contains("INVALID") = False Then
                                        since = HTML_StartFont("#008000") & since & "</font>"
                                    End If
                                    bup.Append(AddNBSP(9) & "Scene Member: " & since & "<br>" & vbCrLf & vbCrLf)
                                Else
                                    since = ""
                                    since = Get_ZWave_Node_Reference(dvAssoc.Node_ID)

                                    ' Only members supporting SCENE_ACTUATOR_CONF can report the
                                    ' level they store for this scene, so they are queried using
                                    ' the scene ID from byte 3 of the controller reply.
                                    If MyNetwork IsNot Nothing AndAlso _
                                        MyNetwork.NodeSupportsClass(dvAssoc, CommandClasses.Types.SCENE_ACTUATOR_CONF) = True Then
                                        'scene actuator conf class
                                        Dim scene() As Byte = Nothing
                                        scene = dvAssoc.API.App.SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_GET(dvAssoc.Node_ID, dvAssoc.HomeID, nArrayByteOut(3))
                                        If scene Is Nothing Then
                                            bup.Append(AddNBSP(9) & "Scene Member: " & since & "&nbsp;" & HTML_StartFont("#FF0000") & "FAILED to get scene settings.</font><br>" & vbCrLf & vbCrLf)
                                            ' A failed query is reported, and Continue For moves
                                            ' on to the next member. The audit itself continues.
                                            Continue For
                                        End If
                                        sdimString = ""
                                        ' Byte 3 of the actuator reply is the stored level. 0 is
                                        ' Off, 255 is On or Last Level and 99 is On Full; any
                                        ' other value is shown as a percentage, for example 40
                                        ' becomes "40&#37;", the HTML entity for "%".
                                        Select Case Convert.ToInt32(scene(3))
                                            Case 0
                                                sdimString = "Off"
                                            Case 255
                                                sdimString = "On or Last Level"
                                            Case 99
                                                sdimString = "On Full"
                                            Case Else
                                                sdimString = Convert.ToInt32(scene(3)).ToString & "&#37;"
                                        End Select
                                        bup.Append(AddNBSP(9) & "Scene Member: " & HTML_StartFont("#008000") & since & " to " & sdimString & "</font><br>" & vbCrLf & vbCrLf)
                                    Else
                                        'not scene actuator cap
                                        bup.Append(AddNBSP(9) & "Scene Member: " & HTML_StartFont("#008000") & since & " (Non-Scene capable device - cannot retrieve scene level information.)</font><br>" & vbCrLf & vbCrLf)
                                    End If
                                End If
                            Else
                                nNode = -1
                            End If
                        Next
                    Catch ex As Exception
                        ' An exception here is reported, and the loop still reaches NextButton for
                        ' this button.
                        bup.Append("<br>" & vbCrLf & HTML_StartFont("#FF0000"))
                        bup.Append("Exception in Scene Info and Level section of Scene Controller Audit: " & ex.Message)
                        bup.Append("</font><br>" & vbCrLf)
                    End Try
#End Region

' Filtered-out devices also arrive here, so every device in the list adds a blank-line separator.
NextButton:
                    bup.Append("<br>" & vbCrLf & vbCrLf)
                Next

            Catch ex As Exception
                ' A failure outside the per-section handlers stops the loop for all remaining
                ' buttons.
                bup.Append(HTML_StartFont("#FF0000") & "Scene Controller Info For Audit error, </font>" & ex.Message & "<br>" & vbCrLf)
            End Try
        End Sub


        ''' <summary>
        ''' Runs on the caller's thread and does only light work: it creates any missing shared
        ''' objects, copies the arguments into a queue item and signals the worker. All processing
        ''' happens later on NodeChangeEvent_Thread.
        ''' </summary>
        Friend Sub NodeChangeEvent(ByVal NodeID As Byte, ByVal Command_Class As CommandClasses.Types, ByVal InterfaceNode As Byte, ByVal Instance As Byte, ByVal PayLoad() As Byte, ByVal ReceiveFlags As ReceiveFlags)
            Try
                ' The event and the queue are created on first use, so the first incoming event
                ' sets up the pipeline.
                If (AREV_NodeChangeEvent Is Nothing) Then AREV_NodeChangeEvent = New AutoResetEvent(initialState:=False)
                If (NodeChangeEvent_Queue Is Nothing) Then NodeChangeEvent_Queue = New ConcurrentQueue(Of strNodeChangeEvent)

                Dim bouStartThread As Boolean = False
                ' A worker that has ended, for example after an exception in NodeChangeEvent_Proc,
                ' is replaced by a new thread on the next event.
                If NodeChangeEvent_Thread IsNot Nothing Then
                    If NodeChangeEvent_Thread.IsAlive = False Then bouStartThread = True
                Else
                    bouStartThread = True
                End If

                If bouStartThread = True Then
                    NodeChangeEvent_Thread = New Thread(AddressOf NodeChangeEvent_Proc)
                    NodeChangeEvent_Thread.Name = "NodeChangeEvent Thread"
                    NodeChangeEvent_Thread.Start()
                End If

                Dim nodeEvent As New strNodeChangeEvent

                nodeEvent.NodeID = NodeID
                nodeEvent.Command_Class = Command_Class
                nodeEvent.InterfaceNode = InterfaceNode
                nodeEvent.Instance = Instance
                ' The payload array is stored by reference in the queue item.
                nodeEvent.Payload = PayLoad
                nodeEvent.ReceiveFlags = ReceiveFlags

                NodeChangeEvent_Queue.Enqueue(nodeEvent)
                ' Wakes the worker from its wait in NodeChangeEvent_Proc.
                AREV_NodeChangeEvent.Set()
            Catch ex As Exception
                ' On failure the event is dropped and only a debug log records it.
                Util.LogDebugNC("Error, Exception queuing Node Change - a device change will be missed for node " & NodeID.ToString)
            End Try
        End Sub

        Friend Sub NodeChangeEvent_LevelChange(NodeID As Integer, StartChange As Boolean, Decrease As Boolean, Device_Level As Boolean, Start_Level As Integer, Command_Class As CommandClasses.Types, Instance As Integer, Payload() As Byte)
            Util.LogDebugNC("Z-Wave Node LEVEL Change, ID: " & NodeID.ToString & " Decrease: " & Decrease.ToString & " command_class: " & Command_Class)

            ' Level change messages for LOCK, SWITCH_BINARY and BASIC are ignored before any
            ' device lookup.
            If Command_Class = CommandClasses.Types.LOCK Or Command_Class = CommandClasses.Types.SWITCH_BINARY Or Command_Class = CommandClasses.Types.BASIC Then Exit Sub

            If Not ZWave_Utils.ValidNode(NodeID) Then Exit Sub
            Dim dv As clsZWaveDevice = Nothing
            Try
                ' The device is matched by node, command class and instance. A lookup exception is
                ' handled as "no device".
                dv = Find_Associated_Device_by_ccType(CType(NodeID, Byte), Command_Class, Instance)
            Catch
                dv = Nothing
            End Try

            Try
                If dv Is Nothing Then Exit Sub
                Select Case Command_Class
                    Case CommandClasses.Types.SWITCH_MULTILEVEL
                        ' Only a device whose root reports manufacturer ID 26 and product type
                        ' 21314 is acted on; other multilevel switches do nothing here.
                        If dv.ZWRoot.Manufacturer_ID = 26 And dv.ZWRoot.Manufacturer_Prod_Type = 21314 Then
                            Util.LogDebugNC("SWITCH MULTILEVEL LEVEL " & Util.IIf(StartChange, "Start CHANGE", "STOP CHANGE"))
                            If StartChange = True Then
                                'start level change
                                If dv.ZWData.LevelChangeStart = Nothing Then
                                Else
                                    Dim s As TimeSpan = Now.Subtract(dv.ZWData.LevelChangeStart)
                                    If s.TotalMilliseconds < 3000 Then
                                        'skip because this effectively a level change already occured
                                        Exit Sub
                                    End If
                                End If
                                ' The start time, direction and starting level are saved on the
                                ' device, so the later stop message can compute the result.
                                dv.ZWData.LevelChangeStart = Date.Now
                                dv.ZWData.LevelChangeDecrease = Decrease
                                ' -1 marks that the change began at the device's own level. The
                                ' stop handler then uses devValue in place of a start level.
                                If Device_Level = True Then
                                    dv.ZWData.LevelChangeStartLevel = -1
                                Else
                                    dv.ZWData.LevelChangeStartLevel = Start_Level
                                End If

                            Else
                                'stop level change
                                If dv.ZWData.LevelChangeStart = Nothing Then Exit Sub
                                ' The elapsed time since the start is measured. LevelChangeStart
                                ' is then cleared, so a duplicate stop exits early.
                                Dim s As TimeSpan = Now.Subtract(dv.ZWData.LevelChangeStart)
                                Util.LogDebugNC("SWITCH MULTILEVEL LEVEL " & Util.IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": Time=" & s.TotalMilliseconds.ToString)
                                dv.ZWData.LevelChangeStart = Nothing
                                ' More than 3.5 s counts as a full travel, treated as a hard set
                                ' to 1 when decreasing or 99 when increasing.
                                If s.TotalSeconds > 3.5 Then
                                    'consider hard set
                                    If dv.ZWData.LevelChangeDecrease = True Then
                                        Util.LogDebugNC("SWITCH MULTILEVEL LEVEL " & Util.IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=1 (Hard)")
                                        NodeChangeEvent_SetLevel(dv, CType(NodeID, Byte), Payload)
                                    Else
                                        Util.LogDebugNC("SWITCH MULTILEVEL LEVEL " & Util.IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=99 (Hard)")
                                        NodeChangeEvent_SetLevel(dv, CType(NodeID, Byte), Payload)
                                    End If
                                Else
                                    'consider soft set
                                    Dim nWrapLevel As Double = s.TotalMilliseconds / 3500
                                    ' The elapsed time is scaled as a fraction of 3500 ms to a
                                    ' 0..100 step. For example, 1750 ms gives 50, so a start of 30
                                    ' rising becomes 80, and a start of 30 falling gives -20,
                                    ' which is clamped to 1.
                                    nWrapLevel = nWrapLevel * 100
                                    Dim NewLevel As Integer = Convert.ToInt32(Math.Round(nWrapLevel, 0))
                                    If dv.ZWData.LevelChangeStartLevel < 0 Then
                                        'handle device level start
                                        Dim nCurrentLevel As Double = dv.devValue
                                        If dv.ZWData.LevelChangeDecrease Then
                                            NewLevel = CType((nCurrentLevel - NewLevel), Integer)
                                            If NewLevel < 1 Then NewLevel = 1
                                        Else
                                            NewLevel = CType((nCurrentLevel + NewLevel), Integer)
                                            If NewLevel > 99 Then NewLevel = 99
                                        End If
                                        Util.LogDebugNC("SWITCH MULTILEVEL LEVEL " & Util.IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=" & NewLevel.ToString & " (Device=" & nCurrentLevel.ToString & ")")
                                        NodeChangeEvent_SetLevel(dv, CType(NodeID, Byte), Payload)
                                    Else
                                        'handle start level
                                        If dv.ZWData.LevelChangeDecrease Then
                                            NewLevel = dv.ZWData.LevelChangeStartLevel - NewLevel
                                            If NewLevel < 1 Then NewLevel = 1
                                        Else
                                            NewLevel = dv.ZWData.LevelChangeStartLevel + NewLevel
                                            If NewLevel > 99 Then NewLevel = 99
                                        End If
                                        Util.LogDebugNC("SWITCH MULTILEVEL LEVEL " & Util.IIf(StartChange, "Start CHANGE", "STOP CHANGE") & ": New Level=" & NewLevel.ToString & " (Start=" & dv.ZWData.LevelChangeStartLevel.ToString & ")")
                                        ' The computed level appears only in the log; the set call
                                        ' receives the device, node and original payload.
                                        NodeChangeEvent_SetLevel(dv, CType(NodeID, Byte), Payload)
                                    End If
                                End If
                            End If

                            ' The device is saved, so the LevelChange fields set or cleared above
                            ' are kept.
                            If dv IsNot Nothing Then Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, dv, dv.dvRef)
                        End If
                End Select
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                Util.LogError("Z-Wave Node LevelChange experienced an error: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' This is the worker loop started by NodeChangeEvent. It runs until the thread is aborted
        ''' or an exception escapes, and either of those ends it.
        ''' </summary>
        Private Sub NodeChangeEvent_Proc()
            Dim arg As New strNodeChangeEvent
            ' The thread is registered with Util's managed thread list.
            Util.ManagedThreadAdd(NodeChangeEvent_Thread)
            Try
                Do
                    'get item from nodechange queue
                    If NodeChangeEvent_Queue IsNot Nothing AndAlso _
                        NodeChangeEvent_Queue.Count > 0 Then
                        ' One item is handled per pass. Items with a null payload are dequeued and
                        ' dropped without processing.
                        If NodeChangeEvent_Queue.TryDequeue(arg) Then
                            'process item
                            If arg.Payload IsNot Nothing Then _
                                NodeChangeEvent_Real(arg.NodeID, arg.Command_Class, arg.InterfaceNode, arg.Instance, arg.Payload, arg.ReceiveFlags)
                        End If
                    End If

                    ' The loop sleeps only when the queue is empty. The one-second timeout makes
                    ' it recheck the queue even if no signal arrives.
                    If NodeChangeEvent_Queue.Count = 0 Then
                        AREV_NodeChangeEvent.Reset()
                        AREV_NodeChangeEvent.WaitOne(1000, True)
                    End If
                Loop
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                ' Any other exception is logged and ends the worker, leaving NodeChangeEvent to
                ' start a new one on the next event.
                Util.LogError("Exception processing Node change events: " & ex.Message)
            End Try

        End Sub

    End Class
End Namespace
