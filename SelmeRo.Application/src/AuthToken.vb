''' <summary>
''' Carries an access token, its type, an integer expires_in value and its creation date.
''' </summary>
Friend Class AuthToken
    Public Property token_type As String
    Public Property expires_in As Integer
    Public Property access_token As String
    Public Property created_date As Date
End Class
