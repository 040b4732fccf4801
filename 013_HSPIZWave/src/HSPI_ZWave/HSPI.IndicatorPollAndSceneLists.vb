' Builds the HTML option panels for the Z-Wave event and action editors: an indicator picker, a
' poll-target picker and a scene picker. Each function reads the network's device list or scene
' table and fills jQuery drop-down lists. Each control's id is a fixed prefix plus sUnique, and
' the current selection is taken from the EvACT_ZWAVE record passed in. IndicatorList calls
' Indicator_Buttons twice: once to test each device for selectable buttons, and once to build the
' button list for the chosen device. SceneList also rebuilds the network's shared colMD table,
' whose "K" keys are the values its drop-down posts.
#Region "Imports"
Imports Scheduler
Imports System.Text
Imports HomeSeerAPI
Imports System.Collections.Generic
Imports Zensys.ZWave
Imports HSCF.Communication.ScsServices.Service

#End Region

Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits ScsService
    Implements IPlugInAPI

#Region "Event Builders"

    ''' <summary>
    ''' Returns "Choose A Device", plus a button list when the chosen device has several association
    ''' groups, plus a level list for LED-on actions on scene-button devices. It returns an error
    ''' line when no device qualifies.
    ''' </summary>
    Private Function IndicatorList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String
        ' Returns an empty string, not an error, when any input is missing or sUnique is blank.
        If sUnique Is Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) = True Then Return ""
        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim zd As clsZWaveDevice = Nothing
        Dim sb As New Text.StringBuilder
        Dim jqdBut As clsJQuery.jqDropList = Nothing
        Dim SortList As New SortedList

        Dim jqdDevice As New clsJQuery.jqDropList("IndDevice" & sUnique, "Events", True)
        ' The blank first entry with value -1 is preselected, so an unset event shows no device.
        jqdDevice.AddItem(" ", "-1", True)
        Dim bDevice As Boolean = False
        Dim zdc As List(Of clsZWaveDevice) = Nothing
        Dim bSceneButton As Boolean = False
        Dim sName As String = ""
        Dim sKey As String = ""
        Dim sRef As String = ""
        Dim bIndicator As Boolean = False

        ' With no devices in the device manager the list is skipped, and bDevice stays False, so
        ' the error text is returned.
        If DM.Device_Count < 1 Then
        Else
            zdc = zNet.MyDevices

            If zdc IsNot Nothing AndAlso zdc.Count >= 1 Then

                For Each zd In zdc
                    If zd Is Nothing Then Continue For

                    If ValidNode(zd.Node_ID) = False Then Continue For

                    ' Devices with manufacturer ID 59 and devices matching the wall-controller
                    ' check are never offered as indicator targets.
                    If zd.ZWRoot.Manufacturer_ID = 59 Then
                        Continue For
                    End If

                    If clsZwave.IsLevitonWallController(zd) Then
                        Continue For
                    End If

                    bIndicator = False

                    'get indicator class
                    If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Indicator) = True Then
                        sName = DeviceName(zd)

                        ' A device with the Indicator class qualifies if it also has
                        ' Scene_Controller_Conf. For manufacturer 26 only the parent device
                        ' qualifies. Any other manufacturer qualifies by default, subject to the
                        ' button test below.
                        If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.Scene_Controller_Conf) = True Then
                            bIndicator = True
                        ElseIf zd.ZWRoot.Manufacturer_ID = 26 Then
                            If zd.PARENT = True Then
                                bIndicator = True
                            End If
                        Else
                            bIndicator = True
                        End If

                        ' Manufacturer 12 devices are not put through the button test and keep
                        ' their bIndicator result. Their presence alone sets bSceneButton, which
                        ' later allows the level list.
                        If clsZwave.IsCooperSceneController(zd) Then
                        ElseIf zd.ZWRoot.Manufacturer_ID = 12 Then
                            'scene controller devices should not be selected here but as a scene action. we want to avoid duplicate controls
                            bSceneButton = True
                        Else
                            If zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.Switch_Remote Then
                            ElseIf zd.ZWRoot.Node_Type = Zensys.ZWave.GenericDevices.Types.Entry_Control Then
                            Else
                                'check for buttons
                                jqdBut = Nothing
                                ' Indicator_Buttons may overwrite EVA.ZA_int with a scene button
                                ' or 0, so the saved value is restored to keep this probe from
                                ' changing the event's stored button.
                                Dim iSavedInt As Integer = EVA.ZA_int
                                Indicator_Buttons(zd, zNet, jqdBut, sUnique, EVA)
                                EVA.ZA_int = iSavedInt

                                If jqdBut Is Nothing Then
                                    bIndicator = False
                                Else
                                    ' Indicator_Buttons always adds the blank and "All Buttons"
                                    ' entries first, so a count of 2 means no real button was
                                    ' found. For example, groups {1, 0xFF} add nothing, while {1,
                                    ' 2} make four items.
                                    If jqdBut.items.Count = 2 Then
                                        bIndicator = False
                                    End If

                                    jqdBut = Nothing
                                End If
                            End If
                        End If

                        ' The sort key orders the list by location, then location2, home ID, node
                        ' and address, so devices in the same location appear together.
                        If bIndicator = True Then
                            'key = loc & loc2 & homeid & node & address
                            sKey = zd.Location & " " & zd.Location2 & " " & zd.HomeID & " " & zd.Node_ID.ToString & " " & zd.Address
                            ' SortedList.Add throws on a duplicate key, so a repeated key gets the
                            ' device reference appended.
                            If SortList.ContainsKey(sKey) = True Then
                                sKey = sKey & " " & zd.dvRef.ToString
                            End If
                            SortList.Add(sKey, zd)
                            bDevice = True

                            ' When the device currently stored in the event is listed, the level
                            ' list is allowed for it, unless the scene-controller check matches
                            ' that device.
                            If zd.dvRef = EVA.ZA_ref Then
                                If clsZwave.IsCooperSceneController(zd) = False Then
                                    bSceneButton = True
                                End If
                            End If
                        End If
                    End If
                Next

                'add values in order
                For intIndex As Integer = 0 To SortList.Count - 1
                    ' GetByIndex returns entries in key order, so the drop-down follows the
                    ' location-based sort and not the network order.
                    zd = SortList.GetByIndex(intIndex)
                    If zd Is Nothing Then Continue For

                    sName = DeviceName(zd.dvRef)
                    sRef = zd.dvRef.ToString
                    jqdDevice.AddItem(sName, sRef, zd.dvRef = EVA.ZA_ref)
                Next
            End If
        End If

        If bDevice = False Then
            Return HTML_Font("", "", "event_Txt_Error") & "There are no Z-Wave devices supporting the Indicator Command Class.</font>"
        End If

        '
        'start the output
        '
        With sb
            'start the table
            .Append(HTML_StartTable())

            '
            'start us off with the begin button
            '
            .Append(HTML_StartRow())

            'start the left cell
            .Append(HTML_StartCell("", 8))
            .Append("Choose A Device:")
            .Append("<br>" & vbCrLf)
            .Append(jqdDevice.Build)
            .Append("</td>" & vbCrLf)
        End With

        '
        '-----
        '

        If EVA.ZA_ref > 0 Then
            'get this device
            Try
                zd = DM.Device_Get(EVA.ZA_ref)
            Catch ex As Exception
                zd = Nothing
            End Try
        Else
            zd = Nothing
        End If

        '
        'lets see if there are buttons we need to select

        'check for buttons
        jqdBut = Nothing
        ' Unlike the probe above, EVA.ZA_int is not restored here, so a single-button device
        ' resets the stored button to 0.
        Indicator_Buttons(zd, zNet, jqdBut, sUnique, EVA)

        If jqdBut IsNot Nothing Then
            '
            With sb
                .Append(HTML_StartCell("", 2))
                .Append("Choose Indicator:")
                .Append("<br>" & vbCrLf)
                .Append(jqdBut.Build)
                .Append("</td>" & vbCrLf)
            End With
        End If
        '
        '-----
        '
        If bSceneButton = True Then
            ' The level list appears only for the LED-on action subtype, and only when the chosen
            ' device has a HomeSeer device object.
            If EVA.ZA_subtype = ZW_ConstantsEnums.ZWave_EventAction_Type.ZW_LED_On Then
                '
                'build the dim amount
                '
                If zd IsNot Nothing Then
                    If zd.HSDV IsNot Nothing Then
                        Dim jquRamp As New clsJQuery.jqDropList("IndAmount" & sUnique, "Events", True)
                        jquRamp.AddItem(" ", "-1", True)

                        ' For manufacturer 838, product 513, type 257 the list keeps only the
                        ' blank entry, so no level can be picked.
                        If zd.ZWRoot.Manufacturer_ID = 838 And _
                            zd.ZWRoot.Manufacturer_Prod_ID = 513 And _
                            zd.ZWRoot.Manufacturer_Prod_Type = 257 Then
                        Else
                            ' Levels 1 to 99 are listed, then 255. The value 255 turns the switch
                            ' on at its previously set level instead of setting a level.
                            For intIndex As Integer = 1 To 99
                                jquRamp.AddItem("Level " & intIndex.ToString, intIndex.ToString, EVA.ZA_Level = intIndex)
                            Next

                            'for switches max is 0xFF which toggles the switch to value set previously
                            jquRamp.AddItem("Level On (255)", "255", EVA.ZA_Level = 255)
                        End If

                        With sb
                            .Append(HTML_StartCell("", 2))
                            .Append("Choose Level:")
                            .Append("<br>" & vbCrLf)
                            .Append(jquRamp.Build)
                            .Append("</td>" & vbCrLf)
                        End With
                    End If
                End If
            End If
        End If

        ' The row opened before the device cell is closed here together with the table, whatever
        ' cells were added.
        With sb
            'end current row
            .Append("</tr>" & vbCrLf & "</table>" & vbCrLf & vbCrLf)

            Return .ToString
        End With
    End Function

    ''' <summary>
    ''' Builds a button drop-down into Butt from the parent device's association groups. Butt stays
    ''' Nothing when the device has no parent or counts as single-button, and single-button devices
    ''' also get EVA.ZA_int set to 0. Any exception is swallowed, so callers must treat Butt as
    ''' Nothing when it was never built.
    ''' </summary>
    Private Sub Indicator_Buttons(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef Butt As clsJQuery.jqDropList, ByRef sUnique As String, ByRef EVA As EvACT_ZWAVE)

        If zd Is Nothing Then Return
        If zNet Is Nothing Then Return

        Dim zd2 As clsZWaveDevice = Nothing
        Dim bSingleButtonDevice As Boolean

        ' Buttons belong to the parent node's associations, so a child device is resolved to its
        ' parent before the groups are read.
        zd2 = zd.GetParent
        If zd2 Is Nothing Then Return

        Try
            bSingleButtonDevice = False
            ' A device counts as single-button when exactly one association group was reported, or
            ' when exactly one listed group differs from 0xFF. For example, the list {1, 0xFF}
            ' gives one button.
            If zd2.ZWRoot.Associations.Num_Ass_Groups_Reported = 1 Then bSingleButtonDevice = True

            'check to see if we have more than one button
            Dim intHaveButton As Integer = 0
            For Each b As Byte In zd2.ZWRoot.Associations.AssGroupList
                If b = &HFF Then
                Else
                    intHaveButton += 1
                End If
            Next

            'if more than 1, then all good
            If intHaveButton = 1 Then
                bSingleButtonDevice = True
            End If

            '
            'check to see if this is a scene controller. only one button marked per child rather than per parent
            If clsZwave.IsSceneControllerButton(zd) = True And zd.ZWData.Scene_Button > 0 Then
                bSingleButtonDevice = True
                '
                'just select one button of the scene controller
                EVA.ZA_int = zd.ZWData.Scene_Button
            End If

            If bSingleButtonDevice = False Then
                'build the list
                Butt = New clsJQuery.jqDropList("Button" & sUnique, "Events", True)
                Butt.AddItem(" ", "-1", True)
                Butt.AddItem("All Buttons", "0", EVA.ZA_int = 0)

                'this will grab buttons
                For Each b As Byte In zd2.ZWRoot.Associations.AssGroupList
                    ' Group 0xFF is skipped here, the same value the counting loop skips.
                    If b = &HFF Then
                        'ignore, multichann specific
                    Else
                        Butt.AddItem("Button " & b.ToString, b.ToString, EVA.ZA_int = b)
                    End If
                Next
            Else
                'set to 0 as default
                EVA.ZA_int = 0
            End If


        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns a poll-target picker that shows either root devices or child devices, depending on
    ''' the ListRoot flag. A toggle button labelled with the other mode sits beside it. The picker
    ''' also copies the network's raw home ID into EVA.
    ''' </summary>
    Private Function PollNodeList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String
        If sUnique Is Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) = True Then Return ""
        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim zd As clsZWaveDevice = Nothing
        Dim zdc As List(Of clsZWaveDevice) = Nothing
        Dim sRoots As New SortedList
        Dim sChilds As New SortedList
        Dim sName As String = ""
        ' The home ID is stored on the event before any device is listed, even when the list turns
        ' out to be empty.
        EVA.ZA_HomeIDRaw = zNet.HomeIDRaw

        'We will first populate the root and child device combo boxes
        If DM.Device_Count < 1 Then
        Else
            zdc = zNet.MyDevices

            If zdc IsNot Nothing AndAlso zdc.Count >= 1 Then

                For Each zd In zdc
                    If zd Is Nothing Then Continue For

                    If ValidNode(zd.Node_ID) = False Then Continue For

                    sName = DeviceName(zd)

                    ' ZWData.PARENT decides whether a device goes into the root list or the child
                    ' list. Each list is keyed by display name, so both are sorted alphabetically.
                    If zd.ZWData.PARENT = True Then
                        'root

                        If sRoots.ContainsKey(sName) = True Then
                            Do
                                sName = sName & "  " & zd.dvRef.ToString
                            Loop While sRoots.ContainsKey(sName) = True
                        End If

                        Try
                            sRoots.Add(sName, zd)
                        Catch ex As Exception

                        End Try
                    Else
                        'kid

                        If sChilds.ContainsKey(sName) = True Then
                            Do
                                sName = sName & "  " & zd.dvRef.ToString
                            Loop While sChilds.ContainsKey(sName) = True
                        End If

                        Try
                            sChilds.Add(sName, zd)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
        End If

        'a couple variables we will need
        Dim bRoot As Boolean = False
        Dim bKid As Boolean = False

        '
        'start the output
        '
        Dim sb As New StringBuilder
        With sb
            'start the table
            .Append(HTML_StartTable())

            '
            'start us off with the begin button
            '
            .Append(HTML_StartRow())
            .Append(HTML_StartCell("", 1, HTML_Align.CENTER))

            'here is our internal poll all control, even though it is an action option, I am just going to stick it here
            Dim jqbRoot As New clsJQuery.jqButton("ListRoot" & sUnique, "", "Events", True)
            ' The button label names the mode the click switches to, so while roots are listed it
            ' reads "List Child Devices".
            If ListRoot = True Then
                jqbRoot.label = "List Child Devices"

                '
                .Append(jqbRoot.Build)
                '
            Else
                jqbRoot.label = "List Root Devices"

                .Append(jqbRoot.Build)
            End If

            .Append("</td>")

            'start an empty cell
            .Append(HTML_StartCell("", 1) & AddNBSP(2) & "</td>" & vbCrLf)

            'start the right cell
            .Append(HTML_StartCell("", 10, HTML_Align.LEFT))

            If ListRoot = True Then
                .Append("<b>Z-Wave Root Devices: </b>" & HTML_Font("", "", "event_Txt_Option") & "Selecting a root device will result in all child devices being polled.</font>")
            Else
                .Append("<b>Z-Wave Child Devices: </b>" & HTML_Font("", "", "event_Txt_Option") & "Selecting a child device will cause the poll to update only the child device.</font>")
            End If

            .Append("<br>" & vbCrLf)

            'create the combo box
            If ListRoot = True Then
                ' The drop-down is only written when at least one device is added. Otherwise the
                ' cell holds just the heading text.
                Dim jqdRoot As New clsJQuery.jqDropList("PollNodeRoot" & sUnique, "Events", True)
                jqdRoot.AddItem(" ", "-1", True)

                If sRoots IsNot Nothing Then
                    If sRoots.Count > 0 Then
                        For intIndex As Integer = 0 To sRoots.Count - 1
                            zd = sRoots.GetByIndex(intIndex)
                            If zd Is Nothing Then Continue For

                            bRoot = True
                            ' The entry whose device reference equals EVA.ZA_ref is preselected,
                            ' and the posted value is that reference as text.
                            jqdRoot.AddItem(DeviceName(zd.dvRef), zd.dvRef.ToString, EVA.ZA_ref = zd.dvRef)
                        Next
                    End If
                End If

                If bRoot = True Then
                    .Append(jqdRoot.Build)
                End If
            Else
                Dim jqdKid As New clsJQuery.jqDropList("PollNodeKid" & sUnique, "Events", True)
                jqdKid.AddItem(" ", "-1", True)

                If sChilds IsNot Nothing Then
                    If sChilds.Count > 0 Then
                        For intIndex As Integer = 0 To sChilds.Count - 1
                            zd = sChilds.GetByIndex(intIndex)
                            If zd Is Nothing Then Continue For

                            bKid = True
                            jqdKid.AddItem(DeviceName(zd.dvRef), zd.dvRef.ToString, EVA.ZA_ref = zd.dvRef)
                        Next
                    End If
                End If

                If bKid = True Then
                    .Append(jqdKid.Build)
                End If
            End If

            'end current row
            .Append("</td></tr>" & vbCrLf & "</table>" & vbCrLf & vbCrLf)

            Return .ToString
        End With
    End Function

    ''' <summary>
    ''' Rebuilds zNet.colMD with scene entries from scene-controller buttons and from the network
    ''' scene table, then lists them ordered by scene ID. A drop-down value is a colMD key, so it
    ''' only means something against the table this call just built.
    ''' </summary>
    Private Function SceneList(ByVal sUnique As String, ByRef zNet As clsZWNetwork_V3dot0, ByRef EVA As EvACT_ZWAVE) As String
        If sUnique Is Nothing Then Return ""
        If String.IsNullOrEmpty(sUnique.Trim) = True Then Return ""
        If zNet Is Nothing Then Return ""
        If EVA Is Nothing Then Return ""

        Dim MEE As MEEAScenes = Nothing
        Dim zws As clsZWScene
        Dim intCount As Integer = 0
        Dim zd As clsZWaveDevice = Nothing

        ' colMD lives on the network object and is emptied on every call, so keys restart at "K0"
        ' each time the list is drawn.
        If zNet.colMD Is Nothing Then
            zNet.colMD = New SortedList
        Else
            zNet.colMD.Clear()
        End If

        Dim zdc As List(Of clsZWaveDevice) = zNet.MyDevices

        If zdc Is Nothing Then

        Else
            If zdc.Count < 1 Then

            Else
                For Each zd In zdc
                    If zd Is Nothing Then Continue For
                    If zd.ZWData Is Nothing Then Continue For

                    If zd.ZWData.Scene Is Nothing Then Continue For

                    ' Only scene-controller buttons whose scene type is not NotAScene are
                    ' considered. For each, the type decides whether the entry gets a name and ID.
                    If clsZwave.IsSceneControllerButton(zd) = True Then
                        'get the type of scene
                        Dim ty As ZW_ConstantsEnums.ZWave_Scene_Type = zNet.gZWave.GetDeviceZWaveSceneType(zd)
                        If ty = ZW_ConstantsEnums.ZWave_Scene_Type.NotAScene Then
                            Continue For
                        End If

                        MEE = New MEEAScenes
                        MEE.dvRef = zd.dvRef
                        MEE.SceneType = ty

                        ' Entries left with an empty dvScene are dropped at the name check below.
                        ' From buttons, that means the saved-device type survives only when the
                        ' network still has a scene with that name, and the manual type only when
                        ' it has a name.
                        If ty = ZW_ConstantsEnums.ZWave_Scene_Type.Aspire Then
                            MEE.dvScene = ""
                        ElseIf ty = ZW_ConstantsEnums.ZWave_Scene_Type.SavedHSDevice Then
                            'the saved hs var == the scene name
                            'make sure we get a key value
                            MEE.dvScene = zd.ZWData.Scene.SceneName
                            MEE.SceneID = zd.ZWData.Scene.HomeScene

                            Dim zws2 As clsZWScene = Nothing
                            Try
                                ' Scene_Get failures are treated like a missing scene, clearing
                                ' both the name and the ID.
                                zws2 = zNet.Scene_Get(MEE.dvScene.Trim)
                            Catch ex As Exception
                                zws2 = Nothing
                            End Try

                            If zws2 Is Nothing Then
                                MEE.dvScene = ""
                                MEE.SceneID = 0
                            End If

                        ElseIf ty = ZW_ConstantsEnums.ZWave_Scene_Type.Manual Then
                            'scene id is unique but arbitrary
                            'manual trigger will activate unique id on any controller button
                            MEE.dvScene = zd.ZWData.Scene.SceneName
                            Try
                                MEE.SceneID = zd.ZWData.Scene.HomeScene
                            Catch ex As Exception
                                MEE.SceneID = 0
                            End Try
                        ElseIf ty = ZW_ConstantsEnums.ZWave_Scene_Type.Standalone Then
                            'scene id is unique, sequential, but randomly deleteable
                            MEE.dvScene = ""
                        End If

                        ' Entries without a scene name never reach colMD, so intCount numbers only
                        ' the kept entries.
                        If MEE.dvScene.Trim = "" Then Continue For

                        MEE.dvNode = zd.Node_ID
                        MEE.dvButton = zd.ZWData.Scene_Button
                        MEE.DeviceName = DeviceName(zd.dvRef)
                        zNet.colMD.Add("K" & intCount.ToString, MEE)
                        intCount += 1
                    End If
                Next
            End If
        End If

        If zNet.Scene_Count > 0 Then

            ' Network scenes marked manual are skipped. Others are added when the first scene ID
            ' field is in 1 to 255, otherwise when HomeScene is in 1 to 255, so a scene with both
            ' valid is listed once under the first field.
            For intK As Integer = 0 To zNet.Scene_Count_MinusOne
                zws = zNet.Scene_Get_ByIndex(intK)
                If zws Is Nothing = True Then Continue For

                If zws.IsManual Then
                    'ignore manual scene
                Else
                    If zws.AspireScene > 0 And zws.AspireScene < 256 Then
                        MEE = New MEEAScenes
                        MEE.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Aspire
                        MEE.dvScene = zws.SceneName
                        MEE.SceneID = zws.AspireScene
                        MEE.DeviceName = zws.SceneName
                        zNet.colMD.Add("K" & intCount.ToString, MEE)
                        intCount += 1
                    ElseIf zws.HomeScene > 0 And zws.HomeScene < 256 Then
                        MEE = New MEEAScenes
                        MEE.SceneType = ZW_ConstantsEnums.ZWave_Scene_Type.Standalone
                        MEE.dvScene = zws.SceneName
                        MEE.SceneID = zws.HomeScene
                        MEE.DeviceName = zws.SceneName
                        zNet.colMD.Add("K" & intCount.ToString, MEE)
                        intCount += 1
                    End If
                End If

            Next
        End If

        Dim jqdScene As New clsJQuery.jqDropList("ZWSceneSelect" & sUnique, "Events", True)
        Dim MEE2 As MEEAScenes
        Dim sName As String = ""
        Dim sKey As String = ""
        Dim bValue As Boolean = False

        ' Returns plain text instead of a drop-down when no scene of either kind was found.
        If zNet.colMD.Count = 0 Then
            Return "No Z-Wave Scenes were Found"
        Else
            ' Keys like "K10" sort before "K2", so the key order is not usable. Instead each ID
            ' from 1 to 255 is tried against every entry, which orders the list by scene ID. For
            ' example, entries with IDs 5 and 3 show 3 first, and an entry with ID 0 is never
            ' shown.
            For intScene As Integer = 1 To 255
                If zNet.colMD.Count > 0 Then
                    For intIndex As Integer = 0 To zNet.colMD.Count - 1
                        'this will hold our name
                        MEE2 = Nothing
                        MEE2 = zNet.colMD.GetByIndex(intIndex)

                        If MEE2 Is Nothing Then Continue For
                        If MEE2.SceneID = intScene Then
                            'key is just the index for the value (i delete, the later add/replace due to different # of scenes can result in a duplicate key )
                            sKey = zNet.colMD.GetKey(intIndex).ToString

                            ' The label prefix shows the scene type and ID. Manual entries show
                            ' the device name, while the other types show the scene name.
                            Select Case MEE2.SceneType
                                Case ZW_ConstantsEnums.ZWave_Scene_Type.NotAScene
                                    sName = "Unknown (" & MEE2.SceneID.ToString & "): "
                                Case ZW_ConstantsEnums.ZWave_Scene_Type.Aspire
                                    sName = "Aspire (" & MEE2.SceneID.ToString & "): " & MEE2.dvScene
                                Case ZW_ConstantsEnums.ZWave_Scene_Type.Manual
                                    sName = "Manual (" & MEE2.SceneID.ToString & "): " & MEE2.DeviceName
                                Case ZW_ConstantsEnums.ZWave_Scene_Type.SavedHSDevice
                                    sName = "Controller (" & MEE2.SceneID.ToString & "): " & MEE2.dvScene
                                Case ZW_ConstantsEnums.ZWave_Scene_Type.Standalone
                                    sName = "Named (" & MEE2.SceneID.ToString & "): " & MEE2.dvScene
                            End Select
                            '
                            If EVA.ZA_string Is Nothing Then EVA.ZA_string = ""
                            If MEE2.dvScene Is Nothing Then MEE2.dvScene = ""

                            bValue = False
                            ' An entry is preselected when both the device reference and ZA_int
                            ' match, or when ZA_string equals the scene name ignoring case and
                            ' surrounding spaces. For example, "Evening" matches " evening ".
                            If EVA.ZA_ref = MEE2.dvRef And EVA.ZA_int = MEE2.SceneID Then
                                bValue = True
                            ElseIf EVA.ZA_string.Trim.ToLower = MEE2.dvScene.Trim.ToLower Then
                                bValue = True
                            End If
                            jqdScene.AddItem(sName, sKey, bValue)

                        End If
                    Next
                End If
            Next

            ' The "Scene:" caption is joined directly to the drop-down markup with no table around
            ' it.
            Return "Scene:" & jqdScene.Build
        End If
    End Function
#End Region

End Class

End Namespace
