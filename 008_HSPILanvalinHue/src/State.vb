' Serializable holder for a light or group state, where nullable fields and Nothing strings keep
' an absent value distinct from false or zero.
Imports Scheduler

<Serializable()>
Friend Class State
	Public [on] As Boolean?
	Public bri As Integer?
	Public hue As Integer?
	Public sat As Integer?
	Public xy As List(Of Double)
	Public ct As Integer?
	Public alert As String = Nothing
	Public effect As String = Nothing
	Public all_on As Boolean?
	Public any_on As Boolean?
	Public colormode As String = Nothing
	Public reachable As Boolean? = Nothing
	Public x As Double? = Nothing
	Public y As Double? = Nothing
End Class
