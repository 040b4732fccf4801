' Builds settings-page HTML for two kinds of Z-Wave device, appending table markup to a
' StringBuilder owned by the caller. Each setting follows the same pattern. The code reads one
' configuration parameter from the node with CONFIGURATION_CONFIGURATION_GET, appends a caption
' row, then appends cells holding a Set form button and a drop-down whose flagged item reflects
' the value read. A red error row follows when the read failed or the caller reports a failed
' post. current_parm_val is ByRef and is reused by every read, so each block starts from whatever
' the previous one left in it. Passing Rube as True skips all device reads and renders every
' setting as unread.
Imports System.Web
Imports System.Web.UI
Imports HomeSeerAPI
Imports Scheduler
Imports Microsoft.VisualBasic
Imports System.Runtime.Remoting

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "modify ZWave device common"

    ''' <summary>
    ''' Renders two PE653RC settings, parameter 19 (operating mode) and parameter 2 (fireman
    ''' timeout), and reports through DidConfig how the reads went. A device that fails the
    ''' IsIntermaticPE653 check returns before anything is appended, leaving st and DidConfig
    ''' exactly as the caller passed them.
    ''' </summary>
    Private Sub ModDevice_ZWave_Intermatic(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, PageName As String, Optional Rube As Boolean = False)
        Dim ok As Boolean
        Dim frmdrplist As clsJQuery.jqDropList = Nothing

        Dim size As Byte

        'hold on there buddy...is this a Intermatic?
        If clsZwave.IsIntermaticPE653(zd) = False Then Exit Sub
        '-----------------------------
        If Rube = False Then
            ' Parameter 19 is read into current_parm_val and size by reference; only a True return
            ' from the call is treated as a usable value.
            ok = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 19, current_parm_val, size, zd.ZWData.CommandClass_Instance)
        Else
            ' With Rube set the node is not queried, so current_parm_val keeps the caller's value
            ' and the error row below is always appended.
            ok = False
        End If

        '--------------------------------------------------
        st.Append(Web_UI_Util.HTML_StartRow()) 'NODE INFORMATION
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("Set the PE653RC Operating Mode")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        ' The button name set_pe653_mode and the drop-down name pe653_mode below are the names a
        ' handler for this page's posts must match.
        st.Append(FormButton("set_pe653_mode", "Set", PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

        '--------------------------------------------------------
        frmdrplist = New clsJQuery.jqDropList("pe653_mode", PageName, False)

        If ok = True Then
            DidConfig = True
            ' CITB is applied only after a successful read; on failure the value stays as the call
            ' or the caller left it.
            current_parm_val = CITB(current_parm_val)
        End If

        'value determines current selection
        '=====================================================
        frmdrplist.AddItem("Unknown", "-1", True)
        ' Unknown is always passed as selected; a matching item is flagged as well, e.g. a value
        ' of 2 also flags the pool-and-spa entry, and which flag wins is up to jqDropList.
        frmdrplist.AddItem("Pool Installed Only", "0", current_parm_val = 0)
        frmdrplist.AddItem("Spa Installed Only", "1", current_parm_val = 1)
        frmdrplist.AddItem("Both a Pool and Spa are Installed", "2", current_parm_val = 2)
        '=====================================================

        st.Append("Mode:")
        st.Append(frmdrplist.Build())
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        '----------------------------
        If ok = False Or post_error = True Then
            ' A failed read or a failed post clears DidConfig, undoing the True set just above.
            DidConfig = False
            st.Append(Web_UI_Util.HTML_StartRow()) 'NODE INFORMATION
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            ' post_error takes priority, so when both the post and the read failed only
            ' command_failed is shown.
            If post_error = True Then
                st.Append("<font color=""#FF0000"">" & RM.GS("command_failed") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("no_response2") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        '------------------------------------------------------
        '------------------------------------------------------

        '-----------------------------
        If Rube = False Then
            ' Whether or not this read succeeds, the following shift drops the low 8 bits, e.g.
            ' 0x0F03 (3843) becomes 0x0F (15) and flags the 15-minute item; after a failed read it
            ' shifts whatever value was left over from parameter 19.
            ok = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, size, zd.ZWData.CommandClass_Instance)
        Else
            ok = False
        End If

        '----
        current_parm_val = current_parm_val >> 8
        '----

        st.Append(Web_UI_Util.HTML_StartRow()) 'NODE INFORMATION
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("Set the PE653RC Fireman Timeout")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        st.Append(FormButton("set_pe653_fireman_timeout", "Set", PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

        '--------------------------------------------------------
        frmdrplist = New clsJQuery.jqDropList("pe653_fireman_timeout", PageName, False)

        ' Success here sets DidConfig True even if the mode read failed, so with post_error False
        ' the final DidConfig reflects only this second read.
        If ok = True Then
            DidConfig = True
            current_parm_val = CITB(current_parm_val)
        End If

        'value determines current selection
        '=====================================================
        frmdrplist.AddItem("Unknown", "-1", True)
        ' 255 means disabled and 0 to 15 are cool-down minutes; any other value leaves only
        ' Unknown flagged.
        frmdrplist.AddItem("Disabled", "255", current_parm_val = 255)
        frmdrplist.AddItem("Enabled with no cool down period", "0", current_parm_val = 0)
        frmdrplist.AddItem("Enabled with cool down period = 1 minute", "1", current_parm_val = 1)
        frmdrplist.AddItem("Enabled with cool down period = 2 minute", "2", current_parm_val = 2)
        frmdrplist.AddItem("Enabled with cool down period = 3 minute", "3", current_parm_val = 3)
        frmdrplist.AddItem("Enabled with cool down period = 4 minute", "4", current_parm_val = 4)
        frmdrplist.AddItem("Enabled with cool down period = 5 minute", "5", current_parm_val = 5)
        frmdrplist.AddItem("Enabled with cool down period = 6 minute", "6", current_parm_val = 6)
        frmdrplist.AddItem("Enabled with cool down period = 7 minute", "7", current_parm_val = 7)
        frmdrplist.AddItem("Enabled with cool down period = 8 minute", "8", current_parm_val = 8)
        frmdrplist.AddItem("Enabled with cool down period = 9 minute", "9", current_parm_val = 9)
        frmdrplist.AddItem("Enabled with cool down period = 10 minute", "10", current_parm_val = 10)
        frmdrplist.AddItem("Enabled with cool down period = 11 minute", "11", current_parm_val = 11)
        frmdrplist.AddItem("Enabled with cool down period = 12 minute", "12", current_parm_val = 12)
        frmdrplist.AddItem("Enabled with cool down period = 13 minute", "13", current_parm_val = 13)
        frmdrplist.AddItem("Enabled with cool down period = 14 minute", "14", current_parm_val = 14)
        frmdrplist.AddItem("Enabled with cool down period = 15 minute", "15", current_parm_val = 15)
        '=====================================================

        st.Append("Mode:")
        st.Append(frmdrplist.Build())
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        '----------------------------
        If ok = False Or post_error = True Then
            ' As the last write to DidConfig in the method, this decides what the caller sees
            ' whenever the timeout read or the post failed.
            DidConfig = False
            st.Append(Web_UI_Util.HTML_StartRow()) 'NODE INFORMATION
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error = True Then
                st.Append("<font color=""#FF0000"">" & RM.GS("command_failed") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("no_response2") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        '------------------------------------------------------
        '------------------------------------------------------
    End Sub

#End Region

#Region "modify ZWave device common"

    ''' <summary>
    ''' Renders three LS861 temperature-sensor settings from configuration parameters 1, 2 and 3,
    ''' one block each, flipping iTR after every block. Unlike the PE653 method it returns no
    ''' success flag. A failed read omits the drop-down entirely and leaves an empty cell beside the
    ''' Set button.
    ''' </summary>
    Private Sub ModDevice_ZWave_LS861_Temp(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As Text.StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, PageName As String, Optional Rube As Boolean = False)
        Dim ok As Boolean
        Dim frmdrplist As clsJQuery.jqDropList = Nothing

        Dim size As Byte

        '==========================================================
        If Rube = False Then
            ' Parameter 1 feeds the temperature report delta list.
            ok = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, size, zd.ZWData.CommandClass_Instance)
        Else
            ok = False
        End If

        st.Append(Web_UI_Util.HTML_StartRow()) 'NODE INFORMATION
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("sensor_update"))
        st.Append("<br>" & vbCrLf & RM.GS("wake_note"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        st.Append(FormButton("set_861_delta", RM.GS("Set"), PageName, True))
        st.Append("</td>")

        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        '--------------------------------------------------------------

        current_parm_val = CITB(current_parm_val)

        ' CITB has already run even if the read failed, but the value is used only when ok is
        ' True. Then 2 is always flagged, and a reading of 7 also flags item 7, while a reading
        ' above 50 matches nothing in 3 to 50.
        If ok = True Then
            frmdrplist = New clsJQuery.jqDropList("861_delta_value", PageName, False)

            frmdrplist.AddItem("2", "2", True)
            ' Adds 48 items, 3 through 50 inclusive, each flagged only on an exact match.
            For b = 3 To 50
                frmdrplist.AddItem(b.ToString(), b.ToString(), current_parm_val = b)
            Next
            st.Append(RM.GS("temp_report"))
            st.Append(frmdrplist.Build())
        End If
        '-----------------------------
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        '------------------------------------------------------
        If Not ok = True Or post_error = True Then
            ' Not binds looser than =, so this row appears when the read failed or the post
            ' failed; post_error chooses wake4hours over try_waking.
            st.Append(Web_UI_Util.HTML_StartRow()) 'NODE INFORMATION
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error = True Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        '------------------------------------------------------
        '------------------------------------------------------

        iTR = iTR Xor 1 'toggle iTR between 1 and 0

        '-----------------------------
        If Rube = False Then
            ' iTR was flipped just above with Xor 1, which alternates between 0 and 1 only if iTR
            ' already holds one of those values; parameter 2 is the temperature scale.
            ok = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 2, current_parm_val, size, zd.ZWData.CommandClass_Instance)
        Else
            ok = False
        End If

        st.Append(Web_UI_Util.HTML_StartRow()) 'NODE INFORMATION
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(RM.GS("Cels_or_Far"))
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        st.Append(FormButton("set_861_scale", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

        If ok = True Then
            ' Here CITB runs only on success. Any value below 1 flags Celsius, and anything else,
            ' e.g. 1 or 255, flags Fahrenheit, whose item posts 99 rather than the value read.
            current_parm_val = CITB(current_parm_val)
            frmdrplist = New clsJQuery.jqDropList("861_scale_value", PageName, False)
            '=====================================================
            frmdrplist.AddItem("Celsius", "0", current_parm_val < 1)
            frmdrplist.AddItem("Fahrenheit", "99", Not current_parm_val < 1)
            st.Append(RM.GS("Scale"))
            st.Append(frmdrplist.Build())
            '=====================================================
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        '------------------------------------------------------
        If Not ok = True Or post_error = True Then
            st.Append(Web_UI_Util.HTML_StartRow()) 'NODE INFORMATION
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error = True Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        '------------------------------------------------------

        iTR = iTR Xor 1 'toggle iTR between 1 and 0

        '-----------------------------
        If Rube = False Then
            ' Parameter 3 holds the option controlling whether a temperature is sent on wake-up.
            ok = zd.API().App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, size, zd.ZWData.CommandClass_Instance)
        Else
            ok = False
        End If

        st.Append(Web_UI_Util.HTML_StartRow()) 'NODE INFORMATION
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))

        st.Append(RM.GS("sensor_options"))
        st.Append("&nbsp;" & RM.GS("enable_sensor"))

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        st.Append(FormButton("set_861_wakeup_send", RM.GS("Set"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))

        If ok = True Then
            current_parm_val = CITB(current_parm_val)

            frmdrplist = New clsJQuery.jqDropList("861_wakeup_send", PageName, False)
            '=====================================================
            frmdrplist.AddItem("Disabled", "0", current_parm_val = 0)
            ' Only exactly 0 flags Disabled; any non-zero reading, e.g. 1, flags Enabled, which
            ' posts 99.
            frmdrplist.AddItem("Enabled", "99", Not current_parm_val = 0)
            st.Append(RM.GS("temp_wakeup"))
            st.Append(frmdrplist.Build())
            '=====================================================
        End If

        ' After this block the method flips iTR a third time, so it leaves iTR with the opposite
        ' low bit from the one it had on entry.
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        '------------------------------------------------------
        If Not ok = True Or post_error = True Then
            st.Append(Web_UI_Util.HTML_StartRow()) 'NODE INFORMATION
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error = True Then
                st.Append("<font color=""#FF0000"">" & RM.GS("wake4hours") & "</font>")
            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("try_waking") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        '------------------------------------------------------

        iTR = iTR Xor 1 'toggle iTR between 1 and 0
        '----------------------------------------------------------------------------

    End Sub

#End Region


End Class
End Namespace
