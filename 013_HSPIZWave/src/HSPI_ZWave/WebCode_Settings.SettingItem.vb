' Builds the HTML table rows for one Z-Wave configuration parameter on a settings page. It reads
' the parameter's current value from the node and emits a description row. Unless the item is a
' header, it then adds a second row with a Set button and an input control preselected with that
' value, and the button and the control share one id.
Imports HomeSeerAPI
Imports Scheduler
Imports System.Text
Imports System.Web
Imports HSPI_ZWave
Imports System.Collections.Generic

Namespace HSPI_ZWave
Partial Public Class WebCode_Settings
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


    Friend Function zwave_setting_item(ByRef zws As ZwaveSettingsDevice, ByRef zwi As ZwaveSettingItem, ByRef zd As clsZWaveDevice, ByVal PageName As String, ByRef RetOK As Boolean) As String
        Dim stb As New StringBuilder

        Dim value As Integer
        Dim size As Byte
        ' The read result goes back to the caller through RetOK, and the HTML below is built
        ' whether or not the read succeeded.
        RetOK = zd.API.App.CONFIGURATION_CONFIGURATION_GET(zd.Node_ID, CType(zwi.parameter_number, Byte), value, size, zd.ZWData.CommandClass_Instance)
        Console.WriteLine("Read parameter " & zwi.parameter_number.ToString() & " Value: " & value.ToString())

        stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet))
        stb.Append(HTML_StartCell("tablecell", 8, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
        stb.Append(zwi.description)
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        ' Header items stop after the description row, so they get no id, button or control.
        If zwi.control_type = control_type_value.header Then Return stb.ToString

        ' For example, parameter 3, manufacturer 134, first product id 100, first product type 2
        ' and 1 byte give "SETTING3-134-100-2-1-3".
        Dim id As String = "SETTING" & zwi.parameter_number.ToString & "-" & zws.manufacturer_id.ToString & "-" _
                & zws.product_id(0).ToString & "-" & zws.product_type(0).ToString & "-" _
                & zwi.number_of_bytes.ToString & "-" & zwi.parameter_number.ToString

        stb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet))
        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))
        stb.Append(FormButton("SET_" & id, "Set", PageName, True))
        stb.Append("</td>")

        stb.Append(HTML_StartCell("tablecell", 3, HTML_Align.NotSet, False, 0, "", HTML_VertAlign.NotSet, 0))

        Select Case zwi.control_type
            Case control_type_value.droplist
                Dim ddl As New clsJQuery.jqDropList(id, PageName, False)
                Select Case zwi.droplist_range_type
                    Case droplist_range_options.options
                        If Not zwi.options Is Nothing Then
                            For Each kvp As KeyValuePair(Of Integer, String) In zwi.options
                                ' An option is marked selected when its key equals the value read
                                ' from the node.
                                ddl.AddItem(kvp.Value, kvp.Key, value = kvp.Key)
                            Next
                        End If
                    Case droplist_range_options.range
                        ' The range is inclusive at both ends, and if range_start exceeds
                        ' range_end the list stays empty.
                        For i As Integer = zwi.range_start To zwi.range_end
                            ddl.AddItem(i.ToString, i.ToString, value = i)
                        Next
                End Select
                stb.Append(zwi.control_label & ": " & ddl.Build)
            Case control_type_value.checkbox
            Case control_type_value.textbox
                ' CShort throws OverflowException if textbox_size does not fit a Short.
                stb.Append(FormTextBox(zwi.control_label & ": ", id, value.ToString, CShort(zwi.textbox_size), PageName, False))
        End Select

        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        Return stb.ToString

    End Function


End Class

End Namespace
