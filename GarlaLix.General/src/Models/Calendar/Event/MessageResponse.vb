' One page of an event list. "value" holds the events, and "@odata.nextLink" and
' "@odata.deltaLink" carry the paging and delta links. The error fields and RequestID are
' JsonIgnore, so they are never read from the response and must be filled by the code that made
' the request.
Imports System
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class MessageResponse
    <JsonProperty("value")>
    Public Property Value As List(Of [Event])
	<JsonIgnore()>
	Public Property ErrorOccured As Boolean = False
	<JsonIgnore()>
    Public Property ErrorCode As String
    <JsonIgnore()>
    Public Property ErrorMessage As String
    <JsonIgnore()>
    Public Property RequestID As String
    <JsonProperty("@odata.nextLink")>
    Public Property NextLink As String
    <JsonProperty("@odata.deltaLink")>
    Public Property DeltaLink As String
End Class
End Namespace
