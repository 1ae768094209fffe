' Wraps a sequence of GetSignRequestDocumentsResponseData items under one data property.
Namespace Models
Friend Class GetSignRequestDocumentsResponse
    Public Property data As IEnumerable(Of GetSignRequestDocumentsResponseData)
End Class
End Namespace
