Imports SelmeRo.Models.Enums

''' <summary>
''' Converts the models into the service's request data: codes in lower case, a term as its count
''' and unit letter (for example 2 weeks gives "2w"), and arrays that are never Nothing.
''' </summary>
Friend Module Model2Stiply
    ''' <summary>
    ''' Enum values are sent as their lower-case names, so a SigningSequence value named Parallel
    ''' gives "parallel". Documents, attachments and signers that are Nothing become empty
    ''' collections. CreateDossier depends on this, because it loops over files and signers without
    ''' a null check.
    ''' </summary>
    Public Function Map(dossier As SelmeRo.Models.Create.Dossier) As Models.CreateDossier
        Return New Models.CreateDossier With {
            .title = dossier.Title,
            .subject = dossier.Subject,
            .message = dossier.Message,
            .comment = dossier.Comment,
            .external_key = dossier.ExternalKey,
            .signing_sequence_type = dossier.SigningSequence.ToString().ToLower(),
            .term = Term(dossier.TermCount, dossier.TermPeriod),
            .background_color_fields = dossier.BackgroundColorFields.ToString().ToLower(),
            .files = If(dossier.Documents, New List(Of SelmeRo.Models.Create.Document)).Select(Function(d) New Models.CreateSignRequestDocuments With {.FileName = d.FileName, .Body = d.Body}).ToList(),
            .attachments = If(dossier.Attachments, New List(Of SelmeRo.Models.Create.Attachment)).Select(Function(a) New Models.CreateSignRequestAttachmentRequest With {.FileName = a.FileName, .Body = a.Body, .type = a.Type.ToString().ToLower()}).ToArray(),
            .signers = If(dossier.Signers, New List(Of SelmeRo.Models.Create.Signer)).Select(AddressOf Map).ToArray()
        }
    End Function

    ''' <summary>
    ''' An authentication method of None becomes Nothing, so CreateDossier leaves that field out.
    ''' AllowAddFields is sent as 1 or 0, and Mandatory is inverted into optional for both
    ''' attachments and fields.
    ''' </summary>
    Private Function Map(signer As SelmeRo.Models.Create.Signer) As Models.CreateSignRequestSignerRequest
        Return New Models.CreateSignRequestSignerRequest With {
            .email = signer.Email,
            .name = signer.Name,
            .role = signer.Role.ToString().ToLower(),
            .auth_method = If(signer.AuthenticationMethod = AuthenticationMethods.None, Nothing, signer.AuthenticationMethod.ToString().ToLower()),
            .phone = signer.Phone,
            .language = LanguageCode(signer.Language),
            .subject = signer.Subject,
            .message = signer.Message,
            .redirect_url = signer.RedirectUrl,
            .allow_add_fields = If(signer.AllowAddFields, 1, 0),
            .attachment_message = signer.AttachmentMessage,
            .attachments = If(signer.Attachments, New List(Of SelmeRo.Models.Create.AttachmentsRequest)).Select(Function(a) New Models.AttachmentsRequest With {.description = a.Description, .optional = Not a.Mandatory}).ToArray(),
            .fields = If(signer.Fields, New List(Of SelmeRo.Models.Create.SignerField)).Select(Function(f) New Models.SignerFieldRequest With {.name = f.Name, .type = FieldType(f.Type), .field_group = f.FieldGroup, .optional = Not f.Mandatory}).ToArray()
        }
    End Function

    Public Function Map(term As SelmeRo.Models.Update.ExtendTerm) As Models.ExtendTerm
        ' The module name is needed here because the parameter term hides the private Term
        ' function within this method.
        Return New Models.ExtendTerm With {.term = Model2Stiply.Term(term.TermCount, term.TermPeriod)}
    End Function

    Public Function Map(cancel As SelmeRo.Models.Update.CancelDossier) As Models.CancelDossier
        Return New Models.CancelDossier With {.notify_signers = cancel.NotifySigners}
    End Function

    Private Function Term(count As Integer, period As TermPeriods) As String
        ' The count is followed by the lower-cased first letter of the period's name, so 3 with a
        ' period named Days gives "3d".
        Return count & period.ToString().Substring(0, 1).ToLower()
    End Function

    Private Function FieldType(type As FieldTypes) As String
        ' Initial is sent as "initials", and every other type as its lower-case name.
        If type = FieldTypes.Initial Then Return "initials"
        Return type.ToString().ToLower()
    End Function

    ''' <summary>
    ''' The codes that Stiply2Model reads back.
    ''' </summary>
    Private Function LanguageCode(language As Languages) As String
        ' Any value not listed below falls through to "nl".
        Select Case language
            Case Languages.Danish : Return "da"
            Case Languages.English : Return "en"
            Case Languages.French : Return "fr"
            Case Languages.German : Return "de"
            Case Languages.Italian : Return "it"
            Case Languages.Polish : Return "pl"
            Case Languages.Spanish : Return "es"
            Case Languages.Swedish : Return "sv"
            Case Else : Return "nl"
        End Select
    End Function
End Module
