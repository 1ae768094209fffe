' Wraps a sequence of AttachmentResponse items under one data property.
Namespace Models
Friend Class GetSignAttachmentResponse
    Public Property data As IEnumerable(Of AttachmentResponse)
End Class
End Namespace
