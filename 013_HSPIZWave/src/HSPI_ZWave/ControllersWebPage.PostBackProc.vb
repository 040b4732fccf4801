' Handles every postback from the Z-Wave controllers page. Each request's input is the url-encoded
' form body, and its output is entries queued in divToUpdate, pageCommands and propertySet, which
' the base postBackProc returns to the browser. The flow runs in this order: parse the body, show
' or answer the S2 authentication and DSK dialogs, run the shared management handling, and on a
' timer tick only poll interfaces for pending initialisation and then return. Otherwise a first
' pass over the keys applies per-network options immediately and picks out one target interface. A
' second pass collects that interface's posted field values, which are then applied as an add,
' edit, delete, init, offline or make-main change. State shared across requests includes
' HSPI.gInterfaceSettings, locked through its SyncRoot, the staged AddIFace record, the
' comma-separated NetRemoveConfirmed list, and the S2 prompt flags.
Imports System.Web
Imports Scheduler
Imports System.Text
Imports Newtonsoft
Imports HomeSeerAPI
Imports Scheduler.clsJQuery
Imports System.Net.NetworkInformation
Imports System.Threading
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports Microsoft
Imports System.Media
Imports Microsoft.VisualBasic.DateAndTime
Imports Zensys.ZWave

Namespace HSPI_ZWave
Partial Public Class ControllersWebPage
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Every path ends in MyBase.postBackProc so the queued updates reach the page; the updatetime
    ''' timer path returns early and never reaches the form-field handling below.
    ''' </summary>
    Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String

        Dim parts As Collections.Specialized.NameValueCollection
        Dim name As String = ""
        Dim value As String = ""
        Dim tSI As Interface_INI_Data = Nothing

        ' Keys missing from the post read back as Nothing, and VB string "=" treats Nothing as an
        ' empty string, so tests like parts("Close") = "True" are simply false when the field is
        ' absent.
        parts = HttpUtility.ParseQueryString(data)

        'Make sure the public structure is in place
        If HSPI.gInterfaceSettings Is Nothing Then
            ' Code below reads Count, GetByIndex and SyncRoot on this collection without null
            ' checks, so it has to exist before anything else runs.
            HSPI.Reset_gInterfaceSettings()
        End If

        'Is this a ReFresh?
        If parts("bcancel") = "Submit" Or parts("Close") = "True" Then
            ' Cancelling either S2 dialog, or closing it, marks the selection as cancelled; an
            ' actual radio or DSK answer in the same post clears the flag again below.
            S2SelectionCancel = True
            pageCommands.Add("closedialog", "dyndialog")
        End If

        'S2 authentication scheme prompt
        If parts("s2authradio") IsNot Nothing And PrompForS2AuthenticationSchemeDisplayed Then
            ' A radio answer is accepted only while the dialog is known to be on screen, so a
            ' stray s2authradio value cannot be taken as an answer; clearing both flags ends this
            ' prompt cycle.
            PrompForS2AuthenticationSchemeDisplayed = False
            PromptForS2AuthenticationScheme = False
            S2SelectionCancel = False
            S2AuthSelection = parts("s2authradio")
            pageCommands.Add("closedialog", "dyndialog")
        Else
            If PromptForS2AuthenticationScheme And Not PrompForS2AuthenticationSchemeDisplayed Then
                ' The Displayed flag makes the dialog get built and opened once per pending
                ' prompt; later postbacks, including timer ticks, skip this block until an answer
                ' arrives.
                PrompForS2AuthenticationSchemeDisplayed = True
                ' Cleared so an answer left over from an earlier inclusion is not read while the
                ' new prompt waits.
                S2AuthSelection = ""
                Dim authSB As New StringBuilder
                authSB.Append(FormStart("s2auth", "controlform", "post", ""))
                Dim authRadio As New jqRadioButton("s2authradio", PageName, False)
                ' Only the schemes the device reports as supported become options; each option's
                ' value is the SecuritySchemes enum name, which is what comes back in s2authradio
                ' and is stored as S2AuthSelection.
                If S2SupportsUnAuthenticated Then authRadio.values.Add("UnAuthenticated", Global.Zensys.ZWave.Enums.SecuritySchemes.S2_UNAUTHENTICATED.ToString)
                If S2SupportsAuthenticated Then authRadio.values.Add("Authenticated", Global.Zensys.ZWave.Enums.SecuritySchemes.S2_AUTHENTICATED.ToString)
                If S2SupportsAccessControl Then authRadio.values.Add("Access Control", Global.Zensys.ZWave.Enums.SecuritySchemes.S2_ACCESS.ToString)
                authSB.Append(authRadio.Build)
                authSB.Append("<br>" & vbCrLf & "UnAuthenticated=Less Secure")
                authSB.Append("<br>" & vbCrLf & "Authenticated=Most Secure, Requires PIN from Device")
                authSB.Append("<br>" & vbCrLf & "Select ""Cancel"" to add without security")
                Dim authCancel As New jqButton("bcancel", "Cancel", PageName, False)
                authSB.Append("<br><br>")
                authSB.Append(authCancel.Build)
                authSB.Append(Util.AddDialogLocal("dyndialog", "", 0, False, PageName, "", "S2 Authentication Mode", "Ok", -1, -1, True, True, False, True))
                authSB.Append(FormEnd())
                ' The form replaces the contents of dyndialog and opendialog shows it; the DSK
                ' prompt and the close commands above use the same dyndialog id.
                divToUpdate.Add("dyndialog", authSB.ToString)
                pageCommands.Add("opendialog", "dyndialog")
            End If
        End If

        'S2 DSK prompt
        If parts("s2dsktext") IsNot Nothing And PromptForS2DSK Then
            ' Unlike the authentication answer, a DSK answer is accepted whenever a DSK prompt is
            ' pending, whether or not the displayed flag is set.
            PrompForS2DSKDisplayed = False
            PromptForS2DSK = False
            S2SelectionCancel = False
            S2DSKSelection = parts("s2dsktext")
            pageCommands.Add("closedialog", "dyndialog")
        Else
            If PromptForS2DSK And Not PrompForS2DSKDisplayed Then
                PrompForS2DSKDisplayed = True
                ' Cleared for the same reason as S2AuthSelection: a previous DSK must not be
                ' mistaken for the answer to this prompt.
                S2DSKSelection = ""
                Dim dskSB As New StringBuilder
                dskSB.Append(FormStart("s2dsk", "controlform", "post", ""))
                ' The box starts filled with "00000" and posts back as s2dsktext; whatever is
                ' typed is stored in S2DSKSelection as is, with no check on length or digits.
                Dim dskText As New jqTextBox("s2dsktext", "text", "00000", PageName, 8, False)
                dskSB.Append(dskText.Build)
                dskSB.Append(Util.AddDialogLocal("dyndialog", "", 0, False, PageName, "", "Enter 5 digits of DSK or PIN", "Ok", -1, -1, True, True, False, True))
                dskSB.Append("<br>" & vbCrLf & "The DSK is printed on the device package, or the device itself<br>")
                dskSB.Append("<br>" & vbCrLf & "Verify the DSK from the device:<br>")
                ' The DSK the device reported is shown so the user can compare it with the one
                ' printed on the device before typing the digits.
                dskSB.Append(S2DSK)
                dskSB.Append("<br><br>")
                Dim dskCancel As New jqButton("bcancel", "Cancel", PageName, False)
                dskSB.Append("<br>")
                dskSB.Append(dskCancel.Build)
                dskSB.Append(FormEnd())
                divToUpdate.Add("dyndialog", dskSB.ToString)
                pageCommands.Add("opendialog", "dyndialog")
            End If
        End If

        ' The shared management handling runs on every postback, timer ticks included, and always
        ' before this page's own field handling.
        postBackProcManage(data, user, userRights)

        'Page refresh timer
        If parts("action") = "updatetime" Then
            ' On a timer tick each interface is checked once: pending initialisation is run, or a
            ' view flagged for refresh is redrawn.
            If HSPI.gInterfaceSettings.Count > 0 Then
                For ctr As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                    tSI = HSPI.gInterfaceSettings.GetByIndex(ctr)

                    If (tSI Is Nothing) Then
                        Continue For
                    End If

                    ' An interface marked EXECUTE is initialised synchronously inside this web
                    ' request and then set back to IDLE so the next tick does not start it again;
                    ' a failure to set IDLE is ignored.
                    If tSI.InitAction = ZW_ConstantsEnums.InitActionMode.EXECUTE Then
                        Dim initResult As Util.InterfaceInitFailure = Util.InitSingleInterface(tSI.Unique, True)

                        Try
                            HSPI.gInterfaceSettings(tSI.Unique).InitAction = ZW_ConstantsEnums.InitActionMode.IDLE
                        Catch ex As Exception

                        End Try

                        ' Re-read by index so that tSI is the object stored at this position after
                        ' the init call; the shutdown or database save below acts on that object.
                        tSI = HSPI.gInterfaceSettings.GetByIndex(ctr)

                        ' A non-empty Result means the init failed: the reason is shown and
                        ' logged, and the interface's API is shut down with any error ignored.
                        If Not String.IsNullOrEmpty(initResult.Result) Then
                            divToUpdate.Add("zwave_errormessage", "Interface init failed: " & initResult.Result)
                            LogError("The Interface failed the initialization: " & initResult.Result, Nothing, "")
                            Try
                                tSI.API.ShutDown_ZWaveAPI()
                            Catch ex As Exception

                            End Try
                        Else
                            divToUpdate.Add("zwave_errormessage", "")
                            ' On success the settings are saved, and the network is written to the
                            ' database only when the API reports a valid home ID and a network
                            ' object; errors from that save are swallowed.
                            Util.SaveSettings(False)
                            Try
                                If tSI IsNot Nothing AndAlso tSI.API IsNot Nothing Then
                                    If tSI.API.ValidHomeID() AndAlso tSI.API.MyNetwork() IsNot Nothing Then Database_Utils.DoDBConfigItem(Util.DBDoWhat.SaveZWNetwork, tSI.API.MyNetwork(), 0)
                                End If
                            Catch ex As Exception

                            End Try
                        End If

                        ' After an init attempt, success or failure, the network list and this
                        ' interface's box are both rebuilt, with the box drawn open.
                        divToUpdate.Add("networks_div", GetConfiguredNetworks())
                        divToUpdate.Add("IFDIV_" & tSI.Unique.Trim.ToUpper, ZWAPIBox(tSI, SliderState.Open, SliderState.Whatever))
                    ElseIf tSI.NeedToRefreshView Then
                        ' The flag is cleared before redrawing, so each request to refresh the
                        ' view produces exactly one redraw using the slider state last shown.
                        tSI.NeedToRefreshView = False
                        divToUpdate.Add("IFDIV_" & tSI.Unique.Trim.ToUpper, ZWAPIBox(tSI, tSI.LastSliderState, SliderState.Whatever))
                    End If
                Next
            End If

            Return MyBase.postBackProc(page, data, user, userRights)
        End If

        'MAKE SURE ALL VARIABLES INITIALIZED
        Dim savedIFace As clsZW_IFace = Nothing
        ' The saved* values are filled by the second pass; an empty string or a zero port means
        ' the field was not posted and leaves the existing setting unchanged.
        Dim savedCOMPort As String = ""
        Dim savedNewName As String = ""
        Dim savedMakeMainS As New SortedList
        Dim savedIPAddress As String = ""
        Dim savedIPAddressZNET As String = ""
        Dim savedIPPort As Integer
        ' Despite its name, this holds the Unique ID of whatever interface the post acts on, for
        ' every action; the value "NEWINTERFACE" targets the unsaved add form.
        Dim InterfaceToDelete As String = ""
        ' Set whenever any interface action or field is detected, and it gates the whole apply
        ' section; the actual make-main choice is carried separately in savedMakeMainS.
        Dim MakeMainYes As Boolean = False
        ' Stays Nuttin for plain field edits; only an id value starting ADD_, DELETE_, INIT_,
        ' OFFLINE_, INITU_ or OFFLINEU_ changes it.
        Dim SavedButton As eButton = eButton.Nuttin

        ' delnet is reused as a scratch home ID by all of the per-network prefixes below; delnets
        ' collects the home IDs whose removal is confirmed in this post.
        Dim delnet As String = ""
        Dim delnets As New List(Of String)

        ' NetRemoveConfirmed persists between postbacks as a comma-separated list of home IDs
        ' whose delete button has been pressed once.
        If NetRemoveConfirmed Is Nothing Then NetRemoveConfirmed = ""


        ' First pass: network options and names are applied as they are met, but interface fields
        ' are only used to find the target interface.
        For ctr As Integer = 0 To parts.Count - 1
            name = parts.GetKey(ctr)
            value = parts(name).Trim

            If name Is Nothing Then Continue For
            If String.IsNullOrEmpty(name.Trim) Then Continue For

            If name = "action" And value = "updatetime" Then
                'No Action, just a page reload
            End If

            'Check For Network Removal
            If (name.StartsWith("DeleteNet_")) Then
                ' Home IDs are exactly 8 characters; for example DeleteNet_0A1B2C3D yields
                ' 0A1B2C3D, and any other length is ignored.
                delnet = name.Substring(10).Trim
                If (delnet.Length = 8) Then

                    ' Removal takes two presses: the first appends ",0A1B2C3D" to the list and
                    ' redraws the network panel, and a second press finds the ID already in the
                    ' list and queues the real removal for after this loop.
                    If NetRemoveConfirmed.Contains(delnet) Then
                        'Delete It
                        delnets.Add(delnet)
                    Else
                        NetRemoveConfirmed &= "," & delnet
                    End If

                    NetworkSlider = SliderState.Open
                    divToUpdate.Add("networks_div", GetConfiguredNetworks())
                End If

            ElseIf (name.StartsWith("CancelNet_")) Then
                delnet = name.Substring(10).Trim
                If (delnet.Length = 8) Then
                    ' Cancel removes only the ID text and leaves its comma, so
                    ' ",0A1B2C3D,11223344" becomes ",,11223344"; double commas are collapsed only
                    ' after a successful removal.
                    NetRemoveConfirmed = NetRemoveConfirmed.Replace(delnet, "")
                    NetworkSlider = SliderState.Open
                    divToUpdate.Add("networks_div", GetConfiguredNetworks())
                End If

            ElseIf (name = "NetSlider") Then
                ' The open or closed state of the networks panel is remembered for the next
                ' render; any other value leaves it unchanged.
                If (value = "tab_open") Then
                    NetworkSlider = SliderState.Open
                ElseIf (value = "tab_close") Then
                    NetworkSlider = SliderState.Closed
                End If
            End If

            If name.StartsWith("LogZWPoll_") Then
                ' Reads the 8 characters that follow the 10-character prefix, so
                ' LogZWPoll_0A1B2C3D yields 0A1B2C3D.
                delnet = name.Substring(10, 8)
                If (delnet Is Nothing) Then delnet = ""
                delnet = delnet.Trim
                If (Not String.IsNullOrEmpty(delnet.Trim) AndAlso delnet.Length = 8) Then
                    Dim casnet As clsZWNetwork_V3dot0 = Nothing
                    casnet = DM.Network_Get_30(delnet)
                    If (casnet IsNot Nothing) Then
                        ' The checkbox posts "checked" or "unchecked"; the INI key under section
                        ' Net_<HomeID> is written, and the options div redrawn, only when the
                        ' value actually changes, so repeated posts do nothing.
                        If (value.Trim.ToLower = "checked") Then
                            If (Not casnet.gLogZWPollErrors) Then
                                casnet.gLogZWPollErrors = True
                                SaveINISetting("Net_" & casnet.HomeID, "LogZWPollErrors", casnet.gLogZWPollErrors.ToString, "")
                                divToUpdate.Add("NetOptions_" & casnet.HomeID, GetOptionsDiv(casnet))
                            End If
                        ElseIf (value.Trim.ToLower = "unchecked") Then
                            If (casnet.gLogZWPollErrors) Then
                                casnet.gLogZWPollErrors = False
                                SaveINISetting("Net_" & casnet.HomeID, "LogZWPollErrors", casnet.gLogZWPollErrors.ToString, "")
                                divToUpdate.Add("NetOptions_" & casnet.HomeID, GetOptionsDiv(casnet))
                            End If
                        End If
                    End If
                End If
            End If

            If name.StartsWith("AllowNonScene_") Then
                ' Same checked/unchecked pattern as poll logging, with a 14-character prefix,
                ' stored under AlwaysAllowNonSceneDevices.
                delnet = name.Substring(14, 8)
                If (delnet Is Nothing) Then delnet = ""
                delnet = delnet.Trim
                If (Not String.IsNullOrEmpty(delnet.Trim) AndAlso delnet.Length = 8) Then
                    Dim casnet As clsZWNetwork_V3dot0 = Nothing
                    casnet = DM.Network_Get_30(delnet)
                    If (casnet IsNot Nothing) Then
                        If (value.Trim.ToLower = "checked") Then
                            If (Not casnet.AlwaysAllowNonSceneDevices) Then
                                casnet.AlwaysAllowNonSceneDevices = True
                                SaveINISetting("Net_" & casnet.HomeID, "AlwaysAllowNonSceneDevices", casnet.AlwaysAllowNonSceneDevices.ToString, "")
                                divToUpdate.Add("NetOptions_" & casnet.HomeID, GetOptionsDiv(casnet))
                            End If
                        ElseIf (value.Trim.ToLower = "unchecked") Then
                            If (casnet.AlwaysAllowNonSceneDevices) Then
                                casnet.AlwaysAllowNonSceneDevices = False
                                SaveINISetting("Net_" & casnet.HomeID, "AlwaysAllowNonSceneDevices", casnet.AlwaysAllowNonSceneDevices.ToString, "")
                                divToUpdate.Add("NetOptions_" & casnet.HomeID, GetOptionsDiv(casnet))
                            End If
                        End If
                    End If
                End If
            End If

            If name.StartsWith("PollFailures_") Then
                delnet = name.Substring(13, 8)
                If (delnet Is Nothing) Then delnet = ""
                delnet = delnet.Trim
                If (Not String.IsNullOrEmpty(delnet.Trim) AndAlso delnet.Length = 8) Then
                    Dim casnet As clsZWNetwork_V3dot0 = Nothing
                    casnet = DM.Network_Get_30(delnet)
                    If (casnet IsNot Nothing) Then
                        ' -1 marks bad input: non-numeric text or a value outside Int16 (-32768 to
                        ' 32767) ends up as -1 through the catch, and any negative is ignored. For
                        ' example "3" is stored, while "abc", "-2" and "40000" change nothing; "0"
                        ' is accepted.
                        Dim value16 As Int16 = -1
                        Try
                            value16 = Convert.ToInt16(value)
                        Catch ex As Exception
                            value16 = -1
                        End Try
                        If (value16 >= 0) Then
                            If (value16 <> casnet.gZwavePollFailures) Then
                                casnet.gZwavePollFailures = value16
                                SaveINISetting("Net_" & casnet.HomeID, "gZwavePollFailures", casnet.gZwavePollFailures.ToString, "")
                                divToUpdate.Add("NetOptions_" & casnet.HomeID, GetOptionsDiv(casnet))
                            End If
                        End If
                    End If
                End If
            End If

            If name.StartsWith("NoHSZWave_") Then
                ' Same pattern again for the NoHSZWave flag, with a 10-character prefix.
                delnet = name.Substring(10, 8)
                If (delnet Is Nothing) Then delnet = ""
                delnet = delnet.Trim
                If (Not String.IsNullOrEmpty(delnet.Trim) AndAlso delnet.Length = 8) Then
                    Dim casnet As clsZWNetwork_V3dot0 = Nothing
                    casnet = DM.Network_Get_30(delnet)
                    If (casnet IsNot Nothing) Then
                        If (value.Trim.ToLower = "checked") Then
                            If (Not casnet.gNoHSZWave) Then
                                casnet.gNoHSZWave = True
                                SaveINISetting("Net_" & casnet.HomeID, "NoHSZWave", casnet.gNoHSZWave.ToString, "")
                                divToUpdate.Add("NetOptions_" & casnet.HomeID, GetOptionsDiv(casnet))
                            End If
                        ElseIf (value.Trim.ToLower = "unchecked") Then
                            If (casnet.gNoHSZWave) Then
                                casnet.gNoHSZWave = False
                                SaveINISetting("Net_" & casnet.HomeID, "NoHSZWave", casnet.gNoHSZWave.ToString, "")
                                divToUpdate.Add("NetOptions_" & casnet.HomeID, GetOptionsDiv(casnet))
                            End If
                        End If
                    End If
                End If
            End If

            If (name.StartsWith("Friendly_")) Then
                ' Mid is 1-based, so position 10 skips the 9-character "Friendly_" prefix; unlike
                ' the other prefixes it takes the whole remainder, so any length other than 8 is
                ' logged and skipped.
                Dim homeid As String = Mid(name, 10).Trim.ToUpper
                If (homeid Is Nothing) Then homeid = ""
                If (String.IsNullOrEmpty(homeid.Trim)) Then Continue For
                If (homeid.Length <> 8) Then
                    LogError("Invalid HomeID for Friendly Name Change: " & homeid, Nothing, "")
                    Continue For
                End If

                Dim nval As String = value.Trim

                ' A blank name falls back to a default, so a cleared field for 0A1B2C3D becomes
                ' "Network 0A1B2C3D".
                If (String.IsNullOrEmpty(nval.Trim)) Then nval = "Network " & homeid

                Try
                    If (Not DM.AddFriendly(homeid, nval)) Then
                        ' The home ID and name come from the form, so they are HTML-encoded before
                        ' being put into the error div.
                        divToUpdate.Add("zwave_errormessage", "Friendly name failed to be added/updated: " & HttpUtility.HtmlEncode(homeid) & "/" & HttpUtility.HtmlEncode(nval))
                    Else
                        Dim cnet As clsZWNetwork_V3dot0 = Nothing
                        cnet = DM.Network_Get_30(homeid)
                        If (cnet IsNot Nothing) Then
                            divToUpdate.Add("NetOptions_" & cnet.HomeID, GetOptionsDiv(cnet))
                        End If
                    End If
                Catch ex As Exception
                    divToUpdate.Add("zwave_errormessage", "Exception adding/updating Friendly name: " & HttpUtility.HtmlEncode(homeid) & "/" & HttpUtility.HtmlEncode(nval) & ", Ex=" & HttpUtility.HtmlEncode(ex.Message))
                End Try
            End If

            'Check for Interface Delete
            If String.IsNullOrEmpty(InterfaceToDelete.Trim) Then

