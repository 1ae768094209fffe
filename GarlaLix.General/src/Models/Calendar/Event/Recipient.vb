' Message recipient wrapping one email address. ToString gives an empty string when the wrapper is
' missing, otherwise the address itself.
Imports GarlaLix.General.Models.Calendar.Event
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class Recipient
	<JsonProperty("emailAddress")>
    Public Property EmailAddress As EmailAddress

    Public Overrides Function ToString() As String
		If Me.EmailAddress Is Nothing Then Return ""
        
		Return Me.EmailAddress.Address
    End Function
End Class
End Namespace
