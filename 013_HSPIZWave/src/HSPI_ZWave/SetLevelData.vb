' Serializable bundle of a command class type, a device, raw frame bytes and an instance, with the
' instance starting at -1.
Imports Zensys.ZWave.CommandClasses

Namespace HSPI_ZWave
<Serializable> Friend Class SetLevelData
	Public ccType As Zensys.ZWave.CommandClasses.Types
	Public zd As clsZWaveDevice
	Public Frame() As Byte
	Public Instance As Integer = -1
End Class
End Namespace
