' Wraps the dossier endpoints of a signing API as async methods on the partial StiplyClient class.
' Each method fills an ExecuteParams and passes it to ExecuteTask with a URLs value. For most
' calls the returned JSON text is then parsed with JSON.Deserialize and converted with
' Stiply2Model.Map; download methods pass the DocumentBytes straight through. Input models are
' validated where a validator exists and converted with Model2Stiply.Map before sending.
' DownloadAllDocuments chains GetDossier, the download methods and GetSignerAttachments into one
' list, so it relies on their return conventions, such as DownloadDocuments returning Nothing when
' a dossier has no documents.
Imports SelmeRo.Models
Imports SelmeRo.Models.Create
Imports SelmeRo.Models.Read
Imports SelmeRo.Models.Update
Imports SelmeRo.Models.Enums
Imports SelmeRo.Application.Models
Imports System.Threading.Tasks
Imports System.Net.Http

Partial Public Class StiplyClient

#Region "Dossier"

	''' <summary>
	''' Creates a dossier.
	''' </summary>
	Public Async Function CreateDossier(Dossier As Create.Dossier) As Task(Of Read.Dossier)
		If Dossier Is Nothing Then Throw New ArgumentNullException("Dossier")
		' Validation runs before mapping, so Model2Stiply.Map only sees input that
		' CreateDossierValidator accepted; a rejection surfaces as a ValidationException carrying
		' the whole ValidationResult.
		Dim res As ValidationResult = CreateDossierValidator.Validate(Dossier)
		If Not res.OK Then Throw New ValidationException With {.ValidationResult = res}
		Dim request As Models.CreateDossier = Model2Stiply.Map(Dossier)
		Try
			' The request goes out as multipart form data because it carries file bodies, and
			' nested values use bracketed keys built by hand, such as signers[0][fields][1][name].
			Dim FormData = New Net.Http.MultipartFormDataContent()
			' title is always added; the optional strings below are left out when Nothing or
			' empty, so no blank keys are sent for them.
			AddFormDataParameter(FormData, "title", request.title)
			If Not String.IsNullOrEmpty(request.subject) Then AddFormDataParameter(FormData, "subject", request.subject)
			If Not String.IsNullOrEmpty(request.message) Then AddFormDataParameter(FormData, "message", request.message)
			If Not String.IsNullOrEmpty(request.signing_sequence_type) Then AddFormDataParameter(FormData, "signing_sequence_type", request.signing_sequence_type)
			If Not String.IsNullOrEmpty(request.term) Then AddFormDataParameter(FormData, "term", request.term)
			If Not String.IsNullOrEmpty(request.external_key) Then AddFormDataParameter(FormData, "external_key", request.external_key)
			If Not String.IsNullOrEmpty(request.call_back_url) Then AddFormDataParameter(FormData, "call_back_url", request.call_back_url)
			If Not String.IsNullOrEmpty(request.comment) Then AddFormDataParameter(FormData, "comment", request.comment)
			If Not String.IsNullOrEmpty(request.background_color_fields) Then AddFormDataParameter(FormData, "background_color_fields", request.background_color_fields)
			' account_id is sent only when it has a value, converted to its string form.
			If request.account_id.HasValue Then AddFormDataParameter(FormData, "account_id", CStr(request.account_id.Value))
			' Every file is added under the same key files[], each with its own file name in its
			' Content-Disposition header.
			For Each file In request.files
				AddFileToFormData(FormData, "files[]", file.FileName, file.Body)
			Next
			If Not request.attachments Is Nothing Then
				' Attachments are keyed by array position, so the second one yields
				' attachments[1][file] and attachments[1][type].
				For a As Integer = 0 To request.attachments.Length - 1
					AddFileToFormData(FormData, String.Format("attachments[{0}][file]", a), request.attachments(a).FileName, request.attachments(a).Body)
					AddFormDataParameter(FormData, String.Format("attachments[{0}][type]", a), request.attachments(a).type)
				Next
			End If

			' s gives each signer its own index and advances at the end of the loop body, so the
			' first signer's keys start with signers[0].
			Dim s As Integer = 0
			For Each signer In request.signers
				' Each signer's email is always sent; the remaining signer strings are added only
				' when non-empty.
				AddFormDataParameter(FormData, String.Format("signers[{0}][email]", s), signer.email)
				If Not String.IsNullOrEmpty(signer.name) Then AddFormDataParameter(FormData, String.Format("signers[{0}][name]", s), signer.name)
				If Not String.IsNullOrEmpty(signer.role) Then AddFormDataParameter(FormData, String.Format("signers[{0}][role]", s), signer.role)
				If Not String.IsNullOrEmpty(signer.auth_method) Then AddFormDataParameter(FormData, String.Format("signers[{0}][auth_method]", s), signer.auth_method)
				If Not String.IsNullOrEmpty(signer.invitation_method) Then AddFormDataParameter(FormData, String.Format("signers[{0}][invitation_method]", s), signer.invitation_method)
				If Not String.IsNullOrEmpty(signer.phone) Then AddFormDataParameter(FormData, String.Format("signers[{0}][phone]", s), signer.phone)
				If Not String.IsNullOrEmpty(signer.language) Then AddFormDataParameter(FormData, String.Format("signers[{0}][language]", s), signer.language)
				If Not String.IsNullOrEmpty(signer.subject) Then AddFormDataParameter(FormData, String.Format("signers[{0}][subject]", s), signer.subject)
				If Not String.IsNullOrEmpty(signer.message) Then AddFormDataParameter(FormData, String.Format("signers[{0}][message]", s), signer.message)
				If Not String.IsNullOrEmpty(signer.redirect_url) Then AddFormDataParameter(FormData, String.Format("signers[{0}][redirect_url]", s), signer.redirect_url)
				If Not String.IsNullOrEmpty(signer.invitation_method) Then AddFormDataParameter(FormData, String.Format("signers[{0}][invitation_method]", s), signer.invitation_method)
				' allow_add_fields is added only when True, as the text CStr gives for True; False
				' is expressed by leaving the key out.
				If signer.allow_add_fields Then AddFormDataParameter(FormData, String.Format("signers[{0}][allow_add_fields]", s), CStr(signer.allow_add_fields))

				' The emandate subkeys are considered only when the signer has an emandate object,
				' and each is still skipped when empty or unset.
				If Not signer.emandate Is Nothing Then
					If Not String.IsNullOrEmpty(signer.emandate.emandate_id) Then AddFormDataParameter(FormData, String.Format("signers[{0}][emandate][emandate_id]", s), signer.emandate.emandate_id)
					If Not String.IsNullOrEmpty(signer.emandate.instrument_code) Then AddFormDataParameter(FormData, String.Format("signers[{0}][emandate][instrument_code]", s), signer.emandate.instrument_code)
					If Not String.IsNullOrEmpty(signer.emandate.sequence_type) Then AddFormDataParameter(FormData, String.Format("signers[{0}][emandate][sequence_type]", s), signer.emandate.sequence_type)
					If (signer.emandate.max_amount.HasValue) Then AddFormDataParameter(FormData, String.Format("signers[{0}][emandate][max_amount]", s), CStr(signer.emandate.max_amount.Value))
				End If

				' f restarts at 0 for every signer, so field indices are per signer: the first
				' field of the second signer is signers[1][fields][0].
				Dim f As Integer = 0
				If Not signer.fields Is Nothing Then
					For Each field In signer.fields
						AddFormDataParameter(FormData, String.Format("signers[{0}][fields][{1}][name]", s, f), field.name)
						AddFormDataParameter(FormData, String.Format("signers[{0}][fields][{1}][type]", s, f), field.type)
						' field_group is sent only for fields whose type is exactly the lowercase
						' text radio.
						If field.type = "radio" Then AddFormDataParameter(FormData, String.Format("signers[{0}][fields][{1}][field_group]", s, f), field.field_group)
						' Replacing commas gives a decimal point even where the current culture's
						' ToString writes a decimal comma, for example 12,5 is sent as 12.5.
						If field.width.HasValue Then AddFormDataParameter(FormData, String.Format("signers[{0}][fields][{1}][width]", s, f), field.width.Value.ToString().Replace(",", "."))
						If field.height.HasValue Then AddFormDataParameter(FormData, String.Format("signers[{0}][fields][{1}][height]", s, f), field.height.Value.ToString().Replace(",", "."))
						' optional is always sent, encoded as 1 for True and 0 for False.
						AddFormDataParameter(FormData, String.Format("signers[{0}][fields][{1}][optional]", s, f), CStr(If(field.optional, 1, 0)))
						f += 1
					Next
				End If

				If Not signer.attachments Is Nothing Then
					' attachment_message is considered only when the signer has an attachments
					' array, and is skipped when blank or whitespace.
					If Not String.IsNullOrWhiteSpace(signer.attachment_message) Then AddFormDataParameter(FormData, String.Format("signers[{0}][attachment_message]", s), signer.attachment_message)
					For a As Integer = 0 To signer.attachments.Length - 1
						AddFormDataParameter(FormData, String.Format("signers[{0}][attachments][{1}][description]", s, a), signer.attachments(a).description)
						' Uses the same 1 or 0 encoding as the field optional flag.
						AddFormDataParameter(FormData, String.Format("signers[{0}][attachments][{1}][optional]", s, a), CStr(IIf(signer.attachments(a).optional, 1, 0)))
					Next
				End If
				s += 1
			Next


			' DataType String makes ExecuteTask return the response body as text, which is parsed
			' as CreateDossierResult before its data is mapped.
			Dim result = Await ExecuteTask(URLs.CreateDossier, Net.Http.HttpMethod.Post, New ExecuteParams With {.DataType = ExecuteParams.DataTypeToReturn.String, .FormData = FormData})
			Dim DossierToReturn As Read.Dossier = Stiply2Model.Map(JSON.Deserialize(Of CreateDossierResult)(result).data)
			' A dossier still Published after its expiry is returned as Canceled, with CanceledAt
			' set to ExpiresAt. For example, an expiry of yesterday with status Published comes
			' back Canceled. GetDossier applies the same adjustment, so both paths report status
			' alike.
			If DossierToReturn.Status = DossierStatus.Published Then
				If DossierToReturn.ExpiresAt < DateTime.Now Then
					DossierToReturn.Status = DossierStatus.Canceled
					DossierToReturn.CanceledAt = DossierToReturn.ExpiresAt
				End If
			End If

			Return DossierToReturn
		Catch ex As Exception
			' A bare Throw rethrows the original exception with its stack trace intact.
			Throw
		End Try
	End Function
	''' <summary>
	'''  Send a reminder to the signers of a dossier
	''' </summary>
	''' <param name="DossierID"></param>
	Public Async Function SendReminder(DossierID As Integer) As Task
		Try
			' Only the dossier id goes into the address; no body is sent with this POST.
			Await ExecuteTask(URLs.SendReminder, Net.Http.HttpMethod.Post, New ExecuteParams With {.DossierID = DossierID})
		Catch ex As Exception

		End Try
	End Function
	''' <summary>
	'''  Extend the term to expire for the dossier.
	''' </summary>
	Public Async Function ExtendTermOfDossier(DossierID As Integer, Term As SelmeRo.Models.Update.ExtendTerm) As Task
		Dim request As Models.ExtendTerm
		Dim result As ValidationResult
		' Validation runs outside the Try, so validation errors reach the caller. Errors from
		' the request itself are rethrown below.
		result = UpdateDossierValidator.Validate(Term)
		If Not result.OK Then Throw New ValidationException With {.ValidationResult = result}
		request = Model2Stiply.Map(Term)
		Try
			' The mapped request is passed as JSonBody, which ExecuteTask serializes and sends as
			' application/json.
			Await ExecuteTask(URLs.ExtendTerm, Net.Http.HttpMethod.Post, New ExecuteParams With {.DossierID = DossierID, .JSonBody = request})
		Catch ex As Exception
			Throw
		End Try
	End Function
	''' <summary>
	'''  Cancel a dossier.
	''' </summary>
	Public Async Function CancelDossier(DossierID As Integer, canceldata As SelmeRo.Models.Update.CancelDossier) As Task
		Dim request As Models.CancelDossier
		' A mapping failure reaches the caller, and so do request errors.
		request = Model2Stiply.Map(canceldata)
		Try
			' The dossier id fills the cancel address and the mapped cancel data becomes the JSON
			' body.
			Await ExecuteTask(URLs.CancelDossier, Net.Http.HttpMethod.Post, New ExecuteParams With {.DossierID = DossierID, .JSonBody = request})
		Catch ex As Exception
			Throw
		End Try
	End Function
	''' <summary>
	'''  Retrieve detailed data of a dossier.
	''' </summary>
	Public Async Function GetDossier(DossierID As Integer) As Task(Of Read.Dossier)
		Try
			Dim result = Await ExecuteTask(URLs.GetDossier, Net.Http.HttpMethod.Get, New ExecuteParams With {.DossierID = DossierID})
			' The GET returns JSON text that is parsed into GetSignRequestResponse and then mapped
			' to the Read model.
			Dim response as Models.GetSignRequestResponse = JSON.Deserialize(Of Models.GetSignRequestResponse)(result)
			Dim tmp As Read.Dossier = Stiply2Model.Map(response)
			If tmp.Status = DossierStatus.Published Then
				If tmp.ExpiresAt < DateTime.Now Then
					tmp.Status = DossierStatus.Canceled
					tmp.CanceledAt = tmp.ExpiresAt
				End If
			End If
			Return tmp

		Catch ex As Exception
			Throw
		End Try

	End Function
	''' <summary>
	'''  Delete a dossier.
	''' </summary>
	Public Async Function DeleteDossier(DossierID As Integer) As Task
		Try
			' Errors are rethrown, so a failed delete can be told apart from a successful
			' one.
			Await ExecuteTask(URLs.DeleteDossier, HttpMethod.Delete, New ExecuteParams With {.DossierID = DossierID})
		Catch ex As Exception
			' A dossier that the service no longer knows is already gone, as a delete wants.
			If ex.Message <> "Record not found" Then Throw

		End Try
	End Function

#End Region

#Region "Downloads"

	Public Async Function DownloadDocumentsAsZIP(DossierID As Integer) As Task(Of Read.DocumentBytes)
		Try
			' RawDocument makes ExecuteTask return a DocumentBytes holding the body bytes, file
			' name and MIME type. The Object result is converted to the declared return type on
			' return.
			Dim result = Await ExecuteTask(URLs.GetZIP, HttpMethod.Get, New ExecuteParams With {.DossierID = DossierID, .DataType = ExecuteParams.DataTypeToReturn.RawDocument})
			Return result
		Catch ex As Exception
			Throw
		End Try
	End Function

	Public Async Function DownloadProofDocument(DossierID As Integer) As Task(Of Read.DocumentBytes)
		Try
			' Uses the same raw-bytes path as the ZIP download, on the proof document address.
			Dim result = Await ExecuteTask(URLs.GetProofDocument, HttpMethod.Get, New ExecuteParams With {.DossierID = DossierID, .DataType = ExecuteParams.DataTypeToReturn.RawDocument})
			Return result
		Catch ex As Exception
			Throw
		End Try
	End Function

	Public Async Function DownloadDocumentBySigner(DossierID As Integer, AttachmentID As Integer) As Task(Of Read.DocumentBytes)
		Try
			' AttachmentID is passed as DocumentID, which GetURL places in the signer_attachments
			' download path.
			Dim result = Await ExecuteTask(URLs.GetUploadedDocument, HttpMethod.Get, New ExecuteParams With {.DossierID = DossierID, .DocumentID = AttachmentID, .DataType = ExecuteParams.DataTypeToReturn.RawDocument})
			Return result
		Catch ex As Exception
			Throw
		End Try
	End Function

#End Region

#Region "Attachments"

	Public Async Function GetSignerAttachments(DossierID As Integer) As Task(Of List(Of Read.DossierSignerAttachment))
		Try
			Dim result = Await ExecuteTask(URLs.GetSignerAttachments, Net.Http.HttpMethod.Get, New ExecuteParams With {.DossierID = DossierID})
			Dim dossier As GetSignAttachmentResponse = JSON.Deserialize(Of GetSignAttachmentResponse)(result)
			' Stiply2Model.Map turns the whole response into the list that is returned.
			Dim tmp As List(Of Read.DossierSignerAttachment) = Stiply2Model.Map(dossier)
			Return tmp
		Catch ex As Exception
			Throw
		End Try
	End Function

#End Region

#Region "Signers"

	Public Async Function GetSigners(DossierID As Integer) As Task(Of List(Of Read.DossierSigners))
		Try
			Dim result = Await ExecuteTask(URLs.GetSigners, Net.Http.HttpMethod.Get, New ExecuteParams With {.DossierID = DossierID})
			' The signers response is parsed as a whole and mapped to a list in one step.
			Dim signers As GetSignRequestSignersResponse = JSON.Deserialize(Of GetSignRequestSignersResponse)(result)
			Dim tmp As List(Of Read.DossierSigners) = Stiply2Model.Map(signers)
			Return tmp
		Catch ex As Exception
			Throw
		End Try
	End Function

	Public Async Function GetSigner(DossierID As Integer, SignerID As Integer) As Task(Of Read.DossierSigner)
		Try
			Dim result = Await ExecuteTask(URLs.GetSigner, Net.Http.HttpMethod.Get, New ExecuteParams With {.DossierID = DossierID, .SignerID = SignerID})
			' SignerID fills the second id slot of the address, after the dossier id.
			Dim signer As GetSignRequestSignerResponse = JSON.Deserialize(Of GetSignRequestSignerResponse)(result)
			Dim tmp As Read.DossierSigner = Stiply2Model.Map(signer)
			Return tmp
		Catch ex As Exception
			Throw
		End Try
	End Function

#End Region

#Region "Documents"

	Public Async Function GetDossiers() As Task(Of List(Of Read.Dossier))
		Dim dossiers As New List(Of Read.Dossier)()
		Try
			Dim NextPage As Boolean = True
			' Paging starts at page 1 and asks for 100 dossiers per page.
			Dim Part As Integer = 1
			Dim PartSize As Integer = 100
			' One dictionary is reused across all pages, and only $page is overwritten each round;
			' ExecuteTask escapes the values into the query string.
			Dim QueryParams As New Dictionary(Of String, String)
			QueryParams.Add("$page", Part.ToString)
			QueryParams.Add("$page_size", PartSize.ToString)
			Do While NextPage
				QueryParams("$page") = Part.ToString()
				Dim result = Await ExecuteTask(URLs.GetDossiers, Net.Http.HttpMethod.Get, New ExecuteParams With {.QueryParams = QueryParams})
				Dim tmp As GetSignRequestsResponse = JSON.Deserialize(Of GetSignRequestsResponse)(result.ToString())
				If tmp IsNot Nothing Then
					If tmp.data.Count() > 0 Then
						For Each d In tmp.data
							dossiers.Add(Stiply2Model.Map(d))
						Next
					End If
					' A full page of at least PartSize items may be followed by more, so the next
					' page is requested; a shorter or empty page ends the loop. For example, 237
					' dossiers take pages 1, 2 and 3 (100, 100, 37), and exactly 200 take a third
					' request that returns 0.
					If tmp.data.Count() > 0 AndAlso tmp.data.Count() >= PartSize Then Part += 1 Else NextPage = False
				Else
					' A response that deserializes to Nothing ends paging, and the dossiers
					' already collected are still returned.
					NextPage = False
				End If
			Loop
		Catch ex As Exception
			Throw
		End Try
		Return dossiers
	End Function

	Public Async Function DownloadDocuments(DossierID As Integer) As Task(Of List(Of Read.Document))
		Dim documents As New List(Of Read.Document)
		Try
			Dim result = Await ExecuteTask(URLs.GetDocuments, Net.Http.HttpMethod.Get, New ExecuteParams With {.DossierID = DossierID})
			Dim tmp As GetSignRequestDocumentsResponse = JSON.Deserialize(Of GetSignRequestDocumentsResponse)(result)
			If tmp IsNot Nothing AndAlso Not tmp.data Is Nothing AndAlso tmp.data.Count() > 0 Then
				For Each t In tmp.data
					' Each document's bytes are fetched one request at a time, in list order, and
					' then attached to the mapped metadata.
					Dim docBytes = Await ExecuteTask(URLs.GetDocument, Net.Http.HttpMethod.Get, New ExecuteParams With {.DossierID = DossierID, .DocumentID = t.id, .DataType = ExecuteParams.DataTypeToReturn.RawDocument})
					Dim doc As Read.Document = Stiply2Model.Map(t)
					doc.Document = DirectCast(docBytes, SelmeRo.Models.Read.DocumentBytes).Document
					documents.Add(doc)
				Next
			Else
				' Returns Nothing, not an empty list, when the dossier has no documents;
				' DownloadAllDocuments treats that as nothing to return.
				Return Nothing
			End If
		Catch ex As Exception
			Throw
		End Try
		Return documents
	End Function

	Public Async Function GetDossierProgress(DossierID As Integer) As Task(Of List(Of Read.Progress))
		Try
			Dim result = Await ExecuteTask(URLs.GetDossierProgress, Net.Http.HttpMethod.Get, New ExecuteParams With {.DossierID = DossierID})
			Dim progress As GetSignRequestProgressResponse = JSON.Deserialize(Of GetSignRequestProgressResponse)(result)
			Dim tmp As List(Of Read.Progress) = Stiply2Model.Map(progress)
			Return tmp
		Catch ex As Exception
			Throw
		End Try
	End Function

	Public Async Function DownloadAllDocuments(DossierID As Integer) As Task(Of List(Of ResultDocument))
		Dim olddossier As Read.Dossier = Await GetDossier(DossierID)
		' Only a Completed dossier is bundled; any other status returns Nothing before any
		' download starts.
		If olddossier Is Nothing OrElse Not olddossier.Status = DossierStatus.Completed Then Return Nothing

		Dim zipResult = Await DownloadDocumentsAsZIP(DossierID)
		Dim zipDoc As DocumentBytes = TryCast(zipResult, DocumentBytes)
		' Each part is checked in turn, and a missing or empty ZIP, proof or document list returns
		' Nothing for the whole call. The caller therefore gets either all of these parts or
		' Nothing, while exceptions still propagate.
		If zipDoc Is Nothing OrElse zipDoc.Document.Length = 0 Then Return Nothing

		Dim ProofResult = Await DownloadProofDocument(DossierID)
		Dim proofDoc As DocumentBytes = TryCast(ProofResult, DocumentBytes)
		If proofDoc Is Nothing OrElse proofDoc.Document.Length = 0 Then Return Nothing

		Dim resultFiles As List(Of Read.Document) = Await DownloadDocuments(DossierID)
		If resultFiles Is Nothing OrElse resultFiles.Count = 0 Then Return Nothing

		' The base name is the dossier id unless ExternalKey is set; for dossier 42 with no key
		' the ZIP and proof become 42.zip and 42.pdf.
		Dim Filename As String = DossierID.ToString()
		If Not String.IsNullOrWhiteSpace(olddossier.ExternalKey) Then Filename = FileHelpers.CleanFilename(olddossier.ExternalKey)

		' The list is built in a fixed order: ZIP, proof, then documents in service order, then
		' signer attachments.
		Dim any As New List(Of ResultDocument)
		' The ZIP and proof have no service id, so Id and SignerID are set to 0, and the times are
		' set to now.
		Dim dmodel As New ResultDocument With { _
									.CreatedAt = DateTime.Now,
									.Document = zipDoc.Document,
									.DocumentType = ResultDocument.DocumentTypes.ZIP,
									.Filename = Filename & ".zip",
									.FileSize = zipDoc.Document.Length(),
									.Id = 0,
									.Name = DossierID.ToString,
									.SignerID = 0,
									.UpdatedAt = DateTime.Now}

		any.Add(dmodel)

		dmodel = New ResultDocument With { _
									.CreatedAt = DateTime.Now,
									.Document = proofDoc.Document,
									.DocumentType = ResultDocument.DocumentTypes.ProofDocument,
									.Filename = Filename & ".pdf",
									.FileSize = proofDoc.Document.Length(),
									.Id = 0,
									.Name = DossierID.ToString,
									.SignerID = 0,
									.UpdatedAt = DateTime.Now}

		any.Add(dmodel)

		For Each doc In resultFiles
			' Documents keep their own metadata from DownloadDocuments; only DocumentType and
			' SignerID are set here.
			dmodel = New ResultDocument With { _
									.CreatedAt = doc.CreatedAt,
									.Document = doc.Document,
									.DocumentType = ResultDocument.DocumentTypes.Document,
									.Filename = doc.Filename,
									.FileSize = doc.FileSize,
									.Id = doc.Id,
									.Name = doc.Name,
									.SignerID = 0,
									.UpdatedAt = doc.UpdatedAt}
			any.Add(dmodel)
		Next

		Dim attachments As List(Of Read.DossierSignerAttachment) = Await GetSignerAttachments(DossierID)
		If Not attachments Is Nothing AndAlso attachments.Count > 0 Then
			For Each a In attachments
				' Attachments without an uploaded document are skipped entirely.
				If a.HasDocument Then
					Dim t = Await DownloadDocumentBySigner(DossierID, a.Id)
					Dim v As DocumentBytes = DirectCast(t, SelmeRo.Models.Read.DocumentBytes)

					' With a server file name, the extension is made to match the MIME type. For
					' example, if the helper gives .png for the type, scan.JPG becomes scan.png,
					' scan becomes scan.png, and scan.png stays as it is.
					If Not String.IsNullOrWhiteSpace(v.FileName) Then
						Dim extension = FileHelpers.GetFileExtensionForMimeType(v.MimeType)
						If Not v.FileName.ToLower().EndsWith(extension) Then
							Dim idx As Integer = v.FileName.LastIndexOf(".")
							' idx > 0 leaves a name that starts with its only dot, such as
							' .hidden, whole, so .hidden.png is produced instead of an empty stem.
							If idx > 0 Then
								Filename = v.FileName.Substring(0, idx) & extension
							Else
								Filename = v.FileName & extension
							End If
						Else
							Filename = v.FileName
						End If
					Else
						' Without a server file name, the cleaned Description or, failing that,
						' the attachment id is used, so attachment 15 becomes 15 plus the
						' extension.
						Dim extension = FileHelpers.GetFileExtensionForMimeType(v.MimeType)
						If String.IsNullOrWhiteSpace(a.Description) Then
							Filename = String.Format("{0}{1}", a.Id, extension)
						Else
							Filename = String.Format("{0}{1}", FileHelpers.CleanFilename(a.Description), extension)
						End If
					End If

					' Attachments carry the uploading signer's id in SignerID, unlike the other
					' entries.
					dmodel = New ResultDocument With { _
									.CreatedAt = DateTime.Now,
									.Document = v.Document,
									.DocumentType = ResultDocument.DocumentTypes.Attachment,
									.Filename = Filename,
									.FileSize = v.Document.Length(),
									.Id = 0,
									.Name = a.Description,
									.SignerID = a.SignerId,
									.UpdatedAt = DateTime.Now}
					any.Add(dmodel)
				End If
			Next
		End If

		Return any

	End Function

#End Region

End Class