#Region "UID Check"
                If (name = "id") Then
                    ' CANCELADD only forces a page refresh; SHOW_NEW_INTERFACE switches CSS
                    ' visibility to reveal the add form and hide the button that opens it.
                    If (value = "CANCELADD") Then
                        pageCommands.Add("REFRESH", "TRUE")
                    ElseIf (value = "SHOW_NEW_INTERFACE") Then
                        propertySet.Add("DIV_ADD_INTERFACE", "setcss=visibility=visible")
                        propertySet.Add("SHOW_NEW_INTERFACE_ID598385", "setcss=visibility=hidden")
                    ElseIf (value.StartsWith("ADD_")) Then
                        ' Each Mid start is the prefix length plus one; for example "DELETE_" is 7
                        ' characters, so Mid("DELETE_ABC", 8) gives "ABC". Which button was
                        ' pressed is worked out again in the second pass.
                        InterfaceToDelete = Mid(value, 5).Trim
                        MakeMainYes = True
                    ElseIf (value.StartsWith("DELETE_")) Then
                        InterfaceToDelete = Mid(value, 8).Trim
                        MakeMainYes = True
                    ElseIf (value.StartsWith("INIT_")) Then
                        InterfaceToDelete = Mid(value, 6).Trim
                        MakeMainYes = True
                    ElseIf (value.StartsWith("OFFLINE_")) Then
                        InterfaceToDelete = Mid(value, 9).Trim
                        MakeMainYes = True
                    ElseIf (value.StartsWith("INITU_")) Then
                        InterfaceToDelete = Mid(value, 7).Trim
                        MakeMainYes = True
                    ElseIf (value.StartsWith("OFFLINEU_")) Then
                        InterfaceToDelete = Mid(value, 10).Trim
                        MakeMainYes = True
                    ElseIf (value.StartsWith("MakeMain_")) Then
                        InterfaceToDelete = Mid(value, 10).Trim
                        MakeMainYes = True
                    End If
                Else
                    ' For field changes the interface ID is the suffix of the field name; a
                    ' MakeMain_ field counts only when its value is "Submit".
                    If (name.StartsWith("MakeMain_")) Then
                        If (value = "Submit") Then
                            InterfaceToDelete = Mid(name, 10).Trim
                            MakeMainYes = True
                        End If
                    ElseIf (name.StartsWith("COMPort_")) Then
                        InterfaceToDelete = Mid(name, 9).Trim
                        MakeMainYes = True
                    ElseIf (name.StartsWith("NewName_")) Then
                        InterfaceToDelete = Mid(name, 9).Trim
                        MakeMainYes = True
                    ElseIf (name.StartsWith("IFModel_")) Then
                        InterfaceToDelete = Mid(name, 9).Trim
                        MakeMainYes = True

                    ElseIf (name.StartsWith("IPAddress_")) Then
                        InterfaceToDelete = Mid(name, 11).Trim
                        MakeMainYes = True
                    ElseIf (name.StartsWith("IPAddressZNET_")) Then
                        InterfaceToDelete = Mid(name, 15).Trim
                        MakeMainYes = True
                    ElseIf (name.StartsWith("IPPort_")) Then
                        InterfaceToDelete = Mid(name, 8).Trim
                        MakeMainYes = True
                    End If
                End If
