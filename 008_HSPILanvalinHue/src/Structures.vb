' Holds sensor configuration and sensor readings as plain serializable classes with public fields.
' Nearly every value field is nullable, so a value the source does not supply stays Nothing rather
' than False or zero.
Imports System.Web.Script.Serialization
<Serializable()>
Class SensorConfig
    ''' <summary>
    ''' On and Long are Visual Basic keywords, so these fields are escaped with brackets to keep the
    ''' names on and long.
    ''' </summary>
    Public [on]? As Boolean = Nothing
    Public reachable? As Boolean = Nothing
    Public battery? As Integer = Nothing
    Public url As String = Nothing
    Public [long] As String = Nothing
    Public configured? As Boolean = Nothing
    Public lat As String = Nothing
    Public sunriseoffset? As Integer = Nothing
    Public sunsetoffset? As Integer = Nothing
    Public alert As String = Nothing
    Public tholddark? As Integer = Nothing
    Public tholdoffset? As Integer = Nothing
    Public usertest? As Boolean = Nothing
    Public pending As List(Of Object) = Nothing
    Public ledindication? As Boolean = Nothing
    Public sensitivity? As Integer = Nothing
    Public sensitivitymax? As Integer = Nothing
End Class

<Serializable()>
Class Sensorstate
    Public daylight? As Boolean
    Public buttonevent? As Integer
    Public status? As Integer
    Public flag? As Boolean
    Public humidity? As Integer
    Public temperature? As Integer
    Public presence? As Boolean
    Public open? As Boolean
    Public lastupdated As String = Nothing
    Public lightlevel? As Integer
    Public dark? As Boolean
    Public lux? As Integer
End Class
