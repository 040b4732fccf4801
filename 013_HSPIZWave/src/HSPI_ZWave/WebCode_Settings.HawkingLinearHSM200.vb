' Builds the device-specific configuration rows of a Z-Wave settings page for three particular
' device models, appending HTML table rows to a shared StringBuilder. Each method reads one or
' more configuration parameters from the node, then renders a Set button and a jqDropList whose
' preselected item matches the value read. current_parm_val is passed ByRef and is overwritten by
' each read, so within a method every section reuses and replaces it. When Rube is True no node is
' queried and every read is treated as failed.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.clsJQuery
Imports System.Web
Imports Microsoft.VisualBasic
Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits clsPageBuilder


#Region "Device Configuration"


    ''' <summary>
    ''' Renders one row for parameter 1 (power-on level). DidConfig ends True only when the read
    ''' succeeded and post_error is False; otherwise the error block below resets it to False.
    ''' </summary>
    Private Sub ModDevice_ZWave_Hawking(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByRef DidConfig As Boolean, _
        ByVal PageName As String, Optional ByVal Rube As Boolean = False)
        Dim ocb As jqDropList = Nothing

        ' Only product type &H101 with product ID 1 is handled; for any other device the method
        ' returns with st and all ByRef arguments untouched.
        If Not (zd.ZWRoot.Manufacturer_Prod_Type = &H101 And zd.ZWRoot.Manufacturer_Prod_ID = 1) Then Exit Sub

        Dim res As Boolean
        Dim WAT As Byte
        ' With Rube set, no request reaches the node and current_parm_val keeps whatever value the
        ' caller passed in, so the dropdown below preselects from that value.
        If Rube Then
            res = False
        Else
            ' On success, current_parm_val receives parameter 1's value; WAT receives a byte that
            ' this method does not read afterwards.
            res = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, WAT, zd.ZWData.CommandClass_Instance)
        End If
        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append(Globals.RM.GS("set_switch"))
        st.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#FF0000") & RM.GS("note2") & "</font>")
        st.Append(RM.GS("last_state"))

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        st.Append(FormButton("set_power_on_level_3C", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        ocb = New jqDropList("power_on_level_3C", PageName, False)
        If res = True Then
            DidConfig = True
            ' CITB is applied only after a successful read, before the value is compared against
            ' the dropdown items.
            current_parm_val = CITB(current_parm_val)
        End If
        ' The "Unknown" item (value -1) is always passed as selected, in addition to whichever
        ' item matches the value read.
        ocb.AddItem("Unknown", "-1", True)
        ocb.AddItem("Off", "0", CBool(IIf(current_parm_val = 0, True, False)))
        ocb.AddItem("On", "99", CBool(IIf(current_parm_val = 99, True, False)))
        ' Every value from 100 to 127 maps to this single entry, which posts 127. For example, 110
        ' marks "Last State", 99 marks "On" and 50 marks "Dim 50%".
        ocb.AddItem("Last State", "127", CBool(IIf((current_parm_val >= 100 And current_parm_val <= 127), True, False)))
        For m As Integer = 1 To 98
            ocb.AddItem("Dim " & m.ToString & "%", m.ToString, CBool(IIf(current_parm_val = m, True, False)))
        Next m

        st.Append("Device Activation State:")
        st.Append(ocb.Build)
        ' The green note is appended only for 0 (Off), including when that 0 came from the caller
        ' because no read took place.
        If (current_parm_val = 0) Then st.Append("<br>" & vbCrLf & Web_UI_Util.HTML_StartFont("#008000") & Globals.RM.GS("hawking_last"))

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        ' When both conditions hold, the post_error message takes priority over the no-response
        ' message.
        If res = False Or post_error = True Then
            DidConfig = False
            st.Append(Web_UI_Util.HTML_StartRow())
            st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
            If post_error = True Then
                st.Append("<font color=""#FF0000"">" & RM.GS("command_failed") & "</font>")

            Else
                st.Append("<font color=""#FF0000"">" & RM.GS("no_response2") & "</font>")
            End If
            st.Append("</td>")
            st.Append("</tr>" & vbCrLf)
        End If
        ' Xor 1 flips the lowest bit of iTR, so 0 becomes 1 and 1 becomes 0 on each call.
        iTR = CByte(iTR Xor 1)
    End Sub


    ''' <summary>
    ''' Renders the off-delay row (parameter 1, 1 to 255 minutes). Unlike the Hawking method, this
    ''' method has no DidConfig argument and no error row, and it never reads post_error.
    ''' </summary>
    Private Sub ModDevice_ZWave_Linear(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, _
        ByVal PageName As String, Optional ByVal Rube As Boolean = False)
        Dim y As Integer
        Dim res As Boolean
        Dim WAT As Byte
        Dim ocb As jqDropList = Nothing

        If Not (zd.ZWRoot.Manufacturer_Prod_Type = &H2002 And zd.ZWRoot.Manufacturer_Prod_ID = 515) Then Exit Sub

        '
        ' Off Delay
        '
        If Rube Then
            res = False
        Else
            res = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, WAT, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("The sensor will send an OFF command back to the system when it no longer senses motion. This delay time is set here. Use a value of 1 to 255 minutes.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        st.Append(FormButton("set_off_delay_linear_wapirz", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        ocb = New jqDropList("off_delay", PageName, False)
        ' The items are matched against current_parm_val before CITB runs below, so the mark
        ' reflects the value as returned by the read. A value of 0 or above 255 matches no item.
        For y = 1 To 255
            ocb.AddItem(y.ToString, y.ToString, CBool(IIf(current_parm_val = y, True, False)))
        Next y
        ' The label and dropdown are emitted only after a successful read. On failure, or with
        ' Rube set, the cell holds just the Set button.
        If res = True Then
            current_parm_val = CITB(current_parm_val)
            st.Append("Off Delay in minutes:")
            st.Append(ocb.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Renders three sections, for parameters 1, 3 and 4, in that order. Each read replaces
    ''' current_parm_val, so on return the caller sees the value left by the last section. Unlike
    ''' the other two methods, this one does not check the product type itself.
    ''' </summary>
    Private Sub ModDevice_ZWave_HSM200(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, _
        ByVal PageName As String, Optional ByVal Rube As Boolean = False)
        Dim y As Integer
        Dim res As Boolean
        Dim WAT As Byte
        Dim ocb As jqDropList = Nothing

        ' Off Delay
        '
        If Rube Then
            res = False
        Else
            res = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 1, current_parm_val, WAT, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("The sensor will send an OFF command back to the system when it no longer senses motion. This delay time is set here. Use a value of 1 to 127 minutes. If the delay is set to 0, the sensor will always send an ON command to the system when it detects motion, but not more frequently than once a minute.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        st.Append(FormButton("set_off_delay_hsm200", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        ocb = New jqDropList("off_delay", PageName, False)
        ' The range starts at 0, not 1 as in the Linear method, because 0 is a listed choice for
        ' this device (described in the text above).
        For y = 0 To 127
            ocb.AddItem(y.ToString, y.ToString, CBool(IIf(current_parm_val = y, True, False)))
        Next y
        If res = True Then
            current_parm_val = CITB(current_parm_val)
            st.Append("Off Delay in minutes:")
            st.Append(ocb.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        '
        ' Light Level Report Interval
        '
        If Rube Then
            res = False
        Else
            ' Parameter 3 is the light-level report interval. The same ByRef variable is reused,
            ' so parameter 1's value is lost here.
            res = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 3, current_parm_val, WAT, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("The sensor will send its light level on the interval specified here. A value 0 disables automatic reporting.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        st.Append(FormButton("set_light_interval_hsm200", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        ' A new list replaces ocb for each section. Only the form names differ between sections:
        ' off_delay, light_interval and temp_interval.
        ocb = New jqDropList("light_interval", PageName, False)
        For y = 0 To 127
            ocb.AddItem(y.ToString, y.ToString, CBool(IIf(current_parm_val = y, True, False)))
        Next y
        If res = True Then
            current_parm_val = CITB(current_parm_val)
            st.Append("Light Level Report Interval minutes:")
            st.Append(ocb.Build)
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        '
        ' Temperature Report Interval
        '
        If Rube Then
            res = False
        Else
            ' Parameter 4 is the temperature report interval. It follows the same 0 to 127 range
            ' and the same rule of showing the dropdown only on a successful read.
            res = zd.API(Nothing).App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, 4, current_parm_val, WAT, zd.ZWData.CommandClass_Instance)
        End If

        st.Append(Web_UI_Util.HTML_StartRow())
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 8))
        st.Append("The sensor will send its temperature on the interval specified here. A value 0 disables automatic reporting.")
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(Web_UI_Util.HTML_StartCell("tablecell"))
        st.Append(FormButton("set_temp_interval_hsm200", RM.GS("Set1"), PageName, True))
        st.Append("</td>")
        st.Append(Web_UI_Util.HTML_StartCell("tablecell", 3))
        ocb = New jqDropList("temp_interval", PageName, False)
        For y = 0 To 127
            ocb.AddItem(y.ToString, y.ToString, CBool(IIf(current_parm_val = y, True, False)))
        Next y
        If res = True Then
            current_parm_val = CITB(current_parm_val)
            st.Append("Temperature Report Interval minutes:")
            st.Append(ocb.Build)
        End If

        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

    End Sub
#End Region

End Class
End Namespace
