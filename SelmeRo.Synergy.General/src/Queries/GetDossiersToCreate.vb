' Collects pending signing requests from the Absences table and turns each one into a
' CreateDossier, with its documents, attachments, signers and signer fields. GetDossiersToCreate
' drives the flow: GetDataDossier fetches the dossier rows, and for each row GetDataSignees loads
' its signee rows. MapData2Dossier then builds the dossier, calling GetDataDocument once per
' document column, and Map2Signers builds the signers, calling MapFields2Signer for XML-defined
' fields. BuildDossierComment runs last because it reads the finished signer list. Query results
' are indexed by row and then by the private enums, so each enum's order must match its query's
' select order.
Imports System.Xml.Serialization
Imports SelmeRo.Models.Create
Imports SelmeRo.Models.Enums
Imports SelmeRo.Synergy.General.XMLFields
Imports Exact.Core
Imports Exact.Data
Imports Exact.Documents.Common


Namespace Queries
	''' <summary>
	''' Holds the connection and the request type ids, which are read once from global settings and
	''' then shared by every query this class builds.
	''' </summary>
	Public Class GetDossiersToCreate
		Private ReadOnly env As Environment
		Private ReadOnly conn As EDLConnection
		Private ReadOnly RequestType_Dossier As Integer
		Private ReadOnly RequestType_Signee As Integer
        ''' <summary>
        ''' A value of -1 means no error request type is configured, and GetDataDossier then skips
        ''' the error filter. The constructor overwrites this value.
        ''' </summary>
        Private ReadOnly RequestType_Error As Integer = -1
        ''' <summary>
        ''' When True, GetDataDossier drops its ReadyToSent filter, so requests that are not yet
        ''' ready are also returned. MapData2Dossier marks those with a leading "!".
        ''' </summary>
        Private ReadOnly ValidationOnly As Boolean = False

        Public Sub New(ByRef env As Environment, Optional ValidationMode As Boolean = False)
            Me.env = env
            conn = env.Connection
            ValidationOnly = ValidationMode
            ' Each setting defaults to -1 when absent, so a negative value means "not configured".
            RequestType_Dossier = env.Setting(SettingType.Global, "AlreTorSelmeRoReqTypeDossier", -1)
            RequestType_Signee = env.Setting(SettingType.Global, "AlreTorSelmeRoReqTypeSigner", -1)
            RequestType_Error = env.Setting(SettingType.Global, "AlreTorSelmeRoReqTypeError", -1)

			' Only the dossier and signer types are required. A missing error type just disables
			' the error filter.
			If RequestType_Dossier < 0 OrElse RequestType_Signee < 0 Then
				Throw New Exception("Missing Settings")
			End If
		End Sub

		''' <summary>
		''' Pass ID to load one request by its ID, or HID when ID is blank; HID only applies when it
		''' is greater than 0. Returns Nothing when the dossier query returns Nothing. Mapping
		''' exceptions, such as an unknown language, role or term code, are raised outside the Try
		''' and so propagate to the caller.
		''' </summary>
		Public Function GetDossiersToCreate(Optional ID As String = "", Optional HID As Integer = 0, Optional PerformValidation As Boolean = True) As List(Of CreateDossier)
			Dim data = GetDataDossier(ID, HID) 'Retrieve all required synergy data from the database
			If data Is Nothing Then Return Nothing
            Dim list As New List(Of CreateDossier)
            For i = 0 To UBound(data, 1)
                'create a List of Signer objects
                Dim s = GetDataSignees(data(i, DossierFields.ID))
                Dim d = MapData2Dossier(data, i)
                'create a Dossier object from the synergy data
                d.Dossier.Signers = Map2Signers(s, data(i, DossierFields.RedirectURL)) 'set the list of signers for the dosier object
                ' This must run after Signers is assigned, because BuildDossierComment reads
                ' dossier.Signers.
                d.Dossier.Comment = BuildDossierComment(d.Dossier, s)
                Try

                    If PerformValidation Then Validators.DossierIsValid(env, d.Dossier)  'Is everything as expected?
                    'yes, add to the list
                Catch ex As Exception
                    ' The message is prefixed with the formatted ExternalKey. For not-ready
                    ' requests in validation mode, that key carries the "!" prefix.
                    Dim ExceptionMessage = FormatHumanID(d.Dossier.ExternalKey) + ": " + ex.Message
                    If Not ex.InnerException Is Nothing Then ExceptionMessage = ExceptionMessage + ". " + ex.InnerException.Message
                    'Log the exception for the buildjob not to stop
                    env.LogProcess(ProcessLogTypes.Error, ExceptionMessage)
                    ' A bare Throw rethrows the original exception with its stack intact. In batch
                    ' mode, with no ID, the loop continues instead.
                    If Not String.IsNullOrWhiteSpace(ID) Then Throw 'When the buildjob calls this method, 
                    'Fail so the specific dossier build request can be marked as failed
                End Try
                ' This line is reached both after a successful validation and after a logged
                ' failure in batch mode, so the list can include dossiers that failed validation.
                list.Add(d)
            Next
            Return list

        End Function

		''' <summary>
		''' Builds an HTML fragment with one header line and one line per signer, joined by "&lt;br
		''' /&gt;". It returns an empty string when there are no signers. Because of that check, the
		''' loop over signees only runs when Map2Signers produced a list.
		''' </summary>
		Private Function BuildDossierComment(ByRef dossier As Dossier, ByRef signees As Object) As String
            Dim hid As Integer

            Dim s As String = ""
            If Not dossier.Signers Is Nothing AndAlso dossier.Signers.Count > 0 Then
				s = "Dossier: " & FormatHumanID(dossier.ExternalKey) & "<br />"
				For Each signer In dossier.Signers
                    hid = 0
					' Signers are matched to signee rows by email, and the last matching row wins.
					' With no match, hid stays 0.
					For i = 0 To UBound(signees, 1)
                        If signees(i, SigneeFields.Email) = signer.Email Then hid = signees(i, SigneeFields.HID)

                    Next
					s = s & String.Format("{0} - {1} Rol: {2} ({3})<br />", signer.Name, signer.Email, signer.Role.ToString(), FormatHumanID(hid))
				Next
			End If
			Return s
		End Function

		''' <summary>
		''' Builds the Dossier from one dossier row and wraps it with its ConnectionId. Signers are
		''' left empty here; the caller fills them in.
		''' </summary>
		Private Function MapData2Dossier(ByRef data As Object, row As Integer) As CreateDossier
			Dim d = New Dossier()
			'Set all the dossier fields from the synergy data
			d.BackgroundColorFields = BackgroundColorsFields.Transparent
			d.Attachments = New List(Of Attachment)
			d.Comment = ""
			d.Documents = New List(Of Document)
            ' ExternalKey is the request's HID, not its ID. Signers, in contrast, use their
            ' request ID as the key.
            d.ExternalKey = data(row, DossierFields.HID)

            d.Message = data(row, DossierFields.MailBody)
			d.Signers = New List(Of Signer)
			d.SigningSequence = data(row, DossierFields.SignOrder)
			d.Subject = data(row, DossierFields.MailSubject)
			d.TermCount = data(row, DossierFields.ExpiresInCount)
			d.TermPeriod = MapTermPeriod(data(row, DossierFields.ExpiresInUnit))
			d.Title = data(row, DossierFields.Description)
            ' For example, HID 1234 with ReadyToSent 0 becomes "!1234". Outside validation mode
            ' the query only returns ready rows, so the prefix never appears there.
            If data(row, DossierFields.ReadyToSent) = 0 Then
	            d.ExternalKey = "!" & d.ExternalKey
            End If

            'Add the documents
            Dim doc = GetDataDocument(data(row, DossierFields.DocumentID))
			If Not doc Is Nothing Then
				For j = 0 To UBound(doc, 1)
					d.Documents.Add(New Document() With {
						.FileName = doc(j, DocumentFields.FileName),
						.Body = doc(j, DocumentFields.Body)
					})
				Next
			End If

            'Add the attachment conditions
            doc = GetDataDocument(data(row, DossierFields.AttachmentConditions))
			If Not doc Is Nothing Then
				For j = 0 To UBound(doc, 1)
					d.Attachments.Add(New Attachment() With {
						.FileName = doc(j, DocumentFields.FileName),
						.Body = doc(j, DocumentFields.Body),
						.Type = AttachmentTypes.Terms
					})
				Next
			End If

			' This loop relies on Attachment1 through Attachment4 being consecutive enum values.
			' Inserting a member between them would shift which columns are read.
			For a = DossierFields.Attachment1 To DossierFields.Attachment4
				'Add the optional general attachments
				doc = GetDataDocument(data(row, a))
				If Not doc Is Nothing Then
					For j = 0 To UBound(doc, 1)
						d.Attachments.Add(New Attachment() With {
							.FileName = doc(j, DocumentFields.FileName),
							.Body = doc(j, DocumentFields.Body),
							.Type = AttachmentTypes.Attachment
						})
					Next
				End If
			Next

			Dim result As New CreateDossier
            ' ConnectionId is taken from FreeIntField_05 of the dossier row.
            result.ConnectionId = data(row, DossierFields.Connectie)
            result.Dossier = d
			Return result
		End Function

		''' <summary>
		''' Returns Nothing when there are no signee rows. Otherwise it returns one Signer per row,
		''' in query order.
		''' </summary>
		Private Function Map2Signers(ByRef data As Object, RedirectURL As String) As List(Of Signer)
			If data Is Nothing Then Return Nothing
			Dim list As New List(Of Signer)
			' j counts only rows with the Signer role and is used to number their field names. For
			' example, roles Signer, CC, Signer produce signature1 and then signature2.
			Dim j = 0
			'Set all the Signer or witness fields from the synergy data
			For i = 0 To UBound(data, 1)
				Dim d = New Signer()
				d.AttachmentMessage = data(i, SigneeFields.UploadMessage)
				d.Attachments = New List(Of AttachmentsRequest)
				d.AuthenticationMethod = CInt(data(i, SigneeFields.Authentication))
				d.Email = data(i, SigneeFields.Email)
				d.Fields = New List(Of SignerField)
				' An unknown language code throws here, and the exception propagates through
				' GetDossiersToCreate.
				d.Language = MapLanguage(data(i, SigneeFields.Language))

				d.Message = data(i, SigneeFields.MailMessage)
				d.Name = data(i, SigneeFields.Name)
				d.Phone = ""
				d.RedirectUrl = data(i, SigneeFields.RedirectURL)

				d.Role = MapSignerRoles(data(i, SigneeFields.Role))
				d.Subject = data(i, SigneeFields.MailSubject)

				d.ExternalKey = data(i, SigneeFields.ID) 'The ID of the signerrequest is used as the external key 

				' The signer's own redirect URL takes precedence; the dossier URL is used only
				' when the signer's URL is blank.
				If String.IsNullOrWhiteSpace(d.RedirectUrl) AndAlso Not String.IsNullOrWhiteSpace(RedirectURL) Then
					d.RedirectUrl = RedirectURL
				End If

				' A phone number is only set for signers and approvers who authenticate by SMS.
				' Everyone else keeps an empty Phone.
				If d.Role = SignerRoles.Signer OrElse d.Role = SignerRoles.Approver Then
					If d.AuthenticationMethod = AuthenticationMethods.SMS Then
						d.Phone = data(i, SigneeFields.Mobile)
					End If
				End If

				' Each of the three upload slots is requested only when its text is non-blank. Its
				' Mandatory flag is true for any nonzero value.
				If data(i, SigneeFields.RequestUploadDocuments) <> 0 Then
					If Not String.IsNullOrWhiteSpace(data(i, SigneeFields.Upload1Text)) Then
						d.Attachments.Add(New AttachmentsRequest() With {
							.Description = data(i, SigneeFields.Upload1Text),
							.Mandatory = data(i, SigneeFields.Upload1Mandatory) <> 0
						})
					End If

					If Not String.IsNullOrWhiteSpace(data(i, SigneeFields.Upload2Text)) Then
						d.Attachments.Add(New AttachmentsRequest() With {
							.Description = data(i, SigneeFields.Upload2Text),
							.Mandatory = data(i, SigneeFields.Upload2Mandatory) <> 0
						})
					End If

					If Not String.IsNullOrWhiteSpace(data(i, SigneeFields.Upload3Text)) Then
						d.Attachments.Add(New AttachmentsRequest() With {
							.Description = data(i, SigneeFields.Upload3Text),
							.Mandatory = data(i, SigneeFields.Upload3Mandatory) <> 0
						})
					End If
				End If

				' Only the Signer role receives fields. Approvers and other roles keep the empty
				' list assigned above.
				If (d.Role = SignerRoles.Signer) Then
                    'Only for signer based dossiers in some cases the signers need to fill fields 
                    '(I dont know if it is allowed for signerbased dossiers ...) 

                    j += 1
					d.Fields = New List(Of SignerField)
					'Add a default signature fields since a signer can always sign
					If data(i, SigneeFields.UseSignature) = 1 Then 'Override fields
						d.Fields.Add(New SignerField() With {.Name = String.Format("signature{0}", j), .Type = FieldTypes.Signature, .Mandatory = True})
					ElseIf data(i, SigneeFields.UseSignature) = 2 Then 'Allow addition of fields
					    d.AllowAddFields = True
                    End If

                    ' Initials, date and name fields share the j suffix with the signature field,
                    ' so all fields of one signer carry the same number.
                    If data(i, SigneeFields.UseInitials) <> 0 Then
						d.Fields.Add(New SignerField() With {.Name = String.Format("initials{0}", j), .Type = FieldTypes.Initial, .Mandatory = True})
					End If
					If data(i, SigneeFields.UseSignatureDate) <> 0 Then
						d.Fields.Add(New SignerField() With {.Name = String.Format("signaturedate{0}", j), .Type = FieldTypes.Date, .Mandatory = True})
					End If
					If data(i, SigneeFields.UseSignatureName) <> 0 Then
						d.Fields.Add(New SignerField() With {.Name = String.Format("signaturename{0}", j), .Type = FieldTypes.Text, .Mandatory = True})
					End If
                     ' XML-defined fields are appended after the fixed fields, and rows without
                     ' XML data add nothing.
                     If Not String.IsNullOrEmpty(data(i, SigneeFields.XmlData)) Then
                         Dim xmlFields = MapFields2Signer(data(i, SigneeFields.XmlData))
                         If Not xmlFields Is Nothing AndAlso xmlFields.Count > 0 Then
                             d.Fields.AddRange(xmlFields)
                         End If
                     End If
                   
                End If

                list.Add(d)
			Next
			Return list
		End Function
        ''' <summary>
        ''' Deserializes the XML into rows of named columns and keeps a row only when Tag and Type
        ''' are non-blank and Mandatory is exactly "0" or "1". Each kept row becomes one
        ''' SignerField, and the method returns Nothing for blank or unparsable XML.
        ''' </summary>
        Private Function MapFields2Signer(xmlData As String) As List(Of SignerField)
            If String.IsNullOrWhiteSpace(xmlData) Then Return Nothing

            Dim doc = Serializers.Xml2Object(Of table)(xmlData)
            If doc Is Nothing Then Return Nothing

            Dim fields As New List(Of Dictionary(Of String, SynergyRequestXMLDataColumns))

            Dim tag As Boolean
            Dim hasType As Boolean
            Dim mandatory As Boolean

            Dim fieldgroup As Boolean
            For Each row In doc.rows
                tag = False
                hasType = False
                mandatory = False
                fieldgroup = False

                Dim dictColumns As Dictionary(Of String, SynergyRequestXMLDataColumns) = New Dictionary(Of String, SynergyRequestXMLDataColumns)
                Dim l As String
                For Each column In row.columns
                    ' Keys are stored in lowercase, so the first column with a given name wins
                    ' regardless of case. The flag checks below use exact case, though, so a
                    ' column spelled "tag" is stored but does not set the Tag flag.
                    l = column.name.ToLower()
                    ' A "defaultkey" column, in any case, is skipped entirely.
                    If l <> "defaultkey" Then
                        If Not dictColumns.ContainsKey(l) Then
                            If column.name = "Tag" AndAlso Not String.IsNullOrWhiteSpace(column.value) Then
                                tag = True
                            ElseIf column.name = "Type" AndAlso Not String.IsNullOrWhiteSpace(column.value) Then

                                hasType = True
                            ElseIf column.name = "Mandatory" AndAlso Not String.IsNullOrWhiteSpace(column.value) Then

                                If column.value = "0" OrElse column.value = "1" Then
                                    mandatory = True
                                End If
                            ElseIf column.name = "FieldGroup" Then
                                fieldgroup = Not String.IsNullOrWhiteSpace(column.value)
                            End If

                            dictColumns.Add(l, New SynergyRequestXMLDataColumns With {
                                                                        .Name = column.name,
                                                                        .Value = column.value,
                                                                        .Type = column.type
                                                                               })

                        End If
                    End If
                Next

                ' Rows missing any of the three required columns are dropped silently.
                If tag AndAlso hasType AndAlso mandatory Then
                    fields.Add(dictColumns)
                End If
            Next

            Dim signerfields As New List(Of SignerField)
            For Each row In fields
                If Not row.ContainsKey("tag") Then Continue For
                If Not row.ContainsKey("type") Then Continue For
                Dim f = New SignerField() With {
                    .Name = row("tag").Value
                }

                ' Type "1" becomes Date and "3" becomes Checkbox. Types "0" and "2", and any other
                ' code, become Text.
                Select Case row("type").Value
                    Case "0"
                        f.Type = FieldTypes.Text
                    Case "1"
                        f.Type = FieldTypes.Date
                    Case "2"
                        f.Type = FieldTypes.Text
                    Case "3"
                        f.Type = FieldTypes.Checkbox
                        ' A checkbox without a FieldGroup gets "radiogroup", so all such
                        ' checkboxes of one signer share a single group.
                        If row.ContainsKey("fieldgroup") AndAlso Not String.IsNullOrWhiteSpace(row("fieldgroup").Value) Then
                            f.FieldGroup = row("fieldgroup").Value
                        Else
                            f.FieldGroup = "radiogroup"
                        End If

                    Case Else
                        f.Type = FieldTypes.Text
                End Select

                ' Only "0" and "1" reach this point, so "1" gives mandatory and "0" gives
                ' optional.
                f.Mandatory = row("mandatory").Value <> "0"

                signerfields.Add(f)
            Next

            Return signerfields

        End Function



		''' <summary>
		''' Maps codes 0 to 4 to languages. Any other code throws NotImplementedException, which
		''' aborts GetDossiersToCreate.
		''' </summary>
		Private Function MapLanguage(language As Integer) As Languages
			Select Case language
				Case 0 : Return Languages.Dutch
				Case 1 : Return Languages.French
				Case 2 : Return Languages.Polish
				Case 3 : Return Languages.Spanish
				Case 4 : Return Languages.English
				Case Else : Throw New NotImplementedException(String.Format("language {0} not implemented", language))
			End Select


		End Function

		''' <summary>
		''' The role code of FreeIntField_01: 0 signer, 1 CC, 2 DC, 3 approver; any other code throws.
		''' </summary>
		Private Function MapSignerRoles(role As Integer) As SignerRoles
			' The range check uses the enum's underlying values, so the cast keeps the numeric
			' code unchanged.
			If role < SignerRoles.Signer OrElse role > SignerRoles.Approver Then Throw New NotImplementedException(String.Format("role {0} not implemented", role))
			Return CType(role, SignerRoles)
		End Function

		''' <summary>
		''' The term unit is compared as text, because it comes from a text column: "0" is day, "1"
		''' week and "2" month; anything else throws.
		''' </summary>
		Private Function MapTermPeriod(term As String) As TermPeriods
			Select Case term
				Case "0" : Return TermPeriods.Day
				Case "1" : Return TermPeriods.Week
				Case "2" : Return TermPeriods.Month
				Case Else : Throw New NotImplementedException(String.Format("term {0} not implemented", term))
			End Select
		End Function

        ''' <summary>
        ''' The values index the columns of GetDataDossier, so the order must match its AppendSelect
        ''' calls exactly.
        ''' </summary>
        Private Enum DossierFields
            ID
            HID
            Description 'Dossier title
            DocumentID
            AttachmentConditions
            Attachment1
            Attachment2
            Attachment3
            Attachment4
            MailSubject
            MailBody
            SignOrder
            ExpiresInCount
            ExpiresInUnit
            RedirectURL 'The page returned to after signing
            ReadyToSent 'The request is only to be handled when this field is 1
            Connectie
        End Enum
        ''' <summary>
        ''' The order must match the AppendSelect calls in GetDataSignees; XmlData is the last
        ''' selected column.
        ''' </summary>
        Private Enum SigneeFields
			ID
			HID
			Description
			Name
			Email
			Mobile
			Role
			Authentication
			Language
			RedirectURL
			MailSubject
            MailMessage
            UseSignature
			UseInitials
			UseSignatureDate
			UseSignatureName
			RequestUploadDocuments
			UploadMessage
			Upload1Text
			Upload1Mandatory
			Upload2Text
			Upload2Mandatory
			Upload3Text
			Upload3Mandatory
            XmlData
        End Enum
        ''' <summary>
        ''' Matches the two columns selected in GetDataDocument: file name first, then content.
        ''' </summary>
        Private Enum DocumentFields
            FileName
            Body
        End Enum

        ''' <summary>
        ''' Parameters are numbered by position. Reading params.Count right after each Add gives the
        ''' 1-based number that each filter refers to.
        ''' </summary>
        Private Function GetDataDossier(Optional ID As String = "", Optional HID As Integer = 0) As Object
            Dim params As New List(Of Object)

            Dim ErrorFilterPos As Integer = -1

            ' The error type is added first, so when it is configured it is parameter 1 and the
            ' dossier type is parameter 2.
            If RequestType_Error > -1 Then
                params.Add(RequestType_Error)
                ErrorFilterPos = params.Count
            End If

            Dim q = New QueryBuilder(conn)
			With q
                .AppendSelect("a.ID")
                .AppendSelect("a.HID")
                .AppendSelect("a.Description")
                .AppendSelect("a.DocumentID")
                .AppendSelect("a.FreeGuidField_01 As AttachmentConditions")
                .AppendSelect("a.FreeGuidField_02 as Attachment1")
                .AppendSelect("a.FreeGuidField_03 As Attachment2")
                .AppendSelect("a.FreeGuidField_04 as Attachment3")
                .AppendSelect("a.FreeGuidField_05 As Attachment4")
                .AppendSelect("a.FreeTextField_01 as MailSubject")
                .AppendSelect("a.RequestComments As MailBody")
                .AppendSelect("a.FreeIntField_01 as SignOrder")
                .AppendSelect("a.FreeIntField_02 As ExpiresInCount")
                .AppendSelect("a.FreeTextField_02 as ExpiresInUnit")
                .AppendSelect("a.FreeTextField_03 as RedirectURL")
                .AppendSelect("a.FreeBoolField_01 as ReadyToSent")
                .AppendSelect("a.FreeIntField_05 as Connectie")

                .From = "Absences a"

                params.Add(RequestType_Dossier)
				.AppendWhereParameter("a.Type", params.Count)
                .AppendWhere("a.Status", ReqeustRecordStatuses.Inserted)
                ' In validation mode this filter is omitted, so requests that are not ready are
                ' loaded as well.
                If Not ValidationOnly Then .AppendWhere("a.FreeBoolField_01", 1)
                ' Only requests whose StartDate has already passed are returned.
                .AppendWhereUnsecure("a.StartDate <= getdate()")
                If Not String.IsNullOrWhiteSpace(ID) Then
					params.Add(ID)
					.AppendWhereParameter("a.ID", params.Count)
				ElseIf HID > 0 Then
					params.Add(HID)
					.AppendWhereParameter("a.HID", params.Count)
				End If

                If ErrorFilterPos > -1 Then
                    ' A dossier is kept when no error request references it through
                    ' FreeGuidField_01, or when such an error request exists with Status 4 and
                    ' FreeBoolField_01 = 1. Both placeholders use the same parameter number.
                    Dim ErrorFilter = String.Format("(
	not exists(select * from Absences err where err.Type = @P{0} and err.FreeGuidField_01 = a.ID)
	or
	exists(select * from Absences err where err.Type = @P{1} and err.Status = 4 and err.FreeGuidField_01 = a.ID and err.FreeBoolField_01 = 1)
)", ErrorFilterPos, ErrorFilterPos)
                    .AppendWhereUnsecure(ErrorFilter)
                End If

				' Dossiers are processed by start date, with HID breaking ties.
				.AppendOrderBy("a.StartDate, a.HID")
			End With
			Return conn.Query(q, params.ToArray())
		End Function

		''' <summary>
		''' Loads the signee requests linked to one dossier ID. Name, email and mobile come from the
		''' linked contact when one exists, then from the employee, and otherwise from the request's
		''' own free text fields.
		''' </summary>
		Private Function GetDataSignees(ID As String) As Object
			Dim params As New List(Of Object)

			Dim q = New QueryBuilder(conn)
			With q
				.AppendSelect("a.ID")
				.AppendSelect("a.HID")
				.AppendSelect("a.Description")
				.AppendSelect("case 
when cp.cnt_ID is not null then cp.FullName collate database_default 
when h.res_id is not null then h.fullname collate database_default 
else a.FreeTextField_02 collate database_default 
end as Name")
				' For employees, FreeBoolField_05 = 1 selects the mail address and the telnr_werk2
				' number; otherwise email and telnr_prv2 are used.
				.AppendSelect("case 
when cp.cnt_ID is not null then cp.cnt_email collate database_default 
when h.res_id is not null then case when a.FreeBoolField_05 = 1 then h.mail collate database_default else h.email collate database_default end 
else a.FreeTextField_03 collate database_default 
end as Email")
				.AppendSelect("case 
when cp.cnt_ID is not null then cp.cnt_f_mobile collate database_default 
when h.res_id is not null then case when a.FreeBoolField_05 = 1 then h.telnr_werk2 collate database_default else h.telnr_prv2 collate database_default end 
else a.FreeTextField_04 collate database_default 
end as Mobile")
				.AppendSelect("a.FreeIntField_01 as Role")
				.AppendSelect("a.FreeIntField_02 as Authentication")
				.AppendSelect("a.FreeIntField_03 as Language")
                .AppendSelect("a.FreeTextField_05 as RedirectURL")
                .AppendSelect("a.FreeTextField_01 as MailSubject")
                .AppendSelect("a.RequestComments as MailMessage")
				.AppendSelect("a.FreeTextField_10 as UseSignature")
				.AppendSelect("a.FreeTextField_11 as UseInitials")
				.AppendSelect("a.FreeTextField_12 as UseSignatureDate")
				.AppendSelect("a.FreeTextField_13 as UseSignatureName")
				.AppendSelect("a.FreeBoolField_01 as RequestUploadDocuments")
				.AppendSelect("a.FreeTextField_06 as UploadMessage")
				.AppendSelect("a.FreeTextField_07 as Upload1Text")
				.AppendSelect("a.FreeBoolField_02 as Upload1Mandatory")
				.AppendSelect("a.FreeTextField_08 as Upload2Text")
				.AppendSelect("a.FreeBoolField_03 as Upload2Mandatory")
				.AppendSelect("a.FreeTextField_09 as Upload3Text")
				.AppendSelect("a.FreeBoolField_04 as Upload3Mandatory")
				.AppendSelect("x.Data As XmlData")
				.From = "Absences a"

				.AppendFrom(JoinType.LeftJoin, "cicntp cp", "cp.cnt_id = a.CustomerContactID")
				' An EmpID of 0 is turned into NULL, so it never joins an employee row.
				.AppendFrom(JoinType.LeftJoin, "humres h", "h.res_id = case when a.EmpID = 0 then NULL else a.EmpID end")
				' XML field data is looked up by LineID when it is set, and otherwise by the
				' request's own ID.
				.AppendFrom(JoinType.LeftJoin, "XMLData x", "x.ID = IsNull(a.LineID, a.ID)")

				params.Add(RequestType_Signee)
				.AppendWhereParameter("a.Type", params.Count)
				.AppendWhere("a.Status", ReqeustRecordStatuses.Inserted)

				params.Add(ID)
				.AppendWhereParameter("a.RelatedRequestID", params.Count)

                ' This order sets the signer sequence and therefore the j numbering of field names
                ' in Map2Signers.
                .OrderBy = "a.FreeIntField_05, a.HID"
			End With
			Return conn.Query(q, params.ToArray())
		End Function

		''' <summary>
		''' A blank ID returns Nothing without running a query. Otherwise the query returns the
		''' discussion's attachments with the listed extensions, but only when the discussion has
		''' status "30", sorted by file name.
		''' </summary>
		Private Function GetDataDocument(ID As String) As Object
			If String.IsNullOrWhiteSpace(ID) Then Return Nothing
			Dim params As New List(Of Object)
            Dim q = New QueryBuilder(conn)
			With q
                .AppendSelect("a.AttachmentFileName, a.Attachment")

                .From = "BacoDiscussions bd"
                .AppendFrom(JoinType.Join, "Attachments a", "a.Entity = bd.ID")


                params.Add(ID)
				.AppendWhereParameter("bd.ID", params.Count)
                .AppendWhere("bd.Status", "30")
                .AppendWhere("a.AttachmentFileExtension", Operators.In, {"docx", "doc", "pdf", "xlsx"})
                .OrderBy = "a.AttachmentFileName"


			End With
            Return conn.Query(q, params.ToArray())
		End Function

	End Class


End Namespace
