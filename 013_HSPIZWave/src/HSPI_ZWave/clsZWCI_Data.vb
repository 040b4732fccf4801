' Serializable link from a parent device to an array of child devices.
Imports Zensys.ZWave.CommandClasses
Imports HomeSeerAPI
Namespace HSPI_ZWave
<Serializable> Friend Class clsZWCI_Data
	Public dvParent As clsZWaveDevice = Nothing
	Public Kids() As clsZWaveDevice = Nothing
End Class
End Namespace
