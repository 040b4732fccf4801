' Builds the HTML for the Animations tab: one collapsible sliding tab per animation, plus the
' editing controls for a single scene step and a picker for its lights or groups. The scene-step
' controls are a preset list, a colour-mode radio, brightness, hue/saturation, colour temperature,
' CIE xy, transition time, alert and a colour picker. BuildTabAnimations walks the animation
' dictionary, numbers each entry and calls BuildSliderTabAnimation, which calls
' BuildAnimationSequences unless the animation is running. Values come from the shared
' LanvalinProperties tables and the step's SceneDetail, and BuildSceneAction may overwrite
' detail.ColourMethod. Each builder returns its HTML and, when its rebuilding flag is set, also
' stores it in divToUpdate under the id of the div it replaces.
Imports System.Text
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HSPI_LanvalinHue.HueTools

Partial Public Class Web_creativity
    Inherits clsPageBuilder

    ''' <summary>
    ''' Renders the editor for one scene step, whose control ids are suffixed with SceneName and
    ''' key. Which colour inputs appear depends on what the targeted lamps support, on
    ''' detail.ColourMethod and on whether a preset or an explicit off state is set. Each section
    ''' has its own Try, so a failure in one still lets the later sections, the transition box and
    ''' the closing table tags be written.
    ''' </summary>
    Private Function BuildSceneAction(SceneName As String, key As Integer, detail As SceneDetail, Optional rebuilding As Boolean = False) As String
        Dim stb As New StringBuilder
        Dim prefix As String = "&nbsp&nbsp" 'used for spacing 
        Dim conv As ConvertColor
        Dim RGB As String = "0,0,0"
        Dim powerThereforeState As Boolean = True

        Dim MyLight As HueDataSet.MyLightsTableRow
        Dim MyGroup As HueDataSet.MyGroupsTableRow
        ' These four capability flags are filled only when no preset is chosen. With a preset they
        ' stay False, so the later defaulting step falls to BrightOnly.
        Dim Hue As Boolean = False
        Dim ct As Boolean = False
        Dim xy As Boolean = False
        Dim HueWoxy As Boolean = False

        Try

            'Create Preset dropdown
            Const pattern As String = "PresetList_{0}_{1}"
            Dim ctrlID As String = CtrlName(String.Format(pattern, SceneName, key))
            Dim list As New clsJQuery.jqDropList(ctrlID, Me.PageName, False)
            list.autoPostBack = True   'refresh page
            list.submitForm = False

            list.AddItem("<none>", "none", False)
            ' Presets with an empty name are filtered out, and the rest are sorted by group and
            ' then by name. Each item shows "group - name", uses the name as its value and is
            ' preselected when it equals detail.PresetName.
            Dim MyPresetRows As Data.DataRow() = LanvalinProperties.MyPresetsTable.Select("name <> ''", "presetgroup asc, name asc")

            For Each presetRow As HueDataSet.MyPresetsTableRow In MyPresetRows
                list.AddItem(presetRow.presetgroup & " - " & presetRow.Name, presetRow.Name, presetRow.Name = detail.PresetName)
            Next
            list.id = "o" & ctrlID
            stb.Append("Select a preset to use " & list.Build)
            stb.Append("<br><br> ")

            ' The colour-mode radio and the capability scan run only when no preset is selected.
            If detail.PresetName = "" Then
                If detail.LightAction Then
                    For Each myID As HueTools.IDKey In detail.IDSet
                        MyLight = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(myID.BridgeSerial, myID.ID)
                        ' Once any lamp has hue disabled but xy enabled, Hue is forced False and
                        ' cannot be set again, because the next line requires HueWoxy to be False.
                        ' Example: lamp A (hue on) sets Hue True, then lamp B (hue off, xy on)
                        ' clears it for good. ct and xy are True if any lamp supports them.
                        If MyLight.LampTypesTableRow.HueEnabled = False And MyLight.LampTypesTableRow.xyEnabled = True Then 'if hue is disabled (because repeater is true), just go with xy
                            HueWoxy = True
                            Hue = False
                        End If
                        If MyLight.LampTypesTableRow.HueEnabled = True And HueWoxy = False Then Hue = True
                        If MyLight.LampTypesTableRow.ctEnabled = True Then ct = True
                        If MyLight.LampTypesTableRow.xyEnabled = True Then xy = True
                    Next
                Else
                    ' For groups, every member light of every selected group is checked with the
                    ' same rules, looked up by the group's bridge serial plus the light id.
                    For Each myDevices As HueTools.IDKey In detail.IDSet
                        MyGroup = LanvalinProperties.MyGroupsTable.FindByBridgeSerialID(myDevices.BridgeSerial, myDevices.ID)
                        For Each myDevice As String In MyGroup.Lights
                            MyLight = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(myDevices.BridgeSerial, myDevice)
                            If MyLight.LampTypesTableRow.HueEnabled = False And MyLight.LampTypesTableRow.xyEnabled = True Then 'if hue is disabled (because repeater is true), just go with xy
                                HueWoxy = True
                                Hue = False
                            End If
                            If MyLight.LampTypesTableRow.HueEnabled = True And HueWoxy = False Then Hue = True
                            If MyLight.LampTypesTableRow.ctEnabled = True Then ct = True
                            If MyLight.LampTypesTableRow.xyEnabled = True Then xy = True
                        Next
                    Next
                End If
                ' The radio offers only the modes every capability flag allows. When the step's
                ' state is explicitly off, value 3 is passed as the selection instead of the
                ' stored method. If no lamp reports hue, ct or xy, BrightOnly is first written
                ' into detail.
                If Hue And ct And xy Then
                    stb.Append(BuildRadio("SceneColorModeRadio" & SceneName & "_" & key, IIf(Not IsNothing(detail.StateSet.on) AndAlso Not detail.StateSet.on, 3, detail.ColourMethod), "none", {ColorMethod.CieColorSpace, ColorMethod.HueSat, ColorMethod.Whites}, Nothing))
                ElseIf Hue And xy Then
                    stb.Append(BuildRadio("SceneColorModeRadio" & SceneName & "_" & key, IIf(Not IsNothing(detail.StateSet.on) AndAlso Not detail.StateSet.on, 3, detail.ColourMethod), "none", {ColorMethod.CieColorSpace, ColorMethod.HueSat}, Nothing))
                ElseIf xy Then
                    stb.Append(BuildRadio("SceneColorModeRadio" & SceneName & "_" & key, IIf(Not IsNothing(detail.StateSet.on) AndAlso Not detail.StateSet.on, 3, detail.ColourMethod), "none", {ColorMethod.CieColorSpace}, Nothing))
                ElseIf ct Then
                    stb.Append(BuildRadio("SceneColorModeRadio" & SceneName & "_" & key, IIf(Not IsNothing(detail.StateSet.on) AndAlso Not detail.StateSet.on, 3, detail.ColourMethod), "none", {ColorMethod.Whites}, Nothing))
                Else
                    detail.ColourMethod = ColorMethod.BrightOnly
                    stb.Append(BuildRadio("SceneColorModeRadio" & SceneName & "_" & key, IIf(Not IsNothing(detail.StateSet.on) AndAlso Not detail.StateSet.on, 3, detail.ColourMethod), "none", {ColorMethod.BrightOnly}, Nothing))
                End If
                stb.Append("<br>")
            End If

        Catch ex As Exception
            ' Only this first section logs at Error level; the later sections log only when
            ' verbose tracing is on.
            utils.Log("creativity: BuildSceneAction 1:" & ex.Message, utils.LogLevel._Error)
        End Try
        ' on is nullable: Nothing counts as powered on, and only an explicit False hides the
        ' brightness and colour inputs.
        If IsNothing(detail.StateSet.on) Then
        Else
            If detail.StateSet.on = False Then
                powerThereforeState = False
            End If
        End If
        'if off, only show power and transition
        If powerThereforeState Then


            Try


                ' When no hue, sat, xy or bri is stored, a default colour method is chosen from
                ' the lamp capabilities. For Hue+ct+xy and Hue+xy the existing method is kept.
                If detail.StateSet.hue Is Nothing AndAlso detail.StateSet.sat Is Nothing AndAlso detail.StateSet.xy Is Nothing AndAlso detail.StateSet.bri Is Nothing Then
                    If Hue And ct And xy Then
                    ElseIf Hue And xy Then
                    ElseIf xy Then
                        detail.ColourMethod = ColorMethod.CieColorSpace
                    ElseIf ct Then
                        detail.ColourMethod = ColorMethod.Whites
                    Else
                        detail.ColourMethod = ColorMethod.BrightOnly
                    End If
                End If

                stb.Append("<table><tr><td class='tablecellfirst'>Brightness: ")
                ' An empty box is shown when bri is missing rather than a number.
                stb.Append(BuildTextbox("DetailBri" & SceneName & "_" & key, IIf(detail.StateSet.bri Is Nothing, "", detail.StateSet.bri), 2, "Enter a value between 0 and 254"))

                ' This cell break is written only without a preset, so the colour inputs that
                ' follow share the second cell.
                If detail.PresetName = "" Then stb.Append("</td><td class='tablecellfirst'>")


                ' Hue/saturation inputs: raw hue 0–65535 plus an equivalent degree box computed by
                ' ConvertColor.Hue2Deg. The degree box shows 0° when hue is missing.
                If detail.ColourMethod = ColorMethod.HueSat And detail.PresetName = "" Then
                    stb.Append(prefix & "Hue: " & BuildTextbox("DetailHue" & SceneName & "_" & key, If(detail.StateSet.hue, ""), 5, "Enter a value between 0 and 65535"))
                    Dim Hued As Integer = 0
                    If Not IsNothing(detail.StateSet.hue) Then Hued = ConvertColor.Hue2Deg(detail.StateSet.hue)
                    stb.Append(" or Deg:" & BuildTextbox("Deg" & SceneName & "_" & key, Hued & "°", 3, "Enter a Hue degree value between 0° and 360° "))
                    stb.Append(prefix & "Saturation: " & BuildTextbox("DetailSat" & SceneName & "_" & key, If(detail.StateSet.sat, ""), 2, "Enter a value between 0 and 254"))
                    ' An RGB value is computed from hue, sat and bri only when all three are
                    ' present; otherwise it stays "0,0,0". In this mode the RGB box itself is
                    ' written later, beside the colour picker.
                    If detail.StateSet.bri Is Nothing OrElse detail.StateSet.hue Is Nothing Or detail.StateSet.sat Is Nothing Then
                        RGB = "0,0,0"
                    Else
                        conv = New ConvertColor(detail.StateSet.hue, detail.StateSet.sat, detail.StateSet.bri, False, "C") 'based on hsb
                        RGB = conv.RGB
                    End If
                End If

            Catch ex As Exception
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("creativity: BuildSceneAction 2:" & ex.Message, utils.LogLevel.Verbose)
            End Try
            Try

                ' Colour-temperature inputs: the mired ct value plus a Kelvin box filled by
                ' converting ct through ConvertColor. The Kelvin box is left blank when ct is
                ' missing.
                If detail.ColourMethod = ColorMethod.Whites And detail.PresetName = "" Then
                    stb.Append("Color Temperature: " & BuildTextbox("Detailct" & SceneName & "_" & key, If(detail.StateSet.ct, ""), 2, "Enter a value between 152 and 501"))
                    Dim tempk As String = ""
                    If Not detail.StateSet.ct Is Nothing Then
                        conv = New ConvertColor
                        conv.CT = detail.StateSet.ct
                        tempk = conv.Kelvin
                    End If
                    stb.Append(" or Kelvin: " & BuildTextbox("Kelvin" & SceneName & "_" & key, tempk, 5, "enter a value in Kelvin between 2000K and 6500K "))
                End If

            Catch ex As Exception
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("creativity: BuildSceneAction 3:" & ex.Message, utils.LogLevel.Verbose)
            End Try

            Try

                ' CIE inputs: the x and y boxes are filled only when xy holds exactly two values;
                ' a missing or differently sized xy gives empty boxes.
                If detail.ColourMethod = ColorMethod.CieColorSpace And detail.PresetName = "" Then
                    stb.Append("xy: x: ")
                    If IsNothing(detail.StateSet.xy) Then
                        stb.Append(BuildTextbox("Detailx" & SceneName & "_" & key, "", 5, "Enter a value between 0 and 1") & prefix)
                        stb.Append("y: " & BuildTextbox("Detaily" & SceneName & "_" & key, "", 5, "Enter a value between 0 and 1"))
                    ElseIf detail.StateSet.xy.Count = 2 Then
                        stb.Append(BuildTextbox("Detailx" & SceneName & "_" & key, detail.StateSet.xy(0), 5, "Enter a value between 0 and 1") & prefix)
                        stb.Append("y: " & BuildTextbox("Detaily" & SceneName & "_" & key, detail.StateSet.xy(1), 5, "Enter a value between 0 and 1"))
                    Else
                        stb.Append(BuildTextbox("Detailx" & SceneName & "_" & key, "", 5, "Enter a value between 0 and 1") & prefix)
                        stb.Append("y: " & BuildTextbox("Detaily" & SceneName & "_" & key, "", 5, "Enter a value between 0 and 1"))
                    End If
                    If Not IsNothing(detail.StateSet.xy) Then
                        If detail.StateSet.xy.Count = 2 Then
                            ' RGB is derived only when both coordinates are positive and bri is
                            ' present. Otherwise the RGB box below shows "0,0,0".
                            If detail.StateSet.xy(0) > 0 And detail.StateSet.xy(1) > 0 Then
                                If detail.StateSet.bri Is Nothing Then
                                    RGB = "0,0,0"
                                Else ' based on xyb/bri 
                                    conv = New ConvertColor(detail.StateSet.xy(0), detail.StateSet.xy(1), If(detail.StateSet.bri, 254))
                                    RGB = conv.RGB
                                End If
                            End If
                        End If
                    End If
                    stb.Append(" or RGB:" & BuildTextbox("RGB" & SceneName & "_" & key, RGB, 15, "Enter a RGB value (R,G,B)"))
                End If
            Catch ex As Exception
                If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("creativity: BuildSceneAction 4:" & ex.Message, utils.LogLevel.Verbose)
            End Try

        End If
        ' Transition time is rendered even when the state is off, matching the earlier "only show
        ' power and transition" rule.
        stb.Append("</td><td class='tablecellfirst'>")

        'For all color ct and on
        stb.Append("Transition time: ")
        stb.Append(BuildTextbox("Detailtt" & SceneName & "_" & key, If(detail.StateSet.transitiontime, ""), 3, "Enter a numeric value (1/10th of a second"))

        stb.Append("</td></tr><tr><td class='tablecelllast' colspan='2' >")

        ' The colour picker's initial colour comes from the stored values through
        ' ConvertColor.HexColor, with black (#000000) when they are missing. For CIE mode a
        ' missing bri is treated as 254. Whites and BrightOnly get no picker.
        If detail.PresetName = "" Then
            Select Case detail.ColourMethod
                Case ColorMethod.CieColorSpace
                    If Not detail.StateSet.xy Is Nothing Then
                        conv = New ConvertColor(detail.StateSet.xy(0), detail.StateSet.xy(1), If(detail.StateSet.bri, 254))
                        stb.Append(BuildColorPicker("Detailcp" & SceneName & "_" & key, 6, conv.HexColor))
                    Else
                        stb.Append(BuildColorPicker("Detailcp" & SceneName & "_" & key, 6, "#000000"))
                    End If
                Case ColorMethod.HueSat
                    If Not detail.StateSet.hue Is Nothing AndAlso Not detail.StateSet.sat Is Nothing AndAlso Not detail.StateSet.bri Is Nothing Then
                        conv = New ConvertColor(detail.StateSet.hue, detail.StateSet.sat, detail.StateSet.bri, False, "C") 'based on hsb
                        stb.Append(" or RGB:" & BuildTextbox("RGB" & SceneName & "_" & key, RGB, 15, "Enter a RGB value (R,G,B)"))
                        stb.Append(BuildColorPicker("Detailcp" & SceneName & "_" & key, 6, conv.HexColor))
                    Else
                        stb.Append(BuildColorPicker("Detailcp" & SceneName & "_" & key, 6, "#000000"))
                    End If
            End Select
        End If

        stb.Append("</td><td class='tablecelllast' colspan='2' >")
        stb.Append(BuildRadio("DetailAlert" & SceneName & "_" & key, ColorMethod.HueSat, detail.StateSet.alert, Nothing, Nothing))
        stb.Append("</td></tr>")

        stb.Append("</table>")
        ' When rebuilding, the same HTML is also queued for the div
        ' SceneAction{CtrlName(SceneName)}_{key}_div so only that part of the page is replaced.
        If rebuilding Then
            divToUpdate.Add("SceneAction" & CtrlName(SceneName) & "_" & key & "_div", stb.ToString)
        End If

        Return stb.ToString
    End Function


    ''' <summary>
    ''' Builds a multi-select dialog listing every light or every group from the shared tables,
    ''' depending on detail.LightAction. If LightAction is Nothing, no items, caption or label are
    ''' added. Item values have the form BridgeSerial_ID.
    ''' </summary>
    Private Function DetailSelector(detail As SceneDetail, SceneName As String, key As String, rebuilding As Boolean) As String

        Dim sel As New clsJQuery.jqSelector("DetSel" & CtrlName(SceneName) & "_" & key, Me.PageName, True)
        Dim ids As IDKey
        If IsNothing(detail.LightAction) Then
        ElseIf detail.LightAction Then 'is light, not group 
            Dim MyLight As HueDataSet.MyLightsTableRow
            For Each MyLight In LanvalinProperties.MyLightsTable.Rows
                ' An item is preselected when detail.IDSet contains the IDKey rebuilt from the
                ' row, so matching depends on GetIDKey producing keys equal to those stored in
                ' IDSet.
                ids = GetIDKey(MyLight) 'recreate from lightrow 
                sel.AddItem(MyLight.Name, MyLight.BridgeSerial & "_" & MyLight.ID, detail.IDSet.Contains(ids)) 'check if contained in defined Selection
            Next
            sel.dialogCaption = "Select Lights"
            sel.label = "Choose Lights"
        Else 'is a group
            Dim MyGroup As HueDataSet.MyGroupsTableRow
            For Each MyGroup In LanvalinProperties.MyGroupsTable.Rows
                ids = GetIDKey(MyGroup) 'recreate from grouprow
                ' Apostrophes are removed from group names before display; light names are added
                ' unchanged.
                sel.AddItem(MyGroup.Name.Replace("'", ""), MyGroup.BridgeSerial & "_" & MyGroup.ID, detail.IDSet.Contains(ids))
            Next
            sel.dialogCaption = "Select groups"
            sel.label = "Choose Groups"
        End If
        sel.AddStyle("'position: absolute; left: 50%'")
        sel.submitForm = False
        sel.IncludeValues = True
        sel.allowAddingMoreSelections = False
        sel.id = "DetSel" & CtrlName(SceneName) & "_" & key

        Return sel.Build

    End Function


    ''' <summary>
    ''' Numbers animations from 1 in the dictionary's key order and wraps each in div
    ''' Animation{n}_div. The same number is used in the control ids of that animation's tab, so the
    ''' order of Animations.Keys decides which id belongs to which animation. Children are built
    ''' with rebuilding False, so only the whole TabAnimation_div is queued here.
    ''' </summary>
    Public Function BuildTabAnimations(Optional Rebuilding As Boolean = False) As String
        Dim AnimationID As Integer = 0
        Dim stb As New StringBuilder()

        stb.Append("<p> " & BuildButton("AnimationAdd") & "&nbsp&nbsp&nbsp Add new Animation </p>")
        For Each aName As String In LanvalinProperties.Animations.Keys
            AnimationID += 1
            stb.Append(clsPageBuilder.DivStart("Animation" & AnimationID & "_div", ""))
            stb.Append(BuildSliderTabAnimation(aName, AnimationID, False))
            stb.Append(clsPageBuilder.DivEnd)
        Next

        If Rebuilding Then divToUpdate.Add("TabAnimation_div", stb.ToString)
        Return stb.ToString()
    End Function

    ''' <summary>
    ''' Builds the sliding tab for one animation. When the animation is running, the body is a
    ''' notice and the header shows the plain name. Otherwise the body holds the sequence editor and
    ''' the header holds a rename box, a delete button and, for non-Stretch animations only, a test
    ''' button. Any exception returns Nothing, and it is logged only under verbose tracing.
    ''' </summary>
    Public Function BuildSliderTabAnimation(name As String, AnimationID As Integer, Optional Rebuilding As Boolean = False) As String
        Dim tname As String = ""
        Dim tab As New clsJQuery.jqSlidingTab("Animation" & AnimationID, PageName, False)
        Try
            Dim s As String = LanvalinProperties.Animations.Keys(AnimationID)
            Dim HasNewSequence As Boolean = False
            ' A step whose SceneName is empty counts as a new, unfinished step.
            For Each key As Integer In LanvalinProperties.Animations(name).Sequence.Keys
                If LanvalinProperties.Animations(name).Sequence(key).SceneName = "" Then HasNewSequence = True
            Next
            ' The tab starts closed only when not rebuilding, no step is unfinished and the
            ' animation is Approved. Any of those failing opens it.
            If Not Rebuilding AndAlso Not HasNewSequence AndAlso LanvalinProperties.Animations(name).Approved Then
                tab.initiallyOpen = False
            Else
                tab.initiallyOpen = True
            End If
            tab.name = "Animation" & AnimationID
            tab.callGetOnOpenClose = False
            If LanvalinProperties.Animations(name).Running Then
                tab.tab.AddContent("Animation " & name & " is currently running. It cannot be edited. <br>Cancel it on bridge device or refresh page after it ends <br>")
            Else
                tab.tab.AddContent(BuildAnimationSequences(name, AnimationID, Rebuilding))
            End If
            tab.id = "o" & tab.name
            tab.toolTip = "Click to open this animation"
            tab.tab.name = name
            tab.tab.tabName.Unselected = name

            If LanvalinProperties.Animations(name).Running Then
                ' The header's span id atest{n} is used in both branches, so the same element is
                ' produced whether or not the animation is running.
                tname = SpanStart("atest" & AnimationID, "style='width=50%;'") & name & SpanEnd()
            Else
                tname = SpanStart("atest" & AnimationID, "style='width=50%;'")
                tname &= BuildTextbox("Animationname" & AnimationID, name, 20, "")
                tname &= BuildButton("AnimationDelete" & AnimationID)
                If Not LanvalinProperties.Animations(name).Stretch Then
                    tname &= BuildButton("AnimationTest" & AnimationID)
                End If
                tname &= SpanEnd()
            End If

            tab.tab.tabName.Selected = tname
            Dim ret = tab.Build()
            ' When rebuilding, the finished tab replaces the contents of Animation{n}_div, the
            ' wrapper written by BuildTabAnimations.
            If Rebuilding Then
                divToUpdate.Add("Animation" & AnimationID & "_div", ret)

            End If
            Return ret
        Catch ex As Exception
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("creativity:" & utils.GetExceptionInfo(ex), utils.LogLevel.Verbose)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Wraps the animation options in div AnimationOptions{n}_div and builds them with rebuilding
    ''' False. When rebuilding, the result is queued under AnimationSequences{n}_div instead.
    ''' </summary>
    Public Function BuildAnimationSequences(name As String, AnimationID As Integer, Optional Rebuilding As Boolean = False) As String
        Dim stb As New StringBuilder()

        stb.Append(clsPageBuilder.DivStart("AnimationOptions" & AnimationID & "_div", ""))
        stb.Append(BuildSliderAnimationOptions(name, AnimationID, False))
        stb.Append(clsPageBuilder.DivEnd)


        If Rebuilding Then
            divToUpdate.Add("AnimationSequences" & AnimationID & "_div", stb.ToString)
        End If

        Return stb.ToString()

    End Function

End Class
