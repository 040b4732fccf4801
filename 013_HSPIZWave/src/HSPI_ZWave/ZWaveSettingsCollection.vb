' Plain data classes describing per-device configuration settings. The root holds a list of
' devices. Each device holds its matching identifiers, default names and a list of setting items.
' Each item gives a control type, a parameter number, a byte size, and option or range data.
Imports Scheduler
Imports Newtonsoft.Json
Imports System.Windows.Forms

Namespace HSPI_ZWave
Public Class ZwaveSettings
    Public ZwaveSettingsDevices As IList(Of ZwaveSettingsDevice)

    Public Sub New()
        ZwaveSettingsDevices = New List(Of ZwaveSettingsDevice)
    End Sub

End Class

Public Class ZwaveSettingsDevice
    Public Title As String = ""
    Public manufacturer_id As Integer
    ''' <summary>
    ''' product_id and product_type are lists, so one device entry can match several values of each.
    ''' </summary>
    Public product_id As New List(Of Integer)
    Public product_type As New List(Of Integer)
    Public default_device_name_for_ui As String = ""
    Public default_child_names As New List(Of KeyValuePair(Of Int32, String))

    Public ZwaveSettingItems As IList(Of ZwaveSettingItem)

    Public Sub New()
        ZwaveSettingItems = New List(Of ZwaveSettingItem)
    End Sub
End Class
Public Class ZwaveSettingItem
    Public description As String
    Public control_type As control_type_value
    Public control_label As String = ""
    Public textbox_size As Integer = 6
    Public parameter_number As Integer
    Public number_of_bytes As Integer = 1
    Public droplist_range_type As droplist_range_options
    Public options As New List(Of KeyValuePair(Of Int32, String))
    Public range_start As Integer
    Public range_end As Integer

    Public version_range As String = ""

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets only these five fields. The options, ranges, droplist_range_type, textbox_size and
    ''' version_range keep their defaults.
    ''' </summary>
    Public Sub New(_description As String, _control_type As control_type_value, _control_label As String, _parameter_number As Integer, _number_of_bytes As Integer)
        description = _description
        control_type = _control_type
        control_label = _control_label
        parameter_number = _parameter_number
        number_of_bytes = _number_of_bytes
    End Sub
End Class

End Namespace
