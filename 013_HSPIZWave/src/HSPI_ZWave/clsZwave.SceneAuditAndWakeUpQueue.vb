' Turns Z-Wave scene data into indented HTML audit text, picks the fastest controller interface
' for a node, and drains the queue of pending wake-up notifications. The two audit methods append
' to a caller's StringBuilder: one reads the scene stored on a button device, the other a scene
' object passed in; both flag a scene ID found in FreeSceneList as apparently unprogrammed.
' Find_Best_Interface times no-operation sends through the primary and each remote interface, then
' writes the winner into the shared MyNetwork table and saves it when it changed. HandleWakeUpQ
' empties zwWakeUpQ and hands each recent entry to the device's API.
Imports System.IO.Ports
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq

Imports Zensys.ZWave


Namespace HSPI_ZWave

    Partial Class clsZwave

        ''' <summary>
        ''' Appends one scene description for the button: scene ID, ramp rate, then one green line
        ''' per member of the scene attached to the button's ZWData. Every exception is swallowed by
        ''' the outer Try, so text already appended stays and the rest is silently dropped.
        ''' </summary>
        Friend Sub DisplayManualScene_ForAudit(ByRef dvButton As clsZWaveDevice, ByRef bup As StringBuilder)
            Try
                Dim i As Integer
                Dim k As Integer
                Dim Scene As Integer
                Dim SceneList() As Integer
                Dim SceneFree As Boolean
                Dim sRampRate As String
                Dim RampRate As Integer
                Dim SceneData() As clsZWSceneData
                Dim SceneDataItem As clsZWSceneData = Nothing

                Dim sTemp As String

                If dvButton Is Nothing Then Return
                If dvButton.ZWData Is Nothing Then Return

                ' A missing scene is replaced by a new one built from the button's raw home ID and
                ' stored on the device, so the reads below always have an object and the audit
                ' leaves that empty scene in place.
                If dvButton.ZWData.Scene Is Nothing Then
                    dvButton.ZWData.Scene = New clsZWScene(dvButton.HomeIDRaw)
                End If

                Scene = 0

                Try
                    ' If reading HomeScene fails, the Catch leaves 0, which the code treats as
                    ' "none assigned".
                    Scene = dvButton.ZWData.Scene.HomeScene
                Catch ex As Exception
                    Scene = 0 'None assigned
                End Try

                ' A scene ID that appears in the list from FreeSceneList is reported in red as
                ' available and not yet programmed; a null or empty list never sets the flag.
                SceneList = FreeSceneList()
                SceneFree = False
                If SceneList IsNot Nothing Then
                    If SceneList.Length > 0 Then
                        For i = 0 To SceneList.Length - 1
                            If SceneList(i) = Scene Then
                                SceneFree = True
                                Exit For
                            End If
                        Next
                    End If
                End If

                sRampRate = ""
                Try
                    RampRate = dvButton.ZWData.Scene.RampRate
                Catch ex As Exception
                    RampRate = 0
                End Try

                ' Ramp rate encoding: 0 is instant, 1 to 127 are seconds, 128 to 254 are minutes
                ' counted as value minus 127 (130 gives "3 Minutes"), 255 is the device default.
                ' Any other value matches no case and leaves sRampRate empty, so the text reads
                ' "Ramp Rate of ,".
                Select Case RampRate
                    Case 0
                        sRampRate = "Instant"
                    Case 1 To 127
                        sRampRate = CStr(RampRate) & " Seconds"
                    Case 128 To 254
                        sRampRate = CStr(RampRate - 127) & " Minutes"
                    Case 255
                        sRampRate = "Device Default"
                End Select

                If SceneFree Then
                    bup.Append(", Scene ID " & CStr(Scene) & HTML_StartFont("#FF0000") & " WHICH APPEARS TO BE AVAILABLE - NOT PROGRAMMED YET</font>, with a Ramp Rate of " & sRampRate & ", and has these nodes in the scene: <br>" & vbCrLf & vbCrLf)
                Else
                    bup.Append(", Scene ID " & CStr(Scene) & ", with a Ramp Rate of " & sRampRate & ", and has these nodes in the scene: <br>" & vbCrLf & vbCrLf)
                End If

                'Display All non-Thermostat Nodes in Scene.
                SceneData = Nothing
                SceneDataItem = Nothing
                ' Null entries in the member array are skipped; each remaining entry prints its
                ' node reference, with " (ns)" appended when NonSceneCapable is set.
                SceneData = dvButton.ZWData.Scene.AllSceneData_Array
                If SceneData IsNot Nothing Then
                    If SceneData.Count > 0 Then
                        For i = 0 To SceneData.Count - 1
                            SceneDataItem = SceneData(i)
                            If SceneDataItem Is Nothing Then
                                Continue For
                            End If
                            sTemp = ""
                            sTemp = Get_ZWave_Node_Reference(SceneDataItem.NodeID)
                            If SceneDataItem.NonSceneCapable Then
                                sTemp = sTemp & " (ns)"
                            End If
                            Dim Lvl As String = ""
                            ' Levels 99 and 255 have special meanings, so only the other values
                            ' print as a percentage. The "&#37;" entity is HTML for the percent
                            ' sign.
                            Select Case SceneDataItem.Level
                                Case 0
                                    Lvl = "Off"
                                Case 255
                                    Lvl = "On or Last Level"
                                Case 99
                                    Lvl = "On Full"
                                Case Else
                                    Lvl = SceneDataItem.Level.ToString & "&#37;"
                            End Select
                            ' Ten non-breaking spaces indent each member line beneath the scene
                            ' header.
                            bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & HTML_StartFont("#008000") & sTemp & " to level " & Lvl & "</font><br>" & vbCrLf & vbCrLf)
                        Next
                    End If
                End If

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Appends the audit text for a saved scene. Each invalid input (null builder, null button,
        ''' a device that is not a scene controller button, null scene) writes a red message or
        ''' nothing and returns early. After that the header and the member list sit in separate Try
        ''' blocks: a header failure writes a red error and listing still proceeds, while a failure
        ''' inside the member loop ends the listing with the exception message.
        ''' </summary>
        Friend Sub DisplaySavedScene_ForAudit(ByRef dvButton As clsZWaveDevice, ByRef Scene As clsZWScene, ByRef bup As StringBuilder)

            Dim i As Integer

            Dim k As Integer
            Dim SceneData As clsZWSceneData
            Dim bSceneButton As Boolean = False
            Dim VD As Audit_Scene_Data = Nothing
            Dim ZD As clsZWaveDevice = Nothing
            Dim DeviceName As String = ""
            Dim SceneDevice As String = ""

            If bup Is Nothing Then Return

            If dvButton Is Nothing Then
                bup.Append("<br>" & vbCrLf)
                bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & HTML_StartFont("#FF0000") & " INVALID BUTTON DEVICE REFERENCE</font><br>" & vbCrLf & vbCrLf)
                Return
            End If

            ' This check runs before the scene check because the messages that follow read
            ' ZWData.Scene_Button from the button.
            If Not IsSceneControllerButton(dvButton) Then
                bup.Append("<br>" & vbCrLf)
                bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & HTML_StartFont("#FF0000") & " INVALID BUTTON DEVICE REFERENCE: " & Util.DeviceName(dvButton) & "</font><br>" & vbCrLf & vbCrLf)
                Return
            End If

            If Scene Is Nothing Then
                bup.Append("<br>" & vbCrLf)
                bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Util.DeviceName(dvButton) & " button " & dvButton.ZWData.Scene_Button.ToString & HTML_StartFont("#FF0000") & " Has an INVALID Saved Z-Wave Scene Object.</font><br>" & vbCrLf & vbCrLf)
                Return
            End If

            Try
                Dim SceneParent As clsZWaveDevice = Nothing

                Try
                    ' A failed parent lookup only removes the HomeSeer membership line; the
                    ' members are still listed.
                    SceneParent = dvButton.GetParent
                Catch ex As Exception
                    SceneParent = Nothing
                End Try

                Dim ss As String = ""
                Try
                    ' Same ramp encoding as the manual audit (200 gives "73 Minutes"), but here an
                    ' exception gives "(Unknown Due to Error)" instead of an empty string.
                    Select Case Scene.RampRate
                        Case 0
                            ss = "Instant"
                        Case 1 To 127
                            ss = CStr(Scene.RampRate) & " Seconds"
                        Case 128 To 254
                            ss = CStr(Scene.RampRate - 127) & " Minutes"
                        Case 255
                            ss = "Device Default"
                    End Select
                Catch ex As Exception
                    ss = "(Unknown Due to Error)"
                End Try
                Try
                    ' The ID comes from AspireScene when InController is set and from HomeScene
                    ' otherwise; values outside 1 to 255 leave 0. For example HomeScene 300 yields
                    ' SceneID 0, which is then reported as not programmed.
                    Dim SceneID As Integer = 0
                    If Scene.InController Then
                        If Scene.AspireScene > 0 And Scene.AspireScene < 256 Then
                            SceneID = Scene.AspireScene
                        End If
                    Else
                        If Scene.HomeScene > 0 And Scene.HomeScene < 256 Then
                            SceneID = Scene.HomeScene
                        End If
                    End If

                    Dim bSceneNotProgrammedState As Boolean = False

                    ' A zero ID is marked not programmed without consulting the free list; a
                    ' nonzero ID is marked only if it appears in that list.
                    If SceneID = 0 Then
                        bSceneNotProgrammedState = True
                    Else
                        Dim Scenes As Integer()

                        Scenes = FreeSceneList()
                        If Scenes IsNot Nothing Then
                            For k = 0 To Scenes.Length - 1
                                If SceneID = Scenes(k) Then
                                    bSceneNotProgrammedState = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    bup.Append(", Scene ID " & SceneID.ToString & Util.IIf(Scene.InController, " (An Aspire Scene)", "") & Util.IIf(bSceneNotProgrammedState, HTML_StartFont("#FF0000") & " WHICH APPEARS TO BE AVAILABLE - NOT PROGRAMMED YET</font>", "") & ", with a Ramp Rate of " & ss & ", and has these nodes in the scene: " & "<br>" & vbCrLf & vbCrLf)
                Catch ex As Exception
                    bup.Append(HTML_StartFont("#FF0000") & " ENCOUNTERED AN ERROR GETTING SCENE INFORMATION</font><br>" & vbCrLf & vbCrLf)
                End Try
                Dim ThermNode As clsZWaveDevice = Nothing
                Try
                    If Scene.AllSceneData_Array IsNot Nothing Then
                        Dim sTemp As String
                        If SceneParent IsNot Nothing Then

                            ' When the parent's association check for this button's Scene_Button
                            ' number returns True, HomeSeer is printed as the first member before
                            ' any node entries.
                            If SceneParent.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(SceneParent, dvButton.ZWData.Scene_Button, True, False) Then
                                bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & HTML_StartFont("#008000") & "HomeSeer</font><br>" & vbCrLf & vbCrLf)
                            End If
                        End If

                        Dim DeviceNodeID As Integer = 0

                        ' Each non-null entry builds sTemp one of three ways: by device reference,
                        ' by node ID alone, or as an invalid entry. Every path leaves exactly one
                        ' open font tag that the code closes before appending.
                        For i = 0 To Scene.AllSceneData_Array.Length - 1
                            SceneData = Scene.AllSceneData_Array(i)
                            sTemp = ""
                            DeviceNodeID = 0
                            ThermNode = Nothing
                            If SceneData IsNot Nothing Then
                                ' With a device reference, the device is looked up in DM; a
                                ' missing device prints in red, a device whose node differs from
                                ' the scene's node prints in red with both numbers, and a match
                                ' prints the name in green and records DeviceNodeID for the
                                ' sibling search below.
                                If SceneData.dvRef > 0 Then
                                    ThermNode = Nothing
                                    Try
                                        ThermNode = DM.Device_Get(SceneData.dvRef)
                                    Catch ex6 As Exception
                                        ThermNode = Nothing
                                    End Try
                                    If ThermNode Is Nothing Then
                                        sTemp = HTML_StartFont("#FF0000") & "INVALID/MISSING Device"
                                    Else
                                        If SceneData.NodeID = ThermNode.Node_ID Or SceneData.NodeID = ThermNode.Node_ID Then
                                            DeviceNodeID = ThermNode.Node_ID
                                            sTemp = HTML_StartFont("#008000") & Util.DeviceName(ThermNode.dvRef)
                                        Else
                                            sTemp = HTML_StartFont("#FF0000") & Util.DeviceName(ThermNode.dvRef) & " [Device node=" & ThermNode.Node_ID.ToString & ", Scene node=" & SceneData.NodeID.ToString & "]"
                                        End If
                                    End If
                                    sTemp = sTemp & " (Node " & SceneData.NodeID.ToString & ")</font>"
                                ElseIf ValidNode(SceneData.NodeID) Then
                                    ' The node reference text is scanned case-insensitively for
                                    ' "INVALID"; if found, its closing font tags are removed so
                                    ' the single closing tag appended next ends the line,
                                    ' otherwise the text is wrapped in green.
                                    sTemp = Get_ZWave_Node_Reference(SceneData.NodeID)
                                    If sTemp.ToUpper.Contains("INVALID") Then
                                        sTemp = Replace(sTemp, "</font>", "")
                                    Else
                                        sTemp = HTML_StartFont("#008000") & sTemp
                                    End If
                                    sTemp = sTemp & "</font>"
                                Else
                                    sTemp = HTML_StartFont("#FF0000") & "INVALID/MISSING Device"
                                End If

                                ' Only entries that resolved to a device get an action
                                ' description; node-only and invalid entries print just the name.
                                If ThermNode Is Nothing Then
                                    bup.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member: " & sTemp & "<br>" & vbCrLf & vbCrLf)
                                Else
                                    Dim sSceneMember As String = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Scene Member:" & sTemp & ": "

                                    ' The thermostat branch applies when the root node's generic
                                    ' type is Thermostat or the device's command class is
                                    ' ThermostatMode, unless IsDanfossANYTHING matches it; every
                                    ' other resolved device falls to the level description further
                                    ' down.
                                    If (ThermNode.ZWRoot.Node_Type = GenericDevices.Types.Thermostat Or ThermNode.ZWData.CommandClass = CommandClasses.Types.ThermostatMode) And Not IsDanfossANYTHING(ThermNode) Then
                                        ' A missing ThermScene is created and stored on the scene
                                        ' entry, with placeholder values (fan Not_Programmed, mode
                                        ' Invalid_Mode, setpoint 0) and the same scene ID rule as
                                        ' the header, so the lookups below always have values to
                                        ' compare.
                                        If SceneData.ThermScene Is Nothing Then 'New code
                                            SceneData.ThermScene = New Cooper_Therm_Scene
                                            SceneData.ThermScene.dvRef = ThermNode.dvRef

                                            If Scene.InController Then
                                                If Scene.AspireScene > 0 And Scene.AspireScene < 256 Then
                                                    SceneData.ThermScene.SceneID = Scene.AspireScene
                                                End If
                                            Else
                                                If Scene.HomeScene > 0 And Scene.HomeScene < 256 Then
                                                    SceneData.ThermScene.SceneID = Scene.HomeScene
                                                End If
                                            End If
                                            SceneData.ThermScene.ThermFanMode = ZW_Therm_Fan_Modes.Not_Programmed
                                            SceneData.ThermScene.ThermMode = ZW_Therm_Modes.Invalid_Mode
                                            SceneData.ThermScene.ThermSetpoint = 0.0
                                            SceneData.ThermScene.ZWNodeID = ThermNode.Node_ID
                                        End If

                                        Dim ModeControlID As Integer = -1
                                        Dim ModeCollection As List(Of CAPI.CAPIControl) = Nothing
                                        Dim FanCollection As List(Of CAPI.CAPIControl) = Nothing
                                        Dim SetpointCollection As List(Of CAPI.CAPIControl) = Nothing
                                        Dim ModeDevice As clsZWaveDevice = ThermNode
                                        Dim FanDevice As clsZWaveDevice = Nothing
                                        Dim SetpointDevice_List As New List(Of clsZWaveDevice)
                                        Dim SetpointDevice As clsZWaveDevice = Nothing

                                        Dim SiblingNodes() As clsZWaveDevice = Nothing
                                        Dim bSetMode As Boolean

                                        Try
                                            ' Devices sharing the thermostat's node ID supply the
                                            ' fan and setpoint controls; the last fan-mode sibling
                                            ' wins, and every setpoint sibling is kept.
                                            ' DeviceNodeID is still 0 when the scene node and
                                            ' device node differ, so the search then uses node 0.
                                            SiblingNodes = Find_Devices_Using_ZWave_NodeID(CByte(DeviceNodeID))
                                        Catch ex As Exception
                                            SiblingNodes = Nothing
                                        End Try

                                        If SiblingNodes IsNot Nothing AndAlso SiblingNodes.Count > 0 Then
                                            For Each SiblingNode As clsZWaveDevice In SiblingNodes
                                                If SiblingNode Is Nothing Then
                                                    Continue For
                                                End If
                                                If SiblingNode.ZWData.CommandClass = CommandClasses.Types.ThermostatFanMode Then
                                                    FanDevice = SiblingNode
                                                ElseIf SiblingNode.ZWData.CommandClass = CommandClasses.Types.ThermostatSetpoint Then
                                                    SetpointDevice_List.Add(SiblingNode)
                                                End If
                                            Next
                                        End If

                                        bSetMode = False

                                        If ModeDevice IsNot Nothing Then
                                            ' The stored mode is compared numerically with each
                                            ' control's ControlValue, and the first match's label
                                            ' is appended; with no match nothing is added. Only
                                            ' when the device has no controls does the code fall
                                            ' back to the enum name, and that fallback also
                                            ' appends the setpoint.
                                            ModeCollection = Util.CAPIGetAllControls(ModeDevice.dvRef, False)
                                            If ModeCollection IsNot Nothing AndAlso ModeCollection.Count > 0 Then
                                                For q As Integer = 1 To ModeCollection.Count
                                                    If CInt(SceneData.ThermScene.ThermMode) = CInt(ModeCollection(q - 1).ControlValue) Then
                                                        sSceneMember = sSceneMember & "Set Mode to " & ModeCollection(q - 1).Label & " "
                                                        Exit For
                                                    End If
                                                Next
                                            Else
                                                If System.Enum.IsDefined(GetType(ZW_Therm_Modes), SceneData.ThermScene.ThermMode) Then
                                                    If bSetMode = True Then
                                                        sSceneMember = sSceneMember & ", "
                                                    End If
                                                    sSceneMember = sSceneMember & "Set Mode to " & SceneData.ThermScene.ThermMode.ToString
                                                    sSceneMember = sSceneMember & ", Set Setpoint to " & SceneData.ThermScene.ThermSetpoint.ToString
                                                End If
                                            End If
                                        End If

                                        If FanDevice IsNot Nothing Then
                                            ' Fan mode is resolved the same way against the fan
                                            ' sibling's controls, with the enum name as fallback
                                            ' when that device has no controls.
                                            FanCollection = Util.CAPIGetAllControls(FanDevice.dvRef, False)
                                            If FanCollection IsNot Nothing AndAlso FanCollection.Count > 0 Then
                                                For q As Integer = 1 To FanCollection.Count
                                                    If CInt(SceneData.ThermScene.ThermFanMode) = CInt(FanCollection(q - 1).ControlValue) Then
                                                        sSceneMember = sSceneMember & "Set Fan to " & FanCollection(q - 1).Label & " "
                                                        Exit For
                                                    End If
                                                Next
                                            Else
                                                If System.Enum.IsDefined(GetType(ZW_Therm_Fan_Modes), SceneData.ThermScene.ThermFanMode) Then
                                                    sSceneMember = sSceneMember & "Set Fan Mode to " & SceneData.ThermScene.ThermFanMode.ToString & " "
                                                    bSetMode = True
                                                End If
                                            End If
                                        End If

                                        ' Each setpoint sibling that has controls appends the
                                        ' setpoint when it lies strictly between 0 and 200,
                                        ' otherwise "(N/A)". A freshly created ThermScene holds 0,
                                        ' so it prints "(N/A)"; two setpoint siblings print the
                                        ' text twice.
                                        If SetpointDevice_List IsNot Nothing AndAlso SetpointDevice_List.Count > 0 Then
                                            For Each SetpointDevice In SetpointDevice_List
                                                If SetpointDevice Is Nothing Then
                                                    Continue For
                                                End If
                                                SetpointCollection = Util.CAPIGetAllControls(SetpointDevice.dvRef, False)
                                                If SetpointCollection IsNot Nothing AndAlso SetpointCollection.Count > 0 Then
                                                    If SceneData.ThermScene.ThermSetpoint > 0.0 And SceneData.ThermScene.ThermSetpoint < 200.0 Then
                                                        sSceneMember = sSceneMember & "Set Mode Setpoint to " & SceneData.ThermScene.ThermSetpoint.ToString & " "
                                                    Else
                                                        sSceneMember = sSceneMember & "Set Mode Setpoint to (N/A) "
                                                    End If
                                                End If
                                            Next
                                        End If

                                    Else
                                        ' Dimmable devices show the level as Off, On Full, last
                                        ' level or a percentage; non-dimmable ones show only Off
                                        ' for 0 and On for anything else, so level 40 on a switch
                                        ' prints "On".
                                        If Not ThermNode.HSDV Is Nothing AndAlso ThermNode.HSDV.Can_Dim(Nothing) Then
                                            Select Case SceneData.Level
                                                Case 0
                                                    sSceneMember = sSceneMember & "Off"
                                                Case 99
                                                    sSceneMember = sSceneMember & "On Full"
                                                Case 255
                                                    sSceneMember = sSceneMember & "On at Last Level"
                                                Case Else
                                                    sSceneMember = sSceneMember & "Set to " & SceneData.Level.ToString & "&#37;"
                                            End Select

                                        Else
                                            Select Case SceneData.Level
                                                Case 0
                                                    sSceneMember = sSceneMember & "Off"
                                                Case Else
                                                    sSceneMember = sSceneMember & "On"
                                            End Select
                                        End If

                                    End If

                                    bup.Append(sSceneMember & "<br>" & vbCrLf & vbCrLf)
                                End If

                            End If
                        Next
                    End If
                Catch ex As Exception
                    bup.Append(HTML_StartFont("#FF0000") & "Exception working with scene data: </font>" & ex.Message & "<br>" & vbCrLf & vbCrLf)
                End Try
            Catch ex As Exception
                bup.Append(HTML_StartFont("#FF0000") & "Exception working with scene: </font>" & ex.Message & "<br>" & vbCrLf & vbCrLf)
            End Try

        End Sub

        ''' <summary>
        ''' Decides which interface should carry traffic to the node. It runs only when more than
        ''' one interface exists and either the node's MyNetwork entry equals 254 or its
        ''' Set_Remote_Interface flag is set. RemoteIFUpdated comes back True on both paths,
        ''' including when the test is skipped.
        ''' </summary>
        Friend Sub Find_Best_Interface(ByRef zd As clsZWaveDevice, ByRef RemoteIFUpdated As Boolean, ByVal NoQueue As Boolean)

            If IFace_Count() > 1 AndAlso (MyNetwork()(zd.Node_ID) = 254 Or zd.ZWRoot.Set_Remote_Interface) Then
                Dim CurrentRemoteIF As Byte = MyNetwork()(zd.Node_ID)
                Dim sMsg As String = "Testing all remote interfaces to determine most reliable one for this device..."
                Util.LogInfo(sMsg)

                Dim z As ZWaveAPI = Nothing
                Dim c As clsZWDataManager.clsZWStuff = Nothing
                Dim sw As Stopwatch = New Stopwatch
                Dim nBestInterface As Integer = 0
                Dim bOK As Boolean
                Dim nTries As Integer
                Dim BestTimeMS As Integer
                Dim nSuccesses As Integer
                Dim i As Integer

                sMsg = "Testing communications with primary interface for node " & zd.Node_ID.ToString & " (" & Util.DeviceName(zd.dvRef) & ")"
                Util.LogInfo(sMsg)

                sw.Start()
                nSuccesses = 0
                ' The loop stops at the first failed no-operation send, so nSuccesses reaches 3
                ' only when all three sends succeed.
                For i = 1 To 3  'Try was ok.  Try again.
                    bOK = zd.API.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True)
                    If Not bOK Then Exit For
                    nSuccesses += 1
                Next
                sw.Stop()

                ' Only three successes set the baseline to the measured time; otherwise 60000 ms
                ' is used, so any remote that completes all three sends in under a minute beats a
                ' failing primary. For example a primary at 420 ms loses to a remote that takes
                ' 300 ms.
                If nSuccesses > 2 Then
                    BestTimeMS = CInt(sw.ElapsedMilliseconds)
                Else
                    BestTimeMS = 60000
                End If

                Try
                    ' A failed or missing interface lookup for the node's home ID skips the remote
                    ' tests, and the primary is kept.
                    c = DM.IFStuff_Get(zd.HomeID)
                Catch ex As Exception
                    c = Nothing
                End Try
                If Not c Is Nothing Then
                    For i = 0 To c.IFace_Count_MinusOne
                        z = c.IFace_Get_ByIndex(i)
                        If z Is Nothing Then Continue For

                        sMsg = "Testing communications with remote interface " & z.CTRL_Node.ToString & " (" & z.gFriendlyName & ") for node " & zd.Node_ID.ToString & " (" & Util.DeviceName(zd.dvRef) & ")"
                        Util.LogInfo(sMsg)

                        nSuccesses = 0
                        sw.Reset()
                        sw.Start()
                        For nTries = 1 To 3  'Had to add this to make it more reliable.  1-Transmit with interface, then can't transmit with the primary.  Then transmit fails with this too.  But direct attempts work.
                            bOK = z.App.NO_OPERATION_NO_OPERATION_SET(zd.Node_ID, True)
                            If Not bOK Then Exit For
                            nSuccesses += 1
                        Next
                        sw.Stop()
                        ' After the loop bOK is True only if all three sends succeeded, because
                        ' the loop exits on the first failure; only then is the elapsed time
                        ' compared.
                        If bOK Then
                            If sw.ElapsedMilliseconds < BestTimeMS Then
                                BestTimeMS = CInt(sw.ElapsedMilliseconds)
                                nBestInterface = z.CTRL_Node
                            End If
                        End If
                    Next
                End If
                ' nBestInterface stays 0 when the primary was fastest or no remote qualified, so 0
                ' is stored for those cases. The flag is cleared so a later call does not retest
                ' because of it.
                MyNetwork()(zd.Node_ID) = CByte(nBestInterface)
                zd.ZWRoot.Set_Remote_Interface = False
                ' Only a changed entry is saved to the database and followed by enabling
                ' notifications and resetting the return route. sDoing names the step under way so
                ' the log shows which one failed; errors are logged and not rethrown.
                If MyNetwork()(zd.Node_ID) <> CurrentRemoteIF Then
                    DoDBConfigItem(DBDoWhat.SaveZWNetwork, MyNetwork, 0)

                    Dim sDoing As String = "Resetting the Interface Cache"
                    Try
                        sDoing = "Enabling Instant Status"
                        Devices_94_EnableNotifications(zd, SyncType.Parental, NoQueue)
                        sDoing = "Resetting Return Route"
                        zd.API.DS_Set_Reset_Return_Route(zd, NoQueue)
                    Catch ex As Exception
                        Util.LogError("The remote interface for " & Util.DeviceName(zd.dvRef) & " was changed (in FBI), and there was an exception doing change post processing (" & sDoing & "): " & ex.Message)
                    End Try
                End If

                RemoteIFUpdated = True
            Else
                RemoteIFUpdated = True
            End If

        End Sub

        ''' <summary>
        ''' Drains zwWakeUpQ in one pass. Entries are dropped, not requeued, when their device is
        ''' null, the network is optimizing, the node is invalid, or more than 6999 ms have passed
        ''' since they were queued; every other entry goes to the device's API as a wake-up
        ''' notification.
        ''' </summary>
        Friend Sub HandleWakeUpQ()

            Dim wuo As New WakeUp_Object()

            If zwWakeUpQ.Count < 1 Then Return
            LogDebug("Handling WAKE-UP: Queue contains " & zwWakeUpQ.Count.ToString & " entries.")
            Dim bok As Boolean

            ' In a Do...Loop While, Continue Do jumps to the Count test, so a failed dequeue or a
            ' skipped entry moves straight to the next entry and the loop ends once the queue is
            ' empty.
            Do
                bok = zwWakeUpQ.TryDequeue(wuo)
                If Not bok Then Continue Do

                If wuo.zd Is Nothing Then Continue Do
                Try
                    ' An exception while reading Optimizing is ignored and the entry is processed
                    ' as if the network were not optimizing.
                    If MyNetwork.Optimizing Then Continue Do
                Catch
                End Try
                If InvalidNode(wuo.zd.Node_ID) Then Continue Do

                If gDebugLog Then
                    LogDebug("Handling WAKE-UP from " & Util.DeviceName(wuo.zd) & ", Node " & wuo.zd.Node_ID.ToString & " Received at " & wuo.DateTime.ToString)
                End If

                ' An entry queued 7.5 seconds earlier gives about 7500 ms and is cancelled; the
                ' warning is written only when gLogZWPollErrors is set, and any error while
                ' checking that setting is ignored.
                If DateTime.Now.Subtract(wuo.DateTime).TotalMilliseconds > 6999 Then
                    If gDebugLog Then
                        LogDebug("Handling WAKE-UP Cancelled for node " & wuo.zd.Node_ID.ToString & " - wake-up queued at " & wuo.DateTime.ToString)
                    End If
                    Try
                        If MyNetwork.gLogZWPollErrors Then
                            LogWarning("WAKE-UP Cancelled for node " & wuo.zd.Node_ID.ToString & " - wake-up queued at " & wuo.DateTime.ToString & ".  Too much time has elapsed.")
                        End If
                    Catch
                    End Try
                Else
                    If wuo.zd IsNot Nothing Then
                        wuo.zd.API.WakeUpNotification(wuo)
                    End If
                End If

            Loop While zwWakeUpQ.Count > 0

        End Sub

    End Class

End Namespace