#End Region

            End If
        Next

        'Handle Network Removal
        If (delnets IsNot Nothing AndAlso delnets.Count > 0) Then
            ' Removal runs after the loop so that every confirmed network in the post is handled.
            ' An empty return from RemoveAllTracesOfNetwork means success, and the ID is dropped
            ' from the confirmation list; any other return is error text, added to
            ' NetRemoveMessage with a <br> separator.
            Dim ntrl As String = ""
            For Each n As String In delnets
                ntrl = RemoveAllTracesOfNetwork(n)
                If (ntrl Is Nothing) Then ntrl = ""

                If (String.IsNullOrEmpty(ntrl.Trim)) Then
                    NetRemoveConfirmed = NetRemoveConfirmed.Replace(n, "")
                    ' One Replace pass tidies the gap left by the removed ID, so
                    ' ",0A1B2C3D,11223344" with the first ID removed becomes ",11223344".
                    NetRemoveConfirmed = NetRemoveConfirmed.Replace(",,", ",")
                Else
                    If (NetRemoveMessage Is Nothing) Then NetRemoveMessage = ""
                    If (String.IsNullOrEmpty(NetRemoveMessage.Trim)) Then
                        NetRemoveMessage = ntrl
                    Else
                        NetRemoveMessage &= "<br>" & vbNewLine & ntrl
                    End If
                End If
            Next
            delnets.Clear()
            divToUpdate.Add("networks_div", GetConfiguredNetworks())
        End If

        'Handle the normal stuff
        If (Not String.IsNullOrEmpty(InterfaceToDelete.Trim)) Then
            ' Second pass, run only when a target was found: field values are collected for that
            ' target. Field-name suffixes are not compared with it, so every interface field in
            ' the post is applied to the one target.
            For ctr As Integer = 0 To parts.Count - 1
                name = parts.GetKey(ctr)
                value = parts(name).Trim

                If name Is Nothing Then Continue For
                If String.IsNullOrEmpty(name.Trim) Then Continue For

                If name = "action" And value = "updatetime" Then
                    'No Action, just a page reload
                End If

