' Builds HomeSeer value-to-status and value-to-graphic pair sets for remote-style Z-Wave devices,
' lists root nodes by command class and location, classifies a device's scene type, and searches
' for free Z-Wave scene IDs from 1 to 255. Each type-specific pair routine takes a clsZWaveDevice,
' checks its PARENT/CHILD flags, and passes each pair to Default_VS_Pairs_AddUpdateUtil or
' Default_VG_Pairs_AddUpdateUtil keyed on dvRef. Some of these routines first clear the existing
' pairs and the device string, and others do not. The two scene ID searches share one method: they
' mark IDs in a 256-entry in-use table from device HomeScene values, device query replies and the
' network's stored scenes, then report the free entries. The device query path can write a new
' HomeScene back into device data.
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.Web.HttpUtility
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Imports ZenSys.ZWave.Xml
Imports ZW_COMMAND_CLASS = Zensys.ZWave.CommandClasses.Types

Namespace HSPI_ZWave
Partial Friend Class clsZwave

#Region "VSVG Pair routines"


#Region "Preset device type specific VSVG settings"
#Region "Devices - VSVG Sets by Type"
    ''' <summary>
    ''' Runs only for parent or child devices. Manufacturer 1 gets fixed status-only pairs: 99 On, 0
    ''' Off, and a 1–98 range. These are added without clearing existing pairs. Any other
    ''' manufacturer falls back to Devices_92_VSVG_Pairs_STANDARD, with dimming taken from Can_Dim.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_SWITCH_REMOTE(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub
        If (dv.PARENT Or dv.CHILD) = False Then Exit Sub

        If (dv.ZWRoot.Manufacturer_ID = 1) Then
            Dim vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vsp.Value = 99
            vsp.Status = "On"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

            vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vsp.Value = 0
            vsp.Status = "Off"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

            ' The range pair formats the value between the prefix and the suffix. For example, a
            ' value of 50 displays as "Dim 50%", while 99 and 0 hit the single-value pairs above.
            vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vsp.PairType = VSVGPairs.VSVGPairType.Range
            vsp.RangeStart = 1
            vsp.RangeEnd = 98
            vsp.RangeStatusPrefix = "Dim "
            vsp.RangeStatusSuffix = "%"
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)
        Else
            Devices_92_VSVG_Pairs_STANDARD(dv, dv.Can_Dim)
        End If

    End Sub

    ''' <summary>
    ''' Runs only for parent devices. Existing status pairs, graphic pairs and the device string are
    ''' cleared first, so calling this again rebuilds the same set instead of adding to the old one.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_AEON_PANIC_BUTTON(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub

        If dv.PARENT = False Then Exit Sub

        hs.DeviceVSP_ClearAll(dv.dvRef, True)
        hs.DeviceVGP_ClearAll(dv.dvRef, True)
        hs.SetDeviceString(dv.dvRef, "", False)

        Dim vsp As VSVGPairs.VSPair
        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        ' On here is &HFF (255), not 99 as in the switch remote routine. The graphic pairs below
        ' are keyed on the same 0 and 255 values, so a status and its icon line up.
        vsp.Value = &HFF
        vsp.Status = "On"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = &H0
        vsp.Status = "Off"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        Dim vgp As VSVGPairs.VGPair
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = &H0
        vgp.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = &HFF
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

    End Sub

    ''' <summary>
    ''' Runs only for parent devices and clears existing pairs first. Values 1 to 8 encode four
    ''' buttons times two actions: button n On is 2n-1 and Held is 2n, so button 3 Held is 6. The
    ''' value 0 means Off.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_AEON_KEYFOB(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub
        If dv.PARENT = False Then Exit Sub

        hs.DeviceVSP_ClearAll(dv.dvRef, True)
        hs.DeviceVGP_ClearAll(dv.dvRef, True)
        hs.SetDeviceString(dv.dvRef, "", False)

        Dim vsp As VSVGPairs.VSPair
        'Scene Activation
        'modify as button presses
        'N.B. start value range at 1 to allow for a default safely at 0
        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = 1
        vsp.Status = "Button 1 On"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = 2
        vsp.Status = "Button 1 Held"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = 3
        vsp.Status = "Button 2 On"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = 4
        vsp.Status = "Button 2 Held"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = 5
        vsp.Status = "Button 3 On"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = 6
        vsp.Status = "Button 3 Held"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = 7
        vsp.Status = "Button 4 On"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = 8
        vsp.Status = "Button 4 Held"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = 0
        vsp.Status = "Off"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        'Set Values
        Dim vgp As VSVGPairs.VGPair
        ' Only value 0 gets the off graphic. Every button value from 1 to 8 gets the same on
        ' graphic, so the icon shows activity but not which button.
        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 0
        vgp.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 1
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 2
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 3
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 4
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 5
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 6
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 7
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = 8
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)

    End Sub

    ''' <summary>
    ''' Accepts parent or child devices and clears existing pairs first. Button statuses use
    ''' multiples of 10 (10 to 80), and 0 is "Ready". No graphic pairs are created for this device.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_AEON_MINIMOTE(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub
        If (dv.PARENT Or dv.CHILD) = False Then Exit Sub

        hs.DeviceVSP_ClearAll(dv.dvRef, True)
        hs.DeviceVGP_ClearAll(dv.dvRef, True)
        hs.SetDeviceString(dv.dvRef, "", False)

        Dim vsp As VSVGPairs.VSPair
        'Scene Activation
        'modify as button presses
        'N.B. start value range at 1 to allow for a default safely at 0
        Dim b As Integer = 1
        ' h/10 alternates odd and even. An odd quotient labels the current button Pressed. An even
        ' quotient labels it Long Pressed and then advances b. Trace: 10 gives Button 1 Pressed,
        ' 20 Button 1 Long Pressed, 30 Button 2 Pressed, and so on up to 80 Button 4 Long Pressed.
        For h As Integer = 10 To 80 Step 10
            vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
            vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vsp.Value = h
            If Convert.ToInt16(h / 10) Mod 2 = 0 Then
                vsp.Status = "Button " + b.ToString + " Long Pressed"
                b += 1
            Else
                vsp.Status = "Button " & b & " Pressed"
            End If
            vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
            Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)
        Next

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Status)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = 0
        vsp.Status = "Ready"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Values
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

    End Sub

    ''' <summary>
    ''' Accepts parent or child devices but does not clear existing pairs. Both pairs are
    ''' ePairStatusControl.Both rendered as buttons, so 255 (Scene On) and 0 (Scene Off) serve as
    ''' both displayed status and user control.
    ''' </summary>
    Private Sub Devices_92_VSVG_Pairs_ZWAVE_COMMAND_CLASS_SCENE(ByRef dv As clsZWaveDevice)
        If dv Is Nothing Then Exit Sub
        If (dv.PARENT Or dv.CHILD) = False Then Exit Sub

        'Scene Activation
        'modify as button presses
        Dim vsp As VSVGPairs.VSPair
        vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = &HFF
        vsp.Status = "Scene On"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vsp.Value = &H0
        vsp.Status = "Scene Off"
        vsp.Render = HomeSeerAPI.Enums.CAPIControlType.Button
        Default_VS_Pairs_AddUpdateUtil(dv.dvRef, vsp)

        Dim vgp As VSVGPairs.VGPair
        'Set Values
        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = &H0
        vgp.Graphic = "/images/HomeSeer/status/off.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)
        vgp = Nothing
        vgp = New VSVGPairs.VGPair
        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
        vgp.Set_Value = &HFF
        vgp.Graphic = "/images/HomeSeer/status/on.gif"
        Default_VG_Pairs_AddUpdateUtil(dv.dvRef, vgp)


    End Sub
#End Region

#End Region


#End Region
#Region "Special Function Devices"

    ''' <summary>
    ''' Gets a list of all devices that have been auto-classed as a Honeywell in Wall switch.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function NodeList_HSWX200() As List(Of clsZWaveDevice)

        ' The list is created before the Try. Any exception is swallowed and the devices gathered
        ' so far are returned, so the result is never Nothing but may be partial.
        Dim lgList As New List(Of clsZWaveDevice)

        Try

            Dim dList = MyNetwork.MyDevicesParents

            For Each d In dList
                If IsHSWX200(d) Then
                    lgList.Add(d)
                End If
            Next
        Catch ex As Exception

        End Try

        Return lgList

    End Function

    ''' <summary>
    ''' Gets an array of nodeIDs that match a CommandClass can be filtered. Root devices only. Sorted by name.
    ''' </summary>
    ''' <param name="ClassMatch"></param>
    ''' <param name="Location"></param>
    ''' <param name="Location2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function NodeList_ClassMatch(ClassMatch As ZW_COMMAND_CLASS, Optional Location As String = "All", Optional Location2 As String = "All") As Byte()

        Dim zd As clsZWaveDevice = Nothing
        Dim L1 As String = ""
        Dim L2 As String = ""

        Dim NodeList As New List(Of Byte)

        ' Returns Nothing, not an empty array, when HomeSeer reports no devices. Callers must
        ' handle both Nothing and an empty array.
        If hs.DeviceCount() < 1 Then Return Nothing


        Dim zList = MyNetwork.MyDevicesSortedName

        If Not zList Is Nothing AndAlso zList.Count > 0 Then
            ' The result follows MyDevicesSortedName order. Entries are skipped when null, not a
            ' parent, having an invalid node ID, or lacking an HSDV.
            For Each zd In zList
                If zd Is Nothing Then Continue For
                If Not zd.PARENT Then Continue For
                If InvalidNode(zd.Node_ID) Then Continue For
                If zd.HSDV Is Nothing Then Continue For

                L1 = zd.HSDV.Location(hs)
                L2 = zd.HSDV.Location2(hs)
                If L1 Is Nothing Then L1 = ""
                If L2 Is Nothing Then L2 = ""

                ' Passing "All" disables a location filter, and that check is case-sensitive, so
                ' "all" is treated as a real location name. Matching against the device's location
                ' is trimmed and case-insensitive: " Kitchen" matches "kitchen". Null device
                ' locations become "", so they match only a blank filter.
                If Location = "All" Or (Location <> "All" And L1.Trim.ToLower = Location.Trim.ToLower) Then
                    If Location2 = "All" Or (Location2 <> "All" And L2.Trim.ToLower = Location2.Trim.ToLower) Then
                        ' A node is added only when it passes both location filters and the
                        ' network says it supports ClassMatch.
                        If Not MyNetwork Is Nothing AndAlso MyNetwork.NodeSupportsClass(zd, ClassMatch) Then
                            NodeList.Add(zd.Node_ID)
                        End If
                    End If
                End If

            Next
        End If

        Return NodeList.ToArray

    End Function

#End Region


#Region "Scenes"
    '''' <summary>
    '''' Determines Scene member type. Manual, Aspire or Standalone
    '''' </summary>
    '''' <param name="zd"></param>
    '''' <returns></returns>
    '''' <remarks></remarks>
    Friend Function GetDeviceZWaveSceneType(ByRef zd As clsZWaveDevice) As ZWave_Scene_Type

        ' Any missing link in the device, ZWData, Scene chain gives NotAScene. IsManual is tested
        ' before the ID fields, so a manual scene is reported as Manual even if it also holds an
        ' Aspire or home scene ID.
        If zd Is Nothing Then Return ZWave_Scene_Type.NotAScene
        If zd.ZWData Is Nothing Then Return ZWave_Scene_Type.NotAScene
        If zd.ZWData.Scene Is Nothing Then Return ZWave_Scene_Type.NotAScene
        If zd.ZWData.Scene.IsManual Then Return ZWave_Scene_Type.Manual

        Dim ZWS_Scene As clsZWScene = Nothing

        'zd.ZWData.Scene found 
        Try
            ZWS_Scene = zd.ZWData.Scene
        Catch ex As Exception
            ZWS_Scene = Nothing
        End Try

        'Figure out the scene type based on ZWState object.
        If ZWS_Scene IsNot Nothing Then
            ' An Aspire ID takes priority over a HomeScene ID. A scene object with neither one
            ' positive is classed as SavedHSDevice.
            If ZWS_Scene.AspireScene > 0 Then Return ZWave_Scene_Type.Aspire
            If ZWS_Scene.HomeScene > 0 Then Return ZWave_Scene_Type.Standalone
            Return ZWave_Scene_Type.SavedHSDevice
        End If

        Return ZWave_Scene_Type.NotAScene

    End Function

    ''' <summary>
    ''' Returns the lowest scene ID from 1 to 255 not marked in use, or 0 with a logged warning when
    ''' all are taken. Index 0 of SceneList is never read by the final loop, so 0 can only mean
    ''' "none free".
    ''' </summary>
    Friend Function FindFreeSceneID() As Byte

        'Count - Number of Scenes defined in device.
        Dim SceneCount As Integer = 0

        'Array YES=In use. Not listed = Free.
        Dim SceneList(255) As Boolean
        Dim inUse As Boolean = False 'Value assigned to a state that uses it


        ' Every early exit jumps to no_scene, so the device scan is skipped but IDs held by the
        ' network's stored scenes are still marked in use.
        If DM.Device_Count() < 1 Then GoTo no_scene

        If MyNetwork Is Nothing Then GoTo no_scene

        Dim dList As List(Of clsZWaveDevice) = MyNetwork.MyDevices
        If dList Is Nothing Then GoTo no_scene
        If dList.Count < 1 Then GoTo no_scene

        For Each dv As clsZWaveDevice In dList

            If dv Is Nothing Then
                Continue For
            End If

            If dv.ZWData Is Nothing Then
                Continue For
            End If

            If dv.ZWData.Scene Is Nothing Then
                Continue For
            End If

            ' Only devices whose root supports scene controller configuration and that
            ' IsSceneControllerButton accepts contribute IDs from the device scan.
            If (dv.ZWRoot.CheckClass(ZW_COMMAND_CLASS.COMMAND_CLASS_SCENE_CONTROLLER_CONF) = False) Then
                Continue For
            End If

            If IsSceneControllerButton(dv) = False Then
                Continue For
            End If

            'HomeSeer scene ID
            inUse = False 'Value assigned to a state that uses it
            ' A HomeScene from 1 to 255 counts as known and skips the device query.
            If dv.ZWData.Scene.HomeScene > 0 And dv.ZWData.Scene.HomeScene <= 255 Then
                SceneList(dv.ZWData.Scene.HomeScene) = True
                inUse = True
            End If

            If inUse = False Then

                'Aspire/Controller scene ID
                Dim sl() As Byte = Nothing
                ' This is only reached when HomeScene is outside 1 to 255. The device is then
                ' queried, and its reply is used only if it has more than three bytes and index 3
                ' is from 1 to 255.
                sl = dv.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_GET(dv, dv.ZWData.Scene_Button)

                If sl IsNot Nothing Then
                    If sl.Length > 3 Then
                        SceneCount = sl(3)
                        If SceneCount > 0 And SceneCount < 256 Then
                            ' When the reply's button byte at index 2 equals this device's
                            ' Scene_Button, the ID at index 3 is written back to HomeScene, unless
                            ' HomeScene is 0 (a manual scene's "On/Off only"). This search
                            ' therefore changes device data, and later calls take the HomeScene
                            ' path instead of querying the device.
                            SceneList(SceneCount) = True

                            '*** Compare button to scene button (is this better than the below?) (HAS TO BE THE SAME AS THE SCENE ACTIVATION() KEY VALUE.
                            If sl(2) = dv.ZWData.Scene_Button AndAlso dv.ZWData.Scene.HomeScene <> 0 Then dv.ZWData.Scene.HomeScene = SceneCount

                        End If
                    End If
                End If
            End If
        Next

