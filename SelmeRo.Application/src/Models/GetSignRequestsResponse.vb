' Wraps a sequence of GetSignRequestsResponseData records under one data property.
Namespace Models
Friend Class GetSignRequestsResponse
    Public Property data As IEnumerable(Of GetSignRequestsResponseData)

End Class
End Namespace
