Namespace Models
    ''' <summary>
    ''' An n8n connection: its name, base URL and the optional authentication header (the value
    ''' stored encrypted).
    ''' </summary>
    Public Class N8nConnection
        Public Property Name As String
        Public Property Url As String
        Public Property HeaderName As String
        Public Property HeaderValue As String
    End Class
End Namespace
