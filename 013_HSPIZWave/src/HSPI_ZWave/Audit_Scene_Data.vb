' Serializable pair of a scene number and its description, which defaults to empty.
Namespace HSPI_ZWave
<Serializable> Friend Class Audit_Scene_Data
	Public SceneID As Integer
	Public Description As String = ""
End Class
End Namespace
