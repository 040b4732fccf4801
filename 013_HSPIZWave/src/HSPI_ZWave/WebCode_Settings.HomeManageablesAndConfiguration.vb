' Builds pieces of a device settings web page as HTML appended to a caller's StringBuilder, plus a
' helper that turns a TimeSpan into readable text. One routine writes a fixed, localized reference
' table of eight numbered parameters; the other writes a form for reading and setting any numbered
' configuration parameter on a Z-Wave node. The form routine keeps its selection across renders in
' shared globals for the last node, parameter number and value size. It queries the device for the
' selected parameter's value before drawing, and flips the shared iTR flag when done.
#Region "Imports"
Imports System.Text
Imports Scheduler
#End Region

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits PageBuilderAndMenu.clsPageBuilder
#Region "Generic parm"
#End Region

    ''' <summary>
    ''' Peels off whole days, then hours, then minutes, each as ", N unit", and strips the leading
    ''' separator at the end. Example: 2 days 3 hours 0 minutes 5 seconds gives "2 days, 3 hours, 5
    ''' seconds"; zero units are skipped, and unit words are always plural.
    ''' </summary>
    Private Function FormatTimeSpanMin(ByVal time_span As System.TimeSpan, Optional ByVal whole_seconds As Boolean = True) As String
        Dim ret As String = ""


        ' Each branch subtracts the unit it just reported, so later branches and the TotalSeconds
        ' call see only the remainder.
        If time_span.Days > 0 Then
            ret &= ", " & time_span.Days.ToString & " days"
            time_span = time_span.Subtract(New System.TimeSpan(time_span.Days, 0, 0, 0))
        End If
        If time_span.Hours > 0 Then
            ret &= ", " & time_span.Hours.ToString & " hours"
            time_span = time_span.Subtract(New System.TimeSpan(0, time_span.Hours, 0, 0))
        End If
        If time_span.Minutes > 0 Then
            ret &= ", " & time_span.Minutes.ToString & " minutes"
            time_span = time_span.Subtract(New System.TimeSpan(0, 0, time_span.Minutes, 0))
        End If
        ' With whole_seconds, milliseconds are dropped and zero seconds are omitted, so a zero
        ' span returns "". Otherwise the remainder's TotalSeconds is always appended with its
        ' fraction: 150.5 seconds gives "2 minutes, 30.5 seconds", and a zero span gives "0
        ' seconds".
        If whole_seconds Then
            If time_span.Seconds > 0 Then
                ret &= ", " & time_span.Seconds.ToString & " seconds"
            End If
        Else

            ret &= ", " & time_span.TotalSeconds.ToString & " seconds"

        End If

        ' Removes the ", " that the first appended part carried.
        If ret.Length > 0 Then ret = ret.Substring(2)

        Return ret

    End Function


    ''' <summary>
    ''' Appends a fixed table of eight numbered parameters; it reads no device state, so every call
    ''' writes the same text apart from the language of the resource strings.
    ''' </summary>
    Private Sub ModDevice_ZWave_HomeManageables_ST814_2(ByRef st As StringBuilder)
        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8) & vbCrLf)
        ' The title cell spans 8 columns and is closed with literal tags rather than a helper.
        st.Append(Globals.RM.GS("homemanageables") & "<br>" & vbCrLf & vbCrLf)

        st.Append("</td></tr>" & vbCrLf & vbCrLf)


        ' The header row has four columns (number, description, range, unit/default), and every
        ' data row below must supply exactly four cells in that order.
        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & vbCrLf)
        st.Append(Globals.RM.GS("Parameter"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & vbCrLf)
        st.Append(Globals.RM.GS("Description"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & vbCrLf)
        st.Append(Globals.RM.GS("Value_Range"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecolumn", 1) & vbCrLf)
        st.Append(Globals.RM.GS("Unit_Default"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        ' The parameter numbers are literal text, so adding or renumbering a row means editing
        ' both the number and its resource keys here.
        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("1")
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("Basic_set"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("zero_disable"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("percent_bright"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("2")
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("triggerON_value"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("ninenine_clear"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("factory_set"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)


        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("3")
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("", 1) & vbCrLf)
        st.Append(Globals.RM.GS("triggerOFF_value"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("ninenine_clear"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("factory_set2"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)


        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("4")
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("humid_ON"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("humid_set"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("percent_humid"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("5")
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("humid_OFF"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("humid_set"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("percent_humid2"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("6")
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("auto_report"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("time_int"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("minutes"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("7")
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("auto_report2"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("zero_disable2"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("factory_set3"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append("8")
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("auto_report3"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("zero_disable3"))
        st.Append("</td>" & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1) & vbCrLf)
        st.Append(Globals.RM.GS("percent_humid3"))
        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)

    End Sub

    ''' <summary>
    ''' Draws the generic configuration form for one node. It first reads the currently selected
    ''' parameter from the device into current_parm_val through ByRef, then shows that value, or
    ''' "ERROR" if the read failed or was skipped. post_error adds a red failure line, and Rube
    ''' skips the device read entirely.
    ''' </summary>
    Private Sub ModDevice_ZWave_CONFIGURATION(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal Rube As Boolean = False)
        Dim ret As Boolean
        ret = True

        Dim b As clsJQuery.jqButton = Nothing

        ' Switching to another node clears the remembered parameter to -1, so a number chosen for
        ' one device is never queried on a different one.
        If zd.Node_ID <> gLastGenericNode Then
            gLastGenericNode = zd.Node_ID
            gLastGenericParmNumber = -1
        End If

        Dim generic_parameter_size As Byte
        ' Only 0 to 255 fits CByte; the "(Select)" value -1 falls to the Else branch and marks the
        ' read as failed without calling the device.
        If gLastGenericParmNumber >= Byte.MinValue And gLastGenericParmNumber <= Byte.MaxValue Then
            ' The GET fills current_parm_val and generic_parameter_size by reference; ret reports
            ' whether it succeeded.
            If Rube Then ret = False Else ret = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, CByte(gLastGenericParmNumber), current_parm_val, generic_parameter_size, zd.ZWData.CommandClass_Instance)
        Else
            ret = False
        End If

        st.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        st.Append(Web_UI_Util.HTML_StartCell("tableheader", 8) & vbCrLf)
        st.Append("<b>" & vbCrLf)
        st.Append("Set Configuration Parameters" & vbCrLf)
        st.Append("</b>" & vbCrLf)

        st.Append("</td>" & vbCrLf)
        st.Append("</tr>" & vbCrLf & vbCrLf)




        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(Globals.RM.GS("parameters1"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)


        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)


        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 1))
        ' The control ids set_GENERIC, parm_GENERIC, value_GENERIC and size_GENERIC are fixed
        ' strings, so renaming one must be matched wherever the page reads these controls.
        b = New clsJQuery.jqButton("set_GENERIC", "Set", PageName, True)
        st.Append(b.Build)
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3, Web_UI_Util.HTML_Align.LEFT))
        st.Append("Parameter&nbsp;Number:")

        Dim selected_set As Boolean = False
        Dim selected As Boolean
        Dim parm_number_ddl As New clsJQuery.jqDropList("parm_GENERIC", PageName, False)
        ' The "(Select)" entry is added as selected with value -1, so with no remembered parameter
        ' the list starts there.
        parm_number_ddl.AddItem("(Select)", "-1", True)

        Dim i As Integer
        ' The list covers the full byte range. selected_set becomes True only when the remembered
        ' number matches one of these items, which is also when a device read was attempted.
        For i = 0 To 255
            selected = False
            If i = gLastGenericParmNumber Then
                selected = True
                selected_set = True
            End If
            parm_number_ddl.AddItem(i.ToString, i.ToString, selected)
        Next


        st.Append(parm_number_ddl.Build)

        st.Append(Web_UI_Util.AddNBSP(2))
        st.Append("Value&nbsp;(Decimal):")
        Dim parm_value_text As clsJQuery.jqTextBox = Nothing
        ' With a parameter selected, the box shows the value read above, or "ERROR" when ret is
        ' False, including in Rube mode. With none selected it stays empty.
        If selected_set Then
            parm_value_text = New clsJQuery.jqTextBox("value_GENERIC", "text", Util.IIf(ret, current_parm_val.ToString, "ERROR"), PageName, 4, False)
        Else
            parm_value_text = New clsJQuery.jqTextBox("value_GENERIC", "text", "", PageName, 4, False)
        End If
        st.Append(parm_value_text.Build)

        Dim parm_value_size_ddl As New clsJQuery.jqDropList("size_GENERIC", PageName, False)
        ' Selection follows the remembered size; if it is not 1, 2 or 4, no item is marked
        ' selected.
        parm_value_size_ddl.AddItem("1 Byte", "1", Util.IIf(gLastGenericParmSize = 1, True, False))
        parm_value_size_ddl.AddItem("2 Bytes", "2", Util.IIf(gLastGenericParmSize = 2, True, False))
        parm_value_size_ddl.AddItem("4 Bytes", "4", Util.IIf(gLastGenericParmSize = 4, True, False))
        ' An unsupported remembered size is reset to 1 only after the items were added, so the
        ' reset first shows up in the next render.
        If gLastGenericParmSize = 1 Or gLastGenericParmSize = 2 Or gLastGenericParmSize = 4 Then
        Else
            gLastGenericParmSize = 1
        End If

        st.Append(Web_UI_Util.AddNBSP(2))
        st.Append("Value&nbsp;Size:")
        st.Append(parm_value_size_ddl.Build & vbCrLf)
        st.Append("</td>")


        st.Append("</tr>" & vbCrLf)

        ' The failure message depends on the device. Nodes whose root reports the Wake Up command
        ' class get the "failed1" text, and all others get "failed2".
        If post_error Then
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If (zd.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_WAKE_UP)) Then
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("failed1") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & Globals.RM.GS("failed2") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        ' Toggles iTR between its two states for whatever the caller draws next.
        iTR = iTR Xor CByte(1)
    End Sub

End Class
End Namespace
