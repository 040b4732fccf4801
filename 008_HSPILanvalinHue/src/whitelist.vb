' Holds one whitelist entry for Json.NET, whose two date fields map to JSON keys containing
' spaces.
Imports Newtonsoft.Json
<Serializable> Class whitelist
    <JsonProperty("last use date")>
    Public last_use_date As String
    <JsonProperty("create date")>
    Public create_date As String
    Public name As String
    Public Sub New()
        last_use_date = Nothing
        create_date = Nothing
        name = Nothing
    End Sub
End Class
