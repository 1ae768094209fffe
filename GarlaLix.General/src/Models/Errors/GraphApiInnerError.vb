' Inner Graph error from JSON: date, request id and client request id, using the hyphenated keys.
Imports System
Imports Newtonsoft.Json

Namespace Models.Errors
Public Class GraphApiInnerError
    <JsonProperty("date")>
    Public Property [Date] As String
    <JsonProperty("request-id")>
    Public Property RequestId As String
    <JsonProperty("client-request-id")>
    Public Property ClientRequestId As String
End Class
End Namespace
