' Builds the HTML rows of a device settings page for a set of Z-Wave switches, dimmers and one
' sensor, choosing which configuration parameters to offer from the device's manufacturer ID,
' product type and product ID. Each section reads the node's current parameter value through the
' configuration GET call on zd's API and passes it through CITB. It then renders a Set button
' beside a drop-down list or text box that is preselected with that value. Sections are
' independent If blocks, so one device can match several and receive several rows. All markup is
' appended to the shared StringBuilder st, and iTR is flipped once per row group.
Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Text

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits clsPageBuilder

    ''' <summary>
    ''' Appends rows for device zd into st. current_parm_val is ByRef and is overwritten by every
    ''' read and every CITB call, so the caller gets back the value from the last section that ran.
    ''' post_error only affects the message in the WSDCH00 section. A True Rube skips the reads in
    ''' the guarded sections, which leaves their rows with buttons but no fields.
    ''' </summary>
    Private Sub ModDevice_ZWave_ACT_Evolve(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As Text.StringBuilder,
                                            ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal Rube As Boolean = False)

        ' Holds the outcome of the latest read, and each section assigns it before testing it. The
        ' WSDCH00 error row reuses the value that section itself set.
        Dim ok As Boolean
        ' Reused by every section, with a fresh list created each time a read succeeds.
        Dim dl As Scheduler.clsJQuery.jqDropList = Nothing
        ' Passed to each read alongside the value; nothing in this method reads it afterwards.
        Dim cfg_size As Byte


        ' Both conditions must hold: product ID &H3030 and product type &H4952. No other section
        ' in this method renders this sensor's off-delay row.
        If zd.ZWRoot.Manufacturer_Prod_ID = &H3030 And zd.ZWRoot.Manufacturer_Prod_Type = &H4952 Then '-- WSDCH00 ----------------------------------------------
            'this product is different from most.. it MUST be awake to send a command and it returns an empty command class after a short delay

            If Rube Then
                ' With the read skipped, ok is False, so the drop-down is omitted and the red
                ' message below appears.
                ok = False
            Else
                ' Reads parameter 18; on success current_parm_val holds its value for the
                ' drop-down below.
                ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID,
                      18,
                      current_parm_val,
                      cfg_size,
                      zd.ZWData.CommandClass_Instance
                  )

            End If
            st.Append(HTML_StartRow())

            ' The explanation fills its own row, which is closed before the button and value cells
            ' are appended.
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("The sensor will send an OFF command when it stops detecting motion. You can adjust the delay with this parameter. The delay is in minutes. Larger delays will increase the time that the detector thinks there is motion.")
            st.Append("<br>Note: Remove and re-insert the batteries in the detector before issuing this command. This keeps the sensor awake for 10 minutes. If the sensor is not awake, the command will be queued and sent when the sensor wakes up (default of every 4 hours).")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_off_delay", "Set", PageName, True))
            st.Append("</td>")

            st.Append(HTML_StartCell("tablecell", 3))

            ' The Set button was already written, so a failed read still shows the button next to
            ' an empty cell.
            If ok = True Then
                'build the dropdown
                dl = New Scheduler.clsJQuery.jqDropList("off_delay", PageName, False)

                ' The "0" entry is always added first with its selected flag set to True.
                dl.AddItem("0", "0", True)
                current_parm_val = CITB(current_parm_val)
                ' Adds entries 1 to 255, giving 256 entries in all; a current value of 15 marks
                ' entry "15" as selected.
                For r As Integer = 1 To 255
                    dl.AddItem(r.ToString, r.ToString, (current_parm_val = r))
                Next

                st.Append("Off Delay in minutes:" & dl.Build)
            End If
            st.Append("</td>")

            st.Append("</tr>" & vbCrLf)

            ' An error row appears when the read failed or the caller reports a failed post. If
            ' both are true, post_error decides the text, so ok False with post_error True shows
            ' the queued-command message.
            If ok = False Or post_error = True Then
                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell("tablecell", 8))

                If post_error = True Then
                    st.Append("<font color=""#FF0000"">The command failed to be sent, the sensor might not be awake. The command has been queued and will be sent when the sensor wakes up. This could take up to 4 hours to complete.</font>")
                Else
                    st.Append("<font color=""#FF0000"">No response from the sensor, try re-moving and re-inserting the batteries/power to wake it up.</font>")
                End If

                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            ' Xor 1 flips the lowest bit, so a starting value of 0 alternates 0, 1, 0 across
            ' successive row groups.
            iTR = iTR Xor 1
        End If
        ' Product types &H4457, &H5257, &H5457 and &H5252 get the LED mode row, whatever their
        ' manufacturer or product ID.
        If zd.ZWRoot.Manufacturer_Prod_Type = &H4457 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5257 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5457 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5252 Then '-- No Alarm No LED -------------------------------------------------------------------
            If Rube Then
                ok = False
            Else
                ' Parameter 3 supplies the LED mode.
                ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 3, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_led", "Set", PageName, True))
            st.Append("</td>")

            st.Append(HTML_StartCell("tablecell", 3))
            If ok = True Then
                current_parm_val = CITB(current_parm_val)
                dl = New Scheduler.clsJQuery.jqDropList("led_always_on", PageName, False)
                ' Only values 0 and 1 map to entries; any other value leaves neither entry
                ' preselected.
                dl.AddItem("On if controlled device is On", "0", (current_parm_val = 0))
                dl.AddItem("On if controlled device is Off", "1", (current_parm_val = 1))

                st.Append("LED Mode:" & dl.Build)

            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1
        End If

        ' Uses the same four types as the LED section, but the inner test drops &H5252, so only
        ' three types get the switch reverse row.
        If zd.ZWRoot.Manufacturer_Prod_Type = &H4457 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5257 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5457 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5252 Then '-- All 1 Switches ------------------------------------------------------------------
            If zd.ZWRoot.Manufacturer_Prod_Type <> &H5252 Then
                If Rube Then
                    ok = False
                Else
                    ' Parameter 4 supplies the paddle direction.
                    ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 4, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
                End If

                st.Append(HTML_StartRow())
                st.Append(HTML_StartCell("tablereven", 1))
                st.Append(FormButton("set_switch_reverse", "Set", PageName, True))
                st.Append("</td>")

                st.Append(HTML_StartCell("tablecell", 3))
                If ok = True Then
                    current_parm_val = CITB(current_parm_val)
                    dl = New Scheduler.clsJQuery.jqDropList("switch_reverse", PageName, False)
                    dl.AddItem("Top paddle turns load On", "0", (current_parm_val = 0))
                    dl.AddItem("Bottom paddle turns load On", "1", (current_parm_val = 1))
                    st.Append("Switch Reverse:" & dl.Build)

                End If
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
                iTR = iTR Xor 1
            End If
        End If

        ' Needs one of three types, a product ID other than &H3034, and manufacturer 1 or 275. For
        ' example, manufacturer 275, type &H4457, ID &H3034 skips this row and is matched by the
        ' current sense section instead.
        If zd.ZWRoot.Manufacturer_Prod_Type = &H4457 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5257 Or zd.ZWRoot.Manufacturer_Prod_Type = &H5457 Then '-- All 1 Switches --------------------------------------------------------------------
            If zd.ZWRoot.Manufacturer_Prod_ID <> &H3034 Then
                If zd.ZWRoot.Manufacturer_ID = 1 Or zd.ZWRoot.Manufacturer_ID = 275 Then
                    If Rube Then
                        ok = False
                    Else
                        ' Parameter 19 supplies the LED flicker mode, which has values 0 to 2.
                        ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 19, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
                    End If

                    st.Append(HTML_StartRow())
                    st.Append(HTML_StartCell("tablecell", 1))
                    st.Append(FormButton("set_led_flicker", "Set", PageName, True))
                    st.Append("</td>")

                    st.Append(HTML_StartCell("tablecell", 3))
                    If ok = True Then
                        current_parm_val = CITB(current_parm_val)
                        dl = New Scheduler.clsJQuery.jqDropList("led_flicker", PageName, False)
                        dl.AddItem("Do not flicker LED when attached load is controlled", "0", (current_parm_val = 0))
                        dl.AddItem("Flicker LED while transmitting", "1", (current_parm_val = 1))
                        dl.AddItem("Flicker LED for 1 second when transmitting starts", "2", (current_parm_val = 2))

                        st.Append("LED Flicker Mode:" & dl.Build)

                    End If
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1
                End If
            End If
        End If

        ' And binds tighter than Or, so this is three alternatives: manufacturer 1 with type
        ' &H5252; manufacturer 275 with type &H4457 and ID &H3034; or manufacturer 1 with type
        ' &H5250 and ID &H3030.
        If zd.ZWRoot.Manufacturer_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = &H5252 Or
       zd.ZWRoot.Manufacturer_ID = 275 And zd.ZWRoot.Manufacturer_Prod_Type = &H4457 And zd.ZWRoot.Manufacturer_Prod_ID = &H3034 Or
       zd.ZWRoot.Manufacturer_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = &H5250 And zd.ZWRoot.Manufacturer_Prod_ID = &H3030 Then '-- All 2 Switches -----------------------------------------------------------------------------------
            If Rube Then
                ok = False
            Else
                ' Parameter 29 supplies the load current sense setting.
                ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 29, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
            End If
            st.Append(HTML_StartRow())

            st.Append(HTML_StartCell("tableroweven", 1))
            st.Append(FormButton("set_current_sense", "Set", PageName, True))
            st.Append("</td>")

            st.Append(HTML_StartCell("tablecell", 3))
            If ok = True Then
                current_parm_val = CITB(current_parm_val)
                dl = New Scheduler.clsJQuery.jqDropList("current_sense", PageName, False)
                dl.AddItem("Do Not Use Load Current Sense", "0", (current_parm_val = 0))
                dl.AddItem("Use Load Current Sense", "1", (current_parm_val = 1))
                st.Append("Current Sense:" & dl.Build)

            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1
        End If

        ' The branch for manufacturer 275 has an empty body, so every dimmer and polling row below
        ' is produced only for other manufacturers.
        If zd.ZWRoot.Manufacturer_ID = 275 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H4450 Then '-- 275/17488/12336   275/17488/12848 -----------------------------------------------------------------------------------------------
            End If
        Else '-------------------------------------------------------

            ' Dimmers are types &H4457 or &H4450 with product ID &H3230, &H3030 or &H3033. The
            ' same test is repeated for three row groups, each pairing a step parameter with a
            ' timer parameter: 7 with 8, 9 with 10, and 11 with 12.
            If zd.ZWRoot.Manufacturer_Prod_Type = &H4457 Or zd.ZWRoot.Manufacturer_Prod_Type = &H4450 Then
                If zd.ZWRoot.Manufacturer_Prod_ID = &H3230 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3030 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3033 Then '-- Dimmers -----------------------------------------------------------------------------------------------
                    st.Append(HTML_StartRow())
                    st.Append(HTML_StartCell("tablecell", 1))
                    st.Append(FormButton("set_dimrate_onoff", "Set", PageName, True))
                    st.Append("</td>")
                    st.Append(HTML_StartCell("tablecell", 3))

                    ' In the dimmer rows the button and cell are written before the read, so a
                    ' skipped or failed read leaves only the button and the line breaks.
                    If Rube Then
                        ok = False
                    Else
                        ' Parameter 7 is the step for on/off commands; the next read overwrites
                        ' current_parm_val with parameter 8.
                        ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 7, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
                    End If

                    If ok = True Then
                        current_parm_val = CITB(current_parm_val)
                        ' The label shows the 1-99 range to the user, but nothing here checks it.
                        st.Append(FormTextBox("&nbsp;Ramp Rate for On Off commands<br>Step (1-99):", "onoff_step", current_parm_val, 3, PageName, False))
                    End If
                    ' The break is appended regardless of the read result, which keeps the timer
                    ' field on its own line.
                    st.Append("<br>" & vbCrLf)

                    If Rube Then
                        ok = False
                    Else
                        ' Parameter 8 is the timer that pairs with the step just shown.
                        ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 8, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
                    End If
                    If ok = True Then
                        current_parm_val = CITB(current_parm_val)
                        ' By the label's scale, a stored value of 50 means 500 milliseconds.
                        st.Append(FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "onoff_timer", current_parm_val, 3, PageName, False))
                    End If
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1
                End If
            End If

            If zd.ZWRoot.Manufacturer_Prod_Type = &H4457 Or zd.ZWRoot.Manufacturer_Prod_Type = &H4450 Then
                If zd.ZWRoot.Manufacturer_Prod_ID = &H3230 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3030 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3033 Then '-- Dimmers -----------------------------------------------------------------------------------------------
                    st.Append(HTML_StartRow())
                    st.Append(HTML_StartCell("tablecell", 1))
                    st.Append(FormButton("set_dimrate_local", "Set", PageName, True))
                    st.Append("</td>")
                    st.Append(HTML_StartCell("tablecell", 3))

                    If Rube Then
                        ok = False
                    Else
                        ' Parameter 9 is the step for local control, and parameter 10 below is its
                        ' timer.
                        ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 9, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
                    End If
                    If ok = True Then
                        current_parm_val = CITB(current_parm_val)
                        st.Append(FormTextBox("&nbsp;Ramp Rate for Local Control<br>Step (1-99):", "local_step", current_parm_val, 3, PageName, False))
                    End If

                    st.Append("<br>" & vbCrLf)
                    If Rube Then
                        ok = False
                    Else
                        ' A False ok here hides only the timer box; the step box may already have
                        ' been written.
                        ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 10, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
                    End If
                    If ok = True Then
                        current_parm_val = CITB(current_parm_val)
                        st.Append(FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "local_timer", current_parm_val, 3, PageName, False))
                    End If
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1
                End If
            End If

            If zd.ZWRoot.Manufacturer_Prod_Type = &H4457 Or zd.ZWRoot.Manufacturer_Prod_Type = &H4450 Then
                If zd.ZWRoot.Manufacturer_Prod_ID = &H3230 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3030 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3033 Then '-- Dimmers -----------------------------------------------------------------------------------------------
                    st.Append(HTML_StartRow())
                    st.Append(HTML_StartCell("tablecell", 1))
                    st.Append(FormButton("set_dimrate_allonoff", "Set", PageName, True))
                    st.Append("</td>")
                    st.Append(HTML_StartCell("tablecell", 3))
                    If Rube Then
                        ok = False
                    Else
                        ' Parameter 11 is the step for All On/Off commands, and parameter 12 below
                        ' is its timer.
                        ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 11, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
                    End If
                    If ok = True Then
                        current_parm_val = CITB(current_parm_val)
                        st.Append(FormTextBox("&nbsp;Ramp Rate for All On/Off commands<br>Step (1-99):", "allonoff_step", current_parm_val, 3, PageName, False))
                    End If
                    st.Append("<br>" & vbCrLf)
                    If Rube Then
                        ok = False
                    Else
                        ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 12, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
                    End If
                    If ok = True Then
                        current_parm_val = CITB(current_parm_val)
                        st.Append(FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "allonoff_timer", current_parm_val, 3, PageName, False))
                    End If
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    iTR = iTR Xor 1
                End If
            End If

            ' Only reached for manufacturers other than 275. Type &H5457 with product ID &H3033
            ' gets the group 1 polling rows.
            If zd.ZWRoot.Manufacturer_ID = 1 Or zd.ZWRoot.Manufacturer_ID = 275 Then
                If zd.ZWRoot.Manufacturer_Prod_Type = &H5457 Then
                    If zd.ZWRoot.Manufacturer_Prod_ID = &H3033 Then '-- 1 /21591/12339   275/21591/12339 -----------------------------------------------------------------------------------------------
                        st.Append(HTML_StartRow())
                        st.Append(HTML_StartCell("tablecell", 1))
                        st.Append(FormButton("set_pollgroup1", "Set", PageName, True))
                        st.Append("</td>")
                        st.Append(HTML_StartCell("tablecell", 3))

                        ' Parameter 21 says whether polling of the first node in association group
                        ' 1 is enabled.
                        ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 21, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
                        ' Declared inside this block and starting False, so the frequency row
                        ' appears only when this read succeeds with value 1.
                        Dim polling As Boolean = False

                        If ok = True Then
                            current_parm_val = CITB(current_parm_val)
                            ' A value of 1 sets the flag; a value of 0 or a failed read keeps the
                            ' frequency row hidden.
                            If current_parm_val = 1 Then polling = True
                            dl = New Scheduler.clsJQuery.jqDropList("pollgroup1", PageName, False)
                            ' A blank entry with value "-1" comes first with its selected flag set
                            ' to True.
                            dl.AddItem("", "-1", True)
                            dl.AddItem("Disabled", "0", (current_parm_val = 0))
                            dl.AddItem("Enabled", "1", (current_parm_val = 1))
                            st.Append("&nbsp;Poll the first node in association group 1 (synchronization):" & dl.Build)
                        End If
                        st.Append("</td>")
                        st.Append("</tr>" & vbCrLf)
                        iTR = iTR Xor 1

                        ' The frequency row reflects the stored setting, so changing parameter 21
                        ' shows or hides it only when the page is built again.
                        If polling = True Then
                            st.Append(HTML_StartRow())
                            st.Append(HTML_StartCell("tablecell", 1))
                            st.Append(FormButton("set_pollgroup1time", "Set", PageName, True))
                            st.Append("</td>")
                            st.Append(HTML_StartCell("tablecell", 3))

                            ' Parameter 20 is the polling interval in minutes; the label states
                            ' that 0 disables it.
                            ok = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 20, current_parm_val, cfg_size, zd.ZWData.CommandClass_Instance)
                            If ok = True Then
                                current_parm_val = CITB(current_parm_val)
                                st.Append(FormTextBox("&nbsp;Poll frequency for first node group 1 polling:<br>Minutes (1-255, 0 Disables):", "pollgroup1time", current_parm_val, 3, PageName, False))
                            End If
                            st.Append("</td>")
                            st.Append("</tr>" & vbCrLf)
                            iTR = iTR Xor 1
                        End If

                    End If
                End If
            End If

        End If

    End Sub

End Class
End Namespace
