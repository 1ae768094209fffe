' Outlook category from JSON with id, display name and color. ToString shows the display name, so
' a list of these displays readably.
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar
Public Class OutlookCategory
    <JsonProperty("id")>
    Public Property Id As String
    <JsonProperty("displayName")>
    Public Property DisplayName As String
    <JsonProperty("color")>
    Public Property Color As String

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
End Namespace
