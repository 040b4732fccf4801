''' <summary>
''' Serializable set of requested changes sent as a PUT body. BridgeCommander counts which of on,
''' bri, the colour fields and the increment fields are set to choose the pause after a light
''' command.
''' </summary>
<Serializable()>
Friend Class StateSet
	Public [on] As Boolean? = Nothing
	Public bri As Integer? = Nothing
	Public hue As Integer? = Nothing
	Public sat As Integer? = Nothing
	Public Property xy As List(Of Double)
	Public ct As Integer? = Nothing
	Public alert As String = Nothing
	Public effect As String = Nothing
	Public transitiontime As Integer? = Nothing
	Public colorloopspeed As Integer? = Nothing
	Public bri_inc As Integer? = Nothing
	Public sat_inc As Integer? = Nothing
	Public hue_inc As Integer? = Nothing
	Public ct_inc As Integer? = Nothing
	Public xy_inc As Double? = Nothing
	Public scene As String = Nothing

End Class
