' Display name and address of a mailbox, read from JSON; ToString yields only the address.
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class EmailAddress
	<JsonProperty("name")>
    Public Property Name As String
	<JsonProperty("address")>
    Public Property Address As String

    Public Overrides Function ToString() As String
        Return Address
    End Function

End Class
End Namespace
