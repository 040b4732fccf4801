' Builds the HTML for nested jQuery sliding tabs on a web page, covering light presets and the
' scene tree of group, scene and scene detail. BuildTabScenes wraps each group from
' MyScenes.GetGroups in a div, BuildSliderGroupScene wraps each scene, BuildSliderTabScene wraps
' the scene's details, and BuildSceneDetails wraps each detail tab from BuildSliderTabDetail. Each
' wrapper div id is the same key the inner builder passes to divToUpdate.Add when Rebuilding is
' true, so the rebuilt markup can be matched to the div it replaces on the page. A closed tab gets
' only a spinner placeholder, and only an open tab builds its children. Most builders catch
' exceptions, log them, and return Nothing (or an empty string) instead of markup.
Imports System.Text
Imports Scheduler
Imports Newtonsoft.Json
Imports HomeSeerAPI

Partial Public Class Web_creativity
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Presets"
    ''' <summary>
    ''' Builds one preset tab. When the tab opens, its header holds an editable name box and a group
    ''' droplist, and the body holds the preset's values. When it is closed, the header shows only
    ''' the plain name and the body is a spinner. The delete, test and copy buttons appear in both
    ''' states. With NwGroup set, a new-group textbox takes the place of the droplist, even on a
    ''' closed tab.
    ''' </summary>
    Public Function BuildSliderTabPreset(ByVal GrpName As String, ByVal PresetRow As HueDataSet.MyPresetsTableRow, Optional ByVal Rebuilding As Boolean = False, Optional NwGroup As Boolean = False, Optional ByVal Close As Boolean = False) As String
        Dim BuildPage As String = ""
        Dim presetname As String = PresetRow.Name
        Dim tab As New clsJQuery.jqSlidingTab("PR" & CtrlName(GrpName & "_" & presetname), PageName, False)
        Try

            ' A first build always starts closed. Only a rebuild that is not asked to close opens
            ' the tab, so Rebuilding=True with Close=True still gives a closed tab.
            If Rebuilding And Not Close Then
                tab.initiallyOpen = True
            Else
                '' default to closed
                tab.initiallyOpen = False

            End If

            tab.callGetOnOpenClose = False

            ''initialy open tab's will get sceneinfo
            If tab.initiallyOpen Then
                ' This wrapper id is the same key BuildPresetAction registers on a rebuild, so a
                ' later detail refresh replaces only this region.
                tab.tab.AddContent(DivStart("PRDetail" & CtrlName(presetname) & "_div", ""))
                '' add preset detail action
                tab.tab.AddContent(BuildPresetAction(presetname, False))
                tab.tab.AddContent(DivEnd)
            Else
                ' A closed tab never reads the preset's values. It gets only a spinner and label.
                tab.tab.AddContent(BuildSpinner(presetname) & " Getting scenedetails")

            End If
            ''  Build tab Header
            ''Add some extra info to the header when open
            BuildPage = SpanStart("Preset" & CtrlName(presetname), "style='width=50%;'")
            If tab.initiallyOpen Then
                ' The name box id is built from the raw preset name without CtrlName, unlike the
                ' div and tab ids.
                BuildPage &= BuildTextbox("PresetName" & presetname, presetname, 20, "")
            Else
                BuildPage &= presetname
            End If
            BuildPage &= BuildButton("PresetDelete" & presetname)
            BuildPage &= BuildButton("PresetTest" & presetname)
            BuildPage &= BuildButton("PresetCopy" & presetname)
            If NwGroup Then
                ' The new-group box starts with the literal placeholder text and is only offered
                ' when the caller asks for it.
                BuildPage &= BuildTextbox("NwPRGroup" & presetname, "<New Group>", 20, "")
            ElseIf tab.initiallyOpen Then
                '' when closed no grouplist no need for this.
                BuildPage &= BuildGrpDroplist("GrpPRDroplist" & presetname, GrpName)
            End If
            BuildPage &= SpanEnd()
            ' The Selected header, with its controls, is shown when the tab is open. The
            ' Unselected header is just the name.
            tab.tab.tabName.Selected = BuildPage

            tab.tab.tabName.Unselected = presetname
            ' The element id is keyed on the preset name alone. The constructor key also includes
            ' the group name.
            tab.id = "PRSltab_" & CtrlName(presetname)
            tab.toolTip = "Click to open this Preset"
            '' add your content to the tab
            tab.tab.name = presetname
            ' The markup is built once here and used both for the return value and for the rebuild
            ' registration.
            Dim Content As String = tab.Build
            If Rebuilding Then
                ' The key includes the group, so a rebuild targets the wrapper of this preset
                ' inside that specific group.
                divToUpdate.Add("PR_" & CtrlName(GrpName & "_" & presetname) & "_div", Content)
            End If
            Return Content
        Catch ex As Exception
            utils.Log("creativity:" & ex.Message, utils.LogLevel._Error)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up the preset by name and emits a one-row table. The first cell holds brightness. The
    ''' second holds a colour-mode radio and fields for hs, ct or xy, as chosen by preset.colormode.
    ''' With Rebuilding set, the result is also registered under the PRDetail div id that
    ''' BuildSliderTabPreset wraps around it.
    ''' </summary>
    Private Function BuildPresetAction(ByVal PresetName As String, Optional ByVal rebuilding As Boolean = False) As String
        Dim builder As New StringBuilder
        Dim space As String = "&nbsp&nbsp"
        Dim color As ConvertColor
        Dim newRGB As String = "0,0,0"
        Dim HueSat As Boolean = False
        Dim whites As Boolean = False
        Dim XY As Boolean = False
        Dim tablecell As String = ""
        Dim preset As HueDataSet.MyPresetsTableRow = LanvalinProperties.MyPresetsTable.FindByName(PresetName)

        builder.Append("<table>")
        builder.Append("<tr><td class='tablecellfirstlast'>")
        builder.Append("Brightness: ")
        ' A brightness of 0 shows as an empty box, so an unset value and zero look the same.
        builder.Append(BuildTextbox("DetailPRBri" & PresetName, IIf(preset.bri = 0, "", preset.bri), 2, "Enter a value between 0 and 254"))
        builder.Append("</td><td class='tablecellfirstlast'>")
        ' The brightness cell is saved in tablecell and the builder is restarted. Each colour-mode
        ' branch then writes its radio first and appends the saved cell after a br. For a
        ' colormode other than hs, ct or xy, no branch runs, the saved cell is never appended, and
        ' only the closing tags are returned.
        tablecell = builder.ToString
        builder = New StringBuilder
        Select Case preset.colormode
            Case "hs"
                Try

                    ' The radio is preselected to the preset's current mode and offers all three
                    ' colour methods.
                    builder.Append(BuildRadio("PresetColorModeRadio" & PresetName, ColorMethod.HueSat, "none", New ColorMethod() {ColorMethod.CieColorSpace, ColorMethod.HueSat, ColorMethod.Whites}, Nothing))
                    builder.Append("<br>")
                    HueSat = True
                    builder.Append(tablecell & space)
                    builder.Append("Hue: ")
                    builder.Append(BuildTextbox("DetailPRHue" & PresetName, preset.hue, 5, "Enter a value between 0 and 65535"))
                    Dim deg As Integer = 0
                    ' The hue is also shown in degrees next to its raw value, so the user can edit
                    ' it either way.
                    deg = ConvertColor.Hue2Deg(preset.hue)
                    builder.Append(" or Deg:")
                    builder.Append(BuildTextbox("PRDeg" & PresetName, deg & "°", 3, "Enter a Hue degree value between 0° and 360° "))
                    builder.Append(space)
                    builder.Append("Saturation: ")
                    builder.Append(BuildTextbox("DetailPRSat" & PresetName, preset.sat, 2, "Enter a value between 0 and 254"))
                Catch ex As Exception
                    ' A failure inside a branch is logged only under verbose tracing. Whatever the
                    ' branch appended before the failure stays in the output.
                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("creativity: BuildSceneAction 2:" & ex.Message, utils.LogLevel.Verbose)

                End Try

            Case "ct"
                Try
                    whites = True
                    builder.Append(BuildRadio("PresetColorModeRadio" & PresetName, ColorMethod.Whites, "none", New ColorMethod() {ColorMethod.CieColorSpace, ColorMethod.HueSat, ColorMethod.Whites}, Nothing))
                    builder.Append("<br>")
                    builder.Append(tablecell & "Color Temperature:  ")
                    ' A colour temperature of 0 is replaced by 152, the lower bound given in the
                    ' tooltip. This assignment changes the preset row itself, not just the
                    ' display.
                    If preset.ct = 0 Then preset.ct = 152

                    builder.Append(BuildTextbox("DetailPRct" & PresetName, preset.ct, 2, "Enter a value between 152 and 501"))
                    builder.Append(" or ")
                    Dim kelvin As String = ""
                    color = New ConvertColor
                    ' ConvertColor turns the CT value into a Kelvin string, shown in a second
                    ' editable box.
                    color.CT = preset.ct
                    kelvin = color.Kelvin
                    builder.Append(" or Kelvin: ")
                    builder.Append(BuildTextbox("PRKelvin" & PresetName, kelvin, 5, "enter a value in Kelvin between 2000K and 6500K "))
                Catch ex As Exception
                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("creativity: BuildSceneAction 3:" & ex.Message, utils.LogLevel.Verbose)

                End Try

            Case "xy"
                Try
                    XY = True
                    builder.Append(BuildRadio("PresetColorModeRadio" & PresetName, ColorMethod.CieColorSpace, "none", New ColorMethod() {ColorMethod.CieColorSpace, ColorMethod.HueSat, ColorMethod.Whites}, Nothing))
                    builder.Append("<br>")

                    builder.Append(tablecell & "xy: x: ")
                    builder.Append(BuildTextbox("DetailxPR" & PresetName, preset.x, 5, "Enter a value between 0 and 1"))
                    builder.Append(space)
                    builder.Append("y: ")
                    builder.Append(BuildTextbox("DetailyPR" & PresetName, preset.y, 5, "Enter a value between 0 and 1"))
                    builder.Append(" or RGB:")
                    ' The RGB text and the colour picker's hex value are both derived from x, y
                    ' and brightness through ConvertColor.
                    color = New ConvertColor(preset.x, preset.y, preset.bri)
                    Dim Colorstring As New List(Of Double)
                    builder.Append(BuildTextbox("PRRGB" & PresetName, color.RGB, 15, "Enter a RGB value (R,G,B)"))
                    builder.Append(BuildColorPicker("Detailpr" & PresetName, 6, color.HexColor))
                Catch ex As Exception
                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("creativity: BuildSceneAction 4:" & ex.Message, utils.LogLevel.Verbose)

                End Try

        End Select
        builder.Append("</td></tr>")
        builder.Append("</table>")
        ' The key matches the PRDetail wrapper written by BuildSliderTabPreset for an open preset
        ' tab.
        If rebuilding Then
            divToUpdate.Add("PRDetail" & CtrlName(PresetName) & "_div", builder.ToString)
        End If

        Return builder.ToString
    End Function
#End Region
#Region "Scenes"
    ''' <summary>
    ''' Builds the whole scenes tab: one wrapped group tab per group name, each starting closed.
    ''' With Rebuilding set, the full result is registered under TabScenes_div.
    ''' </summary>
    Public Function BuildTabScenes(Optional ByVal Rebuilding As Boolean = False) As String
        Dim BuildPage As New StringBuilder
        Dim toggle As Integer = 0
        Try
            ' The top-level Add button appears only when the scenes table has no rows at all.
            If LanvalinProperties.MyScenesTable.Rows.Count = 0 Then
                BuildPage.Append("<p> " & BuildButton("SceneAdd") & "&nbsp&nbsp&nbsp Add new Scene ")
            End If
            Dim Grouplist As List(Of String) = MyScenes.GetGroups
            For Each Grp As String In Grouplist
                ' The wrapper id matches the key BuildSliderGroupScene registers on a rebuild, so
                ' one group can be refreshed alone.
                BuildPage.Append(DivStart("SC" & CtrlName(Grp) & "_div", ""))
                BuildPage.Append(BuildSliderGroupScene(Grp))
                BuildPage.Append(DivEnd())
            Next
            If Rebuilding Then
                divToUpdate.Add("TabScenes_div", BuildPage.ToString)
            End If
            Return BuildPage.ToString
        Catch ex As Exception
            utils.Log("creativity:" & ex.Message, utils.LogLevel._Error)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the tab for one scene group. Only an open group reads its scenes from
    ''' MyScenes.GetScenes and builds a wrapped tab for each. A closed group shows only a spinner.
    ''' </summary>
    Public Function BuildSliderGroupScene(ByVal Grpname As String, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Close As Boolean = False) As String
        Dim BuildPage As String = ""
        Dim tab As New clsJQuery.jqSlidingTab("SC" & CtrlName(Grpname), PageName, False)
        Try
            If Rebuilding And Not Close Then
                tab.initiallyOpen = True
            Else
                '' default to closed
                tab.initiallyOpen = False
            End If
            '' add your tab specific values to the tabs class
            tab.id = "SCGrpSltab_" & CtrlName(Grpname)
            tab.debug = True ''graphical border around tab, which you can set to see the outline of you tab when using nested tabs
            tab.callGetOnOpenClose = False
            ''initialy open tab's will build there content
            If tab.initiallyOpen Then
                ' The header is rebuilt identically for every scene, so the last pass sets it.
                ' When the group has no scenes, the Selected header is never set.
                Dim MySceneRows As Array = MyScenes.GetScenes(Grpname)
                For Each Scene As HueDataSet.MyScenesTableRow In MySceneRows
                    ' The wrapper id combines group and scene name, matching the key
                    ' BuildSliderTabScene registers on a rebuild.
                    Dim html As String = DivStart("SC_" & CtrlName(Grpname & "_" & Scene.Name) & "_div", "")
                    html &= BuildSliderTabScene(Grpname, Scene)
                    html &= DivEnd()
                    tab.tab.AddContent(html)
                    BuildPage = SpanStart("SC" & Grpname, "style='width=50%;'")
                    ' The group-name box lets the group be renamed from the header. Its id uses
                    ' the raw group name.
                    BuildPage &= BuildTextbox("Grp_" & Grpname, Grpname, 20, "")
                    BuildPage &= BuildButton("GrpSnapshot" & Grpname)
                    BuildPage &= BuildButton("GrpSceneAdd" & Grpname)
                    BuildPage &= SpanEnd()
                    tab.tab.tabName.Selected = BuildPage
                Next
            Else
                ' A closed group builds no scene tabs, only the placeholder.
                tab.tab.AddContent(BuildSpinner(Grpname) & " getting Scenes")
            End If

            ''  Build tab Header
            tab.toolTip = "Click to open this group"
            tab.tab.name = Grpname
            tab.tab.tabName.Unselected = Grpname
            Dim Content As String = tab.Build
            If Rebuilding Then
                ' The key matches the wrapper div BuildTabScenes places around this group.
                divToUpdate.Add("SC" & CtrlName(Grpname) & "_div", Content)
            End If
            Return Content
        Catch ex As Exception
            utils.Log("creativity: " & ex.Message, utils.LogLevel._Error)
            ' The inner exception's stack trace is logged only under verbose tracing, and only
            ' when there is an inner exception.
            If LanvalinProperties.TrSwitchAll.TraceVerbose AndAlso ex.InnerException IsNot Nothing Then utils.Log(ex.InnerException.StackTrace.ToString, utils.LogLevel.Verbose)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Builds the tab for one scene. Its SceneSet column holds an hsCollection of SceneDetail
    ''' entries. When open, the header carries rename, add-detail, delete, test and copy controls
    ''' plus a group selector, and the body holds every detail tab.
    ''' </summary>
    Public Function BuildSliderTabScene(ByVal GrpName As String, ByVal SceneRow As HueDataSet.MyScenesTableRow, Optional ByVal Rebuilding As Boolean = False, Optional NwGroup As Boolean = False, Optional ByVal Close As Boolean = False) As String
        Dim BuildPage As String = ""
        Dim scenename As String = SceneRow.Name
        Dim tab As New clsJQuery.jqSlidingTab("SC" & CtrlName(GrpName & "_" & scenename), PageName, False)
        Try
            Dim collection As classes.hsCollection = SceneRow("SceneSet")
            Dim SceneDetail As SceneDetail

            Dim emptySceneScedule As Boolean = False
            ' A scene with exactly one detail and no selected devices counts as empty and is
            ' forced open, so the user can set it up right away. With zero details, or two or
            ' more, nothing is forced.
            If collection.Count = 1 Then
                ' The first lookup gets the key at position 0, and the second gets the SceneDetail
                ' stored under that key.
                SceneDetail = collection.Item(collection(0))

                If SceneDetail.IDSet.Count = 0 Then
                    emptySceneScedule = True
                End If
            End If

            If (Rebuilding And Not Close) OrElse emptySceneScedule Then
                tab.initiallyOpen = True
            Else
                'default to closed
                tab.initiallyOpen = False
            End If

            tab.callGetOnOpenClose = False
            ''initialy open tab's will get sceneinfo
            If tab.initiallyOpen Then
                ' The wrapper id is the key BuildSceneDetails registers when it rebuilds.
                tab.tab.AddContent(DivStart("SCDetail" & CtrlName(scenename) & "_div", ""))
                tab.tab.AddContent(BuildSceneDetails(scenename, SceneRow))
                tab.tab.AddContent(DivEnd)

                'Build tab Header
                'Add some extra info to the header when open
                BuildPage = SpanStart("Scene" & CtrlName(scenename), "style='width=50%;'")
                BuildPage &= BuildTextbox("Scenename" & scenename, scenename, 20, "")
                BuildPage &= BuildButton("ScenedetailAdd" & scenename)
                BuildPage &= BuildButton("SceneDelete" & scenename)
                BuildPage &= BuildButton("SceneTest" & scenename)
                BuildPage &= BuildButton("SceneCopy" & scenename)
                If NwGroup Then
                    ' The new-group box is prefilled with the scene name rather than a
                    ' placeholder.
                    BuildPage &= BuildTextbox("NwGroup" & scenename, scenename, 20, "")
                Else
                    BuildPage &= BuildGrpDroplist("GrpDroplist" & scenename, GrpName)
                End If

                BuildPage &= SpanEnd()
                tab.tab.tabName.Selected = BuildPage
            Else
                ' A closed scene builds no detail tabs.
                tab.tab.AddContent(BuildSpinner(scenename) & " Getting scenedetails")
            End If

            tab.id = "SceneSltab_" & CtrlName(scenename)
            tab.toolTip = "Click to open this scene"
            tab.tab.name = scenename
            tab.tab.tabName.Unselected = scenename
            Dim Content As String = tab.Build
            If Rebuilding Then
                ' The key matches the wrapper BuildSliderGroupScene places around each scene.
                divToUpdate.Add("SC_" & CtrlName(GrpName & "_" & scenename) & "_div", Content)
            End If
            Return Content

        Catch ex As Exception
            utils.Log("creativity:" & ex.Message, utils.LogLevel._Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Emits one wrapped detail tab per key in the scene's SceneSet. If any entry fails, the loop
    ''' stops there and the details built so far are still returned and, when rebuilding,
    ''' registered.
    ''' </summary>
    Public Function BuildSceneDetails(ByVal SceneName As String, ByVal SceneRow As DataRow, Optional ByVal Rebuilding As Boolean = False) As String
        Dim builder As New StringBuilder
        Dim collection As classes.hsCollection = SceneRow("SceneSet")
        Dim Scenedetail As SceneDetail
        Try

            For Each key As String In collection.Keys
                ' DirectCast throws if an entry is not a SceneDetail, and the catch below ends the
                ' loop.
                Scenedetail = DirectCast(collection.Item(key), SceneDetail)
                builder.Append(DivStart("SceneDetail" & CtrlName(SceneName) & "_" & key & "_div", ""))

                ' The string key is passed to an Integer parameter. A key that is not numeric text
                ' makes the conversion throw, which also ends the loop.
                builder.Append(BuildSliderTabDetail(Getnames(Scenedetail), SceneRow, key, Scenedetail))
                builder.Append(DivEnd())

            Next
        Catch ex As Exception
            utils.Log("BuildSceneDetails: Error " & ex.Message, utils.LogLevel.Normal)
        End Try

        If Rebuilding Then
            divToUpdate.Add("SCDetail" & CtrlName(SceneName) & "_div", builder.ToString)
        End If

        Return builder.ToString
    End Function
    ''' <summary>
    ''' Builds one detail tab inside a scene. Its label comes from Getnames, prefixed by whether the
    ''' detail targets lights or groups. The body is a lights-or-groups choice, a device prompt, or
    ''' the action editor from BuildSceneAction, depending on how far the detail has been set up.
    ''' </summary>
    Private Function BuildSliderTabDetail(ByVal name As String, ByVal SceneRow As DataRow, ByVal key As Integer, ByVal Scenedetail As SceneDetail, Optional ByVal Rebuilding As Boolean = False) As String
        Dim BuildPage As String = ""
        Dim scenename As String = SceneRow("name")
        Dim tab As New clsJQuery.jqSlidingTab("SceneDetail" & CtrlName(scenename) & "_" & key, PageName, False)
        Try
            ''open the tab if we are rebuilding or when scenedetail is empty(newly created)
            If Rebuilding Or Scenedetail.IDSet.Count = 0 Then
                tab.initiallyOpen = True
            Else
                ''default to closed
                tab.initiallyOpen = False
            End If
            ' LightAction is a nullable Boolean. Nothing shows a generic prompt label, True gives
            ' "Lights: " and False gives "Groups: ". For example, True with names "Desk + Lamp"
            ' yields "Lights: Desk + Lamp".
            If IsNothing(Scenedetail.LightAction) Then
                name = "Light or Group: "
            ElseIf Scenedetail.LightAction Then
                name = "Lights: " & name
            Else
                name = "Groups: " & name
            End If
            ' Apostrophes in device names are turned into HTML entities before the name is put
            ' into the tab markup.
            name = name.Replace("'", "&apos;")
            tab.callGetOnOpenClose = False
            tab.id = "SceneDettab" & CtrlName(scenename) & "_" & key
            tab.toolTip = "Click to open this scenedetail"
            tab.tab.name = name
            tab.tab.tabName.Unselected = name
            BuildPage = SpanStart("test2" & scenename & "_" & key, "style='width=50%; '")
            BuildPage &= "Action for " & name

            Dim actionContent As String = ""
            BuildPage &= BuildButton("SceneDetailDelete" & scenename & "_" & key)
            BuildPage &= BuildButton("SceneDetailReset" & scenename & "_" & key)
            BuildPage &= "&nbsp&nbsp&nbsp"
            ''Actions to perform

            If Not Scenedetail.LightAction.HasValue Then
                ''new scensedtail so ask first what these actions should a pply to
                tab.tab.AddContent("<p>" & "Please choose to use this action with groups or lights</p> ")
                ' No target type has been chosen yet, so the header offers only the radio for
                ' picking lights or groups.
                BuildPage &= BuildRadio("SceneDetailRadio" & scenename & "_" & key, ColorMethod.HueSat, "none", Nothing, Nothing)
            Else
                ' Getnames returns "Please select" for an empty IDSet, which gives a label like
                ' "Lights: Please select". Either check sends the user to the device selector
                ' without an action editor.
                If name.Contains("Please select") OrElse Scenedetail.IDSet.Count = 0 Then
                    tab.tab.AddContent("<p>Please select devices</p> ")
                    BuildPage &= DetailSelector(Scenedetail, scenename, key, False)
                Else
                    tab.tab.AddContent(DivStart("SceneAction" & CtrlName(scenename) & "_" & key & "_div", ""))
                    ' Only a detail with a target type and at least one device gets the action
                    ' editor, in a div keyed by scene name and detail key.
                    tab.tab.AddContent(BuildSceneAction(scenename, key, Scenedetail, False))
                    tab.tab.AddContent(DivEnd)
                    BuildPage &= DetailSelector(Scenedetail, scenename, key, False)
                End If
            End If

            BuildPage &= SpanEnd()
            tab.tab.tabName.Selected = BuildPage
            Dim Content As String = tab.Build
            If Rebuilding Then
                divToUpdate.Add("SceneDetail" & CtrlName(scenename) & "_" & key & "_div", Content)
            End If
            Return Content
        Catch ex As Exception
            utils.Log("creativity:" & ex.Message, utils.LogLevel._Error)
            ' On failure this returns an empty string, where the other builders return Nothing.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Joins the current names of the detail's devices with " + ". Two IDs give "A + B", and an
    ''' empty set gives "Please select". Names are looked up by bridge serial and ID on every call,
    ''' so renamed lights or groups show their new names.
    ''' </summary>
    Private Function Getnames(scenedetail As SceneDetail) As String
        Dim names As String = ""
        Dim first As Boolean = False
        '' if scenedetail is new there is no device selected yet
        Try
            If scenedetail.IDSet.Count = 0 Then
                names = "Please select"
            Else
                '' We need to gather the names from the lights and store them in a list(of string)
                '' we need to gather them again each time this tab gets build as names could have been changed
                For Each idkey As HueTools.IDKey In scenedetail.IDSet

                    If Not first Then
                        first = True
                    Else
                        names &= " + "
                    End If
                    ' A LightAction of True reads the lights table. False, or Nothing, which the
                    ' If treats as false, reads the groups table.
                    If scenedetail.LightAction Then
                        names &= LanvalinProperties.MyLightsTable.FindByBridgeSerialID(idkey.BridgeSerial, idkey.ID).Name
                    Else
                        names &= LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(idkey.BridgeSerial, idkey.ID).Name
                    End If
                Next

            End If

        Catch ex As Exception
            ' If any lookup throws, the warning is appended to the names gathered so far instead
            ' of replacing them.
            names &= " Invalid devices selected !!! Please correct?"
        End Try
        Return names
    End Function

#End Region
End Class
