' Stores Office 365 calendar events and mail messages as requests and documents through the
' "Request" and "BDDocument" business components, and writes queue and log rows.
' StoreCalendarItems matches each event to a request by Exchange ID, or on a first synchronisation
' by dates and subject. It then hands the event to HandleSynergyLeading, rejects the request
' through RejectRequest, or fills and saves it, followed by attachments, a workflow rebuild and
' attendees. A closing pass rejects series occurrences that were not reported. StoreEmailItems
' creates one document per mail and can create or reuse a request linked to it. InitEbc and
' InitRequestTypes must run before the components or the request type list are used; most lookups
' are cached per instance, but the date edit options cache is Shared.
Imports GarlaLix.General.Models
Imports GarlaLix.General.Models.Calendar
Imports GarlaLix.General.Models.Mail
Imports GarlaLix.General.Models.Settings
Imports GarlaLix.General.Queries
Imports Exact.Core
Imports Exact.Core.Free
Imports Exact.Data
Imports Exact.Documents.Common
Imports Exact.Repository
Imports Exact.Workflow
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Namespace Infra
	Public Class SynergyService
		' SynergyService stores the calendar items and e-mails received from Office 365 as requests and documents in Synergy.
		' For request types where Synergy is leading, changes made in Outlook are sent back to Outlook instead.

#Region "Class RequestFieldEditOptions"
		''' <summary>
		''' Per-status edit permissions for one date field of one request type, built by
		''' CanChangeDate from a RequestFieldOptions row. A default instance has every flag False,
		''' so no status may change the date. An instance built from a row always has Concept and
		''' Rejected set to True.
		''' </summary>
		Private Class RequestFieldEditOptions
			Public Property AllowEdit_Open As Boolean
			Public Property AllowEdit_Approved As Boolean
			Public Property AllowEdit_Realized As Boolean
			Public Property AllowEdit_Processed As Boolean
			Public Property AllowEdit_Concept As Boolean
			Public Property AllowEdit_Rejected As Boolean
			Public Property EditOption As Integer
		End Class
#End Region
#Region "Class FoundContacts"
		''' <summary>
		''' One match found by FillAccountAndContact: the contact field to fill with
		''' CustomerContactID and, when FieldIDCustomer has a value, the linked account field to
		''' fill with CustomerID. FieldIDCustomer stays Nothing when the contact field has no linked
		''' account field configured, so only the contact is written.
		''' </summary>
		Private Class FoundContacts
			Public Property FieldIDCustomer As Settings.AccountAndContactFields?
			Public Property FieldIDContact As Settings.AccountAndContactFields
			Public Property CustomerID As String
			Public Property CustomerContactID As String
		End Class
