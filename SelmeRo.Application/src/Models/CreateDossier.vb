' Carries the fields for creating a dossier: its texts and settings as strings, an optional
' account id, and the files, signers and attachments that go with it.
Imports SelmeRo.Models.Enums
Namespace Models
    Friend Class CreateDossier
        Public Property title As String
        Public Property subject As String
        Public Property message As String
        ''' <summary>
        ''' Stiply2Model reads this value back through StringToSigningSequence, which throws for
        ''' anything other than these two strings.
        ''' </summary>
        Public Property signing_sequence_type As String '= "parallel", "sequential"
        Public Property term As String
        Public Property external_key As String
        Public Property call_back_url As String
        Public Property comment As String
        Public Property background_color_fields As String
        ''' <summary>
        ''' Nullable, so the account id can be left unset.
        ''' </summary>
        Public Property account_id As Integer?
        Public Property files As List(Of CreateSignRequestDocuments)
        Public Property signers As CreateSignRequestSignerRequest()
        Public Property attachments As CreateSignRequestAttachmentRequest()
    End Class
End Namespace
