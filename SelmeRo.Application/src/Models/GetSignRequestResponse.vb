' Wraps a single GetSignRequestsResponseData record, the same type the list response holds.
Namespace Models
Friend Class GetSignRequestResponse
    Public Property data As GetSignRequestsResponseData
End Class
End Namespace
