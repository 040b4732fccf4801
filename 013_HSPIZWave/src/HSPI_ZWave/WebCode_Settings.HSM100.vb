' Renders the HSM100 part of the Z-Wave device settings page as HTML table rows appended to a
' shared StringBuilder. One method reads device configuration parameters 2, 3, 1, 6 and 5, in that
' order, using CONFIGURATION_CONFIGURATION_GET. For each parameter it writes a label row and a Set
' button cell. It adds a drop-down preset to the value read only when that read returned True. A
' False or skipped read, or a post error reported by the caller, adds a red hint row, and every
' rendered block flips the shared iTR field.
Imports System.Text
Imports HomeSeerAPI
Imports System.Web
Imports Scheduler
Imports Scheduler.clsJQuery


Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


#Region "something"
    ''' <summary>
    ''' Rube set to True skips every device read, so dl stays False and each block shows only its
    ''' hint row with no drop-down. current_parm_val is ByRef scratch reused by every read, so the
    ''' caller sees whatever the last read or Util.CITB conversion left in it.
    ''' </summary>
    Private Sub ModDevice_ZWave_HSM100(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal Rube As Boolean = False)
        Dim i As Integer
        Dim j As Integer
        Dim dl As Boolean
        Dim current_set As Byte
        Dim value_list As clsJQuery.jqDropList



        'for 03 report if fw=2.9 then only set fw = 1.1 so HSM should be "0" otherwise 2 is expected. 
        If Not Rube Then
            ' Parameter 2 is read into current_parm_val. A True return enables the drop-down, and
            ' False leads to the try-waking hint row further down.
            dl = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, current_set, zd.ZWData.CommandClass_Instance)
        Else : dl = False
        End If

        ' The label cell spans 8 columns, and the button and list cells below span 1 and 3.
        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_off"))
        st.Append("<br>" & vbNewLine & RM.GS("awake_sensor"))

        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_off_delay_1E", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        ' The list is filled before the dl check and before Util.CITB runs at the conversion
        ' below, so preselection compares the value exactly as read. A reading of 15 preselects
        ' item "15", and a value outside 0 to 255 preselects nothing.
        value_list = New jqDropList("off_delay", PageName, False)
        For i = 0 To 255
            value_list.AddItem(i.ToString, i.ToString, current_parm_val = i)
        Next i
        If dl Then
            ' The conversion happens after the list is built, so it changes only what the caller
            ' gets back through the ByRef parameter.
            current_parm_val = Util.CITB(current_parm_val)
            st.Append("Off Delay in minutes:")
            st.Append(value_list.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)

        ' post_error overrides the plain hint. A successful read still shows the list, and it also
        ' gets the awake4hours warning when the caller reports a post error.
        If dl = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("awake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)
        End If
        ' Flips bit 0 of the shared iTR field once for this block.
        iTR = iTR Xor 1
        'END Z3 OFF DELAY SETTING


        'START Z4 SAME AS LED
        'for 03 report if fw=2.9 then only set fw = 1.1 so HSM should be "0" otherwise 2 is expected. 
        If Not Rube Then
            ' Parameter 3 holds the LED setting shown in this block.
            dl = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, current_set, zd.ZWData.CommandClass_Instance)
        Else : dl = False
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_LED"))
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_led_enable_1E", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        ' Unlike the first block, conversion runs before the list and regardless of dl, so with
        ' Rube the caller's value is converted here too.
        current_parm_val = Util.CITB(current_parm_val)
        value_list = New jqDropList("led_enable_1E", PageName, False)
        ' Only 255 maps to LED On. Any other value, such as 0 or 1, preselects LED Off.
        value_list.AddItem("LED On", "255", current_parm_val = 255)
        value_list.AddItem("LED Off", "0", current_parm_val <> 255)

        If dl Then
            st.Append(RM.GS("Led_Enable"))
            st.Append(value_list.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)

        If dl = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("awake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)
        End If
        iTR = iTR Xor 1
        'END Z4 SAME AS LED
    





        'START Z1 SENSITIVITY SETTING
        'for 01 report if fw=2.9 then only set fw = 1.1 so HSM should be "0" otherwise 2 is expected. 
        If Not Rube Then
            ' Parameter 1 drives the sensitivity block.
            dl = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, current_set, zd.ZWData.CommandClass_Instance)
        Else : dl = False
        End If
        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_sens"))
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_trigger_sensitivity_1E", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        If dl Then
            current_parm_val = Util.CITB(current_parm_val)
            ' Uses the same 0 to 255 range as the off-delay list, but here the list is built only
            ' after a successful read and after conversion.
            value_list = New jqDropList("trigger_sensitivity_1E", PageName, False)
            For i = 0 To 255
                value_list.AddItem(i.ToString, i.ToString, current_parm_val = i)
            Next i
            st.Append(RM.GS("Sensitivity"))
            st.Append(value_list.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)
        If dl = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("awake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)
        End If
        iTR = iTR Xor 1
        'END Z1 SENSITIVITY SETTING

        'START Z2 POWER ON DEFAULT SETTING - FIRMWARE 2.9 V5
        If zd.ZWRoot.Node_Version_Info._ZWave = 2.9 And zd.ZWRoot.Node_Version_Info._App = 1.1 Then
            'for older HSM-100 firmware 1.1 there is no param 2 or 3
        Else
            'for 02 report if fw=2.9 then only set fw = 1.1 so HSM should be "0" otherwise 2 is expected. 
            If Not Rube Then
                ' This is reached only when the node's version info is not Z-Wave 2.9 with
                ' application 1.1. That pair gets no parameter 6 row and no iTR flip.
                dl = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 6, current_parm_val, current_set, zd.ZWData.CommandClass_Instance)
            Else : dl = False
            End If
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append(RM.GS("set_switch2"))
            st.Append("<br>" & vbNewLine & Web_UI_Util.HTML_StartFont("#FF0000") & RM.GS("Note") & "</font>" & RM.GS("unexpected"))
            st.Append("<br>" & vbNewLine & Web_UI_Util.HTML_StartFont("#FF0000") & RM.GS("firmware_15") & "</font>")
            st.Append("<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & RM.GS("HSM_control"))
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_power_on_level_1E", RM.GS("Set1"), PageName, True))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            If dl Then
                current_parm_val = Util.CITB(current_parm_val)
                value_list = New jqDropList("device_act", PageName, False)
                ' Unknown is flagged selected unconditionally, so a matching reading flags two
                ' items; 40 flags both Unknown and "Dim 40%". Readings from 100 to 254 match only
                ' Unknown.
                value_list.AddItem("Unknown", "-1", True)
                value_list.AddItem("Off", "0", current_parm_val = 0)
                value_list.AddItem("On", "255", current_parm_val = 255)
                ' The dim items carry the values 1 to 99, which lie between Off (0) and On (255).
                For j = 1 To 99
                    value_list.AddItem("Dim " & j.ToString & "%", j.ToString, current_parm_val = j)
                Next j
                st.Append(RM.GS("device_act"))
                st.Append(value_list.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)

            If dl = False Or post_error Then
                st.Append(Web_UI_Util.HTML_StartRow())
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                If post_error Then
                    st.Append("<font color=""#FF0000"">" & RM.GS("awake4hours") & "</font>")
                Else
                    st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
                End If
                st.Append("</td>")
                st.Append("</tr>" & vbNewLine)
            End If
            ' This flip belongs to the parameter 6 block and happens only when that block is
            ' rendered.
            iTR = iTR Xor 1
        End If
        'END Z2 POWER ON DEFAULT SETTING

        'START Z7 NO SLEEP
        'for 2 report if fw=2.9 then only set fw = 1.1 so HSM should be "0" otherwise 2 is expected. 
        If Not Rube Then
            ' Parameter 5 supplies the sleep state for the last block.
            dl = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 5, current_parm_val, current_set, zd.ZWData.CommandClass_Instance)
        Else : dl = False
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_operate1"))
        st.Append("<br>" & vbNewLine & RM.GS("sensor_operate2"))
        st.Append("<br>" & vbNewLine & RM.GS("sensor_operate3"))
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        st.Append(FormButton("set_no_sleep_1E", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        If dl Then
            current_parm_val = Util.CITB(current_parm_val)
            value_list = New jqDropList("no_sleep_value_1E", PageName, False)
            ' As in the power-on list, Unknown is always flagged alongside any matching item.
            value_list.AddItem("(Unknown)", "-1", True)
            value_list.AddItem("Sleeps (Normal)", "0", current_parm_val = 0)
            ' Any positive reading preselects No-Sleep, so 1 shows the same choice as 100, and the
            ' item itself submits 100. Zero preselects Sleeps, and a negative reading matches only
            ' Unknown.
            value_list.AddItem("No-Sleep (Always On)", "100", current_parm_val > 0)
            st.Append(RM.GS("Sleep_State"))
            st.Append(value_list.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbNewLine)
        If dl = False Or post_error Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error Then
                st.Append("<font color=""#FF0000"">" & RM.GS("awake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbNewLine)
        End If
        ' Rendering all five blocks flips iTR five times, or four times when parameter 6 is
        ' skipped. The parity of iTR after return therefore depends on the node's version info.
        iTR = iTR Xor 1
        'END Z7 NO SLEEP
    End Sub

#End Region

End Class
End Namespace
