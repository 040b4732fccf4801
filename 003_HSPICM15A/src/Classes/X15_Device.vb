Namespace Classes
''' <summary>
''' The X10 address, module type and last level of one device, kept in its extra data as "X15Device".
''' </summary>
<Serializable()>
Public Class X15_Device
    Public Housecode As String = ""
    Public DeviceCode As String = ""
    Public DeviceType As eDeviceType
    Public Value As Double
End Class
End Namespace
