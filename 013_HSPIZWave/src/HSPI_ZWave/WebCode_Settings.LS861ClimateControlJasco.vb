' Builds the HTML setting rows for several Z-Wave device types on the device settings page: the
' two LS861 sensor variants (humidity and dial), climate control setback, and Jasco switches and
' dimmers. Each method appends table rows to the shared StringBuilder. For most settings it first
' reads a configuration parameter from the node through CONFIGURATION_CONFIGURATION_GET, then
' preselects the matching item in a jQuery drop list or fills a text box with it. Passing Rube as
' True skips every device read, so the rows carry only their Set buttons and any warnings. Both
' LS861 methods emit the same control and button ids, and the climate method reads a stored value
' instead of querying the node.
#Region "Imports"
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports System.Threading

#End Region

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Renders two settings for the humidity variant: parameter 1 as a reporting step from 2% to
    ''' 10%, and parameter 2 as a Disabled/Enabled choice. Because current_parm_val is ByRef, the
    ''' caller ends up with the converted parameter 2 value, or with whatever the failed read left
    ''' in it. pSize receives the size from each read and is not used afterwards.
    ''' </summary>
    Private Sub ModDevice_ZWave_LS861_Humidity(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, PageName As String, Optional Rube As Boolean = False)

        Dim ok As Boolean
        Dim d As Scheduler.clsJQuery.jqDropList = Nothing
        Dim pSize As Byte

        ' With Rube set, no read is attempted, so ok stays False and the row below shows the
        ' try_waking warning in place of a drop list.
        If Rube Then
            ok = False
        Else
            ' Reads parameter 1 at the command class instance stored in ZWData. A False result
            ' hides the drop list and triggers the red warning row further down.
            ok = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, pSize, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_humid"))
        st.Append("<br>" & vbCrLf & RM.GS("wake_note"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        ' The button id set_861_delta and list id 861_delta_value are the same strings used by the
        ' VariControl method, so both variants post identical names.
        st.Append(HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_861_delta", RM.GS("Set"), PageName))
        st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        ' CITB runs even when the read failed. Its result then reaches only the caller through the
        ' ByRef parameter, because the list is not built.
        current_parm_val = CITB(current_parm_val)

        If ok Then
            d = New Scheduler.clsJQuery.jqDropList("861_delta_value", PageName, False)
            ' 2% is added with selected passed as True. The loop marks each of 3 through 10 only
            ' when it equals the read value, so a read of 5 also marks "5%".
            d.AddItem("2%", "2", True)
            For i As Integer = 3 To 10
                d.AddItem(i.ToString & "%", i.ToString, (current_parm_val = i))
            Next

            st.Append(RM.GS("humid_report"))
            st.Append(d.Build)
        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        ' A failed read or a post_error adds one red row. post_error takes precedence, so
        ' wake4hours replaces try_waking when both hold.
        If (Not ok) Or post_error Then
            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        ' Flips the low bit of the class-level iTR once the parameter 1 block is done. A second
        ' flip follows the parameter 2 block.
        iTR = iTR Xor 1
        If Rube Then
            ok = False
        Else
            ' Parameter 2 reuses current_parm_val and pSize, overwriting the parameter 1 value
            ' read above.
            ok = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, pSize, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_options2") & "&nbsp;" & RM.GS("enable_sensor2"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_861_wakeup_send_2", RM.GS("Set1"), PageName))

        st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        current_parm_val = CITB(current_parm_val)
        If ok Then
            d = New Scheduler.clsJQuery.jqDropList("861_wakeup_send", PageName, False)
            ' Disabled posts 0 and is passed selected True. Enabled posts 99 and is marked for any
            ' stored value of 1 or more, so a device value of 5 also marks Enabled.
            d.AddItem("Disabled", "0", True)
            d.AddItem("Enabled", "99", (current_parm_val >= 1))
            st.Append(RM.GS("humid_wakeup") & d.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        If (Not ok) Or post_error Then
            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        iTR = iTR Xor 1

    End Sub

    ''' <summary>
    ''' Produces the same two rows, ids and warning logic as the humidity method for parameters 1
    ''' and 2. Only the resource strings differ (sensor_dial, value_rep, value_send, value_wakeup),
    ''' and the first button caption is Set1 here.
    ''' </summary>
    Private Sub ModDevice_ZWave_LS861_VariControl(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, PageName As String, Optional Rube As Boolean = False)

        Dim ok As Boolean
        Dim d As Scheduler.clsJQuery.jqDropList = Nothing
        Dim pSize As Byte

        If Rube Then
            ok = False
        Else
            ok = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, pSize, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_dial"))
        st.Append("<br>" & vbCrLf & RM.GS("wake_note"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_861_delta", RM.GS("Set1"), PageName))
        st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        current_parm_val = CITB(current_parm_val)

        If ok Then
            d = New Scheduler.clsJQuery.jqDropList("861_delta_value", PageName, False)
            d.AddItem("2%", "2", True)
            For i As Integer = 3 To 10
                d.AddItem(i.ToString & "%", i.ToString, (current_parm_val = i))
            Next

            st.Append(RM.GS("value_rep") & d.Build)
        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        If (Not ok) Or post_error Then
            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        ' Toggled once after each of the two parameter blocks, as in the humidity method.
        iTR = iTR Xor 1
        If Rube Then
            ok = False
        Else
            ok = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, pSize, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("value_send") & "&nbsp;" & RM.GS("sensor_options3"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_861_wakeup_send_2", RM.GS("Set1"), PageName))
        st.Append("</td>")

        st.Append(HTML_StartCell("tablecell", 3))
        current_parm_val = CITB(current_parm_val)

        If ok Then
            d = New Scheduler.clsJQuery.jqDropList("861_wakeup_send", PageName, False)
            d.AddItem("Disabled", "0", True)
            d.AddItem("Enabled", "99", (current_parm_val >= 1))
            st.Append(RM.GS("value_wakeup") & d.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        If (Not ok) Or post_error Then
            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        iTR = iTR Xor 1

    End Sub

    ''' <summary>
    ''' Renders the setback choice from the value already stored in ZWData.Climate_Control_Setback,
    ''' without querying the node. Rube and post_error therefore do not change the output.
    ''' </summary>
    Private Sub ModDevice_ZWave_Climate_Control(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef post_error As Boolean, PageName As String, Optional Rube As Boolean = False)

        Dim ccsb As Short
        Dim setback As Byte
        Dim d As Scheduler.clsJQuery.jqDropList = Nothing

        ' A missing device, device data or builder ends the method before anything is appended.
        If zd Is Nothing Then Exit Sub
        If zd.ZWData Is Nothing Then Exit Sub
        If st Is Nothing Then Exit Sub

        setback = zd.ZWData.Climate_Control_Setback

        st.Append(HTML_StartRow)
        st.Append(HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("climate_dev"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_cc_setback", RM.GS("Set1"), PageName))
        st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))

        d = New Scheduler.clsJQuery.jqDropList("set_cc_value", PageName, False)
        Try
            ' Offers all 256 setback codes from 0 to 255. Each item's posted value is Hex without
            ' padding, so 10 posts "A" and 255 posts "FF". The item equal to the stored setback is
            ' selected.
            For ccsb = 0 To CShort(255)
                Dim str As String = ZWave_Utils.Get_Climate_Control_Setback_State_String(ccsb)
                d.AddItem(str, Hex(ccsb), (setback = ccsb))
            Next
        Catch ex As Exception
            ' An exception from the string lookup ends the loop early. Items already added stay in
            ' the list, which is still built below, and the warning names the failing code in hex.
            LogWarning("Exception processing Climate Control Setbacks for value " & Hex(ccsb) & ": " & ex.Message)
        End Try
        st.Append(RM.GS("setback") & d.Build)
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        iTR = iTR Xor 1

    End Sub


    ''' <summary>
    ''' Returns at once for three product type/ID pairs. Otherwise it runs two independent product
    ''' checks: one adds LED-mode and switch-reverse rows, the other adds dim-rate rows. The pair
    ''' 18756/12344 passes both checks and gets all of these rows.
    ''' </summary>
    Private Sub ModDevice_ZWave_Jasco(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, PageName As String, Optional Rube As Boolean = False)

        Dim ok As Boolean
        Dim d As Scheduler.clsJQuery.jqDropList = Nothing
        Dim pSize As Byte

        If (zd.ZWRoot.Manufacturer_Prod_Type = 18765 And zd.ZWRoot.Manufacturer_Prod_ID = 12338) Or (zd.ZWRoot.Manufacturer_Prod_Type = 18771 And zd.ZWRoot.Manufacturer_Prod_ID = 12338) Or (zd.ZWRoot.Manufacturer_Prod_Type = 18771 And zd.ZWRoot.Manufacturer_Prod_ID = 12595) Then
            Exit Sub
        End If

        ' VB ranks And above Or, so this is three type/ID pairs joined by Or. And and Or do not
        ' short-circuit, so every comparison is evaluated.
        If zd.ZWRoot.Manufacturer_Prod_Type = 17479 And zd.ZWRoot.Manufacturer_Prod_ID() = 12339 Or zd.ZWRoot.Manufacturer_Prod_Type = 18770 And zd.ZWRoot.Manufacturer_Prod_ID() = 12342 Or zd.ZWRoot.Manufacturer_Prod_Type = 18756 And zd.ZWRoot.Manufacturer_Prod_ID() = 12344 Then

            If Rube Then
                ok = False
            Else
                ' Addresses the node through ZWRoot.NodeID, whereas the LS861 methods use
                ' zd.Node_ID.
                ok = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 3, current_parm_val, pSize, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_led", "Set", PageName))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))

            If ok Then
                current_parm_val = CITB(current_parm_val)
                d = New Scheduler.clsJQuery.jqDropList("led_always_on", PageName, False)
                ' Parameter 3 values 1, 0 and 2 map to the three LED modes. A read value outside
                ' these three leaves no item marked.
                d.AddItem("On if controlled device is On", "1", (current_parm_val = 1))
                d.AddItem("On if controlled device is Off", "0", (current_parm_val = 0))
                d.AddItem("Always Off", "2", (current_parm_val = 2))

                st.Append("LED Mode:" & d.Build())
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1

            If Rube Then
                ok = False
            Else
                ok = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 4, current_parm_val, pSize, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablereven", 1))
            st.Append(FormButton("set_switch_reverse", "Set", PageName))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))

            If ok Then
                current_parm_val = CITB(current_parm_val)
                d = New Scheduler.clsJQuery.jqDropList("switch_reverse", PageName, False)
                ' Parameter 4 is treated as 0 for top paddle and 1 for bottom paddle; any other
                ' value marks neither item.
                d.AddItem("Top paddle turns load On", "0", (current_parm_val = 0))
                d.AddItem("Bottom paddle turns load On", "1", (current_parm_val = 1))

                st.Append("Switch Reverse:" & d.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1


        End If

        ' Builds two rows: parameters 7 and 8 (ramp step and timer for On/Off commands), then
        ' parameters 9 and 10 (the same for local control). Unlike the rows above, this block
        ' never toggles iTR.
        If ((zd.ZWRoot.Manufacturer_Prod_Type = 18756 And zd.ZWRoot.Manufacturer_Prod_ID = 12337) Or (zd.ZWRoot.Manufacturer_Prod_Type = 17495 And zd.ZWRoot.Manufacturer_Prod_ID = 12848) Or (zd.ZWRoot.Manufacturer_Prod_Type = 18756 And zd.ZWRoot.Manufacturer_Prod_ID = 12344)) Then
            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_dimrate_onoff", "Set", PageName))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))

            If Rube Then
                ok = False
            Else
                ok = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 7, current_parm_val, pSize, zd.ZWData.CommandClass_Instance)
            End If

            ' The parameter 7 text box below is written only when the read succeeded.
            current_parm_val = CITB(current_parm_val)

            'Only if the manual is to be believed, if not it overloads the Multilevel Switch timing

            If ok Then
                ' The text box holds the converted parameter as a decimal string in a
                ' three-character field, enough for the 1-255 timer range named in the labels.
                st.Append(FormTextBox("&nbsp;Ramp Rate for On Off commands<br>Step (1-99):", "onoff_step", CStr(current_parm_val), 3, PageName))
            End If
            ' The break is appended even when the read failed, so the timer box that follows still
            ' starts on its own line.
            st.Append("<br>" & vbCrLf)

            If Rube Then
                ok = False
            Else
                ok = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 8, current_parm_val, pSize, zd.ZWData.CommandClass_Instance)
            End If

            ' Unlike parameter 7, CITB here runs only after a successful read. After a failed
            ' read, current_parm_val keeps whatever the read left in it.
            If ok Then
                current_parm_val = CITB(current_parm_val)
                'Only if the manual is to be believed, if not it overloads the Multilevel Switch timing

                st.Append(FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "onoff_timer", CStr(current_parm_val), 3, PageName))
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)


            st.Append(HTML_StartRow)
            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_dimrate_local", "Set", PageName))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))

            If Rube Then
                ok = False
            Else
                ' Parameter 9 follows the same pattern as parameter 7, but converts only when the
                ' read succeeds.
                ok = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 9, current_parm_val, pSize, zd.ZWData.CommandClass_Instance)
            End If

            If ok Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormTextBox("&nbsp;Ramp Rate for Local Control<br>Step (1-99):", "local_step", CStr(current_parm_val), 3, PageName))
            End If
            st.Append("<br>" & vbCrLf)

            If Rube Then
                ok = False
            Else
                ok = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 10, current_parm_val, pSize, zd.ZWData.CommandClass_Instance)
            End If

            ' Comparing to True is the same as testing ok directly. Parameter 10 is shown only
            ' when its own read succeeded, regardless of parameter 9.
            If ok = True Then
                current_parm_val = CITB(current_parm_val)
                st.Append(FormTextBox("&nbsp;Timer (1-255)(1=10 milliseconds):", "local_timer", CStr(current_parm_val), 3, PageName))
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

        End If

    End Sub

End Class
End Namespace
