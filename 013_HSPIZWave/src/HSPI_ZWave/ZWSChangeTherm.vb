' Serializable set of thermostat values for one device reference.
Namespace HSPI_ZWave
<Serializable> Friend Class ZWSChangeTherm
	Public dvRef As Integer
	Public Mode As Integer
	Public FanMode As Integer
	Public SetPoint As Double
	Public Scale As Boolean
End Class
End Namespace
