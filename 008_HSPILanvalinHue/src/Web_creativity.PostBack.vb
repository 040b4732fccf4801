' Handles each postback from the creativity configuration page. The posted form data is parsed,
' and the control id in the "id" field selects one action on presets, scenes, scene details,
' animations, the light selection or the refresh timer. A second pass then goes over every posted
' key and handles slider open/close states, color pickers and multi-select light lists. Most
' actions change the shared in-memory data: LanvalinProperties.MyPresetsTable, MyScenesTable and
' Animations, or the page-level LightKeys and SelectedLightSnapShot. They write the change through
' SQLiteFunctions and then call a Build method for only the tab or slider involved. If any step
' throws, processing stops and Nothing is returned; otherwise the base class postBackProc result
' is returned.
Imports HomeSeerAPI
Imports Scheduler.PageBuilderAndMenu
Imports System.Web

Partial Public Class Web_creativity
    Inherits clsPageBuilder


    ''' <summary>
    ''' Two stages run in order in the same request: first one action chosen by the "id" field, then
    ''' a scan of every posted key. Either stage alone can change data and call Build methods.
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        Try
            Dim parts As Collections.Specialized.NameValueCollection
            Dim pair As String
            Dim value As String
            Dim PresetAction As String
            Dim idparts As String()
            ' Char-array form of the underscore delimiter used by the scene-detail handlers;
            ' splitting with it or with the string "_" gives the same parts.
            Dim actiondelim As Char() = {"_"}
            ' Scratch SceneDetail shared by the scene handlers and the key scan; each of them
            ' assigns it from a scene before reading it, so this first instance is never read.
            Dim Ds As SceneDetail = New SceneDetail
            Dim Cs As StateSet = New StateSet
            Dim cv As ConvertColor
            Dim devtype As String = ""
            ' ParseQueryString URL-decodes the posted body into name/value pairs; a name posted
            ' more than once comes back as one comma-joined value, which the DetSel handler below
            ' relies on when it splits on commas.
            parts = HttpUtility.ParseQueryString(data)

            ' Without an "id" field, only the key scan after this block runs.
            If Not IsNothing(parts("id")) Then
                ' Select Case True takes the first case whose test holds, so order matters where
                ' one prefix begins another: oDetailxPR and oDetailyPR sit above oDetailx and
                ' oDetaily, otherwise preset x/y edits would fall into the scene-detail handlers.
                Select Case True
                    'select old color mode after changing preset color mode 
                    Case parts("id").StartsWith("oPresetColorModeRadio")
                        ' Radio-button ids carry two extra trailing characters; dropping them and
                        ' the leading "o" gives the form field name whose value is the chosen
                        ' option index.
                        Dim name As String = Left(parts("id"), parts("id").Length - 2).Remove(0, 1)
                        ' The decoded text after the prefix is split on underscores and its first
                        ' part is the preset name.
                        PresetAction = HueTools.CtrlRename(name.Replace("PresetColorModeRadio", ""))
                        Dim splitstring() As String = PresetAction.Split("_")
                        Dim presetname As String = splitstring(0)
                        Dim presetrow As HueDataSet.MyPresetsTableRow = LanvalinProperties.MyPresetsTable.FindByName(presetname)
                        Dim selectedcolormode As String = parts(name)
                        ' The posted index is compared as a number: 0 selects hs, 1 ct and 2 xy.
                        ' Any other value leaves colormode as it was, but the table is still saved
                        ' and the preset rebuilt.
                        Select Case selectedcolormode
                            Case 0
                                presetrow.colormode = "hs"
                            Case 1
                                presetrow.colormode = "ct"
                            Case 2
                                presetrow.colormode = "xy"
                        End Select
                        ' UpdatePresets writes the in-memory preset table to the database; every
                        ' preset handler calls it after changing rows and before rebuilding the
                        ' view.
                        SQLiteFunctions.UpdatePresets()
                        BuildPresetAction(presetname, True)
                    ' Each preset field edit follows one pattern: the id minus its leading "o" is
                    ' the field holding the new value, so id "oDetailxPRWarm" reads field
                    ' "DetailxPRWarm". UpdatePreset stores the value and BuildPresetAction
                    ' rebuilds that preset's controls.
                    Case parts("id").StartsWith("oDetailxPR")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailxPR", ""))
                        value = parts(parts("id").Remove(0, 1))
                        UpdatePreset("x", PresetAction, value)
                        BuildPresetAction(PresetAction, True)
                    Case parts("id").StartsWith("oDetailyPR")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailyPR", ""))
                        value = parts(parts("id").Remove(0, 1))
                        UpdatePreset("y", PresetAction, value)
                        BuildPresetAction(PresetAction, True)
                    ' Same pattern for brightness; the posted text goes to UpdatePreset unchanged.
                    Case parts("id").StartsWith("oDetailPRBri")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailPRBri", ""))
                        value = parts(parts("id").Remove(0, 1))
                        UpdatePreset("bri", PresetAction, value)
                        BuildPresetAction(PresetAction, True)
                    Case parts("id").StartsWith("oDetailPRHue")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailPRHue", ""))
                        value = parts(parts("id").Remove(0, 1))
                        UpdatePreset("hue", PresetAction, value)
                        BuildPresetAction(PresetAction, True)
                    ' The degree entry is passed through Deg2Hue before storing, so the preset's
                    ' hue field holds the hue scale, not degrees.
                    Case parts("id").StartsWith("oPRDeg")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oPRDeg", ""))
                        value = parts(parts("id").Remove(0, 1))
                        UpdatePreset("hue", PresetAction, ConvertColor.Deg2Hue(value))
                        BuildPresetAction(PresetAction, True)
                    Case parts("id").StartsWith("oDetailPRSat")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailPRSat", ""))
                        value = parts(parts("id").Remove(0, 1))
                        UpdatePreset("sat", PresetAction, value)
                        BuildPresetAction(PresetAction, True)
                    Case parts("id").StartsWith("oDetailPRct")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailPRct", ""))
                        value = parts(parts("id").Remove(0, 1))
                        UpdatePreset("ct", PresetAction, value)
                        BuildPresetAction(PresetAction, True)
                    ' A Kelvin entry is converted by setting Kelvin on a fresh ConvertColor and
                    ' reading back CT, and that CT is stored as the preset's ct.
                    Case parts("id").StartsWith("oPRKelvin")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oPRKelvin", ""))
                        value = parts(parts("id").Remove(0, 1))
                        cv = New ConvertColor()
                        cv.Kelvin = value
                        UpdatePreset("ct", PresetAction, cv.CT)
                        BuildPresetAction(PresetAction, True)
                    ' The RGB entry is converted with gamut "C" into x, y and brightness; three
                    ' fields are stored before one rebuild.
                    Case parts("id").StartsWith("oPRRGB")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oPRRGB", ""))
                        value = parts(parts("id").Remove(0, 1))
                        cv = New ConvertColor(value, "C")
                        UpdatePreset("x", PresetAction, cv.xy(0))
                        UpdatePreset("y", PresetAction, cv.xy(1))
                        UpdatePreset("bri", PresetAction, cv.Bri)
                        BuildPresetAction(PresetAction, True)
                    ' An empty group choice changes nothing and only rebuilds this preset's
                    ' slider. A non-empty choice moves the preset and rebuilds the whole presets
                    ' tab, because the group list can change.
                    Case parts("id").StartsWith("oGrpPRDroplist")
                        Dim CurPresetName As String
                        Dim CurPresetGroup As String
                        Dim newgroup As String
                        Dim preset As HueDataSet.MyPresetsTableRow
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oGrpPRDroplist", ""))
                        preset = LanvalinProperties.MyPresetsTable.FindByName(PresetAction)
                        ' Single quotes are removed from group names because they are later placed
                        ' inside quoted DataTable.Select filters such as "presetgroup='...'".
                        newgroup = HueTools.CtrlRename(parts(parts("id").Remove(0, 1))).Replace("'", "")
                        CurPresetGroup = preset.presetgroup
                        If newgroup <> "" Then
                            preset.presetgroup = newgroup
                            SQLiteFunctions.UpdatePresets()
                            BuildTabPresets(True)
                        Else
                            BuildSliderTabPreset(preset.presetgroup, preset, True, True, False)
                        End If
                    Case parts("id").StartsWith("oLight")
                        ' Chooses the light used as snapshot source for presets; "none" becomes an
                        ' empty string, which the oGrpPRSnapshot handler reads as no light
                        ' selected.
                        SelectedLightSnapShot = parts(parts("id").Remove(0, 1))
                        If SelectedLightSnapShot = "none" Then SelectedLightSnapShot = ""
                        BuildSliderLightsPresets(True, False)
                    Case parts("id").StartsWith("oNwPRGroup")
                        Dim CurPresetName As String
                        Dim preset As HueDataSet.MyPresetsTableRow
                        Dim newgroup As String
                        ' Sets a preset's group from free text typed by the user, with quotes
                        ' removed for the Select filters, then saves and rebuilds the whole tab.
                        CurPresetName = HueTools.CtrlRename(parts("id").Replace("oNwPRGroup", ""))
                        preset = LanvalinProperties.MyPresetsTable.FindByName(CurPresetName)
                        newgroup = parts(parts("id").Remove(0, 1)).Replace("'", "")
                        preset.presetgroup = newgroup
                        SQLiteFunctions.UpdatePresets()
                        BuildTabPresets(True)
                        'change complete group
                    Case parts("id").StartsWith("oPRGrp")
                        Dim CurPresetGroup As String
                        Dim newgroup As String
                        Dim presets() As HueDataSet.MyPresetsTableRow
                        Dim aPreset As HueDataSet.MyPresetsTableRow

                        ' The prefix removed here includes the underscore. Every preset whose
                        ' presetgroup equals the decoded old name gets the new group, and the
                        ' table is saved once. If no row matches, nothing changes but the save and
                        ' rebuild still run.
                        CurPresetGroup = HueTools.CtrlRename(parts("id").Replace("oPRGrp_", ""))
                        presets = LanvalinProperties.MyPresetsTable.Select("presetgroup='" & CurPresetGroup & "'")

                        newgroup = parts(parts("id").Remove(0, 1)).Replace("'", "")
                        For Each aPreset In presets
                            aPreset.presetgroup = newgroup
                        Next

                        SQLiteFunctions.UpdatePresets()
                        BuildTabPresets(True)
                    Case parts("id").StartsWith("oPresetDelete")
                        Dim CurPresetName As String
                        Dim CurPreset As HueDataSet.MyPresetsTableRow
                        Dim inuse As Boolean = False
                        ' A preset can only be deleted when no scene detail's PresetName refers to
                        ' it.
                        CurPresetName = HueTools.CtrlRename(parts("id").Replace("oPresetDelete", ""))
                        CurPreset = LanvalinProperties.MyPresetsTable.FindByName(CurPresetName)
                        Dim presetgroup As String
                        ' The group is read before Delete because the current values of a deleted
                        ' DataRow can no longer be read.
                        presetgroup = CurPreset.presetgroup
                        ' The inner loop checks every detail of a scene; the outer loop stops
                        ' after the first scene in which a match was found.
                        For Each SceneRow As HueDataSet.MyScenesTableRow In LanvalinProperties.MyScenesTable.Rows
                            For Each sc1 In SceneRow.SceneSet.keys
                                Ds = SceneRow.SceneSet(sc1)
                                If Ds.PresetName = CurPresetName Then inuse = True
                            Next
                            If inuse Then Exit For
                        Next
                        If inuse Then
                            PostMessage("Preset " & CurPresetName & " is still used in scenes, please remove the preset in the scene before deleting this preset")
                        Else
                            CurPreset.Delete()
                            SQLiteFunctions.UpdatePresets()
                            ' If presets remain in that group, only its group slider is rebuilt;
                            ' otherwise the group no longer exists and the whole presets tab is
                            ' rebuilt.
                            If LanvalinProperties.MyPresetsTable.Select("presetgroup='" & presetgroup & "'").Count > 0 Then
                                BuildSliderGroupPresets(presetgroup, True, False)
                            Else
                                BuildTabPresets(True)
                            End If
                        End If
                    Case parts("id").StartsWith("oPresetTest")
                        Dim CurPresetName As String
                        CurPresetName = HueTools.CtrlRename(parts("id").Replace("oPresetTest", ""))
                        ' LightKeys holds "bridgeSerial,lampId" strings added by the oPRLight
                        ' handler; the preset's state set is sent to each selected light through
                        ' Bridgeapi.SetState.
                        For Each key As String In LightKeys
                            Dim lampKey As New HueTools.IDKey
                            lampKey.BridgeSerial = key.Split(",")(0)
                            lampKey.ID = key.Split(",")(1)
                            Bridgeapi.SetState(LanvalinEnums.ApiSubTypes.Light, lampKey, MyPresets.PresetStateSet(CurPresetName))
                        Next
                        ' With no lights selected the loop does nothing and only this message is
                        ' posted.
                        If LightKeys.Count = 0 Then PostMessage("You need to select at least one light for testing first")

                    Case parts("id").StartsWith("oPresetCopy")
                        Dim CurPresetName As String
                        Dim CurPreset As HueDataSet.MyPresetsTableRow
                        Dim CopyPreset As HueDataSet.MyPresetsTableRow
                        Dim sufix As Integer = 1

                        CurPresetName = HueTools.CtrlRename(parts("id").Replace("oPresetCopy", ""))
                        CurPreset = LanvalinProperties.MyPresetsTable.FindByName(CurPresetName)

                        CopyPreset = LanvalinProperties.MyPresetsTable.NewMyPresetsTableRow()
                        ' The copy is named "<name> copy". If that exists, the first free numeric
                        ' suffix is appended: with "Warm copy" and "Warm copy.1" present, the new
                        ' row becomes "Warm copy.2".
                        CopyPreset.Name = CurPreset.Name & " copy"
                        If Not LanvalinProperties.MyPresetsTable.FindByName(CopyPreset.Name) Is Nothing Then
                            While Not LanvalinProperties.MyPresetsTable.FindByName(CopyPreset.Name & "." & sufix) Is Nothing
                                sufix += 1
                            End While
                            CopyPreset.Name = CopyPreset.Name & "." & sufix
                        End If
                        ' Group and color fields are copied one by one into the new row, so the
                        ' copy is an independent row with the same values.
                        CopyPreset.presetgroup = CurPreset.presetgroup
                        CopyPreset.bri = CurPreset.bri
                        CopyPreset.colormode = CurPreset.colormode
                        CopyPreset.ct = CurPreset.ct
                        CopyPreset.hue = CurPreset.hue
                        CopyPreset.sat = CurPreset.sat
                        CopyPreset.x = CurPreset.x
                        CopyPreset.y = CurPreset.y

                        LanvalinProperties.MyPresetsTable.AddMyPresetsTableRow(CopyPreset)
                        SQLiteFunctions.UpdatePresets()
                        ' The copy's group is rebuilt, which is also the original's group.
                        BuildSliderGroupPresets(CopyPreset.presetgroup, True, False)

                    Case parts("id").StartsWith("oPresetAdd")
                        Dim NewPresetName As String
                        Dim NewPresetGroup As String
                        Dim NewPreset As HueDataSet.MyPresetsTableRow
                        ' Adds a row named "New Preset" in group "New Group" and saves the table;
                        ' no suffix is tried for this name and no color mode is set.
                        NewPreset = LanvalinProperties.MyPresetsTable.NewMyPresetsTableRow()
                        NewPresetName = "New Preset"
                        NewPresetGroup = "New Group"
                        NewPreset.Name = NewPresetName
                        NewPreset.presetgroup = NewPresetGroup
                        LanvalinProperties.MyPresetsTable.AddMyPresetsTableRow(NewPreset)
                        SQLiteFunctions.UpdatePresets()

                    Case parts("id").StartsWith("oGrpPresetAdd")
                        'not directly visible but at least supported
                        Dim NewPresetName As String
                        Dim GroupName As String
                        Dim NewPreset As HueDataSet.MyPresetsTableRow
                        ' Creates a preset in the group named by the id. Its name is "New Preset",
                        ' or "New Preset.1", ".2" and so on when taken, and its color mode is hs;
                        ' only that group is rebuilt.
                        NewPreset = LanvalinProperties.MyPresetsTable.NewMyPresetsTableRow()
                        GroupName = HueTools.CtrlRename(parts("id").Replace("oGrpPresetAdd", ""))
                        NewPresetName = "New Preset"
                        NewPreset.Name = NewPresetName
                        NewPreset.presetgroup = GroupName
                        If LanvalinProperties.MyPresetsTable.FindByName(NewPreset.Name) IsNot Nothing Then
                            Dim idx As Integer = 1
                            While Not LanvalinProperties.MyPresetsTable.FindByName(NewPreset.Name & "." & idx) Is Nothing
                                idx += 1
                            End While
                            NewPreset.Name = NewPreset.Name & "." & idx
                        End If
                        NewPreset.colormode = "hs"

                        LanvalinProperties.MyPresetsTable.AddMyPresetsTableRow(NewPreset)
                        SQLiteFunctions.UpdatePresets()
                        BuildSliderGroupPresets(GroupName, True, False)
                    Case parts("id").StartsWith("oPRLight")
                        Dim idparts1 As String()
                        Dim bridgeid As String
                        Dim lampid As String
                        Dim checkedstate As String
                        ' The id is "oPRLight_<bridge>_<lamp>" and the checkbox posts "checked"
                        ' when ticked; this handler does not pass the parts through CtrlRename.
                        PresetAction = parts("id").Replace("oPRLight_", "")
                        idparts1 = PresetAction.Split("_")
                        checkedstate = parts(parts("id").Remove(0, 1))
                        bridgeid = idparts1(0)
                        lampid = idparts1(1)
                        ' The "bridge,lamp" key format is what oPresetTest splits on commas; the
                        ' Contains checks keep LightKeys free of duplicates and make unticking an
                        ' absent light harmless.
                        Dim key1 = bridgeid & "," & lampid
                        If checkedstate = "checked" Then
                            If Not LightKeys.Contains(key1) Then LightKeys.Add(key1)
                        Else
                            If LightKeys.Contains(key1) Then LightKeys.Remove(key1)
                        End If
                        BuildSliderLightsPresets(True, False)

                    Case parts("id").StartsWith("oDemobtn")
                        Log("Pressed button for Creating demo ", LogLevel.Debug)
                        ' The demo needs at least one selected light; the result of GenerateDemo
                        ' is kept in DemoGenerated and the scenes, animations and lights views are
                        ' rebuilt.
                        If LightKeys.Count > 0 Then
                            DemoGenerated = SQLiteFunctions.GenerateDemo(LightKeys)
                            BuildTabScenes(True)
                            BuildTabAnimations(True)
                            BuildSliderLightsPresets(True, False)
                        Else
                            PostMessage("You need to select at least one light! (more lights preferred)")
                        End If

                    Case parts("id").StartsWith("oPresetName")
                        Dim CurPresetName As String
                        Dim CurPresetGroup As String
                        Dim NewPresetName As String
                        Dim preset As HueDataSet.MyPresetsTableRow
                        ' A preset is renamed only if no preset already has the new name; on a
                        ' clash a message is posted, the old name is kept and only the group is
                        ' rebuilt.
                        CurPresetName = HueTools.CtrlRename(parts("id").Replace("oPresetName", ""))
                        preset = LanvalinProperties.MyPresetsTable.FindByName(CurPresetName)
                        NewPresetName = parts(parts("id").Remove(0, 1)).Replace("'", "")
                        CurPresetGroup = preset.presetgroup
                        If LanvalinProperties.MyPresetsTable.FindByName(NewPresetName) IsNot Nothing Then
                            PostMessage("A preset With the name " & NewPresetName & " already exists, Rename canceled.")
                            NewPresetName = CurPresetName
                        Else
                            preset.Name = NewPresetName
                            SQLiteFunctions.UpdatePresets()
                            'Update presetsused in scenes
                            Dim hs As classes.hsCollection
                            Dim changescene As Boolean
                            ' After renaming, each scene is checked for details that name the old
                            ' preset. Each scene's details are re-added under the same keys into a
                            ' new collection, changed or not, so no entry is lost.
                            For Each row As HueDataSet.MyScenesTableRow In LanvalinProperties.MyScenesTable.Rows
                                changescene = False
                                hs = New classes.hsCollection

                                For Each sc1 In row.SceneSet.keys
                                    Ds = row.SceneSet(sc1)
                                    If Ds.PresetName = CurPresetName Then
                                        Ds.PresetName = NewPresetName
                                        changescene = True
                                    End If
                                    hs.Add(Ds, sc1)
                                Next
                                ' Only a scene with a changed detail gets the new collection
                                ' assigned to its row; AcceptChanges commits the row edit in the
                                ' DataTable before the scene is saved through RowtoScene.
                                If changescene Then
                                    row.SceneSet = hs
                                    row.AcceptChanges()
                                    SQLiteFunctions.UpdateSceneDB(RowtoScene(row.Name), "", False)
                                End If
                            Next
                        End If
                        ' The group was read before the rename and does not change, so this
                        ' rebuild is correct in both branches.
                        BuildSliderGroupPresets(CurPresetGroup, True, False)

                    Case parts("id").StartsWith("oGrpPRSnapshot")
                        Dim CurPreset As String
                        CurPreset = HueTools.CtrlRename(parts("id").Replace("oGrpPRSnapshot", ""))
                        ' A source light must have been chosen through the oLight handler.
                        ' Snapshot returning False means the light was off, and its last known
                        ' state was used instead.
                        If SelectedLightSnapShot <> "" Then
                            If Not MyPresets.Snapshot(CurPreset, SelectedLightSnapShot) Then
                                PostMessage("Snapshot taken while light was off. Last known state is used.")
                            End If
                        Else
                            PostMessage("Please, first select a light to take the snapshot from?")
                        End If
                        BuildSliderGroupPresets(CurPreset, True, False)

                    Case parts("id").StartsWith("GroupSltab")
                        ' The second underscore-separated part of the id is the encoded group
                        ' name.
                        BuildSliderGroupScene(HueTools.CtrlRename(parts("id").Split("_")(1)), True, False)

                    ' Scene detail edits: after decoding, the first underscore part is the scene
                    ' name and the second the detail key. UpdateScene gets the field name, those
                    ' parts, the new value and the posted field name.
                    Case parts("id").StartsWith("oDetailBri")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailBri", ""))
                        idparts = PresetAction.Split("_")
                        value = parts(parts("id").Remove(0, 1))
                        UpdateScene("bri", idparts, value, parts("id").Remove(0, 1))
                    Case parts("id").StartsWith("oDetailHue")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailHue", ""))
                        idparts = PresetAction.Split("_")
                        value = parts(parts("id").Remove(0, 1))
                        UpdateScene("hue", idparts, value, parts("id").Remove(0, 1))
                    Case parts("id").StartsWith("oDetailSat")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailSat", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(parts("id").Remove(0, 1))
                        UpdateScene("sat", idparts, value, parts("id").Remove(0, 1))
                    Case parts("id").StartsWith("oDetailct")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailct", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(parts("id").Remove(0, 1))
                        UpdateScene("ct", idparts, value, parts("id").Remove(0, 1))
                    Case parts("id").StartsWith("oDetailAlert")
                        ' Alert is a radio group, so its id loses the two trailing characters and
                        ' the leading "o" like the other radios; the value is read from that
                        ' trimmed field name.
                        Dim param As String = Left(parts("id"), parts("id").Length - 2).Remove(0, 1)
                        PresetAction = HueTools.CtrlRename(param.Replace("DetailAlert", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(param)
                        UpdateScene("alert", idparts, value, parts("id").Remove(0, 1))
                    Case parts("id").StartsWith("oKelvin")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oKelvin", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(parts("id").Remove(0, 1))
                        cv = New ConvertColor()
                        cv.Kelvin = value
                        ' The Kelvin entry becomes a ct value only when the converted CT is
                        ' positive; otherwise nothing is stored for this detail.
                        If cv.CT > 0 Then UpdateScene("ct", idparts, cv.CT, parts("id").Remove(0, 1))
                    Case parts("id").StartsWith("oDetailx")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailx", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(parts("id").Remove(0, 1))
                        UpdateScene("x", idparts, value, parts("id").Remove(0, 1))
                    Case parts("id").StartsWith("oDetaily")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetaily", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(parts("id").Remove(0, 1))
                        UpdateScene("y", idparts, value, parts("id").Remove(0, 1))
                    Case parts("id").StartsWith("oRGB")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oRGB", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(parts("id").Remove(0, 1))
                        ' Ds is read from the scene row's SceneSet by detail key. RGB entry only
                        ' applies when the detail uses the CIE color space; for other methods the
                        ' value is dropped.
                        Dim sceneid As String = idparts(1)
                        Dim scenename As String = idparts(0)
                        Ds = MyScenes.GetScene(scenename)("Sceneset")(sceneid)
                        If Ds.ColourMethod = ColorMethod.CieColorSpace Then
                            ' The gamut starts at C. A type A lamp moves it to A only while it is
                            ' still C, and any type B lamp moves it to B, so B outranks A and A
                            ' outranks C. Lamps of types C and A give A; adding a B lamp gives B.
                            ' Lamps are only checked when the detail addresses lights; otherwise
                            ' the gamut stays C.
                            Dim gamut As String = "C"
                            If Ds.LightAction Then
                                For Each key As HueTools.IDKey In Ds.IDSet
                                    Dim lamp As HueDataSet.MyLightsTableRow
                                    lamp = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(key.BridgeSerial, key.ID)
                                    If lamp.LampTypesTableRow.GamutType = "A" And gamut = "C" Then gamut = "A"
                                    If lamp.LampTypesTableRow.GamutType = "B" And gamut <> "B" Then gamut = "B"
                                Next
                            End If
                            cv = New ConvertColor(value, gamut)
                            ' x, y and bri are written only when the conversion gave exactly two
                            ' coordinates.
                            If cv.xy.Count = 2 Then
                                UpdateScene("x", idparts, cv.xy(0), parts("id").Remove(0, 1))
                                UpdateScene("y", idparts, cv.xy(1), parts("id").Remove(0, 1))
                                UpdateScene("bri", idparts, cv.Bri, parts("id").Remove(0, 1))
                            End If
                        End If
                    Case parts("id").StartsWith("oDeg")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDeg", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(parts("id").Remove(0, 1))
                        ' Degrees are converted to the hue scale with Deg2Hue before storing, as
                        ' for presets.
                        UpdateScene("hue", idparts, ConvertColor.Deg2Hue(value), parts("id").Remove(0, 1))
                    Case parts("id").StartsWith("oDetailtt")
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oDetailtt", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(parts("id").Remove(0, 1))   'gets new value
                        UpdateScene("tt", idparts, value, parts("id").Remove(0, 1))
                    Case parts("id").StartsWith("oSceneTest")
                        Dim scenename As String
                        scenename = HueTools.CtrlRename(parts("id").Replace("oSceneTest", ""))
                        ' Starts the scene at once so the user can see the result on the lights.
                        HueTools.SceneStart(scenename)

                        'scene detailed actions: delete and add new
                    Case parts("id").StartsWith("oSceneDetailDelete")    'delete detailed scene action
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oSceneDetailDelete", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(parts("id").Remove(0, 1))   'gets new value
                        Dim sceneid As String
                        Dim scenename As String
                        Dim sc As Scene

                        ' The detail key is removed from the scene built by RowtoScene, and the
                        ' scene is saved before the view is rebuilt from the stored row.
                        sceneid = idparts(1)
                        scenename = idparts(0)
                        sc = MyScenes.RowtoScene(scenename)
                        sc.SceneSet.Remove(sceneid)
                        ' A scene always keeps at least one detail: removing the last one adds an
                        ' empty detail under key "1".
                        If sc.SceneSet.Count = 0 Then sc.SceneSet.Add(New SceneDetail, "1")
                        SQLiteFunctions.UpdateSceneDB(sc, "", False)
                        BuildSceneDetails(scenename, MyScenes.GetScene(scenename), True)

                    Case parts("id").StartsWith("oScenedetailAdd")        'Add new empty scene action
                        Dim SceneName As String
                        Dim sc As Scene
                        Dim index As Integer
                        Dim details As classes.hsCollection

                        SceneName = HueTools.CtrlRename(parts("id").Replace("oScenedetailAdd", ""))
                        sc = MyScenes.RowtoScene(SceneName)
                        details = sc.SceneSet
                        With details
                            ' Uses the lowest free key from "1" to "50": with keys "1", "2" and
                            ' "4" present, the new detail gets "3". If all 50 keys are taken
                            ' nothing is added, but the scene is still saved and rebuilt.
                            For index = 1 To 50                   'set with max 50 scenedetail action elements
                                If Not .ContainsKey(index.ToString) Then
                                    .Add(New SceneDetail, index.ToString)
                                    Exit For
                                End If
                            Next
                        End With
                        sc.SceneSet = details
                        SQLiteFunctions.UpdateSceneDB(sc, "", False)
                        BuildSceneDetails(SceneName, MyScenes.GetScene(SceneName), True)

                    Case parts("id").StartsWith("oSceneDelete")     'delete scene 
                        Dim sc As Scene
                        Dim og As String
                        Dim Scenename As String
                        Scenename = HueTools.CtrlRename(parts("id").Replace("oSceneDelete", ""))
                        sc = MyScenes.RowtoScene(Scenename)
                        ' The group is kept before deletion so the right view can be chosen
                        ' afterwards.
                        og = sc.Group

                        ' A scene named by any step of any animation is not deleted; the search
                        ' stops at the first match.
                        Dim AnimationInuse As Boolean = False
                        For Each AnimationName As String In LanvalinProperties.Animations.Keys
                            For Each Command As Integer In LanvalinProperties.Animations(AnimationName).Sequence.Keys
                                If LanvalinProperties.Animations(AnimationName).Sequence(Command).SceneName = Scenename Then
                                    AnimationInuse = True
                                    Exit For
                                End If
                            Next
                            If AnimationInuse Then Exit For
                        Next
                        If AnimationInuse Then
                            PostMessage("Scene " & Scenename & " Is still used In animations, please correct this before deleting this scene")
                        Else
                            ' Passing True as the third argument to UpdateSceneDB removes the
                            ' scene; the same flag is used below to delete animations.
                            SQLiteFunctions.UpdateSceneDB(sc, "", True)
                        End If
                        ' This runs whether or not the scene was deleted: if scenes remain in the
                        ' group its slider is rebuilt, otherwise the whole scenes tab.
                        If LanvalinProperties.MyScenesTable.Select("group = '" & og & "'").Count > 0 Then
                            BuildSliderGroupScene(og, True, False)
                        Else
                            BuildTabScenes(True)
                        End If

                    Case parts("id").StartsWith("oSceneAdd")     'add new scene
                        Dim SceneName As String
                        Dim GroupName As String
                        Dim NewScene As New Scene

                        ' Creates a scene in group "New Group" with one empty detail keyed "1".
                        ' While GetScene finds the name, a numeric suffix is appended, and
                        ' AddScene stores the result.
                        SceneName = "New Scene"
                        GroupName = "New Group"
                        NewScene.Name = SceneName
                        NewScene.Group = GroupName
                        NewScene.Version = 3
                        NewScene.SceneSet.Add(New SceneDetail, "1")
                        If MyScenes.GetScene(NewScene.Name) IsNot Nothing Then
                            Dim idx As Integer = 1
                            While Not MyScenes.GetScene(NewScene.Name) Is Nothing
                                idx += 1
                                NewScene.Name = NewScene.Name & "." & idx

                            End While
                        End If
                        MyScenes.AddScene(NewScene)
                        BuildTabScenes(True)
                    Case parts("id").StartsWith("oGrpSceneAdd")     'add new scene
                        Dim SceneName As String
                        Dim GroupName As String
                        Dim NewScene As New Scene

                        ' Like oSceneAdd, but the group comes from the id, suffixes are joined
                        ' with a space, and only that group is rebuilt.
                        GroupName = HueTools.CtrlRename(parts("id").Replace("oGrpSceneAdd", ""))
                        SceneName = "New Scene"
                        NewScene.Name = SceneName
                        NewScene.Group = GroupName
                        NewScene.Version = 3
                        NewScene.SceneSet.Add(New SceneDetail, "1")
                        If MyScenes.GetScene(NewScene.Name) IsNot Nothing Then
                            Dim idx As Integer = 1
                            NewScene.Name = NewScene.Name & " " & idx
                            While Not MyScenes.GetScene(NewScene.Name) Is Nothing
                                idx += 1
                                NewScene.Name = NewScene.Name & " " & idx
                            End While
                        End If
                        MyScenes.AddScene(NewScene)
                        BuildSliderGroupScene(GroupName, True, False)
                    Case parts("id").StartsWith("oSceneCopy")    'copy a scene 
                        Dim ScName As String
                        Dim CurScene, CopyScene As Scene
                        Dim index As Integer = 1
                        Dim buffer As Byte() = Nothing
                        ScName = HueTools.CtrlRename(parts("id").Replace("oSceneCopy", ""))

                        CurScene = MyScenes.RowtoScene(ScName)
                        CopyScene = New Scene
                        ' Serializing the scene into a byte buffer and back gives an independent
                        ' deep copy, so later edits to the copy's details cannot reach the
                        ' original scene.
                        SerializeObject(CurScene, buffer)
                        DeSerializeObject(buffer, CopyScene)

                        ' The copy is named "<name> copy", with numeric suffixes appended while
                        ' that name exists; UpdateSceneDB stores it and the original's group is
                        ' rebuilt.
                        CopyScene.Name = ScName & " copy"

                        If Not MyScenes.GetScene(CopyScene.Name) Is Nothing Then
                            While Not MyScenes.GetScene(CopyScene.Name) Is Nothing
                                index += 1
                                CopyScene.Name = CopyScene.Name & "." & index
                            End While
                        End If

                        SQLiteFunctions.UpdateSceneDB(CopyScene, "", False)
                        BuildSliderGroupScene(CurScene.Group, True, False)

                    Case parts("id").StartsWith("oSceneDetailReset")    'reset scenedetail to default light/scene
                        Dim scenename As String
                        Dim scenedetailid As String
                        Dim CurScene As Scene

                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oSceneDetailReset", ""))
                        idparts = PresetAction.Split(actiondelim)
                        value = parts(parts("id").Remove(0, 1))

                        scenename = idparts(0)
                        scenedetailid = idparts(1)
                        CurScene = MyScenes.RowtoScene(scenename)
                        ' Resets one detail: its lamp list is cleared and LightAction gets its
                        ' type's default value. The detail is put back under the same key before
                        ' saving, so the scene holds the reset value.
                        Ds = CurScene.SceneSet(scenedetailid)
                        Ds.IDSet.Clear()
                        Ds.LightAction = Nothing
                        CurScene.SceneSet(scenedetailid) = Ds
                        SQLiteFunctions.UpdateSceneDB(CurScene, "", False)
                        BuildSliderTabDetail(scenename, MyScenes.GetScene(scenename), scenedetailid, Ds, True)

                    Case parts("id").StartsWith("oSceneDetailRadio")     'select if scenedetail is 1 light or more light(s) or identifier
                        Dim CurScene As Scene
                        Dim sceneid As String
                        Dim scenename As String
                        Dim idparam As String
                        Dim newvalue As String
                        Dim idlist As String()
                        ' Radio id trimmed like the others; the option value "Lights" sets
                        ' LightAction to True, and any other value sets it to False.
                        idparam = Left(parts("id"), parts("id").Length - 2).Remove(0, 1)
                        PresetAction = HueTools.CtrlRename(idparam.Replace("SceneDetailRadio", ""))
                        idlist = PresetAction.Split(actiondelim)
                        scenename = idlist(0)
                        sceneid = idlist(1)
                        CurScene = MyScenes.RowtoScene(scenename)
                        Ds = CurScene.SceneSet(sceneid)
                        newvalue = parts(idparam)
                        If newvalue = "Lights" Then
                            Ds.LightAction = True
                        Else
                            Ds.LightAction = False
                        End If
                        CurScene.SceneSet(sceneid) = Ds
                        SQLiteFunctions.UpdateSceneDB(CurScene, "", False)
                        BuildSliderTabDetail(scenename, MyScenes.GetScene(scenename), sceneid, Ds, True)

                    Case parts("id").StartsWith("oSceneColorModeRadio")     'select Scene color mode
                        Dim sceneid As String
                        Dim scenename As String
                        Dim newvalue As String
                        Dim idparam As String
                        Dim idlist As String()
                        Dim CurScene As Scene

                        idparam = Left(parts("id"), parts("id").Length - 2).Remove(0, 1)
                        PresetAction = HueTools.CtrlRename(idparam.Replace("SceneColorModeRadio", ""))
                        idlist = PresetAction.Split(actiondelim)
                        scenename = idlist(0)
                        sceneid = idlist(1)

                        CurScene = MyScenes.RowtoScene(scenename)
                        Ds = CurScene.SceneSet(sceneid)
                        newvalue = parts(idparam)  'New value in array number
                        ' The option value is parsed as a number. Below 3 it is also stored as the
                        ' color method and the light is switched on; 3 switches the light off;
                        ' above 3 switches it on and keeps the method. For example "1" sets method
                        ' 1 and on. A non-numeric value throws and ends in the Catch block.
                        Select Case CDbl(newvalue)
                            Case < 3    'Hue Colormode
                                Ds.ColourMethod = parts(idparam)
                                Ds.StateSet.On = True
                            Case = 3
                                Ds.StateSet.On = False      'set off
                            Case Else   'set On
                                Ds.StateSet.On = True       'Set On
                        End Select

                        ' Each detail handler writes Ds back under the same key before saving, so
                        ' the stored scene holds the edited detail.
                        CurScene.SceneSet(sceneid) = Ds
                        SQLiteFunctions.UpdateSceneDB(CurScene, "", False)
                        BuildSliderTabDetail(scenename, MyScenes.GetScene(scenename), sceneid, Ds, True)


                    Case parts("id").StartsWith("oScenename")     'change scenename
                        Dim CurScene As Scene
                        Dim scenename, OriScene, NewScene As String
                        Dim scenegroup As String

                        scenename = HueTools.CtrlRename(parts("id").Replace("oScenename", ""))
                        CurScene = MyScenes.RowtoScene(scenename)
                        ' Quotes are removed because scene names go into quoted Select filters; a
                        ' name already used by another scene cancels the rename with a message.
                        NewScene = parts(parts("id").Remove(0, 1)).Replace("'", "")
                        scenegroup = CurScene.Group
                        If MyScenes.GetScene(NewScene) IsNot Nothing Then
                            PostMessage("A scene With the name " & NewScene & " already exists, canceled.")
                            NewScene = scenename
                        Else
                            OriScene = scenename
                            CurScene.Name = NewScene.Replace("'", "")
                            ' UpdateSceneDB receives the renamed scene together with its old name.
                            SQLiteFunctions.UpdateSceneDB(CurScene, scenename, False)

                            'animations name change adaptation
                            For Each animationid As String In LanvalinProperties.Animations.Keys
                                ' Every animation step that named the old scene is pointed at the
                                ' new name, and that animation is saved at each match.
                                ' RenameActions is then called with True and the old and new
                                ' names; the animation rename below calls it with False.
                                For Each commandid As Integer In LanvalinProperties.Animations(animationid).Sequence.Keys
                                    If LanvalinProperties.Animations(animationid).Sequence(commandid).SceneName = OriScene Then
                                        LanvalinProperties.Animations(animationid).Sequence(commandid).SceneName = NewScene
                                        SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                                    End If
                                Next
                            Next
                            RenameActions(True, OriScene, NewScene)
                        End If
                        ' The group was read before the rename, so the same group slider is
                        ' rebuilt whether or not the rename happened.
                        BuildSliderGroupScene(scenegroup, True, False)

                    Case parts("id").StartsWith("oGrpDroplist")     'change scenegroup
                        Dim CurScene As Scene
                        Dim scenename As String
                        Dim groupname As String
                        scenename = HueTools.CtrlRename(parts("id").Replace("oGrpDroplist", ""))
                        CurScene = MyScenes.RowtoScene(scenename)
                        groupname = HueTools.CtrlRename(parts(parts("id").Remove(0, 1)))
                        ' An empty group choice only rebuilds this scene's slider; a non-empty one
                        ' moves the scene and rebuilds the whole scenes tab.
                        If groupname <> "" Then
                            CurScene.Group = groupname
                            SQLiteFunctions.UpdateSceneDB(CurScene, "", False)
                            BuildTabScenes(True)
                        Else
                            BuildSliderTabScene(CurScene.Group, MyScenes.GetScene(scenename), True, True, False)
                        End If
                    Case parts("id").StartsWith("oGrp_")     'change complete group
                        Dim ScRows() As HueDataSet.MyScenesTableRow
                        Dim TotalSc As Integer
                        Dim CurGroup As String
                        Dim NewGroup As String

                        CurGroup = HueTools.CtrlRename(parts("id").Replace("oGrp_", ""))
                        NewGroup = HueTools.CtrlRename(parts(parts("id").Remove(0, 1))).Replace("'", "")
                        ' Renames a whole scene group: each row of the old group gets the new
                        ' group, is accepted and is saved on its own; the loop counts from 1, so
                        ' rows are indexed as I - 1.
                        ScRows = CType(LanvalinProperties.MyScenesTable.Select("Group='" & CurGroup & "'"), HueDataSet.MyScenesTableRow())
                        TotalSc = ScRows.Count
                        For I As Integer = 1 To TotalSc
                            ScRows(I - 1).Group = NewGroup
                            ScRows(I - 1).AcceptChanges()
                            SQLiteFunctions.UpdateSceneDB(RowtoScene(ScRows(I - 1).Name), "", False)
                        Next
                        BuildTabScenes(True)

                    Case parts("id").StartsWith("oPresetList")
                        Dim sceneid As String
                        Dim scenename As String
                        Dim newvalue As String
                        Dim preset As String
                        Dim idlist As String()
                        ' The id carries the scene name and detail key after "oPresetList_";
                        ' choosing "none" stores an empty PresetName, which detaches the detail
                        ' from any preset.
                        PresetAction = HueTools.CtrlRename(parts("id").Replace("oPresetList_", ""))
                        idlist = PresetAction.Split("_")
                        scenename = idlist(0)
                        sceneid = idlist(1)
                        Dim CurScene As Scene
                        CurScene = MyScenes.RowtoScene(scenename)
                        newvalue = HueTools.CtrlRename(parts(parts("id").Remove(0, 1)))
                        preset = newvalue
                        If newvalue = "none" Then newvalue = ""
                        Ds = CurScene.SceneSet(sceneid)
                        Ds.PresetName = newvalue
                        CurScene.SceneSet(sceneid) = Ds
                        SQLiteFunctions.UpdateSceneDB(CurScene, "", False)
                        BuildSceneAction(scenename, sceneid, Ds, True)

                    Case parts("id").StartsWith("oNwGroup")
                        Dim CurScene As Scene
                        Dim scenename As String
                        Dim newgroup As String

                        ' Moves a scene into a free-text group, with quotes removed for the Select
                        ' filters, then rebuilds the whole tab.
                        scenename = HueTools.CtrlRename(parts("id").Replace("oNwGroup", ""))
                        CurScene = MyScenes.RowtoScene(scenename)
                        newgroup = parts(parts("id").Remove(0, 1)).Replace("'", "")
                        CurScene.Group = newgroup
                        SQLiteFunctions.UpdateSceneDB(CurScene, "", False)
                        BuildTabScenes(True)

                    'Creation of new animations, also partly done with button in GUI
                    Case parts("id").StartsWith("oAnimationAdd")
                        Dim name As String
                        ' A new Animation keeps its default name, or gets " 1", " 2" and so on
                        ' appended until unused. It goes into the in-memory Animations only and is
                        ' not saved here.
                        Dim newanimation As New Animation()
                        name = parts("id").Replace("oAnimationAdd", "")
                        If LanvalinProperties.Animations.ContainsKey(newanimation.Name) Then
                            Dim i As Integer = 1
                            While LanvalinProperties.Animations.ContainsKey(newanimation.Name & " " & i)
                                i += 1
                            End While
                            newanimation.Name = newanimation.Name & " " & i
                        End If
                        LanvalinProperties.Animations.Add(newanimation.Name, newanimation)
                        BuildTabAnimations(True)

                    Case parts("id").StartsWith("oAnimationDelete")
                        Dim aid As String
                        Dim animationid As String
                        aid = parts("id").Replace("oAnimationDelete", "")
                        ' Animation ids in controls are 1-based positions in Animations.Keys, so
                        ' "2" selects the second key; the string is converted to a number
                        ' implicitly in aid - 1.
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", True)
                        BuildTabAnimations(True)
                    Case parts("id").StartsWith("oAnimationname")
                        Dim aid As String
                        Dim animationid As String
                        Dim newname As String
                        aid = parts("id").Replace("oAnimationname", "")
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        newname = parts(parts("id").Remove(0, 1))
                        ' Renaming changes the key: the animation gets its new name, is added
                        ' under the new key, is saved with the old key given, and only then is the
                        ' old key removed, so the object stays reachable throughout.
                        LanvalinProperties.Animations(animationid).Name = newname
                        LanvalinProperties.Animations.Add(newname, LanvalinProperties.Animations(animationid))
                        SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(newname), animationid, False)
                        LanvalinProperties.Animations.Remove(animationid)
                        RenameActions(False, animationid, newname)
                        BuildTabAnimations(True)
                    Case parts("id").StartsWith("SceneAnimation")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String
                        ' Here the form field name is the id itself, with no leading character
                        ' removed; the second id part is the sequence step whose scene is set.
                        ids = parts("id").Replace("SceneAnimation", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        LanvalinProperties.Animations(animationid).Sequence(idx(1)).SceneName = parts(parts("id"))
                        ' Animations are saved only while Approved() returns True; otherwise the
                        ' edit stays in memory.
                        If LanvalinProperties.Animations(animationid).Approved() Then SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                        BuildSliderTabAnimation(animationid, aid, True)
                    Case parts("id").StartsWith("oAnimationWait")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String
                        ids = parts("id").Replace("oAnimationWait", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        value = parts(parts("id").Remove(0, 1))
                        ' Only positive numbers are stored. A wait shorter than the step's
                        ' transition time is raised to it, so transition 20 with wait 5 stores 20.
                        ' The rebuild shows the stored value, so rejected input appears reset.
                        If IsNumeric(value) Then
                            If value > 0 Then
                                LanvalinProperties.Animations(animationid).Sequence(idx(1)).Waittime = value
                                If LanvalinProperties.Animations(animationid).Sequence(idx(1)).Waittime < LanvalinProperties.Animations(animationid).Sequence(idx(1)).TransitionTime Then LanvalinProperties.Animations(animationid).Sequence(idx(1)).Waittime = LanvalinProperties.Animations(animationid).Sequence(idx(1)).TransitionTime
                                If LanvalinProperties.Animations(animationid).Approved() Then SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                            Else
                                ' The message wording depends on whether Stretch is set for the
                                ' animation.
                                If LanvalinProperties.Animations(animationid).Stretch Then
                                    PostMessage("Please use a stretch value > 0 (stretch * value).Minimum value Is 1")
                                Else
                                    PostMessage("Please use a wait time > 0 (In 1/10 Of seconds). Minimum value Is 1")
                                End If
                            End If
                        Else
                            If LanvalinProperties.Animations(animationid).Stretch Then
                                PostMessage("Please enter a numeric value For stretch In " & animationid & "; value has been reset")
                            Else
                                PostMessage("Please enter a numeric value For wait time In " & animationid & "; value has been reset")
                            End If
                        End If
                        BuildSliderTabAnimation(animationid, aid, True)
                    Case parts("id").StartsWith("oAnimationSequenceAdd")
                        Dim aid As String
                        Dim animationid As String
                        Dim newcommandid As Integer
                        aid = parts("id").Replace("oAnimationSequenceAdd", "")
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        ' NewSequence adds an empty step; the returned id is not used further and
                        ' nothing is saved here.
                        newcommandid = LanvalinProperties.Animations(animationid).NewSequence(Nothing)
                        BuildSliderTabAnimation(animationid, aid, True)
                    Case parts("id").StartsWith("oAnimationSequenceDelete")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String
                        ids = parts("id").Replace("oAnimationSequenceDelete", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        ' The last remaining step cannot be removed; removal is only saved for
                        ' approved animations.
                        If LanvalinProperties.Animations(animationid).Sequence.Count > 1 Then
                            LanvalinProperties.Animations(animationid).RemoveSequence(idx(1))
                            If LanvalinProperties.Animations(animationid).Approved() Then SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                        Else
                            PostMessage("Cannot remove last sequence, delete animation instead")
                        End If
                        BuildSliderTabAnimation(animationid, aid, True)
                    Case parts("id").StartsWith("oAnimationLoops")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String
                        Dim i2 As Integer
                        ids = parts("id").Replace("oAnimationLoops", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        ' Id parts are animation position, step and loop id, where loop id 0 means
                        ' no loop yet. An empty value removes an existing loop; otherwise a loop
                        ' is created if needed and runs from the chosen start step to this step.
                        ' Example: id "oAnimationLoops2_5_0" with value "3" creates a loop in the
                        ' second animation from step 3 to step 5.
                        i2 = idx(2)
                        If parts(parts("id").Remove(0, 1)) = "" Then
                            If i2 <> 0 Then LanvalinProperties.Animations(animationid).RemoveLoop(i2)
                        Else
                            If i2 = 0 Then i2 = LanvalinProperties.Animations(animationid).NewLoop(Nothing)
                            LanvalinProperties.Animations(animationid).AnimationLoop.Item(i2).EndSequenceItem = idx(1)
                            LanvalinProperties.Animations(animationid).AnimationLoop.Item(i2).StartSequenceItem = parts(parts("id").Remove(0, 1))
                        End If
                        If LanvalinProperties.Animations(animationid).Approved() Then SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                        BuildSliderTabAnimation(animationid, aid, True)
                    Case parts("id").StartsWith("oAnimationTrans")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String
                        ids = parts("id").Replace("oAnimationTrans", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        value = parts(parts("id").Remove(0, 1))
                        If IsNumeric(value) Then
                            ' Any numeric transition time is stored; if it is longer than the wait
                            ' time while Stretch is off, only a warning is posted.
                            LanvalinProperties.Animations(animationid).Sequence(idx(1)).TransitionTime = value
                            If LanvalinProperties.Animations(animationid).Sequence(idx(1)).TransitionTime > LanvalinProperties.Animations(animationid).Sequence(idx(1)).Waittime AndAlso LanvalinProperties.Animations(animationid).Stretch = False Then PostMessage("Transition time is higher than waittime, although possible, be aware that it can be overuled by a next step when addressing the same lights")
                            If LanvalinProperties.Animations(animationid).Approved() Then SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                        Else
                            PostMessage("Please use a numeric value For transitiontime In " & animationid & " value has been reset")
                        End If
                        BuildSliderTabAnimation(animationid, aid, True)
                    Case parts("id").StartsWith("oAnimationLoopnum")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String
                        ids = parts("id").Replace("oAnimationLoopnum", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        value = parts(parts("id").Remove(0, 1))
                        If IsNumeric(value) Then
                            ' A count of one or more is required unless the loop is marked
                            ' infinite.
                            If value > 0 OrElse LanvalinProperties.Animations(animationid).AnimationLoop(idx(2)).Infinite Then
                                LanvalinProperties.Animations(animationid).AnimationLoop(idx(2)).NumberOfLoops = value
                                If LanvalinProperties.Animations(animationid).Approved() Then SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                            Else
                                PostMessage("Please use a number Of loops Of 1 Or larger. Minimum loops Is 1")
                            End If
                        Else
                            PostMessage("Please use a numeric value For number Of loops In " & animationid & " number Of loops have been reset")
                        End If
                        BuildSliderTabAnimation(animationid, aid, True)

                    Case parts("id").StartsWith("oAnimationInfinite")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String

                        ids = parts("id").Replace("oAnimationInfinite", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        value = parts(parts("id").Remove(0, 1))
                        ' Checking Infinite sets the loop count to 0 and clears
                        ' ContinueAtOtherCommand. Unchecking changes a count of 0 back to 1, so a
                        ' finite loop always runs at least once.
                        If value = "checked" Then
                            LanvalinProperties.Animations(animationid).AnimationLoop(idx(2)).Infinite = True
                            LanvalinProperties.Animations(animationid).AnimationLoop(idx(2)).NumberOfLoops = 0
                            LanvalinProperties.Animations(animationid).ContinueAtOtherCommand = False
                        Else
                            LanvalinProperties.Animations(animationid).AnimationLoop(idx(2)).Infinite = False
                            If LanvalinProperties.Animations(animationid).AnimationLoop(idx(2)).NumberOfLoops = 0 Then LanvalinProperties.Animations(animationid).AnimationLoop(idx(2)).NumberOfLoops = 1
                        End If
                        If LanvalinProperties.Animations(animationid).Approved() Then SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                        BuildSliderTabAnimation(animationid, aid, True)


                    Case parts("id").StartsWith("oAnimationStretch")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String

                        ids = parts("id").Replace("oAnimationStretch", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        value = parts(parts("id").Remove(0, 1))
                        ' Checkbox state is copied to Stretch; only the options slider is rebuilt.
                        If value = "checked" Then
                            LanvalinProperties.Animations(animationid).Stretch = True
                        Else
                            LanvalinProperties.Animations(animationid).Stretch = False
                        End If
                        If LanvalinProperties.Animations(animationid).Approved() Then SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                        BuildSliderAnimationOptions(animationid, aid, True)


                    Case parts("id").StartsWith("oAnimationReturn")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String

                        ids = parts("id").Replace("oAnimationReturn", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        value = parts(parts("id").Remove(0, 1))
                        ' Checkbox state is copied to ReturnToOldSettingAfterRun; only the options
                        ' slider is rebuilt.
                        If value = "checked" Then
                            LanvalinProperties.Animations(animationid).ReturnToOldSettingAfterRun = True
                        Else
                            LanvalinProperties.Animations(animationid).ReturnToOldSettingAfterRun = False
                        End If
                        If LanvalinProperties.Animations(animationid).Approved() Then SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                        BuildSliderAnimationOptions(animationid, aid, True)

                    Case parts("id").StartsWith("oAnimationCancel")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String

                        ids = parts("id").Replace("oAnimationCancel", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)
                        value = parts(parts("id").Remove(0, 1))
                        ' ContinueAtOtherCommand is set only when there are no loops or the loop
                        ' at AnimationLoop.Count is not infinite. This keeps it consistent with
                        ' the Infinite handler, which clears the flag.
                        If value = "checked" Then   'Restart overrules cancel
                            If LanvalinProperties.Animations(animationid).AnimationLoop.Count > 0 Then
                                If Not LanvalinProperties.Animations(animationid).AnimationLoop(LanvalinProperties.Animations(animationid).AnimationLoop.Count).Infinite Then
                                    LanvalinProperties.Animations(animationid).ContinueAtOtherCommand = True
                                End If
                            Else
                                LanvalinProperties.Animations(animationid).ContinueAtOtherCommand = True
                            End If
                        Else
                            LanvalinProperties.Animations(animationid).ContinueAtOtherCommand = False
                        End If
                        If LanvalinProperties.Animations(animationid).Approved() Then SQLiteFunctions.UpdateAnimationDB(LanvalinProperties.Animations(animationid), "", False)
                        BuildSliderAnimationOptions(animationid, aid, True)

                    Case parts("id").StartsWith("oAnimationTest")
                        Dim ids As String
                        Dim idx As String()
                        Dim aid As String
                        Dim animationid As String
                        ids = parts("id").Replace("oAnimationTest", "")
                        idx = ids.Split("_")
                        aid = idx(0)
                        animationid = LanvalinProperties.Animations.Keys(aid - 1)

                        ' Only approved animations are run; otherwise the click has no effect.
                        If LanvalinProperties.Animations(animationid).Approved() Then ExecuteAnimation(LanvalinProperties.Animations(animationid))

                    Case parts("id").StartsWith("oGrpSnapshot")
                        Dim scenegroup As String

                        scenegroup = HueTools.CtrlRename(parts("id").Replace("oGrpSnapshot", ""))
                        ' On a failed group snapshot only a message is posted and nothing is
                        ' rebuilt.
                        If Not SceneSnapshot(scenegroup) Then
                            PostMessage("Snapshot was Not taken, are your lights On?")
                        Else
                            BuildSliderGroupScene(scenegroup, True, False)
                        End If

                    Case parts("id") = "timer"
                        ' A click while TimerEnabled is True only disables it. Otherwise a
                        ' "stoptimer" page command is queued and the message area is blanked with
                        ' a non-breaking space.
                        If TimerEnabled Then
                            TimerEnabled = False
                        Else
                            pageCommands.Add("stoptimer", "")
                            divToUpdate.Add("message", "&nbsp;")
                        End If

                    ' Tab clicks match here and do nothing, so they are not logged as unknown
                    ' items.
                    Case parts("id").StartsWith("oTab")

                    Case Else

                        ' Only logged at debug level; no data changes for an unknown id.
                        Log("Unknown item:" & parts("id"), LogLevel.Debug)
                End Select
            End If

            ' Runs for every request after the id dispatch and acts on keys by prefix; the checks
            ' are separate If blocks. A value posted without a name gives a Nothing key, hence the
            ' IsNothing checks.
            For Each s As String In parts.Keys
                If Not IsNothing(s) AndAlso s.StartsWith("PRGrpSltab") Then
                    Dim groupname As String

                    ' The second underscore part of the key is the encoded group name.
                    groupname = HueTools.CtrlRename(s.Split("_")(1))
                    value = parts(s)
                    ' A slider state containing "open" passes False as the last argument, and any
                    ' other state passes True.
                    If InStr(value, "open") > 0 Then
                        BuildSliderGroupPresets(groupname, True, False)
                    Else
                        BuildSliderGroupPresets(groupname, True, True)
                    End If
                End If

                If Not IsNothing(s) AndAlso s.StartsWith("PRSltab") Then
                    Dim group, presetname As String
                    Dim preset As HueDataSet.MyPresetsTableRow
                    ' The second key part names the preset; its group is read from the row and its
                    ' slider is rebuilt with the same "open" rule.
                    presetname = HueTools.CtrlRename(s.Split("_")(1))
                    preset = LanvalinProperties.MyPresetsTable.FindByName(presetname)
                    group = preset.presetgroup
                    value = parts(s)
                    If InStr(value, "open") > 0 Then
                        BuildSliderTabPreset(group, preset, True, False, False)
                    Else
                        BuildSliderTabPreset(group, preset, True, False, True)
                    End If
                End If

                If Not IsNothing(s) AndAlso s.StartsWith("Detailpr") Then
                    'converts RGB to x,y
                    idparts = HueTools.CtrlRename(s.Replace("Detailpr", "")).Split("_")
                    value = parts(s)
                    Dim scenename, presetname, hsh As String
                    scenename = idparts(0)
                    cv = New ConvertColor
                    cv.HexColor = value
                    Dim presetrow As HueDataSet.MyPresetsTableRow = LanvalinProperties.MyPresetsTable.FindByName(scenename)
                    presetrow.x = cv.xy(0)
                    presetrow.y = cv.xy(1)
                    presetrow.bri = cv.Bri
                    SQLiteFunctions.UpdatePresets()
                    BuildPresetAction(scenename, True)
                End If

                If Not IsNothing(s) AndAlso s.StartsWith("SCGrpSltab") Then
                    Dim groupname As String

                    ' Scene group sliders follow the same "open" rule as preset groups.
                    groupname = HueTools.CtrlRename(s.Split("_")(1))
                    value = parts(s)
                    If InStr(value, "open") > 0 Then
                        BuildSliderGroupScene(groupname, True, False)
                    Else
                        BuildSliderGroupScene(groupname, True, True)
                    End If
                End If


                If Not IsNothing(s) AndAlso s.StartsWith("SceneSltab") Then
                    Dim group, scenename As String
                    Dim scenerow As DataRow

                    ' The scene row gives the group column and is cast to the typed scene row that
                    ' BuildSliderTabScene needs.
                    scenename = HueTools.CtrlRename(s.Split("_")(1))
                    scenerow = MyScenes.GetScene(scenename)
                    group = scenerow("group")
                    value = parts(s)
                    If InStr(value, "open") > 0 Then
                        BuildSliderTabScene(group, CType(scenerow, HueDataSet.MyScenesTableRow), True, False, False)
                    Else
                        BuildSliderTabScene(group, CType(scenerow, HueDataSet.MyScenesTableRow), True, False, True)
                    End If
                End If

                If Not IsNothing(s) AndAlso s.StartsWith("Detailcp") Then
                    'converts RGB to x,y
                    idparts = HueTools.CtrlRename(s.Replace("Detailcp", "")).Split("_")
                    value = parts(s)
                    Dim scenename, sceneid As String
                    scenename = idparts(0)
                    sceneid = idparts(1)
                    cv = New ConvertColor
                    cv.HexColor = value
                    Ds = MyScenes.GetScene(scenename)("SceneSet")(sceneid)
                    If Ds.ColourMethod = ColorMethod.CieColorSpace Then
                        If cv.xy.Count = 2 Then
                            UpdateScene("x", idparts, cv.xy(0), s)
                            UpdateScene("y", idparts, cv.xy(1), s)
                            UpdateScene("bri", idparts, cv.Bri, s)
                        End If
                    End If
                    If Ds.ColourMethod = ColorMethod.HueSat Then
                        UpdateScene("hue", idparts, cv.Hue, s)
                        UpdateScene("sat", idparts, cv.Sat, s)
                        UpdateScene("bri", idparts, cv.Bri, s)
                    End If
                End If

                If Not IsNothing(s) AndAlso s.StartsWith("DetSel") Then
                    PresetAction = HueTools.CtrlRename(s.Replace("DetSel", ""))
                    idparts = PresetAction.Split(actiondelim)
                    Dim lampid, sceneid, scenename, lightname As String
                    Dim x As Integer = 0
                    Dim sc As Scene
                    scenename = idparts(0)
                    sceneid = idparts(1)
                    sc = MyScenes.RowtoScene(scenename)
                    Ds = sc.SceneSet(sceneid)
                    ' The multi-select value arrives comma-joined. Each entry's part after "|" is
                    ' "<bridge>_<lamp>", so "a|S1_3" gives bridge "S1" and lamp "3". The lamp list
                    ' is replaced, not merged.
                    Dim newvalues As String() = parts(s).Split(",")
                    Ds.IDSet.Clear()
                    For Each newvalue In newvalues
                        'browserversions use different values
                        lampid = newvalue.Split("|"c)(1)
                        Dim li As New HueTools.IDKey
                        li.BridgeSerial = lampid.Split("_"c)(0)
                        li.ID = lampid.Split("_"c)(1)
                        Ds.IDSet.Add(li)
                    Next

                    sc.SceneSet(sceneid) = Ds
                    SQLiteFunctions.UpdateSceneDB(sc, "", False)
                    ' For a scene linked to a bridge scene, each matching bridge scene row is
                    ' converted on its own background thread. The threads start after the scene is
                    ' saved, and the request does not wait for them.
                    If sc.BridgeScene <> "" Then
                        For Each bridgerow As HueDataSet.MyBridgeSceneTableRow In LanvalinProperties.MyBridgeSceneTable.Select("name='" & sc.Name & "'")
                            Dim cth As Threading.Thread
                            Dim ct As New ConvertToBridgeSceneTable(LanvalinProperties.MyScenesTable.FindByName(sc.Name), bridgerow)
                            cth = New Threading.Thread(AddressOf ct.AddToBridgeSceneTable)
                            cth.Start()
                        Next
                    End If
                    BuildSliderTabDetail(Getnames(Ds), MyScenes.GetScene(scenename), sceneid, Ds, True)
                End If
            Next
        Catch ex As Exception
            ' Exceptions are logged only when verbose tracing is on. Returning Nothing skips the
            ' base class postback entirely.
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("creativity:" & ex.Message, LogLevel.Verbose)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Nothing
        End Try
        ' Reached only after the dispatch and key scan finish without an exception.
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

End Class
