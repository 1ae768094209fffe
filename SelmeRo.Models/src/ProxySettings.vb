''' <summary>
''' The proxy that the client's requests go through: the current user's credentials, or a user
''' name and password.
''' </summary>
Public Class ProxySettings
    Public Property Address As String
    Public Property CurrentUser As Boolean
    Public Property UserName As String
    Public Property Password As String
End Class
