' Builds the HTML rows of the Z-Wave device settings page for a set of Aeon-family devices: home
' energy meters, meter-capable devices, energy and smart switches and dimmers, and motion sensors
' matched by product type and ID. Each setting follows the same sequence. It reads one
' configuration parameter from the node, unless Rube is set, and appends a description row. It
' then appends a Set button with a drop list, text box or checkboxes preset from the value read,
' and adds a red error row when the read fails or post_error is set. The ByRef current_parm_val is
' overwritten by every read, so each control reflects only the read just before it. Metering
' parameters are delegated to the MeterParms_101_103 and MeterParms_111_113 helpers in the same
' partial class.
Imports System.Runtime.Serialization.Formatters.Binary
Imports Scheduler
Imports Newtonsoft.Json
Imports System.Xml.XPath

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


    ''' <summary>
    ''' Appends device-specific setting rows to st and sets DidConfig to True when a device block
    ''' here matches. When Rube is True no device reads happen, so every setting shows the error row
    ''' in place of its control.
    ''' </summary>
    Private Sub ModDevice_ZWave_AeonLabs(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, ByVal PageName As String, Optional ByVal Rube As Boolean = False)
        ' Holds the success flag of the most recent configuration read. It is reassigned before
        ' each setting, so no earlier result leaks into a later row.
        Dim dRetVal As Boolean
        Dim j As clsJQuery.jqButton = Nothing
        Dim dl As clsJQuery.jqDropList = Nothing
        Dim current_parm_size As Byte

        ' Both G1 and G2/G5 meters mark the device as configured, but only G1 gets the voltage row
        ' below. A G2/G5 meter gets nothing more from this block.
        If clsZwave.IsAEONHomeEnergyMeterG1(zd) = True Or clsZwave.IsAEONHomeEnergyMeterG2orG5(zd) = True Then
            DidConfig = True

            If clsZwave.IsAEONHomeEnergyMeterG1(zd) = True Then
                'G1 HEM appears to have a different parameter set. Check config for each individual parameter

                If Rube = True Then
                    dRetVal = False
                Else
                    ' Reads parameter 1 into current_parm_val. The returned size goes into
                    ' current_parm_size, which this block does not use.
                    dRetVal = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, current_parm_size, zd.ZWData.CommandClass_Instance)
                End If

                st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))

                ' The description row is closed here, and the control cells that follow are
                ' appended without a row start of their own.
                st.Append("This setting determines the voltage being used in the electrical system.")

                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                j = New clsJQuery.jqButton("set_aeonhem_volt", "Set", PageName, True)
                st.Append(j.Build())
                st.Append("</td>")

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                dl = New clsJQuery.jqDropList("aeonhem_volt", PageName, False)
                ' The voltage drop list and its label are emitted only after a successful read. On
                ' failure the cell is left empty and the error row below explains why.
                If dRetVal = True Then
                    'we read something back.  Meaning we know the value.
                    dl.AddItem("Unknown", "120", True)
                    ' Each item is preselected only when the stored value matches exactly. For
                    ' example, a read of 240 preselects "240 Volts" and leaves "120 Volts"
                    ' unselected.
                    dl.AddItem("120 Volts", "120", current_parm_val = 120)
                    dl.AddItem("240 Volts", "240", current_parm_val = 240)

                    st.Append("Voltage:")
                    st.Append(dl.Build())
                End If
                st.Append("</td>")

                st.Append("</tr>" & vbCrLf)

                ' The error row appears on a failed read or whenever the caller reports a post
                ' error. A setting can therefore show its control and the error together.
                If dRetVal = False Or post_error = True Then
                    st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")

                    st.Append("</tr>" & vbCrLf)
                End If
                ' Flips the lowest bit of the class-level iTR once per rendered setting block.
                ' Every block below does the same.
                iTR = iTR Xor 1

            End If
        End If

        ' Either branch makes the same call, so every device with the meter command class gets
        ' parameters 101–103 and then 111–113. This happens independently of the device blocks
        ' around it.
        If zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER) Then
            If clsZwave.IsAEONEnergyPowerStrip(zd) = True Then
                ModDevice_ZWave_AeonLabs_MeterParms_101_103(zd, zNet, st, current_parm_val, post_error, DidConfig, PageName, Rube)
            Else
                ModDevice_ZWave_AeonLabs_MeterParms_101_103(zd, zNet, st, current_parm_val, post_error, DidConfig, PageName, Rube)
            End If
            ModDevice_ZWave_AeonLabs_MeterParms_111_113(zd, zNet, st, current_parm_val, post_error, DidConfig, PageName, Rube)
        End If

        ' Switch and dimmer devices take this branch. The motion-sensor test in the ElseIf is only
        ' reached when none of these four checks matches.
        If clsZwave.IsAEONMicroEnergySwitch(zd) = True Or clsZwave.IsAEONEnergyHDSwitch(zd) = True Or clsZwave.IsAEONSmartSwitch6(zd) = True Or clsZwave.IsAEONSmartDimmer6(zd) = True Then

            DidConfig = True
            'G1 microsmart always has a 5 second report interval. "This will not be changed."
            'G1 Micro Energy has a 3 second report interval. (Parm 80)
            'G2 HEM and micro energy = parm 80.
            'so, use parameter 80.  0 = no notification.  2 = notifications.

            If Rube = True Then
                dRetVal = False
            Else
                ' Parameter 80 controls status notifications: 0 means no notification and 2 means
                ' notifications are sent.
                dRetVal = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 80, current_parm_val, current_parm_size, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))

            st.Append("This setting determines whether automatic notifications of switch status changes will take place.")

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
            j = New clsJQuery.jqButton("set_aeonsew_notify", "Set", PageName, True)
            st.Append(j.Build())
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
            If dRetVal = True Then
                ' Negative readings are clamped to 0 before the list is built, so they display as
                ' "Disabled".
                If (current_parm_val < 0) Then current_parm_val = 0
                dl = New clsJQuery.jqDropList("aeonsew_notify", PageName, False)
                ' "Disabled" is always passed as selected, and "Enabled" is selected only for a
                ' stored value of exactly 2. Any other value leaves only "Disabled" marked.
                dl.AddItem("Disabled", "0", True)
                dl.AddItem("Enabled", "2", current_parm_val = 2)
                st.Append("Notification:")
                st.Append(dl.Build())
            End If
            st.Append("</td>")

            st.Append("</tr>" & vbCrLf)

            If dRetVal = False Or post_error = True Then
                st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")

                st.Append("</tr>" & vbCrLf)
            End If
            iTR = iTR Xor 1

            'G2 microsmart has something designed to use this.
            If clsZwave.IsAEONSmartSwitch6(zd) = True Or clsZwave.IsAEONSmartDimmer6(zd) = True Then
                If Rube = True Then
                    dRetVal = False
                Else
                    dRetVal = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 81, current_parm_val, current_parm_size, zd.ZWData.CommandClass_Instance)
                End If
                st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))

                st.Append("This setting determines the function of the color LED")

                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                j = New clsJQuery.jqButton("set_aeon_ledmode", "Set", PageName, True)
                st.Append(j.Build())
                st.Append("</td>")

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                If dRetVal = True Then
                    If (current_parm_val < 0) Then current_parm_val = 0
                    dl = New clsJQuery.jqDropList("aeon_ledmode", PageName, False)
                    ' Energy Mode is value 0, Load State Mode is 1 and Night Light Mode is 2. The
                    ' last two are preselected only on an exact match.
                    dl.AddItem("Energy Mode", "0", True)
                    dl.AddItem("Load State Mode", "1", current_parm_val = 1)
                    dl.AddItem("Night Light Mode", "2", current_parm_val = 2)
                    st.Append("LED Mode:")
                    st.Append(dl.Build())
                End If
                st.Append("</td>")

                st.Append("</tr>" & vbCrLf)

                If dRetVal = False Or post_error = True Then
                    st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")

                    st.Append("</tr>" & vbCrLf)
                End If
                iTR = iTR Xor 1
            End If
        ElseIf zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 5 Or _
          zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 100 Or _
          zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 74 Or _
          zd.ZWRoot.Manufacturer_Prod_Type = 258 And zd.ZWRoot.Manufacturer_Prod_ID = 74 Or _
          zd.ZWRoot.Manufacturer_Prod_Type = 514 And zd.ZWRoot.Manufacturer_Prod_ID = 100 Or _
          zd.ZWRoot.Manufacturer_Prod_Type = 258 And zd.ZWRoot.Manufacturer_Prod_ID = 100 Then
            'Motion sensor.
            DidConfig = True
            ' VB's And binds tighter than Or, so the ElseIf condition reads as six (product type,
            ' product ID) pairs. Examples are type 2 with ID 5, and type 258 with ID 100. A match
            ' on any one pair renders the motion sensor settings.
            If Rube = True Then
                dRetVal = False
            Else
                ' Parameter 4 is the motion detector's enable setting.
                dRetVal = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 4, current_parm_val, current_parm_size, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))

            st.Append("This setting determines whether the motion detector is enabled or disabled.")

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
            j = New clsJQuery.jqButton("set_aeonms_sensor", "Set", PageName, True)
            st.Append(j.Build())
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
            If dRetVal = True Then
                ' The value is passed through Util.CITB before the clamp and comparison.
                current_parm_val = Util.CITB(current_parm_val)
                If (current_parm_val < 0) Then current_parm_val = 0
                dl = New clsJQuery.jqDropList("aeonms_sensor", PageName, False)
                ' Any value other than 1 is shown as "Disabled", so the two items are mutually
                ' exclusive in their selected flag.
                dl.AddItem("Disabled", "0", current_parm_val <> 1)
                dl.AddItem("Enabled", "1", current_parm_val = 1)
                st.Append("Motion Sensor:")
                st.Append(dl.Build())
            End If
            st.Append("</td>")

            st.Append("</tr>" & vbCrLf)

            If dRetVal = False Or post_error = True Then
                st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")

                st.Append("</tr>" & vbCrLf)
            End If
            iTR = iTR Xor 1

            'Motion-off-time
            If Rube = True Then
                dRetVal = False
            Else
                ' Parameter 3 is the motion-off timeout, read as a number of seconds.
                dRetVal = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, current_parm_size, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))

            st.Append("This setting determines how long after motion is detected before the no-motion (Off) signal is sent.")
            st.Append("<br>" & vbCrLf & "Values over 255 will be rounded UP to the nearest minute.  e.g. 500 = 8.33 minutes, which will result in 9 minutes.")

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
            ' This setting and the group settings use FormButton, while the earlier settings build
            ' a jqButton.
            st.Append(FormButton("set_aeonms_time", "Set", PageName, True))
            st.Append("</td>")

            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
            If dRetVal = True Then
                Dim tinym As Integer
                Dim tinystring As String = ""
                If (current_parm_val < 0) Then current_parm_val = 0
                ' Values 0–255 are shown as seconds. Larger values are converted to minutes and
                ' rounded up. For example, 500 gives 500 Mod 60 = 20, so 500 \ 60 + 1 = 9 minutes.
                ' A value of 600 divides evenly and shows 10 minutes.
                If (current_parm_val < 256) Then
                    tinym = current_parm_val : tinystring = tinym.ToString & " seconds"
                Else
                    If current_parm_val Mod 60 = 0 Then
                        tinym = CInt(current_parm_val / 60)
                    Else
                        tinym = (current_parm_val \ 60) + 1
                    End If
                    tinystring = tinym.ToString & " minutes"
                End If
                ' The text box is filled with the raw seconds value, not the converted one. Only
                ' the label carries the seconds or minutes form.
                st.Append(FormTextBox("Motion timeout (seconds): (Current Value = " & tinystring & ")", "aeonms_time", current_parm_val.ToString, 3, PageName, False))
            End If
            st.Append("</td>")

            st.Append("</tr>" & vbCrLf)

            If dRetVal = False Or post_error = True Then
                st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")

                st.Append("</tr>" & vbCrLf)
            End If
            iTR = iTR Xor 1

            'param 101 becomes a report of a single value with a configurable report interval.
            'param 111 becomes an interval duration for reporting group 1 
            '112-113 report groups 2 & 3.
            For tb As Integer = 101 To 103
                If Rube = True Then
                    dRetVal = False
                Else
                    ' CByte is safe for this loop range because tb never exceeds 103.
                    dRetVal = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, CByte(tb), current_parm_val, current_parm_size, zd.ZWData.CommandClass_Instance)
                End If

                st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                st.Append("This setting denotes which data values are sent to the devices in group " & CStr(tb - 100) & ".")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                st.Append(FormButton("set_aeonhem_group_" & CStr(tb - 100), "Set", PageName, True))
                st.Append("</td>")

                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                If dRetVal = True Then
                    ' Each checkbox is ticked when its bit is set in the parameter value: 128 for
                    ' luminance, 64 for humidity, 32 for temperature and 1 for battery. For
                    ' example, 225 (128+64+32+1) ticks all four.
                    st.Append(Web_UI_Util.FormCheckBox("Luminance (Lux)", "AS" & CStr(tb - 100) & "_128", "128", (current_parm_val And 128) <> 0, False) & vbCrLf)
                    st.Append(Web_UI_Util.FormCheckBox("Humidity (%)", "AS" & CStr(tb - 100) & "_64", "64", (current_parm_val And 64) <> 0, False) & vbCrLf)
                    st.Append(Web_UI_Util.FormCheckBox("Temperature (F/C)", "AS" & CStr(tb - 100) & "_32", "32", (current_parm_val And 32) <> 0, False) & vbCrLf)
                    st.Append(Web_UI_Util.FormCheckBox("Battery (%)", "AS" & CStr(tb - 100) & "_1", "1", (current_parm_val And 1) <> 0, False) & vbCrLf)
                    ' The ultraviolet checkbox (bit 16) is added only for product type 258 with ID
                    ' 100. For the other matched sensors, that bit is neither shown nor editable
                    ' here.
                    If zd.ZWRoot.Manufacturer_Prod_Type = 258 And zd.ZWRoot.Manufacturer_Prod_ID = 100 Then
                        st.Append(Web_UI_Util.FormCheckBox("Ultraviolet (Index)", "AS" & CStr(tb - 100) & "_16", "16", (current_parm_val And 16) <> 0, False) & vbCrLf)
                    End If
                Else
                    ' On a failed read the cell gets a single non-breaking space instead of
                    ' checkboxes.
                    st.Append(Web_UI_Util.AddNBSP(1))
                End If
                st.Append("</td>")

                st.Append("</tr>" & vbCrLf)

                If dRetVal = False Or post_error = True Then
                    st.Append(Web_UI_Util.HTML_StartRow("", "", Web_UI_Util.HTML_Align.NotSet, "", Web_UI_Util.HTML_VertAlign.NotSet))

                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8, Web_UI_Util.HTML_Align.NotSet, False, 0, "", Web_UI_Util.HTML_VertAlign.NotSet, 0))
                    st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                    st.Append("</td>")

                    st.Append("</tr>" & vbCrLf)
                End If
                iTR = iTR Xor 1
            Next

            ' After the three group-content rows, the reporting-interval parameters 111–113 are
            ' rendered by the shared meter helper. It receives the same state and the same Rube
            ' flag.
            ModDevice_ZWave_AeonLabs_MeterParms_111_113(zd, zNet, st, current_parm_val, post_error, DidConfig, PageName, Rube)
        End If
    End Sub


End Class
End Namespace
