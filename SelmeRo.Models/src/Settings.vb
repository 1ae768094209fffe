Public Class Settings
    ''' <summary>
    ''' The base address, ending with a slash; setting Environment does not change it here. A
    ''' caller may point it elsewhere.
    ''' </summary>
    Public Property URL As String = "https://api.stiply.nl/"

    Public Property ClientID As Integer
    Public Property ClientSecret As String

    ''' <summary>
    ''' These names follow the OAuth 2.0 token response, where expires_in counts seconds.
    ''' </summary>
    Public Property token_type As String
    Public Property expires_in As Integer
    Public Property access_token As String
    Public Property created_date As DateTime

    Public Enum Environments
        Sandbox
        Production
    End Enum
    Public Property Environment As Environments
End Class
