' Describes one sign request: its identifiers, title, signing type and sequence, status, messages,
' timestamps and the nested user record.
Namespace Models
Friend Class GetSignRequestsResponseData
    Public Property id As Integer
    Public Property key As String
    Public Property external_key As String
    Public Property title As String
    Public Property signing_type As String
    Public Property signing_sequence_type As String
    Public Property status As String
    ''' <summary>
    ''' Timestamps are plain strings, so this class does no date parsing or time zone handling.
    ''' </summary>
    Public Property sent_at As String
    Public Property expires_at As String
    Public Property canceled_at As String
    Public Property rejected_at As String
    Public Property all_signed_at As String
    Public Property call_back_url As String
    Public Property reject_reason As String
    Public Property message As String
    Public Property comment As String
    Public Property created_at As String
    Public Property updated_at As String

    Public Property user As NestedUserResponse

End Class
End Namespace
