' Builds the part of a device's settings page that handles one family of Z-Wave products. It reads
' six configuration parameters from the node and renders a Set button and an input for each one.
' The single method appends to a StringBuilder that the caller owns, so its rows land inside a
' larger table. Every parameter goes through the same steps in order: query the device, write a
' description row, write the button and input cells, then write a red warning row if the read
' failed or post_error is set. current_parm_val is reused for every read, so afterwards the caller
' holds whatever the last read left in it.
Imports HomeSeerAPI
Imports System.Text 'needed for StringBuilder
Imports Scheduler
Imports Scheduler.clsJQuery
Imports Scheduler.PageBuilderAndMenu

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits clsPageBuilder


    ''' <summary>
    ''' When Rube is True, no device query is made and ok_rep stays False for every setting. Each
    ''' setting then gets a button but no input, and always gets the warning row, so the page can be
    ''' rendered without talking to the node.
    ''' </summary>
    Private Sub ModDevice_ZWave_Fibaro(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0,
                                       ByRef st As StringBuilder, ByRef current_parm_val As Integer,
                                       ByRef post_error As Boolean, ByRef DidConfig As Boolean, PageName As String, Optional Rube As Boolean = False)

        ' ok_rep is reassigned before each parameter, so the rows for each setting depend only on
        ' that setting's own read.
        Dim ok_rep As Boolean
        Dim dd As jqDropList = Nothing
        Dim default_val As Byte

        ' Only the two product types paired with the two product IDs listed here get any output;
        ' for any other device this method appends nothing to st.
        If ((zd.ZWRoot.Manufacturer_Prod_Type = 2048) Or zd.ZWRoot.Manufacturer_Prod_Type = 2049) _
                And (zd.ZWRoot.Manufacturer_Prod_ID = 8193 Or zd.ZWRoot.Manufacturer_Prod_ID = 4097) Then

            If Rube Then
                ok_rep = False
            Else
                ' Parameter 1 is read with the node ID and the device's command class instance.
                ' The value comes back through current_parm_val, and the Boolean result decides
                ' whether an input or a warning is drawn.
                ok_rep = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, default_val, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow)

            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("Motion sensitivity (8-255) 8=most sensitive")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_fibaro_motion_sensitivity", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))

            If ok_rep = True Then
                ' Negative values are shown as 0; for example, a read that leaves -1 produces a
                ' box containing "0". Because the variable is ByRef, the clamp also changes the
                ' caller's copy.
                If current_parm_val < 0 Then current_parm_val = 0
                st.Append(Me.FormTextBox("Motion Sensitivity: ", "fibaro_motion_sensitivity", current_parm_val.ToString, 3, PageName, False))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            ' The warning is keyed on post_error as well as on the read. A set post_error
            ' therefore puts the warning under all six settings, including ones whose read
            ' succeeded.
            If ok_rep = False Or post_error = True Then

                st.Append(HTML_StartRow)

                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If


            If Rube Then
                ok_rep = False
            Else
                ' Parameter 6 supplies the motion timeout shown in this block, overwriting the
                ' value read for parameter 1.
                ok_rep = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 6, current_parm_val, default_val, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow)

            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("The sensor will send a NO MOTION command after this amount of time has passed with detecting motion.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_fibaro_no_motion_time", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))

            If ok_rep = True Then
                If current_parm_val < 0 Then current_parm_val = 0
                ' prev_val is taken after the clamp, so the "Current Value" in the label matches
                ' the number placed in the box.
                Dim prev_val As String = current_parm_val.ToString
                st.Append(Me.FormTextBox("Motion timeout (seconds): (Current Value = " & prev_val & ")", "fibaro_no_motion_time", current_parm_val.ToString, 2, PageName, False))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            If ok_rep = False Or post_error = True Then

                st.Append(HTML_StartRow)

                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            If Rube Then
                ok_rep = False
            Else
                ' Parameter 24 feeds the tamper mode drop list below rather than a text box.
                ok_rep = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 24, current_parm_val, default_val, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow)

            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("The sensor has a4 tamper modes, each mode detects vibration at the sensor.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_fibaro_tamper_mode", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))

            If ok_rep = True Then
                ' The list is built only after a successful read, so dd is still Nothing whenever
                ' ok_rep is False.
                dd = New jqDropList("fibaro_tamper_mode", PageName, False)
                If ok_rep = True Then
                    dd.AddItem("Unknown", "0", True)
                    ' Util.IIf returns an Object, hence the CBool. With current_parm_val = 4, only
                    ' the last option and the "Unknown" entry (which always passes True) carry a
                    ' True selected flag.
                    dd.AddItem("Send ALARM when moved, no reset", "0", CBool(Util.IIf(current_parm_val = 0, True, False)))
                    dd.AddItem("Send ALARM when moved, reset sent after timeout", "1", CBool(Util.IIf(current_parm_val = 1, True, False)))
                    dd.AddItem("Send ALARM when vibration detected, reset when vibration stops", "4", CBool(Util.IIf(current_parm_val = 4, True, False)))
                    st.Append("Tamper Mode:")
                    st.Append(dd.Build)
                End If
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            If ok_rep = False Or post_error = True Then

                st.Append(HTML_StartRow)

                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            If Rube Then
                ok_rep = False
            Else
                ' Parameter 20 holds the vibration sensitivity shown in this block.
                ok_rep = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 20, current_parm_val, default_val, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow)

            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("Vibration sensitivity (0-121) 0=most sensitive")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_fibaro_vibration_sensitivity", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))

            If ok_rep = True Then
                ' This applies the same negative-to-zero clamp as the motion settings before the
                ' value is written into the box.
                If current_parm_val < 0 Then current_parm_val = 0
                st.Append(Me.FormTextBox("Vibration Sensitivity: ", "fibaro_vibration_sensitivity", current_parm_val.ToString, 3, PageName, False))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            If ok_rep = False Or post_error = True Then

                st.Append(HTML_StartRow)

                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            If Rube Then
                ok_rep = False
            Else
                ' Parameter 22 holds the tamper reset delay, entered in seconds.
                ok_rep = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 22, current_parm_val, default_val, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow)

            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("Time delay when tamper alarm is reset")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_fibaro_tamper_reset_delay", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))

            If ok_rep = True Then
                If current_parm_val < 0 Then current_parm_val = 0
                ' The button and input names in each block share one suffix, such as
                ' fibaro_tamper_reset_delay, which ties each Set button to its field.
                st.Append(Me.FormTextBox("Tamper alarm reset delay (seconds): ", "fibaro_tamper_reset_delay", current_parm_val.ToString, 2, PageName, False))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            If ok_rep = False Or post_error = True Then

                st.Append(HTML_StartRow)

                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            If Rube Then
                ok_rep = False
            Else
                ' Parameter 81 is read last, so after this call current_parm_val holds the LED
                ' brightness returned to the caller, or 0 if the value was clamped.
                ok_rep = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 81, current_parm_val, default_val, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow)

            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("LED Brightness (0-100)")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_fibaro_led_brightness", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))

            If ok_rep = True Then
                If current_parm_val < 0 Then current_parm_val = 0
                ' The box shows the brightness exactly as read, and 0 when the device reported a
                ' negative value.
                st.Append(Me.FormTextBox("LED Brightness: ", "fibaro_led_brightness", current_parm_val.ToString, 1, PageName, False))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            ' This is the same warning check as for the other settings, so each of the six blocks
            ' can end with its own red row independently of the others.
            If ok_rep = False Or post_error = True Then

                st.Append(HTML_StartRow)

                st.Append(HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">No response from the device.  Please make sure the device is powered and operating properly.</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If
        End If


    End Sub

End Class
End Namespace
