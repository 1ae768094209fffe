' Online meeting data from JSON, keeping only the join URL.
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class OnlineMeeting
    <JsonProperty("joinUrl")>
    Public Property JoinUrl As String
End Class
End Namespace
