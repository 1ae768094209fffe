' Plain settings holder for one mail folder configuration, with no logic of its own; callers fill
' and read every property directly.
Namespace Models.Settings

    Public Class MailSetting

#Region "Properties"

        Public Property RootFolder As String
        Public Property ID() As Integer
        Public Property Active() As Boolean
        Public Property Description() As String
        Public Property Folder As String
        ''' <summary>
        ''' Nothing means no document type is set; the matching description is stored separately and
        ''' is not derived from this ID.
        ''' </summary>
        Public Property DocumentType() As Integer?
        Public Property DocumentTypeDescription() As String
        Public Property RequestType() As Integer?
        Public Property RequestTypeDescription() As String
        Public Property KeepRepliesTogether() As Boolean
        Public Property TrackSentItems() As Boolean
        Public Property AllowDuplicateRequests() As Boolean
        Public Property AllowDuplicateDocuments() As Boolean
        Public Property UpdateDocumentInRequest() As Boolean
        Public Property MarkAsRead() As Boolean
        ''' <summary>
        ''' Kept as free text rather than a number or enum, so any checking of its value happens
        ''' outside this class.
        ''' </summary>
        Public Property CreateRequestMoment As String
        Public Property AllowScripting() As Boolean

#End Region

    End Class

End Namespace
