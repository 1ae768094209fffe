' Event time as a raw date string plus a time-zone name, both read from JSON. AsDateTime is
' excluded from serialization and parses the string with Convert.ToDateTime, so it follows the
' current culture and ignores TimeZone. A blank string gives 1899-12-30, and an unparseable string
' makes the conversion throw.
Imports GarlaLix.General.Models.Calendar.Event
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class DateTimeTimeZone
    <JsonProperty("dateTime")>
    Public Property DateTime As String
	<JsonProperty("timeZone")>
    Public Property TimeZone As String

    <JsonIgnore()>
    Public ReadOnly Property AsDateTime As System.DateTime
        Get
            If String.IsNullOrWhiteSpace(Me.DateTime) Then
                Return New System.DateTime(1899, 12, 30)
            Else
                Return Convert.ToDateTime(Me.DateTime)
            End If
        End Get
	End Property

    Public Overrides Function ToString() As String
        Return DateTime
    End Function

End Class
End Namespace
