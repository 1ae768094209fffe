Namespace Models.Settings
    Public Class ConnectionInfo

        Public Property ClientId As String
        Public Property ClientSecret As String
        Public Property TenantId As String
        ''' <summary>
        ''' Serialized with the credentials, whereas GraphUrl is excluded from XML, so it keeps its
        ''' default until set in code.
        ''' </summary>
        Public Property ApiVersion As Integer = 1
        ''' <summary>
        ''' Graph's address; the host setting GarlaLixGraphUrl points it elsewhere (see O365Context).
        ''' </summary>
        <Xml.Serialization.XmlIgnore>
        Public Property GraphUrl As String = "https://graph.microsoft.com"

        Public ReadOnly Property ApiUrl As String
            Get
                Dim value As String = GraphUrl & "/v{0}.0"

                Return String.Format(value, ApiVersion)
            End Get
        End Property
    End Class

End Namespace
