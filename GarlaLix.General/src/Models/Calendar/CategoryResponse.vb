' Newtonsoft.Json wrapper whose "value" array deserializes into a list of Outlook categories.
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace Models.Calendar
Public Class CategoryResponse
    <JsonProperty("value")>
    Public Property Value As List(Of OutlookCategory)
End Class
End Namespace
