' Top-level Graph error envelope, whose "error" object is read into ErrorDetail.
Imports System
Imports Newtonsoft.Json

Namespace Models.Errors
Public Class GraphApiErrorResponse
    <JsonProperty("error")>
    Public Property ErrorDetail As GraphApiError

    Public Overrides Function ToString() As String
        ' Covers bodies that lack an "error" object.
        If ErrorDetail Is Nothing Then Return "Unknown error"
        Return ErrorDetail.ToString
    End Function
End Class
End Namespace