no_scene:

        Dim ZWS_Scene As clsZWScene = Nothing
        ' The upper bound becomes -1 when MyNetwork is Nothing, so the loop body does not run.
        ' Otherwise it walks indices 0 through the last stored scene.
        For i As Integer = 0 To If(MyNetwork Is Nothing, -1, MyNetwork.Scene_Count_MinusOne)
            ZWS_Scene = MyNetwork.Scene_Get_ByIndex(i)
            If ZWS_Scene IsNot Nothing Then
                ' Both the Aspire and home IDs of each stored scene are marked. A scene holding 3
                ' and 7 blocks both numbers.
                If ZWS_Scene.AspireScene > 0 And ZWS_Scene.AspireScene < 256 Then SceneList(ZWS_Scene.AspireScene) = True
                If ZWS_Scene.HomeScene > 0 And ZWS_Scene.HomeScene < 256 Then SceneList(ZWS_Scene.HomeScene) = True
            End If
        Next

        ' The first unmarked ID wins. With 1, 2 and 4 marked, this returns 3.
        For i As Integer = 1 To 255
            If SceneList(CByte(i)) = False Then
                Return CByte(i)
            End If
        Next

        Const msg As String = "There are no more available Z-Wave Scene IDs (Max 255)."
        Util.LogWarning(msg, Nothing, "")

        Return 0

    End Function

    ''' <summary>
    ''' Builds the same in-use table as FindFreeSceneID, but returns every free ID in ascending
    ''' order. It returns Nothing when all 255 are taken. Any exception is logged, and the IDs
    ''' collected up to that point are returned, which may be an empty array.
    ''' </summary>
    Friend Function FreeSceneList() As Integer()

        'Count - Number of Scenes defined in device.
        Dim SceneCount As Integer = 0

        'Array YES=In use. Not listed = Free.
        Dim SceneList(255) As Boolean
        Dim inUse As Boolean = False 'Value assigned to a state that uses it

        Dim fsList As New List(Of Integer)

        Try
            ' As in FindFreeSceneID, an early exit still lets the stored network scenes be marked
            ' after no_scene.
            If DM.Device_Count() < 1 Then GoTo no_scene

            If MyNetwork Is Nothing Then GoTo no_scene

            Dim dList As List(Of clsZWaveDevice) = MyNetwork.MyDevices
            If dList Is Nothing Then GoTo no_scene
            If dList.Count < 1 Then GoTo no_scene

            For Each dv As clsZWaveDevice In dList

                If dv Is Nothing Then Continue For
                If dv.ZWData Is Nothing Then Continue For
                If dv.ZWData.Scene Is Nothing Then Continue For
                ' A null ZWRoot is skipped here before CheckClass is called on it.
                If dv.ZWRoot Is Nothing Then Continue For
                If dv.ZWRoot.CheckClass(ZW_COMMAND_CLASS.COMMAND_CLASS_SCENE_CONTROLLER_CONF) = False Then Continue For

                If IsSceneControllerButton(dv) = False Then
                    Continue For
                End If

                'HomeSeer scene ID
                inUse = False 'Value assigned to a state that uses it
                If dv.ZWData.Scene.HomeScene > 0 And dv.ZWData.Scene.HomeScene <= 255 Then
                    SceneList(dv.ZWData.Scene.HomeScene) = True
                    inUse = True
                End If

                If inUse = False Then

                    'Aspire/Controller scene ID
                    Dim sl() As Byte = Nothing
                    ' This device query runs only when HomeScene is outside 1 to 255. As in
                    ' FindFreeSceneID, a matching button byte at index 2 writes the index 3 ID
                    ' back into HomeScene unless HomeScene is 0, so listing free IDs can also
                    ' change device data.
                    sl = dv.API.App.SCENE_CONTROLLER_CONF_SCENE_CONTROLLER_CONF_GET(dv, dv.ZWData.Scene_Button)

                    If sl IsNot Nothing Then
                        If sl.Length > 3 Then
                            SceneCount = sl(3)
                            If SceneCount > 0 And SceneCount < 256 Then
                                SceneList(SceneCount) = True

                                '*** Compare button to scene button (is this better than the below?) (HAS TO BE THE SAME AS THE SCENE ACTIVATION() KEY VALUE.
                                If sl(2) = dv.ZWData.Scene_Button AndAlso dv.ZWData.Scene.HomeScene <> 0 Then dv.ZWData.Scene.HomeScene = SceneCount

                            End If
                        End If
                    End If
                End If
            Next

no_scene:

            Dim ZWS_Scene As clsZWScene = Nothing
            ' Stored scenes are merged the same way as in FindFreeSceneID, and the loop is skipped
            ' when MyNetwork is Nothing.
            For i As Integer = 0 To If(MyNetwork Is Nothing, -1, MyNetwork.Scene_Count_MinusOne)
                ZWS_Scene = MyNetwork.Scene_Get_ByIndex(i)
                If ZWS_Scene IsNot Nothing Then
                    If ZWS_Scene.AspireScene > 0 And ZWS_Scene.AspireScene < 256 Then SceneList(ZWS_Scene.AspireScene) = True
                    If ZWS_Scene.HomeScene > 0 And ZWS_Scene.HomeScene < 256 Then SceneList(ZWS_Scene.HomeScene) = True
                End If
            Next

            For i As Integer = 1 To 255
                If SceneList(i) = False Then 'N.B. if the scene is running but is not part of the root device for the phys controller, it won't be returned as free wrongly.
                    fsList.Add(i)
                End If
            Next

            ' Callers see Nothing when no ID is free. An empty array can still come back after an
            ' exception caught below.
            If fsList.Count = 0 Then
                Return Nothing
            End If

        Catch ex As Exception
            Util.LogError("Exception in Free Scene: " + ex.Message, Nothing, "")
        End Try

        Return fsList.ToArray

    End Function

#End Region


End Class
End Namespace