#Region "UID Check"
                If (name = "id") Then
                    ' The id value decides SavedButton; the INITU_ and OFFLINEU_ variants map to
                    ' the same Init_ and Offline_ actions as INIT_ and OFFLINE_.
                    If (value.StartsWith("MakeMain_")) Then
                        MakeMainYes = True
                    ElseIf (value.StartsWith("ADD_")) Then
                        SavedButton = eButton.Add_
                    ElseIf (value.StartsWith("DELETE_")) Then
                        SavedButton = eButton.Delete_
                    ElseIf (value.StartsWith("INIT_")) Then
                        SavedButton = eButton.Init_
                    ElseIf (value.StartsWith("OFFLINE_")) Then
                        SavedButton = eButton.Offline_
                    ElseIf (value.StartsWith("INITU_")) Then
                        SavedButton = eButton.Init_
                    ElseIf (value.StartsWith("OFFLINEU_")) Then
                        SavedButton = eButton.Offline_
                    End If
                Else
                    If (name.StartsWith("MakeMain_")) Then
                        ' A checked make-main box records the target ID once; the sorted list's
                        ' key test stops duplicates.
                        If (value.Trim.ToLower = "checked") Then
                            Try
                                If (Not savedMakeMainS.ContainsKey(InterfaceToDelete)) Then savedMakeMainS.Add(InterfaceToDelete, InterfaceToDelete)
                            Catch ex As Exception

                            End Try
                        End If
                    ElseIf (name.StartsWith("COMPort_")) Then
                        Try
                            savedCOMPort = value
                        Catch ex As Exception
                            savedCOMPort = ""
                        End Try
                    ElseIf (name.StartsWith("NewName_")) Then
                        savedNewName = value.Trim
                    ElseIf (name.StartsWith("IFModel_")) Then

                        Try
                            ' The posted value is the integer of a ZwaveInterfaceModel; text that
                            ' cannot be parsed falls back to a_NONE. The chosen object is also
                            ' kept in gTempIFace.
                            savedIFace = New clsZW_IFace(Convert.ToInt32(value.Trim))
                        Catch ex As Exception
                            savedIFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                        End Try

                        gTempIFace = savedIFace

                        ' Picking a model supplies defaults: port 2001 for ZNET, a serial device
                        ' chosen by board type for INTERNAL, and /dev/ttyACM0 for the USB sticks.
                        ' Because these overwrite savedCOMPort, the key order matters: a COMPort_
                        ' field handled after IFModel_ replaces the default, and one handled
                        ' before it is replaced.
                        If (savedIFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET) Then
                            savedIPPort = 2001
                        End If

                        If (savedIFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.INTERNAL) Then
                            If (Util.IsBPIBoard()) Then
                                savedCOMPort = "/dev/ttyS2" 'Banana
                            Else
                                savedCOMPort = "/dev/ttyAMA0" 'No banana
                            End If
                        End If

                        If (savedIFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.HS_UZB Or savedIFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.ZWAVE_ME_UZB Or savedIFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB) Then
                            savedCOMPort = "/dev/ttyACM0"
                        End If

                    ElseIf (name.StartsWith("IPAddress_")) Then
                        savedIPAddress = value.Trim
                    ElseIf (name.StartsWith("IPAddressZNET_")) Then
                        savedIPAddressZNET = value.Trim
                    ElseIf (name.StartsWith("IPPort_")) Then
                        ' When the post was triggered by a model change (the body contains
                        ' "id=IFModel"), the posted port is ignored so the ZNET default or the
                        ' existing port stays.
                        If (Not data.Contains("id=IFModel")) Then savedIPPort = Convert.ToInt32(value.Trim)
                    End If
                End If
