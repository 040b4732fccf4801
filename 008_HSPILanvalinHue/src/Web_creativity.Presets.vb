Imports System.Text
Imports Scheduler.clsJQuery
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports Newtonsoft
Imports System.Threading

Partial Public Class Web_creativity
    Inherits clsPageBuilder

    ''' <summary>
    ''' Renders the plugin page. It resets the builder, chooses which jQuery widgets to load and
    ''' adds the header, an error div and a 3000 ms AJAX timer post. The body is either a refusal
    ''' text or BuildContent's tabs. Any exception returns "error - " plus Err.Description, and it
    ''' is logged only when verbose tracing is on.
    ''' </summary>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Dim stb As New StringBuilder
        Dim OptionalInstance As String = ""
        
        Try

            ' Clears what the page builder held from the previous render before the widget flags
            ' and parts are set again for this one.
            Me.reset()
            Dim parts As Collections.Specialized.NameValueCollection = Nothing

            ' Switches off the load-everything option, so only the widgets flagged True below are
            ' included in the page.
            Me.UsesjQAll = False

            Me.UsesjqTimePicker = True
            Me.UsesjqDatePicker = False
            Me.UsesjqTimeSpanPicker = True
            Me.UsesjqLocalFileSelector = False
            Me.UsesjqColorPicker = True
            Me.UsesjqBlockUI = False
            Me.UsesjqMultiSelect = True
            Me.UsesjqFileUploader = False
            Me.UsesjqCheckBox = True

            Me.UsesjqTabs = True
            Me.UsesjqDynSpinner = True
            Me.UsesjqScrollingRegion = False
            Me.UsesjqListBox = False

            If (queryString <> "") Then
                parts = System.Web.HttpUtility.ParseQueryString(queryString)
            End If

            ' A non-empty Instance is appended to the interface name in the header, e.g. " - " &
            ' Instance.
            If Instance <> "" Then OptionalInstance = " - " & Instance

            Me.AddHeader(hs.GetPageHeader(pageName, IFACE_NAME & OptionalInstance, "", "", False, True, False, False, False))

            stb.Append(clsPageBuilder.DivStart("pluginpage", ""))

            stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            stb.Append(clsPageBuilder.DivEnd)

            ' Sets a refresh interval of 3000 ms and registers an AJAX post of "id=timer" to this
            ' page name.
            Me.RefreshIntervalMilliSeconds = 3000
            stb.Append(Me.AddAjaxHandlerPost("id=timer", pageName))

            ' When the guest-rights check returns True, the page shows only the refusal text and
            ' none of the tabs are built.
            If hs.WEBCheckUserRights(USER_GUEST) Then
                stb.Append("Access not allowed, please check back with authorised user")
            Else
                stb.Append(BuildContent())
            End If

            stb.Append(clsPageBuilder.DivEnd)

                'add the body html to the page
                Me.AddBody(stb.ToString)

                Me.AddFooter(hs.GetPageFooter(False))

                ' The footer is added explicitly on the line above, so the builder's default
                ' footer is switched off to avoid a second one.
                suppressDefaultFooter = True
                Return Me.BuildPage()

        Catch exc As Exception
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then Log("creativity: " & GetExceptionInfo(exc), LogLevel.Verbose)
            Return "error - " & Err.Description
        End Try

    End Function


    ''' <summary>
    ''' Validates one typed preset field, named by Veld, for the preset found by PresetName. A valid
    ''' or empty value is stored, then PresetClean and UpdatePresets run. Anything else, including
    ''' an unknown Veld, posts the invalid-value message. Either way the detail block is queued for
    ''' redraw through BuildPresetAction(…, True).
    ''' </summary>
    Public Sub UpdatePreset(Veld As String, PresetName As String, value As String)
        Dim dx As HueDataSet.MyPresetsTableRow = MyPresetsTable.FindByName(PresetName)
        Dim newval As Boolean = False

        Select Case Veld
            Case "bri"
                ' Brightness is accepted from 1 to 254, and CInt rounds first, so "254.6" becomes
                ' 255 and is rejected. An empty value assigns Nothing, and BuildPresetAction shows
                ' a brightness of 0 as an empty box.
                If (IsNumeric(value)) AndAlso (CInt(value) > 0 And CInt(value) < 255) Then
                    dx.bri = CInt(value)
                    newval = True
                ElseIf value = "" Then
                    dx.bri = Nothing
                    newval = True
                End If

            Case "sat"
                ' Saturation is accepted from 0 to 254 here, which is one wider than the
                ' brightness range above.
                If (IsNumeric(value)) AndAlso (CInt(value) > -1 And CInt(value) < 255) Then
                    dx.sat = CInt(value)
                    newval = True
                ElseIf value = "" Then
                    dx.sat = Nothing
                    newval = True
                End If
            Case "hue"
                ' Hue is accepted across 0 to 65535.
                If IsNumeric(value) AndAlso (CInt(value) > -1 And CInt(value) < 65536) Then
                    dx.hue = CInt(value)
                    newval = True
                ElseIf value = "" Then
                    dx.hue = Nothing
                    newval = True
                End If
            Case "x"
                ' x and y must lie strictly between 0 and 1. An empty value stores nothing and
                ' leaves newval False, so it ends in the invalid-value message.
                If (IsNumeric(value)) AndAlso (CDbl(value) > 0 And CDbl(value) < 1) Then
                    dx.x = CDbl(value)
                    newval = True
                ElseIf value = "" Then
                End If
            Case "y"
                If (IsNumeric(value)) AndAlso (CDbl(value) > 0 And CDbl(value) < 1) Then
                    dx.y = CDbl(value)
                    newval = True
                ElseIf value = "" Then
                End If
            Case "ct"
                ' Colour temperature is accepted from 153 to 500.
                If (IsNumeric(value)) AndAlso (CInt(value) > 152 And CInt(value) < 501) Then
                    dx.ct = CInt(value)
                    newval = True
                ElseIf value = "" Then
                    dx.ct = Nothing
                    newval = True
                End If
        End Select

        If newval Then
            PresetClean(dx)
            UpdatePresets()
        Else
            PostMessage("Invalid value chosen " & value & ".")
        End If

        ' Runs after both outcomes, so a rejected entry is redrawn with the stored values.
        BuildPresetAction(dx.Name, True)
    End Sub
    ''' <summary>
    ''' Edits one field of one scene detail. identifier(0) holds the scene control name, which is
    ''' turned back into the scene id, and identifier(1) is the detail key. After the value is
    ''' validated, the field's input control is rebuilt under origid. On success the scene is saved
    ''' and, for bridge scenes, pushed out. Either way the detail's action block is redrawn.
    ''' </summary>
    Public Sub UpdateScene(Veld As String, identifier() As String, value As String, origid As String)
        Dim bridgeid As String = identifier(1)
        Dim sceneid As String = CtrlRename(identifier(0))
        ' identifier(1) is used as the SceneSet key here and, through CInt, as the key for
        ' BuildSceneAction at the end, so it must be numeric text.
        Dim sc As Scene = RowtoScene(sceneid)
        Dim d As SceneDetail = sc.SceneSet(bridgeid)
        Dim newval As Boolean = False

        Select Case Veld
            Case "bri"
                If (IsNumeric(value)) AndAlso (CInt(value) > -1 And CInt(value) < 255) Then
                    d.StateSet.bri = CInt(value)
                    newval = True
                ElseIf value = "" Then
                    d.StateSet.bri = Nothing
                    newval = True
                End If
                ' The box is rebuilt from the stored value rather than from the typed text, so a
                ' rejected entry shows the current value again, or empty when unset.
                BuildTextbox(origid, If(d.StateSet.bri, ""), 1, "Enter a value between 0 and 254")

            Case "sat"
                If (IsNumeric(value)) AndAlso (CInt(value) > -1 And CInt(value) < 255) Then
                    d.StateSet.sat = CInt(value)
                    newval = True
                ElseIf value = "" Then
                    d.StateSet.sat = Nothing
                    newval = True
                End If
                BuildTextbox(origid, If(d.StateSet.sat, ""), 1, "Enter a value between 0 and 254")

            Case "hue"
                If IsNumeric(value) AndAlso (CInt(value) > -1 And CInt(value) < 65536) Then
                    d.StateSet.hue = CInt(value)
                    newval = True
                ElseIf value = "" Then
                    d.StateSet.hue = Nothing
                    newval = True
                End If
                BuildTextbox(origid, If(d.StateSet.hue, ""), 1, "Enter a value between 0 and 65535")

            Case "x"
                If (IsNumeric(value)) AndAlso (CDbl(value) > 0 And CDbl(value) < 1) Then
                    ' Ensures the xy list has two entries. On an empty list, x = 0.3 gives [0.3,
                    ' 0]; an existing list gets only its first entry replaced.
                    If d.StateSet.xy Is Nothing Then d.StateSet.xy = New List(Of Double)
                    If d.StateSet.xy.Count = 0 Then
                        d.StateSet.xy.Add(CDbl(value))
                        d.StateSet.xy.Add(0)
                        newval = True
                    Else
                        d.StateSet.xy(0) = CDbl(value)
                        newval = True
                    End If
                ElseIf value = "" Then

                End If
                ' x and y boxes are rebuilt from the typed text, not from the stored list.
                BuildTextbox(origid, value, 1, "Enter a value between 0 and 1")

            Case "y"
                If (IsNumeric(value)) AndAlso (CDbl(value) > 0 And CDbl(value) < 1) Then
                    If d.StateSet.xy Is Nothing Then d.StateSet.xy = New List(Of Double)
                    ' Mirrors the x case: on an empty list, y = 0.4 gives [0, 0.4].
                    If d.StateSet.xy.Count = 0 Then
                        d.StateSet.xy.Add(0)
                        d.StateSet.xy.Add(CDbl(value))
                        newval = True
                    Else
                        d.StateSet.xy(1) = CDbl(value)
                        newval = True
                    End If
                End If
                BuildTextbox(origid, value, 1, "Enter a value between 0 and 1")

            Case "tt"
                ' Transition time accepts any value of 0 or more, with no upper limit.
                If (IsNumeric(value)) AndAlso (CInt(value) > -1) Then
                    d.StateSet.transitiontime = CInt(value)
                    newval = True
                ElseIf value = "" Then
                    d.StateSet.transitiontime = Nothing
                    newval = True
                End If
                BuildTextbox(origid, If(d.StateSet.transitiontime, ""), 1, "Enter a value greater than 0")

            Case "ct"
                If (IsNumeric(value)) AndAlso (CInt(value) > 152 And CInt(value) < 501) Then
                    d.StateSet.ct = CInt(value)
                    newval = True
                ElseIf value = "" Then
                    d.StateSet.ct = Nothing
                    newval = True
                End If
                BuildTextbox(origid, If(d.StateSet.ct, ""), 1, "Enter a value between 153 and 500")

            ' Every alert value counts as valid. "none" clears the field, and any other string is
            ' stored exactly as received.
            Case "alert"
                If (value = "none") Then
                    d.StateSet.alert = Nothing
                    newval = True
                Else
                    d.StateSet.alert = value
                    newval = True
                End If
                BuildRadio(origid, ColorMethod.HueSat, d.StateSet.alert, Nothing, Nothing)

        End Select

        If newval Then
            ' The edited detail is added back under the same key before the scene is written with
            ' UpdateSceneDB.
            sc.SceneSet.Add(d, bridgeid)
            UpdateSceneDB(sc, "", False)
            ' Only scenes with a non-empty BridgeScene are pushed out to the bridge scene rows
            ' that share the scene's name.
            If sc.BridgeScene <> "" Then
                'update scene and all devices
                Dim dx As HueDataSet.MyScenesTableRow = MyScenesTable.FindByName(sc.Name)
                ' Apostrophes in the name are doubled so the DataTable filter string stays well
                ' formed.
                Dim myrows() As HueDataSet.MyBridgeSceneTableRow _
                      = CType(MyBridgeSceneTable.Select("name='" & Replace(sc.Name, "'", "''") & "'"), HueDataSet.MyBridgeSceneTableRow())

                If (myrows.Count > 0) Then
                    For Each devrow In myrows
                        ' Starts one thread per matching row. None of them is joined, so
                        ' UpdateScene returns while the updates are still running.
                        Dim tst As New updateScene(dx, devrow)
                        Dim threadClean As New Thread(AddressOf tst.StartUpdate)
                        threadClean.Start()
                    Next

                End If

            End If
        Else
            PostMessage("Invalid value chosen " & value & ".")
        End If

        BuildSceneAction(sceneid, CInt(bridgeid), d, True)

    End Sub

    ''' <summary>
    ''' Wraps the tab set in a fixed 1000-pixel table with a message div at the top. Until
    ''' PluginInited is set it shows a not-ready notice instead of the tabs, and on error it logs
    ''' and returns Nothing.
    ''' </summary>
    Public Function BuildContent() As String

        Try
        Dim stb As New StringBuilder

        stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='1000'>")
        stb.Append(" <tr><td width='1000' align='center' style='color:#FF0000; font-size:14pt; height:30px;'><strong>" & _
                                "<div id='message'>&nbsp;</div></strong></tr>")

        stb.Append("<tr >" & _
            "<td class='tableheader' colspan='3' ></td></tr>")
        If Not PluginInited Then
            stb.Append("  <tr><td class='tablecolumn' width='270'>Plugin is not in ready state yet, bridge unreachable?</td></tr>")
        Else
            stb.Append("  <tr><td class='tablecolumn' width='270'>" & BuildTabs() & "</td></tr>")
        End If
        stb.Append(" </table>")

        Return stb.ToString
        Catch ex As Exception
            Log("creativity:" & ex.Message, LogLevel._Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the Presets, Scenes and Animation tabs, each initially built with Rebuilding False.
    ''' </summary>
    Public Function BuildTabs() As String
        Dim stb As New StringBuilder
        Dim hTabs As New jqTabs("oTabs", PageName)
        Dim hSubTab As New Tab

        Try
            ' Makes a click on a tab post back to the page.
            hTabs.postOnTabClick = True

            hSubTab.tabTitle = "Presets"
            hSubTab.tabDIVID = "oTabPresets"

            ' The wrapping div ids match the keys that BuildTabPresets and BuildTabScenes queue
            ' when rebuilding, so a rebuilt tab body replaces exactly this block.
            hSubTab.tabContent = "<div id='TabPresets_div'>" & BuildTabPresets(False) & "</div>"
            hTabs.tabs.Add(hSubTab)

            ' A fresh Tab object is needed for each tab, because the list keeps the instance added
            ' before.
            hSubTab = New Tab
            hSubTab.tabTitle = "Scenes"
            hSubTab.tabDIVID = "oTabScenes"
            hSubTab.tabContent = "<div id='TabScenes_div'>" & BuildTabScenes(False) & "</div>"
            hTabs.tabs.Add(hSubTab)

            hSubTab = New Tab
            hSubTab.tabTitle = "Animation"
            hSubTab.tabDIVID = "oTabAnimation"
            hSubTab.tabContent = "<div id='TabAnimation_div'>" & BuildTabAnimations(False) & "</div>"
            hTabs.tabs.Add(hSubTab)


        Catch ex As Exception
            Log("creativity:" & ex.Message, LogLevel._Error)
            Return Nothing
        End Try

        ' Reached only after the try block succeeds; on error the catch has already returned
        ' Nothing.
        Return hTabs.Build
    End Function

    ''' <summary>
    ''' Builds the light-selection panel, then one closed sliding tab per preset group, each inside
    ''' its own div. When rebuilding, the whole result is also queued under "TabPresets_div".
    ''' </summary>
    Public Function BuildTabPresets(Optional ByVal Rebuilding As Boolean = False) As String
        Dim stb As New StringBuilder
        Dim i As Integer = 0

        Try
            ' The add button appears only when the presets table has no rows.
            If MyPresetsTable.Rows.Count = 0 Then stb.Append("<p> " & BuildButton("PresetAdd") & "&nbsp&nbsp&nbsp Add new Preset ")

            stb.Append(clsPageBuilder.DivStart("PRLights_div", ""))
            stb.Append(BuildSliderLightsPresets(False, False))
            stb.Append(clsPageBuilder.DivEnd)

            Dim mypresetGroups As List(Of String) = MyPresets.GetGroups()

            For Each row In mypresetGroups
                ' This div id is the same key BuildSliderGroupPresets queues when rebuilding, so
                ' one group can be redrawn without the rest of the tab.
                stb.Append(clsPageBuilder.DivStart("PR" & CtrlName(row) & "_div", ""))
                stb.Append(BuildSliderGroupPresets(row, False, False))
                stb.Append(clsPageBuilder.DivEnd)
            Next

            If Rebuilding Then divToUpdate.Add("TabPresets_div", stb.ToString())
            Return stb.ToString
        Catch ex As Exception
            Log("creativity:" & ex.Message, LogLevel._Error)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Builds the sliding tab that lists lights as checkboxes in rows of five, with the demo button
    ''' and a snapshot light dropdown below them. The body is built only when the tab is open.
    ''' </summary>
    Public Function BuildSliderLightsPresets(Optional ByVal Rebuilding As Boolean = False, Optional ByVal Close As Boolean = False) As String

        Dim hTabs As String = ""
        Dim indent As String = "&nbsp&nbsp"
        Dim stb As New StringBuilder
        Dim sSlidingTab As New jqSlidingTab("PRLights", PageName, False)
        sSlidingTab.style = "style='font-size:8px;text-align:center;font-weight:bold;color=red;'"

        Dim StringResult As String
        Try

            ' Unlike the group tabs, this tab is open unless Close is set without Rebuilding, so
            ' with the default arguments it renders open.
            If Rebuilding OrElse Not Close Then sSlidingTab.initiallyOpen = True Else sSlidingTab.initiallyOpen = False
            sSlidingTab.id = "PRLghtSltab_" & CtrlName("Light")
            sSlidingTab.debug = True
            sSlidingTab.callGetOnOpenClose = False

            If sSlidingTab.initiallyOpen Then

                stb.Append("<table border='0' width='900' style='font-size:8px; font-weight:italic; color:red;'>")

                stb.Append("<col width='180' height='20'> <col width='180' height='20'> <col width='180' height='20'> " _
                    & "<col width='180'  height='20'>" _
                    & "<col width='180'  height='20'>")
                stb.Append(" <tr><td class='tablecellfirst' style='font-size:17px;height:35px;text-align:center;font-weight:bold;' " _
                             & " colspan='5'>")
                stb.Append("<b>Select light(s) for testing presets</b>")
                stb.Append("</tr><tr>")
                Dim Teller As Integer = 0
                ' Only lights with a non-zero refhue or a non-empty LuminaireUniqueID are listed,
                ' sorted by name.
                For Each row As HueDataSet.MyLightsTableRow In MyLightsTable.Select("refhue<>0 or LuminaireUniqueID<> ''", "Name ASC")
                    ' The checkbox name carries bridge serial and light ID. It is checked when
                    ' LightKeys holds "serial,id", with a comma, while the dropdown below uses
                    ' "serial_id" values.
                    Dim LightCheckBox As New jqCheckBox("PRLight_" & row.BridgeSerial & "_" & row.ID, row.Name, PageName, True, False)
                    Dim strval As String = row.BridgeSerial & "," & row.ID
                    LightCheckBox.id = "o" & LightCheckBox.name
                    LightCheckBox.checked = LightKeys.Contains(strval)
                    stb.Append("<td class='tablecellinside' " _
                                    & IIf(LightKeys.Contains(strval), " style=color:red;font-weight:bold;'", "") _
                                    & "> " & LightCheckBox.Build() & "</td>")
                    ' Closes a row after every fifth cell unless that cell was the last light.
                    ' With 12 lights rows break after 5 and 10, and with exactly 10 there is no
                    ' break after the tenth.
                    If ((Teller + 1) Mod 5 = 0 And (Teller + 1 < MyLightsTable.Select("refhue<>0 or LuminaireUniqueID<> ''").Count)) Then

                        stb.Append("</tr><tr>")
                    End If
                    Teller += 1
                Next
                ' Pads the last row to five cells: 12 lights leave 12 Mod 5 = 2 cells, so 3 empty
                ' cells are added.
                If Teller Mod 5 <> 0 Then
                    Dim rowremaining As Integer = 5 - (Teller Mod 5)
                    For kj As Integer = 1 To rowremaining
                        stb.Append("<td class='tablecellinside' colspan='1'></td>")
                    Next

                End If
                stb.Append("</tr><tr>")
                stb.Append("<td class='tablecellinside' height='10' colspan='1'>")
                ' The text beside the demo button depends on DemoGenerated.
                stb.Append(BuildButton("Demobtn") & "<td class='tablecellinside' height='10' colspan='4' style=font-weight:bold;> " _
                           & If(DemoGenerated, " Demo Generated!", "With selected lights, press the button to (re)create the demo scenes and animations"))

                stb.Append("</td></tr><tr>")
                stb.Append("<td class='tablecelllast' height='35' colspan='3' style=color:red;font-weight:bold;>")
                Dim sSlLights As New jqDropList("Light", Me.PageName, False)
                sSlLights.autoPostBack = True
                sSlLights.submitForm = False
                sSlLights.AddItem("<none>", "none", False)
                For Each row As HueDataSet.MyLightsTableRow In MyLightsTable.Select("refhue<>0 or LuminaireUniqueID<> ''", "name ASC")
                    sSlLights.AddItem(row.Name, row.BridgeSerial & "_" & row.ID, (row.BridgeSerial & "_" & row.ID = SelectedLightSnapShot))
                Next
                sSlLights.id = "oLight"
                stb.Append(indent & indent & indent & " Taking a snapshot? Select a light: " & sSlLights.Build)
                stb.Append("</td><td class='tablecelllast' height='20' colspan='3' >")
                stb.Append("</td></tr>")
                stb.Append("</table>")
                stb.Append("<br><br>")
                ' A closed tab gets no body here, whereas closed group tabs get a spinner.
                sSlidingTab.tab.AddContent(stb.ToString)

            End If

            sSlidingTab.toolTip = "Click to show lightselection"
            sSlidingTab.tab.name = "Lightselection for testing presets and taking snapshots"
            sSlidingTab.tab.tabName.Unselected = "Lightselection for testing presets and taking snapshots"

            StringResult = sSlidingTab.Build()
            ' When rebuilding, the result is queued under the same div id that BuildTabPresets
            ' wraps around this panel.
            If Rebuilding Then divToUpdate.Add("PRLights_div", StringResult)
            Return StringResult

        Catch ex As Exception
            Log("creativity:  " & ex.Message, LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose AndAlso ex.InnerException IsNot Nothing Then Log(ex.InnerException.StackTrace.ToString, LogLevel.Verbose)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Builds one preset group's sliding tab. It is open only when rebuilding and not closing; open
    ''' tabs hold every preset of the group, sorted by name, and closed ones hold a spinner.
    ''' </summary>
    Public Function BuildSliderGroupPresets(ByVal Grpname As String, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Close As Boolean = False) As String

        Dim hTabs As String = ""
        Dim sSlidingTab As New jqSlidingTab("PR" & CtrlName(Grpname), PageName, False)
        Dim StringResult As String
        Dim prefix As String = ""
        Try

            ' With the default arguments the group is closed, so the first render shows only
            ' spinners.
            If Rebuilding And Not Close Then sSlidingTab.initiallyOpen = True Else sSlidingTab.initiallyOpen = False
            sSlidingTab.id = "PRGrpSltab_" & CtrlName(Grpname)
            sSlidingTab.debug = True
            sSlidingTab.callGetOnOpenClose = False

            If sSlidingTab.initiallyOpen Then
                ' Apostrophes in the group name are doubled for the DataTable filter.
                Dim mypresetrows() As HueDataSet.MyPresetsTableRow = CType(MyPresetsTable.Select("presetgroup='" & Replace(Grpname, "'", "''") & "'", "name ASC"), HueDataSet.MyPresetsTableRow())
                For Each row In mypresetrows
                    Dim prstab As String = clsPageBuilder.DivStart("PR_" & CtrlName(Grpname & "_" & row.Name) & "_div", "")
                    ' Each preset is built closed, inside a div whose id matches the key
                    ' BuildSliderTabPreset queues when rebuilding.
                    prstab &= BuildSliderTabPreset(Grpname, row, False, False, False)
                        prstab &= clsPageBuilder.DivEnd
                        sSlidingTab.tab.AddContent(prstab)

                        ' The selected header is rebuilt identically on each pass and set only
                        ' inside the loop, so an open group without presets has no selected
                        ' header.
                        prefix = clsPageBuilder.SpanStart("PR" & Grpname, "style='width=50%;'")
                        prefix &= Grpname & BuildTextbox("PRGrp_" & Grpname, Grpname, 20, "")
                        prefix &= BuildButton("GrpPRSnapshot" & Grpname)
                        prefix &= BuildButton("GrpPresetAdd" & Grpname)
                        prefix &= clsPageBuilder.SpanEnd
                        sSlidingTab.tab.tabName.Selected = prefix
                    Next
            Else
                    sSlidingTab.tab.AddContent(BuildSpinner(Grpname) & " getting Presets")
            End If
            sSlidingTab.toolTip = "Click to open this group"
            sSlidingTab.tab.name = Grpname
            sSlidingTab.tab.tabName.Unselected = Grpname

            StringResult = sSlidingTab.Build()
            ' The key matches the div that BuildTabPresets puts around this group.
            If Rebuilding Then divToUpdate.Add("PR" & CtrlName(Grpname) & "_div", StringResult)
            Return StringResult
        Catch ex As Exception
            Log("creativity: " & ex.Message, LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose AndAlso ex.InnerException IsNot Nothing Then Log(ex.InnerException.StackTrace.ToString, LogLevel.Verbose)
            Return Nothing
        End Try


    End Function

End Class
