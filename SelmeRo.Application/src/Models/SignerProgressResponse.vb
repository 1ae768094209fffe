' Records one signer progress entry: the action, its value, ip, location, system and creation
' time, all as strings.
Namespace Models
Friend Class SignerProgressResponse
    Public Property action As String
    Public Property ip As String
    Public Property location As String
    Public Property system As String
    Public Property value As String
    Public Property created_at As String
End Class
End Namespace
