' Three nested holders form a string-keyed map of maps, whose leaf entries each store pin bytes
' and a user label.
Namespace HSPI_ZWave
Public Class LockPinEntry
    Public pin_code() As Byte
    Public pin_user As String = "unknown"
End Class
Public Class LockPinCodes
    Public pin_values As New Dictionary(Of String, LockPinEntry)
End Class

Public Class LockPinCodesList
    Public pin_nodes As New Dictionary(Of String, LockPinCodes)
End Class


End Namespace
