' Attendee entry of a calendar event as JSON, holding its type, response status and email address;
' ToString reduces it to the bare address and returns an empty string when no address object was
' received.
Imports GarlaLix.General.Models.Calendar.Event
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class Attendee
	<JsonProperty("type")>
    Public Property Type As String
	<JsonProperty("status")>
    Public Property Status As ResponseStatus
	<JsonProperty("emailAddress")>
    Public Property EmailAddress As EmailAddress

    Public Overrides Function ToString() As String
		If Me.EmailAddress Is Nothing Then Return ""

        Return Me.EmailAddress.Address
	End Function

End Class
End Namespace
