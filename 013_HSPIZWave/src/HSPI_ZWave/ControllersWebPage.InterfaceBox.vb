' Builds pieces of the controllers web page and carries out two changes to shared plug-in state.
' RemoveAllTracesOfNetwork removes a Z-Wave network only when no existing HomeSeer device still
' points at it. It then clears that network's devices, friendly name, network entry, database rows
' and INI section, in that order. MakeISetMain walks the shared interface settings list under its
' lock so that at most one entry, the one matching the argument, carries the main flag. The other
' functions return HTML: GetOptionsDiv renders a per-network options form, and ZWAPIBox wraps an
' interface in a sliding tab whose headers come from IFSlider_Sel and IFSlider_UnSel and whose
' body comes from ZWAPIBox_Slider.
Option Strict Off
Option Explicit On
Imports System.IO
Imports HomeSeerAPI
Imports Newtonsoft
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.clsJQuery
Imports HSPI_ZWave.Util
Imports HSPI_ZWave.Web_UI_Util
Imports System.Text

Namespace HSPI_ZWave
Partial Public Class ControllersWebPage
    Inherits clsPageBuilder

    ''' <summary>
    ''' Returns an empty string when the network was removed, otherwise a readable reason. Nothing
    ''' is changed when validation fails or when the first device pass finds a device that still
    ''' exists in HomeSeer.
    ''' </summary>
    Private Function RemoveAllTracesOfNetwork(ByVal sNet As String) As String

        If sNet Is Nothing Then Return "Home ID provided to the Remove Network function is NOTHING"
        If String.IsNullOrEmpty(sNet.Trim) Then Return "Home ID provided to the Remove Network function is EMPTY"
        sNet = sNet.Trim
        ' The trimmed ID must be exactly eight characters, and HomeIDRawFromString plus
        ' ValidHomeID must accept it. For example " 0A1B2C3D " trims to eight characters and goes
        ' on to the validity check.
        If sNet.Length <> 8 Then Return "Home ID provided to the Remove Network function is an invalid length: " & sNet
        If Not ZWave_Utils.ValidHomeID(HomeIDRawFromString(sNet)) Then _
                    Return "Home ID provided to the Remove Network function is not valid: " & sNet
        ' The upper-cased ID is what the device comparisons below use, and that comparison is an
        ' exact string match. It is also what forms the INI section name.
        sNet = sNet.ToUpper

        Try

            'find all devices on that network, from HomeSeer via our references
            'if any show, bail out
            'if not, delete this network from HomeSeer
            'remove from friendly names collection
            'remove from gNetworkCollection
            'remove from INI file under net_sNET

            Dim DevicesOnNetwork() As clsZWaveDevice = Nothing
            Dim z As clsZWaveDevice = Nothing
            ' The device list is read once and walked twice. The first pass only checks for
            ' blockers, so a refusal returns before anything has been deleted.
            DevicesOnNetwork = Globals.DM.Device_Get_All()
            If DevicesOnNetwork IsNot Nothing AndAlso DevicesOnNetwork.Length > 0 Then
                Try
                    For Each z In DevicesOnNetwork
                        If z Is Nothing Then Continue For
                        If z.HomeID = sNet Then
                            ' Only a reference above zero that HomeSeer still reports as existing
                            ' blocks removal. A zero reference, a deleted HomeSeer device, or an
                            ' exception from the HomeSeer calls lets removal go on.
                            If z.dvRef > 0 Then
                                Try
                                    If Globals.hs.DeviceExistsRef(z.dvRef) Then Return "Could not remove the network " & sNet & " as the HomeSeer device " & Globals.hs.DeviceName(z.dvRef) & " is associated with this network."
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If

            ' Reached only when the guard pass found no blocker. Every device on the network has
            ' its database row removed and is then deleted from the device manager. Each step has
            ' its own Try, so one failure does not stop the rest.
            If DevicesOnNetwork IsNot Nothing AndAlso DevicesOnNetwork.Length > 0 Then
                Try
                    For Each z In DevicesOnNetwork
                        If z Is Nothing Then Continue For
                        If z.HomeID = sNet Then
                            Try
                                ' The database row is deleted before the in-memory device, and the
                                ' device's own reference is passed with it.
                                Database_Utils.DoDBConfigItem(DBDoWhat.DeleteZWDevice, z, z.dvRef)
                            Catch ex As Exception

                            End Try
                            Try
                                Globals.DM.Device_Delete(z)
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If

            ' Friendly name, network entry and database record are each removed inside their own
            ' Try. A failure in one still lets the later steps and the INI cleanup run.
            Try
                Globals.DM.RemoveFriendly(sNet)
            Catch ex As Exception

            End Try
            Try
                Globals.DM.Network_Remove(sNet)
            Catch ex As Exception

            End Try
            Try
                Database_Utils.DoDBConfigItem(DBDoWhat.DeleteZWNetwork, sNet, Nothing)
            Catch ex As Exception

            End Try

            ' The section name is "Net_" plus the upper-cased ID, e.g. Net_0A1B2C3D. SaveSettings
            ' then persists the change, and an exception from either falls to the outer Catch.
            ClearINISection("Net_" & sNet)
            SaveSettings()
            Return ""
        Catch ex As Exception
            ' Any exception not swallowed above becomes the returned message, so callers only ever
            ' see a string.
            Return "Exception removing network " & sNet & ":=" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' A Nothing or blank argument leaves every entry unchanged. An argument matching no entry
    ''' clears the main flag on all of them.
    ''' </summary>
    Private Sub MakeISetMain(ByVal Unique As String)

        If Unique Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(Unique.Trim) Then Exit Sub

        'finally the only one (in the many) interface entries should have the isMain property set
        '   and it should be the one provided as an argument

        Dim IData As Interface_INI_Data = Nothing
        Try
RestartScan:
            ' The lock is held for the whole scan, so code that also locks SyncRoot cannot see the
            ' list while flags are being switched.
            SyncLock HSPI.gInterfaceSettings.SyncRoot
                For i As Integer = 0 To HSPI.gInterfaceSettings.Count - 1
                    IData = HSPI.gInterfaceSettings.GetByIndex(i)
                    ' Removing a Nothing entry shifts the later indexes and shortens the list, so
                    ' the loop bound would be stale. Jumping to RestartScan leaves the SyncLock
                    ' block, releasing the lock, and the scan starts again at index 0 under a
                    ' fresh lock.
                    If IData Is Nothing Then HSPI.gInterfaceSettings.RemoveAt(i) : GoTo RestartScan
                    ' The match ignores case and surrounding spaces, so " abc" matches "ABC".
                    If IData.Unique.Trim.ToUpper = Unique.Trim.ToUpper Then  'this is the one
                        ' The entry is written back into the list at the same index only when its
                        ' flag actually changes.
                        If Not IData.IsMain Then IData.IsMain = True : HSPI.gInterfaceSettings.SetByIndex(i, IData)
                    Else    'not this one
                        If IData.IsMain Then IData.IsMain = False : HSPI.gInterfaceSettings.SetByIndex(i, IData)
                    End If
                Next
            End SyncLock

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty string for a Nothing network, and otherwise a posted form of network
    ''' options. Any exception while building it is returned as error text instead of the form.
    ''' </summary>
    Private Function GetOptionsDiv(ByRef zNet As clsZWNetwork_V3dot0) As String

        If zNet Is Nothing Then Return ""
        Try
            Dim hs As New System.Text.StringBuilder
            hs.Append(FormStart("OptsOver_" & zNet.HomeID, "OptsOverName_" & zNet.HomeID, "post"))

            'handle network options
            Dim CB As jqCheckBox = New jqCheckBox("NoHSZWave_" & zNet.HomeID, "", PageName, True, True)
            ' Each control id is a fixed prefix plus the home ID, e.g. NoHSZWave_0A1B2C3D. This
            ' keeps controls for different networks on one page distinct.
            CB.checked = zNet.gNoHSZWave
            CB.label = "No HomeSeer Associations"
            CB.toolTip = "Check this checkbox if you do not want the Z-Wave plug-in to receive Z-Wave status messages from devices and controllers.  You" & _
                " might do this if you have a very large network and wish to reduce Z-Wave traffic and routing, or if you are using the Z-Wave plug-in to" & _
                " configure Z-Wave in a second home where the Z-Wave plug-in will not be left running all the time."
            hs.Append(CB.Build)
            hs.Append("<br>" & vbCrLf)

            'do poll/wake up checkbox
            CB = New jqCheckBox("LogZWPoll_" & zNet.HomeID, "", PageName, True, True)
            CB.checked = zNet.gLogZWPollErrors
            CB.label = "Log Poll and Wake-Up Messages"
            CB.toolTip = "Check this checkbox if you want the Z-Wave plug-in to log messages related to polling (e.g. failures) and Wake-Up processing for" & _
                " battery operated (non listening) devices."
            hs.Append(CB.Build)
            hs.Append("<br>" & vbCrLf)

            'handle allow nonscene devices in scene controllers
            'some controllers (Like the GB Easywave based ones) are fine with non-scene devices
            'so this lets use decide to accept that, supported or not by the Cooper (Eaton) config file
            CB = New jqCheckBox("AllowNonScene_" & zNet.HomeID, "", PageName, True, True)
            ' Seeded from the network's current AlwaysAllowNonSceneDevices value, so the page
            ' shows the stored setting.
            CB.checked = zNet.AlwaysAllowNonSceneDevices
            CB.label = "Allow Non-Scene Nodes in Controllers"
            CB.toolTip = "Check this checkbox if you want the Z-Wave plug-in to allow non-scene capable nodes to be added to scene controller scenes. Cooper" &
                " (Eaton) controllers can handle non-scene devices but other controllers cannot. Use this option if you think your controller supports " &
                "non-scene devices. (You can add one to a scene controller scene and see if it works when activated.)"
            hs.Append(CB.Build)
            hs.Append("<br>" & vbCrLf)

            'set number of failures to poll/get level before we trigger HS event that easy us up to carry our a notification action
            'action _must_ have Tray Value Icon in it and insure the poll checkbox in the device poll page is checked...
            Dim TB As jqTextBox = New jqTextBox("PollFailures_" & zNet.HomeID, "text", zNet.gZwavePollFailures.ToString, PageName, 1, True)
            ' The box is seeded with the current poll failure limit as text. Its label is left
            ' empty because the caption is appended after the built control.
            TB.label = ""
            TB.toolTip = "Set this to the number of failures to poll/get level commands that the device can incurr before being set to an Error/Invalid" &
                " state, which can be used to trigger events so that a notification action can be carried out. " &
                "Note: This limit is not affected by other command or query transmissions to the node."
            hs.Append(TB.Build & "Poll Failure Limit")

            hs.Append(FormEnd())
            Return hs.ToString
        Catch ex As Exception
            Return "Error generating Z-Health option overlay: " & ex.Message
        End Try

    End Function

#Region "Interface API box"

    ''' <summary>
    ''' Header shown while the tab is open. The checks run in a fixed order: missing data,
    ''' placeholder entry, no API, fully initialized, port-level initialization, then a fallback.
    ''' Because InitFull is tested before InitCOM, an interface with both set shows as enabled.
    ''' </summary>
    Friend Function IFSlider_Sel(ByRef ISet As Interface_INI_Data) As String

        Dim hs As New StringBuilder

        If ISet Is Nothing Then
            ' A Nothing entry gets a fixed error header with an orange "(Unknown)" status, and no
            ' button.
            Return AddNBSP(2) & "Name: (Error)" & AddNBSP(10) & HTML_StartFont("#000000") & "Status: </font>" & HTML_StartFont("#D58000") & "(Unknown)</font>"
        End If

        ' The NEWINTERFACE placeholder, matched ignoring case and spaces, gets only its name and
        ' no button.
        If ISet.Unique.Trim.ToUpper = "NEWINTERFACE" Then Return AddNBSP(2) & "Name: " & ISet.FriendlyName
        Dim BUTT As jqButton

        If ISet.API Is Nothing Then
            BUTT = New jqButton("INIT_" & ISet.Unique, "Initialize", PageName, True)
            BUTT.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
            BUTT.imagePathPressed = BUTT.imagePathNormal
            BUTT.toolTip = "Disabled. Click this to attempt to initialize this interface/controller and bring it On-Line."
            ' Only this no-API case adds the "<-Click to Enable" hint after the button.
            hs.Append(AddNBSP(2) & "Name: " & ISet.FriendlyName & AddNBSP(2) & BUTT.Build & "<-Click to Enable")
            Return hs.ToString

        End If

        ' A fully initialized interface offers Take Offline with the check icon.
        If ISet.API.InitFull Then
            BUTT = New jqButton("OFFLINE_" & ISet.Unique, "Take Offline", PageName, True)
            BUTT.imagePathNormal = "\images\HomeSeer\ui\Enable-Check.png"
            BUTT.imagePathPressed = BUTT.imagePathNormal
            BUTT.toolTip = "Enabled.  Click to take this interface/controller OFFLINE (It will not be usable.)"
            hs.Append(AddNBSP(2) & "Name: " & ISet.FriendlyName & AddNBSP(2) & BUTT.Build)
            Return hs.ToString

        End If

        ' InitCOM without InitFull is shown as trouble: the same Take Offline id, but a warning
        ' icon.
        If ISet.API.InitCOM Then
            BUTT = New jqButton("OFFLINE_" & ISet.Unique, "Take Offline", PageName, True)
            BUTT.imagePathNormal = "\images\HomeSeer\ui\Warning.png"
            BUTT.imagePathPressed = BUTT.imagePathNormal
            BUTT.toolTip = "Trouble.  The interface is experiencing trouble initializing. Click to take this interface/controller OFFLINE " &
                "(It will not be usable.)"
            hs.Append(AddNBSP(2) & "Name: " & ISet.FriendlyName & AddNBSP(2) & BUTT.Build)
            Return hs.ToString

        End If

        'if we get here, could mean it is currently still trying to initialize after being disabled

        BUTT = New jqButton("INIT_" & ISet.Unique, "Initialize", PageName, True)
        ' Fallback for an API that has neither flag set. It shows the Initialize button without
        ' the hint text.
        BUTT.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
        BUTT.imagePathPressed = BUTT.imagePathNormal
        BUTT.toolTip = "Disabled. Click this to attempt to initialize this interface/controller and bring it On-Line."
        hs.Append(AddNBSP(2) & "Name: " & ISet.FriendlyName & AddNBSP(2) & BUTT.Build)
        Return hs.ToString

    End Function

    ''' <summary>
    ''' Header shown while the tab is closed. It follows the same decision order as IFSlider_Sel,
    ''' but button ids end in U (INITU_, OFFLINEU_), so they never clash with the open header's
    ''' buttons. Only the error and placeholder results get the "+ " prefix, and there is no leading
    ''' padding.
    ''' </summary>
    Friend Function IFSlider_UnSel(ByRef ISet As Interface_INI_Data) As String

        If ISet Is Nothing Then
            Return "+ Name: (Error)" & AddNBSP(10) & HTML_StartFont("#000000") & "Status: </font>" & HTML_StartFont("#D58000") & "(Unknown)</font>"
        End If
        If ISet.Unique.Trim.ToUpper = "NEWINTERFACE" Then Return "+ Name: " & ISet.FriendlyName
        Dim BUTT As jqButton

        If ISet.API Is Nothing Then
            BUTT = New jqButton("INITU_" & ISet.Unique, "Initialize", PageName, True)
            BUTT.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
            BUTT.imagePathPressed = BUTT.imagePathNormal
            BUTT.toolTip = "Disabled. Click this to attempt to initialize this interface/controller and bring it On-Line."
            Return "Name: " & ISet.FriendlyName & AddNBSP(2) & BUTT.Build
        End If

        If ISet.API.InitFull Then
            BUTT = New jqButton("OFFLINEU_" & ISet.Unique, "Take Offline", PageName, True)
            BUTT.imagePathNormal = "\images\HomeSeer\ui\Enable-Check.png"
            BUTT.imagePathPressed = BUTT.imagePathNormal
            BUTT.toolTip = "Enabled.  Click to take this interface/controller OFFLINE (It will not be usable.)"
            Return "Name: " & ISet.FriendlyName & AddNBSP(2) & BUTT.Build
        End If

        If ISet.API.InitCOM Then
            BUTT = New jqButton("OFFLINEU_" & ISet.Unique, "Take Offline", PageName, True)
            BUTT.imagePathNormal = "\images\HomeSeer\ui\Warning.png"
            BUTT.imagePathPressed = BUTT.imagePathNormal
            BUTT.toolTip = "Trouble.  The interface is experiencing trouble initializing. Click to take this interface/controller OFFLINE " &
                "(It will not be usable.)"
            Return "Name: " & ISet.FriendlyName & AddNBSP(2) & BUTT.Build
        End If

        'if we get here, could mean it is currently still trying to initialize after being disabled

        BUTT = New jqButton("INITU_" & ISet.Unique, "Initialize", PageName, True)
        BUTT.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
        BUTT.imagePathPressed = BUTT.imagePathNormal
        BUTT.toolTip = "Disabled. Click this to attempt to initialize this interface/controller and bring it On-Line."
        Return "Name: " & ISet.FriendlyName & AddNBSP(2) & BUTT.Build

    End Function

    Private Function ZWAPIBox(ByRef ISet As Interface_INI_Data,
                              Optional ByVal IFSS As SliderState = SliderState.Whatever,
                              Optional ByVal NISS As SliderState = SliderState.Whatever) As String

        'NB: the iset passed to this is the ISet for the interface... the NISS parameter was a mistake and is not used

        Dim ZAPI As ZWaveAPI = Nothing

        ' Without interface data only a plain message is returned, with no form.
        If ISet Is Nothing Then Return "Z-Wave Interface Data was NOTHING"

        Dim hs As New System.Text.StringBuilder
        Dim Sld As jqSlidingTab
        Dim b As tabContent

        ' Form, table and tab ids all carry the interface's Unique value, so several interface
        ' boxes can sit on one page.
        hs.Append(FormStart("ID_" & ISet.Unique, "Form_" & ISet.Unique, "post"))
        hs.Append(HTML_StartTable(1, , 100, "", "", HTML_TableAlign.NotSet) & vbCrLf)

        Sld = New jqSlidingTab("IF_" & ISet.Unique, PageName)
        b = Sld.tab

        ' When IFSS is nonzero, Open sets the tab open and any other value sets it closed. Only
        ' when IFSS equals Whatever does the API state pick instead: open when there is no API or
        ' it is not fully initialized, closed when InitFull is set. For example, Whatever with an
        ' API whose InitFull is False opens the tab.
        If IFSS <> 0 Then
            If IFSS = SliderState.Open Then Sld.initiallyOpen = True Else Sld.initiallyOpen = False
        End If
        If ISet.API Is Nothing Then
            If IFSS = SliderState.Whatever Then Sld.initiallyOpen = True
        ElseIf ISet.API.InitFull Then
            If IFSS = SliderState.Whatever Then Sld.initiallyOpen = False
        Else
            If IFSS = SliderState.Whatever Then Sld.initiallyOpen = True
        End If

        ' Both headers and the body are rendered once, at build time, from the interface's current
        ' state.
        b.tabName.Selected = IFSlider_Sel(ISet)
        b.tabName.Unselected = IFSlider_UnSel(ISet)
        b.tabContent = ZWAPIBox_Slider(ISet)
        hs.Append(HTML_StartRow & vbCrLf)
        hs.Append(HTML_StartCell("GroupSelectCell", 20) & vbCrLf)
        hs.Append(Sld.Build)
        hs.Append("</td>" & vbCrLf)
        hs.Append("</tr>" & vbCrLf & vbCrLf)
        hs.Append("</table>" & vbCrLf & vbCrLf)
        hs.Append(FormEnd)
        ' Assigning to the function name sets the returned HTML.
        ZWAPIBox = hs.ToString

    End Function

#End Region

End Class
End Namespace
