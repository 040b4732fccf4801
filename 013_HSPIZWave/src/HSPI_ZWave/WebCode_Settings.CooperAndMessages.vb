' Renders HTML table rows for configuring a Z-Wave switch or dimmer, and collects configuration
' error and status text. ModDevice_ZWave_Cooper reads each configuration parameter from the node
' through the API's CONFIGURATION_GET call. For each one it appends a description row, then a row
' with a Set button and a drop list preselected to the value read, into the caller's
' StringBuilder. Each block flips the shared iTR field and records any failed read, so that a
' single error row can close the output. Append_Error and Append_Message grow the shared
' gLastConfigError and gLastConfigMessage strings.
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI

Imports Newtonsoft.Json
Imports System.Web
Imports Zensys
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Enums

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


#Region "Per Device Configuration Functions"

    ''' <summary>
    ''' Writes into st and leaves current_parm_val holding the last value read, since both are
    ''' ByRef. When Rube is True no device reads happen, so every block that runs counts as a failed
    ''' read: only the text rows, the Set buttons and the error row appear.
    ''' </summary>
    Private Sub ModDevice_ZWave_Cooper(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal Rube As Boolean = False)
        Dim result As Boolean
        Dim read_failed As Boolean = False
        Dim csv As Scheduler.clsJQuery.jqDropList = Nothing
        Dim ts As TimeSpan
        Dim size As Byte
        Dim ZW_find As Boolean = False

        ' If zd or its ZWData is Nothing, the sub ends before anything is appended to st, so the
        ' caller gets no rows and no error row.
        If Not zd Is Nothing Then
            If Not zd.ZWData Is Nothing Then
            Else
                Exit Sub
            End If
        Else
            Exit Sub
        End If
        ' Only the binary and multilevel switch command classes enable the first four parameter
        ' blocks (parameters 1, 6, 2 and 3).
        Select Case zd.ZWData.CommandClass
            Case Types.COMMAND_CLASS_SWITCH_BINARY, Types.COMMAND_CLASS_SWITCH_MULTILEVEL
                ZW_find = True
        End Select

        If ZW_find = True Then
            If Rube = True Then
                result = False
            Else
                ' Reads parameter 1; the value comes back in current_parm_val, and size is filled
                ' only as an output.
                result = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If
            ' read_failed only ever moves from False to True, so a single failed block among
            ' several still produces the error row.
            If result = False Then read_failed = True
            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append(RM.GS("twosec_press"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_off_delay_1A", RM.GS("Set1"), PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If result = True Then
                current_parm_val = Util.CITB(current_parm_val)
                csv = New clsJQuery.jqDropList("off_delay_1A", PageName, False)
                ' Offers 0 to 255 seconds; each number i becomes a TimeSpan of i seconds, so 90
                ' gives 1 minute 30 seconds before formatting.
                For i = 0 To 255 Step 1
                    ts = New TimeSpan(0, 0, i)
                    ' When the device reports 0, the 10-second entry is passed as selected in
                    ' addition to the 0 entry, which matches in the branch below.
                    If i = 10 AndAlso current_parm_val = 0 Then
                        csv.AddItem(Util.FormatTimeSpan(ts, True, True, False), i.ToString, True)
                    Else
                        csv.AddItem(Util.FormatTimeSpan(ts, True, True, False), i.ToString, CBool(Util.IIf(current_parm_val = i, True, False)))
                    End If

                Next
                st.Append(RM.GS("off_delay") & csv.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            ' Flips the lowest bit of the shared iTR field once per rendered block.
            iTR = iTR Xor 1
        End If

        If ZW_find = True Then

            If Rube = True Then
                result = False
            Else
                ' Parameter 6 holds the panic mode setting.
                result = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 6, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If
            If result = False Then read_failed = True
            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append(RM.GS("panic_mode"))
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_panic_enable_1A", RM.GS("Set1"), PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If result = True Then
                current_parm_val = Util.CITB(current_parm_val)
                ' Any positive value collapses to 1, so a reported 5 selects Enabled and 0 selects
                ' Disabled.
                If current_parm_val > 0 Then current_parm_val = 1
                csv = New clsJQuery.jqDropList("panic_enable_1A", PageName, False)
                csv.AddItem("Disabled", "0", CBool(Util.IIf(current_parm_val < 1, True, False)))
                csv.AddItem("Enabled", "1", CBool(Util.IIf(current_parm_val > 0, True, False)))
                st.Append(RM.GS("Panic_mode2") & csv.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1
        End If

        If ZW_find = True Then

            If Rube = True Then
                result = False
            Else
                ' Parameter 2 is the ON time in panic mode and parameter 3 below is the OFF time;
                ' both are read only when ZW_find is set.
                result = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If
            If result = False Then read_failed = True
            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("Set the ON time for this device when panic mode is enabled.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_on_time_1A", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If result = True Then
                current_parm_val = Util.CITB(current_parm_val)
                csv = New clsJQuery.jqDropList("on_time_1A", PageName, False)
                ' The 0 entry is always passed as selected; a value from 1 to 255 that matches the
                ' reading is also flagged.
                csv.AddItem("Off Continuously", "0", True)
                For i = 1 To 255 Step 1
                    ts = New TimeSpan(0, 0, i)
                    csv.AddItem(Util.FormatTimeSpan(ts, True, True, False), i.ToString, CBool(Util.IIf(current_parm_val = i, True, False)))

                Next
                st.Append("ON Time in Panic Mode:" & csv.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1


            If Rube = True Then
                result = False
            Else
                result = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If
            If result = False Then read_failed = True
            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("Set the OFF time for this device when panic mode is enabled.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_off_time_1A", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If result = True Then
                current_parm_val = Util.CITB(current_parm_val)
                csv = New clsJQuery.jqDropList("off_time_1A", PageName, False)
                csv.AddItem("ON Continuously", "0", True)
                For i = 1 To 255 Step 1
                    ts = New TimeSpan(0, 0, i)
                    csv.AddItem(Util.FormatTimeSpan(ts, True, True, False), i.ToString, CBool(Util.IIf(current_parm_val = i, True, False)))
                Next
                st.Append("OFF Time in Panic Mode:" & csv.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1
        End If


        ' Ramp rate (parameter 7) is offered only for multilevel switches, and this check does not
        ' depend on ZW_find.
        If zd.ZWData.CommandClass = Types.COMMAND_CLASS_SWITCH_MULTILEVEL Then

            If Rube = True Then
                result = False
            Else
                result = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 7, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If
            If result = False Then read_failed = True
            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("Set dimming ramp rate in seconds.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_ramp_rate_1A", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If result = True Then
                current_parm_val = Util.CITB(current_parm_val)
                csv = New clsJQuery.jqDropList("ramp_rate_1A", PageName, False)
                ' Entry 0 is shown as Instantly and is always passed as selected.
                csv.AddItem("Instantly", "0", True)
                For i = 1 To 255 Step 1
                    ts = New TimeSpan(0, 0, i)

                    csv.AddItem(Util.FormatTimeSpan(ts, True, True, False), i.ToString, CBool(Util.IIf(current_parm_val = i, True, False)))

                Next
                st.Append("Dimming ramp rate:" & csv.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1
        End If






        ' Power-on state (parameter 5) depends on the root's generic type rather than on ZW_find,
        ' so it is rendered for any command class unless the root is a remote switch.
        If Not (zd.ZWRoot.GenericType = Zensys.ZWave.GenericDevices.Types.GENERIC_TYPE_SWITCH_REMOTE) Then
            If Rube = True Then
                result = False
            Else
                result = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 5, current_parm_val, size, zd.ZWData.CommandClass_Instance)
            End If
            If result = False Then read_failed = True
            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            st.Append("Set if the switch turns ON the load when it powers on, turns OFF the load, restores the load to the last state.")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)

            st.Append(HTML_StartCell("tablecell", 1))
            st.Append(FormButton("set_power_on_level_1A", "Set", PageName, True))
            st.Append("</td>")
            st.Append(HTML_StartCell("tablecell", 3))
            If result = True Then
                current_parm_val = Util.CITB(current_parm_val)
                csv = New clsJQuery.jqDropList("power_on_level_1A", PageName, False)
                ' Values are 1 for Off, 2 for On and 3 for Last State. Off is always passed as
                ' selected, and a reading of 2 or 3 also flags its own entry.
                csv.AddItem("Off", "1", True)
                csv.AddItem("On", "2", CBool(Util.IIf(current_parm_val = 2, True, False)))
                csv.AddItem("Last State", "3", CBool(Util.IIf(current_parm_val = 3, True, False)))
                st.Append("Power on state:" & csv.Build)
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
            iTR = iTR Xor 1

        End If



        ' read_failed is set when any read that ran failed. If no block ran, read_failed stays
        ' False and no error row appears. A True post_error from the caller also adds this
        ' row.
        If read_failed = True Or post_error = True Then
            st.Append(HTML_StartRow())
            st.Append(HTML_StartCell("tablecell", 8))
            ' One message covers every failed read, so the row does not say which parameter
            ' failed.
            st.Append("<font color=""#FF0000"">The command failed to be sent.</font>")
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If

        Return

    End Sub

#End Region

    ''' <summary>
    ''' Null is treated as empty, and text that is only whitespace is replaced rather than joined.
    ''' Starting from empty, adding "A" then "B" yields "A", then "A&lt;br&gt;" &amp; CrLf &amp;
    ''' "B", which renders as one line per message in HTML.
    ''' </summary>
    Private Sub Append_Error(ByVal s As String)
        If gLastConfigError Is Nothing Then gLastConfigError = ""
        If String.IsNullOrEmpty(gLastConfigError.Trim) Then
            gLastConfigError = s
        Else
            gLastConfigError &= "<br>" & vbCrLf & s
        End If

    End Sub

    ''' <summary>
    ''' Uses the same joining rule as Append_Error, applied to gLastConfigMessage.
    ''' </summary>
    Private Sub Append_Message(ByVal s As String)
        If gLastConfigMessage Is Nothing Then gLastConfigMessage = ""
        If String.IsNullOrEmpty(gLastConfigMessage.Trim) Then
            gLastConfigMessage = s
        Else
            gLastConfigMessage &= "<br>" & vbCrLf & s
        End If

    End Sub

End Class
End Namespace
