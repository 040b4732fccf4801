Namespace Classes
''' <summary>
''' One command waiting in CommThread's queue.
''' </summary>
Public Class TransmitQitem
    Public HouseCode As String
    Public DeviceCode As String
    Public Command As Integer
    Public Value As Integer
    Public data1 As Integer
    Public data2 As Integer
End Class
End Namespace