#End Region

            Next
        End If

        Dim foundOne As Boolean = False
        Dim foundSeq As Integer = 0

        ' Apply section: the new-interface form and existing interfaces take separate paths, and
        ' then any make-main choice is applied.
        If (MakeMainYes) Then

#Region "Make Main Configuration Changed"
            If InterfaceToDelete.Trim.ToUpper = "NEWINTERFACE" Then
                ' Only the Add button turns the staged AddIFace into a real collection entry; any
                ' other post for NEWINTERFACE just updates the staging record.
                If (SavedButton = eButton.Add_) Then
                    If (AddIFace Is Nothing) Then AddIFace = New Interface_INI_Data With {.Disabled = True}
                    ' Fields are copied into a new object so AddIFace stays a separate staging
                    ' record, with IFace rebuilt from the model. Posted values then override them,
                    ' and IFace and FriendlyName are replaced even when the post carried no model
                    ' or name.
                    tSI = New Interface_INI_Data With {.Disabled = True}
                    If (AddIFace.API IsNot Nothing) Then tSI.API = AddIFace.API
                    tSI.COMPort = AddIFace.COMPort
                    tSI.FriendlyName = AddIFace.FriendlyName
                    tSI.HomeIDRaw = AddIFace.HomeIDRaw
                    If (AddIFace.IFace IsNot Nothing) Then
                        tSI.IFace = New clsZW_IFace(AddIFace.IFace.ZModel)
                    Else
                        tSI.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                    End If
                    tSI.IPAddress = AddIFace.IPAddress
                    tSI.ZNETName = AddIFace.ZNETName
                    tSI.IsMain = AddIFace.IsMain
                    tSI.Node = AddIFace.Node
                    tSI.Port = AddIFace.Port
                    ' A fresh GUID becomes the key; the entry is created with Disabled set, so the
                    ' interface does not run until it is initialised.
                    tSI.Unique = Util.GenGUID()
                    'Make Changes
                    If (Not String.IsNullOrEmpty(savedCOMPort.Trim)) Then tSI.COMPort = savedCOMPort
                    If savedIPPort > 0 Then tSI.Port = savedIPPort
                    If (savedIPAddress IsNot Nothing AndAlso Not String.IsNullOrEmpty(savedIPAddress.Trim)) Then tSI.IPAddress = savedIPAddress
                    tSI.IFace = savedIFace
                    tSI.FriendlyName = savedNewName
                    tSI.IsMain = False

                    foundSeq = 0

                    ' Add throws on a duplicate key, which triggers a retry with a new GUID.
                    ' foundSeq reaches 1 to 4 on failures that are retried and 5 on the fifth
                    ' failure, which stops the loop with foundOne still True, so at most five keys
                    ' are tried.
                    Do
                        foundOne = False

                        SyncLock HSPI.gInterfaceSettings.SyncRoot
                            Try
                                HSPI.gInterfaceSettings.Add(tSI.Unique.Trim.ToUpper, tSI)
                            Catch ex As Exception
                                foundOne = True
                            End Try
                        End SyncLock

                        If foundOne Then
                            foundSeq += 1
                            tSI.Unique = Util.GenGUID()
                            If foundSeq < 5 Then Continue Do
                        End If
                        Exit Do

                    Loop


                    If foundOne Then
                        divToUpdate.Add("zwave_errormessage", "Failed to add the interface to the interface collection.")
                        LogError("Config failed to add the interface to the interface collection.", Nothing, "")
                    Else
                        divToUpdate.Add("zwave_errormessage", "")
                        pageCommands.Add("REFRESH", "TRUE")
                        ' Success clears the error text, refreshes the page and saves, so the new
                        ' entry persists.
                        Util.SaveSettings(False)
                    End If

                Else
                    ' savetoo records whether any staged value changed; the add form is redrawn
                    ' only then, and a staging record created in this request always counts as
                    ' changed.
                    Dim savetoo As Boolean = False
                    If AddIFace Is Nothing Then
                        AddIFace = New Interface_INI_Data With {.Disabled = True}
                        savetoo = True
                    End If

                    ' Forcing the ID to NEWINTERFACE lines the record up with the make-main key
                    ' check and the IF_NEWINTERFACE_content div.
                    AddIFace.Unique = "NEWINTERFACE"

                    'Make Changes
                    If (Not String.IsNullOrEmpty(savedCOMPort.Trim)) Then
                        ' Each posted value is compared first so that reposting an unchanged field
                        ' does not trigger a redraw.
                        If (AddIFace.COMPort <> savedCOMPort) Then
                            savetoo = True
                            AddIFace.COMPort = savedCOMPort
                        End If
                    End If

                    If savedIPPort > 0 Then
                        If (AddIFace.Port <> savedIPPort) Then
                            savetoo = True
                            AddIFace.Port = savedIPPort
                        End If
                    End If

                    If (savedIPAddress IsNot Nothing AndAlso Not String.IsNullOrEmpty(savedIPAddress.Trim)) Then
                        If (AddIFace.IPAddress <> savedIPAddress.Trim) Then
                            savetoo = True
                            AddIFace.IPAddress = savedIPAddress
                        End If
                    End If

                    If (savedIPAddressZNET IsNot Nothing AndAlso Not String.IsNullOrEmpty(savedIPAddressZNET.Trim)) Then
                        If (AddIFace.ZNETName <> savedIPAddressZNET.Trim) Then
                            savetoo = True
                            AddIFace.ZNETName = savedIPAddressZNET
                        End If
                    End If

                    If (AddIFace.IFace Is Nothing) Then AddIFace.IFace = New clsZW_IFace(ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE)
                    If (savedIFace IsNot Nothing) Then
                        If (AddIFace.IFace.ZModel <> savedIFace.ZModel) Then
                            savetoo = True
                            AddIFace.IFace = New clsZW_IFace(savedIFace.ZModel)
                        End If
                    End If

                    If AddIFace.FriendlyName Is Nothing Then AddIFace.FriendlyName = ""
                    If AddIFace.FriendlyName <> savedNewName Then
                        savetoo = True
                        AddIFace.FriendlyName = savedNewName
                    End If

                    If savedMakeMainS IsNot Nothing Then
                        ' The make-main key is matched upper-cased; a match marks the staged
                        ' record as main.
                        If savedMakeMainS.ContainsKey(AddIFace.Unique.Trim.ToUpper) Then
                            savetoo = True
                            AddIFace.IsMain = True
                        End If
                    End If

                    If (savetoo) Then divToUpdate.Add("IF_NEWINTERFACE_content", ZWAPIBox_Slider(AddIFace))

                End If
            Else
                ' Existing interface: under the lock the entry is found by case-insensitive Unique
                ' and copied into a new record, and the original is removed. If the removal
                ' throws, SavedTSi is cleared and no further action is taken on it.
                Dim SavedTSi As Interface_INI_Data = Nothing

                SyncLock HSPI.gInterfaceSettings.SyncRoot
                    For ctr As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                        tSI = HSPI.gInterfaceSettings.GetByIndex(ctr)

                        If (tSI Is Nothing) Then
                            Continue For
                        End If

                        If tSI.Unique.ToUpper = InterfaceToDelete.Trim.ToUpper Then
                            SavedTSi = New Interface_INI_Data
                            SavedTSi.API = tSI.API
                            SavedTSi.Disabled = tSI.Disabled
                            SavedTSi.COMPort = tSI.COMPort
                            SavedTSi.FriendlyName = tSI.FriendlyName
                            SavedTSi.HomeIDRaw = tSI.HomeIDRaw
                            ' IFace is rebuilt from the model instead of being shared with the
                            ' removed entry; tSI.IFace has to be non-null here.
                            SavedTSi.IFace = New clsZW_IFace(tSI.IFace.ZModel)
                            SavedTSi.IPAddress = tSI.IPAddress
                            SavedTSi.ZNETName = tSI.ZNETName
                            SavedTSi.IsMain = tSI.IsMain
                            ' An interface already marked main has its ID passed to MakeISetMain
                            ' before the copy takes its place.
                            If (tSI.IsMain) Then MakeISetMain(tSI.Unique)
                            SavedTSi.Node = tSI.Node
                            SavedTSi.Port = tSI.Port
                            SavedTSi.Unique = tSI.Unique
                            Try
                                HSPI.gInterfaceSettings.Remove(InterfaceToDelete.Trim.ToUpper)
                            Catch ex As Exception
                                SavedTSi = Nothing
                            End Try

                            Exit For
                        End If
                    Next
                End SyncLock

                If (SavedTSi IsNot Nothing) Then

                    ' For every action except Delete, the posted values are applied to the copy
                    ' and it goes back into the collection under the same key; Delete leaves the
                    ' entry removed.
                    If SavedButton <> eButton.Delete_ Then

                        Dim typechanged As Boolean = False

                        If (Not String.IsNullOrEmpty(savedCOMPort.Trim)) Then
                            SavedTSi.COMPort = savedCOMPort
                        End If

                        If (savedIPPort > 0) Then SavedTSi.Port = savedIPPort

                        If (savedIPAddress IsNot Nothing AndAlso Not String.IsNullOrEmpty(savedIPAddress.Trim)) Then
                            SavedTSi.IPAddress = savedIPAddress
                        End If

                        If (savedIPAddressZNET IsNot Nothing AndAlso Not String.IsNullOrEmpty(savedIPAddressZNET.Trim)) Then
                            SavedTSi.ZNETName = savedIPAddressZNET
                        End If

                        ' typechanged decides whether the interface box is redrawn. It is set when
                        ' the model differs, when no model was posted, or when a new non-empty
                        ' name is given.
                        If SavedTSi.IFace IsNot Nothing AndAlso savedIFace IsNot Nothing AndAlso SavedTSi.IFace.ZModel <> savedIFace.ZModel Then
                            typechanged = True
                        ElseIf savedIFace Is Nothing Then
                            typechanged = True
                        End If

                        If SavedTSi.IFace IsNot Nothing AndAlso savedIFace IsNot Nothing AndAlso SavedTSi.IFace.ZModel <> savedIFace.ZModel Then typechanged = True

                        If (savedIFace IsNot Nothing) Then SavedTSi.IFace = savedIFace

                        If SavedTSi.FriendlyName Is Nothing Then SavedTSi.FriendlyName = ""
                        ' An empty posted name keeps the current name here, unlike the add path,
                        ' which always takes the posted name.
                        If SavedTSi.FriendlyName <> savedNewName And savedNewName <> "" Then
                            SavedTSi.FriendlyName = savedNewName
                            typechanged = True
                        End If

                        ' Init enables the interface and Offline disables it; other buttons leave
                        ' Disabled as it was copied.
                        If SavedButton = eButton.Init_ Then
                            SavedTSi.Disabled = False

                        ElseIf SavedButton = eButton.Offline_ Then
                            SavedTSi.Disabled = True
                        End If

                        ' The entry was already removed during the search, so this Remove normally
                        ' finds nothing and its error is ignored. A failed Add sets foundOne,
                        ' which skips the settings save below.
                        SyncLock HSPI.gInterfaceSettings.SyncRoot
                            Try
                                HSPI.gInterfaceSettings.Remove(SavedTSi.Unique.Trim.ToUpper)
                            Catch ex As Exception

                            End Try

                            Try
                                HSPI.gInterfaceSettings.Add(SavedTSi.Unique.Trim.ToUpper, SavedTSi)
                            Catch ex As Exception
                                foundOne = True
                            End Try

                        End SyncLock

                        ' Set after the record is back in the collection, on the same object that
                        ' is stored there.
                        If SavedButton = eButton.Init_ Then SavedTSi.InitAction = ZW_ConstantsEnums.InitActionMode.START

                        If typechanged Then divToUpdate.Add("IF_" & InterfaceToDelete & "_content", ZWAPIBox_Slider(SavedTSi))

                        If Not foundOne Then Util.SaveSettings(False)

                    End If

                    Select Case SavedButton
                        ' Delete: the entry stays out of the collection. If it had an API, its
                        ' controller entry is looked up by home ID, the API is shut down, it is
                        ' removed from the controller's list by friendly name, and the reference
                        ' is dropped, with each step's errors ignored. Settings are then saved so
                        ' the deletion persists.
                        Case eButton.Delete_
                            If SavedTSi IsNot Nothing Then
                                If SavedTSi.API IsNot Nothing Then
                                    'remove from database

                                    Dim ctrl As clsZWDataManager.clsZWStuff = Nothing

                                    Try

                                        ctrl = DM.IFStuff_Get(SavedTSi.API.CTRL_HomeID)

                                    Catch ex As Exception
                                        ctrl = Nothing
                                    End Try

                                    Try

                                        SavedTSi.API.ShutDown_ZWaveAPI()

                                    Catch ex As Exception

                                    End Try

                                    If ctrl IsNot Nothing Then
                                        Try

                                            ctrl.IFace_Remove(SavedTSi.API.gFriendlyName)

                                        Catch ex As Exception

                                        End Try
                                    End If

                                    Try

                                        SavedTSi.API = Nothing

                                    Catch ex As Exception

                                    End Try
                                End If
                            End If

                            pageCommands.Add("REFRESH", "TRUE")
                            Util.SaveSettings(False)

                        Case eButton.Init_

                            Try

                            Catch ex As Exception

                            End Try

                            ' Init only refreshes the page; the record was already enabled and
                            ' marked START above.
                            pageCommands.Add("REFRESH", "TRUE")

                        Case eButton.Offline_

                            ' Offline shuts down the API if there is one, otherwise it shows a red
                            ' error. The box is redrawn open using tSI, which still holds the
                            ' matched entry from the search and has the same Unique as SavedTSi.
                            If SavedTSi.API Is Nothing Then
                                'Log Error
                                divToUpdate.Add("zwave_errormessage", Web_UI_Util.HTML_StartFont("#FF0000") & "The interface is not in a valid state.</font>")
                                LogError("An attempt to take an interface offline failed as the interface is not in a valid state.", Nothing, "")
                            Else
                                Try

                                    SavedTSi.API.ShutDown_ZWaveAPI()

                                Catch ex As Exception
                                    'Log Error
                                    divToUpdate.Add("zwave_errormessage", Web_UI_Util.HTML_StartFont("#D58000") & "Exception shutting down the interface: " & ex.Message & "</font>")
                                    LogError("Exception shutting down the interface: " & ex.Message, Nothing, "")
                                End Try
                            End If

                            divToUpdate.Add("IFDIV_" & tSI.Unique.Trim.ToUpper, ZWAPIBox(SavedTSi, SliderState.Open, SliderState.Whatever))

                    End Select
                End If
            End If

            ' Maps each controller home ID to the Unique of the interface chosen as main. Only
            ' interfaces whose API finished COM and full init and reports a valid home ID are
            ' included, and the first one per home ID wins.
            Dim HomeIDToUniqueID As New SortedList

            If savedMakeMainS IsNot Nothing Then
                If savedMakeMainS.Count > 0 Then
                    Dim tstr As String = ""
                    For ctr As Integer = 0 To savedMakeMainS.Count - 1
                        tstr = savedMakeMainS.GetKey(ctr).ToString.ToUpper
                        If HSPI.gInterfaceSettings IsNot Nothing Then
                            If HSPI.gInterfaceSettings.Count > 0 Then
                                SyncLock HSPI.gInterfaceSettings.SyncRoot
                                    For ctr2 As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                                        tSI = HSPI.gInterfaceSettings.GetByIndex(ctr2)

                                        If (tSI Is Nothing) Then
                                            Continue For
                                        End If

                                        If tSI.Unique.Trim.ToUpper = tstr.Trim.ToUpper Then
                                            If tSI.API IsNot Nothing Then
                                                If tSI.API.InitCOM Then
                                                    If tSI.API.InitFull Then
                                                        If ZWave_Utils.ValidHomeID(tSI.API.CTRL_HomeIDRaw) Then
                                                            If Not HomeIDToUniqueID.ContainsKey(tSI.API.CTRL_HomeID.ToUpper) Then HomeIDToUniqueID.Add(tSI.API.CTRL_HomeID.ToUpper, tSI.Unique.Trim.ToUpper)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                    Next
                                End SyncLock
                            End If
                        End If
                    Next
                End If
            End If

            If HomeIDToUniqueID IsNot Nothing Then
                If HomeIDToUniqueID.Count > 0 Then
                    Dim thid As String = ""
                    Dim tint As String = ""
                    Dim tbool As Boolean = False

                    ' For each home ID, every other interface on the same home ID loses IsMain.
                    ' tbool is set if the chosen interface was not main yet, which leads to
                    ' MakeISetMain, a save and a refresh, and then ends the loop after this home
                    ' ID.
                    For ctr As Integer = 0 To HomeIDToUniqueID.Count - 1

                        thid = HomeIDToUniqueID.GetKey(ctr).ToString.ToUpper
                        tint = HomeIDToUniqueID.GetByIndex(ctr).ToString.ToUpper

                        SyncLock HSPI.gInterfaceSettings.SyncRoot
                            For ctr2 As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                                tSI = HSPI.gInterfaceSettings.GetByIndex(ctr2)

                                If (tSI Is Nothing) Then
                                    Continue For
                                End If

                                If tSI.Unique.Trim = tint.Trim Then
                                    If Not tSI.IsMain Then tbool = True
                                Else
                                    If tSI.API IsNot Nothing Then
                                        If tSI.API.CTRL_HomeID.Trim.ToUpper = thid.Trim.ToUpper Then
                                            tSI.IsMain = False
                                        End If
                                    End If
                                End If
                            Next
                        End SyncLock
                        If tbool Then
                            MakeISetMain(tint)
                            Util.SaveSettings(False)
                            pageCommands.Add("REFRESH", "TRUE")
                        End If

                        ' The controller's interface list is then reordered so that the chosen
                        ' interface sits at index 0.
                        Dim tstuff As clsZWDataManager.clsZWStuff = Nothing

                        Try

                            tstuff = DM.IFStuff_Get(thid)

                        Catch ex As Exception
                            tstuff = Nothing
                        End Try

                        If tstuff IsNot Nothing Then

                            Dim tiface As ZWaveAPI = Nothing

                            Try
                                tiface = tstuff.IFace_Get_ByIndex(0)
                            Catch ex As Exception
                                tiface = Nothing
                            End Try

                            If tiface IsNot Nothing Then
                                ' If the chosen interface is already at index 0 and is the ZWMain
                                ' object, there is nothing to reorder; Exit For leaves the whole
                                ' home-ID loop, not just this entry.
                                If tiface.Unique.Trim.ToUpper = tint.Trim.ToUpper Then
                                    If tiface.gZWave IsNot Nothing Then
                                        If tiface.gZWave.ZWMain.Equals(tiface) Then
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If

                            Dim idx As Integer = 0

                            ' Null entries are removed without advancing idx, and the walk stops
                            ' if the list becomes empty. When the chosen interface is found past
                            ' index 0 it is removed and added again through IFace_Add.
                            Do
                                tiface = tstuff.IFace_Get_ByIndex(idx)

                                If tiface Is Nothing Then
                                    tstuff.IFace_Remove_ByIndex(idx)
                                    If tstuff.IFace_Count() < 1 Then Exit Do
                                Else
                                    If tiface.Unique.Trim.ToUpper = tint.Trim.ToUpper Then
                                        If idx = 0 Then
                                            'At the Top of the List, nuthin more to do
                                        Else
                                            tstuff.IFace_Remove_ByIndex(idx)
                                            If tiface Is Nothing Then
                                                tstuff.IFace_Add(tSI.API, False)
                                            Else
                                                If Not tiface.InitFull Then
                                                    tstuff.IFace_Add(tSI.API, False)
                                                Else
                                                    ' The IFace_Add flag is True only for a ZW050x chip
                                                    ' that is SUC, SIS or primary, on a fully
                                                    ' initialised, non-installer interface; for any
                                                    ' other chip type on that branch, no IFace_Add call
                                                    ' is made here.
                                                    If tiface.CTRL_IsInstaller Then
                                                        tstuff.IFace_Add(tSI.API, False)
                                                    Else
                                                        If tSI.API.CTRL_ChipType = Zensys.ZWave.Enums.ChipTypes.ZW050x Then
                                                            If tSI.API.CTRL_IsSUCorSISorPrimary Then
                                                                tstuff.IFace_Add(tSI.API, True)
                                                            Else
                                                                tstuff.IFace_Add(tSI.API, False)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        Exit Do
                                    End If
                                    ' idx advances only past entries that do not match, and the
                                    ' walk ends once it passes the last index.
                                    idx += 1
                                    If idx > tstuff.IFace_Count_MinusOne() Then
                                        Exit Do
                                    End If
                                End If
                            Loop
                        End If

                        If tbool Then Exit For
                    Next
                End If
            End If
#End Region

        End If


        ' The normal path returns through the base class as well, so all updates queued above go
        ' back to the page.
        Return MyBase.postBackProc(page, data, user, userRights)
    End Function

End Class
End Namespace
