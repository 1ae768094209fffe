Imports SelmeRo.Models.Enums
Friend Module Stiply2Model
    ''' <summary>
    ''' Returns Nothing when either the response or its data is null, and otherwise hands the data
    ''' to the GetSignRequestsResponseData overload.
    ''' </summary>
    Public Function Map(ByRef dossier As Application.Models.GetSignRequestResponse) As SelmeRo.Models.Read.Dossier
        Dim result As SelmeRo.Models.Read.Dossier = Nothing
        If dossier IsNot Nothing AndAlso dossier.data IsNot Nothing Then
            result = Map(dossier.data)
        End If
        Return result
    End Function
    ''' <summary>
    ''' In this shape the timestamp fields all_signed_at, canceled_at, sent_at and rejected_at
    ''' arrive as strings, and reject_reason is copied as given, even when it is blank.
    ''' </summary>
    Public Function Map(ByRef dossier As Application.Models.GetSignRequestsResponseData) As SelmeRo.Models.Read.Dossier
        Dim result As SelmeRo.Models.Read.Dossier = Nothing
        If dossier IsNot Nothing Then
            ' StringToSigningSequence, StringToSigningType and ToStringStatus throw on any
            ' unlisted value, including a missing one, so a response with, for example, an unknown
            ' status fails here instead of producing a partial Dossier.
            result = New SelmeRo.Models.Read.Dossier() With {
                .CreatedAt = dossier.created_at,
                .ExpiresAt = dossier.expires_at,
                .ExternalKey = dossier.external_key,
                .Id = dossier.id,
                .Key = dossier.key,
                .SigningSequence = StringToSigningSequence(dossier.signing_sequence_type),
                .SigningType = StringToSigningType(dossier.signing_type),
                .Status = ToStringStatus(dossier.status),
                .Title = dossier.title,
                .UpdatedAt = dossier.updated_at,
                .RejectedReason = dossier.reject_reason
            }
            ' A blank or whitespace-only string such as " " is skipped, so the Dossier property
            ' keeps whatever value it had from construction.
            If Not String.IsNullOrWhiteSpace(dossier.all_signed_at) Then result.AllSignedAt = dossier.all_signed_at
            If Not String.IsNullOrWhiteSpace(dossier.canceled_at) Then result.CanceledAt = dossier.canceled_at
            If Not String.IsNullOrWhiteSpace(dossier.sent_at) Then result.SentAt = dossier.sent_at
            If Not String.IsNullOrWhiteSpace(dossier.rejected_at) Then result.RejectedAt = dossier.rejected_at
        End If
        Return result
    End Function
    ''' <summary>
    ''' Same mapping as the overload above, but here the timestamps are nullable values checked with
    ''' HasValue, reject_reason is copied only when it is non-blank, and the signers are mapped as
    ''' well.
    ''' </summary>
    Public Function Map(ByRef dossier As Application.Models.CreateDossierResultData) As SelmeRo.Models.Read.Dossier
        Dim result As SelmeRo.Models.Read.Dossier = Nothing
        If dossier IsNot Nothing Then
            result = New SelmeRo.Models.Read.Dossier() With {
                .CreatedAt = dossier.created_at,
                .ExpiresAt = dossier.expires_at,
                .ExternalKey = dossier.external_key,
                .Id = dossier.id,
                .Key = dossier.key,
                .SigningSequence = StringToSigningSequence(dossier.signing_sequence_type),
                .SigningType = StringToSigningType(dossier.signing_type),
                .Status = ToStringStatus(dossier.status),
                .Title = dossier.title,
                .UpdatedAt = dossier.updated_at
            }
            If dossier.all_signed_at.HasValue Then result.AllSignedAt = dossier.all_signed_at
            If dossier.canceled_at.HasValue Then result.CanceledAt = dossier.canceled_at
            If dossier.sent_at.HasValue Then result.SentAt = dossier.sent_at
            If dossier.rejected_at.HasValue Then result.RejectedAt = dossier.rejected_at
            ' A blank reason leaves RejectedReason at its default instead of storing whitespace.
            If Not String.IsNullOrWhiteSpace(dossier.reject_reason) Then result.RejectedReason = dossier.reject_reason
            ' Signers stays unset when the list is null or empty, so callers see Nothing rather
            ' than an empty list.
            If dossier.signers IsNot Nothing AndAlso dossier.signers.Count > 0 Then
                result.Signers = New List(Of SelmeRo.Models.Read.DossierSigners)
                For Each s In dossier.signers
                    ' Each signer goes through the matching Map overload, and any signer mapped to
                    ' Nothing is dropped from the list.
                    Dim mappedSigner = Map(s)
                    If mappedSigner IsNot Nothing Then result.Signers.Add(mappedSigner)
                Next
            End If
        End If
        Return result
    End Function

#Region "GetSigners"
    ''' <summary>
    ''' Returns Nothing, not an empty list, when the response, its data or the data list is empty.
    ''' </summary>
    Public Function Map(ByRef signers As Application.Models.GetSignRequestSignersResponse) As List(Of SelmeRo.Models.Read.DossierSigners)
        Dim result As List(Of SelmeRo.Models.Read.DossierSigners) = Nothing
        If signers IsNot Nothing AndAlso signers.data IsNot Nothing AndAlso signers.data.Count > 0 Then
            result = New List(Of SelmeRo.Models.Read.DossierSigners)
            For Each signer In signers.data
                Dim mappedSigner = Map(signer)
                If mappedSigner IsNot Nothing Then result.Add(mappedSigner)
            Next
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns Nothing for a null signer. The role and language conversions throw on unknown codes,
    ''' while an unknown auth_method becomes AuthenticationMethods.None.
    ''' </summary>
    Public Function Map(ByRef signer As Application.Models.GetSignRequestSignersResponseData) As SelmeRo.Models.Read.DossierSigners
        Dim result As SelmeRo.Models.Read.DossierSigners = Nothing
        If signer IsNot Nothing Then
            ' AllowAddFields is True only when allow_add_fields, lowered, equals "true" or "1".
            ' For example, "TRUE" and "1" give True, while "yes", "0", blank or Nothing give
            ' False.
            result = New SelmeRo.Models.Read.DossierSigners() With {
                .AuthenticationMethod = StringToAuthenticationMethod(signer.auth_method),
                .CreatedAt = signer.created_at,
                .Email = signer.email,
                .Id = signer.id,
                .Key = signer.key,
                .Language = StringToLanguage(signer.language),
                .Name = signer.name,
                .Phone = signer.phone,
                .RedirectUrl = signer.redirect_url,
                .Role = StringToRole(signer.role),
                .AllowAddFields = If(String.IsNullOrWhiteSpace(signer.allow_add_fields) OrElse
                                        (signer.allow_add_fields.ToLower <> "true" AndAlso
                                            signer.allow_add_fields.ToLower <> "1"), False, True),
                .SignUrl = signer.sign_url,
                .UpdatedAt = signer.updated_at
            }
        End If
        Return result
    End Function
    ''' <summary>
    ''' Copies each attachment field for field and keeps signer_id exactly as received, unlike the
    ''' single-signer overload below, which substitutes the signer's id for 0. It returns Nothing
    ''' when there is no data.
    ''' </summary>
    Public Function Map(ByRef attachments As Application.Models.GetSignAttachmentResponse) As List(Of SelmeRo.Models.Read.DossierSignerAttachment)
        Dim result As List(Of SelmeRo.Models.Read.DossierSignerAttachment) = Nothing
        If attachments IsNot Nothing AndAlso attachments.data IsNot Nothing AndAlso attachments.data.Count > 0 Then
            result = New List(Of SelmeRo.Models.Read.DossierSignerAttachment)
            For Each attachment In attachments.data
                Dim attRes As New SelmeRo.Models.Read.DossierSignerAttachment() With {
                    .Description = attachment.description,
                    .HasDocument = attachment.has_document,
                    .Id = attachment.id,
                    .IsOptional = attachment.optional,
                    .SignerId = attachment.signer_id
                }
                result.Add(attRes)
            Next
        End If
        Return result
    End Function
    ''' <summary>
    ''' Maps one signer together with its attachments, progress history and iDIN details. Progress
    ''' is explicitly Nothing and is filled only when progress entries exist.
    ''' </summary>
    Public Function Map(ByRef signer As Application.Models.GetSignRequestSignerResponse) As SelmeRo.Models.Read.DossierSigner
        Dim result As SelmeRo.Models.Read.DossierSigner = Nothing
        If signer IsNot Nothing AndAlso signer.data IsNot Nothing Then
            result = New SelmeRo.Models.Read.DossierSigner() With {
                .AuthenticationMethod = StringToAuthenticationMethod(signer.data.auth_method),
                .CreatedAt = signer.data.created_at,
                .Email = signer.data.email,
                .Id = signer.data.id,
                .Key = signer.data.key,
                .Language = StringToLanguage(signer.data.language),
                .Name = signer.data.name,
                .Phone = signer.data.phone,
                .RedirectUrl = signer.data.redirect_url,
                .Role = StringToRole(signer.data.role),
                .SignUrl = signer.data.sign_url,
                .UpdatedAt = signer.data.updated_at,
                .RejectReason = signer.data.reject_reason,
                .Progress = Nothing
            }
            ' AttachmentMessage is assigned only for non-blank text, so a blank message leaves the
            ' property at its default.
            If Not String.IsNullOrWhiteSpace(signer.data.attachment_message) Then
                result.AttachmentMessage = signer.data.attachment_message
            End If
            ' Attachments stays unset when the array is null or has length zero.
            If signer.data.attachments IsNot Nothing AndAlso signer.data.attachments.Length > 0 Then
                Dim signersAttachments As New List(Of SelmeRo.Models.Read.DossierSignerAttachment)
                For Each Attachment In signer.data.attachments
                    ' A signer_id of 0 falls back to the id of the signer being mapped. For
                    ' example, an attachment with signer_id 0 on signer 42 gets SignerId 42, while
                    ' signer_id 17 stays 17.
                    Dim signerId As Integer = If(Attachment.signer_id = 0, signer.data.id, Attachment.signer_id)
                    Dim attRes As New SelmeRo.Models.Read.DossierSignerAttachment() With {
                        .Description = Attachment.description,
                        .HasDocument = Attachment.has_document,
                        .Id = Attachment.id,
                        .IsOptional = Attachment.optional,
                        .SignerId = signerId
                    }
                    signersAttachments.Add(attRes)
                Next
                result.Attachments = signersAttachments
            End If
            ' Each progress entry is converted through a Map overload, so the list keeps the order
            ' of signer_progresses.
            If signer.data.signer_progresses IsNot Nothing AndAlso signer.data.signer_progresses.Count > 0 Then
                result.Progress = New List(Of SelmeRo.Models.Read.Progress)
                For Each signerProgress In signer.data.signer_progresses
                    result.Progress.Add(Map(signerProgress))
                Next
            End If
            ' iDIN details are copied only when present. email_address and telephone_number land
            ' in Email and Phone.
            If signer.data.idin IsNot Nothing Then
                result.iDin = New SelmeRo.Models.Read.DossierSigneriDin() With {
                    .Name = signer.data.idin.name,
                    .DateOfBirth = signer.data.idin.date_of_birth,
                    .Address = signer.data.idin.address,
                    .Bin = signer.data.idin.bin,
                    .Email = signer.data.idin.email_address,
                    .Gender = signer.data.idin.gender,
                    .Phone = signer.data.idin.telephone_number
                }
            End If
        End If
        Return result
    End Function
#End Region

#Region "GetSignerProgress"
    ''' <summary>
    ''' Returns Nothing for null or empty data. Otherwise every entry is mapped in order through the
    ''' single-progress overload.
    ''' </summary>
    Public Function Map(ByRef progress As Application.Models.GetSignRequestProgressResponse) As List(Of SelmeRo.Models.Read.Progress)
        Dim result As List(Of SelmeRo.Models.Read.Progress) = Nothing
        If progress IsNot Nothing AndAlso progress.data IsNot Nothing AndAlso progress.data.Count > 0 Then
            result = New List(Of SelmeRo.Models.Read.Progress)
            For Each p In progress.data
                result.Add(Map(p))
            Next
        End If
        Return result
    End Function
    ''' <summary>
    ''' Expects a non-null argument: unlike the other overloads, there is no Nothing check before
    ''' member access.
    ''' </summary>
    Public Function Map(ByRef progress As Application.Models.SignerProgressResponse) As SelmeRo.Models.Read.Progress
        Return New SelmeRo.Models.Read.Progress() With {
                .Action = progress.action,
                .CreatedAt = progress.created_at,
                .IP = progress.ip,
                .Location = progress.location,
                .System = progress.system,
                .Value = progress.value
            }
    End Function
#End Region

#Region "GetSignRequestDocument"
    ''' <summary>
    ''' Copies only the document metadata. The Document property is explicitly set to Nothing, and a
    ''' null input returns Nothing.
    ''' </summary>
    Public Function Map(ByRef documentResponse As Application.Models.GetSignRequestDocumentsResponseData) As SelmeRo.Models.Read.Document
        Dim document As SelmeRo.Models.Read.Document = Nothing
        If documentResponse IsNot Nothing Then
            document = New SelmeRo.Models.Read.Document() With {
                .CreatedAt = documentResponse.created_at,
                .Filename = documentResponse.filename,
                .FileSize = documentResponse.file_size,
                .Id = documentResponse.id,
                .Name = documentResponse.name,
                .UpdatedAt = documentResponse.updated_at,
                .Document = Nothing
            }
        End If
        Return document
    End Function
#End Region

#Region "Support Functions"
    ''' <summary>
    ''' Only the four listed codes are accepted. Any other value, including Nothing, throws
    ''' NotImplementedException, which propagates out of the calling Map.
    ''' </summary>
    Private Function StringToRole(Role As String) As SignerRoles
        Select Case Role
            Case "cc"
                Return SignerRoles.CC
            Case "dc"
                Return SignerRoles.DC
            Case "signer"
                Return SignerRoles.Signer
            Case "approver"
                Return SignerRoles.Approver
            Case Else
                Throw New NotImplementedException(String.Format("Not implemented: StringToRole for Role {0}", Role))
        End Select
    End Function
    ''' <summary>
    ''' Unlike the other helpers, this one never throws: unknown or missing methods map to
    ''' AuthenticationMethods.None.
    ''' </summary>
    Private Function StringToAuthenticationMethod(AuthMethod As String) As AuthenticationMethods
        Select Case AuthMethod
            Case "sms"
                Return AuthenticationMethods.SMS
            Case "idin"
                Return AuthenticationMethods.iDin
            Case "idincomplete"
                Return AuthenticationMethods.iDinComplete
            Case Else
                Return AuthenticationMethods.None
        End Select
    End Function
    ''' <summary>
    ''' Accepts the nine listed two-letter codes. Any other code, for example "pt", throws
    ''' NotImplementedException.
    ''' </summary>
    Private Function StringToLanguage(Language As String) As Languages
        Select Case Language
            Case "da"
                Return Languages.Danish
            Case "nl"
                Return Languages.Dutch
            Case "en"
                Return Languages.English
            Case "fr"
                Return Languages.French
            Case "de"
                Return Languages.German
            Case "it"
                Return Languages.Italian
            Case "pl"
                Return Languages.Polish
            Case "es"
                Return Languages.Spanish
            Case "sv"
                Return Languages.Swedish
            Case Else
                Throw New NotImplementedException(String.Format("Not implemented: StringToLanguage for Language {0}", Language))
        End Select
    End Function
    ''' <summary>
    ''' Only "parallel" and "sequential" are accepted, the same two values noted on
    ''' CreateDossier.signing_sequence_type. Anything else throws.
    ''' </summary>
    Private Function StringToSigningSequence(SigningSequence As String) As SigningSequences
        Select Case SigningSequence
            Case "parallel"
                Return SigningSequences.Parallel
            Case "sequential"
                Return SigningSequences.Sequential
            Case Else
                Throw New NotImplementedException(String.Format("Not implemented: SigningSequenceToString for SigningSequence {0}", SigningSequence))
        End Select
    End Function
    ''' <summary>
    ''' Only "multiple" and "single" are accepted. Anything else throws NotImplementedException.
    ''' </summary>
    Private Function StringToSigningType(SigningType As String) As SigningTypes
        Select Case SigningType
            Case "multiple"
                Return SigningTypes.Multiple
            Case "single"
                Return SigningTypes.Single
            Case Else
                Throw New NotImplementedException(String.Format("Not implemented: SigningSequenceToString for SigningType {0}", SigningType))
        End Select
    End Function
    ''' <summary>
    ''' Maps the twelve listed status strings onto DossierStatus. Any other string throws, so a
    ''' status that is not in this list makes every dossier Map call fail.
    ''' </summary>
    Private Function ToStringStatus(Status As String) As DossierStatus
        Select Case Status
            Case "all_merged"
                Return DossierStatus.AllMerged
            Case "all_sealed"
                Return DossierStatus.AllSealed
            Case "all_signed"
                Return DossierStatus.AllSigned
            Case "canceled"
                Return DossierStatus.canceled
            Case "completed"
                Return DossierStatus.completed
            Case "draft"
                Return DossierStatus.draft
            Case "failed"
                Return DossierStatus.failed
            Case "proof_document_created"
                Return DossierStatus.ProofDocumentCreated
            Case "published"
                Return DossierStatus.published
            Case "purged"
                Return DossierStatus.purged
            Case "rejected"
                Return DossierStatus.rejected
            Case "expired"
                Return DossierStatus.expired
            Case Else
                Throw New NotImplementedException(String.Format("Not implemented: StatusToString for Status {0}", Status))
        End Select
    End Function
#End Region

End Module
