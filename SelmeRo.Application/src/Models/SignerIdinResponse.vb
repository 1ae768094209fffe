' Holds a signer's personal details: name, birth date, gender, address, telephone, email and bin.
Namespace Models
Friend Class SignerIdinResponse
    Public Property name As String
    ''' <summary>
    ''' Nullable, so a missing birth date stays Nothing rather than Date.MinValue.
    ''' </summary>
    Public Property date_of_birth As Date?
    Public Property gender As String
    Public Property address As String
    Public Property telephone_number As String
    Public Property email_address As String
    Public Property bin As String
End Class
End Namespace
