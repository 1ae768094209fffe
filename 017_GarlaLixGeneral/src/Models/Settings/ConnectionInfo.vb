Namespace Models.Settings
    Public Class ConnectionInfo

        Public Property ClientId As String
        Public Property ClientSecret As String
        Public Property TenantId As String
        Public Property ApiVersion As Integer = 1

        Public ReadOnly Property ApiUrl As String
            Get
                Dim value As String = "https://graph.microsoft.com/v{0}.0"

                Return String.Format(value, ApiVersion)
            End Get
        End Property
    End Class

End Namespace
