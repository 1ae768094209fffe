' Holds one field's type, signer number and optional placement on a page: position, size and
' document index.
Namespace Models
Friend Class FieldResponse
    Public Property type As String

    Public Property signer As Integer

    Public Property page As Integer?
    Public Property x As Double?
    Public Property y As Double?
    Public Property width As Double?
    Public Property height As Double?
    Public Property document As Integer?

End Class
End Namespace
