' Attendee reply from JSON: the response value and its time, both kept as strings.
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class ResponseStatus
	<JsonProperty("response")>
    Public Property Response As String
	<JsonProperty("time")>
    Public Property Time As String

End Class
End Namespace
