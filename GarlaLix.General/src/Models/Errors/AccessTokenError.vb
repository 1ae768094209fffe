' Error body of a token request. "error" is mapped explicitly, while error_description has no
' attribute and binds through its property name.
Imports System
Imports Newtonsoft.Json

Namespace Models.Errors
Public Class AccessTokenError
    <JsonProperty("error")>
    Public Property [Error] As String
    Public Property error_description As String

    ''' <summary>
    ''' Formats as "error - description", for example "a - b".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{[Error]} - {error_description}"
	End Function

End Class
End Namespace
