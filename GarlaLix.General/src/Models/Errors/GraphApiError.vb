' Graph error detail from JSON with code, message and an optional inner error.
Imports System
Imports Newtonsoft.Json

Namespace Models.Errors
Public Class GraphApiError
    <JsonProperty("code")>
    Public Property Code As String
    <JsonProperty("message")>
    Public Property Message As String
    <JsonProperty("innerError")>
    Public Property InnerError As GraphApiInnerError

    ''' <summary>
    ''' For code "c", message "m" and inner date "d" this gives "c - m (d)". Without an inner error
    ''' the date part is dropped.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String = $"{Code} - {Message}"
        If InnerError IsNot Nothing Then
            result &= $" ({InnerError.Date})"
        End If
        Return result
    End Function

End Class
End Namespace
