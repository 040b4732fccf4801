Imports System.Text
Imports System.Web
Imports System.Net
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Math
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Public Class Web_Maintenance
    Inherits clsPageBuilder
    ''' <summary>
    ''' Set by PostMessage when a status message is shown and read by the "timer" postback. The
    ''' first timer tick after a message only clears this flag, so the message stays up. The next
    ''' tick finds it cleared, stops the timer and blanks the message.
    ''' </summary>
    Private TimerEnabled As Boolean
    Private lbList As Collection = New Collection
    Private ddTable As DataTable = Nothing

    Sub New(ByVal pagename As String)

        ' Name of the page on the GUI and internal name
        MyBase.New(pagename)
    End Sub
    ''' <summary>
    ''' Handles every postback from this page. The query-string "id" names the control that fired: a
    ''' delete or add button, a group-name textbox or the timer. Then every posted key is scanned
    ''' for slider tabs opening or closing and for group light selections. Handlers do not build a
    ''' return value. They queue div replacements and page commands on the page builder, and the
    ''' base postBackProc call at the end sends them to the browser.
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        Try
            Dim parts As Collections.Specialized.NameValueCollection
            Dim sReturn As String = ""
            Dim splitparts() As String
            Dim sValue As String
            Dim DeviceSetup As New SceneDetail
            Dim ValueSetup As New StateSet

            ' The posted body is form-encoded. Both the "id" value and the slider and selector
            ' keys come from this one collection.
            parts = HttpUtility.ParseQueryString(data)
            If Not IsNothing(parts("id")) Then
                ' Select Case True runs the first Case whose prefix matches the id, so at most one
                ' button or textbox action happens per postback.
                Select Case True
                    Case parts("id").StartsWith("oUserDelete")
                        Dim name As String
                        Dim HueID As String
                        Dim uDeviceData As WebClient

                        ' Button ids are "o" plus CtrlName of "UserDelete_<serial>_<key>", as
                        ' built in BuildSliderWhiteList. Stripping the prefix and passing the rest
                        ' through CtrlRename gives back "<serial>_<key>".
                        name = CtrlRename(parts("id").Replace("oUserDelete_", ""))
                        ' The bridge serial is the text before the first underscore and the
                        ' whitelist key the text after it. For "ABC123_xyz", name becomes "ABC123"
                        ' and HueID becomes "xyz".
                        splitparts = name.Split("_")
                        name = splitparts(0)
                        HueID = splitparts(1)

                        ' A fresh WebClient is made per request and disposed right after the
                        ' DELETE call returns.
                        uDeviceData = New WebClient
                        Dim oRow As HueDataSet.MyBridgesTableRow = MyBridgesTable.FindByBridgeSerial(name)
                        Dim uURL As String = oRow.BaseURL & "/config/whitelist/" & HueID
                        Utils.Log("Removing user " & HueID & " from Bridge " & oRow.Name & " on " & oRow.IPAddress, LogLevel.Normal)
                        Dim uRe As LanvalinStructures.ReturnResultJson
                        ' Sends an HTTP DELETE with an empty body to
                        ' <BaseURL>/config/whitelist/<key>. The raw response text is kept for the
                        ' success test below.
                        Dim uResult As String = uDeviceData.UploadString(uURL, "DELETE", "")
                        uDeviceData.Dispose()
                        ' Success is judged only by whether the word "success" occurs anywhere in
                        ' the response. InStr returns 0 when it is absent, which counts as a
                        ' failure.
                        If InStr(uResult, "success") <= 0 Then
                            Utils.Log("Removing user was NOT succesful", LogLevel.Normal)
                            Me.PostMessage("Removing user was NOT succesful")
                        Else
                            Utils.Log("user " & HueID & " from Bridge " & oRow.Name & " is removed", LogLevel.Normal)
                            Me.PostMessage(" user " & HueID & " from Bridge " & oRow.Name & " is removed")
                        End If
                        'give time for bridge to remove the group
                        If RefreshRate <= 5000 Then
                            ' Waits before rebuilding the user list. The pause is RefreshRate
                            ' milliseconds, capped at 5000: a RefreshRate of 2000 waits 2 s, and
                            ' 8000 waits 5 s.
                            Threading.Thread.Sleep(RefreshRate)
                        Else
                            Threading.Thread.Sleep(5000)
                        End If

                        ' Rebuilds the whitelist slider open (Rebuilding True, Close False), which
                        ' queues a replacement of its "slWhiteList_<serial>_div" container.
                        Me.BuildSliderWhiteList(MyBridgesTable.FindByBridgeSerial(name), True)
                    ' Same id parsing as the user delete, here for
                    ' "SceneDelete_<serial>_<sceneid>" buttons from BuildSliderBridgeScenes. Only
                    ' unlocked scenes get such a button.
                    Case parts("id").StartsWith("oSceneDelete_")
                        Dim name As String
                        Dim HueID As String
                        Dim uDeviceData As WebClient

                        name = CtrlRename(parts("id").Replace("oSceneDelete_", ""))
                        splitparts = name.Split("_")
                        name = splitparts(0)
                        HueID = splitparts(1)

                        uDeviceData = New WebClient
                        Dim BridgeScene As HueDataSet.MyBridgeSceneTableRow
                        Dim oRow As HueDataSet.MyBridgesTableRow = MyBridgesTable.FindByBridgeSerial(name)
                        ' The local scene row is looked up before the bridge call. It is removed
                        ' from MyBridgeSceneTable only after the bridge reports success.
                        BridgeScene = MyBridgeSceneTable.FindByBridgeSerialID(name, HueID)
                        Dim uURL As String = oRow.BaseURL & "/scenes/" & HueID
                        Utils.Log("Removing scene " & HueID & " from Bridge " & oRow.Name & " on " & oRow.IPAddress, LogLevel.Normal)
                        Dim uRe As LanvalinStructures.ReturnResultJson
                        Dim uResult As String = uDeviceData.UploadString(uURL, "DELETE", "")
                        uDeviceData.Dispose()
                        If InStr(uResult, "success") <= 0 Then
                            Utils.Log("Removing user was NOT succesful", LogLevel.Normal)
                            Me.PostMessage("Removing user was NOT succesful")
                        Else
                            ' Delete followed by AcceptChanges removes the row from the table at
                            ' once, instead of leaving it marked as deleted.
                            BridgeScene.Delete()
                            BridgeScene.AcceptChanges()
                            Utils.Log("scene " & HueID & " from Bridge " & oRow.Name & " is removed", LogLevel.Normal)
                            Me.PostMessage(" scene " & HueID & " from Bridge " & oRow.Name & " is removed")
                        End If
                        ' The whitelist slider is rebuilt here, not the scenes slider, so the
                        ' scenes list on screen keeps its current content.
                        Me.BuildSliderWhiteList(MyBridgesTable.FindByBridgeSerial(name), True)
                    ' Light deletion parses "LightDelete_<serial>_<lightid>" from
                    ' BuildSliderLights. It needs both the bridge row, for the URL, and the light
                    ' row, for the HomeSeer device references.
                    Case parts("id").StartsWith("oLightDelete_")
                        Dim name As String
                        Dim HueID As String
                        Dim uDeviceData As WebClient

                        name = CtrlRename(parts("id").Replace("oLightDelete_", ""))
                        splitparts = name.Split("_")
                        name = splitparts(0)
                        HueID = splitparts(1)

                        uDeviceData = New WebClient
                        Dim Brow As HueDataSet.MyBridgesTableRow = MyBridgesTable.FindByBridgeSerial(name)
                        Dim Lrow As HueDataSet.MyLightsTableRow = MyLightsTable.FindByBridgeSerialID(name, HueID)
                        Dim uURL As String = Brow.BaseURL & "/lights/" & HueID
                        Utils.Log("Removing light " & HueID & " from Bridge " & Brow.Name & " on " & Brow.IPAddress, LogLevel.Normal)
                        Dim uRe As LanvalinStructures.ReturnResultJson
                        Dim uResult As String = uDeviceData.UploadString(uURL, "DELETE", "")
                        uDeviceData.Dispose()
                        ' The name is read before the row can be deleted below, because the log
                        ' line after the If still needs it when the delete succeeded.
                        Dim LightName As String = Lrow.Name
                        If InStr(uResult, "success") <= 0 Then
                            Utils.Log("Removing light was NOT succesful", LogLevel.Normal)
                            Me.PostMessage("Removing light was NOT succesful")
                        Else
                            ' After a successful bridge DELETE, each of RefBri, RefHue, RefSat and
                            ' Ref that is nonzero is passed to hs.DeleteDevice. Zero means no
                            ' device was linked. Only then is the light row removed from the
                            ' table.
                            If Lrow.RefBri <> 0 Then hs.DeleteDevice(Lrow.RefBri)
                            If Lrow.RefHue <> 0 Then hs.DeleteDevice(Lrow.RefHue)
                            If Lrow.RefSat <> 0 Then hs.DeleteDevice(Lrow.RefSat)
                            If Lrow.Ref <> 0 Then hs.DeleteDevice(Lrow.Ref)
                            Lrow.Delete()
                            Lrow.AcceptChanges()
                            Utils.Log("light " & HueID & " from Bridge " & Brow.Name & " is removed", LogLevel.Normal)
                            Me.PostMessage(" light " & HueID & " from Bridge " & Brow.Name & " is removed")
                        End If
                        Utils.Log(LightName & " is deleted", LogLevel.Normal)
                        ' Rebuilds the lights slider open so the table reflects the removed row.
                        ' Both Rebuilding and Close are passed True here.
                        Me.BuildSliderLights(MyBridgesTable.FindByBridgeSerial(name), True, True)
                    ' Fired by the group-name textbox, whose id is
                    ' "oGroupName_<serial>_<groupid>".
                    Case parts("id").StartsWith("oGroupName")
                        ' BuildTextbox names the control without the "o" prefix but gives it an id
                        ' with the prefix. Removing the first character of the id therefore yields
                        ' the form key that carries the typed name.
                        Dim uValue As String = parts(parts("id").Remove(0, 1))
                        Dim splitID() = parts("id").Replace("oGroupName_", "").Split("_")
                        Dim ID As New IDKey With {.BridgeSerial = splitID(0), .ID = splitID(1)}

                        ' Existing groups are renamed through MyGroups.RenameGroup. A placeholder
                        ' group with ID "new" exists only locally, so its row's Name is set
                        ' directly and it is created on the bridge later, from the light selector
                        ' postback.
                        If ID.ID <> "new" Then
                            MyGroups.RenameGroup(ID, uValue)
                            Me.BuildSliderGroupDetail(MyGroupsTable.FindByBridgeSerialID(ID.BridgeSerial, ID.ID), True)
                        Else
                            Dim oRow As HueDataSet.MyGroupsTableRow
                            oRow = MyGroupsTable.FindByBridgeSerialID(ID.BridgeSerial, ID.ID)
                            oRow.Name = uValue
                            Me.BuildSliderGroupDetail(MyGroupsTable.FindByBridgeSerialID(ID.BridgeSerial, ID.ID), True)
                        End If

                    ' The button is built as "DeleteGrLight__<serial>_<group>_<light>" with a
                    ' double underscore. After the prefix "oDeleteGrLight_" is removed the text
                    ' starts with "_", so splitID(0) is empty and the fields sit at indexes 1 to
                    ' 3. For example, "oDeleteGrLight__S1_4_7" splits into "", "S1", "4", "7".
                    Case parts("id").StartsWith("oDeleteGrLight_")
                        Dim splitID() = parts("id").Replace("oDeleteGrLight_", "").Split("_")
                        Dim bridgeserial = splitID(1)
                        Dim grp = splitID(2)
                        Dim lights = splitID(3)
                        Dim oRow As HueDataSet.MyGroupsTableRow
                        oRow = MyGroupsTable.FindByBridgeSerialID(bridgeserial, grp)
                        'remove slected lightid from list
                        Dim ids As New List(Of String)
                        ' Builds a new list holding every light id except the one clicked. Any
                        ' duplicates of that id are dropped too.
                        For Each id As String In oRow.Lights
                            If id = lights Then
                                ' Skip it
                            Else
                                ids.Add(id)
                            End If
                        Next
                        'assign list to resored lights
                        oRow.Lights = ids
                        'submit new list to bridge
                        oRow.AcceptChanges()
                        ' The reduced list is committed locally and then sent to the bridge with
                        ' BridgeApi.GroupUpdate before the group detail slider is rebuilt open.
                        BridgeApi.GroupUpdate(oRow)
                        Me.BuildSliderGroupDetail(oRow, True)
                    ' Uses the same double-underscore layout as the light removal,
                    ' "DeleteGrp__<serial>_<group>", so the serial is at index 1 and the group at
                    ' index 2.
                    Case parts("id").StartsWith("oDeleteGrp_")
                        Dim splitID() = parts("id").Replace("oDeleteGrp_", "").Split("_")
                        Dim bridgeserial = splitID(1)
                        Dim grp = splitID(2)
                        ' After the group is deleted, the whole groups overview for the bridge is
                        ' rebuilt open, since one of its rows is gone.
                        MyGroups.DeleteGroup(bridgeserial, grp, True)
                        Me.BuildGroupsOverview(MyBridgesTable.FindByBridgeSerial(bridgeserial), True)
                    ' The add button's name is "GroupAdd_<serial>" with a single underscore, so
                    ' the serial is at index 0.
                    Case parts("id").StartsWith("oGroupAdd_")
                        Dim splitID() = parts("id").Replace("oGroupAdd_", "").Split("_")
                        Dim bridgeserial = splitID(0)
                        ' create new group
                        Dim group As String = "New Group"
                        Dim addon = ""
                        ' Find a free name
                        If Not MyGroups.GetGroupByName(group & addon) Is Nothing Then
                            Dim i As Integer = 1
                            addon = addon & "." & i
                            Do While Not MyGroups.GetGroupByName(group & addon) Is Nothing
                                i += 1
                                addon = "." & i
                            Loop
                        End If
                        ' Create a new group
                        MyGroups.CreateGroup(bridgeserial, group & addon)
                        ' Rebuilds the groups overview open so the newly created group shows up.
                        Me.BuildGroupsOverview(MyBridgesTable.FindByBridgeSerial(bridgeserial), True)
                    ' Posted by the page's ajax timer handler registered in GetPagePlugin.
                    ' Together with PostMessage it keeps each status message visible for one extra
                    ' timer interval.
                    Case parts("id") = "timer"
                        If TimerEnabled Then
                            TimerEnabled = False
                        Else
                            ' The second tick after a message stops the browser-side timer and
                            ' replaces the message div with a non-breaking space.
                            Me.pageCommands.Add("stoptimer", "")
                            Me.divToUpdate.Add("message", "&nbsp;")
                        End If
                    ' Ids not handled above, such as clicks on controls that need no server
                    ' action, are only logged at debug level.
                    Case Else
                        Utils.Log("Unknown item: " & parts("id"), LogLevel.Debug)
                End Select
            End If

            ' process parameter of slider in tabs
            For Each key As String In parts.Keys
                ' Every posted key is scanned, not just "id". Slider tabs post a key
                ' "sl<Kind>_<serial>..." whose value contains "open" when the user opens the tab.
                ' The matching slider is then rebuilt open with content, or closed without
                ' content, and queued as a div update.
                If Not IsNothing(key) Then
                    If key.StartsWith("slWhiteList") Then
                        Dim sIDStart As String
                        sIDStart = key.Split("_")(1)
                        sValue = parts(key)
                        ' InStr returns 0 when "open" is absent. Any other value, such as a close
                        ' notice, rebuilds the tab closed (Close True).
                        If InStr(sValue, "open") > 0 Then
                            Me.BuildSliderWhiteList(MyBridgesTable.FindByBridgeSerial(sIDStart), True)
                        Else
                            Me.BuildSliderWhiteList(MyBridgesTable.FindByBridgeSerial(sIDStart), True, True)
                        End If
                    End If

                    ' The bridge slider key is "slBridgeMaint_<serial>", matching the id set in
                    ' BuildSliderBridges.
                    If key.StartsWith("slBridgeMaint_") Then
                        Dim sIDStart As String
                        sIDStart = key.Split("_")(1)
                        sValue = parts(key)
                        If InStr(sValue, "open") > 0 Then
                            Me.BuildSliderBridges(MyBridgesTable.FindByBridgeSerial(sIDStart), True)
                        Else
                            Me.BuildSliderBridges(MyBridgesTable.FindByBridgeSerial(sIDStart), True, True)
                        End If
                    End If
                    If key.StartsWith("slLights_") Then
                        Dim sIDStart As String
                        sIDStart = key.Split("_")(1)
                        sValue = parts(key)
                        If InStr(sValue, "open") > 0 Then
                            Me.BuildSliderLights(MyBridgesTable.FindByBridgeSerial(sIDStart), True)
                        Else
                            Me.BuildSliderLights(MyBridgesTable.FindByBridgeSerial(sIDStart), True, True)
                        End If
                    End If
                    If key.StartsWith("slGroups_") Then
                        Dim sIDStart As String
                        sIDStart = key.Split("_")(1)
                        sValue = parts(key)
                        If InStr(sValue, "open") > 0 Then
                            Me.BuildGroupsOverview(MyBridgesTable.FindByBridgeSerial(sIDStart), True)
                        Else
                            Me.BuildGroupsOverview(MyBridgesTable.FindByBridgeSerial(sIDStart), True, True)
                        End If
                    End If
                    ' Group detail keys carry two fields, "slGroupDetail_<serial>_<groupid>", so
                    ' the serial is at index 1 and the group id at index 2.
                    If key.StartsWith("slGroupDetail_") Then
                        Dim sIDStart As String
                        Dim sIdNext As String
                        sIDStart = key.Split("_")(1)
                        sIdNext = key.Split("_")(2)
                        sValue = parts(key)
                        Dim grprow As HueDataSet.MyGroupsTableRow = MyGroupsTable.FindByBridgeSerialID(sIDStart, sIdNext)
                        If InStr(sValue, "open") > 0 Then
                            Me.BuildSliderGroupDetail(grprow, True)
                        Else
                            Me.BuildSliderGroupDetail(grprow, True, True)
                        End If
                    End If
                    If key.StartsWith("slBridgeScenes_") Then
                        Dim sIDStart As String
                        sIDStart = key.Split("_")(1)
                        sValue = parts(key)
                        If InStr(sValue, "open") > 0 Then
                            Me.BuildSliderBridgeScenes(MyBridgesTable.FindByBridgeSerial(sIDStart), True)
                        Else
                            Me.BuildSliderBridgeScenes(MyBridgesTable.FindByBridgeSerial(sIDStart), True, True)
                        End If
                    End If
                    ' Resource links exist only in the cache of Philips bridges. For other bridges
                    ' this key is ignored and no slider is rebuilt.
                    If key.StartsWith("slResourceLink_") Then
                        Dim sIDStart As String
                        sIDStart = key.Split("_")(1)
                        sValue = parts(key)
                        If MyBridgesTable.FindByBridgeSerial(sIDStart).Philips Then
                            If InStr(sValue, "open") > 0 Then
                                Me.BuildSliderResourceLinks(MyBridgesTable.FindByBridgeSerial(sIDStart), True)
                            Else
                                Me.BuildSliderResourceLinks(MyBridgesTable.FindByBridgeSerial(sIDStart), True, True)
                            End If
                        End If
                    End If
                    ' submit name of group
                    If Not IsNothing(key) AndAlso key.StartsWith("ogrplsel") Then
                        'multiselect name
                        Dim bridgeserial As String = key.Split("_")(1)
                        ' The multiselect posts "ogrplsel_<serial>_<groupid>" as its key, matching
                        ' the id set in LightSelector, with the selected items as a
                        ' comma-separated value.
                        Dim grp As String = key.Split("_")(2)
                        Dim values As String = parts(key)
                        Dim oOneValue As String
                        Dim valuelist() As String
                        ' Each entry is read as text, a bar, then a light id, and only the part
                        ' after the bar is kept. For "Desk|3,Hall|5" the group's lights become "3"
                        ' and "5".
                        valuelist = values.Split(",")

                        Dim oRow As HueDataSet.MyGroupsTableRow
                        oRow = MyGroupsTable.FindByBridgeSerialID(bridgeserial, grp)
                        'clear device membership
                        If oRow.Lights IsNot Nothing Then
                            ' The old membership is replaced, not merged. A Nothing list is
                            ' swapped for a new empty list so the Adds below have a target.
                            oRow.Lights.clear()
                        Else
                            oRow.Lights = New List(Of String)
                        End If
                        For Each oLight As String In valuelist
                            oOneValue = oLight.Split("|")(1)
                            oRow.Lights.Add(oOneValue)
                        Next
                        'Commit potential changes
                        oRow.AcceptChanges()
                        ' A placeholder group with ID "new" is created on the bridge with
                        ' BridgeApi.GroupAdd. Devices are then refreshed and the whole groups
                        ' overview is rebuilt, because the group's id and row change. An existing
                        ' group only gets GroupUpdate and a rebuild of its own detail slider.
                        If oRow.ID = "new" Then
                            BridgeApi.GroupAdd(bridgeserial, oRow)
                            oRow.AcceptChanges()
                            HueTools.RefreshDevices(MyBridgesTable.FindByBridgeSerial(bridgeserial))
                            Me.BuildGroupsOverview(MyBridgesTable.FindByBridgeSerial(bridgeserial), True)
                        Else
                            BridgeApi.GroupUpdate(oRow)
                            Me.BuildSliderGroupDetail(oRow, True)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception ends the postback with Nothing, so the base handler is not called and
            ' none of the queued div updates are sent.
            Utils.Log("web Maintenance:" & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Nothing
        End Try
        ' The base call turns the divToUpdate and pageCommands entries queued above into the
        ' postback reply.
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

    ' Build the web page called by HS. 
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
        ' Builds the full page on each request: reset, script flags, header, body, footer, then
        ' BuildPage. Exceptions are logged and returned to HomeSeer as a short "error - " text in
        ' place of the page.
        Dim stb As New StringBuilder
        Dim sPars As String = ""
        Try
            ' Before using each page it must be reset to clear out any controls and scripts from previous use
            Me.reset()

            ' The parameters passed from HomeSeer, parsed into a collection
            Dim parts As Collections.Specialized.NameValueCollection = Nothing

            ' Any supporting javascript libraries that will be loaded into the page header must be registered here
            UsesJqAll = False
            ' Tabs, multiselect, checkbox, spinner and color picker scripts are requested because
            ' the sliders, light selector and buttons built on this page depend on them.
            UsesJqTimePicker = True
            UsesJqDatePicker = False
            UsesjqTimeSpanPicker = True
            UsesjqLocalFileSelector = False
            UsesJqColorPicker = True
            UsesjqBlockUI = False
            UsesjqMultiSelect = True
            UsesjqFileUploader = False
            UsesjqCheckBox = True
            UsesJqTabs = True
            UsesjqDynSpinner = True
            UsesjqScrollingRegion = False
            UsesjqListBox = False

            ' If there are any parameters collect them here.
            ' Most plugin generated pages will have none
            ' Note that some of the built in pages do use parameters
            If queryString <> "" Then
                ' The parsed parameters are not read further in this method.
                parts = HttpUtility.ParseQueryString(queryString)
            End If

            ' When the plugin runs under a named instance, " - <instance>" is appended to the
            ' title passed to the page header.
            If Not Instance = "" Then
                sPars = " - " & Instance
            End If
            ' Add any styles used by your plugin. The HomeSeer HSCF style is a handy starting point
            ' Additional styles can be added after this.
            ' Note that the HSCF style is built-in so 'homeseer.css' and 'hscf.css' do not need to be added again.
            Me.AddHeader(hs.GetPageHeader(pageName, IFACE_NAME & sPars, "", "", False, True, False, False, False))

            ' This is the main content. It will be displayed in the body below the menu.

            stb.Append(clsPageBuilder.DivStart("pluginpage", ""))

            ' A message area for error messages from jquery ajax postback (optional, only needed if using AJAX calls to get data)
            stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            ' The errormessage div is closed right away. It stays an empty target for ajax error
            ' text.
            stb.Append(clsPageBuilder.DivEnd)
            ' automatically update span elements every so many milliseconds using a postback ajax call
            Me.RefreshIntervalMilliSeconds = 3000

            ' Registers the postback of "id=timer" every RefreshIntervalMilliSeconds (3000 ms).
            ' postBackProc uses it to clear status messages.
            stb.Append(Me.AddAjaxHandlerPost("id=timer", pageName))

            ' When WEBCheckUserRights reports guest rights, only a refusal text is shown and no
            ' maintenance content or delete buttons are built.
            If hs.WEBCheckUserRights(USER_GUEST) Then
                stb.Append("Access not allowed, please check back with authorised user")
            Else
                stb.Append(Me.BuildContent)
            End If

            stb.Append(clsPageBuilder.DivEnd)

            Me.AddBody(stb.ToString)

            ' return the full page
            Me.AddFooter(hs.GetPageFooter(False))
            ' The footer was added explicitly above, so the builder's default footer is suppressed
            ' to avoid a second one.
            Me.suppressDefaultFooter = True

            Return Me.BuildPage()

        Catch ex As Exception
            Utils.Log("Error building page creativity: " & ex.Message, LogLevel.Normal)
            ' Err.Description gives the same error text as ex.Message here.
            Return "error - " & Err.Description
        End Try
    End Function

    ''' <summary>
    ''' Wraps the page content in a table. The div with id "message" in the first row is where
    ''' PostMessage writes and the timer clears.
    ''' </summary>
    Public Function BuildContent() As String
        Try
            Dim cSensor As New SensorConfig
            Dim stBldr As New StringBuilder
            Dim sName As String = ""

            stBldr.Append(" <table border='0' cellpadding='0' cellspacing='0' width='1000'>")

            stBldr.Append(" <tr><td colspan='4' align='center' style='color:#FF0000; font-size:14pt; height:30px;'><strong>" _
                            & "<div id='message'>&nbsp;</div></strong></tr>")
            stBldr.Append("<tr ><td class='tableheader' colspan='8' >Bridge maintenance</td></tr>")
            ' Until PluginInited is set, only a not-ready notice is shown and no bridge data is
            ' read, so the slider builders do not touch caches that may not be filled yet.
            If Not PluginInited Then
                stBldr.Append("  <tr><td class='tablecolumn' width='270'>Plugin is not in ready state, bridge unreachable?</td></tr>")
            Else
                stBldr.Append(" <tr><td  colspan='8'><p style='color:red;font-size:140%;'><u>Warning!!</u> </p></td></tr>")
                stBldr.Append(" <tr><td colspan='8' ><p style='color:blue;font-size:100%;'>Removing whitelist (Userlist) entries can cause apps to stop working until reregistered to a bridge. <br> ")
                stBldr.Append(" Removing bridge scenes here will also remove them for all other apps </p> </td></tr>")
                stBldr.Append(" <tr><td colspan='8'><p style='color:brown;font-size:120%;'>In short, there is no backup when you delete any entry on this page, use it with care! </p></td></tr>")
                ' Below the warnings, one collapsible section per registered bridge is embedded,
                ' built by BuildBridgeOverview.
                stBldr.Append("  <tr><td class='tablecolumn' colspan='8'>" & Me.BuildBridgeOverview() & "</td></tr>")
            End If
            stBldr.Append(" </table>")
            Return stBldr.ToString
        Catch ex As Exception
            Utils.Log("web Maintenance:" & ex.Message, LogLevel._Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one div per registered bridge, each holding that bridge's top-level slider.
    ''' Rebuilding is accepted but not read here.
    ''' </summary>
    Public Function BuildBridgeOverview(Optional ByVal Rebuilding As Boolean = False) As String
        Dim str As New StringBuilder
        Try
            For Each BridgeRow As HueDataSet.MyBridgesTableRow In MyBridges.GetRegisteredBridges
                ' The container id runs the serial through CtrlName, giving
                ' "Bridge_<CtrlName(serial)>_div".
                str.Append(DivStart("Bridge_" & HueTools.CtrlName(BridgeRow.BridgeSerial) & "_div", ""))
                ' With exactly one registered bridge, its slider is built open (Close False). With
                ' two or more, every bridge slider starts closed, so the page opens with only the
                ' bridge headings.
                str.Append(Me.BuildSliderBridges(BridgeRow, False, IIf(MyBridges.GetRegisteredBridges.Count = 1, False, True)))
                If TrSwitchAll.TraceVerbose Then Utils.Log("-A- Build slider bridges for " & BridgeRow.Name, LogLevel.Verbose)

                str.Append(DivEnd())
            Next

            Return str.ToString
        Catch ex As Exception
            Utils.Log("web Maintenance:" & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds the per-bridge slider: a usage summary followed by nested sliders for lights, groups,
    ''' bridge scenes, the whitelist and, on Philips bridges, resource links. Each nested slider
    ''' sits in a "sl&lt;Kind&gt;_&lt;serial&gt;_div" container, the same id its own builder
    ''' replaces when it rebuilds.
    ''' </summary>
    Public Function BuildSliderBridges(ByRef Bridgerow As HueDataSet.MyBridgesTableRow, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Close As Boolean = False) As String
        Dim stSliderContent As String
        Dim stHead As String = ""
        Dim SliderTab As New clsJQuery.jqSlidingTab("BridgeMaint_" & Bridgerow.BridgeSerial, PageName, False)
        Try
            ' Both branches of the Or require Not Close, so the tab is open exactly when Close is
            ' False, whatever Rebuilding is.
            If (Rebuilding And Not Close) Or (Not Rebuilding And Not Close) Then
                SliderTab.initiallyOpen = True
            Else
                SliderTab.initiallyOpen = False
            End If
            SliderTab.id = "slBridgeMaint_" & Bridgerow.BridgeSerial
            SliderTab.debug = True
            SliderTab.callGetOnOpenClose = False

            If SliderTab.initiallyOpen Then
                If TrSwitchAll.TraceVerbose Then Utils.Log("-B- Opening slider bridge for " & Bridgerow.Name, LogLevel.Verbose)
                ' Content is only generated for an open tab. A closed tab carries just its name,
                ' and opening it later goes through the postback key loop.
                SliderTab.tab.AddContent(DivStart("Overview_" & Bridgerow.BridgeSerial & "__div", ""))

                SliderTab.tab.AddContent(" <table border='0' cellpadding='0' cellspacing='0' width='980'>")

                SliderTab.tab.AddContent("<tr><td height='10' colspan='6'>  </td></tr> ")
                ' Philips bridges show each count followed by the "available" value from the
                ' bridge cache capabilities in brackets. For example, 12 lights with 38 available
                ' shows "Lights: 12(38)". Other bridges show plain counts from the local tables.
                If Bridgerow.Philips Then
                    SliderTab.tab.AddContent("<tr><td height='10' colspan='6'> <b>usage (leftover) on this bridge: </td></tr> <tr><td height='10'>")
                    SliderTab.tab.AddContent("<b>Lights:</b> " & HueBridgeCaches(Bridgerow.BridgeSerial).lights.Count _
                                             & "(" & HueBridgeCaches(Bridgerow.BridgeSerial).capabilities.lights.available & ")" _
                                             & " -- <b>Groups:</b> " & MyGroupsTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'").Count _
                                             & "(" & HueBridgeCaches(Bridgerow.BridgeSerial).capabilities.groups.available & ")" _
                                             & " -- <b>Scenes:</b> " & MyBridgeSceneTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'").Count _
                                             & "(" & HueBridgeCaches(Bridgerow.BridgeSerial).capabilities.scenes.available & ")" _
                                             & " (lightstates: " & HueBridgeCaches(Bridgerow.BridgeSerial).capabilities.scenes.lightstates.available & ")" _
                                             & " <BR>-- <b>Sensors:</b> " & MySensorsTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'").Count _
                                             & "(" & HueBridgeCaches(Bridgerow.BridgeSerial).capabilities.sensors.available & ")" _
                                             & " (zzl: " & HueBridgeCaches(Bridgerow.BridgeSerial).capabilities.sensors.zll.available _
                                             & " zgp: " & HueBridgeCaches(Bridgerow.BridgeSerial).capabilities.sensors.zgp.available _
                                             & " clip: " & HueBridgeCaches(Bridgerow.BridgeSerial).capabilities.sensors.clip.available & ")" _
                                             & " -- <b>rules:</b> " & MyRulesTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'").Count _
                                             & "(" & HueBridgeCaches(Bridgerow.BridgeSerial).capabilities.rules.available & ")" _
                          & " (actions: " & HueBridgeCaches(Bridgerow.BridgeSerial).capabilities.rules.actions.available & ")" _
                        & "<br>")
                Else
                    ' Without capability data, each count is the number of rows in the local table
                    ' whose bridgeserial matches this bridge.
                    SliderTab.tab.AddContent("<tr><td height='10' colspan='6'> <b>used on this bridge: </td></tr> <tr><td height='10'> ")
                    Dim stext As String
                    stext = "<b>Lights:</b> " & MyLightsTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'").Count _
                                             & " -- <b>Groups:</b> " & MyGroupsTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'").Count _
                                             & " -- <b>Scenes:</b> " & MyBridgeSceneTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'").Count _
                                             & " -- <b>Sensors:</b> " & MySensorsTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'").Count _
                                             & " -- <b>rules:</b> " & MyRulesTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'").Count _
                                             & "<br>"
                    SliderTab.tab.AddContent(stext)

                End If
                SliderTab.tab.AddContent("&nbsp</td></tr>")
                SliderTab.tab.AddContent("<tr><td>")
                ' The nested sliders are called with Rebuilding left False, so each starts closed
                ' and queues no div update. Their contents are produced only when the user opens
                ' them and the postback rebuilds them.
                SliderTab.tab.AddContent(DivStart("slLights_" & Bridgerow.BridgeSerial & "_div", ""))
                SliderTab.tab.AddContent(Me.BuildSliderLights(Bridgerow, False))
                SliderTab.tab.AddContent(DivEnd())
                SliderTab.tab.AddContent("</td></tr><tr><td>")
                SliderTab.tab.AddContent(DivStart("slGroups_" & Bridgerow.BridgeSerial & "_div", ""))
                SliderTab.tab.AddContent(Me.BuildGroupsOverview(Bridgerow))
                SliderTab.tab.AddContent(DivEnd())
                SliderTab.tab.AddContent("</td></tr><tr><td>")
                SliderTab.tab.AddContent(DivStart("slBridgeScenes_" & Bridgerow.BridgeSerial & "_div", ""))
                SliderTab.tab.AddContent(Me.BuildSliderBridgeScenes(Bridgerow))
                SliderTab.tab.AddContent(DivEnd())
                SliderTab.tab.AddContent("</td></tr><tr><td>")
                SliderTab.tab.AddContent(DivStart("slWhiteList_" & Bridgerow.BridgeSerial & "_div", ""))
                SliderTab.tab.AddContent(Me.BuildSliderWhiteList(Bridgerow))
                SliderTab.tab.AddContent(DivEnd())
                ' The resource link slider is added only for Philips bridges, matching the Philips
                ' check in postBackProc.
                If Bridgerow.Philips Then
                    SliderTab.tab.AddContent("</td></tr><tr><td>")
                    SliderTab.tab.AddContent(DivStart("slResourceLink_" & Bridgerow.BridgeSerial & "_div", ""))
                    SliderTab.tab.AddContent(Me.BuildSliderResourceLinks(Bridgerow))
                    SliderTab.tab.AddContent(DivEnd())
                End If

                SliderTab.tab.AddContent("</td></tr><tr><td>")
                SliderTab.tab.AddContent("</tr>")
                SliderTab.tab.AddContent("</table>")
                SliderTab.tab.AddContent(DivEnd())

                ' The open-state heading is wrapped in a span whose id derives from the serial and
                ' bridge name through CtrlName.
                stHead = SpanStart("SpanRule" & CtrlName(Bridgerow.BridgeSerial & "_" & Bridgerow.Name), "style='width=50%;'")

                stHead &= "Bridge " & MyBridgesTable.FindByBridgeSerial(Bridgerow.BridgeSerial).Name

                stHead &= SpanEnd()
                SliderTab.tab.tabName.Selected = stHead
            End If

            SliderTab.toolTip = "Click to open this group"
            ' The name is looked up again by serial in MyBridgesTable instead of being read from
            ' Bridgerow.
            SliderTab.tab.name = "Bridge " & MyBridgesTable.FindByBridgeSerial(Bridgerow.BridgeSerial).Name
            SliderTab.tab.tabName.Unselected = "Bridge " & MyBridgesTable.FindByBridgeSerial(Bridgerow.BridgeSerial).Name

            stSliderContent = SliderTab.Build()

            ' Only rebuilds queue their HTML for the "Bridge_<serial>_div" container. On first
            ' page build the returned string is embedded by the caller.
            If Rebuilding Then
                Me.divToUpdate.Add("Bridge_" & Bridgerow.BridgeSerial & "_div", stSliderContent)
            End If
            Return (stSliderContent)
        Catch ex As Exception
            Utils.Log("web Maintenance:" & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the bridge's registered users (whitelist) with creation and last-use times and a
    ''' delete button each. The entry whose key equals the bridge row's User gets a marker instead
    ''' of a button.
    ''' </summary>
    Public Function BuildSliderWhiteList(ByVal Bridgerow As HueDataSet.MyBridgesTableRow, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Close As Boolean = False) As String
        Dim stSliderContent As String
        Dim stHead As String = ""
        Dim oList As Dictionary(Of String, whitelist)
        ' The whitelist comes from the Philips cache or the DeConz cache depending on the bridge's
        ' Philips flag. Both expose config.whitelist keyed by user id.
        oList = If(Bridgerow.Philips, HueBridgeCaches(Bridgerow.BridgeSerial).config.whitelist, DeConzBridgeCaches(Bridgerow.BridgeSerial).config.whitelist)

        Dim SliderTab As New clsJQuery.jqSlidingTab("slWhiteList_" & Bridgerow.BridgeSerial, PageName, False)
        Try

            ' Unlike the bridge slider, this tab opens only on a rebuild without Close, so the
            ' first page build always shows it closed.
            If Rebuilding And Not Close Then
                SliderTab.initiallyOpen = True
            Else
                SliderTab.initiallyOpen = False
            End If

            SliderTab.id = "slWhiteList_" & Bridgerow.BridgeSerial
            SliderTab.debug = True
            SliderTab.callGetOnOpenClose = False

            If SliderTab.initiallyOpen Then
                SliderTab.tab.AddContent(DivStart("Overview_" & Bridgerow.BridgeSerial & "__div", ""))
                '  RENDER THE DEVICE OVERVIEW TABLE
                SliderTab.tab.AddContent(" <table border='0' cellpadding='0' cellspacing='0' width='700'>")
                'Column headers
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>User name </b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Creation date </b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Last used </b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Delete </b></td> </tr>")
                ' One row per whitelist entry, in the dictionary's key order.
                For Each oItem As String In oList.Keys
                    SliderTab.tab.AddContent("<tr><b><td class='tablecellinside'>")
                    SliderTab.tab.AddContent(oList(oItem).name)
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    ' The date-time separator "T" is shown as " at ", so "…T12:30:00" reads "… at
                    ' 12:30:00".
                    SliderTab.tab.AddContent(oList(oItem).create_date.Replace("T", " at "))
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    SliderTab.tab.AddContent(oList(oItem).last_use_date.Replace("T", " at "))
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    ' A user whose key matches Bridgerow.User gets no delete button. Other entries
                    ' named "LanvalinHue" also get a "Could be deleted" note in front of their
                    ' button.
                    If oItem <> Bridgerow.User Then
                        If oList(oItem).name = "LanvalinHue" Then SliderTab.tab.AddContent("Could be deleted")
                        SliderTab.tab.AddContent(Me.BuildButton("UserDelete_" & Bridgerow.BridgeSerial & "_" & oItem, "Delete user"))
                    Else
                        SliderTab.tab.AddContent("<b> *used by LanvalinHue*</b> ")
                    End If
                    SliderTab.tab.AddContent("</td ></tr>")
                Next
                SliderTab.tab.AddContent("</td></tr><tr><td class='tablecelllast' height='30' colspan='4'> </td>")
                SliderTab.tab.AddContent("</tr>")
                SliderTab.tab.AddContent("</table>")
                SliderTab.tab.AddContent(DivEnd())

                stHead = SpanStart("SpanRule" & CtrlName(Bridgerow.BridgeSerial & "_" & Bridgerow.Name), "style='width=50%;'")

                ' The open heading shows the number of whitelist entries. The unselected name
                ' below repeats it, and stHead is empty there when the tab is closed.
                stHead &= " Userlist: " & oList.Count & " users (apps)"

                stHead &= SpanEnd()
                SliderTab.tab.tabName.Selected = stHead
            End If

            SliderTab.toolTip = "Click to open this group"
            ' The tab name shows the whitelist count whether the tab is open or closed.
            SliderTab.tab.name = " Userlist: " & oList.Count & " users (apps)"
            SliderTab.tab.tabName.Unselected = stHead & " Userlist: " & oList.Count & " users (apps)"

            stSliderContent = SliderTab.Build()

            ' On rebuild, the whole slider replaces the "slWhiteList_<serial>_div" container that
            ' BuildSliderBridges wraps around it.
            If Rebuilding Then
                Me.divToUpdate.Add("slWhiteList_" & Bridgerow.BridgeSerial & "_div", stSliderContent)
            End If
            Return (stSliderContent)
        Catch ex As Exception
            Utils.Log("Web Maintenance:" & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists the lights of one bridge, sorted by name. Each row shows a delete button, linked
    ''' device references, reachability, model, manufacturer, the groups containing the light and
    ''' the scenes in MyScenesTable that act on it.
    ''' </summary>
    Public Function BuildSliderLights(ByRef Bridgerow As HueDataSet.MyBridgesTableRow, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Close As Boolean = False) As String
        Dim stSliderContent As String
        Dim stHead As String = ""
        ' Rows are read before the Try, so the count in the tab name is available whether or not
        ' the tab is open.
        Dim Rows() As HueDataSet.MyLightsTableRow = MyLightsTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'", "name")
        'Create tabs per bridge
        Dim SliderTab As New clsJQuery.jqSlidingTab("slLights_" & Bridgerow.BridgeSerial, PageName, False)
        Try

            ' Open only when rebuilding without Close, so the nested lights tab starts closed
            ' inside the bridge slider.
            If Rebuilding And Not Close Then
                SliderTab.initiallyOpen = True
            Else
                SliderTab.initiallyOpen = False
            End If
            SliderTab.id = "slLights_" & Bridgerow.BridgeSerial
            SliderTab.debug = True
            SliderTab.callGetOnOpenClose = False
            If TrSwitchAll.TraceVerbose Then Utils.Log("-C- Build slider lights for " & Bridgerow.Name & " lightrows found = " & Rows.Count, LogLevel.Verbose)

            If SliderTab.initiallyOpen Then
                SliderTab.tab.AddContent(DivStart("OverviewLights_" & Bridgerow.BridgeSerial & "__div", ""))
                SliderTab.tab.AddContent("You can remove lights here. Just be sure you do not need them on this bridge anymore.<br> Devices and bridge lights will be cleared if you choose to delete them")
                SliderTab.tab.AddContent("<br>If a light is removed but not from the bridges zigbee network, it will be found with a new scan for lights from the bridge")

                '  RENDER THE DEVICE OVERVIEW TABLE
                SliderTab.tab.AddContent(" <table border='0' cellpadding='0' cellspacing='0' width='980'>")
                SliderTab.tab.AddContent("<tr>")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Light name </b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Refs</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Uniqueid</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Reach</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Model/TypsType</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>manufacturer</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>member group</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>in use LanvalinHue Scene</b></td></b></tr> ")
                ' Each light produces one table row. Its delete button id ends in
                ' "_<serial>_<lightid>", which the oLightDelete_ case splits apart again.
                For Each Lightrow As HueDataSet.MyLightsTableRow In Rows
                    SliderTab.tab.AddContent("<tr><td class='tablecellinside'  height='30'>")
                    SliderTab.tab.AddContent(Lightrow.Name & Me.BuildButton("LightDelete_" & Bridgerow.BridgeSerial & "_" & Lightrow.ID, "Delete light"))
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    ' References equal to 0 are left out. For example, Ref 101 and RefHue 103 with
                    ' RefCT and RefSat at 0 show "101<br>Hue: 103".
                    SliderTab.tab.AddContent(If(Lightrow.Ref <> 0, Lightrow.Ref, ""))
                    SliderTab.tab.AddContent(If(Lightrow.RefCT <> 0, "<br>CT : " & Lightrow.RefCT, ""))
                    SliderTab.tab.AddContent(If(Lightrow.RefHue <> 0, "<br>Hue: " & Lightrow.RefHue, ""))
                    SliderTab.tab.AddContent(If(Lightrow.RefSat <> 0, "<br>Sat: " & Lightrow.RefSat, ""))
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    SliderTab.tab.AddContent(Lightrow.Uniqueid)
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    ' Reach shows "?" when the row has no state object, otherwise "yes" or "no"
                    ' from state.reachable.
                    SliderTab.tab.AddContent(If(Not Lightrow.state Is Nothing, If(Lightrow.state.reachable, "yes", "no"), "?"))
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    SliderTab.tab.AddContent(Lightrow.Modelid & "<br>" & Lightrow.Type)
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    SliderTab.tab.AddContent(Lightrow.manufacturername)
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    Dim sResult As String = ""
                    ' Scans every group on the light's bridge and collects the names of those
                    ' whose Lights list contains this light's id, joined with <BR>.
                    For Each gr As HueDataSet.MyGroupsTableRow In MyGroupsTable.Select("bridgeserial='" & Lightrow.BridgeSerial & "'")
                        For Each id As String In gr.Lights
                            ' The single-line If pairs its Else with the inner If: the first match
                            ' sets the name, and later matches append "<BR>" and the name.
                            If id = Lightrow.ID Then If sResult = "" Then sResult = gr.Name Else sResult = sResult & "<BR>" & gr.Name
                        Next
                    Next
                    SliderTab.tab.AddContent(sResult)
                    'Show if any scene (LanvalinHue created) contains the light
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    ' The light is identified across bridges by serial plus id, the same pair that
                    ' scene details store in their IDSet.
                    Dim LookLight As New IDKey With {.BridgeSerial = Bridgerow.BridgeSerial, .ID = Lightrow.ID}
                    Dim sResultScene As String = ""
                    For Each oScene As HueDataSet.MyScenesTableRow In MyScenesTable.Rows
                        For Each LightSceneDetail As SceneDetail In oScene.SceneSet.Values
                            If LightSceneDetail.IDSet Is Nothing Then Continue For

                            For Each key As IDKey In LightSceneDetail.IDSet
                                ' A scene is listed when one of its details has LightAction set
                                ' and an IDSet key with both this bridge serial and this light id.
                                ' A scene that matches through several details or keys is listed
                                ' once per match.
                                If Not (LookLight.BridgeSerial <> key.BridgeSerial OrElse LookLight.ID <> key.ID) AndAlso LightSceneDetail.LightAction Then
                                    If sResultScene = "" Then sResultScene = oScene.Name Else sResultScene = sResultScene & "<BR> " & oScene.Name
                                End If
                            Next
                        Next
                    Next
                    SliderTab.tab.AddContent(sResultScene)

                Next
                SliderTab.tab.AddContent("</td></tr><tr><td class='tablecelllast' height='30' colspan='12'> </td>")
                SliderTab.tab.AddContent("</tr>")
                SliderTab.tab.AddContent("</table>")
                SliderTab.tab.AddContent(DivEnd())

                ' The open heading and both tab names show the number of light rows for this
                ' bridge.
                stHead = SpanStart("SpanRule" & CtrlName(Bridgerow.BridgeSerial & "_" & Bridgerow.Name), "style='width=50%;'")

                stHead &= "Lights on Bridge (" & Rows.Count & ")"
                stHead &= SpanEnd()

                SliderTab.tab.tabName.Selected = stHead
            End If

            SliderTab.toolTip = "Click to open this group"
            SliderTab.tab.name = "Lights on Bridge (" & Rows.Count & ")"
            SliderTab.tab.tabName.Unselected = "Lights on Bridge (holding " & Rows.Count & " lights)"

            stSliderContent = SliderTab.Build()

            If Rebuilding Then
                Me.divToUpdate.Add("slLights_" & Bridgerow.BridgeSerial & "_div", stSliderContent)
            End If
            Return (stSliderContent)
        Catch ex As Exception
            Utils.Log("web Maintenance:" & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the bridge's groups, each in its own collapsible detail slider. An add button in the
    ''' open heading creates a new group.
    ''' </summary>
    Public Function BuildGroupsOverview(ByVal Bridgerow As HueDataSet.MyBridgesTableRow, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Close As Boolean = False) As String
        Dim stSliderContent As String
        Dim stHead As String = ""
        ' With HideSensorGroups set, the select keeps only groups whose devicemembership is null.
        ' The loop below also skips rows whose devicemembership is a non-empty string.
        Dim Rows() As HueDataSet.MyGroupsTableRow = If(HideSensorGroups, MyGroupsTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "' and devicemembership is null", "name"),
                    MyGroupsTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'", "name"))
        'Create tabs per bridge
        Dim SliderTab As New clsJQuery.jqSlidingTab("slGroups_" & Bridgerow.BridgeSerial, PageName, False)
        Try

            If Rebuilding And Not Close Then
                SliderTab.initiallyOpen = True
            Else
                SliderTab.initiallyOpen = False
            End If
            SliderTab.id = "slGroups_" & Bridgerow.BridgeSerial
            SliderTab.debug = True
            SliderTab.callGetOnOpenClose = False

            If SliderTab.initiallyOpen Then
                SliderTab.tab.AddContent("You can edit, add and remove groups here. You have complete control over the name and assigned lights in a group.<br> Devices and bridge groups will be cleared if you choose to delete them")

                '  RENDER THE DEVICE OVERVIEW TABLE
                For Each Grouprow As HueDataSet.MyGroupsTableRow In Rows
                    ' This second check repeats the filter on each row, so a row the select let
                    ' through with a non-empty devicemembership is still left out.
                    If HideSensorGroups And Grouprow.devicemembership <> "" Then
                        Continue For
                    End If
                    SliderTab.tab.AddContent(DivStart("slGroupDetail_" & Grouprow.BridgeSerial & "_" & Grouprow.ID & "_div", ""))
                    ' Groups are built closed, except a placeholder group with ID "new", which is
                    ' built open with Rebuilding True. That also queues an update of its own
                    ' "slGroupDetail_..._div" container.
                    SliderTab.tab.AddContent(Me.BuildSliderGroupDetail(Grouprow, If(Grouprow.ID = "new", True, False)))
                    SliderTab.tab.AddContent(DivEnd())
                Next

                stHead = SpanStart("SpanRule" & CtrlName(Bridgerow.BridgeSerial & "_" & Bridgerow.Name), "style='width=50%;'")
                ' The button name "GroupAdd_<serial>" gets the add image in BuildButton and posts
                ' back as "oGroupAdd_<serial>".
                stHead &= Me.BuildButton("GroupAdd_" & Bridgerow.BridgeSerial, "")
                stHead &= "Groups on Bridge (" & Rows.Count & ")"
                stHead &= SpanEnd()

                SliderTab.tab.tabName.Selected = stHead
            End If

            SliderTab.toolTip = "Click to open this group"
            SliderTab.tab.name = "Groups on Bridge (" & Rows.Count & ")"
            SliderTab.tab.tabName.Unselected = "Groups on Bridge (holding " & Rows.Count & " groups)"
            stSliderContent = SliderTab.Build()

            If Rebuilding Then
                Me.divToUpdate.Add("slGroups_" & Bridgerow.BridgeSerial & "_div", stSliderContent)
            End If

            Return (stSliderContent)
        Catch ex As Exception
            Utils.Log("web Maintenance:" & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one group's slider. The open content is a grid of the group's lights, seven cells per
    ''' row, with per-light remove buttons, a light selector cell and yellow padding cells. The
    ''' heading holds a rename textbox and, where allowed, a delete-group button.
    ''' </summary>
    Public Function BuildSliderGroupDetail(ByVal Grouprow As HueDataSet.MyGroupsTableRow, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Close As Boolean = False) As String
        Dim stSliderContent As String
        Dim stHead As String = ""
        ' The slider object's name goes through CtrlName, while its id below uses the raw
        ' "slGroupDetail_<serial>_<groupid>" that postBackProc parses.
        Dim SliderTab As New clsJQuery.jqSlidingTab(CtrlName("slGroupDetail_" & Grouprow.BridgeSerial & "_" & Grouprow.ID), PageName, False)
        Try

            If Rebuilding And Not Close Then
                SliderTab.initiallyOpen = True
            Else
                SliderTab.initiallyOpen = False
            End If
            SliderTab.id = "slGroupDetail_" & Grouprow.BridgeSerial & "_" & Grouprow.ID
            SliderTab.debug = True
            SliderTab.callGetOnOpenClose = False
            If SliderTab.initiallyOpen Then
                stHead = SpanStart("SpanRule" & CtrlName(Grouprow.BridgeSerial & "_" & Grouprow.ID), "style='width=50%;'")

                Dim sNameStyle As String = " style='font-size:10pt; width: 120px; vertical-align: middle; border:2px solid #dddddd; border-style: outset; color:#333333; height:20px; ' "
                Dim i As Integer = 0
                ' SkipNew is True when the group ID is "0", or when the bridge is Philips and the
                ' type is "LightSource" or "Luminaire". Such groups get neither a delete button
                ' nor a light selector. For a non-Philips "Luminaire" group with ID "5", SkipNew
                ' is False.
                Dim SkipNew As Boolean = If(Not Grouprow.ID = "0" AndAlso
                        (Not Grouprow.MyBridgesTableRow.Philips OrElse Not Grouprow.Type = "LightSource") AndAlso
                        (Not Grouprow.MyBridgesTableRow.Philips OrElse Not Grouprow.Type = "Luminaire"), False, True)
                ' The double underscore after DeleteGrp is what makes splitID(1) hold the serial
                ' in the oDeleteGrp_ handler.
                If Not SkipNew Then
                    SliderTab.tab.AddContent(Me.BuildButton("DeleteGrp__" & Grouprow.BridgeSerial & "_" & Grouprow.ID, ""))
                End If
                SliderTab.tab.AddContent("<table><tr>")
                If Not Grouprow.Lights Is Nothing Then
                    ' After the loop, i equals the number of lights, because VB leaves a For
                    ' variable one past its end value. It stays 0 when Lights is Nothing. The code
                    ' below relies on this count.
                    For i = 0 To Grouprow.Lights.Count - 1
                        SliderTab.tab.AddContent("<td class='tablecellinside' " & sNameStyle & " colspan='1'>")
                        SliderTab.tab.AddContent(MyLightsTable.FindByBridgeSerialID(Grouprow.BridgeSerial, Grouprow.Lights(i)).Name)
                        ' The per-light remove button is left out for group ID "0" and for types
                        ' "LightSource" and "Luminaire", on any bridge type.
                        If Not Grouprow.ID = "0" And Grouprow.Type <> "LightSource" And Grouprow.Type <> "Luminaire" Then SliderTab.tab.AddContent(Me.BuildButton("DeleteGrLight__" & Grouprow.BridgeSerial & "_" & Grouprow.ID & "_" & Grouprow.Lights(i), ""))
                        SliderTab.tab.AddContent("</td>")
                        ' A new row starts after every seventh light, except after the last light.
                        ' With 7 lights there is no break inside the loop; the break comes below
                        ' if the selector follows.
                        If ((i + 1) Mod 7 = 0) And (i + 1 < Grouprow.Lights.Count) Then
                            SliderTab.tab.AddContent("</tr><tr>")
                        End If
                    Next
                End If
                If Not SkipNew Then
                    ' If the lights already fill whole rows, the selector starts a new row. With 7
                    ' lights, i is 7, so a row break is added, the selector becomes cell 8 and i
                    ' becomes 8.
                    If i > 0 AndAlso i Mod 7 = 0 Then
                        SliderTab.tab.AddContent("</tr><tr>")
                    End If
                    SliderTab.tab.AddContent("<td>" & Me.LightSelector(Grouprow) & "</td>")
                    i += 1
                End If
                ' Pads the last row to seven cells. For 3 lights plus the selector, i is 4 and
                ' three empty cells are added. For 7 lights plus the selector, i is 8 and six are
                ' added.
                If i Mod 7 <> 0 Then
                    For k As Integer = 1 To 7 - (i Mod 7)
                        SliderTab.tab.AddContent("<td class='tablecellinside' style='font-size:10pt; width: 120px; vertical-align: middle; border:2px solid #dddddd; background-color:#FFFF99; color:#333333; height:20px; '  colspan='1'></td>")
                    Next
                End If
                SliderTab.tab.AddContent("</tr></table>")

                Dim sName As String
                stHead = SpanStart("SpanRule" & CtrlName(Grouprow.BridgeSerial & "_" & Grouprow.ID), "style='width=50%;'")

                ' Group "0" gets a fixed heading without a textbox. Other groups get a rename
                ' textbox whose control posts back as "oGroupName_<serial>_<groupid>".
                If Grouprow.ID = "0" Then
                    sName = "Group " & " " & Grouprow.Name & " --- static group: cannot be changed "
                Else
                    ' The textbox starts with the current group name, at size 20.
                    sName = "Group  " & Me.BuildTextbox("GroupName_" & Grouprow.BridgeSerial & "_" & Grouprow.ID, Grouprow.Name, 20) _
                    & " of type: " & Grouprow.Type
                    If Grouprow.Type = "LightSource" OrElse Grouprow.Type = "Luminaire" Then
                        sName &= " -- selected Lights cannot change "
                    End If
                End If

                stHead &= sName

                stHead &= SpanEnd()

                SliderTab.tab.tabName.Selected = stHead
            End If

            SliderTab.toolTip = "Click to open this group"
            ' The tab name goes through CtrlName, while the unselected caption shows the plain
            ' group name.
            SliderTab.tab.name = "Group " & CtrlName(Grouprow.Name)
            SliderTab.tab.tabName.Unselected = "Group " & Grouprow.Name
            stSliderContent = SliderTab.Build()

            If Rebuilding Then
                ' The container id is built from the serial of the group's parent bridge row,
                ' matching the div that BuildGroupsOverview wraps around each group.
                Me.divToUpdate.Add("slGroupDetail_" & Grouprow.MyBridgesTableRow.BridgeSerial & "_" & Grouprow.ID & "_div", stSliderContent)
            End If

            Return (stSliderContent)
        Catch ex As Exception
            Utils.Log("web Maintenance group:" & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists the scenes stored on one bridge, sorted by name, with version, owning app, lights,
    ''' last update and recycle flag. A delete button appears unless the scene is locked.
    ''' </summary>
    Public Function BuildSliderBridgeScenes(ByVal Bridgerow As HueDataSet.MyBridgesTableRow, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Close As Boolean = False) As String
        Dim stSliderContent As String
        Dim stHead As String = ""
        ' Rows are read before the Try, so the scene count in the tab name is available even when
        ' the tab is closed.
        Dim Rows() As HueDataSet.MyBridgeSceneTableRow = MyBridgeSceneTable.Select("bridgeserial='" & Bridgerow.BridgeSerial & "'", "name")
        'Create tabs per bridge
        Dim SliderTab As New clsJQuery.jqSlidingTab("slBridgeScenes_" & Bridgerow.BridgeSerial, PageName, False)
        Try

            If Rebuilding And Not Close Then
                SliderTab.initiallyOpen = True
            Else
                SliderTab.initiallyOpen = False
            End If
            SliderTab.id = "slBridgeScenes_" & Bridgerow.BridgeSerial
            SliderTab.debug = True
            SliderTab.callGetOnOpenClose = False

            If SliderTab.initiallyOpen Then
                SliderTab.tab.AddContent(DivStart("OverviewScenes_" & Bridgerow.BridgeSerial & "__div", ""))

                '  RENDER THE DEVICE OVERVIEW TABLE
                SliderTab.tab.AddContent(" <table border='0' cellpadding='0' cellspacing='0' width='980'>")
                SliderTab.tab.AddContent("<tr>")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Scene name </b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Version</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Owner (app)</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Lights</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Last update</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>can recycle</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>in use rule/schedule</b></td></b></tr> ")
                For Each BridgeScene As HueDataSet.MyBridgeSceneTableRow In Rows
                    SliderTab.tab.AddContent("<tr><td class='tablecellinside'  height='30'>")
                    SliderTab.tab.AddContent(BridgeScene.name)
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    SliderTab.tab.AddContent(" V" & BridgeScene.version)
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    ' The owner id is resolved to an app name through the whitelist of the
                    ' matching cache, Philips or DeConz. Ids not in the whitelist are shown as an
                    ' orphan together with the raw id.
                    If Bridgerow.Philips Then
                        If HueBridgeCaches(Bridgerow.BridgeSerial).config.whitelist.ContainsKey(BridgeScene.owner) Then
                            SliderTab.tab.AddContent("Owner:" & HueBridgeCaches(Bridgerow.BridgeSerial).config.whitelist(BridgeScene.owner).name)
                        Else
                            SliderTab.tab.AddContent("Owner:<Orphan>  " & BridgeScene.owner)
                        End If
                    Else
                        If DeConzBridgeCaches(Bridgerow.BridgeSerial).config.whitelist.ContainsKey(BridgeScene.owner) Then
                            SliderTab.tab.AddContent("Owner:" & DeConzBridgeCaches(Bridgerow.BridgeSerial).config.whitelist(BridgeScene.owner).name)
                        Else
                            SliderTab.tab.AddContent("Owner:<Orphan>  " & BridgeScene.owner)
                        End If
                    End If

                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    ' Light lists and last update times are shown only for scenes with version 2
                    ' or higher. Older versions show "N/A". Each light id is turned into its name
                    ' through MyLightsTable.
                    If BridgeScene.version >= 2 Then
                        Dim tt As String = ""
                        For Each light In BridgeScene.lights
                            tt &= MyLightsTable.FindByBridgeSerialID(Bridgerow.BridgeSerial, light).Name & ", "
                        Next
                        SliderTab.tab.AddContent(tt)
                    Else
                        SliderTab.tab.AddContent("N/A")
                    End If

                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    SliderTab.tab.AddContent(If(BridgeScene.version >= 2, BridgeScene.lastupdated, "N/A"))
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    SliderTab.tab.AddContent(If(BridgeScene.recycle = True, "Yes", "No"))
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    ' Locked scenes show "In use" in place of the button, so they cannot be
                    ' deleted from this page.
                    SliderTab.tab.AddContent(If(BridgeScene.locked = True, "In use", Me.BuildButton("SceneDelete_" & Bridgerow.BridgeSerial & "_" & BridgeScene.ID, "Delete scene")))
                Next
                SliderTab.tab.AddContent("</td></tr><tr><td class='tablecelllast' height='30' colspan='10'> </td>")
                SliderTab.tab.AddContent("</tr>")
                SliderTab.tab.AddContent("</table>")
                SliderTab.tab.AddContent(DivEnd())

                stHead = SpanStart("SpanRule" & CtrlName(Bridgerow.BridgeSerial & "_" & Bridgerow.Name), "style='width=50%;'")
                stHead &= "Scenes on Bridge (" & Rows.Count & ")"

                stHead &= SpanEnd()

                SliderTab.tab.tabName.Selected = stHead
            End If

            SliderTab.toolTip = "Click to open this group"
            SliderTab.tab.name = "Scenes on Bridge (" & Rows.Count & ")"
            SliderTab.tab.tabName.Unselected = "Scenes on Bridge (holding " & Rows.Count & " scenes)"
            stSliderContent = SliderTab.Build()

            If Rebuilding Then
                Me.divToUpdate.Add("slBridgeScenes_" & Bridgerow.BridgeSerial & "_div", stSliderContent)
            End If

            Return (stSliderContent)
        Catch ex As Exception
            Utils.Log("web Maintenance:" & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the resource links from the Philips bridge cache, with owner, type, recycle flag and
    ''' one line per link. postBackProc only rebuilds this slider for Philips bridges.
    ''' </summary>
    Public Function BuildSliderResourceLinks(ByVal Bridgerow As HueDataSet.MyBridgesTableRow, Optional ByVal Rebuilding As Boolean = False, Optional ByVal Close As Boolean = False) As String
        Dim stSliderContent As String
        Dim stHead As String = ""
        Dim SliderTab As New clsJQuery.jqSlidingTab("slResourceLink_" & Bridgerow.BridgeSerial, PageName, False)
        Try

            If Rebuilding And Not Close Then
                SliderTab.initiallyOpen = True
            Else
                SliderTab.initiallyOpen = False
            End If
            SliderTab.id = "slResourceLink_" & Bridgerow.BridgeSerial
            SliderTab.debug = True
            SliderTab.callGetOnOpenClose = False

            If SliderTab.initiallyOpen Then
                SliderTab.tab.AddContent(DivStart("OverviewScenes_" & Bridgerow.BridgeSerial & "__div", ""))

                '  RENDER THE DEVICE OVERVIEW TABLE
                SliderTab.tab.AddContent(" <table border='0' cellpadding='0' cellspacing='0' width='800'>")
                SliderTab.tab.AddContent("<tr>")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Resourcelink name </b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Description</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Owner (app)</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>Type</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>recycle</b></td> ")
                SliderTab.tab.AddContent("<td class='tablecellfirst' height='30' ><b>links</b></td></b></tr> ")
                ' The loop variable is typed Object, so name, description, owner, type, recycle
                ' and links are resolved by late binding at run time.
                For Each BridgeRes As Object In HueBridgeCaches(Bridgerow.BridgeSerial).resourcelinks.Values
                    SliderTab.tab.AddContent("<tr><td class='tablecellinside'  height='30'>")
                    SliderTab.tab.AddContent(BridgeRes.name)
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    SliderTab.tab.AddContent(BridgeRes.description)
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    ' The owner is resolved through the Philips whitelist in the same way as for
                    ' bridge scenes, with unknown ids shown as an orphan.
                    If HueBridgeCaches(Bridgerow.BridgeSerial).config.whitelist.ContainsKey(BridgeRes.owner) Then
                        SliderTab.tab.AddContent("Owner:" & HueBridgeCaches(Bridgerow.BridgeSerial).config.whitelist(BridgeRes.owner).name)
                    Else
                        SliderTab.tab.AddContent("Owner:<Orphan>  " & BridgeRes.owner)
                    End If
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    SliderTab.tab.AddContent(BridgeRes.type)
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    SliderTab.tab.AddContent(If(BridgeRes.recycle = True, "Yes", "No"))
                    SliderTab.tab.AddContent("</td><td class='tablecellinside' height='30'>")
                    ' Each entry of the links collection is written on its own line inside the
                    ' last cell.
                    For Each link As String In BridgeRes.links
                        SliderTab.tab.AddContent(link & "<br>")
                    Next
                Next
                SliderTab.tab.AddContent("</td></tr><tr><td class='tablecelllast' height='30' colspan='10'> </td>")
                SliderTab.tab.AddContent("</tr>")
                SliderTab.tab.AddContent("</table>")
                SliderTab.tab.AddContent(DivEnd())

                stHead = SpanStart("SpanRule" & CtrlName(Bridgerow.BridgeSerial & "_" & Bridgerow.Name), "style='width=50%;'")
                stHead &= "Resourcelinks on Bridge (" & HueBridgeCaches(Bridgerow.BridgeSerial).resourcelinks.Count & ")"
                stHead &= SpanEnd()

                SliderTab.tab.tabName.Selected = stHead
            End If

            SliderTab.toolTip = "Click to open this group"
            SliderTab.tab.name = "Resourcelinks on Bridge (" & HueBridgeCaches(Bridgerow.BridgeSerial).resourcelinks.Count & ")"
            SliderTab.tab.tabName.Unselected = "Resourcelinks on Bridge (holding " & HueBridgeCaches(Bridgerow.BridgeSerial).resourcelinks.Count & " sets)"
            stSliderContent = SliderTab.Build()

            If Rebuilding Then
                Me.divToUpdate.Add("slResourceLink_" & Bridgerow.BridgeSerial & "_div", stSliderContent)
            End If

            Return (stSliderContent)
        Catch ex As Exception
            Utils.Log("web Maintenance:" & ex.Message, LogLevel._Error)
            If TrSwitchAll.TraceVerbose Then Utils.Log(GetExceptionInfo(ex), LogLevel.Verbose)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a text box whose control name is CtrlName(Name) and whose id adds an "o" prefix.
    ''' postBackProc depends on this pairing when it strips the first character of the id to find
    ''' the posted value.
    ''' </summary>
    Public Function BuildTextbox(ByVal Name As String, Optional ByVal Value As String = "0", Optional ByVal Size As Integer = 20, Optional ByVal tooltip As String = "") As String
        Dim txtDevice As New clsJQuery.jqTextBox(CtrlName(Name), "text", Value, PageName, Size, False)
        txtDevice.id = "o" & CtrlName(Name)
        txtDevice.toolTip = tooltip
        ' The default text is the same as the initial value, so the field shows the current value,
        ' for example the group name.
        txtDevice.defaultText = Value
        txtDevice.width = 10
        Return (txtDevice.Build)
    End Function

    ''' <summary>
    ''' Builds a non-submitting button with id "o" plus CtrlName(Name); every postback case above
    ''' expects that prefix. Styling is chosen from the name, in this order: "Reset_" prefix,
    ''' contains "Delete", contains "Add", otherwise the default.
    ''' </summary>
    Public Function BuildButton(ByVal Name As String, ByVal text As String) As String
        Dim Value As String = "Submit"
        Dim btn As New clsJQuery.jqButton(CtrlName(Name), "", PageName, True)
        btn.submitForm = False
        btn.height = 20
        btn.id = "o" & CtrlName(Name)
        btn.label = text
        ' The tests run in order, so a name containing both "Delete" and "Add" gets the delete
        ' image. "GroupAdd_<serial>" gets the add image and a fixed tooltip.
        If Name.StartsWith("Reset_") Then
            btn.width = 300
        ElseIf Name.Contains("Delete") Then
            btn.imagePathNormal = "images/HomeSeer/ui/Delete.png"
            btn.imagePathPressed = "images/HomeSeer/ui/Delete.png"
            btn.toolTip = text
            btn.AddStyle(" vertical-align: middle; float: right; ")
            btn.toolTip = text
        ElseIf Name.Contains("Add") Then
            btn.imagePathNormal = "images/HomeSeer/ui/Add.png"
            btn.imagePathPressed = "images/HomeSeer/ui/Add.png"
            btn.AddStyle(" display:inline-block; position: absolute; left: 88%; top: 0%; ")
            btn.toolTip = "Add new group on this bridge"
        Else
            btn.width = 200
            btn.AddStyle(" display:inline-block; position: absolute; left: 75%; top: 0%; ")
        End If
        Return (btn.Build)
    End Function

    ''' <summary>
    ''' Shows a status line in the "message" div and starts the page timer. Setting TimerEnabled
    ''' gives the message one timer tick of grace before the "timer" postback clears it.
    ''' </summary>
    Public Sub PostMessage(ByVal sMessage As String)
        Me.divToUpdate.Add("message", sMessage)
        Me.pageCommands.Add("starttimer", "")
        TimerEnabled = True
    End Sub

    ''' <summary>
    ''' Builds the multiselect listing every light on the group's bridge, with the group's current
    ''' members preselected. Saving it posts "ogrplsel_&lt;serial&gt;_&lt;groupid&gt;", which
    ''' postBackProc turns into the group's new light list.
    ''' </summary>
    Friend Function LightSelector(ByVal grouprow As HueDataSet.MyGroupsTableRow) As String

        Dim slct As New clsJQuery.jqSelector("grplsel_" & grouprow.BridgeSerial & "_" & grouprow.ID, PageName, True)
        Dim found As Boolean
        ' All lights of the bridge are offered, not only those in the group, so lights can be
        ' added as well as removed.
        Dim Rows() As HueDataSet.MyLightsTableRow = MyLightsTable.Select("BridgeSerial='" & grouprow.BridgeSerial & "'")

        For Each Lightrow As HueDataSet.MyLightsTableRow In Rows
            found = False
            ' A group with a Nothing Lights list shows every light unselected.
            If Not grouprow.Lights Is Nothing Then If grouprow.Lights.Contains(Lightrow.ID) Then found = True
            slct.AddItem(Lightrow.Name, Lightrow.ID, found)
        Next
        slct.submitForm = False
        ' IncludeValues makes each posted entry carry the light id along with its label.
        ' postBackProc keeps only the part after the "|".
        slct.IncludeValues = True
        slct.allowAddingMoreSelections = False
        ' The id carries the "o" prefix that the postback key test "ogrplsel" looks for, while the
        ' selector name passed to the constructor does not.
        slct.id = "ogrplsel_" & grouprow.BridgeSerial & "_" & grouprow.ID
        slct.label = "  --- Edit lights ---  "
        slct.dialogCaption = "Select Lights"

        Return (slct.Build)
    End Function

End Class
