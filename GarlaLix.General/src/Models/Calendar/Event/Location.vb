' Event location from JSON: display name, location type and a unique id with its type, all as
' strings. ToString returns DisplayName, which is Nothing if JSON omitted it.
Imports System
Imports Newtonsoft.Json

Namespace Models.Calendar.Event
Public Class Location
	<JsonProperty("displayName")>
    Public Property DisplayName As String
	<JsonProperty("locationType")>
    Public Property LocationType As String
	<JsonProperty("uniqueId")>
    Public Property UniqueId As String
	<JsonProperty("uniqueIdType")>
    Public Property UniqueIdType As String

    Public Overrides Function ToString() As String
        Return DisplayName
	End Function

End Class
End Namespace
