' Builds the HTML controls for the creativity page: the option tab, steps and loops of an
' animation, plus the text boxes, buttons, radio groups, drop lists and spinners used elsewhere on
' the page. BuildSliderAnimationOptions reads one animation from LanvalinProperties.Animations and
' calls BuildAnimationSequence once per step. The generic builders turn each control name into a
' control id with HueTools.CtrlName, prefix the HTML id with "o", and choose styles, icons and
' values by matching parts of that name. Rebuilt option tabs and posted messages go into the
' inherited divToUpdate collection, so the page can replace just those divs.
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Text

Partial Public Class Web_creativity
    Inherits clsPageBuilder

    ''' <summary>
    ''' Returns the full markup for one animation: an options tab, the animation's own HTML, then
    ''' one div per step. With Rebuilding set, the tab opens expanded and the result is also queued
    ''' for a partial page update.
    ''' </summary>
    Private Function BuildSliderAnimationOptions(ByVal name As String, ByVal AnimationID As Integer, Optional Rebuilding As Boolean = False) As String
        Dim stb As New Text.StringBuilder()
        Dim optionsstring As New Text.StringBuilder()
        ' Every control name carries AnimationID, so several animations on one page get distinct
        ' controls.
        Dim jqAnimationOptions As New clsJQuery.jqSlidingTab("AnimationOptions" & AnimationID, Me.PageName, False)
        Dim jqAnimationStretch As New clsJQuery.jqCheckBox("AnimationStretch" & AnimationID, "Stretch time of this animation untill set endtime", Me.PageName, True, False)
        Dim jqAnimationReturn As New clsJQuery.jqCheckBox("AnimationReturn" & AnimationID, "Return to original settings after animation ends", Me.PageName, True, False)
        Dim jqAnimationCancel As New clsJQuery.jqCheckBox("AnimationCancel" & AnimationID, "Continue after other HUE command", Me.PageName, True, False)

        Try
            If Rebuilding Then
                jqAnimationOptions.initiallyOpen = True
            Else
                jqAnimationOptions.initiallyOpen = False
            End If

            jqAnimationOptions.name = "AnimationOptions" & AnimationID
            jqAnimationOptions.callGetOnOpenClose = False
            jqAnimationOptions.id = "o" + jqAnimationOptions.name
            jqAnimationStretch.id = "o" + jqAnimationStretch.name
            ' The three check boxes show the animation's current Stretch,
            ' ReturnToOldSettingAfterRun and ContinueAtOtherCommand flags.
            jqAnimationStretch.checked = LanvalinProperties.Animations(name).Stretch
            optionsstring.Append(jqAnimationStretch.Build())
            optionsstring.Append("<br>")

            jqAnimationReturn.id = "o" + jqAnimationReturn.name
            jqAnimationReturn.checked = LanvalinProperties.Animations(name).ReturnToOldSettingAfterRun
            optionsstring.Append(jqAnimationReturn.Build())
            optionsstring.Append("<br>")

            jqAnimationCancel.id = "o" + jqAnimationCancel.name
            jqAnimationCancel.checked = LanvalinProperties.Animations(name).ContinueAtOtherCommand
            optionsstring.Append(jqAnimationCancel.Build())

            ' The check boxes are collected in optionsstring first because the sliding tab takes
            ' its content as one string.
            jqAnimationOptions.tab.AddContent(optionsstring.ToString)
            jqAnimationOptions.id = "o" + jqAnimationOptions.name
            jqAnimationOptions.toolTip = "Click to check options for this animation"
            jqAnimationOptions.tab.name = "Options"
            jqAnimationOptions.tab.tabName.Unselected = "Options"

            stb.Append(jqAnimationOptions.Build())
            stb.Append("<br>")

            stb.Append(LanvalinProperties.Animations(name).ShowHTMLAnimation() & "<br><br>")

            ' Each step is wrapped in a div whose id is built from AnimationID and the step key,
            ' so a single step can be addressed on its own.
            For Each seq As String In LanvalinProperties.Animations(name).Sequence.Keys
                stb.Append(clsPageBuilder.DivStart("AnimationSequence" & AnimationID & "_" & seq & "_div", ""))
                stb.Append(BuildAnimationSequence(name, AnimationID, seq, LanvalinProperties.Animations(name).Sequence(seq)))
                stb.Append(clsPageBuilder.DivEnd)
            Next
            ' The markup is queued under the tab name plus "_div", for example
            ' "AnimationOptions4_div" when AnimationID is 4.
            If Rebuilding Then
                divToUpdate.Add(jqAnimationOptions.name & "_div", stb.ToString)
            End If
            Return stb.ToString
        Catch ex As Exception
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("creativity:" & ex.Message, utils.LogLevel.Verbose)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Draws one step as a seven-column table: step label, scene, transition, wait or stretch, loop
    ''' cell, add button and delete button. A step where loops end takes one extra row per loop. The
    ''' Add button appears only on the last step, and only if that step's final loop is not
    ''' infinite.
    ''' </summary>
    Private Function BuildAnimationSequence(ByVal name As String, ByVal AnimationID As Integer, ByVal key As Integer, ByVal SequenceItem As SequenceItem, Optional Rebuilding As Boolean = False) As String
        Dim StopAdding As Boolean = False
        Dim sStepName As String = "&nbsp"
        Dim stb As New Text.StringBuilder
        ' The drop list name ends in AnimationID and the step key, so each step's scene list posts
        ' back under its own name.
        Dim jqScenes As New clsJQuery.jqDropList("SceneAnimation" & AnimationID & "_" & key, Me.PageName, False)
        Dim possLoops As List(Of Integer)

        ' The seven col widths set here match the seven cells written on each row, and later rows
        ' pad the first four columns with one colspan of 4.
        stb.Append("<table style='border: 0; cellpadding: 0; cellspacing: 0; width:1000; table-layout: fixed;'>")
        stb.Append("<col height='40px' width='50px'/><col height='40px' width='200'/><col height='40px' width='150px'/><col height='40px' width='140px'/><col height='40px' width='380px'/><col height='40px' width='25px'/><col height='40px' width='25px'/>")
        stb.Append("<tr><td>")
        stb.Append("<strong>" & "step " & key & "</strong>")
        stb.Append("</td><td>")
        Try
            jqScenes.autoPostBack = True
            ' The first entry has an empty value and stays unselected, so the scene actually
            ' chosen is marked by the loop below.
            jqScenes.AddItem("--Select Scene--", "", False)
            jqScenes.id = "SceneAnimation" & AnimationID & "_" & key
            jqScenes.width = 5
            For Each MyRow As HueDataSet.MyScenesTableRow In LanvalinProperties.MyScenesTable.Rows
                Dim ScenesName = MyRow.Name
                jqScenes.AddItem(ScenesName, ScenesName, SequenceItem.SceneName = ScenesName)
            Next
            stb.Append("Scene:&nbsp")
            stb.Append(jqScenes.Build)
            stb.Append("</td><td>")
            stb.Append("Transition:&nbsp")
            ' Transition and wait values are read from the animation's Sequence by key, not from
            ' the SequenceItem argument.
            stb.Append(BuildTextbox("AnimationTrans" & AnimationID & "_" & key, LanvalinProperties.Animations(name).Sequence(key).TransitionTime, 5, "Enter a transition time"))
            stb.Append("</td><td>")
            ' With Stretch on, the same AnimationWait box is labelled as a stretch multiplier
            ' instead of a wait time, so the stored Waittime takes on a different meaning.
            If LanvalinProperties.Animations(name).Stretch Then
                stb.Append("Stretch *&nbsp")
                stb.Append(BuildTextbox("AnimationWait" & AnimationID & "_" & key, LanvalinProperties.Animations(name).Sequence(key).Waittime, 5, "Enter a stretch multiplier"))
            Else
                stb.Append("Wait:&nbsp")
                stb.Append(BuildTextbox("AnimationWait" & AnimationID & "_" & key, LanvalinProperties.Animations(name).Sequence(key).Waittime, 5, "Enter a wait time"))
            End If
            stb.Append("</td><td>")
            ' Loop start candidates found with 0 as the previous loop decide whether this step
            ' gets any loop row at all.
            possLoops = New List(Of Integer)(LanvalinProperties.Animations(name).PossibleLoopstarts(key, 0))
            If possLoops.Count > 0 Then
                Dim prev = 0 'e.g is start of loop / endoflooop in previous round?

                Dim x As Integer = LanvalinProperties.Animations(name).IsEndofLoop(key, prev) 'index number of the endofloop
                Dim max As Integer = possLoops.Count

                ' The Add button is written on the first row, so the Infinite state of the last
                ' loop ending at this step is looked up before any row is drawn.
                Dim lastLoop As Integer = x
                For i As Integer = 2 To max
                    If lastLoop = 0 OrElse LanvalinProperties.Animations(name).IsEndofLoop(key, lastLoop) = 0 Then Exit For
                    lastLoop = LanvalinProperties.Animations(name).IsEndofLoop(key, lastLoop)
                Next
                ' StopAdding is only set for the last step, and only when lastLoop ends the chain.
                ' For example, if loop 5 ends at step 3 of 3 and IsEndofLoop(3, 5) is 0, an
                ' infinite loop 5 hides the Add button.
                If key = LanvalinProperties.Animations(name).Sequence.Count And lastLoop > 0 AndAlso LanvalinProperties.Animations(name).IsEndofLoop(key, lastLoop) = 0 Then
                    StopAdding = LanvalinProperties.Animations(name).AnimationLoop(lastLoop).Infinite
                End If

                ' Each pass draws one loop row for loop x. prev holds the loop drawn just before
                ' it, and IsEndofLoop(key, prev) moves on to the next loop that ends at this step.
                For c = 1 To max 'c is a kind of loop counter
                    ' Later rows leave the step, scene, transition and wait columns empty, so the
                    ' loop controls line up under the first row's loop cell.
                    If c > 1 Then stb.Append("</td></tr><tr><td colspan='4'></td><td>")
                    ' The name ends in the loop index, so a row with no loop yet gets a name
                    ' ending in "_0".
                    Dim jqloop = New clsJQuery.jqDropList("AnimationLoops" & AnimationID & "_" & key & "_" & x, Me.PageName, False)
                    jqloop.autoPostBack = True
                    jqloop.AddItem("no loop", "", False)
                    jqloop.id = "o" + jqloop.name
                    ' The candidates for this row depend on prev, the loop drawn before it. When
                    ' none remain, the loop ends and no empty row is drawn.
                    Dim possLoops2 = New List(Of Integer)(LanvalinProperties.Animations(name).PossibleLoopstarts(key, prev))
                    If possLoops2.Count = 0 Then Exit For
                    For Each possLoop In possLoops2
                        ' A start step is preselected only when a real loop x exists. The x = 0
                        ' row offers the same choices with "no loop" selected, which lets the user
                        ' add a new loop.
                        If Not x = 0 Then
                            jqloop.AddItem("step-" & possLoop, possLoop, LanvalinProperties.Animations(name).AnimationLoop(x).StartSequenceItem = possLoop)
                        Else
                            jqloop.AddItem("step-" & possLoop, possLoop, False)
                        End If
                    Next
                    stb.Append("Loop from:&nbsp")
                    stb.Append(jqloop.Build)
                    ' A defined loop gets a loop count box. Only the last loop ending at the final
                    ' step also gets an Infinite check box, and its state is copied into
                    ' StopAdding.
                    If x > 0 Then
                        stb.Append("<br>Number loops:&nbsp")
                        stb.Append(BuildTextbox("AnimationLoopnum" & AnimationID & "_" & key & "_" & x, LanvalinProperties.Animations(name).AnimationLoop(x).NumberOfLoops, 3, "Enter a number"))

                        If key = LanvalinProperties.Animations(name).Sequence.Count And LanvalinProperties.Animations(name).IsEndofLoop(key, x) = 0 Then
                            Dim jOption = New clsJQuery.jqCheckBox("AnimationInfinite" & AnimationID & "_" & key & "_" & x, "Infinite loop", Me.PageName, True, False)
                            jOption.id = "o" + jOption.name
                            StopAdding = LanvalinProperties.Animations(name).AnimationLoop(x).Infinite
                            jOption.checked = StopAdding
                            stb.Append(" OR " & jOption.Build())
                        End If
                    Else
                        ' When the first row has no loop, the add and delete cells must still be
                        ' written here, because Exit For skips the code at the end of the loop
                        ' body.
                        If c = 1 Then
                            stb.Append("</td><td>")
                            If key = LanvalinProperties.Animations(name).Sequence.Count And Not StopAdding Then stb.Append(BuildButton("AnimationSequenceAdd" & AnimationID))
                            stb.Append("</td><td>")
                            stb.Append(BuildButton("AnimationSequenceDelete" & AnimationID & "_" & key))
                        End If
                        Exit For
                    End If
                    ' prev must be updated before x changes, because the next row's candidates and
                    ' its loop index both come from the loop just drawn.
                    prev = x
                    x = LanvalinProperties.Animations(name).IsEndofLoop(key, prev)
                    ' Only the first row carries the add and delete buttons. Later rows get empty
                    ' cells so the table keeps seven columns.
                    If c = 1 Then
                        stb.Append("</td><td>")
                        If key = LanvalinProperties.Animations(name).Sequence.Count And Not StopAdding Then stb.Append(BuildButton("AnimationSequenceAdd" & AnimationID))
                        stb.Append("</td><td>")
                        stb.Append(BuildButton("AnimationSequenceDelete" & AnimationID & "_" & key))
                    Else
                        stb.Append("</td><td>")
                        stb.Append("</td><td>")
                    End If
                Next
            Else
                stb.Append("</td><td>")
                If key = LanvalinProperties.Animations(name).Sequence.Count And Not StopAdding Then stb.Append(BuildButton("AnimationSequenceAdd" & AnimationID))
                stb.Append("</td><td>")
                stb.Append(BuildButton("AnimationSequenceDelete" & AnimationID & "_" & key))
            End If
            stb.Append("</td></tr>")
            stb.Append("</table>")
        Catch ex As Exception
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("creativity: " & ex.Message, utils.LogLevel.Verbose)
        End Try
        Return stb.ToString
    End Function
    ''' <summary>
    ''' Builds a text box whose name and id come from HueTools.CtrlName, with the id prefixed "o".
    ''' Names starting with NwGroup or PRGrp get a dialog caption and absolute positioning, and
    ''' NwGroup names also get the default text "New group".
    ''' </summary>
    Public Function BuildTextbox(ByVal Name As String, Optional ByVal Value As String = "", Optional ByVal Size As Integer = 20, Optional ByVal tooltip As String = "") As String
        Dim jqTextBox1 As New clsJQuery.jqTextBox(HueTools.CtrlName(Name), "text", Value, Me.PageName, Size, False)
        jqTextBox1.id = "o" & HueTools.CtrlName(Name)
        jqTextBox1.toolTip = tooltip
        If Name.StartsWith("NwGroup") Or Name.StartsWith("PRGrp") Then
            jqTextBox1.dialogCaption = "Enter new group's name: "
            If Name.StartsWith("NwGroup") Then jqTextBox1.defaultText = "New group"
            jqTextBox1.AddStyle(" display:inline-block; position: absolute; left: 40%; top: 0%; ")
        End If
        Return jqTextBox1.Build
    End Function
    ''' <summary>
    ''' Builds a color picker that does not submit the form. The id follows the same "o" prefix rule
    ''' as the other controls.
    ''' </summary>
    Public Function BuildColorPicker(ByVal Name As String, ByVal size As Integer, ByVal color As String) As String
        Dim jq As New clsJQuery.jqColorPicker(HueTools.CtrlName(Name), Me.PageName, size, color)
        jq.id = "o" & HueTools.CtrlName(Name)
        jq.toolTip = "Select a color"
        jq.submitForm = False
        Return jq.Build
    End Function
    ''' <summary>
    ''' Picks icon, tooltip and position from substrings of Name. The checks are separate Ifs, so a
    ''' name matching several patterns takes the image and tooltip of the last match, while every
    ''' matched AddStyle call is applied.
    ''' </summary>
    Public Function BuildButton(ByVal Name As String) As String
        Dim ButtonLabel = "Submit"
        Dim jq As New clsJQuery.jqButton(HueTools.CtrlName(Name), "", Me.PageName, True)
        jq.submitForm = False
        jq.width = 20
        jq.height = 20
        jq.id = "o" & HueTools.CtrlName(Name)
        jq.label = ButtonLabel
        ' "AnimationSequenceAdd" matches no absolute style, so the step table's Add button stays
        ' inline in its own cell.
        If Name.Contains("Add") Then
            jq.imagePathNormal = "images/HomeSeer/ui/Add.png"
            jq.imagePathPressed = "images/HomeSeer/ui/Add.png"
            If Name.StartsWith("SceneAdd") Or Name.StartsWith("AnimationAdd") Then
                jq.AddStyle(" vertical-align: middle; float: left; ")
                jq.toolTip = "Add Scene"
            ElseIf Name.StartsWith("AnimationSequenceAdd") Then
                jq.toolTip = "Add new sequence"
            ElseIf Name.StartsWith("GrpSceneAdd") Then
                jq.AddStyle(" display:inline-block; position: absolute; left: 88%; top: 0%; ")
                jq.toolTip = "Add Scene in this group"
            Else
                jq.AddStyle(" display:inline-block; position: absolute; left: 88%; top: 0%; ")
                jq.toolTip = "Add new light/group detail"
            End If
        End If
        ' "AnimationSequenceDelete" buttons also stay inline, while other delete buttons are
        ' placed at 91% of their container.
        If Name.Contains("Delete") Then
            jq.imagePathNormal = "images/HomeSeer/ui/Delete.png"
            jq.imagePathPressed = "images/HomeSeer/ui/Delete.png"
            If Name.StartsWith("AnimationSequenceDelete") Then
                jq.toolTip = "Delete this Step"
            Else
                jq.AddStyle(" display:inline-block; position: absolute; left: 91%; top: 0%; ")
                jq.toolTip = "Delete this scene"
            End If
        End If
        If Name.Contains("Copy") Then
            jq.imagePathNormal = "images/HomeSeer/ui/duplicate.png"
            jq.imagePathPressed = "images/HomeSeer/ui/duplicate.png"
            If Name.StartsWith("Preset") Then
                jq.AddStyle(" display:inline-block; position: absolute; left: 94%; top: 0%; ")
                jq.toolTip = "Copy this Preset"
            Else
                jq.AddStyle(" display:inline-block; position: absolute; left: 94%; top: 0%; ")
                jq.toolTip = "Copy this scene"
            End If
        End If
        If Name.Contains("Test") Then
            jq.imagePathNormal = "images/HomeSeer/ui/run-event.png"
            jq.imagePathPressed = "images/HomeSeer/ui/run-event.png"
            If Name.Contains("Preset") Then
                jq.AddStyle(" display:inline-block; position: absolute; left: 88%; top: 0%; ")
            Else
                jq.AddStyle(" display:inline-block; position: absolute; left: 85%; top: 0%; ")
            End If
            jq.toolTip = "Test this scene"
        End If
        ' The demo button is sized to its label: "Create demo set" has 15 characters, which gives
        ' a width of 150.
        If Name.Contains("Demobtn") Then
            jq.toolTip = "(Re)Create the demo scenes and animations"
            jq.label = "Create demo set"
            jq.width = jq.label.Length * 10
        End If
        ' Both snapshot branches use the same icon and differ only in tooltip.
        If Name.StartsWith("GrpPRSnapshot") Then
            jq.imagePathNormal = "images/LanvalinHue/snapshot.png"
            jq.imagePathPressed = "images/LanvalinHue/snapshot.png"
            jq.toolTip = "Take snapshot of selected And create preset"
            If Name.Contains("Grp") Then
                jq.AddStyle(" display: inline-block; position: absolute; left: 91%; top: 0%; ")
            Else
                jq.AddStyle(" vertical-align: middle; float: right; ")
            End If
        End If
        If Name.StartsWith("GrpSnapshot") Then
            jq.imagePathNormal = "images/LanvalinHue/snapshot.png"
            jq.imagePathPressed = "images/LanvalinHue/snapshot.png"
            jq.toolTip = "Take snapshot of lights and create scene"
            If Name.Contains("Grp") Then
                jq.AddStyle(" display:inline-block; position: absolute; left: 91%; top: 0%; ")
            Else
                jq.AddStyle(" vertical-align: middle; float: right; ")
            End If
        End If
        ' Any name containing "Reset" gets the reset icon at 88%.
        If Name.Contains("Reset") Then
            jq.imagePathNormal = "images/HomeSeer/ui/reset.png"
            jq.imagePathPressed = "images/HomeSeer/ui/reset.png"
            jq.AddStyle(" display:inline-block; position: absolute; left: 88%; top: 0%;  ")
            jq.toolTip = "Remove devices and choose for lights or groups"
        End If
        Return jq.Build
    End Function
    ''' <summary>
    ''' Builds a radio group whose values depend on which known substring the name contains. A name
    ''' matching none of them gives a group with no values. Missing ColorMethods or Scenedetail
    ''' yields an empty string for the groups that need them.
    ''' </summary>
    Friend Function BuildRadio(ByVal name As String, Optional ColorMethod As ColorMethod = ColorMethod.HueSat, Optional ByVal Alert As String = "none", Optional ColorMethods As ColorMethod() = Nothing, Optional ByVal Scenedetail As SceneDetail = Nothing)
        Dim RadioButton As New clsJQuery.jqRadioButton(HueTools.CtrlName(name), Me.PageName, False)
        RadioButton.buttonset = True
        If name.Contains("SceneDetailRadio") Then
            RadioButton.values.Add("Lights", "Lights")
            RadioButton.values.Add("Groups", "Groups")
            RadioButton.AddStyle(" display:inline-block;")
        End If
        If name.Contains("SceneColorModeRadio") Then
            ' Only the color methods the light supports are offered, each with its enum number as
            ' the value.
            If IsNothing(ColorMethods) Then Return ""
            If ColorMethods.Contains(ColorMethod.HueSat) Then RadioButton.values.Add("Hue/Saturation", 0)
            If ColorMethods.Contains(ColorMethod.Whites) Then RadioButton.values.Add("Whites", 1)
            If ColorMethods.Contains(ColorMethod.CieColorSpace) Then RadioButton.values.Add("Cie Color Space", 2)
            RadioButton.values.Add("Switch off", 3)
            ' Count = 1 means only "Switch off" was added, that is, no color method matched, so
            ' "Reset" (4) is offered as a second choice.
            If RadioButton.values.Count = 1 Then RadioButton.values.Add("Reset", 4)
            RadioButton.checked = CType(ColorMethod, Integer)
        End If

        If name.Contains("PresetColorModeRadio") Then
            If IsNothing(ColorMethods) Then Return ""
            RadioButton.values.Add("Hue/Saturation", 0)
            RadioButton.values.Add("Whites", 1)
            RadioButton.values.Add("Cie Color Space", 2)
            RadioButton.checked = CType(ColorMethod, Integer)
        End If

        If name.Contains("PresetOrDetail") Then
            If IsNothing(Scenedetail) Then Return ""
            RadioButton.values.Add("Use Preset", 1)
            RadioButton.values.Add("Use Action details", 2)
            ' A non-empty PresetName selects "Use Preset" (1); otherwise "Use Action details" (2)
            ' is checked.
            RadioButton.checked = IIf(Scenedetail.PresetName <> "", 1, 2)
            RadioButton.buttonset = False
        End If

        If name.Contains("DetailAlert") Then
            RadioButton.values.Add("No alert", "none")
            RadioButton.values.Add("One time flash", "select")
            RadioButton.values.Add("30s alert", "lselect")
            ' A Nothing alert is treated as "none", so the first choice is checked.
            If IsNothing(Alert) Then Alert = "none"
            RadioButton.buttonset = False
            RadioButton.checked = Alert
        End If

        RadioButton.id = "o" & HueTools.CtrlName(name)
        Return RadioButton.Build
    End Function

    ''' <summary>
    ''' Builds a group drop list that posts back on change. Names containing GrpPRDroplist list
    ''' preset groups; all others list scene groups.
    ''' </summary>
    Friend Function BuildGrpDroplist(ByVal Name As String, ByVal CurrentGroup As String)
        Dim jq As New clsJQuery.jqDropList(HueTools.CtrlName(Name), Me.PageName, False)
        Dim grouplist As List(Of String)

        jq.autoPostBack = True
        jq.submitForm = False
        jq.AddStyle(" display:inline-block; position: absolute; left: 40%; top: 0%; ")

        ' The group source is chosen by name, so the same builder serves both presets and scenes.
        If Name.Contains("GrpPRDroplist") Then
            grouplist = MyPresets.GetGroups()
        Else
            grouplist = MyScenes.GetGroups
        End If
        ' The first entry has an empty value and is never preselected. If CurrentGroup matches no
        ' group, no entry is marked.
        jq.AddItem("---- Create New Group ----", "", False)

        For Each group In grouplist
            jq.AddItem(group, group, group = CurrentGroup)
        Next
        jq.id = "o" & HueTools.CtrlName(Name)
        Return jq.Build
    End Function

    ''' <summary>
    ''' Builds a dynamic spinner whose name comes from HueTools.CtrlName.
    ''' </summary>
    Friend Function BuildSpinner(ByVal name As String) As String
        Dim ret As String = ""
        Dim Spinner = New clsJQuery.jqDynSpinner(HueTools.CtrlName(name))
        Return Spinner.Build
    End Function

    ''' <summary>
    ''' Queues sMessage for the "message" div and adds a "starttimer" page command. It also sets
    ''' TimerEnabled, so the message goes out with the next page update along with any rebuilt divs
    ''' queued in divToUpdate.
    ''' </summary>
    Public Sub PostMessage(sMessage As String)
        divToUpdate.Add("message", sMessage)
        pageCommands.Add("starttimer", "")
        TimerEnabled = True
    End Sub

End Class
