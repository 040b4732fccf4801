' Builds HTML table rows for a Z-Wave device's settings page, but only when the device's product
' type and product ID match the listed values. Each row holds a Set button and a control prefilled
' from a configuration parameter read with CONFIGURATION_CONFIGURATION_GET for the node and
' command class instance. When Rube is True, or a read fails, the row and its Set button still
' appear but the control is left out. All output is appended to the caller's StringBuilder, and
' current_parm_val is left holding the last value read.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports System.Web
Imports HSPI_ZWave

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits PageBuilderAndMenu.clsPageBuilder

    Private Sub ModDevice_ZWave_Dragon(ByRef zd As clsZWaveDevice, ByRef zNet As clsZWNetwork_V3dot0, ByRef st As StringBuilder, ByRef current_parm_val As Integer, ByRef post_error As Boolean, ByVal PageName As String, Optional ByVal Rube As Boolean = False)
      ' success is set before every test of it, either to False under Rube or to the result of a
      ' read.
      Dim success As Boolean
      Dim dl As clsJQuery.jqDropList = Nothing
      ' pSZ receives the parameter size from each read; the code never looks at it afterwards.
      Dim pSZ As Byte

      ' Which rows appear depends on the product ID: &H3034 gets switch reverse, &H3033 gets
      ' switch reverse and LED mode, &H3031 gets LED mode only, and &H3032 gets LED mode here plus
      ' the ramp rows further down.
      If (zd.ZWRoot.Manufacturer_Prod_Type = &H4447 Or zd.ZWRoot.Manufacturer_Prod_Type = &H4744) And (zd.ZWRoot.Manufacturer_Prod_ID = &H3034 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3033 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3031 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3032) Then
        If zd.ZWRoot.Manufacturer_Prod_ID = &H3034 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3033 Then

          'Switch Reverse
          If Rube = True Then
            success = False
          Else
            ' Parameter 4 is read into current_parm_val; if the read returns False, the cell holds
            ' no drop list.
            success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 4, current_parm_val, pSZ, zd.ZWData.CommandClass_Instance)
          End If
          st.Append(HTML_StartRow())
          st.Append(HTML_StartCell("tablecell", 1)) : st.Append(FormButton("set_switch_reverse", "Set", PageName, True)) : st.Append("</td>")
          st.Append(HTML_StartCell("tablecell", 3))
          If success = True Then
            ' The value passes through CITB before matching. Only 0 and 1 mark an item as
            ' selected, so any other value builds the list with no item marked.
            current_parm_val = CITB(current_parm_val)
            dl = New clsJQuery.jqDropList("switch_reverse", PageName, False)
            dl.AddItem("Top paddle turns load On", "0", IIf(current_parm_val = &H0, True, False))
            dl.AddItem("Bottom paddle turns load On", "1", IIf(current_parm_val = &H1, True, False))
            st.Append("Switch Reverse:" & dl.Build)
          End If
          st.Append("</td>")
          st.Append("</tr>" & vbCrLf)

        End If

        'LED Mode
        If zd.ZWRoot.Manufacturer_Prod_ID = &H3033 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3031 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3032 Then
          If Rube = True Then
            success = False
          Else
            ' Parameter 3 backs the LED mode list, whose options carry the values 0, 1 and 2.
            success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 3, current_parm_val, pSZ, zd.ZWData.CommandClass_Instance)
          End If
          st.Append(HTML_StartRow())
          st.Append(HTML_StartCell("tablecell", 1)) : st.Append(FormButton("set_led", "Set", PageName, True)) : st.Append("</td>")
          st.Append(HTML_StartCell("tablecell", 3))
          If success = True Then
            current_parm_val = CITB(current_parm_val)
            dl = New clsJQuery.jqDropList("led_always_on", PageName, False)
            dl.AddItem("Off if controlled device is On", "0", IIf(current_parm_val = &H0, True, False))
            dl.AddItem("On if controlled device is On", "1", IIf(current_parm_val = &H1, True, False))
            dl.AddItem("Always Off", "2", IIf(current_parm_val = &H2, True, False))
            st.Append("LED Mode:" & dl.Build)
          End If
          st.Append("</td>")
          st.Append("</tr>" & vbCrLf)

        End If

      End If
      ' This second check runs separately from the first block, so a device with ID &H3034 gets
      ' both its switch reverse row and these ramp rows.
      If (zd.ZWRoot.Manufacturer_Prod_Type = &H4447 Or zd.ZWRoot.Manufacturer_Prod_Type = &H4744) And (zd.ZWRoot.Manufacturer_Prod_ID = &H3034 Or zd.ZWRoot.Manufacturer_Prod_ID = &H3032) Then
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1)) : st.Append(FormButton("set_dimrate_local", "Set", PageName, True)) : st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If Rube = True Then
          success = False
        Else
          ' Parameters 9 and 10 share one cell, separated by a line break; each read is checked on
          ' its own, so one text box can appear without the other.
          success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 9, current_parm_val, pSZ, zd.ZWData.CommandClass_Instance)
        End If
        If success = True Then
          current_parm_val = CITB(current_parm_val)
          st.Append(FormTextBox("Ramp Rate for Local Control<br><br>Step (1-99):", "local_step", current_parm_val, 3, PageName, False))
        End If
        st.Append("<br>" & vbCrLf)
        If Rube = True Then
          success = False
        Else
          success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 10, current_parm_val, pSZ, zd.ZWData.CommandClass_Instance)
        End If
        If success = True Then
          current_parm_val = CITB(current_parm_val)
          st.Append(FormTextBox("Timer (1-255)(1=10 milliseconds):", "local_timer", current_parm_val, 3, PageName, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)

        st.Append(HTML_StartRow())
        ' This notice cell spans five columns, while the rows around it use one column for the
        ' button and three for the control.
        st.Append(HTML_StartCell("tablecell", 5)) : st.Append("The following setting requires firmware version 5.14 or later") : st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        st.Append(HTML_StartRow())
        st.Append(HTML_StartCell("tablecell", 1)) : st.Append(FormButton("set_dimrate_remote", "Set", PageName, True)) : st.Append("</td>")
        st.Append(HTML_StartCell("tablecell", 3))
        If Rube = True Then
          success = False
        Else
          ' Parameters 7 and 8 fill the remote ramp fields, whose control names carry _7 and _8 so
          ' they differ from the local pair.
          success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 7, current_parm_val, pSZ, zd.ZWData.CommandClass_Instance)
        End If
        If success = True Then
          current_parm_val = CITB(current_parm_val)
          st.Append(FormTextBox("Ramp Rate for Remote Control<br><br>Step (1-99):", "local_step_7", current_parm_val, 3, PageName, False))
        End If
        st.Append("<br>" & vbCrLf)
        If Rube = True Then
          success = False
        Else
          success = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.ZWRoot.NodeID, 8, current_parm_val, pSZ, zd.ZWData.CommandClass_Instance)
        End If
        If success = True Then
          current_parm_val = CITB(current_parm_val)
          st.Append(FormTextBox("Timer (1-255)(1=10 milliseconds):", "local_timer_8", current_parm_val, 3, PageName, False))
        End If
        st.Append("</td>")
        st.Append("</tr>" & vbCrLf)
        ' iTR's low bit is flipped once here, and only when the ramp block has run.
        iTR = iTR Xor 1
      End If
    End Sub

  End Class
End Namespace
