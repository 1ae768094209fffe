' Keeps each user's calendar and the request queue in step, in both directions, through one
' GraphService. HandleCategories pushes one category per request type to every calendar user.
' SendCalenderItems groups queued requests per employee into delete, decline, update and create
' batches and sends them in that order. It then writes the returned event ids or errors back onto
' the requests and persists them. ReceiveCalenderItems reads each user's calendar delta since a
' configured date, has ControleerVerwijderdeItems settle removed items, fills blank occurrence
' subjects from their series master, stores the items and saves the users with their new delta
' links.
Imports Exact.Documents.Common

Namespace Infra
Public Class CalendarService
  ''' <summary>
  ''' Built once from the same context and logger; every calendar call in this class goes through
  ''' this instance.
  ''' </summary>
  Private ReadOnly graph As GraphService
  Private ReadOnly logger As Logger
  ''' <summary>
  ''' Supplies Env and Conn to every query, and Env to the setting reads.
  ''' </summary>
  Private ReadOnly ctx As O365Context

  Public Sub New(ByRef ctx As O365Context, ByRef logger As Logger)
    Me.ctx = ctx
    graph = New GraphService(ctx, logger)
    Me.logger = logger
  End Sub

  ''' <summary>
  ''' Builds the category list once and sends the same list to every user, so each user gets one
  ''' category per request type. ForSpecificUser is passed unchanged to the user query. With no
  ''' users or no request types it logs and returns without contacting any calendar.
  ''' </summary>
  Public Sub HandleCategories(Optional ForSpecificUser As Integer = 0)
    logger.LogInfo("Synchen categories")

    Dim users = New Queries.UserQuery(ctx.Env, ctx.Conn).GetUsersForCalendar(ForSpecificUser)
    If users Is Nothing OrElse users.Count = 0 Then
      logger.LogInfo("No users found to synch calendar for.")
      Exit Sub
    End If

    Dim requestTypes = New Queries.RequestTypesQuery(ctx.Env, ctx.Conn).GetRequestTypes(-1)
    If requestTypes Is Nothing OrElse requestTypes.Count = 0 Then
      logger.LogInfo("No request types found to synch.")
      Exit Sub
    End If

    Dim l As New List(Of Models.Calendar.OutlookCategory)
    For Each r In requestTypes
      ' The display name is the request type Description, the same string VulEvent puts in an
      ' event's Categories, so events pick up these categories.
      Dim category As New Models.Calendar.OutlookCategory With {
            .DisplayName = r.Description
          }
      ' A colour is set only when the type uses colour and has a value: a value of 3 becomes
      ' "Preset3". Otherwise Color is left unset.
      If r.UseColor AndAlso r.Color.HasValue Then
        category.Color = String.Format("Preset{0}", r.Color.Value)
      End If
      l.Add(category)
    Next

    For Each user In users
      ' Each user is handled in turn, blocking on the async call. There is no Try here, so an
      ' exception for one user ends the loop for the users after it.
      graph.InitCategoriesAsync(user, l).GetAwaiter().GetResult()
    Next
  End Sub

  ''' <summary>
  ''' Copies a request onto a Graph event body: importance, sensitivity, start and end, subject,
  ''' body, attendees, location, category, show-as, attachments, online meeting and reminder. Fields
  ''' whose condition is not met are left as they were on evt.
  ''' </summary>
  Private Sub VulEvent(ByRef r As Models.Request, ByRef evt As Models.Calendar.Event.EventCreate, ByRef DocFileType As DocFunctionsInc)
    With evt
      If r.RequestTypeInfo.UsePriority Then
        ' This applies only when the request type uses priority. Priorities 1 or 2 give high, 4 or
        ' 5 give low, and any other value, such as 3 or 0, gives normal.
        If r.RequestPriority = 1 OrElse r.RequestPriority = 2 Then : .Importance = "high"
        ElseIf r.RequestPriority = 4 OrElse r.RequestPriority = 5 Then : .Importance = "low"
        Else : .Importance = "normal"
        End If
      End If
      If r.RequestPrivate Then .Sensitivity = "private"
      ' Only date, hour and minute are kept, with seconds forced to 00, so a start at 14:37:45 is
      ' sent as T14:37:00. The string carries no offset; the time zone name tells the receiver how
      ' to read it.
      .Start = New Models.Calendar.Event.DateTimeTimeZone With {
        .DateTime = String.Format("{0:yyyy-MM-dd}T{1:HH:mm}:00", r.StartDate, r.StartDate),
        .TimeZone = "W. Europe Standard Time"
      }
      .End = New Models.Calendar.Event.DateTimeTimeZone With {
        .DateTime = String.Format("{0:yyyy-MM-dd}T{1:HH:mm}:00", r.EndDate, r.EndDate),
        .TimeZone = "W. Europe Standard Time"
      }
      .IsAllDay = r.IsAllDayEvent
      .Subject = r.Description
      .Body = New Models.Calendar.Event.ItemBody With {
        .Content = r.RequestComments,
        .ContentType = "html"
      }
      ' Attendees are added only when the type invites later and the contact list is not Nothing.
      ' An empty contact list yields an empty attendee list.
      If r.RequestTypeInfo.InviteLater AndAlso Not r.Contactpersons Is Nothing Then
        .Attendees = New List(Of Models.Calendar.Event.Attendee)
        For Each p In r.Contactpersons
          .Attendees.Add(New Models.Calendar.Event.Attendee With {
                    .EmailAddress = New Models.Calendar.Event.EmailAddress With {
                        .Address = p.Mail,
                        .Name = p.FullName
                    }
                })
        Next
      End If
      If Not String.IsNullOrWhiteSpace(r.Location) Then .Location = New Models.Calendar.Event.Location With {
          .DisplayName = r.Location,
          .LocationType = "default"
        }
      ' There is always exactly one category, the request type Description, which matches a
      ' category created by HandleCategories.
      .Categories = New List(Of String) From {r.RequestTypeInfo.Description}

      ' Codes B, O and W map to busy, oof and workingElsewhere. Any other non-blank code leaves
      ' ShowAs unset.
      If Not String.IsNullOrWhiteSpace(r.RequestTypeInfo.ShowAs) Then
        If r.RequestTypeInfo.ShowAs = "B" Then
          .ShowAs = "busy"
        ElseIf r.RequestTypeInfo.ShowAs = "O" Then
          .ShowAs = "oof"
        ElseIf r.RequestTypeInfo.ShowAs = "W" Then
          .ShowAs = "workingElsewhere"
        End If
      End If

      ' A non-null attachment list sets HasAttachments even when the list is empty. Each file's
      ' bytes are Base64-encoded, and its content type is derived from the file name.
      If Not r.Attachments Is Nothing Then
        .HasAttachments = True
        .Attachments = New List(Of Models.Mail.Message.MessageAttachment)
        For Each a In r.Attachments
          .Attachments.Add(
          New Models.Mail.Message.MessageAttachment With {
            .ContentBytes = Convert.ToBase64String(a.Content),
            .Name = a.FileName,
            .ContentType = DocFileType.GetFileContentType(a.FileName)
          }
        )
        Next
      End If

      If r.TeamMeeting Then
        .IsOnlineMeeting = True
        .OnlineMeetingProvider = "teamsForBusiness"
      End If
      ' The reminder follows the request type, but all-day events never get one. GetValueOrDefault
      ' treats a null IsAllDay as False.
      .IsReminderOn = r.RequestTypeInfo.UseReminder
      If .IsAllDay.GetValueOrDefault Then .IsReminderOn = False
    End With
  End Sub

  ''' <summary>
  ''' First clears items left in process by an earlier run, then builds per-employee batches in one
  ''' pass over the queue. It sends deletes, then declines, then updates, then creates. A failing
  ''' batch is logged and the next one still runs. Every fetched request, whatever its outcome, is
  ''' handed back to SetToProcessed at the end.
  ''' </summary>
  Public Sub SendCalenderItems(Optional ForSpecificUser As Integer = 0)
    Dim q = New Queries.RequestQuery(ctx.Env, ctx.Conn)
    Dim recovered = q.ResetInProcess(ForSpecificUser)
    If recovered > 0 Then
      logger.LogWarning(String.Format("{0} queue item(s) were still marked 'in process' from a previous run and have been reset.", recovered))
    End If

    Dim requests = q.GetRequestsToSend(ForSpecificUser)
    If requests Is Nothing OrElse requests.Count = 0 Then
      logger.LogInfo("No requests found to send.")
      Exit Sub
    End If
    logger.LogInfo(String.Format("{0} requests found.", requests.Count))

    ' Keyed by EmployeeID so that each action type costs one GraphService call per employee.
    Dim new_events As New Dictionary(Of Integer, List(Of Models.Calendar.Event.EventCreate))
    Dim upd_events As New Dictionary(Of Integer, List(Of Models.Calendar.Event.Event))
    Dim del_events As New Dictionary(Of Integer, List(Of Models.Calendar.Event.EventDelete))
    Dim dec_events As New Dictionary(Of Integer, List(Of Models.Calendar.Event.EventDecline))
    ' The User of the first queued request for an employee becomes the mailbox owner for all of
    ' that employee's batches.
    Dim owners As New Dictionary(Of Integer, Models.User)
    Dim DocFileType As New DocFunctionsInc(ctx.Env)

    For Each r In requests
      ' Skipped requests get no Graph call but are still part of the list passed to
      ' SetToProcessed.
      If Not r.ToProcess Then Continue For
      If Not owners.ContainsKey(r.EmployeeID) Then owners.Add(r.EmployeeID, r.User)
      If r.QueAction = Settings.QueActions.Delete Then
        Dim e As New Models.Calendar.Event.EventDelete With
          {
            .Id = r.ExchangeID,
            .RequestID = r.RequestID
          }
        If Not del_events.ContainsKey(r.EmployeeID) Then del_events.Add(r.EmployeeID, New List(Of Models.Calendar.Event.EventDelete))
        del_events(r.EmployeeID).Add(e)
      ElseIf r.QueAction = Settings.QueActions.Decline Then
        Dim e As New Models.Calendar.Event.EventDecline With
          {
            .Id = r.ExchangeID,
            .RequestID = r.RequestID
          }
        If Not dec_events.ContainsKey(r.EmployeeID) Then dec_events.Add(r.EmployeeID, New List(Of Models.Calendar.Event.EventDecline))
        dec_events(r.EmployeeID).Add(e)
      ElseIf r.QueAction = Settings.QueActions.[New] Then 'create
        Dim e As New Models.Calendar.Event.EventCreate With
          {
            .RequestID = r.RequestID
          }
        VulEvent(r, e, DocFileType)
        If Not new_events.ContainsKey(r.EmployeeID) Then new_events.Add(r.EmployeeID, New List(Of Models.Calendar.Event.EventCreate))
        new_events(r.EmployeeID).Add(e)
      ElseIf r.QueAction = Settings.QueActions.Update Then
        ' For an update with a series master id, a second event carrying only the master Id,
        ' RequestID and category is queued before the occurrence, under the same RequestID.
        If Not String.IsNullOrWhiteSpace(r.MasterExchangeID) Then
          Dim m As New Models.Calendar.Event.Event With {.Id = r.MasterExchangeID, .RequestID = r.RequestID}
          m.Categories = New List(Of String) From {r.RequestTypeInfo.Description}

          If Not upd_events.ContainsKey(r.EmployeeID) Then upd_events.Add(r.EmployeeID, New List(Of Models.Calendar.Event.Event))
          upd_events(r.EmployeeID).Add(m)
        End If
        Dim e As New Models.Calendar.Event.Event With {.Id = r.ExchangeID, .RequestID = r.RequestID}
        VulEvent(r, e, DocFileType)
        If Not upd_events.ContainsKey(r.EmployeeID) Then upd_events.Add(r.EmployeeID, New List(Of Models.Calendar.Event.Event))
        upd_events(r.EmployeeID).Add(e)
      End If
    Next


    If del_events.Count > 0 Then
      For Each d In del_events
        ' The key is always present, because owners gets each EmployeeID before any batch entry
        ' for it is added.
        Dim owner = owners.SingleOrDefault(Function(x) x.Key = d.Key).Value
        Try
          Dim messageresponses = graph.DeleteCalendarEventsAsync(owner, d.Value).GetAwaiter().GetResult()
          ' A Nothing result leaves the requests of this batch untouched.
          If messageresponses Is Nothing Then Continue For
          For Each messageresponse In messageresponses
            ' Results are matched back to requests by RequestID with a linear scan over all
            ' fetched requests.
            For Each r In requests
              If r.RequestID = messageresponse.RequestID Then
                If Not messageresponse.ErrorOccured Then
                  r.Processed = True
                  ' A successful delete clears ExchangeID, so the request is no longer linked to
                  ' any event.
                  r.ExchangeID = ""
                Else
                  r.Processed = False
                  r.ErrorText = String.Format("{0} - {1}", messageresponse.ErrorCode, messageresponse.ErrorMessage)
                  logger.LogError(String.Format("Error deleting request {0}: {1}", r.RequestHID, r.ErrorText))
                End If
              End If
            Next
          Next
        Catch ex As Exception
          ' An exception for one employee's batch leaves those requests unchanged; the loop goes
          ' on to the next employee.
          logger.LogError("Error deleting calendar items", ex)
        End Try
      Next
    End If

    If dec_events.Count > 0 Then
      For Each d In dec_events
        Dim owner = owners.SingleOrDefault(Function(x) x.Key = d.Key).Value
        Try
          ' Results are handled exactly like deletes: success unlinks the event, failure records
          ' code and message.
          Dim messageresponses = graph.DeclineCalendarEventsAsync(owner, d.Value).GetAwaiter().GetResult()
          If messageresponses Is Nothing Then Continue For
          For Each messageresponse In messageresponses
            For Each r In requests
              If r.RequestID = messageresponse.RequestID Then
                If Not messageresponse.ErrorOccured Then
                  r.Processed = True
                  r.ExchangeID = ""
                Else
                  r.Processed = False
                  r.ErrorText = String.Format("{0} - {1}", messageresponse.ErrorCode, messageresponse.ErrorMessage)
                  logger.LogError(String.Format("Error declining request {0}: {1}", r.RequestHID, r.ErrorText))
                End If
              End If
            Next
          Next
        Catch ex As Exception
          logger.LogError("Error declining calendar items", ex)
        End Try
      Next
    End If


    If upd_events.Count > 0 Then
      For Each e In upd_events
        Dim owner = owners.SingleOrDefault(Function(x) x.Key = e.Key).Value
        Try
          Dim messageresponses = graph.UpdateCalendarEventsAsync(owner, e.Value).GetAwaiter().GetResult()
          If messageresponses Is Nothing Then Continue For
          For Each messageresponse In messageresponses
            For Each r In requests
              If r.RequestID = messageresponse.RequestID Then
                If Not messageresponse.ErrorOccured Then
                  r.Processed = True
                  ' The new or updated event id from the first returned event is stored as the
                  ' request's link.
                  r.ExchangeID = messageresponse.Value.First.Id
                Else
                  ' A missing event is treated as a rejection: the request is rejected, marked
                  ' processed and unlinked. Continue For then moves on to the next request in the
                  ' inner scan.
                  If messageresponse.ErrorCode = "ErrorItemNotFound" Then
                    Try
                      Dim synService As New SynergyService(ctx, logger)
                      synService.RejectRequest(r.RequestID, r.EmployeeID)
                      r.Processed = True
                      r.ExchangeID = ""
                      Continue For
                    Catch ex As Exception
                      r.Processed = False
                      ' The null-conditional yields Nothing when there is no inner exception,
                      ' giving text such as "message.".
                      r.ErrorText = String.Format("{0}.{1}", ex.Message, ex.InnerException?.Message)
                      logger.LogError(String.Format("Error rejecting request {0}: {1}", r.RequestHID, r.ErrorText))
                      Continue For
                    End Try
                  End If
                  r.Processed = False
                  r.ErrorText = String.Format("{0} - {1}", messageresponse.ErrorCode, messageresponse.ErrorMessage)
                  logger.LogError(String.Format("Error updating request {0}: {1}", r.RequestHID, r.ErrorText))
                End If
              End If
            Next
          Next
        Catch ex As Exception
          logger.LogError("Error updating calendar items", ex)
        End Try
      Next
    End If

    If new_events.Count > 0 Then
      For Each e In new_events
        Dim owner = owners.SingleOrDefault(Function(x) x.Key = e.Key).Value
        Try
          Dim messageresponses = graph.CreateCalendarEventsAsync(owner, e.Value).GetAwaiter().GetResult()
          If messageresponses Is Nothing Then Continue For
          For Each messageresponse In messageresponses
            For Each r In requests
              If r.RequestID = messageresponse.RequestID Then
                If Not messageresponse.ErrorOccured Then
                  r.Processed = True
                  ' Storing the id of the created event links the request to it for later updates,
                  ' deletes and declines.
                  r.ExchangeID = messageresponse.Value.First.Id
                Else
                  r.Processed = False
                  r.ErrorText = String.Format("{0} - {1}", messageresponse.ErrorCode, messageresponse.ErrorMessage)
                  logger.LogError(String.Format("Error sending request {0}: {1}", r.RequestHID, r.ErrorText))
                End If
              End If
            Next
          Next
        Catch ex As Exception
          logger.LogError("Error sending calendar items", ex)
        End Try
      Next
    End If

    ' The whole list is passed, including skipped and failed requests, with the Processed,
    ' ExchangeID and ErrorText set above.
    q.SetToProcessed(requests)
  End Sub

  ''' <summary>
  ''' Processes users one by one. Any failure after the fetch sets u.Calendar to Nothing for that
  ''' user instead of keeping a half-updated state. All users are saved once at the end.
  ''' </summary>
  Public Sub ReceiveCalenderItems(Optional ForSpecificUser As Integer = 0)
    Dim q As New Queries.UserQuery(ctx.Env, ctx.Conn)
    Dim users As List(Of Models.User) = q.GetUsersForCalendar(ForSpecificUser)
    If users Is Nothing OrElse users.Count = 0 Then
      logger.LogInfo("No users to read calendar for.")
      Exit Sub
    End If

    Dim s As New SynergyService(ctx, logger)
    ' Defaults to today when the setting is absent. The same date is used for fetching and for
    ' storing.
    Dim since As DateTime = ctx.Env.Setting(Exact.Core.SettingType.System, "GarlaLixCalendarSince", DateTime.Now.Date)
    Dim domain As String = ctx.Env.Setting(Exact.Core.SettingType.System, "GarlaLixCalEmailDomain", "")
    For Each u As Models.User In users
      Dim messageresponse As Models.Calendar.Event.MessageResponse
      ' Calendar must be initialised before ControleerVerwijderdeItems and the DeltaLink
      ' assignment, which both dereference it.
      u.Calendar = graph.InitCalendar(u)
      logger.LogInfo(String.Format("Reading calendar for: {0}", u.EMail))
      ' A VB local declared without an initializer inside a loop keeps its value across
      ' iterations. Resetting it here stops a failed fetch from reusing the previous user's
      ' response.
      messageresponse = Nothing
      Try
        messageresponse = graph.GetCalendar(u, since)
        ' An empty response is only logged; it still goes through the deletion check and storing
        ' below.
        If messageresponse Is Nothing OrElse messageresponse.Value Is Nothing OrElse messageresponse.Value.Count = 0 Then
          logger.LogInfo(String.Format("No calendar-items found for: {0}", u.EMail))
        End If
      Catch ex As Exception
        logger.LogError(String.Format("Error receiving calendar items for user {0}: {1}. {2}. Stacktrace: {3}.", u.FullName, ex.Message, ex.InnerException?.Message, ex.StackTrace))
        u.Calendar = Nothing
      End Try
      If Not messageresponse Is Nothing Then
        Try
          'Controle of de gebruiker in deze kalendertijdframe items verwijderd heeft:
          ControleerVerwijderdeItems(u, messageresponse)
        Catch ex As Exception
          logger.LogError(String.Format("Error verifying removed calendar items for user {0}: {1}. {2}. Stacktrace: {3}.", u.FullName, ex.Message, ex.InnerException?.Message, ex.StackTrace))
          u.Calendar = Nothing
          ' Skips storing, so neither the items nor the new delta link are kept for this user.
          Continue For
        End Try
        Try
          ' Set before subject handling, so a failure there still advances the delta for the next
          ' run.
          u.Calendar.DeltaLink = messageresponse.DeltaLink
          logger.LogInfo(String.Format("{0} calendar-items found for: {1}", messageresponse.Value.Count, u.EMail))

          ' A per-user cache so each series master is resolved at most once. Five blank
          ' occurrences of one series cause at most one GetCalendarItemAsync call.
          Dim mastersubjects As New Dictionary(Of String, String)
          If messageresponse.Value.Count > 0 Then
            If messageresponse.Value.Any(Function(x) x.Type = "occurrence") Then
              For Each e In messageresponse.Value
                If e.Type = "occurrence" AndAlso String.IsNullOrWhiteSpace(e.Subject) Then
                  If Not mastersubjects.ContainsKey(e.SeriesMasterId) Then
                    If messageresponse.Value.Any(Function(x) x.Id = e.SeriesMasterId) Then 'In de Delta kan de Serie-Master zich bevinden, dus dit ophalen
                      Dim ms = messageresponse.Value.SingleOrDefault(Function(x) x.Id = e.SeriesMasterId)
                      mastersubjects.Add(e.SeriesMasterId, ms.Subject)
                    Else
                      Dim ms = graph.GetCalendarItemAsync(u, e.SeriesMasterId).GetAwaiter().GetResult()
                      If ms Is Nothing OrElse String.IsNullOrWhiteSpace(ms.Subject) Then
                        ' An unresolved master is cached as an empty subject, so it is not fetched
                        ' again for later occurrences.
                        mastersubjects.Add(e.SeriesMasterId, "")
                      Else
                        mastersubjects.Add(e.SeriesMasterId, ms.Subject)
                      End If
                    End If
                  End If
                  e.Subject = mastersubjects(e.SeriesMasterId)
                End If
              Next
            End If
          End If
        Catch ex As Exception
          ' Only logged; storing below still runs with whatever subjects were filled in.
          logger.LogError(String.Format("Error processing calendar items for user {0}: {1}. {2}. Stacktrace: {3}.", u.FullName, ex.Message, ex.InnerException?.Message, ex.StackTrace))
        End Try
        Try
          ' Value is non-null here because ControleerVerwijderdeItems replaces a null list with an
          ' empty one.
          s.StoreCalendarItems(u, messageresponse.Value, since, domain)
        Catch ex As Exception
          logger.LogError(String.Format("Error storing calendar items for user {0}: {1}. {2}. Stacktrace: {3}.", u.FullName, ex.Message, ex.InnerException?.Message, ex.StackTrace))
          u.Calendar = Nothing
          Continue For
        End Try

      End If
    Next
    ' Saves every user, including those whose Calendar was set to Nothing above.
    q.SaveUsersForCalendar(users)
  End Sub

  ''' <summary>
  ''' Merges removed events from the delta with deletions still unconfirmed from earlier runs, then
  ''' edits items.Value in place for each of them. It replaces the user's unconfirmed list with only
  ''' the ids that must be retried, so user.Calendar must already be set.
  ''' </summary>
  Private Sub ControleerVerwijderdeItems(ByRef user As Models.User, ByRef items As Models.Calendar.Event.MessageResponse)
    Dim teverifieren = user.Calendar.OnbevestigdVerwijderd
    If teverifieren Is Nothing Then teverifieren = New List(Of Models.OnbevestigdVerwijderdItem)
    If items.Value Is Nothing Then items.Value = New List(Of Models.Calendar.Event.Event)
    Dim verlopenitems As New List(Of Models.Calendar.Event.Event)
    ' An event counts as removed when its Removed info is present.
    verlopenitems.AddRange(items.Value.Where(Function(x) Not x.Removed Is Nothing))

    For Each ti In teverifieren
      Dim eventid = ti.Id
      'Ophalen of de event wel degelijk verwijderd is in Outlook.
      'Als de event tevens uit de Delta verwijderd is, zit die niet meer in de Delta-View. Dus de event moet apart opgehaald worden.
      If Not verlopenitems.Any(Function(x) x.Id = eventid) Then
        ' A carried-over id missing from this delta gets a synthetic deleted entry, so it goes
        ' through the same checks.
        verlopenitems.Add(New Models.Calendar.Event.Event With {.Id = eventid, .Removed = New Models.Calendar.Event.RemovedInfo With {.Reason = "deleted"}})
      End If
    Next

    Dim nogtebewaren As New List(Of Models.OnbevestigdVerwijderdItem)
    ' With nothing to check, the carried-over list is cleared.
    If verlopenitems.Count = 0 Then
      user.Calendar.OnbevestigdVerwijderd = nogtebewaren
      Exit Sub
    End If

    Dim q As New Queries.RequestQuery(ctx.Env, ctx.Conn)
    For Each verlopenitem As Models.Calendar.Event.Event In verlopenitems
      Dim eventid = verlopenitem.Id
      'Dan eerst een Request zoeken die verbonden is aan de ExchangeID. Dan is de event nog niet verwerkt en is deze nog niet afgekeurd (Rejected).
      'Dus een afgekeurde Request-event is niet meer verbonden met een ExchangeID.
      'Als het een Recurring event is (en er dus geen request bij hoort) dan is dit altijd resultaat.
      Dim ti = teverifieren.FirstOrDefault(Function(p) p.Id = eventid)
      ' No request is linked to this event id any more, so every entry with that id is dropped and
      ' nothing is stored for it.
      If Not q.IsGekoppeldAanExchangeID(eventid) Then
        'Request is dus afgekeurd (Rejected).
        'Of dit ging om een serie-item dan wel een losstaand item, dan moeten de items met eventid wegfilteren.
        items.Value.RemoveAll(Function(x) x.Id = eventid)
      Else
        'De Request is verbonden aan de ExchangeID. Dan zijn we er niet zeker van dat de gebruiker de item wel degelijk verwijderd heeft.
        'Want er kunnen maanden of zelfs jaren voorbij zijn. Items buiten de Delta hebben we niet opgehaald.
        'We kijken of de item nog bestaat. Enkele uitkomsten zijn:
        '• Exists — event is nog bij Outlook: neem de echte item op in de items.
        '• NotFound — event is echt verwijderd: neem het verwijderde item op in de items.
        '• Skipped / Failed (status onbekend, bijvoorbeeld AccessDenied) — niets doen; over-laten aan een volgende run.
        Dim probe As GraphService.ProbeUitkomst = graph.ProbeEventAsync(user, eventid).GetAwaiter().GetResult()
        Select Case probe.Result
          Case GraphService.ProbeResult.Exists
            'Maak het verwijderde item weg uit de lijst, want we willen de echte item toevoegen:
            items.Value.RemoveAll(Function(x) x.Id = eventid)
            ' An event that still exists replaces the removed entry, unless it is a series master,
            ' which is dropped entirely.
            If Not probe.Item Is Nothing AndAlso Not probe.Item.Type = "seriesMaster" Then
              'Voeg de echte item toe ter vergelijking met de queus, zodat deze verwerkt kan worden:
              items.Value.Add(probe.Item)
              logger.LogInfo(String.Format("Removed item {0} for {1} still exists in Outlook (outside delta window); processed as update.", eventid, user.EMail))
            Else
              'Het ging om een serie-item. Dat verwijderen we helemaal, want dat hebben we met zekerheid niet verwerkt en willen we verder ook niet verwerken:
              logger.LogInfo(String.Format("Removed item {0} for {1} still exists in Outlook (series master); nothing to do.", eventid, user.EMail))
            End If
          Case GraphService.ProbeResult.NotFound
            ' item is verwijderd. Zit het verwijderde item al in de items, dan is niets te doen.
            If items.Value.Any(Function(x) x.Id = eventid) Then Continue For
            items.Value.Add(verlopenitem)
          ' Status unknown: the entry is withheld this run and the attempt is counted.
          Case Else
            ' schors onbevestigde verwijdering: reeds in items aan de gang:
            items.Value.RemoveAll(Function(x) x.Id = eventid)
            'Bewaar het item om volgende keer te bezien of het verwijderd mocht zijn
            Dim pogingen = If(ti Is Nothing, 1, ti.Pogingen + 1)
            If pogingen >= 10 Then
              logger.LogError(String.Format("Removed item {0} for {1} could not be verified in {2} runs ({3}); giving up, request stays linked.", eventid, user.EMail, pogingen, probe.Status))
            Else
              nogtebewaren.Add(New Models.OnbevestigdVerwijderdItem With {.Id = eventid, .Pogingen = pogingen, .EersteKeer = If(ti Is Nothing, DateTime.Now, ti.EersteKeer)})
              logger.LogWarning(String.Format("Removed item {0} for {1} could not be verified ({2}); retry next run (attempt {3}).", eventid, user.EMail, probe.Status, pogingen))
            End If
        End Select
      End If
    Next
    ' Ids that were resolved or given up drop out here, because only nogtebewaren is kept.
    user.Calendar.OnbevestigdVerwijderd = nogtebewaren
  End Sub
End Class
End Namespace