#End Region

		''' <summary>
		''' Selects which date field CanChangeDate checks; together with the request type it forms
		''' the key of the Shared edit options cache.
		''' </summary>
		Private Enum RequestFields As Integer
			StartDate = 0
			EndDate = 1
		End Enum

		Private ReadOnly logger As Logger
		''' <summary>
		''' Filled once by InitRequestTypes and never Nothing afterwards, because an empty result is
		''' replaced by an empty list; the Count checks in both FindRequestType overloads rely on
		''' that.
		''' </summary>
		Private RequesTypes As List(Of RequestType)
		''' <summary>
		''' One component instance is reused for every request of a run: each AddNew or Edit
		''' replaces the record it holds. braRequest in StoreCalendarItems and StoreEmailItems is
		''' just another reference to this object.
		''' </summary>
		Private ebcRequest As BusinessComponent = Nothing
		Private ebcDocument As BusinessComponent = Nothing
		Private DocToolsFunc As DocFunctionsInc = Nothing
		''' <summary>
		''' Both domains are stored lowercased by the constructor; FindContactByEmail compares them
		''' with lowercased addresses through EndsWith.
		''' </summary>
		Private EmailDomainCalendar As String = ""
		Private EmailDomainEmail As String = ""

		''' <summary>
		''' Supplies the settings environment (Env) and the database connection (Conn) used by every
		''' query, transaction and business component here.
		''' </summary>
		Private ReadOnly ctx As O365Context

		' Cache of the edit options of the date fields per request type
		Private Shared mCacheChangeDateForRequestType As New Dictionary(Of ValueTuple(Of Integer, RequestFields), RequestFieldEditOptions)

		''' <summary>
		''' Reads the two universal domain settings, defaulting to an empty string, and lowercases
		''' them once so later suffix checks need no case handling. The business components are not
		''' created here; InitEbc does that on first use.
		''' </summary>
		Public Sub New(ByRef ctx As O365Context, ByRef logger As Logger)
			Me.ctx = ctx
			Me.logger = logger
			EmailDomainCalendar = ctx.Env.Setting(SettingType.Universal, "GarlaLixCalEmailDomain", "")
			EmailDomainEmail = ctx.Env.Setting(SettingType.Universal, "GarlaLixEmailEmailDomain", "")
			EmailDomainCalendar = EmailDomainCalendar.ToLower()
			EmailDomainEmail = EmailDomainEmail.ToLower()
		End Sub
		''' <summary>
		''' Idempotent lazy creation of the request and document components and the document helper.
		''' Every public entry point that touches ebcRequest, ebcDocument or DocToolsFunc calls this
		''' first, because they stay Nothing until then.
		''' </summary>
		Private Sub InitEbc()
			If ebcRequest Is Nothing Then ebcRequest = New BusinessComponent(ctx.Env, "Request")
			If ebcDocument Is Nothing Then ebcDocument = New BusinessComponent(ctx.Env, "BDDocument")
			If DocToolsFunc Is Nothing Then DocToolsFunc = New DocFunctionsInc(ctx.Env)
		End Sub
		''' <summary>
		''' Loads the request type list once per instance; later calls do nothing.
		''' HandleSynergyLeading and StoreCalendarItems call it so FindRequestType never sees
		''' Nothing.
		''' </summary>
		Private Sub InitRequestTypes()
			If RequesTypes Is Nothing Then
				Dim qryRT As New RequestTypesQuery(ctx.Env, ctx.Conn)
				RequesTypes = qryRT.GetRequestTypes(-1)
				If RequesTypes Is Nothing Then RequesTypes = New List(Of RequestType)
			End If
		End Sub
		' Returns whether the request may be rejected now that the appointment is gone from Outlook.
		' Processed, realized and already rejected requests are never rejected.
		Private Function MagAfkeuren(status As Integer, requestType As Integer, startDate As DateTime?) As Boolean
			' 3=Verwerkt, 4=Gerealiseerd
			If status = 4 OrElse status = 3 Then Return False
			' 2=Afgekeurd
			If status = 2 Then Return False
			' Appointments that have not started yet may be rejected
			If startDate.HasValue AndAlso startDate.Value >= DateTime.Now Then Return True
			' Otherwise only requests of the default agenda type
			Dim DefAgendaType As Integer = ctx.Env.Setting(SettingType.Universal, "GarlaLixCalendarDefType", -1)
			' The setting defaults to -1 here, so when it is missing no type matches and past
			' appointments are not rejected. Example: status 0, start yesterday, type 7 and
			' setting 7 gives True; the same request with setting 9 gives False.
			Return DefAgendaType > -1 AndAlso requestType = DefAgendaType
		End Function
		' Rejects an appointment. If the request belongs to another employee by now, it is left untouched.
		' If the request may not be rejected, only the link with Exchange is cleared.
		Public Sub RejectRequest(ID As String, Optional ForEmployeeID As Integer = 0)
			' Reads a single row of the request; the result is indexed by column position 0 to 4
			' below. Nothing means the request no longer exists.
			Dim myHuidigeStatus = ctx.Conn.QueryUnsecure("select EmpID, Status, Type, StartDate, HID from Absences where ID = @P1", ID, CType(32, EDLQueryOptions))
			If myHuidigeStatus Is Nothing Then
				' Don't throw an exception - the request may already have been deleted/no longer exists (which means it is not our concern)
				Return
			End If
			' Database nulls are replaced by defaults: employee 0, status 0 (open), type -1 and no
			' start date. A missing start date means MagAfkeuren only allows rejection for the
			' default agenda type.
			Dim EmployeeID As Integer = If(myHuidigeStatus(0) Is Nothing, 0, CInt(myHuidigeStatus(0)))
			Dim Status As Integer = If(myHuidigeStatus(1) Is Nothing, 0, CInt(myHuidigeStatus(1)))
			Dim RequestType As Integer = If(myHuidigeStatus(2) Is Nothing, -1, CInt(myHuidigeStatus(2)))
			Dim StartDate As DateTime? = If(myHuidigeStatus(3) Is Nothing, CType(Nothing, DateTime?), CDate(myHuidigeStatus(3)))
			Dim HID As Integer = If(myHuidigeStatus(4) Is Nothing, 0, CInt(myHuidigeStatus(4)))
			' Does the request still belong to this employee?
			If ForEmployeeID > 0 AndAlso EmployeeID <> ForEmployeeID Then
				If Not logger Is Nothing Then logger.LogInfo($"Request {Tools.FormatHumanID(HID)} now belongs to another employee ({EmployeeID}); left untouched.")
				Return
			End If
			' Decided once and used by both the business component path and the RejectByUpdate
			' fallback, so both paths apply the same status rule.
			Dim mayReject As Boolean = MagAfkeuren(Status, RequestType, StartDate)
			If Not logger Is Nothing Then
				If mayReject Then
					logger.LogInfo($"Request {Tools.FormatHumanID(HID)}: appointment no longer in Outlook, rejecting the request.")
				Else
					logger.LogInfo($"Request {Tools.FormatHumanID(HID)}: appointment no longer in Outlook; only the link is cleared (status {Status}, start {StartDate}).")
				End If
			End If
			' Stays False when any step of the component path throws, which sends the request to
			' RejectByUpdate below.
			Dim businessComponentDidIt As Boolean = False
			Try
				' Try using the Business Component. This does not always work.
				InitEbc()
				' Edit opens the request for change; the status and link fields are then set and
				' saved in one Update, so a failure in any of them leaves the fallback to do the
				' whole job.
				ebcRequest.Edit(ID, ERLockMode.Edit, EREditOptions.None)
				If mayReject Then ebcRequest.Prop("Status").Value = 2 'Status Afgekeurd
				' Always clear the link with Exchange
				ebcRequest.Prop("GarlaLixExchangeID").Value = Nothing
				ebcRequest.Prop("GarlaLixMasterExchangeID").Value = Nothing
				' Set together with clearing both Exchange IDs, as StoreCalendarItems also does on
				' every save of a calendar request.
				ebcRequest.Prop("GarlaLixIgnore").Value = True
				ebcRequest.Update(False)
				businessComponentDidIt = True
			Catch ex As Exception
				If Not logger Is Nothing Then
					logger.LogError($"RejectRequest via business component failed for request {ID}; falling back to direct update", ex)
				End If
			End Try

			' Otherwise it comes back through the queue
			ctx.Conn.ExecUnsecure("delete from GarlaLixQueue where RequestID = @P1", ID)

			' Any exception from RejectByUpdate is rethrown to the caller; StoreCalendarItems
			' catches it and logs the deletion as failed with the message.
			If Not businessComponentDidIt Then
				' Do it ourselves without the business component
				Try
					RejectByUpdate(ID, mayReject)
				Catch ex As Exception
					' Just let it crash
					Throw
				End Try
			End If
		End Sub
		' Handle the rejection without going through business components
		Private Sub RejectByUpdate(ID As String, mayReject As Boolean)
			' Get the transaction
			Dim tran = ctx.Conn.CreateTransaction(IsolationLevel.ReadUncommitted)
			' The status update, link reset and workflow rebuild share one transaction: on any
			' failure everything is rolled back and the exception is rethrown.
			Try
				' The where clause guards the status again in SQL: even with mayReject True, a
				' request that is already processed (3) or realized (4) keeps its status. Example:
				' status 1 becomes 2, status 4 stays 4.
				If mayReject Then ctx.Conn.ExecUnsecure(String.Format("update Absences set Status = {0} where ID = @P1 and Status not in ({1}, {2})", 2, 3, 4), ID)
				' Editable = 1 is set on this path only. The business component path sets
				' GarlaLixIgnore instead.
				ctx.Conn.ExecUnsecure("update GarlaLixRequest set ExchangeID = null, MasterExchangeID = null, Editable = 1 where LinkID = @P1", ID)
				' The workflow is rebuilt from the changed status inside the same transaction, so
				' a rebuild failure also undoes the status change.
				RequestFunctions.RebuildWorkflow(ctx.Env, ID)
				tran.Commit()
			Catch ex As Exception
				tran.Rollback()
				Throw
			End Try
		End Sub
		''' <summary>
		''' Returns the loaded type with this ID, or a sentinel with ID -1 that callers test for.
		''' SingleOrDefault throws if the list holds two types with the same ID.
		''' </summary>
		Private Function FindRequestType(id As Integer) As RequestType
			If RequesTypes.Count > 0 AndAlso RequesTypes.Any(Function(x) x.ID = id) Then Return RequesTypes.SingleOrDefault(Function(x) x.ID = id)
			Return New RequestType() With {.ID = -1}
		End Function
		''' <summary>
		''' Three matching passes in fixed order, each over all categories before the next starts:
		''' full category against Description, then the part after "|" against DescriptionType, then
		''' the ShowAs value. The first hit wins. Without categories the ShowAs pass is never
		''' reached and the sentinel is returned.
		''' </summary>
		Private Function FindRequestType(categories As List(Of String), showas As String) As RequestType
			' Look for the appropriate synergy request type.
			If Not categories Is Nothing AndAlso categories.Count > 0 AndAlso RequesTypes.Count > 0 Then
				' Try the full category name
				For Each category In categories
					For Each requestType In RequesTypes
						' Case-insensitive comparison; the first category in the event's list that
						' matches any type wins, and among types the first in list order.
						If String.Compare(category, requestType.Description, True) = 0 Then
							Return requestType
						End If
					Next
				Next
				' Try the part of the category after the "|"
				Dim categoryType As String = ""
				For Each category In categories
					' A "|" at position 0 is not treated as a separator, so the whole category is
					' compared. Example: "Sales | Visit" is compared as "Visit"; "|Visit" stays
					' "|Visit".
					If category.IndexOf("|") > 0 Then
						categoryType = category.Substring(category.IndexOf("|") + 1).Trim()
					Else
						categoryType = category
					End If
					For Each requestType In RequesTypes
						If String.Compare(categoryType, requestType.DescriptionType, True) = 0 Then Return requestType
					Next
				Next
				' Try the ShowAs value of the appointment
				If Not String.IsNullOrWhiteSpace(showas) Then
					Dim forcedSynergyCategory As String = ""
					' ShowAs is compared case-sensitively. Only these three values map to a
					' letter; "free", "tentative" and anything else leave the type unresolved.
					If showas = "busy" Then
						forcedSynergyCategory = "B"
					ElseIf showas = "oof" Then
						forcedSynergyCategory = "O"
					ElseIf showas = "workingElsewhere" Then
						forcedSynergyCategory = "W"
					End If
					If forcedSynergyCategory <> "" Then
						If RequesTypes.Any(Function(x) x.ShowAs = forcedSynergyCategory) Then
							' When several types share the same ShowAs letter, the first in list
							' order is chosen.
							Return RequesTypes.Where(Function(x) x.ShowAs = forcedSynergyCategory).ToList().First()
						End If
					End If
				End If
			End If
			' Sentinel meaning "no type found"; StoreCalendarItems then uses the default agenda
			' type for new requests and keeps the stored type for existing ones.
			Return New RequestType() With {.ID = -1}
		End Function

		''' <summary>
		''' Processes one batch of events for one user. Per event it finds the linked request, lets
		''' HandleSynergyLeading claim it, handles removal or cancellation, registers series
		''' masters, and otherwise creates or updates the request. It then stores attachments,
		''' rebuilds the workflow when the type changed, and saves attendees. After the loop,
		''' occurrences of each series seen in the batch that are missing from it are rejected. An
		''' empty or Nothing batch returns at once, without any closing pass.
		''' </summary>
		Public Sub StoreCalendarItems(ByRef user As User, ByRef items As List(Of [Event].Event), SynchStartDate As DateTime, emaildomain As String)
			If items Is Nothing OrElse items.Count = 0 Then Return
			' Holds the linked request ID for the current event; Nothing or empty means a new
			' request will be created.
			Dim editeableRequestID As String
			Dim FoundRequestIDMode As Integer = 0
			InitEbc()
			InitRequestTypes()
			' Debug logging writes one GarlaLixDebugLog row per event, including its full JSON,
			' when the setting is nonzero.
			Dim logDebug As Boolean = ctx.Env.Setting(SettingType.Universal, "GarlaLixCalendarLogDebug", 0) <> 0
			Dim reqType As RequestType
			' Here the default agenda type defaults to 0, unlike MagAfkeuren where an unset
			' setting yields -1.
			Dim DefAgendaType As Integer = ctx.Env.Setting(SettingType.Universal, "GarlaLixCalendarDefType", 0)
			Dim anotherInstanceInWorkflow As Boolean
			Dim doCheckRequestType As Boolean = False
			' When nonzero, only requests still of the default agenda type get a new type from the
			' categories.
			Dim DontChangeType As Boolean = ctx.Env.Setting(SettingType.Universal, "GarlaLixCalendarDontChangeType", 0) <> 0
			' Per series master the IDs of the occurrences that are still in Outlook
			Dim foldersOrderedForProcessing As New Dictionary(Of String, List(Of String))
			' Exchange IDs of items kept by Synergy-leading handling; these are still in Outlook
			Dim synergyLeadingIds As New List(Of String)

			For Each itm In items
				' Reset per event, because only a type change on this event may trigger the
				' workflow rebuild after its save.
				doCheckRequestType = False
				' The collations make the ExchangeID comparison case-sensitive and
				' accent-sensitive on both sides, so IDs that differ only in letter case are
				' treated as different events.
				editeableRequestID = ctx.Conn.QueryUnsecure("select top 1 LinkID from GarlaLixRequest where ExchangeID collate Latin1_General_CS_AS = @P1 collate Latin1_General_CS_AS", itm.Id, CType(16, EDLQueryOptions))
				If editeableRequestID Is Nothing Then
					FoundRequestIDMode = 0
				Else
					' Mode 1 = een request gevonden op basis van ExchangeID
					' Mode 2 = een request gevonden op basis van datumaanduiding
					' Mode 3 = een request gevonden op basis van datumaanduiding én onderwerp
					FoundRequestIDMode = 1
				End If
				' Bij de eerste synchronisatie kunnen afspraken in Outlook al als request in Synergy bestaan.
				' Zoek deze op datum, maar alleen bij de eerste synchronisatie ('FirstSynch').
				If editeableRequestID Is Nothing AndAlso user.FirstSynch AndAlso (itm.Removed Is Nothing) Then
					' IsCancelled must be explicitly False; an event where it is Nothing is not
					' matched by date.
					If Not itm.IsCancelled Is Nothing AndAlso itm.IsCancelled = False Then
						' Find regardless of the subject
						Dim krRows = ctx.Conn.QueryUnsecure("select top 2 a.ID from humres h inner join Absences a on a.EmpID = h.res_id inner join AbsenceTypes t on t.ID = a.Type And t.UseInCalendar = 1 left join GarlaLixRequest r on r.LinkID = a.ID where h.res_id = @P1 and a.StartDate = @P2 and a.EndDate = @P3 and a.Status <> 2 and (r.LinkID Is null Or r.ExchangeID Is null Or r.ExchangeID = '')", New Object() {user.Id, itm.Start.AsDateTime, itm.End.AsDateTime}, CType(2048, EDLQueryOptions))
						If Not krRows Is Nothing Then
							' Found one exact row
							If UBound(krRows) = 0 Then
								editeableRequestID = CStr(krRows(0))
								FoundRequestIDMode = 2
							Else
								' Find including the subject
								krRows = ctx.Conn.QueryUnsecure("select top 2 a.ID from humres h inner join Absences a on a.EmpID = h.res_id inner join AbsenceTypes t on t.ID = a.Type And t.UseInCalendar = 1 left join GarlaLixRequest r on r.LinkID = a.ID where h.res_id = @P1 and a.StartDate = @P2 and a.EndDate = @P3 and a.Description = @P4 and a.Status <> 2 and (r.LinkID Is null Or r.ExchangeID Is null Or r.ExchangeID = '')", New Object() {user.Id, itm.Start.AsDateTime, itm.End.AsDateTime, itm.Subject}, CType(2048, EDLQueryOptions))
								If (Not krRows Is Nothing) AndAlso UBound(krRows) = 0 Then
									editeableRequestID = CStr(krRows(0))
									FoundRequestIDMode = 3
								End If
							End If
						End If
					End If
				End If
				' Logged before any handling, so the debug row shows how the request was found
				' even if processing later fails.
				If CBool(logDebug) Then
					StoreInLogDebugCalendar(user.EMail, editeableRequestID, FoundRequestIDMode, itm, SynchStartDate)
				End If

				' Check if the item is in Synergy already and Synergy is leading there
				If String.IsNullOrWhiteSpace(editeableRequestID) OrElse Not HandleSynergyLeading(user, itm, editeableRequestID) Then

					' Removed or cancelled appointments reject the linked request
					If (Not itm.Removed Is Nothing) OrElse (Not itm.IsCancelled Is Nothing AndAlso itm.IsCancelled = True) Then
						' A linked request is rejected and the event is logged as a delete;
						' success and failure both end this event's processing.
						If Not String.IsNullOrWhiteSpace(editeableRequestID) Then
							Try
								' RejectRequest leaves the request untouched when it now belongs
								' to another employee, yet the event is still logged as a
								' successful delete.
								RejectRequest(editeableRequestID, user.Id)
								StoreInLogCalendarDelete(user.EMail, editeableRequestID, itm, itm.Id)
								Continue For
							Catch ex As Exception
								Dim myMessage As String
								myMessage = $"RejectRequest went wrong: {ex.Message}"
								If Not ex.InnerException Is Nothing Then myMessage += ". " & ex.InnerException.Message
								StoreInLogCalendarDelete(user.EMail, editeableRequestID, itm, itm.Id, False, myMessage)
								Continue For
							End Try
						Else
							' Reject the occurrences of a removed series
							Dim editeableRequestIDOccurrence As String = ""
							' A removed or cancelled event without its own request is treated as a
							' series master: every non-rejected request whose MasterExchangeID
							' equals this event's ID is rejected one by one. A failure stops at
							' that occurrence and logs it.
							Try
								Dim myRowsOccurrence = ctx.Conn.QueryUnsecure("select a.ID from GarlaLixRequest r inner join Absences a (nolock) on r.LinkID = a.ID and a.Status <> 2 where r.MasterExchangeID = @P1", itm.Id, CType(2048, EDLQueryOptions))
								If Not myRowsOccurrence Is Nothing Then
									For i As Integer = 0 To UBound(myRowsOccurrence)
										editeableRequestIDOccurrence = CStr(myRowsOccurrence(i))
										Call RejectRequest(editeableRequestIDOccurrence, user.Id)
										StoreInLogCalendarDelete(user.EMail, editeableRequestIDOccurrence, itm, itm.Id)
									Next
								End If
								' Reached also when no occurrences were found, so a removed event
								' never falls through to request creation.
								Continue For
							Catch ex As Exception
								Dim myMessage As String
								myMessage = $"RejectRequest Occurrences went wrong: {ex.Message}"
								If Not ex.InnerException Is Nothing Then myMessage += ". " & ex.InnerException.Message
								StoreInLogCalendarDelete(user.EMail, editeableRequestIDOccurrence, itm, itm.Id, False, myMessage)
								Continue For
							End Try
						End If
					End If

					' Series masters are only registered, not stored as a request
					If Not String.IsNullOrWhiteSpace(itm.Type) AndAlso itm.Type = "seriesMaster" Then
						' A master gets an empty list if no occurrences of it arrive in this
						' batch. The closing pass then rejects every linked occurrence of that
						' series, except those claimed by HandleSynergyLeading.
						If Not foldersOrderedForProcessing.ContainsKey(itm.Id) Then foldersOrderedForProcessing.Add(itm.Id, New List(Of String))
						Continue For
					End If

					' Create or update the request
					Dim braRequest As BusinessComponent = ebcRequest
					If String.IsNullOrWhiteSpace(editeableRequestID) Then
						' Only new requests are skipped for a missing start or a start before
						' SynchStartDate; existing linked requests are updated whatever their
						' date.
						If itm.Start Is Nothing Then
							' If there is no Start date, skip! (Eg a canceled Task)
							Continue For
						Else
							' Do not create requests for appointments before the synchronisation start date
							If itm.Start.AsDateTime.Date < SynchStartDate.Date Then Continue For
						End If
						' A new request has no workflow yet; this False is also what makes
						' CanChangeDate's new-item branch the only one that applies.
						anotherInstanceInWorkflow = False
						reqType = FindRequestType(itm.Categories, itm.ShowAs)
						If reqType.ID = -1 Then
							' AddNew with a type; an unresolved category falls back to the default
							' agenda type.
							braRequest.AddNew("Type", DefAgendaType)
						Else
							braRequest.AddNew("Type", reqType.ID)
						End If
						braRequest.Prop("GarlaLixExchangeID").Value = itm.Id
					Else
						' Does the employee have a task in the workflow of this request?
						anotherInstanceInWorkflow = ctx.Conn.QueryUnsecure("select top 1 1 from RequestTasks (nolock) where RequestID = @P1 and EmpID = @P2", New Object() {editeableRequestID, user.Id}, CType(16, EDLQueryOptions)) IsNot Nothing
						braRequest.Edit(editeableRequestID, ERLockMode.Edit, EREditOptions.None)
						' Type is not always the same
						reqType = FindRequestType(itm.Categories, itm.ShowAs)
						' The default agenda type is always replaced by the type found from the
						' categories. Any other type only changes when
						' GarlaLixCalendarDontChangeType is off and the employee has a task in the
						' request's workflow. A type change sets doCheckRequestType, which
						' rebuilds the workflow after saving.
						If reqType.ID <> -1 AndAlso reqType.ID <> CInt(braRequest.Prop("Type").Value) Then
							' Example with default agenda type 10: a stored request of type 10
							' whose category now maps to type 12 becomes type 12. A stored type 11
							' only changes to 12 when the setting is off and the employee has a
							' task.
							If CInt(braRequest.Prop("Type").Value) = DefAgendaType Then
								' The default agenda type is always replaced by the type found
								braRequest.Prop("Type").Value = reqType.ID
								doCheckRequestType = True
							ElseIf Not DontChangeType Then
								If anotherInstanceInWorkflow Then
									' Allow changing the type, but rebuild the workflow afterwards
									braRequest.Prop("Type").Value = reqType.ID
									doCheckRequestType = True
								End If
							End If
						End If
					End If
					' Re-read from the type actually on the component, so location, priority,
					' hours sign and attendee handling follow the type being saved. A type missing
					' from the list yields the ID -1 sentinel with default property values.
					reqType = FindRequestType(CInt(braRequest.Prop("Type").Value))
					braRequest.Prop("EmployeeID").Value = user.Id
					braRequest.Prop("GarlaLixIgnore").Value = True
					' An empty subject becomes the series master's description for an occurrence,
					' otherwise a fixed text. The event object itself is changed, so the later log
					' rows show the filled subject.
					If String.IsNullOrWhiteSpace(itm.Subject) Then
						If itm.Type = "occurrence" AndAlso Not String.IsNullOrWhiteSpace(itm.SeriesMasterId) Then
							itm.Subject = FindMasterIDDescription(itm.SeriesMasterId)
						Else
							itm.Subject = "Outlook Appointment"
						End If
					End If
					braRequest.Prop("Description").Value = itm.Subject
					' The HTML is only written when both content and content type are present;
					' otherwise an existing request keeps its previous HTML content.
					If Not itm.Body Is Nothing AndAlso Not String.IsNullOrWhiteSpace(itm.Body.Content) AndAlso Not String.IsNullOrWhiteSpace(itm.Body.ContentType) Then braRequest.Prop("GarlaLixHTMLContent").Value = itm.Body.Content
					If Not String.IsNullOrWhiteSpace(itm.Sensitivity) AndAlso itm.Sensitivity = "private" Then braRequest.Prop("Private").Value = True Else braRequest.Prop("Private").Value = False
					' Only request types with a configured location field get the location; an
					' empty Outlook location clears the field instead of keeping the old value.
					If (Not reqType.LocationField Is Nothing) AndAlso (Not String.IsNullOrWhiteSpace(reqType.LocationFieldName)) Then
						If itm.Location Is Nothing OrElse String.IsNullOrWhiteSpace(itm.Location.DisplayName) Then
							braRequest.Prop(reqType.LocationFieldName).Value = Nothing
						Else
							braRequest.Prop(reqType.LocationFieldName).Value = itm.Location.DisplayName
						End If
					End If
					' "normal" and any other unexpected importance map to 3; types without
					' UsePriority keep their priority untouched.
					If (reqType.UsePriority AndAlso Not String.IsNullOrWhiteSpace(itm.Importance)) Then
						' 2=high, 3=medium, 4=low
						If itm.Importance = "high" Then
							braRequest.Prop("Priority").Value = 2
						ElseIf itm.Importance = "low" Then
							braRequest.Prop("Priority").Value = 4
						Else
							braRequest.Prop("Priority").Value = 3
						End If
					End If

					' For a new request both dates are always set. For an existing request they
					' are only set when the employee has a workflow task and the type's field
					' options allow editing in the current status.
					If CanChangeDate(editeableRequestID, anotherInstanceInWorkflow, CInt(braRequest.Prop("Type").Value), RequestFields.StartDate, CInt(braRequest.Prop("Status").Value)) Then braRequest.Prop("StartDate").Value = itm.Start.DateTime
					' The end date and hours share the start date's gate, but are checked
					' separately with the EndDate field options.
					If CanChangeDate(editeableRequestID, anotherInstanceInWorkflow, CInt(braRequest.Prop("Type").Value), RequestFields.EndDate, CInt(braRequest.Prop("Status").Value)) Then
						' Corrigeer de eindtijd als het een volledige dag afspraak is - deze mag niet op de dag volgend op de
						' volledige dag eindigen.
						If Not itm.IsAllDay Is Nothing AndAlso itm.IsAllDay Then
							' Example: an all-day event from Monday 00:00 to Tuesday 00:00 is
							' stored as ending Monday 00:00. Hours are not recalculated for
							' all-day events.
							braRequest.Prop("EndDate").Value = itm.End.AsDateTime.AddDays(-1)
						Else
							braRequest.Prop("EndDate").Value = itm.End.DateTime
							Dim Hours As Double = 0
							' Example: 09:00 to 10:30 gives 90 / 60 = 1.5 hours; for a type with
							' PlanAbsence and PlanAbsenceNegative both set it is stored as -1.5.
							Hours = (itm.End.AsDateTime - itm.Start.AsDateTime).TotalMinutes / 60
							If reqType.PlanAbsence AndAlso reqType.PlanAbsenceNegative Then Hours = Hours * -1
							braRequest.Prop("Hours").Value = Hours
						End If
					End If

					' ** Put together the attendees
					Dim Attendees As New List(Of [Event].Attendee)
					' Attendees are only collected for the default agenda type or for types with
					' InviteLater; for other types the list stays empty and SaveRequestAttendees
					' then removes stored attendees.
					If reqType.ID = DefAgendaType OrElse (Not reqType Is Nothing AndAlso reqType.InviteLater) Then
						' The organizer is an attendee when the user is not the organizer
						If itm.IsOrganizer = Nothing OrElse itm.IsOrganizer = False OrElse itm.IsOrganizer = False Then
							' The organizer is added with type "organizer" only when the user is
							' not the organizer and IsOrganizer has a value.
							If (Not itm.Organizer Is Nothing) AndAlso Not itm.IsOrganizer Is Nothing Then
								Attendees.Add(New [Event].Attendee() With {.EmailAddress = itm.Organizer.EmailAddress,
																   .Type = "organizer"})
							End If
						End If
						' *** Add the rest of the attendees (without the user and the organizer)
						If Not itm.Attendees Is Nothing AndAlso Not reqType.ExtraCustomerAndContactsFields Is Nothing Then
							Dim userEmail As String = user.EMail
							Dim xAttendees As List(Of [Event].Attendee) = itm.Attendees.Where(Function(x) String.Compare(x.EmailAddress.Address, userEmail, True) <> 0).ToList()
							If itm.IsOrganizer = Nothing OrElse itm.IsOrganizer = False OrElse itm.IsOrganizer = False Then
								If (Not itm.Organizer Is Nothing) AndAlso Not itm.IsOrganizer Is Nothing Then
									xAttendees = xAttendees.Where(Function(x) String.Compare(x.EmailAddress.Address, itm.Organizer.EmailAddress.Address, True) <> 0).ToList()
								End If
							End If
							If xAttendees.Count > 0 Then Attendees.AddRange(xAttendees)
						End If
						' ** Find the related customers and contacts
						If Attendees.Count > 0 Then
							' Fills customer and contact fields on the shared request component
							' before it is saved, so the matches are stored in the same Update.
							FillAccountAndContact(ebcRequest, Attendees, reqType)
						End If
					End If
					' **
					If itm.IsOrganizer IsNot Nothing Then
						If itm.Organizer IsNot Nothing AndAlso
							Not String.IsNullOrWhiteSpace(itm.Organizer.EmailAddress.Address) AndAlso
							itm.Organizer.EmailAddress.Address.EndsWith(emaildomain, StringComparison.InvariantCultureIgnoreCase) Then

							braRequest.Prop("GarlaLixEditable").Value = True
						Else
							braRequest.Prop("GarlaLixEditable").Value = itm.IsOrganizer.Value
						End If
					Else
						braRequest.Prop("GarlaLixEditable").Value = True
					End If

					' The database function returns the name of the field that marks a Teams
					' meeting (column 0), the value for an online meeting (column 1) and the value
					' otherwise (column 2). Only the first row is used, and nothing is set when
					' the field name is empty.
					If (Not reqType Is Nothing AndAlso reqType.ID > -1) Then
						' Only filled for an existing request
						Dim EntryIDPropertyUpdate As Object = Nothing
						' Nothing for a new request, so the function gets a null entry ID and
						' works from the request type alone.
						If (Not String.IsNullOrWhiteSpace(editeableRequestID)) Then EntryIDPropertyUpdate = editeableRequestID

						' Find the field that holds the Teams property and its values
						Dim Rows = ctx.Conn.QueryUnsecure("select * from dbo.GarlaLix_Appointment_IsTeamsProperty(@P1, @P2)", New Object() {EntryIDPropertyUpdate, reqType.ID})
						If (Not Rows Is Nothing) AndAlso (Not String.IsNullOrWhiteSpace(Rows(0, 0))) Then
							If (itm.IsOnlineMeeting) Then
								braRequest.Prop(CStr(Rows(0, 0))).Value = Rows(0, 1)
							Else
								braRequest.Prop(CStr(Rows(0, 0))).Value = Rows(0, 2)
							End If
						End If
					End If

					' Teams Join URL
					If Not itm.OnlineMeeting Is Nothing AndAlso Not String.IsNullOrWhiteSpace(itm.OnlineMeeting.JoinUrl) Then
						' Always written, so a meeting that lost its Teams link in Outlook also
						' loses the stored URL.
						braRequest.Prop("GarlaLixOnlineMeetingUrl").Value = itm.OnlineMeeting.JoinUrl
					Else
						braRequest.Prop("GarlaLixOnlineMeetingUrl").Value = Nothing
					End If

					' Occurrences and exceptions record their own ID under the master. This also
					' registers a master that did not itself arrive in the batch, so the closing
					' pass checks that series too.
					If (itm.Type = "occurrence" OrElse itm.Type = "exception") AndAlso Not String.IsNullOrWhiteSpace(itm.SeriesMasterId) Then
						If Not foldersOrderedForProcessing.ContainsKey(itm.SeriesMasterId) Then foldersOrderedForProcessing.Add(itm.SeriesMasterId, New List(Of String))
						foldersOrderedForProcessing(itm.SeriesMasterId).Add(itm.Id)
						' EntryGuid
						If braRequest.Prop("EntryGuid").Value Is Nothing Then braRequest.Prop("EntryGuid").Value = FindMasterID(itm.SeriesMasterId)
					End If

					If String.IsNullOrWhiteSpace(itm.SeriesMasterId) Then
						braRequest.Prop("GarlaLixMasterExchangeID").Value = Nothing
					Else
						braRequest.Prop("GarlaLixMasterExchangeID").Value = itm.SeriesMasterId
					End If

					' Set by whichever save attempt succeeds; attachments, workflow and attendees
					' are only processed after a successful save.
					Dim itmSaved As Boolean = False
					' *** Aanmaken van de request
					Try
						braRequest.Update(False)
						itmSaved = True
						If String.IsNullOrWhiteSpace(editeableRequestID) Then
							StoreInLogCalendarNew(user.EMail, itm, itm.Id)
						Else
							StoreInLogCalendarUpdate(user.EMail, editeableRequestID, itm, itm.Id)
						End If
					Catch ex As Exception
						' Fallback order for a new request: first retry with the default agenda
						' type, then keep that type and set status 5, which CanChangeDate handles
						' as concept. Only when all three saves fail is the creation logged as
						' failed.
						If String.IsNullOrWhiteSpace(editeableRequestID) Then
							' New request: try again with the default agenda type, then with status 5
							Try
								braRequest.Prop("Type").Value = DefAgendaType
								braRequest.Update(False)
								itmSaved = True
								StoreInLogCalendarNew(user.EMail, itm, itm.Id)
							Catch InnerEx As Exception
								Try
									braRequest.Prop("Status").Value = 5
									braRequest.Update(False)
									itmSaved = True
									StoreInLogCalendarNew(user.EMail, itm, itm.Id)
								Catch ex3 As Exception
									Dim errorMessage As String = ex3.Message
									If Not ex3.InnerException Is Nothing Then errorMessage += ". " + ex3.InnerException.Message
									logger.LogError($"Creating request failed for {itm.Subject} on {itm.Start.DateTime}: {errorMessage}")
									StoreInLogCalendarNew(user.EMail, itm, itm.Id, False, errorMessage)
								End Try
							End Try
						Else
							' Existing request: save an open or approved request again with status 5
							Try
								' An existing open (0) or approved (1) request is retried as
								' status 5; any other status is retried unchanged.
								If braRequest.Prop("Status").Value = 0 OrElse braRequest.Prop("Status").Value = 1 Then braRequest.Prop("Status").Value = 5
								braRequest.Update(False)
								itmSaved = True
								StoreInLogCalendarUpdate(user.EMail, editeableRequestID, itm, itm.Id)
							Catch ex2 As Exception
								Dim errorMessage As String = ex2.Message
								If Not ex2.InnerException Is Nothing Then errorMessage += ". " + ex2.InnerException.Message
								logger.LogError($"Updating request {Tools.FormatHumanID(ebcRequest.Prop("HumanID").Value)} failed: {errorMessage}")
								StoreInLogCalendarUpdate(user.EMail, editeableRequestID, itm, itm.Id, False, errorMessage)
							End Try
						End If
					End Try
					' Each step after the save is separately guarded: a failure while storing
					' attachments is logged but does not stop the workflow rebuild or the attendee
					' save.
					If itmSaved Then
						Try
							' Bewaar attachments
							SaveAttachments(CStr(braRequest.Prop("ID").Value), itm.Attachments)
						Catch ex As Exception
							If String.IsNullOrWhiteSpace(editeableRequestID) Then
								logger.LogError($"Storing attachments failed for {itm.Subject} on {itm.Start.DateTime}", ex)
							Else
								logger.LogError($"Storing attachments for request {Tools.FormatHumanID(ebcRequest.Prop("HumanID").Value)} failed", ex)
							End If
						End Try

						' Rebuild workflow (when Type got changed)
						If doCheckRequestType Then
							Try
								' Runs only after the save, so the rebuilt workflow uses the new
								' type that was stored.
								RequestFunctions.RebuildWorkflow(ctx.Env, braRequest.Prop("ID").Value)
							Catch ex As Exception
								logger.LogError($"Error rebuilding workflow for request {Tools.FormatHumanID(ebcRequest.Prop("HumanID").Value)}", ex)
							End Try
						End If

						' Bewaar Attendees
						SaveRequestAttendees(CStr(braRequest.Prop("ID").Value), Attendees)
					End If

					' The request ID is written back onto the event object so the caller can see
					' which request the event produced.
					If itmSaved Then itm.RequestID = CStr(braRequest.Prop("ID").Value)
					' Only the local reference is cleared; ebcRequest stays alive and is reused by
					' the next event.
					braRequest = Nothing
				Else
					' Events claimed by HandleSynergyLeading still count as present in Outlook, so
					' the closing pass must not reject their requests.
					synergyLeadingIds.Add(itm.Id)
				End If
			Next

			' Reject Occurrences and Exceptions that are no longer in Outlook
			If Not foldersOrderedForProcessing Is Nothing AndAlso foldersOrderedForProcessing.Count > 0 Then
				' For each series seen, linked requests that are not rejected and still carry an
				' Exchange ID are compared with the IDs reported in this batch. Example: stored
				' occurrences A, B and C of master M, batch holds A and C, so B's request is
				' rejected.
				For Each mast In foldersOrderedForProcessing
					Dim myMasterId As String = mast.Key
					Dim myIds As List(Of String) = mast.Value
					' The master ID comparison is case-sensitive, as in the Exchange ID lookup at
					' the start of the loop.
					Dim rrows = ctx.Conn.QueryUnsecure("select a.ID, r.ExchangeID from GarlaLixRequest r inner join Absences a (nolock) on r.LinkID = a.ID and a.Status <> 2 where r.MasterExchangeID collate Latin1_General_CS_AS = @P1 collate Latin1_General_CS_AS and r.ExchangeID is not null order by a.HID", myMasterId)
					If Not rrows Is Nothing Then
						Dim myExchangeID, myRequestID As String
						For i As Integer = 0 To UBound(rrows)
							myRequestID = CStr(rrows(i, 0))
							myExchangeID = CStr(rrows(i, 1))
							If Not myIds.Contains(myExchangeID) AndAlso Not synergyLeadingIds.Contains(myExchangeID) Then
								RejectRequest(myRequestID, user.Id)
							End If
						Next
					End If
				Next
			End If
		End Sub

		''' <summary>
		''' Decides whether a date field of a request may be overwritten from Outlook. New requests
		''' always may; existing requests only when the employee has a workflow task and the cached
		''' field options allow editing in the current status. Example: options (1, 0, 0, 0) for
		''' type 12 end date give True for status 0, False for status 1, True for status 5.
		''' </summary>
		Private Function CanChangeDate(requestID As String, IsInWorkflow As Boolean, requestType As Integer, field As RequestFields, status As Integer) As Boolean

			Dim isAllowed_RequestApprovalWorkflow As Boolean
			If String.IsNullOrWhiteSpace(requestID) Then
				'Dit item is nieuw
				isAllowed_RequestApprovalWorkflow = True
			Else
				If IsInWorkflow = False Then
					isAllowed_RequestApprovalWorkflow = False
				Else
					'Aanpassingen aan het item zijn geoorloofd als het veld in de huidige status mag worden aangepast

					Dim EditOptionsForType As RequestFieldEditOptions = Nothing

					' The cache is Shared and entries are never removed here, so later changes to
					' RequestFieldOptions are not seen by a running process once a type and field
					' pair is cached.
					If Not mCacheChangeDateForRequestType.TryGetValue(New ValueTuple(Of Integer, RequestFields)(requestType, field), EditOptionsForType) Then
						' Bepaal welk veld het is
						Dim fieldOption As Integer = -1
						If field = RequestFields.StartDate Then
							' RequestFieldOptions identifies the start date as field 6 and the end
							' date as field 8.
							fieldOption = 6
						ElseIf field = RequestFields.EndDate Then
							fieldOption = 8
						End If

						Dim sql As String = "select Edit_Open, Edit_Approved, Edit_Realized, Edit_Processed, EditOption_1
from RequestFieldOptions
where 
	RequestType = @P1
	and FieldID = @P2"
						Dim resultAccessRights = ctx.Conn.QueryUnsecure(sql, New Object() {requestType, fieldOption}, CType(32, EDLQueryOptions))
						' Without an options row the default instance is cached, which allows
						' editing in no status at all, not even concept.
						If resultAccessRights Is Nothing Then
							EditOptionsForType = New RequestFieldEditOptions
						Else
							' Every value other than 0 allows editing
							EditOptionsForType = New RequestFieldEditOptions() With {
						 .AllowEdit_Open = (resultAccessRights(0) <> 0),
						 .AllowEdit_Approved = (resultAccessRights(1) <> 0),
						 .AllowEdit_Realized = (resultAccessRights(2) <> 0),
						 .AllowEdit_Processed = (resultAccessRights(3) <> 0),
						 .AllowEdit_Concept = True,
						 .AllowEdit_Rejected = True,
						 .EditOption = CInt(resultAccessRights(4))}
						End If
						mCacheChangeDateForRequestType(New ValueTuple(Of Integer, RequestFields)(requestType, field)) = EditOptionsForType
					End If
					mCacheChangeDateForRequestType.TryGetValue(New ValueTuple(Of Integer, RequestFields)(requestType, field), EditOptionsForType)
					' Default
					If EditOptionsForType Is Nothing Then EditOptionsForType = New RequestFieldEditOptions

					' Status codes other than 0 to 5 never allow a date change.
					If status = 0 Then
						' Open
						isAllowed_RequestApprovalWorkflow = EditOptionsForType.AllowEdit_Open
					ElseIf status = 1 Then
						' Goedgekeurd
						isAllowed_RequestApprovalWorkflow = EditOptionsForType.AllowEdit_Approved
					ElseIf status = 2 Then
						' Afgekeurd
						isAllowed_RequestApprovalWorkflow = EditOptionsForType.AllowEdit_Rejected
					ElseIf status = 3 Then
						' Verwerkt
						isAllowed_RequestApprovalWorkflow = EditOptionsForType.AllowEdit_Processed
					ElseIf status = 4 Then
						' Gerealiseerd
						isAllowed_RequestApprovalWorkflow = EditOptionsForType.AllowEdit_Realized
					ElseIf status = 5 Then
						' Concept
						isAllowed_RequestApprovalWorkflow = EditOptionsForType.AllowEdit_Concept
					Else
						isAllowed_RequestApprovalWorkflow = False
					End If
				End If
			End If

			Return isAllowed_RequestApprovalWorkflow
		End Function
		''' <summary>
		''' Returns True when the event must not be processed normally; the caller then records its
		''' ID as still present. Only for request types marked SynergyLeading, and not for series
		''' masters or occurrences, which return False. Rejected requests are left alone; removed or
		''' cancelled events unlink the request and queue it as new. Events with different times
		''' queue an update, so Outlook gets the stored dates instead of the request taking
		''' Outlook's.
		''' </summary>
		Private Function HandleSynergyLeading(ByRef user As User, ByRef itm As [Event].Event, requestID As String) As Boolean
			InitRequestTypes()

			Dim request = ctx.Conn.QueryUnsecure("select a.Type, a.Status, a.StartDate, a.EndDate, a.HID from Absences a where a.ID = @P1", requestID)
			If (request Is Nothing) Then Return False
			' The query returns a two-dimensional result, so values are read as row 0 and column
			' index: type, status, start, end, HID.
			Dim requestTypeID As Integer = CInt(request(0, 0))
			Dim reqType As RequestType = FindRequestType(requestTypeID)
			' Only for request types for which Synergy is leading
			If Not reqType.SynergyLeading Then Return False

			If Not String.IsNullOrWhiteSpace(itm.Type) Then
				' Only "seriesMaster" and "occurrence" are handed back; "exception" and single
				' events are handled here.
				If itm.Type = "seriesMaster" OrElse itm.Type = "occurrence" Then
					' Handle these items normally
					Return False
				End If
			End If

			Dim myStatus As Integer = CInt(request(0, 1))
			Dim myHID As Object = request(0, 4)
			If myStatus = 2 Then
				' Rejected requests are left alone
				Return True
			End If

			' A cancellation flag of Nothing counts as not cancelled.
			If itm.Removed IsNot Nothing OrElse itm.IsCancelled.GetValueOrDefault() Then

				' Remove the ExchangeID to mark the request as "no longer in Outlook".
				' The request is not rejected, because Synergy is leading for this request type
				ctx.Conn.ExecUnsecure("update GarlaLixRequest set ExchangeID = null, MasterExchangeID = null where LinkID = @P1", requestID)
				' Instruct the outgoing queue to re-send the appointment so Outlook re-adds it
				QueueForSend(requestID, Settings.QueActions.[New])
				logger.LogInfo($"Request {Tools.FormatHumanID(myHID)}: appointment removed in Outlook, but Synergy is leading for this request type; it will be created again.")
				Return True
			End If

			' Without a stored start date no comparison is possible, so the event is only claimed
			' and nothing is queued.
			If request(0, 2) Is Nothing OrElse IsDBNull(request(0, 2)) Then
				' Startdate not set? No clues...
				Return True
			End If

			Dim mStart As Date = CDate(request(0, 2))
			Dim mEinde As Date? = Nothing
			If Not request(0, 3) Is Nothing AndAlso Not IsDBNull(request(0, 3)) Then mEinde = CDate(request(0, 3))

			' Check if the dates match
			If TijdenGelijk(itm, mStart, mEinde) Then Return True

			' Appointment in Exchange differs from the Synergy request. Because Synergy is leading, we update the appointment
			' in Outlook so they no longer differ, instead of changing the request itself.
			QueueForSend(requestID, Settings.QueActions.Update)
			logger.LogInfo($"Request {Tools.FormatHumanID(myHID)}: appointment changed in Outlook, but Synergy is leading for this request type; the request will be sent again.")
			Return True
		End Function

		''' <summary>
		''' Compares the event's times with a request's start and end. An event without start or end
		''' counts as equal. Example: a request from 00:00 to 23:00 on one day is read as all day
		''' and compared by date with an event from that day 00:00 to the next day 00:00. A request
		''' with equal start and end, such as 14:00–14:00, is compared as 14:00–14:30.
		''' </summary>
		Private Function TijdenGelijk(ByRef itm As [Event].Event, startDate As Date, endDate As Date?) As Boolean
			If itm.Start Is Nothing OrElse itm.End Is Nothing Then
				' Not provided - don't know how to check!
				Return True
			End If
			' Make a set of times based on the Synergy request itself
			Dim sStart As Date = startDate
			Dim sEinde As Date = If(endDate.HasValue, endDate.Value, startDate)
			Dim sAllDay As Boolean = False
			' The all-day pattern needs the end at exactly 23:00 with minute 0; 23:59 is treated
			' as a timed request.
			If sStart.Hour = 0 AndAlso sStart.Minute = 0 AndAlso sEinde.Hour = 23 AndAlso sEinde.Minute = 0 Then
				sEinde = sEinde.AddDays(1)
				sAllDay = True
			ElseIf sStart = sEinde Then
				sEinde = sEinde.AddMinutes(30)
			End If
			Dim iStart As Date = itm.Start.AsDateTime
			Dim iEinde As Date = itm.End.AsDateTime

			' When either side is all day only the calendar dates count; otherwise start and end
			' must match to the tick.
			If (sAllDay OrElse (Not itm.IsAllDay Is Nothing AndAlso itm.IsAllDay)) Then
				Return (iStart.Date = sStart.Date AndAlso iEinde.Date = sEinde.Date)
			Else
				Return (iStart = sStart AndAlso iEinde = sEinde)
			End If
		End Function

		''' <summary>
		''' Reuses the pending queue entry of this request that is not yet in process by only
		''' changing its action, so one request never gets two waiting entries. An entry already
		''' being processed is left alone and a new row is inserted. The insert selects from
		''' Absences, so an unknown request ID inserts nothing.
		''' </summary>
		Private Sub QueueForSend(requestID As String, action As Settings.QueActions)
			Dim queueID = ctx.Conn.QueryUnsecure("select top 1 ID from GarlaLixQueue where RequestID = @P1 and InProcess = 0", requestID, CType(16, EDLQueryOptions))
			If Not queueID Is Nothing Then
				' Set the action type only
				ctx.Conn.ExecUnsecure("update GarlaLixQueue set Action = @P2 where ID = @P1", New Object() {queueID, CInt(action)})
			Else
				' Insert a new queue item
				ctx.Conn.ExecUnsecure("insert into GarlaLixQueue(RequestID, RequestHID, Action, InProcess, SysCreated) select a.ID, a.HID, @P2, 0, getdate() from Absences a where a.ID = @P1", New Object() {requestID, CInt(action)})
			End If
		End Sub
		' Cache for the EntryGuid of the series masters
		Private mCacheSerieMasterID As Dictionary(Of String, Guid)
		'Zoekt bij een occurrence de EntryGuid van de serie op (de Master)
		Private Function FindMasterID(MasterID As String) As Guid
			' Two lookups, both case-sensitive: first a request linked to the master itself, then
			' any request linked to another occurrence of the series. When neither exists a new
			' Guid is made and cached, so all occurrences of that series in this run share it.
			If mCacheSerieMasterID Is Nothing Then mCacheSerieMasterID = New Dictionary(Of String, Guid)
			If Not mCacheSerieMasterID.ContainsKey(MasterID) Then
				' Look for the master itself first, then for another occurrence of the series
				Dim myEntryID As Object = ctx.Conn.QueryUnsecure("select top 1 a.EntryGuid from GarlaLixRequest r (nolock) inner join Absences a (nolock) on a.ID = r.LinkID where r.ExchangeID is not null and r.ExchangeID collate Latin1_General_CS_AS = @P1 collate Latin1_General_CS_AS", MasterID, CType(16, EDLQueryOptions))
				If myEntryID Is Nothing Then
					myEntryID = ctx.Conn.QueryUnsecure("select top 1 a.EntryGuid from GarlaLixRequest r (nolock) inner join Absences a (nolock) on a.ID = r.LinkID where r.MasterExchangeID is not null and r.MasterExchangeID collate Latin1_General_CS_AS = @P1 collate Latin1_General_CS_AS", MasterID, CType(16, EDLQueryOptions))
				End If
				If myEntryID Is Nothing Then
					myEntryID = Guid.NewGuid()
				Else
					myEntryID = Guid.Parse(myEntryID.ToString())
				End If

				mCacheSerieMasterID.Add(MasterID, myEntryID)
			End If
			Return mCacheSerieMasterID(MasterID)
		End Function


		' Cache for the Subject of the series
		Private mCacheSerieMasterIDDescription As Dictionary(Of String, String)
		'Zoekt bij een occurrence de omschrijving van de serie op
		Private Function FindMasterIDDescription(MasterID As String) As String
			' Same lookup order as FindMasterID. A blank description falls back to the fixed
			' appointment text, and that fallback is cached too, so later occurrences of the
			' series in this run get it without querying again.
			If mCacheSerieMasterIDDescription Is Nothing Then mCacheSerieMasterIDDescription = New Dictionary(Of String, String)
			If Not mCacheSerieMasterIDDescription.ContainsKey(MasterID) Then
				Dim myDescription As Object = ctx.Conn.QueryUnsecure("select top 1 a.Description from GarlaLixRequest r (nolock) inner join Absences a (nolock) on a.ID = r.LinkID where r.ExchangeID is not null and r.ExchangeID collate Latin1_General_CS_AS = @P1 collate Latin1_General_CS_AS", MasterID, CType(16, EDLQueryOptions))
				If String.IsNullOrWhiteSpace(myDescription) Then
					myDescription = ctx.Conn.QueryUnsecure("select top 1 a.Description from GarlaLixRequest r (nolock) inner join Absences a (nolock) on a.ID = r.LinkID where r.MasterExchangeID is not null and r.MasterExchangeID collate Latin1_General_CS_AS = @P1 collate Latin1_General_CS_AS", MasterID, CType(16, EDLQueryOptions))
				End If
				If String.IsNullOrWhiteSpace(myDescription) Then
					myDescription = "Outlook Appointment"
				End If
				mCacheSerieMasterIDDescription.Add(MasterID, CStr(myDescription))
			End If
			Return mCacheSerieMasterIDDescription(MasterID)
		End Function
		''' <summary>
		''' Replaces the stored attendee list: delete and insert run in one transaction, so an empty
		''' or Nothing list clears all attendees. Any failure, including an unparsable status time,
		''' rolls back and is only logged, leaving the previous list in place.
		''' </summary>
		Private Sub SaveRequestAttendees(RequestID As String, Attendees As List(Of [Event].Attendee))
			' Remove this and add all over again
			Dim MyTransaction As EDLTransaction = ctx.Conn.CreateTransaction(IsolationLevel.ReadUncommitted)
			Try
				ctx.Conn.ExecUnsecure("delete from GarlaLixRequestAttendees where LinkID = @P1", RequestID)
				If Not Attendees Is Nothing AndAlso Attendees.Count > 0 Then
					For Each itmAttendee In Attendees
						Dim builder As New InsertBuilder(ctx.Conn)
						With builder
							.Table = "GarlaLixRequestAttendees"
							.AppendField("LinkID", RequestID)
							.AppendField("Email", itmAttendee.EmailAddress.Address)
							.AppendField("Name", itmAttendee.EmailAddress.Name)
							.AppendField("Type", itmAttendee.Type)
							If (Not itmAttendee.Status Is Nothing) Then
								.AppendField("Status", itmAttendee.Status.Response)

								If Not String.IsNullOrWhiteSpace(itmAttendee.Status.Time) Then
									Dim myDate As Date = CType(itmAttendee.Status.Time, Date)
									' DateTime.MinValue has year 1, so an unset response time is
									' not stored.
									If myDate.Year > 1 Then .AppendField("StatusTime", myDate)
								End If
							End If
						End With
						ctx.Conn.Exec(builder)
					Next
				End If
				MyTransaction.Commit()
			Catch ex As Exception
				MyTransaction.Rollback()
				logger.LogError($"Error storing attendees for request {RequestID}", ex)
			End Try
		End Sub
		' Determine the account and contact from the attendees and fill them on the request
		Private Sub FillAccountAndContact(ByRef ebc As BusinessComponent, ByRef attendees As List(Of [Event].Attendee), ByRef criteria As RequestType)
			' The contact fields of the request type are matched with the e-mail addresses
			' of the attendees. The account and contact found are stored in the fields of
			' the business component.

			If attendees Is Nothing OrElse attendees.Count = 0 Then Exit Sub
			' Both checks log an error and return without changing the request.
			If criteria Is Nothing Then
				logger.LogError($"FillAccountAndContact: criteria is nothing")
				Exit Sub
			End If
			If criteria.ExtraCustomerAndContactsFields Is Nothing Then
				logger.LogError($"FillAccountAndContact: criteria.ExtraCustomerAndContactsFields is nothing")
				Exit Sub
			End If

			' Addresses are lowercased and deduplicated, so an attendee listed twice with
			' different casing is matched only once.
			Dim myAttendeeList As New List(Of String)
			Dim myListFilled As New List(Of String)
			For Each a As [Event].Attendee In attendees
				If a.EmailAddress IsNot Nothing AndAlso (Not String.IsNullOrWhiteSpace(a.EmailAddress.Address)) AndAlso (Not myAttendeeList.Contains(a.EmailAddress.Address.ToLower())) Then
					myAttendeeList.Add(a.EmailAddress.Address.ToLower())
				End If
			Next
			If myAttendeeList.Count = 0 Then Exit Sub
			Dim myUseCriteriaCustomerField As Settings.AccountAndContactFields? = Nothing

			' Eerst wordt gekeken of een contact dat al op de request staat een van de deelnemers is,
			' daarna wordt het contact op e-mailadres gezocht.

			Dim myListFoundContacts As New List(Of FoundContacts)
			' First pass: a contact field that already holds a contact keeps it when that
			' contact's e-mail equals one of the attendee addresses. Each attendee address can
			' confirm at most one field, and each field takes the first matching attendee.
			For Each itmCoRe In criteria.ExtraCustomerAndContactsFields.Values.Where(Function(x) x.RefType = RequestTypeContacts.RefTypes.Contact)
				Dim myContactID As String = ebc.Prop(itmCoRe.FieldID.ToString()).Value
				If Not myContactID Is Nothing Then
					For Each AttendeeEmail In myAttendeeList
						If Not myListFilled.Contains(AttendeeEmail) Then
							Dim rcontacts = ctx.Conn.QueryUnsecure("select top 1 cmp_wwn, cnt_id from cicntp where cnt_id = @P1 and cnt_email is not null and cnt_email = @P2", New Object() {myContactID, AttendeeEmail}, CType(32, EDLQueryOptions))
							If Not rcontacts Is Nothing Then
								' Zet de firmaID en het contactID
								myUseCriteriaCustomerField = Nothing
								If itmCoRe.LinkedAccountField.HasValue AndAlso criteria.ExtraCustomerAndContactsFields.ContainsKey(itmCoRe.LinkedAccountField.Value) Then
									Dim myLinkedField As RequestTypeContacts = criteria.ExtraCustomerAndContactsFields(itmCoRe.LinkedAccountField.Value)
									myUseCriteriaCustomerField = myLinkedField.FieldID
								End If
								myListFoundContacts.Add(New FoundContacts With {.FieldIDContact = itmCoRe.FieldID, .CustomerID = CStr(rcontacts(0)), .CustomerContactID = CStr(rcontacts(1)), .FieldIDCustomer = myUseCriteriaCustomerField})
								myListFilled.Add(AttendeeEmail)
								Exit For
							End If
						End If
					Next
				End If
			Next
			' The second pass only runs when the first confirmed no attendee at all; it searches
			' contacts by e-mail for the contact fields still without a match.
			If myListFilled.Count = 0 Then
				' contact niet aanwezig of er is geen contact ingevuld
				For Each itmCoRe In criteria.ExtraCustomerAndContactsFields.Values.Where(Function(x) x.RefType = RequestTypeContacts.RefTypes.Contact)
					If Not myListFoundContacts.Any(Function(x) x.FieldIDContact = itmCoRe.FieldID) Then
						' Zoek het contact op e-mailadres
						Dim myContactFound As Object = Nothing

						myUseCriteriaCustomerField = Nothing
						' Top 1 contact whose e-mail equals the parameter, preferring active
						' contacts and then the most recently modified. The extra where clauses of
						' the linked account field and the contact field are appended as raw SQL.
						Dim qry As New QueryBuilder(ctx.Conn)
						With qry
							.Top = 1
							.Select = "c.cmp_wwn, cp.cnt_id"
							.From = "cicmpy c"
							.AppendFrom(JoinType.InnerJoin, "cicntp cp", "cp.cmp_wwn = c.cmp_wwn")
							.AppendWhere("cp.cnt_email", Operators.Equals, Nothing)
							.AppendWhereParameter("cp.cnt_email", 1)
							.OrderBy = "cp.active_y desc, cp.sysmodified desc"

							If itmCoRe.LinkedAccountField.HasValue AndAlso criteria.ExtraCustomerAndContactsFields.ContainsKey(itmCoRe.LinkedAccountField.Value) Then
								Dim linkedField As RequestTypeContacts = criteria.ExtraCustomerAndContactsFields(itmCoRe.LinkedAccountField.Value)
								myUseCriteriaCustomerField = linkedField.FieldID
								' Add this to the where clause
								If Not String.IsNullOrWhiteSpace(linkedField.ExtraWhereClause) Then
									.AppendWhereUnsecure(linkedField.ExtraWhereClause)
								End If
							End If

							If Not String.IsNullOrWhiteSpace(itmCoRe.ExtraWhereClause) Then
								' Add this to the where clause
								.AppendWhereUnsecure(itmCoRe.ExtraWhereClause)
							End If
						End With
						For Each AttendeeEmail In myAttendeeList
							If Not myListFilled.Contains(AttendeeEmail) Then
								myContactFound = ctx.Conn.Query(qry, AttendeeEmail, CType(32, EDLQueryOptions))
								If Not myContactFound Is Nothing Then
									'Found
									' Zet de firmaID en het contactID
									myListFoundContacts.Add(New FoundContacts With {.FieldIDContact = itmCoRe.FieldID, .CustomerID = CStr(myContactFound(0)), .CustomerContactID = CStr(myContactFound(1)), .FieldIDCustomer = myUseCriteriaCustomerField})
									myListFilled.Add(AttendeeEmail)
									Exit For
								End If
							End If
						Next

						' Stops after the first contact field that found a match, so the second
						' pass fills at most one contact field.
						If myListFilled.Count > 0 Then
							Exit For
						End If

						' Als er niks gevonden is, dan niks terugzetten!!
					End If
				Next
			End If
			' *** Daadwerkelijk invullen
			If myListFoundContacts.Count > 0 Then
				For Each itm In myListFoundContacts
					If itm.FieldIDCustomer.HasValue Then ebc.Prop(itm.FieldIDCustomer.Value.ToString).Value = itm.CustomerID
					ebc.Prop(itm.FieldIDContact.ToString).Value = itm.CustomerContactID
				Next
			End If
		End Sub


		''' <summary>
		''' Synchronises the request's stored attachments with the event's by file name,
		''' case-insensitively; a file with the same name is kept as stored even if its content
		''' changed. Example: stored {a.pdf, b.docx} and incoming {A.PDF, c.png} delete b.docx,
		''' insert c.png and keep a.pdf. No incoming attachments removes all stored ones.
		''' </summary>
		Private Sub SaveAttachments(RequestID As String, ByRef Attachments As List(Of Mail.Message.MessageAttachment))
			If Attachments Is Nothing OrElse Attachments.Count = 0 Then
				' Remove all attachments
				ctx.Conn.ExecUnsecure("delete from Attachments where Entity = @P1 and EntityType = 4", RequestID)
				Return
			End If

			' The attachments that still have to be stored
			Dim list As New List(Of Mail.Message.MessageAttachment)

			Dim filename As String
			' The constant third column is used as a per-row action flag that the first loop sets.
			Dim req_att = ctx.Conn.QueryUnsecure("select ID, AttachmentFileName, 0 as Action from Attachments (nolock) where Entity = @P1 and EntityType = 4", RequestID)
			If Not req_att Is Nothing Then
				' Action column: 0 = keep, 2 = remove
				For i As Integer = 0 To UBound(req_att)
					filename = CStr(req_att(i, 1))
					'Set action to delete if not in exchange
					If Not Attachments.Any(Function(x) String.Compare(x.Name, filename, True) = 0) Then req_att(i, 2) = 2
				Next
				' Search in the attachments to be loaded if new ones need to be inserted 
				For Each att In Attachments
					Dim myFoundFile As Boolean = False
					For iLoop As Integer = 0 To UBound(req_att)
						filename = CStr(req_att(iLoop, 1))
						If String.Compare(filename, att.Name, True) = 0 Then
							'Exists, no action needed
							myFoundFile = True
							Exit For
						End If
					Next

					'Store the file if it is not there yet
					If Not myFoundFile Then
						' Add it only once per attachment ID
						If Not list.Any(Function(x) String.Compare(x.Id, att.Id, True) = 0) Then list.Add(att)
					End If
				Next
				For i As Integer = 0 To UBound(req_att)
					If req_att(i, 2) = 2 Then
						'Delete, it is no longer in exchange
						ctx.Conn.ExecUnsecure("delete from Attachments where ID = @P1", req_att(i, 0))
					End If
				Next
			Else
				' With nothing stored yet, every incoming attachment is inserted.
				list.AddRange(Attachments)
			End If
			' Now store the new attachments
			If list.Count > 0 Then
				For Each lf As Mail.Message.MessageAttachment In list
					' Attachments without Base64 content are skipped and therefore never stored.
					If Not String.IsNullOrWhiteSpace(lf.ContentBytes) Then
						Dim myBytes() As Byte = Convert.FromBase64String(lf.ContentBytes)
						DocToolsFunc.InsertDocumentAttachment(RequestID, 4, lf.Name, myBytes)
					End If
				Next
			End If
			Return
		End Sub

		''' <summary>
		''' Stores the mail itself as an .eml file named after the sanitized subject, then every
		''' non-inline attachment with content, on the given request or document. The address mode
		''' passed to the document helper is 4 for a request and 2 for a document.
		''' </summary>
		Private Sub SaveEmailToRequestOrDocument(ID As String, IsRequest As Boolean, ByRef email As Message.Message)
			Dim BijlageAddressMode As Integer = If(IsRequest, 4, 2)
			' The email itself
			Dim fileName As String = GarlaTor.General.IOHelpers.SanitizeFileName(email.Subject & ".eml")
			DocToolsFunc.InsertDocumentAttachment(ID, BijlageAddressMode, fileName, email.EMLfile)

			Dim myBytes() As Byte
			If Not email.Attachments Is Nothing AndAlso email.Attachments.Count > 0 Then
				For Each att In email.Attachments
					' Do not store anything that is inline - it's in the body by now
					If (att.IsInline.HasValue AndAlso att.IsInline.Value) Then
						Continue For
					End If

					If Not String.IsNullOrWhiteSpace(att.ContentBytes) Then
						myBytes = Convert.FromBase64String(att.ContentBytes)
						DocToolsFunc.InsertDocumentAttachment(ID, BijlageAddressMode, att.Name, myBytes)
					End If
				Next
			End If
		End Sub


		''' <summary>
		''' Returns the HTML to store as document body, taking the first non-blank of Body,
		''' UniqueBody and BodyPreview, or "" when all are blank. When the mail has inline
		''' attachments, each img tag whose src is "cid:..." and has a matching attachment is
		''' rewritten to point to a stored picture, which is also linked to the document.
		''' </summary>
		Private Function FixBodyImages(ByRef email As Message.Message, DocumentID As String) As String
			' Replace any <img src="cid:..."> by <img src="DocBinBlob.aspx?ID={...}"> pointing to the stored picture
			Dim rtrn As String
			Dim myHTML As String

			If Not email.Body Is Nothing AndAlso Not String.IsNullOrWhiteSpace(email.Body.Content) Then
				myHTML = email.Body.Content
			ElseIf Not email.UniqueBody Is Nothing AndAlso Not String.IsNullOrWhiteSpace(email.UniqueBody.Content) Then
				myHTML = email.UniqueBody.Content
			ElseIf Not String.IsNullOrWhiteSpace(email.BodyPreview) Then
				myHTML = email.BodyPreview
			Else
				myHTML = Nothing
			End If

			If String.IsNullOrWhiteSpace(myHTML) Then
				rtrn = ""
			Else
				If (Not String.IsNullOrWhiteSpace(myHTML)) AndAlso (Not email.Attachments Is Nothing) AndAlso (email.Attachments.Count > 0) Then
					If (email.Attachments.Any(Function(x) (x.IsInline.HasValue AndAlso x.IsInline.Value))) Then

						' Captures the content ID of img tags with a quoted src starting with
						' "cid:". Example: <img src="cid:image001.png@01"> captures
						' "image001.png@01".
						Dim myRx As New Regex("<img[^>]+src=[""']cid:(?<cid>[^""']+)[""'][^>]*>", RegexOptions.IgnoreCase)
						Dim myResults As MatchCollection = myRx.Matches(myHTML)
						If Not myResults Is Nothing Then
							Dim myStartAttch As Mail.Message.MessageAttachment
							For Each m As Match In myResults
								Dim myCid As String = m.Groups("cid").Value
								' Zoek de bijlage met dit content ID
								myStartAttch = email.Attachments.FirstOrDefault(Function(r) (Not String.IsNullOrWhiteSpace(r.ContentId)) AndAlso (r.ContentId.Trim().Equals(myCid, StringComparison.OrdinalIgnoreCase)))
								If Not myStartAttch Is Nothing Then
									If Not String.IsNullOrWhiteSpace(myStartAttch.ContentBytes) Then

										Dim myBytes() As Byte = Convert.FromBase64String(myStartAttch.ContentBytes)
										'Store the picture and link it to the document
										Dim path As String = FixBodyImages_Images(myStartAttch.Name, myBytes)

										Dim newHtmlPart As String = String.Format("DocBinBlob.aspx?ID={0}", path)
										' Only the cid reference inside the matched tag text is
										' replaced, but every identical tag in the HTML is
										' rewritten at once.
										myHTML = myHTML.Replace(m.Groups(0).Value, m.Groups(0).Value.Replace(String.Format("cid:{0}", myCid), newHtmlPart))
										DocToolsFunc.InsertDocumentPictureRef(DocumentID, path)
									End If
								End If
							Next
						End If
					End If
				End If
				rtrn = myHTML
			End If
			Return rtrn
		End Function

		''' <summary>
		''' Returns the body unchanged when it is blank or the folder allows scripting; otherwise
		''' scripts are removed. If that throws, the whole body is HTML-encoded, so its markup is
		''' shown as text.
		''' </summary>
		Private Function SchoonHtmlIndienNodig(html As String, ByRef folderSetting As MailSetting) As String
			If String.IsNullOrWhiteSpace(html) Then Return html
			If Not folderSetting Is Nothing AndAlso folderSetting.AllowScripting Then Return html

			Try
				' Remove the scripts from the HTML
				Return New RegExMatch(RegExMatch.RegExMode.RemoveSimpleHTMLTagsOnly).RemoveScript(html, True)
			Catch ex As Exception
				If Not logger Is Nothing Then
					logger.LogError($"Could not sanitize the e-mail body; stored as plain text instead", ex)
				End If
				Return HttpUtility.HtmlEncode(html)
			End Try
		End Function

		Private Function FixBodyImages_Images(fileName As String, ByRef bytes() As Byte) As String


			' Format "B" gives the Guid in braces; this string is both the storage key for the
			' picture and the ID in the rewritten image URL.
			Dim path As String = Guid.NewGuid.ToString("B")

			DocToolsFunc.SavePictures(path, fileName, bytes)
			Return path
		End Function

		Private cacheRequestTypeWhere As Dictionary(Of Integer, String)
		Private cacheDocumentTypeWhere As Dictionary(Of Integer, String)
		''' <summary>
		''' Returns the customer selection clause configured for a request type (field option 30)
		''' or, when no request type is given, for a document type. The request type takes
		''' precedence. Missing configuration is cached as "", and the result is appended to the
		''' contact query as raw SQL.
		''' </summary>
		Private Function GetWhereClauseForCustomerField(RequestType As Integer?, DocumentType As Integer?) As String
			Dim returnValue As String = ""
			If RequestType.HasValue Then
				If cacheRequestTypeWhere Is Nothing Then cacheRequestTypeWhere = New Dictionary(Of Integer, String)
				If Not cacheRequestTypeWhere.ContainsKey(RequestType.Value) Then
					Dim q = ctx.Conn.QueryUnsecure("select Selection from RequestFieldOptions where RequestType = @P1 and FieldID = 30", RequestType.Value, CType(16, EDLQueryOptions))
					If q Is Nothing Then q = ""
					cacheRequestTypeWhere.Add(RequestType.Value, CStr(q))
				End If
				returnValue = cacheRequestTypeWhere(RequestType.Value)
			ElseIf DocumentType.HasValue Then
				If cacheDocumentTypeWhere Is Nothing Then cacheDocumentTypeWhere = New Dictionary(Of Integer, String)
				If Not cacheDocumentTypeWhere.ContainsKey(DocumentType.Value) Then
					Dim q = ctx.Conn.QueryUnsecure("select Ac_Selection from BacoDiscussionFixedTypes where TypeID = @P1", DocumentType.Value, CType(16, EDLQueryOptions))
					If q Is Nothing Then q = ""
					cacheDocumentTypeWhere.Add(DocumentType.Value, CStr(q))
				End If
				returnValue = cacheDocumentTypeWhere(DocumentType.Value)
			End If
			Return returnValue
		End Function

		''' <summary>
		''' Finds the best contact for one address and returns account ID, contact ID and a recency
		''' date. Active contacts come first; ties are broken by the most recent of the contact's
		''' last non-rejected request, last document and own modification date. A blank address
		''' returns Nothing without querying.
		''' </summary>
		Private Function FindContactByEmail(Email As String, whereCriteriaToUse As String) As Object()
			If String.IsNullOrWhiteSpace(Email) Then Return Nothing

			Dim sql As String = "select c.cmp_wwn, cp.cnt_id
