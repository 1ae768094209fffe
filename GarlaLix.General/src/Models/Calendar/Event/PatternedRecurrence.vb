' Event recurrence from JSON: its pattern and its date range, as separate objects.
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class PatternedRecurrence
	<JsonProperty("pattern")>
    Public Property Pattern As RecurrencePattern
	<JsonProperty("range")>
    Public Property Range As RecurrenceRange

End Class
End Namespace
