' Builds the HTML for the Z-Wave controller configuration page and answers the page's slider
' requests. GetPagePlugin works in two modes. When a query string arrives and DM is ready, it
' returns only the HTML fragment for one interface slider or info slider. Otherwise it renders the
' full page: one row per entry in the shared HSPI.gInterfaceSettings, then a hidden section
' holding a placeholder "NEWINTERFACE" entry. That placeholder is built on demand from gTempIFace
' and is never stored in the settings. The manage-mode and S2 fields hold per-instance state that
' the shown method does not read.
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Text
Imports Scheduler.clsJQuery

Namespace HSPI_ZWave
Partial Public Class ControllersWebPage
    Inherits clsPageBuilder

    ''' <summary>
    ''' When set, this becomes the IFace of each placeholder "NEWINTERFACE" entry built below. When
    ''' Nothing, each placeholder gets a fresh clsZW_IFace of model a_NONE instead.
    ''' </summary>
    Friend gTempIFace As clsZW_IFace = Nothing
    Dim AddIFace As Interface_INI_Data
    Public Sub New(pagename As String)
        MyBase.New(pagename)
    End Sub

#Region "Users Page Rendering"


    Friend Shared gUsersUnique As String = ""

    ''' <summary>
    ''' Shared, so every instance of the page sees the same value; it starts at aa_No_Action.
    ''' </summary>
    Friend Shared ManageMode As ZW_ControllerConst.enumMM = ZW_ControllerConst.enumMM.aa_No_Action

    Private NetRemoveConfirmed As String = ""
    Private NetRemoveMessage As String = ""

    ''' <summary>
    ''' Starts at Whatever, the same state GetPagePlugin passes to ZWAPIBox for both slider
    ''' arguments.
    ''' </summary>
    Private NetworkSlider As SliderState = SliderState.Whatever

    Public MyManageMode As ZW_ControllerConst.enumMM = ZW_ControllerConst.enumMM.aa_No_Action

    Public MyManageModeInProgress As Boolean = False

    Private mvarMyManageModeGO As Boolean = False

    ''' <summary>
    ''' Writes go through the setter so that clearing the go flag also clears MyManageModeConfirm;
    ''' reads simply return the backing field.
    ''' </summary>
    Private Property MyManageModeGo As Boolean
        Get
            MyManageModeGo = mvarMyManageModeGO
        End Get
        Set(ByVal GoVal As Boolean)
            mvarMyManageModeGO = GoVal
            If Not (GoVal) Then MyManageModeConfirm = False 'make sure of no confirm until actually started

        End Set
    End Property
    Private MyManageModeFile As String = ""
    Private MyManageModeConfirm As Boolean = False
    Private MyManageModeAbort As Boolean = False
    ''' <summary>
    ''' New Byte(3) gives four elements, indexes 0 to 3; the same holds for the array on the next
    ''' line.
    ''' </summary>
    Private MyManageModeMoveTo() As Byte = New Byte(3) {}
    Private MyManageInclusionTo() As Byte = New Byte(3) {}
    Friend MyControllerFunc As ControllerFunction
    Private MyManageModeCooper As Boolean = False

    Private LastIF As String = ""

    ''' <summary>
    ''' Flags and strings for the S2 authentication-scheme and DSK prompts. They are public so code
    ''' outside this method can set and read them; nothing here touches them.
    ''' </summary>
    Public PromptForS2AuthenticationScheme As Boolean
    Public S2SupportsUnAuthenticated As Boolean
    Public S2SupportsAuthenticated As Boolean
    Public S2SupportsAccessControl As Boolean
    Public S2AuthSelection As String = ""
    Public S2SelectionCancel As Boolean
    Public PromptForS2DSK As Boolean
    Public S2DSKSelection As String = ""
    Public S2DSK As String = ""
    Private PrompForS2AuthenticationSchemeDisplayed As Boolean
    Private PrompForS2DSKDisplayed As Boolean
#End Region


#Region "Replacing base class functions"
    ''' <summary>
    ''' Has two paths. A parsed query returns at most one slider fragment and never the full page.
    ''' With no query (or no ready DM), it resets the builder and assembles header, body and footer
    ''' through BuildPage. Any exception is returned as page text rather than thrown.
    ''' </summary>
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Dim stb As New System.Text.StringBuilder
        Dim IFaceData As Interface_INI_Data
        Dim IFName As String = ""

        ' These flags are set on every call, before either path, so the builder knows which jQuery
        ' components the built page needs.
        UsesJqAll = False
        UsesjqScrollingRegion = True
        UsesjqCheckBox = True
        UsesJqTimePicker = True
        UsesJqTabs = True
        UsesjqDynSpinner = True

        Try
            'Stop retry if on the configur page.
            If HSPI.gInterfaceSettings Is Nothing Then HSPI.Reset_gInterfaceSettings()

            'reset Retry for all interfaces.
            HSPI.AbortInterfaceRetry = True

            ' The empty If branches are deliberate fall-throughs. Only a non-Nothing DM that
            ' answers ControllerPageGo true, together with a non-empty query, leads to query
            ' handling. Anything else drops to the full-page render.
            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            If DM Is Nothing Then
            ElseIf Not DM.ControllerPageGo() Then
            ElseIf queryString <> "" Then
                ' Query requests get an empty reply when either bit 1 or bit 8 of userRights is
                ' set, matching the admin check used for the full page.
                If ((userRights And 1) Or (userRights And 8)) <> 0 Then Return ""
                parts = HttpUtility.ParseQueryString(queryString)
                If parts IsNot Nothing Then
                    Dim KeyName As String = ""
                    Dim KeyVal As String = ""
                    ' Keys are tried in order. The first one that produces a tab_open or tab_close
                    ' result returns immediately, so later keys are ignored. A key that matches
                    ' nothing falls through to the next.
                    For I As Integer = 0 To parts.Count - 1
                        KeyName = parts.GetKey(I)
                        If String.IsNullOrEmpty(KeyName) Then Continue For
                        KeyVal = parts(KeyName)
                        If String.IsNullOrEmpty(KeyVal) Then KeyVal = ""
                        If Not Util.StringIsNullOrEmpty(KeyName) Then
                            If KeyName.StartsWith("IF_") Then
                                'Handle show IF slider stuff
                                Try
                                    ' Mid is 1-based, so starting at 4 drops the three-character
                                    ' "IF_" prefix; "IF_ABC" gives "ABC".
                                    IFName = Mid(KeyName, 4).Trim
                                Catch ex As Exception
                                    IFName = ""
                                End Try
                                If Not String.IsNullOrEmpty(IFName) Then
                                    ' The new-interface placeholder is rebuilt on each request and
                                    ' never added to gInterfaceSettings, so opening or closing it
                                    ' changes no stored state.
                                    If IFName = "NEWINTERFACE" Then
                                        If KeyVal.Trim.ToLower = "tab_close" Then
                                            Return ""
                                        ElseIf KeyVal.Trim.ToLower = "tab_open" Then
                                            'New Interface
                                            IFaceData = New Interface_INI_Data
                                            IFaceData.Disabled = True
                                            If gTempIFace IsNot Nothing Then
                                                IFaceData.IFace = gTempIFace
                                            Else
                                                IFaceData.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                                            End If
                                            IFaceData.FriendlyName = "New Interface"
                                            IFaceData.Unique = "NEWINTERFACE"
                                            Return ZWAPIBox_Slider(IFaceData)
                                        End If
                                    Else
                                        ' The settings lookup uses the upper-cased name. A missing
                                        ' key or a throwing Item leaves IFaceData as Nothing
                                        ' instead of failing the request.
                                        If HSPI.gInterfaceSettings.Count < 1 Then Return ""
                                        IFaceData = Nothing
                                        Try
                                            IFaceData = HSPI.gInterfaceSettings.Item(IFName.Trim.ToUpper)
                                        Catch ex As Exception
                                            IFaceData = Nothing
                                        End Try
                                        If KeyVal.Trim.ToLower = "tab_close" Then
                                            ' A close is remembered on the settings entry through
                                            ' LastSliderState, and an empty string is returned
                                            ' whether or not the entry was found.
                                            If IFaceData IsNot Nothing Then IFaceData.LastSliderState = SliderState.Closed
                                            Return ""
                                        ElseIf KeyVal.Trim.ToLower = "tab_open" Then
                                            ' If no entry matches the name, an open request
                                            ' returns nothing here and the loop moves on to the
                                            ' next key.
                                            If IFaceData IsNot Nothing Then
                                                'mark the slider
                                                IFaceData.LastSliderState = SliderState.Open
                                                Return ZWAPIBox_Slider(IFaceData)
                                            End If
                                        End If
                                    End If
                                End If
                            ElseIf KeyName.StartsWith("IFINFO_") Then
                                'handle Show IF info slider
                                Try
                                    ' Starting at 8 drops the seven-character "IFINFO_" prefix;
                                    ' "IFINFO_ABC" gives "ABC".
                                    IFName = Mid(KeyName, 8).Trim
                                Catch ex As Exception
                                    IFName = ""
                                End Try
                                If Not String.IsNullOrEmpty(IFName) Then
                                    If IFName = "NEWINTERFACE" Then
                                        If KeyVal.Trim.ToLower = "tab_close" Then
                                            Return ""
                                        ElseIf KeyVal.Trim.ToLower = "tab_open" Then
                                            'New Interface
                                            IFaceData = New Interface_INI_Data
                                            IFaceData.Disabled = True
                                            If gTempIFace IsNot Nothing Then
                                                IFaceData.IFace = gTempIFace
                                            Else
                                                IFaceData.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                                            End If
                                            IFaceData.FriendlyName = "New Interface"
                                            IFaceData.Unique = "NEWINTERFACE"
                                            Return ZWAPIBox_Slider_NodeInfo(IFaceData)
                                        End If
                                    Else
                                        If HSPI.gInterfaceSettings.Count < 1 Then Return ""
                                        IFaceData = Nothing
                                        Try
                                            IFaceData = HSPI.gInterfaceSettings.Item(IFName.Trim.ToUpper)
                                        Catch ex As Exception
                                            IFaceData = Nothing
                                        End Try
                                        ' Unlike the IF_ close above, closing the info slider
                                        ' leaves LastSliderState unchanged.
                                        If KeyVal.Trim.ToLower = "tab_close" Then
                                            Return ""
                                        ElseIf KeyVal.Trim.ToLower = "tab_open" Then
                                            If IFaceData IsNot Nothing Then
                                                Return ZWAPIBox_Slider_NodeInfo(IFaceData)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Reached once every key is tried without a match, so a parsed query still
                    ' returns an empty string rather than the full page.
                    Return ""
                End If 'parts (nv collection of query vars)
            End If

            ' Clears content left in the builder by an earlier call before the full page is
            ' assembled.
            reset()

            'Main page and menu and scripts
            AddHeader(hs.GetPageHeader(pageName, "Z-Wave Controller Configuration", "", "", False, False))

            'Users have their own rights (protected or free guest users, etc, while admins have access to everything)
            'Show that we need to be admin to see this page and don't show anything if we aren't

            If ((userRights And 1) Or (userRights And 8)) <> 0 Then
                stb.Append("<b>Only Admin users have access to this page</b>")
            Else

                stb.Append(clsPageBuilder.DivStart(pageName, ""))

                ' These divs are emitted empty, as named placeholders for error text and a dialog;
                ' nothing is written into them here.
                stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
                stb.Append(clsPageBuilder.DivEnd)
                stb.Append(clsPageBuilder.DivStart("zwave_errormessage", "class='errormessage'"))
                stb.Append(clsPageBuilder.DivEnd)

                stb.Append(clsPageBuilder.DivStart("dyndialog", ""))
                stb.Append(clsPageBuilder.DivEnd)

                'Device lists
                stb.Append(clsPageBuilder.FormStart("ZWIFaces_ID", "ZWIFaces_Name", "post"))
                stb.Append(GetConfiguredNetworks())
                stb.Append(clsPageBuilder.FormEnd)

                stb.Append(HTML_StartTable(1, -1, -1, "", "full_width_table") & vbCrLf)
                stb.Append(HTML_StartRow() & vbCrLf)

                stb.Append(HTML_StartCell("tableheader", 20) & vbCrLf)
                stb.Append("Z-Wave Interfaces")
                stb.Append("</td>" & vbCrLf)

                stb.Append("</tr>" & vbCrLf)

                Dim ZW As ZWaveAPI = Nothing
                'do all interfaces after initialization code called
                If HSPI.gInterfaceSettings.Count > 0 Then
                    ' The keys are enumerated under the collection's SyncRoot, so other code that
                    ' takes the same lock cannot change the settings during the loop.
                    SyncLock HSPI.gInterfaceSettings.SyncRoot
                        For Each Key As String In HSPI.gInterfaceSettings.Keys
                            IFaceData = HSPI.gInterfaceSettings.Item(Key)
                            If IFaceData Is Nothing Then Continue For
                            'add a single row to hold the ZWAPI slider
                            stb.Append(HTML_StartRow() & vbCrLf)
                            stb.Append(HTML_StartCell("GroupSelectCell", 20) & vbCrLf)

                            ' A Nothing or blank Unique is replaced with a new GUID and written
                            ' back to the settings entry. This keeps the "IFDIV_" id below
                            ' non-empty and the same on later renders.
                            If IFaceData.Unique Is Nothing Then IFaceData.Unique = ""
                            If String.IsNullOrEmpty(IFaceData.Unique.Trim) Then
                                IFaceData.Unique = Util.GenGUID()
                            End If
                            'show hidden iface slider request
                            stb.Append(clsPageBuilder.DivStart("IFDIV_" & IFaceData.Unique.Trim.ToUpper, ""))
                            ' An interface still in START is promoted to EXECUTE, and a disabled
                            ' tab with a spinner is shown in place of its slider. For a friendly
                            ' name "Stick" the tab reads "+ Name: Stick (Initializing...)"
                            ' followed by the spinner.
                            If IFaceData.InitAction = ZW_ConstantsEnums.InitActionMode.START Or IFaceData.InitAction = ZW_ConstantsEnums.InitActionMode.EXECUTE Then
                                IFaceData.InitAction = ZW_ConstantsEnums.InitActionMode.EXECUTE
                                Dim JsDyninitSpinner As New jqDynSpinner("init_spinner")
                                stb.Append(JsDyninitSpinner.Build())
                                Dim JsTempSlidingTab As New jqSlidingTab("temp", pageName, False)
                                Dim JsDynSpinner As New jqDynSpinner("init_spinner")
                                JsDynSpinner.top = 8
                                JsTempSlidingTab.tab.tabName.Unselected = "+ Name: " & IFaceData.FriendlyName & " (Initializing...)" & JsDynSpinner.Build()
                                JsTempSlidingTab.enabled = False
                                stb.Append(HTML_StartTable(1, -1, 100) & vbCrLf)
                                stb.Append(HTML_StartRow())
                                stb.Append(HTML_StartCell("", 1))
                                stb.Append(JsTempSlidingTab.Build)
                                stb.Append("</td>")
                                stb.Append("</tr>" & vbCrLf)
                                stb.Append("</table>" & vbCrLf)
                            Else
                                ' Interfaces that are not initializing get the normal slider box,
                                ' with both slider states left as Whatever.
                                stb.Append(ZWAPIBox(IFaceData, SliderState.Whatever, SliderState.Whatever) & vbCrLf)
                            End If
                            stb.Append(clsPageBuilder.DivEnd)
                            stb.Append("</td>" & vbCrLf)

                            stb.Append("</tr>" & vbCrLf)
                        Next Key
                    End SyncLock
                End If

                stb.Append("</table>" & vbCrLf & vbCrLf)

                Dim NewIFace As New jqButton("SHOW_NEW_INTERFACE", "Add Interface", pageName, False)
                stb.Append(NewIFace.Build)

                ' The new-interface section is emitted hidden. Its placeholder entry uses the
                ' fixed id "IFDIV_NEWINTERFACE", which lines up with the "NEWINTERFACE" name
                ' handled in the query branch above.
                stb.Append(clsPageBuilder.DivStart("DIV_ADD_INTERFACE", "style=visibility:hidden;"))

                stb.Append(HTML_StartTable(1, -1, -1, "", "full_width_table") & vbCrLf)
                stb.Append(HTML_StartRow() & vbCrLf)

                stb.Append(HTML_StartCell("tableheader", 20) & vbCrLf)
                stb.Append("Add a Z-Wave Interface")
                stb.Append("</td>" & vbCrLf)

                stb.Append("</tr>" & vbCrLf)

                ' Built the same way as the placeholders in the query branch: disabled, named "New
                ' Interface", with gTempIFace or a fresh a_NONE interface.
                IFaceData = New Interface_INI_Data
                IFaceData.Disabled = True
                If gTempIFace Is Nothing Then
                    IFaceData.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                Else
                    IFaceData.IFace = gTempIFace
                End If
                IFaceData.FriendlyName = "New Interface"
                IFaceData.Unique = "NEWINTERFACE"
                stb.Append(HTML_StartRow() & vbCrLf)
                stb.Append(HTML_StartCell("GroupSelectCell", 20) & vbCrLf)

                'add a single unitialized row to hold the ZWAPI slider
                stb.Append(clsPageBuilder.DivStart("IFDIV_NEWINTERFACE", ""))

                stb.Append(ZWAPIBox(IFaceData, SliderState.Whatever, SliderState.Whatever) & vbCrLf)
                stb.Append(clsPageBuilder.DivEnd)

                stb.Append("</td>" & vbCrLf)

                stb.Append("</tr>" & vbCrLf)

                stb.Append("</table>" & vbCrLf & vbCrLf)

                stb.Append(clsPageBuilder.DivEnd)

                'Refresh
                RefreshIntervalMilliSeconds = 1000
                stb.Append(AddAjaxHandlerPost("action=updatetime", pageName))

                stb.Append(clsPageBuilder.DivEnd())

            End If

            AddBody(stb.ToString)

            ' return the full page
            AddFooter(hs.GetPageFooter)
            ' The HomeSeer footer was already added explicitly, so the builder's default footer is
            ' suppressed to avoid emitting a second one.
            suppressDefaultFooter = True

            Return Me.BuildPage()
        Catch ex As Exception
            ' The error text, including the stack trace, is returned as the page content.
            Return "Error: " & ex.Message & "->" & ex.StackTrace
        End Try

    End Function

#End Region

End Class
End Namespace
