' Fetches queued absence requests that are not yet in process, marks them in process, and builds
' Request objects with the employee's calendar user, the request type, HTML comments, attendees
' and attachments; if building fails, the same queue rows are set back to not in process and the
' error is rethrown. After sending, SetToProcessed is called to store the external ID and either
' delete each queue row or schedule it for a retry. ResetInProcess clears rows left in process.
' The helpers check whether an external ID is linked to a request and choose a reject mode. Both
' fields are set once in the constructor and used by every method.
Imports System.Text.RegularExpressions
Imports GarlaLix.General.Models
Imports GarlaLix.General.Models.Settings
Imports Exact.Data
Imports Exact.Core

Namespace Queries
Public Class RequestQuery

	''' <summary>
	''' Used to read settings and passed on to UserQuery and RequestTypesQuery.
	''' </summary>
	Private env As Exact.Core.Environment
	Private conn As EDLConnection

	''' <summary>
	''' Constructor.
	''' </summary>
	Public Sub New(ByRef env As Exact.Core.Environment, ByRef conn As EDLConnection)
		Me.env = env
		Me.conn = conn
	End Sub


#Region "Get / Set to processed"

	''' <summary>
	''' Haalt verzoeken op en verwijderd de nog niet verwerkte verzoeken van de queue (ze staan dan wel op "in process").
	''' </summary>
	Public Function GetRequestsToSend(Optional ForSpecificUser As Integer = 0) As List(Of Request)

		' The order of the selected columns sets the indexes in the Fields enum, so a column added
		' anywhere but the end shifts every index after it.
		Dim qb As New QueryBuilder(Me.conn)
		With qb
			' For queue actions 2 and 3 the queue's own ExchangeID comes first, with the request
			' record's as a fallback; other actions use only the request record's. The left join
			' means absences without a GarlaLixRequest row still come back, with a null
			' ExchangeID, MasterExchangeID and HTMLContent.
			.Select = "q.ID, a.ID, a.HID, a.Description, a.RequestComments, a.EmpID, h.mail, a.Type, a.StartDate, a.EndDate, a.Priority, a.Private, " _
					& "case when q.Action in (2, 3) then IsNull(q.ExchangeID, r.ExchangeID) else r.ExchangeID end as ExchangeID, a.Status, q.Action"
			.AppendSelect("dbo.GarlaLix_Appointment_Location(a.ID, a.Type) as Locatie") ' Change (adjustment)
			.AppendSelect("dbo.GarlaLix_Appointment_CreateTeams(a.ID, a.Type) as Teams")
			.AppendSelect("r.MasterExchangeID, r.HTMLContent")
			.From = "GarlaLixQueue q"
			.AppendFrom(JoinType.Inner, "Absences a", "a.ID = q.RequestID")
			.AppendFrom(JoinType.Left, "GarlaLixRequest r", "r.LinkID = a.ID")
			' The inner join drops absences whose EmpID has no humres row, so their queue rows are
			' never fetched here.
			.AppendFrom(JoinType.Inner, "humres h", "h.res_id = a.EmpID")
			.AppendWhere("q.InProcess", 0)
			If ForSpecificUser > 0 Then
				.AppendWhere("a.EmpID", ForSpecificUser)
			End If
			.OrderBy = "a.HID"
		End With

		' Rows come back as a two-dimensional array indexed by row and Fields. With no rows the
		' method returns Nothing, not an empty list, and marks nothing.
		Dim lRecords = Me.conn.Query(qb)
		If lRecords Is Nothing Then
			Return Nothing
		End If

		' The same ID set is used to mark the rows in process and, in the catch block, to reset
		' them.
		Dim lQueIDs As New List(Of Object)
		For i = 0 To UBound(lRecords)
			lQueIDs.Add(lRecords(i, Fields.QueID))
		Next

		' Zet de queues die opgehaald zijn op 'in process'.
		Dim ub As New UpdateBuilder(Me.conn)
		With ub
			.Table = "GarlaLixQueue"
			.AppendSetValue("InProcess", 1)
			.AppendWhere("ID", Operators.InList, lQueIDs.ToArray)
		End With
		' Marking runs before the Try, so the catch block can undo it for every fetched row if
		' building any request fails.
		Me.conn.Exec(ub)


		' Check de instelling om de aanvrager ook uit te nodigen
		Dim AanvragerUitnodigen As Boolean = env.Setting(SettingType.GeneralSetting, "GarlaLixCalendarInclRequestHID", 0) <> 0

		' Haal de gebruikers op die verzoeken mogen verzenden
		Dim lUsers As List(Of User) = New UserQuery(env, conn).GetUsersForCalendar(0)
		' An empty list gives every request ToProcess = False instead of throwing.
		If lUsers Is Nothing Then
			lUsers = New List(Of User)
		End If

		' Haal de aanvraag met full details op
		Dim lTypes As List(Of RequestType) = New RequestTypesQuery(env, conn).GetRequestTypes(-1)
		If lTypes Is Nothing Then
			lTypes = New List(Of RequestType)
		End If

		Dim lResult As List(Of Request) = New List(Of Request)
		Try
			For i = 0 To UBound(lRecords)

				Dim RequestDetails As New Request
				With RequestDetails
					.Description = lRecords(i, Fields.Description)
					.EmployeeEMail = lRecords(i, Fields.EmpMail)
					.EmployeeID = lRecords(i, Fields.EmpID)
					.EndDate = lRecords(i, Fields.EndDate)
					.ExchangeID = lRecords(i, Fields.ExchangeID)
					.MasterExchangeID = lRecords(i, Fields.MasterExchangeID)
					.QueAction = lRecords(i, Fields.QueAction)
					.QueId = lRecords(i, Fields.QueID)
					.RequestComments = lRecords(i, Fields.RequestComments)
					.RequestHID = lRecords(i, Fields.RequestHID)
					.RequestID = lRecords(i, Fields.RequestID)
					.RequestPriority = lRecords(i, Fields.Priority)
					.RequestPrivate = lRecords(i, Fields.Private)
					.RequestStatus = lRecords(i, Fields.Status)
					.RequestType = lRecords(i, Fields.Type)
					.StartDate = lRecords(i, Fields.StartDate)
					.Location = lRecords(i, Fields.Locatie) ' Change (adjustment)
					.TeamMeeting = lRecords(i, Fields.Teams) <> 0 ' Change (adjustment) 1 = yes, 2 = template 3/4 = private/public (alleen verzoeken), 0 = no
					.IsAllDayEvent = False

					' With no end date, the end is set to the start, and the 30-minute rule below
					' then applies; a start of 10:00 with no end becomes 10:00–10:30.
					If lRecords(i, Fields.EndDate) Is Nothing Then
						' Geen eind datum ingevuld, dus toch maar geen agendaitem
						RequestDetails.EndDate = RequestDetails.StartDate
					End If

					' Pas de eindtijd aan als het een hele dag betreft
					If RequestDetails.StartDate.Hour = 0 AndAlso RequestDetails.StartDate.Minute = 0 Then
						' An all-day request starts at 00:00 and ends at 23:00; the end moves to
						' midnight at the start of the next day, so an end of 3 March 23:00 becomes 4
						' March 00:00.
						If RequestDetails.EndDate.Hour = 23 AndAlso RequestDetails.EndDate.Minute = 0 Then
							RequestDetails.EndDate = RequestDetails.EndDate.Date.AddDays(1)
							RequestDetails.IsAllDayEvent = True
						End If
					End If

					' Een korte termijn afspraak
					If RequestDetails.StartDate = RequestDetails.EndDate Then
						' Example: start and end both 14:00 give an end of 14:30. An all-day
						' request does not get here, because its end has already moved to the next
						' day.
						RequestDetails.EndDate = RequestDetails.EndDate.AddMinutes(30)
					End If

					' Check of het verzoek verzonden mag worden
					.ToProcess = lUsers.Any(Function(x) x.Id = RequestDetails.EmployeeID)
					If .ToProcess Then
						' SingleOrDefault throws on duplicate IDs; the outer catch then resets the
						' whole batch.
						.User = lUsers.SingleOrDefault(Function(x) x.Id = RequestDetails.EmployeeID)
					End If

					' Change (adjustment)
					If .ToProcess Then
						.ToProcess = lTypes.Any(Function(x) x.ID = RequestDetails.RequestType)
						If .ToProcess Then
							.RequestTypeInfo = lTypes.SingleOrDefault(Function(x) x.ID = RequestDetails.RequestType)
						End If
					End If

					' With no external ID yet, the plain-text comments are wrapped as HTML. With
					' an ID, the stored HTMLContent is reused instead.
					If String.IsNullOrWhiteSpace(.ExchangeID) Then

						' RequestComments toevoegen
						If AanvragerUitnodigen Then
							If Not String.IsNullOrWhiteSpace(.RequestComments) Then
								.RequestComments += vbCrLf + vbCrLf + String.Format("<i>Verzoek: {0}</i>", Exact.Core.Tools.FormatHumanID(RequestDetails.RequestHID))
							Else
								.RequestComments = String.Format("<i>Verzoek: {0}</i>", Exact.Core.Tools.FormatHumanID(RequestDetails.RequestHID))
							End If
						End If

						If Not String.IsNullOrWhiteSpace(.RequestComments) Then
							' CR LF pairs are replaced first, then any lone CR; a lone LF is left
							' unchanged.
							.RequestComments = String.Format("<html><body>{0}</body></html>", .RequestComments.Replace(vbCrLf, "<br />").Replace(vbCr, "<br />"))
						Else
							' An empty string, not Nothing, when there are no comments.
							.RequestComments = ""
						End If

					Else

						' RequestComments toevoegen
						.RequestComments = lRecords(i, Fields.HTMLContent)

						If AanvragerUitnodigen Then
							' The case-insensitive check for "verzoek: " keeps the requester line
							' from being added again on each resend of stored HTML.
							If String.IsNullOrWhiteSpace(.RequestComments) Then
								.RequestComments = String.Format("<html><body><i>Verzoek: {0}</i></body></html>", Exact.Core.Tools.FormatHumanID(RequestDetails.RequestHID))
							ElseIf Not .RequestComments.ToLower.Contains("verzoek: ") Then
								' Voeg aanvrager toe aan request toe (voordat de body sluit)
								Dim bodyEndPos As Integer = .RequestComments.IndexOf("</body>")
								' IndexOf is case-sensitive and the insert needs a position above
								' 0, so HTML without a lowercase "</body>" after its first
								' character is left unchanged.
								If bodyEndPos > 0 Then
									Dim requestHidHTML As String = String.Format("<br /><br /><i>Verzoek: {0}</i>", Exact.Core.Tools.FormatHumanID(RequestDetails.RequestHID))
									.RequestComments = .RequestComments.Insert(bodyEndPos, requestHidHTML)
								End If
							End If
						End If

					End If

					'add contactpersons for request if needed
					If .RequestTypeInfo IsNot Nothing AndAlso .RequestTypeInfo.InviteLater Then
						' Attendees are loaded only for types with InviteLater; for other types
						' Contactpersons is Nothing, not an empty list.
						.Contactpersons = New List(Of Contactperson)
						Dim qb_contactpersons As New QueryBuilder(Me.conn)
						qb_contactpersons.Select = "a.Name, a.Email"
						qb_contactpersons.From = "GarlaLixRequestAttendees a"
						' Parameter 1 is bound to the RequestID passed to Query below; ordering by
						' RecordID fixes the attendee order.
						qb_contactpersons.AppendWhereParameter("a.LinkID", 1)
						qb_contactpersons.OrderBy = "a.RecordID"
						Dim lRecords_contactpersons = Me.conn.Query(qb_contactpersons, .RequestID)
						If lRecords_contactpersons IsNot Nothing Then
							For j = 0 To UBound(lRecords_contactpersons)
								' Rows without an email are skipped; a missing name is replaced by
								' the email.
								If String.IsNullOrWhiteSpace(lRecords_contactpersons(j, 1)) = False Then
									If String.IsNullOrWhiteSpace(lRecords_contactpersons(j, 0)) Then
										lRecords_contactpersons(j, 0) = lRecords_contactpersons(j, 1)
									End If
									.Contactpersons.Add(New Contactperson With {.FullName = lRecords_contactpersons(j, 0), .Mail = lRecords_contactpersons(j, 1)})
								End If
							Next
						End If
					Else
						.Contactpersons = Nothing
					End If

					' Haal de attachments op
					Dim attachments = Me.conn.QueryUnsecure("select AttachmentFileName, Attachment from Attachments where Entity = @P1 and EntityType = 4", .RequestID)
					If Not attachments Is Nothing Then
						.Attachments = New List(Of Attachment)
						For l = 0 To UBound(attachments)
							.Attachments.Add(New Attachment With {.FileName = attachments(l, 0), .Content = attachments(l, 1)})
						Next
					End If

				End With

				lResult.Add(RequestDetails)

				' Change (adjustment)
				If Not RequestDetails.RequestTypeInfo Is Nothing Then
					' The location is written back only when the type has a LocationField above 0;
					' that write swallows its own errors.
					If RequestDetails.RequestTypeInfo.LocationField.HasValue Then
						If RequestDetails.RequestTypeInfo.LocationField.Value > 0 Then
							' Update the request location field
							UpdateLocationInRequest(RequestDetails.RequestID, RequestDetails.RequestTypeInfo.LocationFieldName, RequestDetails.Location)
						End If
					End If
				End If

			Next
		Catch ex As Exception

			' Indien er een fout is, zet de queue weer actief
			lResult = Nothing
			' The partly built result is discarded and every fetched row becomes available again,
			' so the whole batch is picked up on a later call, including requests that were
			' already built.
			Dim ub_err As New UpdateBuilder(Me.conn)
			With ub_err
				.Table = "GarlaLixQueue"
				.AppendSetValue("InProcess", 0)
				.AppendWhere("ID", Operators.InList, lQueIDs.ToArray)
			End With
			Me.conn.Exec(ub_err)
			Throw
		End Try

		Return lResult

	End Function

	''' <summary>
	''' PropertyName is placed into the SQL as a column name, so only plain identifiers pass the
	''' regex; other names are skipped without notice, and any database error is ignored.
	''' </summary>
	Private Sub UpdateLocationInRequest(RequestID As String, PropertyName As String, Location As String)
		If String.IsNullOrWhiteSpace(PropertyName) = False AndAlso Regex.IsMatch(PropertyName, "^[A-Za-z_][A-Za-z0-9_]*$") Then
			Try
				' Dynamic sql, the column name must be a plain identifier
				Me.conn.ExecUnsecure(String.Format("update Absences set {0} = @P2 where ID = @P1", PropertyName), New Object() {RequestID, Location})
			Catch ex As Exception
				' Resource or column not found.... do nothing, continue
			End Try
		End If
	End Sub

	''' <summary>
	''' Zet de queue items op 'Processed'.
	''' </summary>
	Public Sub SetToProcessed(ByRef requests As List(Of Request))
		' Nothing is a no-op.
		If requests Is Nothing Then
			Return
		End If

		' Insert-or-update keyed on LinkID; a blank ExchangeID is stored as NULL.
		Dim sSQL = "if not exists(select * from GarlaLixRequest where LinkID = @P1)" & vbCrLf &
					vbTab & "insert into GarlaLixRequest(LinkID, ExchangeID) values(@P1, @P2)" & vbCrLf &
					"else" & vbCrLf &
					vbTab & "update GarlaLixRequest set ExchangeID = @P2 where LinkID = @P1"

		For Each request In requests

			' Opslaan externe id
			Dim oExchangeID As Object = If(String.IsNullOrWhiteSpace(request.ExchangeID), Nothing, request.ExchangeID)
			Me.conn.ExecUnsecure(sSQL, New Object() {request.RequestID, oExchangeID})

			' AndAlso binds tighter than OrElse, so the row is deleted when the request was
			' processed or was not meant to be sent. Otherwise RetryCount goes up, the error is
			' stored and InProcess goes back to 0, so the next GetRequestsToSend fetches the row
			' again.
			If request.ToProcess AndAlso request.Processed OrElse Not request.ToProcess Then
				' Request verwerkt of niet voor deze gebruiker
				Me.conn.ExecUnsecure("delete from GarlaLixQueue where ID = @P1", request.QueId)
			Else
				' Er ging iets mis, verhoog het aantal keer dat is verwerkt
				Me.conn.ExecUnsecure("update GarlaLixQueue set RetryCount = RetryCount + 1, LastError = @P2, InProcess = 0 where ID = @P1", New Object() {request.QueId, request.ErrorText})
			End If

		Next
	End Sub

	''' <summary>
	''' Reset Queues die op In Process staan
	''' </summary>
	Public Function ResetInProcess(Optional ForSpecificUser As Integer = 0) As Integer
		' The count is read before the reset, and the update runs only when it is positive; the
		' method returns that count.
		Dim Count As Integer

		If ForSpecificUser > 0 Then
			Count = Me.conn.QueryUnsecure("select count(*) from GarlaLixQueue q inner join Absences a on a.ID = q.RequestID where q.InProcess = 1 and a.EmpID = @P1", ForSpecificUser, CType(16, EDLQueryOptions))
			If Count > 0 Then
				Me.conn.ExecUnsecure("update q set q.InProcess = 0 from GarlaLixQueue q inner join Absences a on a.ID = q.RequestID where q.InProcess = 1 and a.EmpID = @P1", ForSpecificUser)
			End If
		Else
			Count = Me.conn.QueryUnsecure("select count(*) from GarlaLixQueue where InProcess = 1", Nothing, CType(16, EDLQueryOptions))
			If Count > 0 Then
				Me.conn.ExecUnsecure("update GarlaLixQueue set InProcess = 0 where InProcess = 1")
			End If
		End If
		Return Count
	End Function

#End Region


#Region "Helper functions"

	''' <summary>
	''' Geeft aan of het agendaitem van de exchange, is gelinked aan onze absence.
	''' Change (adjustment)
	''' </summary>
	Public Function IsGekoppeldAanExchangeID(ExchangeID As String) As Boolean
		' A blank ID returns False without a query.
		If String.IsNullOrWhiteSpace(ExchangeID) Then
			Return False
		End If

		' The case-sensitive collation on both sides means IDs that differ only in case do not
		' match. ExchangeID is checked first, then MasterExchangeID.
		If Me.conn.QueryUnsecure("select top 1 1 from GarlaLixRequest where ExchangeID collate Latin1_General_CS_AS = @P1 collate Latin1_General_CS_AS", ExchangeID, CType(16, EDLQueryOptions)) IsNot Nothing Then
			Return True
		End If

		Return Me.conn.QueryUnsecure("select top 1 1 from GarlaLixRequest where MasterExchangeID collate Latin1_General_CS_AS = @P1 collate Latin1_General_CS_AS", ExchangeID, CType(16, EDLQueryOptions)) IsNot Nothing
	End Function

	Public Enum RejectModes
		None = 0
		Delete = 1
		Reject = 2
	End Enum

	''' <summary>
	''' Returns None when no request record with an ExchangeID exists. An Editable of 0 gives
	''' Reject, and a NULL counts as 1. Otherwise the result is Delete only if the type invites
	''' contact persons (InviteContactperson or InviteLater) and at least one attendee row exists;
	''' in every other case it is None.
	''' </summary>
	Public Function GetRejectMode(ByVal RequestID As String) As RejectModes
		Dim oResult As Object = Me.conn.QueryUnsecure("select top 1 IsNull(Editable, 1) from GarlaLixRequest where LinkID = @P1 and ExchangeID is not null", RequestID, CType(16, EDLQueryOptions))
		If oResult Is Nothing Then
			Return RejectModes.None
		End If

		If oResult = 0 Then
			' Dit is een exchange
			Return RejectModes.Reject
		End If

		Dim oHasContactpersons As Object = Me.conn.QueryUnsecure("select case when IsNull(rt.InviteContactperson, 0) = 1 or IsNull(rt.InviteLater, 0) = 1 then 1 else 0 end from Absences a inner join GarlaLixRequestTypes rt on rt.LinkID = a.Type where a.ID = @P1", RequestID, CType(16, EDLQueryOptions))
		If oHasContactpersons > 0 Then

			Dim oHasUitgenodigd As Object = Me.conn.QueryUnsecure("select top 1 1 from GarlaLixRequestAttendees where LinkID = @P1", RequestID, CType(16, EDLQueryOptions))
			If oHasUitgenodigd IsNot Nothing Then
				' Dit is een verzoek met uitgenodigden
				Return RejectModes.Delete
			End If

		End If

		Return RejectModes.None
	End Function

#End Region

#Region "Fields"
	''' <summary>
	''' Values are array column indexes in the select order: QueID is 0 (q.ID), Locatie 15 and
	''' HTMLContent 18, the last appended column.
	''' </summary>
	Private Enum Fields
		QueID
		RequestID
		RequestHID
		Description
		RequestComments
		EmpID
		EmpMail
		Type
		StartDate
		EndDate
		Priority
		[Private]
		ExchangeID
		Status
		QueAction
		Locatie 'Change (adjustment)
		Teams 'Change (adjustment)
		MasterExchangeID
		HTMLContent
	End Enum
#End Region

End Class
End Namespace
