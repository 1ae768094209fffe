' Hooks calendar synchronisation into the saving of a request. Process is the entry point: it
' first decides whether the saved change must be queued for the calendar side, and then, for
' modifications only, may retype the request. ProcessQueueItems filters out ignored, demo-mode,
' disabled and out-of-range requests, resolves the employee's e-mail, and maps the kind of change
' to a queue action. StoreRequestInQueue logs that action through StoreInLog and merges it with
' any pending queue row. SwitchType retypes this request, or every open request sharing its master
' exchange ID, and flags those saves with GarlaLixIgnore so both steps exit early when this class
' processes them.
Imports GarlaLix.General
Imports GarlaLix.General.Queries
Imports Exact.Core
Imports Exact.Data
Imports Exact.Repository

''' <summary>
''' Keeps the property values and dirty flags supplied through its interfaces, and uses them
''' together with env, conn and term to decide queue actions.
''' </summary>
Public Class Request
    Inherits ERCBase
    Implements IErcProp, IErcPropDirty, IErcProcess

    ''' <summary>
    ''' Per-property dirty flags set through Dirty; a name that was never flagged counts as clean in
    ''' IsDirty.
    ''' </summary>
    Private DirtyProps As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Property values keyed by name; Value returns Nothing for an unknown name, and its setter
    ''' adds a new name or overwrites an existing one.
    ''' </summary>
    Private Props As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Employee's mail address, looked up in ProcessQueueItems and written into every log row by
    ''' StoreInLog.
    ''' </summary>
    Private UserEmail As String
    ''' <summary>
    ''' Request type cached by HandleThisType, reused while its ID matches the request's Type, and
    ''' read later for contact-person invites and the location field.
    ''' </summary>
    Private currentType As General.Models.Settings.RequestType = Nothing



    '#############################################################################################################
    Public Property Value(PropName As String) As Object Implements IErcProp.Value
        Get
            If Props.ContainsKey(PropName) Then Return Props(PropName)
            Return Nothing
        End Get
        Set(value As Object)
            If Props.ContainsKey(PropName) Then
                Props(PropName) = value
            Else
                Props.Add(PropName, value)
            End If
        End Set
    End Property

    '#############################################################################################################
    Public WriteOnly Property Dirty(PropName As String) As Boolean Implements IErcPropDirty.Dirty
        Set(value As Boolean)
            ' Dirty can only be set from outside; reading goes through the private IsDirty.
            If DirtyProps.ContainsKey(PropName) Then
                DirtyProps(PropName) = value
            Else
                DirtyProps.Add(PropName, value)
            End If
        End Set
    End Property

    '#############################################################################################################
    Private ReadOnly Property IsDirty(PropName As String) As Boolean
        Get
            If DirtyProps.ContainsKey(PropName) Then Return DirtyProps(PropName)
            Return False
        End Get
    End Property

    '#############################################################################################################
    Public Sub Process(EditMode As EREditMode) Implements IErcProcess.Process
        ' Queue processing runs first, so the queued action reflects the type as it was saved,
        ' before any retyping.
        ProcessQueueItems(EditMode)
        ' Retyping is considered only for modifications, never on insert.
        If EditMode = EREditMode.Modified Then SwitchType()
    End Sub

    '#############################################################################################################
    Private Sub SwitchType()
        ' Skipped for saves flagged GarlaLixIgnore, which includes the saves this method makes
        ' itself.
        If Not (Me("GarlaLixIgnore") IsNot Nothing AndAlso Me("GarlaLixIgnore")) Then
            ' The setting defaults to -1, in which case the method does nothing.
            Dim defType = env.Setting(SettingType.General, "GarlaLixCalendarDefType", -1)
            ' Only requests currently of the configured default type are candidates for retyping.
            If Not String.IsNullOrEmpty(defType) AndAlso defType <> -1 AndAlso Me("Type") = CInt(defType) Then
                Dim defTypeField = env.Setting(SettingType.General, "GarlaLixCalendarDefTypeField", "")
                ' The configured field must have changed in this save, be non-blank and differ
                ' from the current type. For example, with default type 10, setting the field to
                ' "12" retypes the request to 12, while "10" or an unchanged field leaves it
                ' alone.
                If Not String.IsNullOrEmpty(defTypeField) AndAlso Me.IsDirty(defTypeField) AndAlso
                    Not String.IsNullOrWhiteSpace(Me(defTypeField)) AndAlso Me(defTypeField) <> CStr(Me("Type")) Then
                    Dim fieldType As Integer
                    ' A non-numeric field value is ignored, and the parsed number must match an
                    ' existing request type.
                    If Integer.TryParse(Me(defTypeField), fieldType) Then
                        Dim RequestTypesQuery = New RequestTypesQuery(env, conn)
                        Dim RequestTypes = RequestTypesQuery.GetRequestTypes(fieldType)
                        If RequestTypes IsNot Nothing AndAlso RequestTypes.Count > 0 Then

                            ' Get ID's of requests to change to the new type.
                            Dim IDs As New List(Of String)
                            ' Without a master exchange ID only this request is retyped; with one,
                            ' every linked absence of the same current type whose Status is not 2
                            ' is retyped.
                            If Me("GarlaLixMasterExchangeID") Is Nothing Then
                                IDs.Add(Me("ID"))
                            Else
                                Dim Values = conn.QueryUnsecure("select a.ID from GarlaLixRequest r inner join Absences a on " _
                                                                & "r.LinkID = a.ID and a.Status <> 2 and a.Type = @P2 " _
                                                                & "where r.MasterExchangeID = @P1",
                                                                {Me("GarlaLixMasterExchangeID"), Me("Type")},
                                                                EDLQueryOptions.SingleColumn)
                                ' If the lookup returns nothing, this request is still retyped on
                                ' its own.
                                If Values Is Nothing Then
                                    IDs.Add(Me("ID"))
                                Else
                                    For i As Integer = 0 To UBound(Values)
                                        IDs.Add(Values(i))
                                    Next
                                End If
                            End If

                            ' Do it...
                            Dim RequestBc = New BusinessComponent(Me.env, "Request")
                            ' Each ID is locked for update and given the new type, and its trigger
                            ' field is cleared so the same value cannot trigger again; the
                            ' workflow is then rebuilt for the changed type.
                            For Each ReqId In IDs
                                RequestBc.Edit(ReqId, ERLockMode.RowForUpdate, EREditOptions.Normal)
                                With RequestBc
                                    .Prop("Type").Value = CInt(fieldType)
                                    .Prop(defTypeField).Value = Nothing
                                    .Prop("GarlaLixIgnore").Value = True
                                    .Update()
                                End With
                                Exact.Workflow.RequestFunctions.RebuildWorkflow(env, ReqId)
                            Next

                            ' Change description to handle type.
                            RequestBc.Edit(Me("ID"), ERLockMode.RowForUpdate, EREditOptions.Normal)
                            ' Runs after all retypes, saving this request once more with
                            ' Description marked dirty.
                            With RequestBc
                                .Prop("Description").Dirty = True
                                .Update()
                            End With

                        End If
                    End If
                End If
            End If
        End If
    End Sub

    '#############################################################################################################
    Private Sub ProcessQueueItems(EditMode As EREditMode)
        ' Cleared first so a log row never carries an address from an earlier call.
        UserEmail = ""
        ' Ignored saves, requests without an employee, and demo licences queue nothing.
        If Me("GarlaLixIgnore") IsNot Nothing AndAlso Me("GarlaLixIgnore") Then Exit Sub
        If Me("EmployeeID") Is Nothing OrElse Me("EmployeeID") = 0 Then Exit Sub
        If Settings.CheckLicense_InDemoMode(env) Then Exit Sub
        ' A request without an exchange ID must pass the calendar-enabled, Status 5, per-user,
        ' type and start-date checks; one already linked to an exchange item only needs its type
        ' to be handled.
        If Me("GarlaLixExchangeID") Is Nothing Then
            If Settings.SolutionDisabled_Calendar(env) OrElse Me("Status") = 5 Then Exit Sub
            If Not HandleThisUser() Then Exit Sub
            If Not HandleThisType() Then Exit Sub
            ' The cut-off defaults to today, so without the setting, requests starting before
            ' today are not synchronised.
            Dim SyncSince = CType(env.Setting(SettingType.General, "GarlaLixCalendarSince", Date.Now.Date), Date)
            If Me("StartDate") < SyncSince Then Exit Sub
        Else
            If Not HandleThisType() Then Exit Sub
        End If

        ' If we get here we need to do something, so get the email address.
        UserEmail = conn.QueryUnsecure("select mail from humres " _
                                           & "where res_id = @P1", Me("EmployeeID"))
        ' Every path below may log or queue using this address, so a missing e-mail throws before
        ' anything is written.
        If UserEmail Is Nothing OrElse String.IsNullOrWhiteSpace(UserEmail) Then _
            Throw New Exception(term.ConstructTerm(20005, "Missing", 12, ":Person",
                                                   5804, "-E-mail"))

        ' New items are queued on insert, or when Status is changed to 0 on a request that has no
        ' exchange ID.
        If EditMode = EREditMode.Insert OrElse
            (EditMode = EREditMode.Modified AndAlso IsDirty("Status") AndAlso Me("Status") = 0 AndAlso
            Me("GarlaLixExchangeID") Is Nothing) Then
            ' We don't add unprocessed requests into the queue.
            ' Unprocessed requests are comming in via API
            If currentType IsNot Nothing AndAlso currentType.InviteContactPerson AndAlso
                Me("CustomerContactID") IsNot Nothing AndAlso Me("StartDate") IsNot Nothing AndAlso
                Me("StartDate").Date >= Date.Now.Date Then
                ' Check if the e-mail is known to be able to invite the contact person
                Dim Email = conn.QueryUnsecure("select cnt_email from cicntp " _
                                                   & "where cnt_id = @P1 and cnt_email is not null", Me("CustomerContactID"))
                ' A contact without an e-mail makes the save throw before anything is logged or
                ' queued.
                If Email Is Nothing Then _
                    Throw New Exception(term.ConstructTerm(20005, "Missing", 8484, ":Contact person",
                                                           5804, "-E-mail"))
                StoreAttendees()
            End If
            StoreRequestInQueue(General.Settings.QueActions.[New])
        ElseIf IsDirty("Status") AndAlso Me("Status") = 2 Then
            ' A rejection is queued only when an exchange item exists; the reject mode stored for
            ' this request chooses between Decline and Delete.
            If Me("GarlaLixExchangeID") IsNot Nothing Then
                Dim RequestQuery = New RequestQuery(env, conn)
                If RequestQuery.GetRejectMode(Me("ID")) = RequestQuery.RejectModes.Reject Then
                    ' Reject
                    StoreRequestInQueue(General.Settings.QueActions.Decline)
                Else
                    ' Decline
                    StoreRequestInQueue(General.Settings.QueActions.Delete)
                End If
            End If
        ElseIf IsDirty("EmployeeID") Then
            ' A change of employee removes the item from the old calendar when one exists and then
            ' queues it as New. For example, with a pending Update row, the first call turns that
            ' row into Delete or Decline, and the second call finds that row and inserts a
            ' separate New row.
            If Me("GarlaLixExchangeID") IsNot Nothing Then
                Dim RequestQuery = New RequestQuery(env, conn)
                If RequestQuery.GetRejectMode(Me("ID")) = RequestQuery.RejectModes.Reject Then
                    ' Reject
                    StoreRequestInQueue(General.Settings.QueActions.Decline)
                Else
                    ' Decline
                    StoreRequestInQueue(General.Settings.QueActions.Delete)
                End If
            End If
            StoreRequestInQueue(General.Settings.QueActions.[New])
        Else

            ' Any other change queues something only when one of these properties changed; the
            ' type's location field is added when one is configured.
            Dim RelatedProperties As New List(Of String) From {"StartDate", "EndDate", "Type", "Description"}
            If currentType IsNot Nothing AndAlso
                currentType.LocationField IsNot Nothing AndAlso currentType.LocationField > 0 AndAlso
                Not String.IsNullOrEmpty(currentType.LocationFieldName) Then _
                RelatedProperties.Add(currentType.LocationFieldName)

            Dim SyncItems As Boolean = False
            For Each Prop In RelatedProperties
                If IsDirty(Prop) Then
                    SyncItems = True
                    Exit For
                End If
            Next

            If SyncItems Then
                ' A missing editable flag counts as editable.
                If Me("GarlaLixEditable") Is Nothing Then Me("GarlaLixEditable") = True
                ' For a linked item that is not editable, changing the start or end date throws,
                ' while changes to the other listed properties still queue an Update.
                If Me("GarlaLixExchangeID") IsNot Nothing AndAlso Not Me("GarlaLixEditable") AndAlso (IsDirty("StartDate") OrElse IsDirty("EndDate")) Then _
                    Throw New Exception(term.String(0, "U bent niet de organisator van dit agenda item. U kunt de datum van dit verzoek niet wijzigen."))
                ' Linked items get an Update; unlinked ones are queued as New.
                If Me("GarlaLixExchangeID") IsNot Nothing Then
                    ' Modify
                    StoreRequestInQueue(General.Settings.QueActions.Update)
                Else
                    StoreRequestInQueue(General.Settings.QueActions.[New])
                End If
            End If
        End If
    End Sub

    '#############################################################################################################
    Private Sub StoreAttendees()
        ' Relies on currentType being set; the only caller has passed HandleThisType returning
        ' True, which sets it.
        If Not currentType.InviteContactPerson OrElse Me("CustomerContactID") Is Nothing Then Exit Sub
        ' An attendee row is inserted only while none exists for this request, so repeated saves
        ' do not duplicate it.
        If conn.QueryUnsecure("select top 1 1 from GarlaLixRequestAttendees " _
                                  & "where LinkID = @P1", Me("ID")) Is Nothing Then
            Dim Result = conn.QueryUnsecure("select FullName, cnt_email from cicntp " _
                                                   & "where cnt_id = @P1", Me("CustomerContactID"), EDLQueryOptions.SingleRow)
            ' A contact that cannot be found is skipped without error.
            If Result Is Nothing Then Exit Sub
            Dim query As IQueryBuilder = New InsertBuilder(conn)
            With CType(query, InsertBuilder)
                .Table = "GarlaLixRequestAttendees"
                .AppendField("LinkID", Me("ID"))
                ' Result columns follow the select order: full name first, e-mail second.
                .AppendField("Name", Result(0))
                .AppendField("Email", Result(1))
            End With
            conn.Exec(query)
        End If
    End Sub

    '#############################################################################################################
    Private Sub StoreRequestInQueue(action As General.Settings.QueActions)

        ' Store the request into the log
        StoreInLog(action)

        ' Store the request into the queue
        Dim Values = conn.QueryUnsecure("select top 1 Action from GarlaLixQueue " _
                                            & "where RequestID = @P1 and InProcess = 0", Me("ID"))
        ' If a pending (InProcess 0) row exists and is neither Delete nor Decline, no row is
        ' added. A pending New is left as is, so New followed by Delete leaves the New row
        ' untouched. Any other pending action is overwritten, so Update followed by Delete leaves
        ' one Delete row. Otherwise a new row is inserted.
        If Values IsNot Nothing AndAlso
            Values <> General.Settings.QueActions.Delete AndAlso
            Values <> General.Settings.QueActions.Decline Then
            If Values <> General.Settings.QueActions.[New] Then
                Dim query As IQueryBuilder = New UpdateBuilder(conn)
                With CType(query, UpdateBuilder)
                    .Table = "GarlaLixQueue"
                    .AppendSetValue("Action", CType(action, Integer))
                    .AppendWhere("RequestID", Me("ID"))
                    .AppendWhere("InProcess", 0)
                    ' Matching on the action that was read keeps the update to that row.
                    .AppendWhere("Action", Values)
                End With
                conn.Exec(query)
            End If
        Else
            Dim query As IQueryBuilder = New InsertBuilder(conn)
            With CType(query, InsertBuilder)
                .Table = "GarlaLixQueue"
                .AppendField("RequestID", Me("ID"))
                .AppendField("RequestHID", Me("HumanID"))
                .AppendField("Action", CInt(action))
                ' Only removals carry the exchange ID in the queue row, so the row keeps it after
                ' the step below clears it from GarlaLixRequest. The update path above changes
                ' only Action, not ExchangeID.
                If action = General.Settings.QueActions.Delete OrElse
                    action = General.Settings.QueActions.Decline Then _
                    .AppendField("ExchangeID", Me("GarlaLixExchangeID"))
            End With
            conn.Exec(query)
        End If

        ' Remove the ExchangeID from the permanent storage.
        If action = General.Settings.QueActions.Delete OrElse
            action = General.Settings.QueActions.Decline Then
            ' Runs after the log and queue rows have copied the exchange ID. Only the stored link
            ' row is cleared here; this method does not reset the request's own GarlaLixExchangeID
            ' value.
            If Me("GarlaLixExchangeID") IsNot Nothing Then _
                conn.ExecUnsecure("update GarlaLixRequest set ExchangeID = null " _
                                      & "where LinkID = @P1", Me("ID"))
        End If
    End Sub

    '#############################################################################################################
    Private Sub StoreInLog(action As General.Settings.QueActions)
        ' Every queue call writes one log row, even when the queue merge adds or changes nothing;
        ' Direction "Q" and Success 1 are fixed here.
        Dim query As IQueryBuilder = New InsertBuilder(conn)
        With CType(query, InsertBuilder)
            .Table = "GarlaLixLog"
            .AppendField("RequestID", Me("ID"))
            .AppendField("RequestHID", Me("HumanID"))
            ' ProcessQueueItems sets UserEmail and checks it is not blank before any queue action,
            ' so it is filled here.
            .AppendField("Email", UserEmail)
            .AppendField("Direction", "Q")
            .AppendField("Action", CInt(action))
            .AppendField("Success", 1)
            If Me("GarlaLixExchangeID") IsNot Nothing Then _
                .AppendField("ExchangeID", Me("GarlaLixExchangeID"))
            .AppendField("SysCreated", Date.Now)
        End With
        conn.Exec(query)
    End Sub

    '#############################################################################################################
    Private Function HandleThisUser() As Boolean
        ' The per-employee decision comes from UserQuery; False makes ProcessQueueItems exit for
        ' requests without an exchange ID.
        With New UserQuery(env, conn)
            Return .SynchronizeCalendarForUser(Me("EmployeeID"))
        End With
    End Function

    '#############################################################################################################
    Private Function HandleThisType() As Boolean
        ' Reuses the cached type while its ID still matches, avoiding a query on repeated calls.
        If currentType IsNot Nothing AndAlso currentType.ID = Me("Type") Then
            Return True
        End If

        ' Cleared before the lookup so a failed lookup leaves no type from an earlier Type value.
        currentType = Nothing
        Dim RequestTypesQuery = New RequestTypesQuery(env, conn)
        Dim RequestTypes = RequestTypesQuery.GetRequestTypes(Me("Type"))
        If RequestTypes Is Nothing OrElse RequestTypes.Count = 0 Then Return False
        ' When several types are returned, the first one is used.
        currentType = RequestTypes(0)
        Return True
    End Function

End Class
