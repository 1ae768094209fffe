' Event body as JSON: content type and content, both kept as plain strings.
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class ItemBody
    <JsonProperty("contentType")>
    Public Property ContentType As String
    <JsonProperty("content")>
    Public Property Content As String

End Class
End Namespace