, (select max(md) from (
    select max(syscreated) as md from Absences a (nolock) where a.CustomerContactID = cp.cnt_id and a.Status <> 2
    union all
    select max(CreatedDate) as md from BacoDiscussions bd (nolock) where bd.cnt_id = cp.cnt_id
    union all
    select cp.sysmodified
    ) d
) as maxdatum
from cicmpy c (nolock)
    inner join cicntp cp (nolock) on cp.cmp_wwn = c.cmp_wwn
where 
    cp.cnt_email is not null
    and cp.cnt_email = @P1
"
			If Not String.IsNullOrWhiteSpace(whereCriteriaToUse) Then
				sql &= " and (" & whereCriteriaToUse & ")
"
			End If
			sql &= "order by cp.active_y desc, maxdatum desc"
			Return ctx.Conn.QueryUnsecure(sql, Email, CType(32, EDLQueryOptions))

		End Function
		''' <summary>
		''' Tries the first recipient, then the second, with the same customer clause;
		''' StoreEmailItems passes the mail's sender first and its From second.
		''' </summary>
		Private Function FindContactByEmail(From As Mail.Message.Recipient, OnBehalfOf As Mail.Message.Recipient, RequestType As Integer?, DocumentType As Integer?) As Object()
			Dim whereCriteriaToUse As String = GetWhereClauseForCustomerField(RequestType, DocumentType)
			Dim rtrn As Object() = Nothing
			If Not From Is Nothing AndAlso Not From.EmailAddress Is Nothing AndAlso Not String.IsNullOrWhiteSpace(From.EmailAddress.Address) Then
				rtrn = FindContactByEmail(From.EmailAddress.Address, whereCriteriaToUse)
			End If
			If rtrn Is Nothing And (Not OnBehalfOf Is Nothing AndAlso Not OnBehalfOf.EmailAddress Is Nothing AndAlso Not String.IsNullOrWhiteSpace(OnBehalfOf.EmailAddress.Address)) Then
				rtrn = FindContactByEmail(OnBehalfOf.EmailAddress.Address, whereCriteriaToUse)
			End If
			Return rtrn
		End Function
		''' <summary>
		''' Searches in four passes, returning the first contact found: external To, external CC,
		''' own-domain To, then own-domain CC. An address counts as own-domain when its lowercased
		''' form ends with EmailDomainEmail. Example: To holds a colleague first and a customer
		''' second, so the customer is tried first.
		''' </summary>
		Private Function FindContactByEmail(Recipients As List(Of Mail.Message.Recipient), CCRecipients As List(Of Mail.Message.Recipient), RequestType As Integer?, DocumentType As Integer?) As Object()
			Dim whereCriteriaToUse As String = GetWhereClauseForCustomerField(RequestType, DocumentType)
			If Not Recipients Is Nothing Then
				For Each itm In Recipients
					If Not itm.EmailAddress Is Nothing AndAlso
							Not String.IsNullOrWhiteSpace(itm.EmailAddress.Address) AndAlso
							Not itm.EmailAddress.Address.ToLower.EndsWith(EmailDomainEmail) Then
						Dim rtrn As Object() = FindContactByEmail(itm.EmailAddress.Address, whereCriteriaToUse)
						If Not rtrn Is Nothing Then Return rtrn
					End If
				Next
			End If

			If Not CCRecipients Is Nothing Then
				For Each itm In CCRecipients
					If Not itm.EmailAddress Is Nothing AndAlso
							Not String.IsNullOrWhiteSpace(itm.EmailAddress.Address) AndAlso
							Not itm.EmailAddress.Address.ToLower.EndsWith(EmailDomainEmail) Then
						Dim rtrn As Object() = FindContactByEmail(itm.EmailAddress.Address, whereCriteriaToUse)
						If Not rtrn Is Nothing Then Return rtrn
					End If
				Next
			End If

			' Nothing found outside the own domain - try the addresses of the own domain as well
			If Not Recipients Is Nothing Then
				For Each itm In Recipients
					If Not itm.EmailAddress Is Nothing AndAlso
							Not String.IsNullOrWhiteSpace(itm.EmailAddress.Address) AndAlso
							itm.EmailAddress.Address.ToLower.EndsWith(EmailDomainEmail) Then
						Dim rtrn As Object() = FindContactByEmail(itm.EmailAddress.Address, whereCriteriaToUse)
						If Not rtrn Is Nothing Then Return rtrn
					End If
				Next
			End If

			' CC
			If Not CCRecipients Is Nothing Then
				For Each itm In CCRecipients
					If Not itm.EmailAddress Is Nothing AndAlso
							Not String.IsNullOrWhiteSpace(itm.EmailAddress.Address) AndAlso
							itm.EmailAddress.Address.ToLower.EndsWith(EmailDomainEmail) Then
						Dim rtrn As Object() = FindContactByEmail(itm.EmailAddress.Address, whereCriteriaToUse)
						If Not rtrn Is Nothing Then Return rtrn
					End If
				Next
			End If


			Return Nothing
		End Function

		'Geeft Nothing terug als het document niet bestaat
		Private Function DocumentAlreadyExistsID(InternetMessageId As String) As String
			' Each e-mail is stored in its own document; the field 'GarlaLixInternetMessageID' holds the internetMessageId.
			If String.IsNullOrWhiteSpace(InternetMessageId) Then Return Nothing

			' The internetMessageId comparison is case-sensitive, and only documents that also
			' have a MailMessages row count; no match returns Nothing, which callers test for.
			Dim sql As String = "select bd.ID
