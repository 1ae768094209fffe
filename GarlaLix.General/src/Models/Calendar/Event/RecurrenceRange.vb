' Span of a recurrence from JSON, with start and end dates kept as unparsed strings.
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class RecurrenceRange
	<JsonProperty("type")>
    Public Property Type As String
	<JsonProperty("startDate")>
    Public Property StartDate As String
	<JsonProperty("endDate")>
    Public Property EndDate As String
	<JsonProperty("recurrenceTimeZone")>
    Public Property RecurrenceTimeZone As String
	''' <summary>
	''' Nullable, so an absent or null count stays Nothing instead of becoming 0.
	''' </summary>
	<JsonProperty("numberOfOccurrences")>
    Public Property NumberOfOccurrences As Integer?

End Class
End Namespace
