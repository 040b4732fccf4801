' Builds the HTML table rows of a Z-Wave settings page for Aeon Labs metering parameters. These
' cover which values each association group is sent (configuration parameters 101 to 103), how
' often they are sent (111 to 113), a report-on-change flag, and two reset buttons. Each row reads
' the parameter from the node through CONFIGURATION_CONFIGURATION_GET and renders a Set or Reset
' jqButton bound to PageName. It then shows a control pre-filled from the value read, or a red
' no-response row when the read fails or post_error is already set. Both routines append to the
' caller's StringBuilder and flip the class-level iTR after each group block and after each reset
' row.
Imports HomeSeerAPI
Imports Scheduler
Imports System.Text
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Linq
Imports Scheduler.clsJQuery
Imports Zensys.ZWave
Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Renders the report-content rows for groups 1 to 3, plus the model-specific on-change row and
    ''' the reset row. The ByRef current_parm_val is overwritten by every read, so the caller sees
    ''' the last value read.
    ''' </summary>
    Private Sub ModDevice_ZWave_AeonLabs_MeterParms_101_103(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal Rube As Boolean = False)

        Dim current_parm As Integer
        Dim success As Boolean
        Dim b As jqButton = Nothing
        Dim dl As jqDropList = Nothing
        Dim current_value_size As Byte

        ' A node whose root lacks the METER command class gets no rows at all from this routine,
        ' including no reset row and no iTR flip.
        If Not zd.ZWRoot.CheckClass(CommandClasses.Types.METER) Then
            Exit Sub
        End If

        ' Parameter N maps to group N - 100. For 102 the button is set_aeonhem_group_2 and the
        ' checkbox names start with AS2_, which is how a posted form identifies the group.
        For current_parm = 101 To 103

            ' With Rube set the node is never queried, so every block shows an empty value cell
            ' followed by the no-response row.
            If Rube Then
                success = False
            Else
                ' On success current_parm_val holds the parameter as a bitmask, and each checkbox
                ' below tests one bit of it.
                success = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, current_parm, current_parm_val, current_value_size, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(Web_UI_Util.HTML_StartRow)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            ' The description row spans 8 cells and is closed before the cells holding the button
            ' and the control are emitted.
            st.Append("This setting denotes which data values are sent to the devices in group " & (current_parm - 100).ToString & ".")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            b = New jqButton("set_aeonhem_group_" & (current_parm - 100).ToString, "Set", PageName, True)
            st.Append(b.Build)
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

            ' The model family chooses the checkbox layout. A node matching neither family gets an
            ' empty value cell with no checkboxes, though the Set button is still shown.
            If clsZwave.IsAEONMicroEnergySwitch(zd) Or clsZwave.IsAEONEnergyPowerStrip(zd) Or clsZwave.IsAEONEnergyHDSwitch(zd) Or clsZwave.IsAEONSmartSwitch6(zd) Or clsZwave.IsAEONSmartDimmer6(zd) Or clsZwave.IsAEONSmartDimmer6(zd) Then
                If success Then
                    ' Only the G2 micro switch, the HD switch and Smart Switch 6 get all four
                    ' boxes. A micro switch that is not G2, or a Smart Dimmer 6, falls to the
                    ' final Else with kWh and W only. Each box posts its bit as its value and
                    ' starts checked when that bit is set: a value of 12 checks kWh (8) and W (4)
                    ' and leaves A and V clear.
                    If clsZwave.IsAEONMicroEnergySwitchG2(zd) Or clsZwave.IsAEONEnergyHDSwitch(zd) Or clsZwave.IsAEONSmartSwitch6(zd) Then
                        st.Append(Web_UI_Util.FormCheckBox("Meter (kWh)", "AS" & (current_parm - 100).ToString & "_kW_T", "8", CBool(Util.IIf((current_parm_val And 8) <> 0, True, False)), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (W)", "AS" & (current_parm - 100).ToString & "_W_T", "4", CBool(Util.IIf((current_parm_val And 4) <> 0, True, False)), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (A)", "AS" & (current_parm - 100).ToString & "_A", "2", CBool(Util.IIf((current_parm_val And 2) <> 0, True, False)), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (V)", "AS" & (current_parm - 100).ToString & "_V", "1", CBool(Util.IIf((current_parm_val And 1) <> 0, True, False)), False) & vbCrLf)
                    ElseIf clsZwave.IsAEONEnergyPowerStrip(zd) Then
                        ' The post turns 2 into &H7E (kWh, bits 1 to 6) and 32 into &H7E00 (W, bits 9
                        ' to 14), so the W box is read back from bit 512; bit 32 is a kWh bit.
                        st.Append(Web_UI_Util.FormCheckBox("Meter (kWh)", "AS" & (current_parm - 100).ToString & "_kW_T", "2", CBool(Util.IIf((current_parm_val And 2) <> 0, True, False)), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (W)", "AS" & (current_parm - 100).ToString & "_W_T", "32", CBool(Util.IIf((current_parm_val And 512) <> 0, True, False)), False) & vbCrLf)
                    Else
                        st.Append(Web_UI_Util.FormCheckBox("Meter (kWh)", "AS" & (current_parm - 100).ToString & "_kW_T", "8", CBool(Util.IIf((current_parm_val And 8) <> 0, True, False)), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (W)", "AS" & (current_parm - 100).ToString & "_W_T", "4", CBool(Util.IIf((current_parm_val And 4) <> 0, True, False)), False) & vbCrLf)
                    End If

                Else
                    ' A failed read leaves one non-breaking space instead of boxes, so an unknown
                    ' value is not shown as all bits clear.
                    st.Append(Web_UI_Util.AddNBSP(1))
                End If
            ElseIf clsZwave.IsAEONHomeEnergyMeterG1(zd) Or clsZwave.IsAEONHomeEnergyMeterG2orG5(zd) Then
                If success Then
                    If clsZwave.IsAEONHomeEnergyMeterG2orG5(zd) Then
                        ' G2 and G5 meters also offer per-clamp amps and volts in the upper bits.
                        ' Convert.ToInt32(&H100000).ToString gives the decimal string 1048576 as
                        ' the checkbox value.
                        st.Append(Web_UI_Util.FormCheckBox("Meter (A) Clamp 2", "AS" & (current_parm - 100).ToString & "_A_2", Convert.ToInt32(&H100000).ToString, CBool(Util.IIf((current_parm_val And &H100000) <> 0, True, False)), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (A) Clamp 1", "AS" & (current_parm - 100).ToString & "_A_1", Convert.ToInt32(&H80000).ToString, CBool(Util.IIf((current_parm_val And &H80000) <> 0, True, False)), False) & vbCrLf)
                        st.Append("<br>" & vbCrLf & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (V) Clamp 2", "AS" & (current_parm - 100).ToString & "_V_2", Convert.ToInt32(&H20000).ToString, CBool(Util.IIf((current_parm_val And &H20000) <> 0, True, False)), False) & vbCrLf)
                        st.Append(Web_UI_Util.FormCheckBox("Meter (V) Clamp 1", "AS" & (current_parm - 100).ToString & "_V_1", Convert.ToInt32(&H10000).ToString, CBool(Util.IIf((current_parm_val And &H10000) <> 0, True, False)), False) & vbCrLf)
                        st.Append("<br>" & vbCrLf & vbCrLf)
                    End If

                    ' kWh and W per clamp are shown for G1 and G2/G5 alike. For example, a value
                    ' of &H900 (2304) checks kWh Clamp 1 (&H800) and W Clamp 1 (&H100) and leaves
                    ' the Clamp 2 boxes clear.
                    st.Append(Web_UI_Util.FormCheckBox("Meter (kWh) Clamp 2", "AS" & (current_parm - 100).ToString & "_kW_2", Convert.ToInt32(&H1000).ToString, CBool(Util.IIf((current_parm_val And &H1000) <> 0, True, False)), False) & vbCrLf)
                    st.Append(Web_UI_Util.FormCheckBox("Meter (kWh) Clamp 1", "AS" & (current_parm - 100).ToString & "_kW_1", Convert.ToInt32(&H800).ToString, CBool(Util.IIf((current_parm_val And &H800) <> 0, True, False)), False) & vbCrLf)
                    st.Append("<br>" & vbCrLf & vbCrLf)
                    st.Append(Web_UI_Util.FormCheckBox("Meter (W) Clamp 2", "AS" & (current_parm - 100).ToString & "_W_2", Convert.ToInt32(&H200).ToString, CBool(Util.IIf((current_parm_val And &H200) <> 0, True, False)), False) & vbCrLf)
                    st.Append(Web_UI_Util.FormCheckBox("Meter (W) Clamp 1", "AS" & (current_parm - 100).ToString & "_W_1", Convert.ToInt32(&H100).ToString, CBool(Util.IIf((current_parm_val And &H100) <> 0, True, False)), False) & vbCrLf)
                    st.Append("<br>" & vbCrLf & vbCrLf)
                Else
                    st.Append(Web_UI_Util.AddNBSP(1))
                End If

            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' The no-response row also appears after a failed post, even when this read succeeded.
            If Not success Or post_error Then
                st.Append(Web_UI_Util.HTML_StartRow)
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            ' Flips the low bit of iTR once per group. The parameter 90 and parameter 3 blocks
            ' below do not flip it; the reset row flips it once more.
            iTR = iTR Xor 1

        Next

        ' Parameter 90 is read only for the HD switch, Smart Switch 6 and Smart Dimmer 6. Its box
        ' is checked only when the value is exactly 1, so 0 or any other number shows clear.
        If clsZwave.IsAEONEnergyHDSwitch(zd) Or clsZwave.IsAEONSmartSwitch6(zd) Or clsZwave.IsAEONSmartDimmer6(zd) Then

            If Rube Then
                success = False
            Else
                success = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 90, current_parm_val, current_value_size, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("Enable reporting only if wattage value changes.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            ' Convert.ToInt32(90).ToString yields set_aeonhem_reportchange_90; the meter block
            ' below uses the same prefix ending in 3, so the suffix tells the two parameters
            ' apart.
            b = New jqButton("set_aeonhem_reportchange_" & Convert.ToInt32(90).ToString, "Set", PageName, True)
            st.Append(b.Build)
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            If success Then
                st.Append(Web_UI_Util.FormCheckBox("Enable", "report_change_90", "ON", CBool(Util.IIf((current_parm_val = 1), True, False)), False))
            Else
                st.Append(Web_UI_Util.AddNBSP(1))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            If Not success Or post_error Then
                st.Append(Web_UI_Util.HTML_StartRow)
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If


        ' Home energy meters (G1, G2 or G5) keep the same on-change flag in parameter 3. It is
        ' read and rendered exactly like parameter 90 above, with report_change_3 as the checkbox
        ' name.
        If clsZwave.IsAEONHomeEnergyMeterG1(zd) Or clsZwave.IsAEONHomeEnergyMeterG2orG5(zd) Then

            If Rube Then
                success = False
            Else
                success = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, current_value_size, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("Enable reporting only if report values change.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            b = New jqButton("set_aeonhem_reportchange_" & Convert.ToInt32(3).ToString, "Set", PageName, True)
            st.Append(b.Build)
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            If success Then
                st.Append(Web_UI_Util.FormCheckBox("Enable", "report_change_3", "ON", CBool(Util.IIf((current_parm_val = 1), True, False)), False))
            Else
                st.Append(Web_UI_Util.AddNBSP(1))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            If Not success Or post_error Then
                st.Append(Web_UI_Util.HTML_StartRow)
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

        End If

        ' The reset row reads nothing from the device, so success is True unless Rube is set. Its
        ' no-response row therefore shows only for Rube or post_error.
        If Rube Then
            success = False
        Else
            success = True
        End If

        st.Append(Web_UI_Util.HTML_StartRow)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("This will reset which reports are sent on all association groups to their default of not sending reports.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        ' set_aeonhem_resetgroups carries no group number, matching the text's claim that it
        ' covers every association group at once.
        b = New jqButton("set_aeonhem_resetgroups", "Reset", PageName, True)
        st.Append(b.Build)
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        st.Append("&nbsp;")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        If Not success Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        ' Final flip for the reset row, giving four flips in all when the METER check passes.
        iTR = iTR Xor 1

    End Sub

    ''' <summary>
    ''' Renders the automatic report interval for groups 1 to 3 from parameters 111 to 113, then a
    ''' reset row. Unlike the routine above it checks neither the METER command class nor the model,
    ''' so every caller gets these rows.
    ''' </summary>
    Private Sub ModDevice_ZWave_AeonLabs_MeterParms_111_113(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal Rube As Boolean = False)

        Dim current_parm As Integer
        Dim success As Boolean
        Dim b As jqButton = Nothing
        Dim dl As jqDropList = Nothing
        Dim current_value_size As Byte

        ' Parameter 112 maps to group 2, giving button set_aeonhem_time_2 and text box
        ' aeonhem_time_2.
        For current_parm = 111 To 113

            If Rube Then
                success = False
            Else
                ' Same read as in the routine above; here the value is treated as a plain number
                ' of seconds, not a bitmask.
                success = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, current_parm, current_parm_val, current_value_size, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(Web_UI_Util.HTML_StartRow)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("This setting determines how often the data is automatically sent to the devices in group " & (current_parm - 110).ToString & ".")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            b = New jqButton("set_aeonhem_time_" & (current_parm - 110).ToString, "Set", PageName, True)
            st.Append(b.Build)
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

            ' On a failed read the value cell is left fully empty, without the non-breaking space
            ' used in the report-content rows.
            If success Then
                ' Negative readings are displayed as 0. Because current_parm_val is ByRef, the
                ' caller also sees the clamped value.
                If current_parm_val < 0 Then
                    current_parm_val = 0
                End If
                ' The box is pre-filled with the decimal seconds as read, e.g. 300 shows as 300.
                Dim aeontb As New jqTextBox("aeonhem_time_" & (current_parm - 110).ToString, "text", current_parm_val.ToString, PageName, 3, False)
                st.Append("Automatic report rate (seconds):")
                st.Append(aeontb.Build)
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' As above, a failed post raises the no-response row even when this group's read
            ' succeeded.
            If Not success Or post_error Then
                st.Append(Web_UI_Util.HTML_StartRow)
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            ' One flip per interval group, matching the report-content routine.
            iTR = iTR Xor 1

        Next

        ' Again no device read backs the reset row; success depends on Rube alone.
        If Rube Then
            success = False
        Else
            success = True
        End If

        st.Append(Web_UI_Util.HTML_StartRow)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("This will reset the time interval for sending reports automatically to their default values.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        ' set_aeonhem_resettime has no group suffix and covers every interval at once, per the row
        ' text.
        b = New jqButton("set_aeonhem_resettime", "Reset", PageName, True)
        st.Append(b.Build)
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        st.Append("&nbsp;")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        If Not success Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        ' Final flip for the interval reset row, four flips in total for this routine.
        iTR = iTR Xor 1

    End Sub


End Class
End Namespace