from BacoDiscussions bd (nolock)
	inner join MailMessages mm (nolock) on mm.DocumentID = bd.ID
	inner join GarlaLixBacoDiscussions sdk (nolock) on sdk.LinkID = bd.ID
where sdk.internetMessageId collate Latin1_General_CS_AS = @P1 collate Latin1_General_CS_AS"
			Dim documentID As String = CStr(ctx.Conn.QueryUnsecure(sql, InternetMessageId, CType(16, EDLQueryOptions)))
			Return documentID
		End Function
		''' <summary>
		''' Finds the document of the mail being replied to, or of the first referenced mail that
		''' has one, trying references in their listed order. It then moves up one level to that
		''' document's parent, if any. Example: the reply targets D2 whose ParentID is D1, so D1 is
		''' returned. Only one level is climbed.
		''' </summary>
		Private Function DocumentParentID(ReplyToID As String, ReferencesIDs As String) As String
			'- Find the document of the mail this is a reply to, or of one of the referenced mails
			Dim parentID As String
			parentID = DocumentAlreadyExistsID(ReplyToID)
			If String.IsNullOrWhiteSpace(parentID) AndAlso Not String.IsNullOrWhiteSpace(ReferencesIDs) Then
				' References are split on single spaces; the first ID that resolves to a document
				' ends the search.
				Dim lsRefIDs() As String = Split(ReferencesIDs, " ")
				For i As Integer = 0 To UBound(lsRefIDs)
					parentID = DocumentAlreadyExistsID(lsRefIDs(i))
					If Not String.IsNullOrWhiteSpace(parentID) Then Exit For
				Next
			End If

			' Does that document have a parent document itself? Then take the parentID
			If Not String.IsNullOrWhiteSpace(parentID) Then
				parentID = CStr(ctx.Conn.QueryUnsecure("select IsNull(ParentID, ID) from BacoDiscussions where ID = @P1", parentID, CType(16, EDLQueryOptions)))
			End If
			Return parentID
		End Function
		''' <summary>
		''' Stores one folder's mails for one user. When the folder has a document type, each new
		''' mail becomes a document with body, contact, mail fields, the .eml and its attachments.
		''' When the folder's request settings match the mail's direction, a request is created or
		''' an existing one reused, but only for a mail that got a new document. Failures are logged
		''' per mail and processing continues with the next mail.
		''' </summary>
		Public Sub StoreEmailItems(ByRef user As User, ByRef emails As List(Of Message.Message), ByRef folderSetting As MailSetting, IsInbox As Boolean)
			If emails Is Nothing OrElse emails.Count = 0 OrElse folderSetting Is Nothing Then Return
			InitEbc()
			Dim logDebug As Boolean = ctx.Env.Setting(SettingType.Universal, "GarlaLixEmailLogDebug", 0) <> 0

			Dim myDocumentID, myRequestID, myConversationIndex As String
			Dim doCreateRequest As Boolean
			Dim myParentDocumentID As String
			Dim hasCreatedDocument As Boolean
			Dim findExistingRequestSQL = "select top 1 a.ID 
from Absences a (nolock) 
where 
    a.Type = @P1 
    and a.Status <> 2 
    and a.DocumentID = @P2 
    and exists(select * from RequestTasks rt (nolock) where rt.RequestID = a.ID) 
order by a.HID desc"
			For Each email In emails
				If Not email Is Nothing Then
					myDocumentID = ""
					myRequestID = ""
					hasCreatedDocument = False
					If email.ConversationIndex Is Nothing OrElse email.ConversationIndex.Count = 0 Then
						myConversationIndex = ""
					Else
						' BitConverter output such as "01-AB-3F" becomes "01AB3F" for storage.
						myConversationIndex = BitConverter.ToString(email.ConversationIndex).Replace("-", "")
					End If

					myParentDocumentID = ""
					' Removed mails produce at most a debug row; nothing is stored for them.
					If email.IsRemoved Then
						If CBool(logDebug) Then
							StoreInLogDebugEmail(user.EMail, "", "", email, myConversationIndex, email.Subject, IsInbox, "mail is deleted")
						End If
						' Removed mails are not stored
					Else
						' An empty subject is only logged; the mail is still stored with a
						' placeholder subject.
						If String.IsNullOrWhiteSpace(email.Subject) Then
							StoreInLogEmptySubject(user.EMail, email, myConversationIndex, IsInbox)
						End If

						' Without a document type no document is created, and because a request
						' needs a new document, no request either.
						If Not folderSetting.DocumentType Is Nothing AndAlso folderSetting.DocumentType > 0 Then
							Try

								' A document of a certain type needs to be stored for this folder.

								If folderSetting.AllowDuplicateDocuments = False Then
									' Only create a document if it is not yet present in the system (by internetMessageId)!
									Dim myExistingDocumentID As String = DocumentAlreadyExistsID(email.InternetMessageId)
									If (Not myExistingDocumentID Is Nothing) Then
										If CBool(logDebug) Then StoreInLogDebugEmail(user.EMail, "", myExistingDocumentID, email, myConversationIndex, email.Subject, IsInbox, "internetMessageId already exists")
										' A duplicate mail skips everything else for this mail,
										' including the request and the final debug row.
										Continue For
									End If
								End If

								' Keep replies together under the document of the original mail
								If folderSetting.KeepRepliesTogether AndAlso Not String.IsNullOrWhiteSpace(email._InReplyTo) Then
									Dim myReplyParentID As String = DocumentParentID(email._InReplyTo, email._References)
									If Not myReplyParentID Is Nothing Then
										If CBool(logDebug) Then StoreInLogDebugEmail(user.EMail, "", myReplyParentID, email, myConversationIndex, email.Subject, IsInbox, "create reply to document")
										myParentDocumentID = myReplyParentID
									End If
								End If

								' Another reference to the shared document component; AddNew
								' starts a fresh record for every mail.
								Dim docEbc As BusinessComponent = ebcDocument
								docEbc.AddNew("Type", folderSetting.DocumentType.Value)
								If Not String.IsNullOrWhiteSpace(myParentDocumentID) Then docEbc.Prop("ParentID").Value = myParentDocumentID
								docEbc.Prop("Person").Value = user.Id
								docEbc.Prop("CreatedBy").Value = user.Id
								docEbc.Prop("CreatedByFullname").Value = user.FullName
								docEbc.Prop("ModifiedBy").Value = user.Id
								docEbc.Prop("ModifiedByFullName").Value = user.FullName

								If String.IsNullOrWhiteSpace(email.Subject) Then
									docEbc.Prop("Subject").Value = "Geen onderwerp."
								Else
									docEbc.Prop("Subject").Value = email.Subject
								End If
								' Fix the images
								docEbc.Prop("Body").Value = SchoonHtmlIndienNodig(FixBodyImages(email, CStr(docEbc.Prop("ID").Value)), folderSetting)

								' Find account and contact based on from/to/cc based on the direction of the email (incoming vs outgoing)
								If CBool(IsInbox) Then
									Dim resultIn As Object() = FindContactByEmail(email.Sender, email.From, Nothing, folderSetting.DocumentType)
									If Not resultIn Is Nothing Then
										docEbc.Prop("Associate").Value = resultIn(0)
										docEbc.Prop("AccContactID").Value = resultIn(1)
									End If
								Else
									Dim resultIn As Object() = FindContactByEmail(email.ToRecipients, email.CcRecipients, Nothing, folderSetting.DocumentType)
									If Not resultIn Is Nothing Then
										docEbc.Prop("Associate").Value = resultIn(0)
										docEbc.Prop("AccContactID").Value = resultIn(1)
									End If
								End If

								docEbc.Prop("MailConversationID").Value = email.ConversationId
								docEbc.Prop("MailConversationIndex").Value = myConversationIndex
								If String.IsNullOrWhiteSpace(email.Subject) Then
									docEbc.Prop("MailSubject").Value = "Geen onderwerp."
								Else
									docEbc.Prop("MailSubject").Value = email.Subject
								End If
								If Not email.CcRecipients Is Nothing AndAlso email.CcRecipients.Count > 0 Then
									Dim sbCC As New StringBuilder
									For Each ccr In email.CcRecipients
										If sbCC.Length > 0 Then sbCC.Append(";")
										sbCC.Append(ccr.ToString())
									Next
									docEbc.Prop("MailCC").Value = sbCC.ToString()
								End If
								If Not email.Sender Is Nothing AndAlso Not email.Sender.EmailAddress Is Nothing Then
									docEbc.Prop("MailFrom").Value = email.Sender.ToString()
								End If
								If Not email.From Is Nothing AndAlso Not email.From.EmailAddress Is Nothing AndAlso Not email.Sender Is Nothing AndAlso Not email.Sender.EmailAddress Is Nothing AndAlso String.Compare(email.Sender.EmailAddress.Address, email.From.EmailAddress.Address, True) <> 0 Then
									docEbc.Prop("MailOnBehalf").Value = email.From.ToString()
								End If
								' The send time is converted to local time before it is stored.
								docEbc.Prop("MailSentOn").Value = email.SentDateTime.ToLocalTime().DateTime
								If Not email.ToRecipients Is Nothing AndAlso email.ToRecipients.Count > 0 Then
									Dim sbTo As New StringBuilder
									For Each ccr In email.ToRecipients
										If sbTo.Length > 0 Then sbTo.Append(";")
										sbTo.Append(ccr.ToString())
									Next
									docEbc.Prop("MailTo").Value = sbTo.ToString()
								End If
								docEbc.Prop("GarlaLixinternetMessageId").Value = email.InternetMessageId
								docEbc.Prop("IsEmail").Value = True

								' A failed save logs the error and moves to the next mail, so no
								' .eml, attachments or request are stored for it.
								Try
									docEbc.Update(False)
									myDocumentID = CStr(docEbc.Prop("ID").Value)
									hasCreatedDocument = True
								Catch ex As Exception
									logger.LogError($"Error creating document for {If(IsInbox, "incoming", "sent")} mail {email.Subject} from {email.Sender} (to {user.EMail}) on {email.SentDateTime.DateTime:yyyy-MM-dd HH:mm}", ex)
									myDocumentID = ""
									Continue For
								End Try

								docEbc = Nothing
								' Runs after the document exists; a failure here is caught by the
								' outer handler, but hasCreatedDocument is already True, so a
								' request may still be created.
								SaveEmailToRequestOrDocument(myDocumentID, False, email)
							Catch ex As Exception
								' Oops voor document!
								logger.LogError($"Error creating document of type {folderSetting.DocumentType.Value} while saving e-mail for {user.EMail}. Subject: {email.Subject} from: {email.Sender} in folder: {folderSetting.Folder}", ex)
							End Try
						End If

						' Create a request if needed
						doCreateRequest = False
						' A negative request type disables requests. CreateRequestMoment "I"
						' creates requests for incoming mail, "O" for sent mail and "B" for both.
						If Not folderSetting.RequestType Is Nothing AndAlso folderSetting.RequestType >= 0 Then
							' I = incoming mail, O = sent mail, B = both
							If IsInbox Then
								If folderSetting.CreateRequestMoment = "I" OrElse folderSetting.CreateRequestMoment = "B" Then doCreateRequest = True
							End If
							If Not IsInbox Then
								If folderSetting.CreateRequestMoment = "O" OrElse folderSetting.CreateRequestMoment = "B" Then doCreateRequest = True
							End If
						End If
						' A request is only created together with a new document
						If hasCreatedDocument Then
							If doCreateRequest Then
								Try
									myRequestID = ""
									Dim braRequest As BusinessComponent = ebcRequest
									' Reuse looks for the newest request of this type that is not
									' rejected, has workflow tasks and points at the parent
									' document, or at the new document when the mail has no
									' parent.
									If folderSetting.AllowDuplicateRequests = False Then
										' Reuse the last open request of this type on the (parent) document
										If String.IsNullOrWhiteSpace(myParentDocumentID) Then
											Dim request As Object = ctx.Conn.QueryUnsecure(findExistingRequestSQL, New Object() {folderSetting.RequestType.Value, myDocumentID}, CType(16, EDLQueryOptions))
											If Not request Is Nothing Then myRequestID = CStr(request)
										Else
											Dim request As Object = ctx.Conn.QueryUnsecure(findExistingRequestSQL, New Object() {folderSetting.RequestType.Value, myParentDocumentID}, CType(16, EDLQueryOptions))
											If Not request Is Nothing Then myRequestID = CStr(request)
										End If
									End If

									If String.IsNullOrWhiteSpace(myRequestID) Then
										braRequest.AddNew("Type", folderSetting.RequestType.Value)
										braRequest.Prop("EmployeeID").Value = user.Id
										If String.IsNullOrWhiteSpace(email.Subject) Then
											braRequest.Prop("Description").Value = "Geen onderwerp."
										Else
											braRequest.Prop("Description").Value = email.Subject
										End If
										' The StartDate is the received date
										' This should provide a sorting field
										braRequest.Prop("StartDate").Value = email.ReceivedDateTime.ToLocalTime()
										If Not String.IsNullOrWhiteSpace(myDocumentID) Then braRequest.Prop("DocID").Value = myDocumentID

										' Find account and contact based on from/to/cc based on the direction of the email (incoming vs outgoing)
										If CBool(IsInbox) Then
											Dim resultIn As Object() = FindContactByEmail(email.Sender, email.From, folderSetting.RequestType.Value, Nothing)
											If Not resultIn Is Nothing Then
												braRequest.Prop("CustomerID").Value = resultIn(0)
												braRequest.Prop("CustomerContactID").Value = resultIn(1)
											End If
										Else
											Dim resultIn As Object() = FindContactByEmail(email.ToRecipients, email.CcRecipients, folderSetting.RequestType.Value, Nothing)
											If Not resultIn Is Nothing Then
												braRequest.Prop("CustomerID").Value = resultIn(0)
												braRequest.Prop("CustomerContactID").Value = resultIn(1)
											End If
										End If

										braRequest.Prop("Creator").Value = user.Id
										braRequest.Prop("Modifier").Value = user.Id

										' A failed save is retried once with status 5; if that
										' also fails only the error is logged and myRequestID
										' stays empty.
										Try
											braRequest.Update(False)
											myRequestID = CStr(braRequest.Prop("ID").Value)
										Catch ex As Exception
											' Try again with status 5
											braRequest.Prop("Status").Value = 5
											Try
												braRequest.Update(False)
												myRequestID = CStr(braRequest.Prop("ID").Value)
											Catch inEx As Exception
												logger.LogError($"Error creating request for {If(IsInbox, "incoming", "sent")} mail {email.Subject} from {email.Sender} (to {user.EMail}) on {email.SentDateTime.DateTime:yyyy-MM-dd HH:mm}", inEx)
											End Try
										End Try
									Else
										' When the folder allows it, the reused request is pointed
										' at the newest document of the conversation.
										If folderSetting.UpdateDocumentInRequest Then
											' Link the new document to the existing request
											braRequest.Edit(myRequestID, ERLockMode.Edit, EREditOptions.None)
											braRequest.Prop("DocID").Value = myDocumentID
											braRequest.Update(False)
										End If

										' Every workflow task of the reused request is set back to
										' unread.
										ctx.Conn.ExecUnsecure("update RequestTasks set WorkflowRead = 0 where RequestID = @P1", myRequestID)
									End If

									braRequest = Nothing
								Catch ex As Exception
									' Oops voor Request! 
									logger.LogError($"Error creating request of type {folderSetting.RequestType.Value} while saving {If(IsInbox, "incoming", "sent")} e-mail for {user.EMail}. Subject: {email.Subject} from: {email.Sender} in folder: {folderSetting.Folder}", ex)
								End Try
							End If
						End If
						' Logged per mail with the request and document IDs that were produced,
						' which may be empty.
						If CBool(logDebug) Then StoreInLogDebugEmail(user.EMail, myRequestID, myDocumentID, email, myConversationIndex, email.Subject, IsInbox)
					End If
				End If
			Next
		End Sub
		''' <summary>
		''' Writes one incoming debug row per calendar event with its full serialized JSON and the
		''' mode used to find the request (0 none, 1 Exchange ID, 2 dates, 3 dates and subject).
		''' Optional columns are only written when they have a value.
		''' </summary>
		Private Sub StoreInLogDebugCalendar(email As String, requestID As String, FoundRequestIDMode As Integer, itm As [Event].Event, SynchStartDate As DateTime)
			Dim json As String = JsonConvert.SerializeObject(itm)

			Dim logbuilder As New InsertBuilder(ctx.Conn)
			With logbuilder
				.Table = "GarlaLixDebugLog"
				.AppendField("Email", email)
				.AppendField("Direction", "I") ' Incoming
				.AppendField("ExchangeID", itm.Id)
				If Not String.IsNullOrWhiteSpace(itm.SeriesMasterId) Then .AppendField("MasterExchangeID", itm.SeriesMasterId)
				.AppendField("Json", json)
				If Not itm.Start Is Nothing Then .AppendField("StartDate", CDate(itm.Start.AsDateTime))
				If Not itm.End Is Nothing Then .AppendField("EndDate", CDate(itm.End.AsDateTime))
				If Not String.IsNullOrWhiteSpace(itm.Subject) Then .AppendField("Subject", itm.Subject)
				If Not String.IsNullOrWhiteSpace(requestID) Then .AppendField("FoundRequestID", requestID)
				.AppendField("FoundRequestIDMode", FoundRequestIDMode)
				.AppendField("SynchStartDate", SynchStartDate)
				.AppendField("SysCreated", DateTime.Now)
			End With

			ctx.Conn.Exec(logbuilder)
		End Sub

		''' <summary>
		''' Writes one debug row per mail with its serialized JSON, threading headers, found IDs and
		''' an optional message; blank values leave their columns unset.
		''' </summary>
		Private Sub StoreInLogDebugEmail(email As String, requestID As String, documentID As String, item As Message.Message, ConversationIndex As String, Subject As String, IsInbox As Boolean, Optional LogMessage As String = "")
			Dim json As String = JsonConvert.SerializeObject(item)

			Dim logbuilder As New InsertBuilder(ctx.Conn)
			With logbuilder
				.Table = "GarlaLixDebugLogEmail"
				.AppendField("Email", email)
				If Not String.IsNullOrWhiteSpace(item.Id) Then .AppendField("ExchangeID", item.Id)
				If Not String.IsNullOrWhiteSpace(item.ConversationId) Then .AppendField("ConversationId", item.ConversationId)
				If Not String.IsNullOrWhiteSpace(ConversationIndex) Then .AppendField("ConversationIndex", ConversationIndex)
				If Not String.IsNullOrWhiteSpace(item.InternetMessageId) Then .AppendField("internetMessageId", item.InternetMessageId)
				If Not String.IsNullOrWhiteSpace(Subject) Then .AppendField("Subject", Subject)
				.AppendField("Json", json)
				If Not String.IsNullOrWhiteSpace(item._InReplyTo) Then .AppendField("InReplyToId", item._InReplyTo)
				If Not String.IsNullOrWhiteSpace(item._References) Then .AppendField("ReferencesId", item._References)
				If Not String.IsNullOrWhiteSpace(requestID) Then .AppendField("FoundRequestID", requestID)
				If Not String.IsNullOrWhiteSpace(documentID) Then .AppendField("FoundDocumentID", documentID)
				If Not String.IsNullOrWhiteSpace(LogMessage) Then .AppendField("LogMessage", LogMessage)
				.AppendField("IsInbox", If(IsInbox, 1, 0))
				.AppendField("SysCreated", DateTime.Now)
			End With

			ctx.Conn.Exec(logbuilder)
		End Sub
		Private Sub StoreInLogEmptySubject(email As String, item As Message.Message, ConversationIndex As String, IsInbox As Boolean)
			Try
				' The raw JSON received is preferred; without it the object is serialized without
				' its attachments, which keeps their content out of the log row.
				Dim myJson As String = item._RawJson
				If String.IsNullOrWhiteSpace(myJson) Then
					Dim myJobject As JObject = JObject.FromObject(item)
					myJobject.Remove("Attachments")
					myJson = myJobject.ToString(Formatting.None)
				End If

				Dim logbuilder As New InsertBuilder(ctx.Conn)
				With logbuilder
					.Table = "GarlaLixDebugLogEmail"
					.AppendField("Email", email)
					If Not String.IsNullOrWhiteSpace(item.Id) Then .AppendField("ExchangeID", item.Id)
					If Not String.IsNullOrWhiteSpace(item.ConversationId) Then .AppendField("ConversationId", item.ConversationId)
					If Not String.IsNullOrWhiteSpace(ConversationIndex) Then .AppendField("ConversationIndex", ConversationIndex)
					If Not String.IsNullOrWhiteSpace(item.InternetMessageId) Then .AppendField("internetMessageId", item.InternetMessageId)
					.AppendField("Json", myJson)
					.AppendField("LogMessage", $"subject is empty; eml {If(item.EMLfile Is Nothing, "not found", "downloaded")}")
					.AppendField("IsInbox", If(IsInbox, 1, 0))
					.AppendField("SysCreated", DateTime.Now)
				End With

				' Any exception while building or writing the row is swallowed, so this logging
				' never stops mail processing.
				ctx.Conn.Exec(logbuilder)
			Catch ex As Exception
			End Try
		End Sub

		Private Sub StoreInLogCalendarUpdate(email As String, requestID As String, itm As [Event].Event, exchangeID As String, Optional isSuccess As Boolean = True, Optional errorTekst As String = "")
			Dim json As String = JsonConvert.SerializeObject(itm)
			' Event JSON goes into the response column, since these rows describe incoming data;
			' direction is always "I".
			StoreInLogCalendar("I", Settings.QueActions.Update, email, requestID, "", "", json, exchangeID, isSuccess, errorTekst)
		End Sub
		Private Sub StoreInLogCalendarNew(email As String, itm As [Event].Event, exchangeID As String, Optional isSuccess As Boolean = True, Optional errorTekst As String = "")
			Dim json As String = JsonConvert.SerializeObject(itm)
			StoreInLogCalendar("I", Settings.QueActions.[New], email, "", "", "", json, exchangeID, isSuccess, errorTekst)
		End Sub
		Private Sub StoreInLogCalendarDelete(email As String, requestID As String, itm As [Event].Event, exchangeID As String, Optional isSuccess As Boolean = True, Optional errorTekst As String = "")
			Dim json As String = JsonConvert.SerializeObject(itm)
			StoreInLogCalendar("I", Settings.QueActions.Delete, email, requestID, "", "", json, exchangeID, isSuccess, errorTekst)
		End Sub
		''' <summary>
		''' Central writer for GarlaLixLog: RequestID, Url, both JSON columns, ExchangeID and Error
		''' are only written when non-blank, and Success is stored as 1 or 0.
		''' </summary>
		Private Sub StoreInLogCalendar(Direction As String, action As Settings.QueActions, email As String, requestID As String, url As String, jsonSent As String, jsonReceived As String, exchangeID As String, Optional isSuccess As Boolean = True, Optional errorTekst As String = "")
			Dim logbuilder As New InsertBuilder(ctx.Conn)
			With logbuilder
				.Table = "GarlaLixLog"
				If Not String.IsNullOrWhiteSpace(requestID) Then .AppendField("RequestID", requestID)
				.AppendField("Email", email)
				.AppendField("Direction", Direction)
				If Not String.IsNullOrWhiteSpace(url) Then .AppendField("Url", url)
				If Not String.IsNullOrWhiteSpace(jsonSent) Then .AppendField("Json", jsonSent)
				If Not String.IsNullOrWhiteSpace(jsonReceived) Then .AppendField("JsonResponse", jsonReceived)
				.AppendField("Action", CInt(action))
				If Not String.IsNullOrWhiteSpace(exchangeID) Then .AppendField("ExchangeID", exchangeID)
				.AppendField("Success", IIf(isSuccess, 1, 0))
				If Not String.IsNullOrWhiteSpace(errorTekst) Then .AppendField("Error", errorTekst)
				.AppendField("SysCreated", DateTime.Now)
			End With
			ctx.Conn.Exec(logbuilder)
		End Sub
	End Class
End Namespace
