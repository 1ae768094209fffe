' Maps a calendar's id and name from JSON; ToString shows the name.
Imports Newtonsoft.Json

Namespace Models.Calendar
Public Class Calendar
    <JsonProperty("id")>
    Public Property Id As String
    <JsonProperty("name")>
    Public Property Name As String

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
End Namespace
