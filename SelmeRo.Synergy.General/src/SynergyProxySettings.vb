''' <summary>
''' The proxy as stored in the host settings; the password is decrypted.
''' </summary>
Public Class SynergyProxySettings
    Public Property UseProxy As Boolean
    Public Property UseCurrentUser As Boolean
    Public Property Address As String
    Public Property UserName As String
    Public Property Password As String
End Class
