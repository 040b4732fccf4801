' Programs Z-Wave scenes into a scene controller and its member devices. Program_Saved_ZWave_Scene
' takes either a scene-controller button device or a stored scene object and resolves a scene ID
' in 1..255. For a button, it clears and rebuilds the button's association group on the parent
' controller, then sends scene-actuator settings to each member that supports that command class.
' Program_Manual_ZWave_Scene does the same for a button set up as a manual scene, finding members
' by node ID and treating delayed members and the controller node specially. Both functions wait
' before programming a controller again when it is the one recorded in gLastControllerSceneProg_ID
' and fewer than seven seconds have passed since gLastControllerSceneProg_Date.
' Add_HomeSeer_To_Scene associates a button with the interface's controller node unless gNoHSZWave
' is set.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports System.Linq
Imports Scheduler
Imports System.Threading
Imports System.Data.SQLite
Imports System.Web
Imports System.Web.UI

Namespace HSPI_ZWave
Partial Class clsZwave

    ''' <summary>
    ''' Returns False when the input or scene ID fails validation. After programming starts,
    ''' failures inside the Try blocks are only logged and the result is still True. The association
    ''' removal and the actuator configuration call are not wrapped, so exceptions from them
    ''' propagate to the caller.
    ''' </summary>
    Friend Function Program_Saved_ZWave_Scene(ByVal Device_or_Scene As Object) As Boolean
        ' Function returns true if successful at programming the association/scene. 
        ' Function returns false if failed.

        If Device_or_Scene Is Nothing Then Return False

        Dim objzw_scene_button As clsZWaveDevice = Nothing

        Dim objzw_scene As clsZWScene = Nothing
        ' Stays 0 when the argument is neither type, and the mode check below then rejects it.
        Dim intsaved_zw_scene_mode As ZW_ConstantsEnums.saved_zw_scene_mode = 0

        Try
            ' A device argument selects Device mode, where the scene comes from the button's own
            ' ZWData.Scene and the parent controller is programmed. A scene argument selects Scene
            ' mode, which configures member devices only and touches no controller button.
            If TypeOf Device_or_Scene Is clsZWaveDevice Then
                objzw_scene_button = Device_or_Scene
                intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device

            ElseIf TypeOf Device_or_Scene Is clsZWScene Then
                objzw_scene = Device_or_Scene
                intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Scene
            End If
        Catch ex As Exception

        End Try


        Dim blnUserSettingDoNotIncludeHomeSeerInZWaveScenes As Boolean = False
        ' Read once here, but used only at the end in Device mode, where the scene's IncludeHS
        ' flag can still force the HomeSeer association.
        If MyNetwork() IsNot Nothing Then blnUserSettingDoNotIncludeHomeSeerInZWaveScenes = MyNetwork().gNoHSZWave


        If objzw_scene_button Is Nothing And objzw_scene Is Nothing Then Return False
        ' Rejects an argument that matched neither type, because the mode was left at 0.
        If Not intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device And Not intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Scene Then Return False
        If intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device And objzw_scene_button Is Nothing Then Return False
        If intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Scene And objzw_scene Is Nothing Then Return False

        Dim objzw_controller_button As clsZWaveDevice = Nothing

        If intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
            objzw_controller_button = Nothing
            Try
                ' A failed parent lookup leaves the controller as Nothing, and the button-only
                ' steps later depend on it.
                objzw_controller_button = objzw_scene_button.GetParent
            Catch ex As Exception
                objzw_controller_button = Nothing
            End Try

            If objzw_controller_button IsNot Nothing Then
                ' When this controller was the last one programmed, the loop polls every 20 ms
                ' until more than seven seconds have passed since that earlier programming, so the
                ' controller can finish storing the previous command. A different controller skips
                ' the wait.
                If objzw_controller_button.Node_ID = gLastControllerSceneProg_ID Then
                    Util.LogInfo("Waiting for " & Util.DeviceName(objzw_controller_button) & " to complete saving of previous scene programming command...")
                    Do
                        Util.DoWait(20)
                    Loop Until Math.Abs((Date.Now.Subtract(gLastControllerSceneProg_Date).TotalSeconds)) > 7

                End If
                ' Recording both fields after any wait means the next call for this controller
                ' measures its seven seconds from now.
                gLastControllerSceneProg_ID = objzw_controller_button.Node_ID
                gLastControllerSceneProg_Date = Date.Now
            End If

        End If

        If intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
            ' Manual scenes belong to Program_Manual_ZWave_Scene, so a button marked manual is
            ' refused here.
            If objzw_scene_button.ZWData.Scene IsNot Nothing AndAlso objzw_scene_button.ZWData.Scene.IsManual Then
                Util.LogDebug("An attempt was made to program a saved scene for a device that indicates it is a manual scene: " & Util.DeviceName(objzw_scene_button))
                Return False
            End If

            objzw_scene = Nothing

            ' In Device mode, the scene object is always taken from the button, so a missing scene
            ' ends the call.
            objzw_scene = objzw_scene_button.ZWData.Scene
            If objzw_scene Is Nothing Then
                Util.LogWarning(Util.DeviceName(objzw_scene_button) & " references a Z-Wave scene which cannot be found in the system.")
                Return False
            End If
        End If

        Dim objzw_scene_device As clsZWSceneData = Nothing

        If intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
            ' Because the scene is known to be non-Nothing at this point, a scene-controller
            ' button lands in the first branch. There, a HomeScene outside 1..256 is rejected. For
            ' example, HomeScene 0 logs an error and returns False.
            If IsSceneControllerButton(objzw_scene_button) And objzw_scene IsNot Nothing Then

                If objzw_scene_button.ZWData.Scene.HomeScene < 1 Or objzw_scene_button.ZWData.Scene.HomeScene > 256 Then
                    Util.LogError("Device " & Util.DeviceName(objzw_scene_button) & " is missing a Scene ID in the named scene being programmed: " & objzw_scene.SceneName)
                    Return False
                End If

            ElseIf IsSceneControllerButton(objzw_scene_button) And objzw_scene_button.ZWData.Scene_Button > 0 Then
                If objzw_controller_button Is Nothing Then
                    Util.LogWarning("Could not find the parent controller device for button device " & Util.DeviceName(objzw_scene_button))
                    Return False
                End If
            Else
                Util.LogWarning("Device " & Util.DeviceName(objzw_scene_button) & " is not a Z-Wave Scene Controller Button Device or is missing a Scene ID.")
                Return False
            End If
        End If

        Dim intSceneID As Integer = 0
        If intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
            If objzw_scene IsNot Nothing Then
                ' Only a value of 256 can reach this point after the earlier check. It is replaced
                ' with FindFreeSceneID, and the change is written back onto the button's scene.
                If objzw_scene_button.ZWData.Scene.HomeScene < 1 Or objzw_scene_button.ZWData.Scene.HomeScene > 255 Then
                    'Try to assign a Scene ID for this scene.  This is for backward compatibility
                    objzw_scene_button.ZWData.Scene.HomeScene = FindFreeSceneID()
                    Util.LogInfo("Warning, device " & Util.DeviceName(objzw_scene_button) & " did not have a scene number assigned - scene number " & objzw_scene_button.ZWData.Scene.HomeScene.ToString & " was found and assigned.")

                    ' Marks the configuration as changed so the newly assigned scene number gets
                    ' saved.
                    gSaveConfigPending = True
                End If

                ' The button's HomeScene, now in 1..255, becomes the ID used for the controller
                ' and for every member.
                intSceneID = objzw_scene_button.ZWData.Scene.HomeScene
            End If

        Else
            'Try homescene first
            If objzw_scene.HomeScene > 0 And objzw_scene.HomeScene < 256 Then
                ' In Scene mode, HomeScene is preferred. AspireScene is used only when HomeScene
                ' is outside 1..255. For example, HomeScene 0 with AspireScene 12 gives scene ID
                ' 12.
                intSceneID = objzw_scene.HomeScene

            ElseIf objzw_scene.AspireScene > 0 And objzw_scene.AspireScene < 256 Then
                intSceneID = objzw_scene.AspireScene

            End If

        End If

        ' Final guard on the scene ID. Scene mode ends here when neither number is in range.
        If intSceneID < 1 Or intSceneID > 255 Then
            'Could not get a Z-Wave Scene Number
            Util.LogError("Could not get a Z-Wave Scene Number - programming of the saved Z-Wave scene cannot continue.")
            Return False
        End If


        ' Only Device mode with a found parent gets here. The button's group on the controller is
        ' cleared with a node list of one byte, 0. The reply string is not checked, so programming
        ' continues even if the removal fails.
        If objzw_controller_button IsNot Nothing And objzw_scene_button IsNot Nothing Then
            'Clear the associations only in the event this might be a remote Z-Wave controller device which returns a false positive
            'when the scene is examined - it will show as a "controller" but may not be a full-fledged controller (ie range extender)

            Util.LogDebug("Removing all associations for " & Util.DeviceName(objzw_scene_button) & " (" & objzw_controller_button.Node_ID.ToString & ")")
            Dim StrReply As String = ""
            'Continue anyhow
            objzw_controller_button.API.App.ASSOCIATION_ASSOCIATION_REMOVE(objzw_controller_button, objzw_scene_button.ZWData.Scene_Button, New Byte() {0}, StrReply)

        End If


        ' The same ramp rate is used for the controller button and for every member's actuator
        ' configuration.
        Dim scene_ramp_rate As Integer = objzw_scene.RampRate

        If intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
            'Program the scene controller button with the scene ID.
            Util.LogInfo("Setting scene in controller " & Util.DeviceName(objzw_controller_button) & " for device " & Util.DeviceName(objzw_scene_button) & ", Scene ID " & intSceneID.ToString & ", Button " & objzw_scene_button.ZWData.Scene_Button.ToString)

            Try
                ' Binds this button number on the parent controller to the scene ID and ramp rate.
                ' Members later store their levels under that same ID.
                objzw_controller_button.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_SET(objzw_controller_button.Node_ID, intSceneID, scene_ramp_rate, objzw_scene_button.ZWData.Scene_Button)
            Catch ex As Exception
                Util.LogWarning("Setting scene for device " & Util.DeviceName(objzw_scene_button) & ", scene " & objzw_scene_button.ZWData.Scene_Button.ToString & " failed.  Continuing process.  Error is:" & ex.Message)
            End Try
        Else

            Util.LogInfo("Programming Scene " & objzw_scene.SceneName & ", Scene ID " & intSceneID.ToString)
        End If

        Dim objzw_device As clsZWaveDevice = Nothing

        Dim current_level As Integer

        ' In this path, members are looked up by their dvRef. The manual path looks them up by
        ' Z-Wave node ID instead.
        If objzw_scene.AllSceneData_Array IsNot Nothing Then
            For IntCnt As Integer = 0 To objzw_scene.AllSceneData_Array.Length - 1
                objzw_scene_device = objzw_scene.AllSceneData_Array(IntCnt)
                If objzw_scene_device Is Nothing Then Continue For

                ' Entries without a valid device reference (below 1) are skipped.
                If objzw_scene_device.dvRef < 1 Then Continue For

                Try
                    objzw_device = DM.Device_Get(objzw_scene_device.dvRef)
                Catch ex As Exception
                    objzw_device = Nothing
                End Try

                If objzw_device Is Nothing Then Continue For

                current_level = objzw_scene_device.Level

                If intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
                    'Add targets back on association bitmap
                    Try
                        ' In Device mode, each member is added back into the button's association
                        ' group on the controller. This is what lets the button address the
                        ' member.
                        objzw_controller_button.API.App.ASSOCIATION_ASSOCIATION_SET(objzw_controller_button, GetDestANE(objzw_device), objzw_scene_button.ZWData.Scene_Button, False)
                    Catch ex As Exception
                        Util.LogWarning("Setting association for device " & Util.DeviceName(objzw_device) & " to " & Util.DeviceName(objzw_scene_button) & " failed.  Continuing process.  Error is:" & ex.Message)
                    End Try

                End If

                ' Members with Scene Actuator Configuration store the level and duration under the
                ' scene ID. Members without it get nothing in Scene mode.
                If MyNetwork() IsNot Nothing AndAlso MyNetwork.NodeSupportsClass(objzw_device, Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF) Then
                    Util.LogDebug("Programming scene in device " & Util.DeviceName(objzw_device) & " for Scene ID: " & intSceneID.ToString & ", Duration: " & scene_ramp_rate.ToString & ", and Level: " & objzw_scene_device.Level.ToString)
                    objzw_device.API.App.SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_SET_to_Device(objzw_device, intSceneID, scene_ramp_rate, current_level)

                Else
                    ' In Device mode, a non-scene member is controlled instead through a
                    ' configuration parameter on the controller, but only for controllers that
                    ' pass the IsCooperSceneController check.
                    If intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
                        'A Cooper Wiring Products scene controller can serve as a one-to-one controller for non-scene capable devices.
                        If IsCooperSceneController(objzw_scene_button) Then
                            'Cooper scene controllers require associations and parameter settings as such to control non-scene capable devices.

                            'Add scene member as 1-way controller to the trigger button
                            Util.LogInfo("Programming non-scene device " & Util.DeviceName(objzw_device) & " to be triggered by " & Util.DeviceName(objzw_scene_button) & ", for Scene ID: " & intSceneID.ToString & ", and Level: " & objzw_scene_device.Level.ToString)
                            ' Uses the button number as the parameter number and the member's
                            ' level as the value.
                            objzw_controller_button.API.App.CONFIGURATION_CONFIGURATION_SET(objzw_controller_button, objzw_scene_button.ZWData.Scene_Button, objzw_scene_device.Level, 0)
                        End If
                    End If

                End If

            Next
        End If

        If intsaved_zw_scene_mode = ZW_ConstantsEnums.saved_zw_scene_mode.Device Then
            ' The scene's IncludeHS flag requests the association even when the user setting
            ' excludes HomeSeer. However, Add_HomeSeer_To_Scene rechecks gNoHSZWave on the
            ' device's network and returns without associating when it is set.
            If objzw_scene.IncludeHS Or blnUserSettingDoNotIncludeHomeSeerInZWaveScenes = False Then
                Add_HomeSeer_To_Scene(objzw_scene_button)
                Util.LogInfo("Associating device " & Util.DeviceName(objzw_scene_button) & ", Button " & objzw_scene_button.ZWData.Scene_Button.ToString & " with HomeSeer.")
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds the interface's controller node to the button's association group. When the button is a
    ''' child, this is done on its parent root device. Success is judged only by the exact reply
    ''' text, and the result is logged but not returned to the caller.
    ''' </summary>
    Friend Sub Add_HomeSeer_To_Scene(ByRef zdButton As clsZWaveDevice)
        If zdButton Is Nothing Then Return

        ' Add the CTRL_Node as a direct association to HomeSeer
        Dim zd As clsZWaveDevice = Nothing
        ' A device flagged PARENT is itself the root device that holds the association groups.
        ' Otherwise its parent is used.
        If zdButton.PARENT Then
            zd = zdButton
        Else
            zd = zdButton.GetParent
        End If

        If zd Is Nothing Then Return

        Dim blnUserSettingDoNotIncludeHomeSeerInZWaveScenes As Boolean = False
        ' A missing API or network makes this a silent no-op, as does a set gNoHSZWave below.
        If zd.API Is Nothing Then Return
        If zd.API.MyNetwork Is Nothing Then Return
        blnUserSettingDoNotIncludeHomeSeerInZWaveScenes = zd.API.MyNetwork.gNoHSZWave

        If blnUserSettingDoNotIncludeHomeSeerInZWaveScenes Then Return

        Dim strReply As String = ""

        Util.LogInfo("Setting association for device " & Util.DeviceName(zdButton) & ", Button " & zdButton.ZWData.Scene_Button.ToString & ", to HomeSeer interface: " & zdButton.API.gFriendlyName)

        strReply = ""
        Try
            'Associate Node 1 (HomeSeer) to the "Button" on the device. 
            Dim objAssNodeEnd = New Class_NoObfuscation.AssNodeEnd
            ' The association target is the interface's own controller node, so button presses
            ' reach the interface.
            objAssNodeEnd.Node = zd.API.CTRL_Node
            strReply = zd.API.App.ASSOCIATION_ASSOCIATION_SET(zd, objAssNodeEnd, zdButton.ZWData.Scene_Button, False)

            Util.LogDebug("ADDING ASSOCIATION FROM " & zdButton.Node_ID.ToString & " TO " & zdButton.API.CTRL_Node.ToString & " FOR BUTTON " & zdButton.ZWData.Scene_Button.ToString)

        Catch ex As Exception
            Util.LogWarning("Exception programming manual Z-Wave scene - adding HomeSeer to " & Util.DeviceName(zdButton) & " failed: " & ex.Message & ", Result=" & strReply)

        End Try

        ' Any reply other than this exact text, including an empty reply after an exception, is
        ' logged as a failure.
        If Not strReply.Trim = "Association set successfully" Then
            Util.LogError("Associating scene button to HomeSeer failed (2) - result is: " & strReply)

        End If


    End Sub


    ''' <summary>
    ''' Returns False when validation fails, when association removal fails, or when controller
    ''' configuration fails. After that point, per-member errors are only logged. The steps run in
    ''' order: throttle wait, clear group, set controller scene, configure actuators, set
    ''' associations, save the device.
    ''' </summary>
    Friend Function Program_Manual_ZWave_Scene(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        Dim zc As clsZWaveDevice = Nothing

        ' Only a scene-controller button with a button number above 0 and a findable parent can be
        ' programmed.
        If IsSceneControllerButton(zd) And zd.ZWData.Scene_Button > 0 Then
            zc = zd.GetParent
            If zc Is Nothing Then
                Util.LogWarning("Could not find the parent controller device for button device " & Util.DeviceName(zd) & " - please try optimizing and rescanning the root device to resolve this problem.")
                Return False
            End If

        Else
            Util.LogWarning("Device " & Util.DeviceName(zd) & " is not a Z-Wave Scene Controller Button Device.")
            Return False
        End If


        ' The parent must be flagged PARENT, because all association and configuration calls go
        ' through it.
        If Not zc.PARENT Then Return False

        'To program a Manual ZWave Scene with ZWave devices
        Dim strResult As String = ""

        Dim blnUserSettingDoNotIncludeHomeSeerInZWaveScenes As Boolean = False
        If MyNetwork() IsNot Nothing Then blnUserSettingDoNotIncludeHomeSeerInZWaveScenes = MyNetwork().gNoHSZWave

        ' This is the reverse of the saved-scene path: buttons configured as saved scenes are
        ' refused here.
        If Not zd.ZWData.Scene.IsManual Then
            Util.LogDebug("Programming manual scene for " & Util.DeviceName(zd) & " (" & zc.Node_ID.ToString & ") failed - it is currently configured to be a Saved Scene.")
            Return False
        End If

        If zc IsNot Nothing Then
            ' Same seven-second throttle per controller as in Program_Saved_ZWave_Scene, sharing
            ' the same two fields.
            If zc.Node_ID = gLastControllerSceneProg_ID Then
                Util.LogInfo("Waiting for " & Util.DeviceName(zc) & " to complete saving of previous scene programming command...")
                Do
                    Util.DoWait(20)
                Loop Until Math.Abs((Date.Now.Subtract(gLastControllerSceneProg_Date).TotalSeconds)) > 7

            End If
            gLastControllerSceneProg_ID = zc.Node_ID
            gLastControllerSceneProg_Date = Date.Now
        End If


        Try
            Util.LogDebug("Removing all associations for " & Util.DeviceName(zd) & " (" & zc.Node_ID.ToString & ")")
            strResult = ""
            ' Unlike the saved-scene path, a failed removal here aborts the programming.
            If Not zc.API.App.ASSOCIATION_ASSOCIATION_REMOVE(zc, zd.ZWData.Scene_Button, New Byte() {0}, strResult) Then
                Util.LogWarning("Removing all associations: " & strResult)
                Return False
            End If
        Catch ex As Exception
            Util.LogError("Exception programming manual Z-Wave scene for " & Util.DeviceName(zd) & " (Removing All Assoc) : " & ex.Message)
            Return False
        End Try

        ' An empty scene is allowed only when HomeSeer may be included. The empty branch falls
        ' through to the steps below.
        If zd.ZWData.Scene.Count < 1 Then
            If Not blnUserSettingDoNotIncludeHomeSeerInZWaveScenes Then
                'Just connect HomeSeer as a manual scene

            Else
                Util.LogWarning("Cannot program manual Z-Wave scene for " & Util.DeviceName(zd) & ": Scene information is missing.")
                Return False
            End If
        End If


        Dim intSceneID As Integer
        Dim intRampRate As Integer
        Dim intLevel As Integer

        Try
            ' A HomeScene of 0 marks an On/Off Only scene. Nothing is sent to the controller or to
            ' members, and only the HomeSeer association is made.
            intSceneID = zd.ZWData.Scene.HomeScene
            intRampRate = zd.ZWData.Scene.RampRate

            'Check to see if this is an ON/OFF Only scene (212 - Feit) - if so, do not program any devices
            If intSceneID = 0 Then
                Util.LogInfo("Manual Z-Wave Scene will not be programmed to the devices - Scene Number of ""On/Off Only"" was indicated.")

                'Connect the device(s) directly to HomeSeer
                Util.LogInfo("Setting association for device " & Util.DeviceName(zd) & ", Button " & zd.ZWData.Scene_Button.ToString & ", to HomeSeer.")


                strResult = ""
                Try
                    'Associate Node 1 (HomeSeer) to the "On button" on the master controller
                    Dim objAssNodeEnd = New Class_NoObfuscation.AssNodeEnd
                    objAssNodeEnd.Node = zc.API.CTRL_Node
                    strResult = zc.API.App.ASSOCIATION_ASSOCIATION_SET(zc, objAssNodeEnd, zd.ZWData.Scene_Button, False)

                Catch ex As Exception
                    Util.LogWarning("Exception programming manual Z-Wave scene - adding HomeSeer to " & Util.DeviceName(zd) & " failed: " & ex.Message & ", Result=" & strResult)

                End Try

                ' In the On/Off Only case, the function's result depends entirely on this reply
                ' text.
                If Not strResult.Trim = "Association set successfully" Then
                    Util.LogError("Associating scene button to HomeSeer failed - result is: " & strResult)
                    Return False

                Else
                    Return True

                End If


            End If

            'Program the scene controller button with the scene ID.

            Util.LogDebug("Programming the scene controller: " & Util.DeviceName(zd) & " with Scene " & intSceneID.ToString & ", Duration " & intRampRate.ToString & " for button " & zd.ZWData.Scene_Button.ToString)

            strResult = ""
            Try
                ' For this call, an empty reply means success. Any text, including the exception
                ' message set below, is treated as failure.
                strResult = zc.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_SET(zc.Node_ID, intSceneID, intRampRate, zd.ZWData.Scene_Button)
            Catch ex As Exception
                strResult = "ERROR: Exception " & ex.Message
            End Try

            If Not strResult.Trim = "" Then
                Util.LogError("Programming scene in the controller failed: " & strResult)
                Return False
            End If

        Catch ex As Exception

            Util.LogError("Exception programming manual Z-Wave scene for " & Util.DeviceName(zd) & " (Scene_Button): " & ex.Message)
            Return False
        End Try


        ' When there are no members, the controller keeps its scene setting, HomeSeer is
        ' associated, and the call still succeeds.
        If zd.ZWData.Scene.Count < 1 Then
            Util.LogWarning("Programming manual Z-Wave scene for " & Util.DeviceName(zd) & ": There are no scene devices.")
            Add_HomeSeer_To_Scene(zd)
            Return True
        End If

        ' Re-read so both member loops use the scene's current ramp rate.
        intRampRate = zd.ZWData.Scene.RampRate

        Dim objzw_device As clsZWaveDevice

        'Link the scene controller device as an always-on device like switch or dimmer or lock to the scene

        For Each sd As clsZWSceneData In zd.ZWData.Scene.AllSceneData_Array

            If sd Is Nothing Then Continue For

            objzw_device = Nothing
            Try
                ' Members are resolved by node ID, taking the first device found for that node.
                objzw_device = Find_First_Device_Using_ZWave_NodeID(sd.NodeID)

            Catch ex As Exception
                objzw_device = Nothing
            End Try

            If objzw_device Is Nothing Then Continue For

            ' Scene-capable members store the level and duration under the scene ID. Exceptions
            ' are only logged, so one bad member does not stop the others.
            If MyNetwork IsNot Nothing AndAlso MyNetwork.NodeSupportsClass(objzw_device, Zensys.ZWave.CommandClasses.Types.SCENE_ACTUATOR_CONF) Then
                Try

                    intLevel = sd.Level
                    objzw_device.API.App.SCENE_ACTUATOR_CONF_SCENE_ACTUATOR_CONF_SET_to_Device(objzw_device, intSceneID, intRampRate, intLevel)

                Catch ex As Exception
                    Util.LogWarning("Error manual Z-Wave scene - adding " & Util.DeviceName(objzw_device) & " to scene for " & Util.DeviceName(zd) & " caused: " & ex.Message)
                End Try

            End If
        Next

        ' Re-read before the association loop, the same as before the actuator loop.
        intRampRate = zd.ZWData.Scene.RampRate

        'Link the devices queued to turn on/off after a delay to the scene controller's association

        For Each sd As clsZWSceneData In zd.ZWData.Scene.AllSceneData_Array

            If sd Is Nothing Then Continue For

            ' Members with a nonzero Delay are left out of the button's association group. They
            ' still received the actuator configuration above.
            If sd.Delay <> 0 Then
                Util.LogDebug("Not programming scene, a delay was specified for node: " & sd.NodeID.ToString)

            Else
                objzw_device = Nothing
                Try
                    objzw_device = Find_First_Device_Using_ZWave_NodeID(sd.NodeID)

                Catch ex As Exception
                    objzw_device = Nothing
                End Try

                ' A member whose node ID is the controller node is associated through its
                ' CTRL_Node directly, without needing a device lookup.
                If sd.NodeID = ZWMain.CTRL_Node Then
                    'Add the CTRL_Node as a direct association to HomeSeer
                    Util.LogInfo("Setting association for device " & Util.DeviceName(zd) & ", Button " & zd.ZWData.Scene_Button.ToString & ", to HomeSeer.")

                    Try
                        'Associate Node 1 (HomeSeer) to the "On button" on the master controller
                        Dim objAssNodeEnd = New Class_NoObfuscation.AssNodeEnd
                        objAssNodeEnd.Node = zc.API.CTRL_Node
                        zc.API.App.ASSOCIATION_ASSOCIATION_SET(zc, objAssNodeEnd, zd.ZWData.Scene_Button, False)

                    Catch ex As Exception
                        Util.LogWarning("Exception programming manual Z-Wave scene - adding HomeSeer to " & Util.DeviceName(zd) & " failed: " & ex.Message)

                    End Try

                Else

                    If Not objzw_device Is Nothing Then
                        Util.LogInfo("Setting association for device " & Util.DeviceName(zd) & " to " & Util.DeviceName(objzw_device))

                        'Add scene member as 1-way controller to the trigger button
                        Try
                            ' Adds the member to the button's association group on the parent
                            ' controller, so pressing the button controls the member.
                            zc.API.App.ASSOCIATION_ASSOCIATION_SET(zc, GetDestANE(objzw_device), zd.ZWData.Scene_Button, False)

                        Catch ex As Exception
                            Util.LogError("Exception programming manual Z-Wave scene - adding association from " & Util.DeviceName(objzw_device) & " to " & Util.DeviceName(zd) & " caused exception: " & ex.Message)

                        End Try

                        ' For non-scene-capable members on controllers passing the
                        ' IsCooperSceneController check, the button number is used as the
                        ' parameter number and the member level as the value.
                        If IsCooperSceneController(zd) And sd.NonSceneCapable Then
                            'Cooper scene controllers require associations and parameter settings as such to control non-scene capable devices.
                            Try
                                zc.API.App.CONFIGURATION_CONFIGURATION_SET(zc, zd.ZWData.Scene_Button, sd.Level, 0)
                            Catch ex As Exception
                                Util.LogWarning("Exception programming manual Z-Wave scene - adding non-scene device (Node " & sd.NodeID.ToString & ") to " & Util.DeviceName(zd) & " failed: " & ex.Message)
                            End Try
                        End If

                    End If

                End If

            End If

        Next

        Try
            ' Persists the button device after programming. A failure here is ignored and does not
            ' change the True result.
            DoDBConfigItem(Util.DBDoWhat.SaveZWDevice, zd, zd.dvRef)

        Catch ex As Exception

        End Try

        Return True

    End Function

End Class
End Namespace
