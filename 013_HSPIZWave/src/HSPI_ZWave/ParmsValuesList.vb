' Two nested string-keyed dictionaries: the outer one maps keys to inner maps of integer values.
Namespace HSPI_ZWave
Public Class ParmValuesList
    Public parm_values As New Dictionary(Of String, Integer)
End Class

Public Class ParmWritesList
    Public parm_nodes As New Dictionary(Of String, ParmValuesList)
End Class
End Namespace
