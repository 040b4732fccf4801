Imports System.Text
Imports System.Web
Imports System.Threading
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI

Namespace HSPI_ZWave
''' <summary>
''' The plug-in configuration page (ZWaveConfig): the Z-Wave.ini settings that the plug-in reads at
''' start, a re-save of the device data of all devices, and the factory reset.
''' </summary>
Public Class ConfigWebPage
    Inherits clsPageBuilder

    ''' <summary>
    ''' Set when a reset is confirmed on this page instance. It selects the reset-progress branch of
    ''' the poll and stops a second FactoryResetStart from the same instance. The flags below are
    ''' Shared, so every instance sees them.
    ''' </summary>
    Dim reset_in_progress As Boolean
    ''' <summary>
    ''' Taken from the "also delete devices" checkbox at the moment the reset is confirmed.
    ''' </summary>
    Friend Shared reset_delete_devices As Boolean
    ''' <summary>
    ''' Cleared just before each reset starts. While a reset runs, the poll sends the browser to "/"
    ''' once this reads True.
    ''' </summary>
    Friend Shared reset_complete As Boolean
    ''' <summary>
    ''' Set to True before the re-save thread starts, so a second click or a poll sees the run at
    ''' once and does not start another.
    ''' </summary>
    Friend Shared resave_ped_in_progress As Boolean
    ''' <summary>
    ''' Cleared before each re-save starts. Any text here is shown HTML-encoded in red by PedStatus.
    ''' </summary>
    Friend Shared resave_ped_result As String = ""

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    ''' <summary>
    ''' Trims and lowercases the value, then accepts only "checked", "on" or "true". For example "
    ''' On " gives True. Nothing, "" and any other text give False.
    ''' </summary>
    Private Shared Function IsChecked(ByVal value As String) As Boolean
        If value Is Nothing Then Return False
        Return value.Trim.ToLower = "checked" OrElse value.Trim.ToLower = "on" OrElse value.Trim.ToLower = "true"
    End Function

    ''' <summary>
    ''' Parses the posted data as a query string. Timer polls ("updatetime") are handled first and
    ''' skip the rights test. Every other postback is dispatched on its "id" field. Each path ends
    ''' by returning the base postBackProc result.
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
        Dim parts As Collections.Specialized.NameValueCollection
        Dim id As String = ""
        Dim value As String = ""

        Try
            parts = HttpUtility.ParseQueryString(data)

            ' While a reset runs, only its progress is refreshed. Otherwise pedstatus is refreshed
            ' only when no re-save is running, so the "Saving..." text stays until the run ends
            ' and the next poll shows the result.
            If parts("action") = "updatetime" Then
                If reset_in_progress Then
                    divToUpdate.Add("resetstatus", FactoryResetProgress)
                    If reset_complete Then pageCommands.Add("newpage", "/")
                ElseIf Not resave_ped_in_progress Then
                    divToUpdate.Add("pedstatus", PedStatus())
                End If
                Return MyBase.postBackProc(page, data, user, userRights)
            End If

            ' And binds tighter than Or, so this is (rights And 1) Or (rights And 8). Rights 9
            ' give 9 and are turned away unchanged; rights 2 give 0 and go on. It is the same test
            ' that shows the admin-only notice on the page.
            If ((userRights And 1 Or userRights And 8)) <> 0 Then Return MyBase.postBackProc(page, data, user, userRights)

            id = parts("id")
            If id Is Nothing Then id = ""
            ' The posted id names the field that holds the value. A missing id becomes "", and
            ' parts("") is Nothing, so the value is "" and no Case matches.
            value = parts(id)
            If value Is Nothing Then value = ""
            value = value.Trim

            Select Case id.Trim
                Case "Debug"
                    ' The global takes effect at once and is saved as "True" or "False".
                    gDebugLog = IsChecked(value)
                    SaveINISetting("Settings", "Debug", gDebugLog.ToString)
                Case "gDeviceDebug"
                    gDeviceDebug = IsChecked(value)
                    SaveINISetting("Settings", "gDeviceDebug", gDeviceDebug.ToString)
                Case "gEnablePolling"
                    gEnablePolling = IsChecked(value)
                    SaveINISetting("Settings", "gEnablePolling", gEnablePolling.ToString)
                Case "gSendTimeout"
                    Dim t As Integer
                    ' Input "500" is raised to 1000, and both the global and the INI get 1000.
                    ' Input "abc" changes nothing.
                    If Integer.TryParse(value, t) Then
                        ' The same floor that the start applies to the stored value.
                        If t < 1000 Then t = 1000
                        gSendTimeout = t
                        SaveINISetting("Settings", "gSendTimeout", t.ToString)
                    End If
                    ' The box is redrawn whether or not the input parsed, so it always shows the
                    ' value in force: 1000 after "500", or the old value after "abc".
                    divToUpdate.Add("gSendTimeout_div", SettingTextBox("gSendTimeout", gSendTimeout.ToString))
                Case "Response_Wait", "Response_Wait_Secure"
                    Dim t As Integer
                    ' Zero, negative and non-numeric input is ignored without redrawing the box.
                    ' The INI key under "Z-Wave" is the control id itself.
                    If Integer.TryParse(value, t) AndAlso t > 0 Then
                        If id.Trim = "Response_Wait" Then Response_Wait = t Else Response_Wait_Secure = t
                        SaveINISetting("Z-Wave", id.Trim, t.ToString)
                    End If
                Case "DefaultLocation"
                    ' Stored only in the INI. The page reads it back on each build, with "Z-Wave"
                    ' as the default.
                    SaveINISetting("Settings", "DefaultLocation", value)
                Case "ResavePEDs"
                    If Not resave_ped_in_progress Then
                        resave_ped_in_progress = True
                        resave_ped_result = ""
                        Dim t As New Thread(Sub() SaveAllDevicePeds())
                        ' A background thread does not keep the process running at shutdown.
                        t.IsBackground = True
                        t.Start()
                    End If
                    divToUpdate.Add("pedstatus", PedStatus())
                ' The first click only draws the warning, the checkbox and the Confirm and Cancel
                ' buttons into resetstatus. Nothing is erased until FactoryResetConfirm.
                Case "FactoryReset"
                    Dim st As New StringBuilder
                    st.Append(Web_UI_Util.HTML_StartFont("#FF0000") & "<b>All Z-Wave interfaces are erased, and the Z-Wave settings and database are deleted. This cannot be undone.</b></font><br>")
                    Dim cb As New clsJQuery.jqCheckBox("reset_delete_devices", "Also delete the HomeSeer devices owned by Z-Wave", PageName, False, False)
                    st.Append(cb.Build & "<br>")
                    st.Append(New clsJQuery.jqButton("FactoryResetConfirm", "Reset Now", PageName, True).Build)
                    st.Append(New clsJQuery.jqButton("FactoryResetCancel", "Cancel", PageName, True).Build)
                    divToUpdate.Add("resetstatus", st.ToString)
                Case "FactoryResetCancel"
                    divToUpdate.Add("resetstatus", "")
                Case "FactoryResetConfirm"
                    If Not reset_in_progress Then
                        reset_delete_devices = IsChecked(parts("reset_delete_devices"))
                        ' reset_complete must be False before reset_in_progress turns True.
                        ' Otherwise a stale True left from an earlier reset would make the next
                        ' poll redirect at once.
                        reset_complete = False
                        reset_in_progress = True
                        FactoryResetStart()
                    End If
                    divToUpdate.Add("resetstatus", FactoryResetProgress)
            End Select

        Catch ex As Exception
            ' The error is logged and the base postback still runs below, so the browser still
            ' gets a response.
            LogError("Exception in the Z-Wave configuration page postback: " & ex.Message, Nothing, "")
        End Try
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

    ''' <summary>
    ''' Has three states: the running message, "" when there is no result, or the result
    ''' HTML-encoded in red. For example "a&lt;b" is shown as the literal text a&lt;b.
    ''' </summary>
    Private Function PedStatus() As String
        If resave_ped_in_progress Then Return "Saving the Z-Wave data of all devices..."
        If resave_ped_result Is Nothing OrElse resave_ped_result = "" Then Return ""
        Return Web_UI_Util.HTML_StartFont("#FF0000") & HttpUtility.HtmlEncode(resave_ped_result) & "</font>"
    End Function

    Private Function SettingTextBox(ByVal ID As String, ByVal Value As String) As String
        ' The control ID must match a Case in postBackProc, because that id is posted back and
        ' used as the key for the value.
        Return New clsJQuery.jqTextBox(ID, "text", Value, PageName, 10, True).Build
    End Function

    Private Function SettingCheckBox(ByVal ID As String, ByVal Checked As Boolean) As String
        Dim cb As New clsJQuery.jqCheckBox(ID, "", PageName, True, False)
        cb.checked = Checked
        Return cb.Build
    End Function

    Private Function SettingRow(ByVal Label As String, ByVal Control As String) As String
        ' Builds two left-aligned cells, label then control, for the two-column table whose header
        ' rows span 2.
        Return Web_UI_Util.HTML_StartRow & Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) & Label & "</td>" &
            Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.LEFT) & Control & "</td></tr>" & vbCrLf
    End Function

    Public Overloads Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Dim stb As New StringBuilder

        Try
            ' Clears what the previous build added to this builder before the page is assembled
            ' again.
            reset()
            Me.AddHeader(Globals.hs.GetPageHeader(pageName, "Z-Wave Plug-In Configuration", "", "", False, False, False, False, False))

            If ((userRights And 1 Or userRights And 8)) <> 0 Then
                stb.Append("<b>Only Admin users have access to this page</b>")
            Else
                ' The page polls while a reset or a re-save runs, so their progress shows.
                Me.RefreshIntervalMilliSeconds = 2000
                stb.Append(clsPageBuilder.FormStart("ZWConfig", "ZWConfigForm", "post", "") & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartTable(1, -1, -1, "", "full_width_table") & vbCrLf)
                stb.Append(Web_UI_Util.HTML_StartRow & Web_UI_Util.HTML_StartCell("tableheader", 2) & "Settings</td></tr>" & vbCrLf)
                stb.Append(SettingRow("Debug logging", SettingCheckBox("Debug", gDebugLog)))
                stb.Append(SettingRow("Device debug logging", SettingCheckBox("gDeviceDebug", gDeviceDebug)))
                stb.Append(SettingRow("Enable polling", SettingCheckBox("gEnablePolling", gEnablePolling)))
                ' The wrapping div lets postBackProc replace just this box after a send-timeout
                ' change.
                stb.Append(SettingRow("Send timeout (ms, at least 1000)", clsPageBuilder.DivStart("gSendTimeout_div", "") & SettingTextBox("gSendTimeout", gSendTimeout.ToString) & clsPageBuilder.DivEnd()))
                stb.Append(SettingRow("Response wait (ms)", SettingTextBox("Response_Wait", Response_Wait.ToString)))
                stb.Append(SettingRow("Secure response wait (ms)", SettingTextBox("Response_Wait_Secure", Response_Wait_Secure.ToString)))
                stb.Append(SettingRow("Default location of new devices", SettingTextBox("DefaultLocation", GetINISetting("Settings", "DefaultLocation", "Z-Wave"))))

                stb.Append(Web_UI_Util.HTML_StartRow & Web_UI_Util.HTML_StartCell("tableheader", 2) & "Maintenance</td></tr>" & vbCrLf)
                stb.Append(SettingRow(New clsJQuery.jqButton("ResavePEDs", "Re-Save Device Data", pageName, True).Build,
                                      clsPageBuilder.DivStart("pedstatus", "") & PedStatus() & clsPageBuilder.DivEnd()))
                stb.Append(SettingRow(New clsJQuery.jqButton("FactoryReset", "Factory Reset", pageName, True).Build,
                                      clsPageBuilder.DivStart("resetstatus", "") & If(reset_in_progress, FactoryResetProgress, "") & clsPageBuilder.DivEnd()))
                stb.Append("</table>" & vbCrLf)
                stb.Append(clsPageBuilder.FormEnd())
            End If

            MyBase.AddBody(stb.ToString)
            Me.AddFooter(Globals.hs.GetPageFooter(False))
            ' The host footer was added just above, so the builder's own footer is turned off to
            ' avoid a second one.
            Me.suppressDefaultFooter = True
            Return MyBase.BuildPage()

        Catch ex As Exception
            ' On any failure a plain error string is returned instead of a page.
            Return "Error building the Z-Wave configuration page: " & ex.Message
        End Try
    End Function

End Class
End Namespace
