' Builds the configuration rows of the device settings page for two kinds of FortrezZ hardware,
' appending HTML to the shared StringBuilder. A siren gets a delay text box filled from
' configuration parameter 1. Product type 531 gets an alarm button, then a mode drop list filled
' from parameter 0, then, when that mode reads 255, a timeout picker filled from parameter 1. Each
' parameter is read from the node through the network API unless Rube is set, which skips the
' reads and shows the failure rows instead. The shared iTR field is flipped after each row group,
' and DidConfig tells the caller that rows were produced.
Imports System.Text

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Setting Bodies"

    ''' <summary>
    ''' current_parm_val is passed by reference, so the caller is left holding the last parameter
    ''' value read here. A device matching neither branch appends nothing and leaves DidConfig
    ''' unchanged.
    ''' </summary>
    Private Sub ModDevice_ZWave_FortrezZ(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As System.Text.StringBuilder,
                                          ByRef current_parm_val As Int32, ByRef post_error As Boolean, ByRef DidConfig As Boolean, PageName As String, Optional ByVal Rube As Boolean = False)

        Dim foundit As Boolean
        Dim config_cmdclass As Byte

        If clsZwave.IsFortrezZSiren(zd) Then
            '______________________________________________________________________________
            'set up Fortrez siren

            DidConfig = True

            ' With Rube set no request goes to the node, so foundit stays False, the input control
            ' is left out and the failure row is added below.
            If Rube Then
                foundit = False
            Else
                ' Reads parameter 1 on the node's command class instance into current_parm_val;
                ' the return value tells whether the read succeeded.
                foundit = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, config_cmdclass, zd.ZWData.CommandClass_Instance)
            End If

            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append(Globals.RM.GS("siren"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_ssa1_mode", Globals.RM.GS("Set1"), PageName))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

            If foundit = True Then
                ' A negative reading is shown as 0 in the two-character box.
                If current_parm_val < 0 Then current_parm_val = 0
                st.Append(FormTextBox(Globals.RM.GS("delay2"), "ssa1_mode", current_parm_val.ToString, 2, PageName, False))
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            ' Shown when the read failed or when the caller reports a posting error, so a
            ' successful read can still carry the warning.
            If Not (foundit = True) Or post_error Then
                st.Append(Web_UI_Util.HTML_StartRow())
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("siren_fail") & "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            ' Xor 1 flips the lowest bit, so iTR alternates 0 and 1 after each finished row group.
            iTR = iTR Xor 1

        ElseIf zd.ZWRoot.Manufacturer_Prod_Type = 531 Then
            '______________________________________________________________________________
            'set up Fortrez Water Alarm

            DidConfig = True

            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append(Globals.RM.GS("alarm_set1"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_valve_alarm", Globals.RM.GS("Set1"), PageName))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
            st.Append(Globals.RM.GS("alarm_set2"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            iTR = iTR Xor 1

            'set up fortrez water shut off valve

            If Rube Then
                foundit = False
            Else
                ' Parameter 0 holds the valve mode that feeds the drop list below.
                foundit = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 0, current_parm_val, config_cmdclass, zd.ZWData.CommandClass_Instance)
            End If


            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            st.Append(Globals.RM.GS("water_level1"))
            st.Append("<br>" & vbCrLf)
            st.Append(Globals.RM.GS("water_level2"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_valve_mode", Globals.RM.GS("Set1"), PageName))
            st.Append("</td>")
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

            If foundit = True Then
                current_parm_val = CITB(current_parm_val)

                Dim odl As New Scheduler.clsJQuery.jqDropList("valve_mode", PageName, False)

                With odl
                    ' Only 0 selects Water Alarm; any other converted value, such as 1 or 255,
                    ' selects Water Level.
                    .AddItem("Water Alarm", "0", IIf(current_parm_val = 0, True, False))
                    .AddItem("Water Level", "255", IIf(current_parm_val = 0, False, True))
                End With
                st.Append(Globals.RM.GS("Mode") & odl.Build)
            End If

            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            If Not (foundit = True) Or post_error Then
                st.Append(Web_UI_Util.HTML_StartRow())
                st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("valve_fail") & "</font>")
                st.Append("</td>")
                st.Append("</tr>" & vbCrLf)
            End If

            iTR = iTR Xor 1

            ' The timeout row needs the exact value 255, so a converted value such as 1 shows
            ' Water Level in the list but adds no timeout row.
            If (Not Rube) And (foundit = True) And current_parm_val = 255 Then

                ' This second read overwrites the mode value in current_parm_val with parameter 1.
                foundit = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, config_cmdclass, zd.ZWData.CommandClass_Instance)

                If Not (foundit = True) Then
                    st.Append(Web_UI_Util.HTML_StartRow())
                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                    st.Append("<font color=""#FF0000"">" & Globals.RM.GS("valve_fail") & "</font>")
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                Else

                    st.Append(Web_UI_Util.HTML_StartRow())
                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
                    st.Append(Globals.RM.GS("water_level3"))
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)
                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
                    st.Append(FormButton("set_valve_time", Globals.RM.GS("Set1"), PageName))
                    st.Append("</td>")
                    st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

                    st.Append(Globals.RM.GS("time_out") & "<br>" & vbCrLf)

                    ' The parameter is taken as minutes, so a reading of 90 gives the picker a
                    ' default of 1 hour 30 minutes.
                    Dim ts As New TimeSpan(0, current_parm_val, 0)
                    Dim c As New Scheduler.clsJQuery.jqTimeSpanPicker("valve_delay", "Valve Delay", PageName, False)
                    c.defaultTimeSpan = ts
                    c.showDays = True
                    c.showSeconds = False
                    st.Append(c.Build)
                    st.Append("</td>")
                    st.Append("</tr>" & vbCrLf)

                    ' Flipped only on the success path; the failure row above leaves iTR
                    ' unchanged.
                    iTR = iTR Xor 1

                End If

            End If

        End If

    End Sub


#End Region

End Class
End Namespace
