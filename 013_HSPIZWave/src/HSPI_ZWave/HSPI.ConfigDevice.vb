Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Namespace HSPI_ZWave
Partial Public Class HSPI
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements IPlugInAPI

    ''' <summary>
    ''' The Z-Wave tab of a device's config page: the messages left by ConfigDevicePost, the node
    ''' information and options, the node functions, and the settings, associations and firmware
    ''' sliders, each filled while ConfigDevicePost has it open for this device.
    ''' </summary>
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements IPlugInAPI.ConfigDevice
        Dim zd As clsZWaveDevice = Nothing
        ' A lookup that throws is handled like a missing device, so an unknown ref returns the red
        ' message below rather than an exception.
        Try
            zd = DM.Device_Get(ref)
        Catch ex As Exception
            zd = Nothing
        End Try
        If zd Is Nothing Then Return HTML_StartFont("#FF0000") & "Device " & ref.ToString & " is not a Z-Wave device known to the plug-in.</font>"

        Dim NetID As String = zd.HomeID
        Dim zNet As clsZWNetwork_V3dot0 = Nothing
        Try
            ' The home ID is trimmed and upper-cased before the lookup. An empty ID or a failed
            ' lookup leaves zNet Nothing, which still shows the info and options but hides the
            ' node functions and sliders.
            If Not String.IsNullOrEmpty(NetID) Then zNet = DM.Network_Get_30(NetID.Trim.ToUpper)
        Catch ex As Exception
            zNet = Nothing
        End Try

        Dim stb As New StringBuilder
        Try
            ' The hidden ref field carries the device reference back when the page posts.
            stb.Append(AddHidden("ref", ref.ToString))
            stb.Append(clsPageBuilder.DivStart("functionmessage", ""))
            ' ConfigDeviceMessage has no device check, so it is shown on any device's page while
            ' it is set.
            If Not String.IsNullOrEmpty(ConfigDeviceMessage) Then stb.Append(HTML_StartFont("#FF0000") & ConfigDeviceMessage & "</font><br>")
            ' The function message and audit result live in shared fields, so each is shown only
            ' for a matching device: the message by node ID alone, the audit result by the ref of
            ' zdFunction.
            If Not String.IsNullOrEmpty(FunctionMessage) AndAlso FunctionMessageNodeID = zd.Node_ID Then stb.Append(HTML_StartFont("#000080") & FunctionMessage & "</font><br>")
            If Not String.IsNullOrEmpty(AuditResult) AndAlso zdFunction IsNot Nothing AndAlso zdFunction.dvRef = ref Then stb.Append(AuditResult & "<br>")
            ' The spinner has no device check either.
            If SpinnerSpinning Then stb.Append(New clsJQuery.jqSpinner("function_spinner", "Please wait...").Build & "<br>")
            stb.Append(clsPageBuilder.DivEnd())

            stb.Append(ConfigDevice_GenInfo(zd, NetID))
            stb.Append(ConfigDevice_GenOptions(zd, NetID))

            ' Node functions and sliders need both a parent device and a resolved network, since
            ' the sliders pass zNet on to their page builders.
            If zd.PARENT AndAlso zNet IsNot Nothing Then
                stb.Append(HTML_StartTable(, , 100))
                stb.Append(HTML_StartRow() & HTML_StartCell("tableheader", 8) & "Node Functions</td></tr>" & vbCrLf)
                stb.Append(HTML_StartRow() & HTML_StartCell("tablecell", 8, HTML_Align.LEFT))
                ' Each pair is a button ID and its label. Only the audit ID is made per device,
                ' e.g. AuditStart_42 for ref 42.
                For Each f As String() In {New String() {"Rescan", "Rescan"}, New String() {"Optimize_Light", "Optimize"}, New String() {"Optimize_Regular", "Full Optimize"},
                                          New String() {"Optimize_Full", "Optimize and Return Routes"}, New String() {"Find_Best_Interface", "Find Best Interface"},
                                          New String() {"AuditStart_" & ref.ToString, "Audit"}, New String() {"Remove", "Remove Failed Node"}, New String() {"Replace", "Replace Failed Node"}}
                    stb.Append(New clsJQuery.jqButton(f(0), f(1), "deviceutility", True).Build & AddNBSP(1))
                Next
                stb.Append("</td></tr></table>" & vbCrLf)

                ' A slider opens only when its flag is set and its saved ref equals this ref. The
                ' content is passed as a lambda, so closed sliders never build their pages.
                stb.Append(Slider("node_settings_slider", "Settings", NodeSettingsDisplayed AndAlso NodeSettingsRef = ref,
                                  Function() SettingsPage.ZWave_Settings(zNet, zd, "deviceutility")))
                stb.Append(Slider("node_associations_slider", "Associations", NodeAssociationsDisplayed AndAlso NodeAssocRef = ref,
                                  Function() AssPage.Manage_ZWave_Ass(zd, zNet)))
                stb.Append(Slider("firmware_update_slider", "Firmware Update", NodeFirmwareUpdateDisplayed AndAlso NodeFirmwareUpdateRef = ref,
                                  Function() SettingsPage.ZWave_FirmwareUpdate(zNet, zd, "deviceutility")))
            End If
        Catch ex As Exception
            ' The error text follows whatever HTML was already appended, so a partial page is
            ' still returned.
            Util.LogError("Exception in Z-Wave ConfigDevice: " & ex.Message, Nothing, "")
            stb.Append(HTML_StartFont("#FF0000") & "Error building the Z-Wave page of this device: " & ex.Message & "</font>")
        End Try
        Return stb.ToString
    End Function

    ''' <summary>A sliding tab whose content is built only while it is open.</summary>
    Private Function Slider(ByVal ID As String, ByVal Title As String, ByVal Open As Boolean, ByVal Content As Func(Of String)) As String
        Dim tab As New clsJQuery.jqSlidingTab(ID, "deviceutility", True)
        tab.initiallyOpen = Open
        ' A closed tab's label gets a leading "+ ", e.g. "+ Settings", while the open tab shows
        ' the bare title.
        tab.tab.tabName.Unselected = "+ " & Title
        tab.tab.tabName.Selected = Title
        ' Content is called only here, so when Open is False the tab is built empty.
        If Open Then tab.tab.AddContent(Content())
        Return tab.Build
    End Function

End Class
End Namespace
