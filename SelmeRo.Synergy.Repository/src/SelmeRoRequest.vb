' Handles saving and deleting of two kinds of requests: a dossier request, and the signer requests
' linked to it through RelatedRequestID. It keeps them in step with a dossier held by the external
' signing service, whose id is stored in FreeTextField_15. On save, PerformProcess runs status
' handling for dossier requests, which cascades to their signer requests and can extend the remote
' sign term, or field validation for signer requests; it then copies the dossier title onto every
' linked signer request. On delete, a dossier request removes the remote dossier first, then its
' signer rows and itself in one transaction. Saves of other request types do nothing here, and
' their deletes use the standard DeleteRequest path.
Imports Exact.Data
Imports Exact.Repository
Imports Exact.Workflow
Imports Exact.Common
Imports System.Web
Imports Exact.Core
Imports SelmeRo.Synergy.General
Imports SelmeRo.Models
Imports SelmeRo.Application

Public Class SelmeRoRequest : Inherits GKErcBase

	''' <summary>
	''' Cache of the dossier request type number from settings; Nothing until RequestTypeDossier is
	''' first read, so the setting is fetched at most once per instance.
	''' </summary>
	Private mRequestTypeDossier As Integer?
	''' <summary>
	''' Cache of the signer request type number, filled on first read by RequestTypeSigner in the
	''' same way.
	''' </summary>
	Private mRequestTypeSigner As Integer?

	Public Overrides ReadOnly Property [GetDefault](PropName As String) As Object
		Get
			Return Nothing
		End Get
	End Property

	Public Overrides ReadOnly Property GetValidate(PropName As String) As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Sub PerformProcess(EditMode As EREditMode)
		' Any type other than the two configured ones leaves the save untouched. If a setting is
		' missing, both properties return -1, so only requests of type -1 would be processed.
		If Me.Value("Type") <> Me.RequestTypeDossier AndAlso Me.Value("Type") <> Me.RequestTypeSigner Then
			Exit Sub
		End If

		' Each request takes exactly one branch. The title sync below runs after either branch, so
		' it sees the fields as they stand after the type-specific checks.
		If Me.Value("Type") = Me.RequestTypeDossier Then
			Me.PerformProcess_Dossier()
		ElseIf Me.Value("Type") = Me.RequestTypeSigner Then
			Me.PerformProcess_Signer()
		End If

		Me.SynchDossierTitle()
	End Sub

	Private Sub PerformProcess_Dossier()
		'----------------------------------------------
		' Perform process dossier
		'----------------------------------------------

		If Me("FreeBoolField_01") AndAlso Me.Value("FreeBoolField_01") Then
			'----------------------------------------------
			' Fill dossier: convert xml to dossier
			'----------------------------------------------

			Dim createDossiers As List(Of Synergy.General.CreateDossier) = New Synergy.General.Queries.GetDossiersToCreate(Me.env, True).GetDossiersToCreate(Me.Value("ID").ToString, 0, True)

			' The request's data is read into dossier objects; a missing or empty result stops the
			' save with an exception before any status handling runs.
			If createDossiers Is Nothing OrElse createDossiers.Count = 0 Then
				Throw New Exception(Me.term.String(0, "Dossier niet gelezen!"))
			End If

			Try
				' Only the first dossier in the list is passed to the validator; it is written
				' back to the same list slot afterwards.
				Dim dossierValidate As Models.Create.Dossier = createDossiers(0).Dossier

				Synergy.General.Validators.DossierIsValid(Me.env, dossierValidate)

				createDossiers(0).Dossier = dossierValidate


			Catch ex As Exception
				Throw
			End Try

		End If

		' A rejected dossier cascades to its signers. The remote dossier is only deleted when
		' FreeTextField_15 holds a number, but the signer requests are rejected in either case.
		If Me("Status") AndAlso Me.Value("Status") = 2 Then
			'----------------------------------------------
			' Dossier rejected, delete dossier in Stiply, reject related signer requests
			'----------------------------------------------

			If Me.Value("FreeTextField_15") IsNot Nothing AndAlso IsNumeric(Me.Value("FreeTextField_15")) Then
				' The remote dossier is deleted before the signer ids are cleared. A failing
				' remote delete rethrows from DeleteDossier, so the signer requests keep their id.
				Me.DeleteDossier()
				Me.RemoveIDFromSignerRequests()
			End If

			'----------------------------------------------
			' Reject related signer requests
			'----------------------------------------------
			Me.RejectSignerRequests()
		End If

		' A deleted dossier gets the same remote delete and id clearing as a rejection, but its
		' signer requests keep their current status.
		If Me("Status") AndAlso Me.Value("Status") = 3 AndAlso Me.Value("FreeTextField_15") IsNot Nothing AndAlso IsNumeric(Me.Value("FreeTextField_15")) Then
			'----------------------------------------------
			' Dossier deleted, delete dossier in Stiply
			'----------------------------------------------
			Me.DeleteDossier()
			Me.RemoveIDFromSignerRequests()
		End If

		' Status 0 sets every linked signer request back to status 0 as well.
		If Me("Status") AndAlso Me.Value("Status") = 0 Then
			'----------------------------------------------
			' Dossier reopened, reopen all related signer requests
			'----------------------------------------------
			Me.ReopenSignerRequests()
		End If

		' Runs on every dossier save; ExtendSignTerm itself returns early unless the request is in
		' status 1 with a remote dossier id and a newly given extension date.
		Me.ExtendSignTerm()
	End Sub

	Private Sub DeleteDossier()
		' A blank FreeTextField_15 means no remote dossier exists, so nothing is deleted and no
		' error is raised.
		If String.IsNullOrWhiteSpace(Me.Value("FreeTextField_15")) = False Then
			Try
				'----------------------------------------------
				' Delete dossier in Stiply
				'----------------------------------------------
				Using stiply As StiplyClientHelper = StiplyClientHelper.Instance(Me.env)
					' The client is picked by FreeIntField_05, and the same choice is made again
					' in ExtendSignTerm.
					Using client As StiplyClient = stiply.GetClient(Me.Value("FreeIntField_05"), False)
						client.DeleteDossier(Me.Value("FreeTextField_15")).GetAwaiter().GetResult()
					End Using
				End Using

				'----------------------------------------------
				' Remove Stiply id from dossier request
				'----------------------------------------------
				With New Exact.Repository.BusinessComponent(Me.env, "Request")
					' The stored id is cleared through a separate component under an update lock,
					' so later saves see no remote dossier and skip the remote calls.
					.Edit(Me.Value("ID"), ERLockMode.WithUpdLock, EREditOptions.None)
					.Prop("FreeTextField_15").Value = ""
					.Update(False)
				End With
			Catch ex As Exception
				' The error is logged with the request ID and then rethrown, so the caller's save
				' or delete stops.
				Me.env.LogError(HttpContext.Current, "Error deleting dossier for request " & Me.Value("ID") & vbCrLf & ex.Message)
				Throw
			End Try
		End If
	End Sub

	Private Sub ReopenSignerRequests()
		' GetRelatedRequests returns Nothing when no signer request points at this dossier, and
		' then there is nothing to reopen.
		Dim RelatedRequests = Me.GetRelatedRequests()
		If RelatedRequests Is Nothing Then
			Exit Sub
		End If

		With New Exact.Repository.BusinessComponent(Me.env, "Request")
			For i As Integer = 0 To UBound(RelatedRequests)
				.Edit(RelatedRequests(i), ERLockMode.WithUpdLock, EREditOptions.None)
				.Prop("Status").Value = 0
				.Update(True)
			Next
		End With
	End Sub

	''' <summary>
	''' Clears the remote dossier id on every linked signer request, so they no longer refer to a
	''' dossier that has been deleted remotely.
	''' </summary>
	Private Sub RemoveIDFromSignerRequests()
		Dim RelatedRequests = Me.GetRelatedRequests()
		If RelatedRequests Is Nothing Then
			Exit Sub
		End If

		With New Exact.Repository.BusinessComponent(Me.env, "Request")
			For i As Integer = 0 To UBound(RelatedRequests)
				.Edit(RelatedRequests(i), ERLockMode.WithUpdLock, EREditOptions.None)
				.Prop("FreeTextField_15").Value = ""
				.Update(True)
			Next
		End With
	End Sub

	''' <summary>
	''' Sets each linked signer request to status 2 and clears its dossier id.
	''' </summary>
	Private Sub RejectSignerRequests()
		Dim RelatedRequests = Me.GetRelatedRequests()
		If RelatedRequests Is Nothing Then
			Exit Sub
		End If

		With New Exact.Repository.BusinessComponent(Me.env, "Request")
			For i As Integer = 0 To UBound(RelatedRequests)
				.Edit(RelatedRequests(i), ERLockMode.WithUpdLock, EREditOptions.None)
				.Prop("Status").Value = 2
				' Setting CSSelmeRoAllowRejection is what lets status 2 pass the check in
				' PerformProcess_Signer, which refuses a rejection without that flag.
				.Prop("CSSelmeRoAllowRejection").Value = True
				.Prop("FreeTextField_15").Value = ""
				' A failed update on one signer request is ignored here, so the loop still goes on
				' to reject the remaining requests.
				Try
					.Update(False)
				Catch ex As Exception
				End Try
			Next
		End With
	End Sub

	Private Sub PerformProcess_Signer()
		'----------------------------------------------
		' Perform process signer
		'----------------------------------------------
		If Me("Status") AndAlso Me.Value("Status") = 2 AndAlso Not Me.Value("CSSelmeRoAllowRejection") Then
			Throw New Exception(Me.term.String(0, "Afkeuren moet via het dossier verzoek gebeuren."))
		End If

		'----------------------------------------------
		' Validate request type
		'----------------------------------------------
		Me.ValidateSignerRequestType()
	End Sub

	''' <summary>
	''' Checks run only in status 0. The signer is taken from the first filled source, in this
	''' order: CustomerContactID, EmployeeID above 0, then the free-text name in FreeTextField_02.
	''' Each source needs its own email, and a mobile number when FreeIntField_02 is 1.
	''' </summary>
	Private Sub ValidateSignerRequestType()
		'----------------------------------------------
		' Validate signer request type
		'----------------------------------------------

		If Me.Value("Status") <> 0 Then
			Exit Sub
		End If

		'----------------------------------------------
		' Get signer info
		'----------------------------------------------
		If Me.Value("CustomerContactID") Is Nothing Then
			' An EmployeeID below 1 counts as empty, the same as Nothing.
			If Me.Value("EmployeeID") Is Nothing OrElse Me.Value("EmployeeID") < 1 Then
				If Me.Value("FreeTextField_02") Is Nothing Then
					'----------------------------------------------
					' At least one of the fields that contain signer info need to be filled
					'----------------------------------------------
					Throw New Exception(Me.term.String(0, "U dient 1 van de velden voor ondertekenaar te vullen."))
				End If
			End If
		End If

		If Me.Value("CustomerContactID") IsNot Nothing Then
			If Me.Value("CustomerContactEmail") Is Nothing Then
				'----------------------------------------------
				' Client contact email address is empty
				'----------------------------------------------
				Throw New Exception(Me.term.String(0, "E-mail adres bij de contactpersoon ontbreekt."))
			End If

			' Mobile numbers are read straight from the contact or employee table through
			' GetSingleValue, rather than from fields on the request.
			If Me.Value("FreeIntField_02") = 1 AndAlso String.IsNullOrWhiteSpace(Me.GetSingleValue("cicntp", "cnt_f_mobile", "cnt_id", Me.Value("CustomerContactID"))) Then
				'----------------------------------------------
				' Client contact mobile phone number is empty and request method is SMS
				'----------------------------------------------
				Throw New Exception(Me.term.String(0, "Mobiel nummer bij de contactpersoon ontbreekt."))
			End If
		ElseIf Me.Value("EmployeeID") IsNot Nothing AndAlso Me.Value("EmployeeID") > 0 Then
			' FreeBoolField_05 chooses whether the employee's business or private columns are
			' checked.
			If Me.Value("FreeBoolField_05") Then
				If String.IsNullOrWhiteSpace(Me.GetSingleValue("humres", "mail", "res_id", Me.Value("EmployeeID"))) Then
					'----------------------------------------------
					' Employee email address is empty
					'----------------------------------------------
					Throw New Exception(Me.term.String(0, "Zakelijk e-mail adres bij de medewerker ontbreekt."))
				End If

				If Me.Value("FreeIntField_02") = 1 AndAlso String.IsNullOrWhiteSpace(Me.GetSingleValue("humres", "telnr_werk2", "res_id", Me.Value("EmployeeID"))) Then
					'----------------------------------------------
					' Employee mobile phone number is empty and request method is SMS
					'----------------------------------------------
					Throw New Exception(Me.term.String(0, "Zakelijk mobiel nummer bij de medewerker ontbreekt."))
				End If
			Else
				If String.IsNullOrWhiteSpace(Me.GetSingleValue("humres", "email", "res_id", Me.Value("EmployeeID"))) Then
					'----------------------------------------------
					' Employee email address is empty
					'----------------------------------------------
					Throw New Exception(Me.term.String(0, "Prive e-mail adres bij de medewerker ontbreekt."))
				End If

				If Me.Value("FreeIntField_02") = 1 AndAlso String.IsNullOrWhiteSpace(Me.GetSingleValue("humres", "telnr_prv2", "res_id", Me.Value("EmployeeID"))) Then
					'----------------------------------------------
					' Employee mobile phone number is empty and request method is SMS
					'----------------------------------------------
					Throw New Exception(Me.term.String(0, "Prive mobiel nummer bij de medewerker ontbreekt."))
				End If
			End If
		ElseIf Me.Value("FreeTextField_02") IsNot Nothing Then
			If Me.Value("FreeTextField_03") Is Nothing Then
				'----------------------------------------------
				' Signer email address is empty
				'----------------------------------------------
				Throw New Exception(Me.term.String(0, "E-mail adres ontbreekt."))
			End If

			If Me.Value("FreeIntField_02") = 1 AndAlso Me.Value("FreeTextField_04") Is Nothing Then
				'----------------------------------------------
				' Signer mobile phone number is empty and request method is SMS
				'----------------------------------------------
				Throw New Exception(Me.term.String(0, "Mobiel nummer ontbreekt."))
			End If
		End If

		'----------------------------------------------
		' The request needs to be related to the dossier request
		'----------------------------------------------
		If Me.Value("RelatedRequestID") Is Nothing Then
			Throw New Exception(Me.term.String(0, "Dossier verzoek ontbreekt."))
		End If

		' The linked request must exist in Absences and carry the dossier type. A missing row and
		' a wrong type give different messages.
		Dim RelatedRequestType As Object = Me.conn.QueryUnsecure("select Type from Absences where ID = @P1", Me.Value("RelatedRequestID"), EDLQueryOptions.ThrowDuplicate, Nothing, -1)
		If RelatedRequestType Is Nothing Then
			Throw New Exception(Me.term.String(0, "Verplicht: Dossierverzoek"))
		ElseIf RelatedRequestType <> Me.RequestTypeDossier Then
			Throw New Exception(Me.term.String(0, "Dossier verzoek is het verkeerde verzoektype."))
		End If

		'----------------------------------------------
		' Validate documents
		'----------------------------------------------
		If Me.Value("FreeBoolField_01") Then
			'----------------------------------------------
			' Freefield 06 (Label voor te uploaden documenten) always required when uploading documents
			'----------------------------------------------
			If Me.Value("FreeTextField_06") Is Nothing Then
				Throw New Exception(Me.term.String(0, "Begeleidende tekst voor de te uploaden documenten ontbreekt."))
			End If

			' Labels are stored in lower case and trimmed before comparing, so "Contract " and
			' "contract" count as a duplicate.
			Dim documentLabels As List(Of String) = New List(Of String)

			If Me.Value("FreeTextField_07") IsNot Nothing Then
				'----------------------------------------------
				' Freefield 07 contains label for up to 3 documents, so no duplicates allowed
				'----------------------------------------------
				documentLabels.Add(Me.Value("FreeTextField_07").ToString.ToLower.Trim)
			End If

			If Me.Value("FreeTextField_08") IsNot Nothing Then
				'----------------------------------------------
				' Freefield 08 contains label for up to 3 documents (2 and 3), so no duplicates allowed
				'----------------------------------------------
				If documentLabels.Contains(Me.Value("FreeTextField_08").ToString.ToLower.Trim) Then
					Throw New Exception(Me.term.String(0, "De tekst voor Upload document 2 is reeds eerder gebruikt in dit verzoek."))
				End If
				documentLabels.Add(Me.Value("FreeTextField_08").ToString.ToLower.Trim)
			End If

			If Me.Value("FreeTextField_09") IsNot Nothing Then
				'----------------------------------------------
				' Freefield 09 contains label for document 3, so no duplicates allowed
				'----------------------------------------------
				If documentLabels.Contains(Me.Value("FreeTextField_09").ToString.ToLower.Trim) Then
					Throw New Exception(Me.term.String(0, "De tekst voor Upload document 3 is reeds eerder gebruikt in dit verzoek."))
				End If
				documentLabels.Add(Me.Value("FreeTextField_09").ToString.ToLower.Trim)
			End If

			' Labels must be filled from slot 1 upward. A label in slot 2 or 3 without slot 1 is
			' refused, and slot 3 without slot 2 is refused below.
			If Me.Value("FreeTextField_07") Is Nothing Then
				If Me.Value("FreeTextField_08") IsNot Nothing OrElse Me.Value("FreeTextField_09") IsNot Nothing Then
					'----------------------------------------------
					' When uploading documents, it is not allowed to upload 2 or 3 documents without uploading the first document
					'----------------------------------------------
					Throw New Exception(Me.term.String(0, "U dient de tekst voor Upload document 1 in te voeren."))
				End If
			End If

			If Me.Value("FreeTextField_08") Is Nothing AndAlso Me.Value("FreeTextField_09") IsNot Nothing Then
				'----------------------------------------------
				' When uploading documents, it is not allowed to upload 3 documents without uploading the second document
				'----------------------------------------------
				Throw New Exception(Me.term.String(0, "U dient de tekst voor Upload document 2 in te voeren."))
			End If
		End If
	End Sub

	Private Sub ExtendSignTerm()
		'----------------------------------------------
		' Extend sign term
		'----------------------------------------------

		If Me.Value("Status") <> 1 OrElse Me.Value("CSSelmeRoIgnoreUpdate") OrElse String.IsNullOrWhiteSpace(Me.Value("FreeTextField_15")) Then
			Exit Sub
		End If

		' Both Me(FreeDateField_01) and Me(FreeDateField_02) false means neither date counts for
		' this save.
		If Me("FreeDateField_01") = False AndAlso Me("FreeDateField_02") = False Then
			Exit Sub
		End If

		If Me.Value("FreeDateField_01") Is Nothing AndAlso Me.Value("FreeDateField_02") Is Nothing Then
			Exit Sub
		End If

		' Only one extension date may be given per save; the check needs both the Me(field) flag
		' and a value for each date.
		If Me("FreeDateField_01") AndAlso Me.Value("FreeDateField_01") IsNot Nothing AndAlso Me("FreeDateField_02") AndAlso Me.Value("FreeDateField_02") IsNot Nothing Then
			Throw New Exception("U kunt niet beide verlengdatums tegelijk gebruiken.")
		End If

		' The earliest allowed end date is worked out from StartDate, FreeTextField_02 and
		' FreeIntField_02 by Helpers.GetMinimumDateForExtension. After the branches below,
		' minimumDate holds the computed new end date.
		Dim minimumDate As Date = Helpers.GetMinimumDateForExtension(CDate(Me.Value("StartDate")), Me.Value("FreeTextField_02"), Me.Value("FreeIntField_02"))

		Dim extendToDate As Date? = Nothing
		Dim termIndex As Integer = 0

		If Me("FreeDateField_01") AndAlso Me.Value("FreeDateField_01") IsNot Nothing Then
			If CDate(Me.Value("FreeDateField_01")) < minimumDate Then
				Throw New Exception($"Termijn voor verlengen moet in de toekomst vallen, tussen {Me.env.FormatDateTime(minimumDate, DateTimeFormat.ShortDate)} en {Me.env.FormatDateTime(minimumDate.AddMonths(9), DateTimeFormat.ShortDate)}")
			End If

			extendToDate = CDate(Me.Value("FreeDateField_01"))
			termIndex = 1
		ElseIf Me.Value("FreeDateField_01") IsNot Nothing Then
			minimumDate = CDate(Me.Value("FreeDateField_01")).AddDays(1)
		End If

		If Me("FreeDateField_02") AndAlso Me.Value("FreeDateField_02") IsNot Nothing Then
			If CDate(Me.Value("FreeDateField_02")) < minimumDate Then
				Throw New Exception($"Termijn voor verlengen moet in de toekomst vallen, tussen {Me.env.FormatDateTime(minimumDate, DateTimeFormat.ShortDate)} en {Me.env.FormatDateTime(minimumDate.AddMonths(9), DateTimeFormat.ShortDate)}")
			End If

			extendToDate = CDate(Me.Value("FreeDateField_02"))
			termIndex = 2
		End If

		If extendToDate.HasValue Then
			' The day count includes both ends. Example: minimumDate Jan 10 and target Jan 14
			' gives 4 + 1 = 5 days.
			Dim extendDays As Double = (extendToDate.Value - minimumDate).TotalDays + 1

			Dim extendTerm As SelmeRo.Models.Update.ExtendTerm = New SelmeRo.Models.Update.ExtendTerm

			' Up to 9 days are sent as days; the new end date is minimumDate - 1 + count, so 5
			' days from Jan 10 ends on Jan 14, matching the target.
			If extendDays <= 9 Then
				extendTerm.TermPeriod = SelmeRo.Models.Enums.TermPeriods.Day
				extendTerm.TermCount = CInt(extendDays)

				minimumDate = minimumDate.AddDays(-1).AddDays(CDbl(extendTerm.TermCount))
			ElseIf Math.Ceiling(extendDays / 7) <= 9 Then
				extendTerm.TermPeriod = SelmeRo.Models.Enums.TermPeriods.Week
				extendTerm.TermCount = CInt(Math.Ceiling(extendDays / 7))

				minimumDate = minimumDate.AddDays(-1).AddDays(extendTerm.TermCount * 7)
			Else
				extendTerm.TermPeriod = SelmeRo.Models.Enums.TermPeriods.Month
				' Longer terms are sent in months, capped at 9. Example: 100 days gives CInt(3.33)
				' = 3 months, so the end date becomes minimumDate - 1 day + 3 months.
				extendTerm.TermCount = Math.Min(CInt(extendDays / 30), 9)

				minimumDate = minimumDate.AddDays(-1).AddMonths(extendTerm.TermCount)
			End If

			If extendTerm.TermCount > 9 Then
				extendTerm.TermCount = 9
			End If

			Using stiply As StiplyClientHelper = StiplyClientHelper.Instance(Me.env)
				Using client As StiplyClient = stiply.GetClient(Me.Value("FreeIntField_05"), False)
					Try
						' The remote term is extended first. The request is only updated after
						' that call succeeds, so a remote failure leaves the stored dates
						' unchanged.
						client.ExtendTermOfDossier(Me.Value("FreeTextField_15"), extendTerm).GetAwaiter().GetResult()

						' Switched to repository so we can prevent database locking
						With New Exact.Repository.BusinessComponent(Me.env, "Request")
							.Edit(Me.Value("ID"), ERLockMode.WithUpdLock, EREditOptions.None)
							.Prop("CSSelmeRoIgnoreUpdate").Value = True
							' termIndex is 1 or 2, so this writes the computed end date into
							' FreeDateField_01 or FreeDateField_02, whichever one was given.
							.Prop("FreeDateField_0" + termIndex.ToString).Value = minimumDate
							.Update(False)
						End With

					Catch ex As Exception
						' The message holds the remote dossier id and the formatted HumanID, so
						' the failing request can be found in the log.
						Dim message As String = $"Error extending dossier {Me.Value("FreeTextField_15")} (request: {Tools.FormatHumanID(Me.Value("HumanID"))}): {ex.Message}"
						Me.env.LogError(HttpContext.Current, message)
						Throw
					End Try
				End Using
			End Using
		End If
	End Sub

	''' <summary>
	''' Reads one column from one table, matching FieldNameWhere to FieldValue; a Nothing value is
	''' matched with IS NULL instead of an equality test.
	''' </summary>
	Private Function GetSingleValue(TableName As String, FieldName As String, FieldNameWhere As String, FieldValue As Object) As Object
		Dim q As Exact.Data.QueryBuilder = New Exact.Data.QueryBuilder(Me.conn)

		With q
			.Select = FieldName
			.From = TableName
			If FieldValue Is Nothing Then
				.AppendWhere(FieldNameWhere, Operators.IsNull, Nothing)
			Else
				.AppendWhere(FieldNameWhere, FieldValue)
			End If
		End With

		Return Me.conn.Query(q, Nothing, EDLQueryOptions.ThrowDuplicate, Nothing, -1)
	End Function

	''' <summary>
	''' Returns the IDs of signer-type rows in Absences whose RelatedRequestID is this request's ID.
	''' Callers treat Nothing as no matches and index the result as an array with UBound.
	''' </summary>
	Private Function GetRelatedRequests() As Object
		Dim q = New Exact.Data.QueryBuilder(Me.conn)

		With q
			.Select = "ID"
			.From = "Absences"
			.AppendWhereParameter("Type", 1)
			.AppendWhereParameter("RelatedRequestID", 2)
		End With

		Return Me.conn.Query(q, {Me.RequestTypeSigner, Me.Value("ID")}, EDLQueryOptions.IDs, Nothing, -1)
	End Function

	Public Overrides Sub PerformDelete()
		' Standard delete applies to other types, and to signer requests still in status 0; the
		' key fields are copied so DeleteRequest acts on this row.
		If (Me.Value("Type") <> Me.RequestTypeDossier AndAlso Me.Value("Type") <> Me.RequestTypeSigner) OrElse (Me.Value("Type") = Me.RequestTypeSigner AndAlso Me.Value("Status") = 0) Then
			' Request types other than dossier and signer, and signer requests in status 0, use
			' the standard delete with the key fields copied over.
			With New DeleteRequest()
				.Init(Me.env, ERComponentRelationType.DETAILHEADER, "")
				.ID = Me.Value("ID")
				.EntryGuid = Me.Value("EntryGuid")
				.OpportunityID = Me.Value("OpportunityID")
				.ProcessFlowTemplate = Me.Value("ProcessFlowTemplate")
				.Stage = Me.Value("Stage")
				.TimesheetAction = Me.Value("TimesheetAction")
				.Delete()
			End With
		ElseIf Me.Value("Type") = Me.RequestTypeSigner AndAlso Me.Value("Status") <> 0 Then
			' Signer requests past status 0 can only be removed along with their dossier request.
			Throw New Exception(Me.term.String(0, "Verwijderen van dit verzoek moet via het dossier verzoek gebeuren."))
		ElseIf Me.Value("Type") = Me.RequestTypeDossier Then
			'----------------------------------------------
			' Delete dossier in Stiply
			'----------------------------------------------
			Me.DeleteDossier()

			'----------------------------------------------
			' Delete related signer requests
			'----------------------------------------------

			Dim RelatedRequests = Me.GetRelatedRequests()

			' A single delete by ID is reused for each signer row and then for the dossier row
			' itself.
			Dim dl As DeleteBuilder = New DeleteBuilder(Me.conn)

			With dl
				.Table = "Absences"
				.AppendWhereParameter("ID", 1)
			End With

			' The signer rows and the dossier row are deleted together in this transaction; any
			' failure rolls all of them back. The remote dossier has already been deleted by then.
			Dim tr = Me.conn.CreateTransaction(IsolationLevel.ReadUncommitted)

			Try
				If RelatedRequests IsNot Nothing Then
					For i As Integer = 0 To UBound(RelatedRequests)
						Me.conn.Exec(dl, RelatedRequests(i), EDLQueryOptions.None, Nothing, -1)
					Next
				End If

				Me.conn.Exec(dl, Me.Value("ID"), EDLQueryOptions.None, Nothing, -1)

				tr.Commit()
			Catch ex As Exception
				tr.Rollback()
				Throw
			End Try
		End If
	End Sub

	''' <summary>
	''' Read from the standard settings on first use, with -1 when the setting is missing, then
	''' cached in mRequestTypeDossier.
	''' </summary>
	Private ReadOnly Property RequestTypeDossier As Integer
		Get
			If Me.mRequestTypeDossier Is Nothing Then
				Me.mRequestTypeDossier = Me.env.Setting(SettingType.Standard, "AlreTorSelmeRoReqTypeDossier", -1)
			End If

			Return Me.mRequestTypeDossier.Value
		End Get
	End Property

	''' <summary>
	''' Read and cached in the same way as RequestTypeDossier, from its own setting into
	''' mRequestTypeSigner.
	''' </summary>
	Private ReadOnly Property RequestTypeSigner As Integer
		Get
			If Me.mRequestTypeSigner Is Nothing Then
				Me.mRequestTypeSigner = Me.env.Setting(SettingType.Standard, "AlreTorSelmeRoReqTypeSigner", -1)
			End If

			Return Me.mRequestTypeSigner.Value
		End Get
	End Property

	''' <summary>
	''' Runs only in status 0. The title always comes from the dossier request, and it is copied
	''' onto every signer request linked to that dossier.
	''' </summary>
	Private Sub SynchDossierTitle()
		'----------------------------------------------
		' The description (title) between dossier and signer should be the same
		'----------------------------------------------
		If Me.Value("Status") <> 0 Then
			Exit Sub
		End If

		Dim description As String = Me.Value("Description")

		' A signer request takes the title of its dossier request, looked up by RelatedRequestID
		' and the dossier type; its own Description is not used.
		If Me.Value("Type") = Me.RequestTypeSigner Then
			description = Me.conn.QueryUnsecure("select Description from Absences where Type = @P1 and ID = @P2", {Me.RequestTypeDossier, Me.Value("RelatedRequestID")}, EDLQueryOptions.ThrowDuplicate, Nothing, -1)
		End If

		Dim updateQuery As UpdateBuilder = New UpdateBuilder(Me.conn)

		With updateQuery
			.Table = "Absences"
			.AppendSetValue("Description", description)
			.AppendWhereParameter("RelatedRequestID", 1)
			.AppendWhereParameter("Type", 2)
		End With

		' This is a direct table update. It sets the title on every signer request linked to
		' the same dossier request.
		Me.conn.Exec(updateQuery, {If(Me.Value("Type") = Me.RequestTypeDossier, Me.Value("ID"), Me.Value("RelatedRequestID")), Me.RequestTypeSigner}, EDLQueryOptions.None, Nothing, -1)
	End Sub

End Class
