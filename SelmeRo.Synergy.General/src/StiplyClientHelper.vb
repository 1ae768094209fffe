' Connects the program to a remote signing service and mirrors what that service reports into
' local records. GetClient builds each client from per-connection settings read from
' SelmeRoConnections and cached in _Clients. Dispose writes that cache back as JSON. CreateDossier
' sends a dossier, writes a SelmeRoLog row keyed by the remote id and fills the Request records of
' the dossier and its signers. UpdateDossier later polls the same dossier, stores result
' documents, progress and IDIN rows, and closes the log row. Every remote call first passes
' through RequestThrottling, whose counters are shared by all callers.
Imports SelmeRo.Models.Read
Imports SelmeRo.Models.Create
Imports SelmeRo.Application
Imports Exact.Core
Imports System.Threading
Imports SelmeRo.Models

Public NotInheritable Class StiplyClientHelper : Implements IDisposable

    ''' <summary>
    ''' Shared by every caller and replaced on each read of Instance, so all methods use whichever
    ''' environment was passed most recently.
    ''' </summary>
    Private Shared env As Environment
    Private Shared mProxySettings As ProxySettings

    ''' <summary>
    ''' The per-minute ceiling; RequestThrottling subtracts a margin from it before comparing.
    ''' </summary>
    Private Const CALLS_PER_MINUTE As Integer = 300
    ''' <summary>
    ''' Start of the current counting window; Nothing until the first throttled call.
    ''' </summary>
    Private Shared mLastCall As Date? = Nothing
    ''' <summary>
    ''' Number of remote calls made in the current clock minute.
    ''' </summary>
    Private Shared mCallCounter As Integer = 0

    ''' <summary>
    ''' ExecutionAndPublication means the constructor runs at most once, even when several threads
    ''' reach Instance at the same time.
    ''' </summary>
    Private Shared ReadOnly _instance As New Lazy(Of StiplyClientHelper)(Function() New StiplyClientHelper, Threading.LazyThreadSafetyMode.ExecutionAndPublication)

    ''' <summary>
    ''' Stores pEnv in the shared env before handing out the single instance, so the environment
    ''' must be passed on every access.
    ''' </summary>
    Public Shared ReadOnly Property Instance(pEnv As Environment) As StiplyClientHelper
        Get
            env = pEnv
            Return _instance.Value
        End Get
    End Property


    ''' <summary>
    ''' Reads and caches settings for a connection when needed, then returns a new client built from
    ''' the cached settings plus the current proxy settings. ForceReadSettings re-reads the row even
    ''' when the connection is already cached.
    ''' </summary>
    Public Function GetClient(ConnectionId As Integer, Optional ForceReadSettings As Boolean = False) As StiplyClient
        Dim vSettings As Models.Settings

        ' The settings are read when the cache is missing or empty, when a re-read is forced, or
        ' when this connection has not been cached yet. Otherwise the cached object is reused as
        ' is.
        If _Clients Is Nothing OrElse _Clients.Count = 0 OrElse ForceReadSettings OrElse
            Not _Clients.ContainsKey(ConnectionId) Then
            ' Dispose sets the cache to Nothing, so it is rebuilt here on the next use.
            ' The next Dispose writes the rebuilt cache back again.
            If _Clients Is Nothing Then
                _Clients = New Dictionary(Of Integer, Models.Settings)
                Me.disposedValue = False
            End If

            ' The row's columns are indexed through ConnectionFields, whose order (0 ClientId, 1
            ' Secret, 2 OAuth) matches this select list.
            Dim vElement = env.Connection.QueryUnsecure(
            "select [ClientId], [Secret], [OAuth] from [dbo].[SelmeRoConnections] where [ID] = @P1", ConnectionId, CType(32, Exact.Data.EDLQueryOptions))

            ' An unknown connection id stops here, before anything is added to the cache.
            If vElement Is Nothing Then Throw New Exception(String.Format("Connection {0} not found.", ConnectionId))

            ' The OAuth column holds the JSON that Dispose saved from an earlier cache.
            Dim vOAuth As Object = vElement(ConnectionFields.OAuth)

            ' A blank OAuth value starts from a default settings object instead of deserializing.
            If String.IsNullOrWhiteSpace(vOAuth) Then
                vSettings = New Models.Settings
            Else
                vSettings = JSON.Deserialize(Of Models.Settings)(vOAuth)
            End If
            With vSettings
                ' The id and secret always come from their own columns, so these columns override
                ' any values restored from the JSON.
                .ClientID = CInt(vElement(ConnectionFields.ClientId))
                .ClientSecret = CStr(vElement(ConnectionFields.Secret))
                ' The service's address comes from the host setting when one is stored, else
                ' the model's own.
                Dim vURL As String = env.Setting(SettingType.Global, Settings.SETTING_URL, "")
                .URL = If(String.IsNullOrWhiteSpace(vURL), New Models.Settings().URL, vURL)
            End With

            ' A forced re-read replaces the existing entry; Add would throw on a duplicate key.
            If _Clients.ContainsKey(ConnectionId) Then
                _Clients(ConnectionId) = vSettings
            Else
                _Clients.Add(ConnectionId, vSettings)
            End If
        End If

        ' Proxy settings are read on every call rather than cached, so the client gets Nothing as
        ' its proxy unless a proxy is configured and UseProxy is set.
        Dim vProxy As Models.ProxySettings = Nothing

        Dim vProxySettings = Settings.GetProxySettings(env)
        If vProxySettings IsNot Nothing AndAlso vProxySettings.UseProxy Then
            vProxy = New Models.ProxySettings() With
            {
                .Address = vProxySettings.Address,
                .CurrentUser = vProxySettings.UseCurrentUser,
                .Password = vProxySettings.Password,
                .UserName = vProxySettings.UserName
            }
        End If

        ' Read back from the cache, so both a freshly read entry and an older cached entry reach
        ' the client the same way.
        vSettings = _Clients(ConnectionId)
        Return New StiplyClient(vSettings, vProxy)
    End Function
    ''' <summary>
    ''' Settings per connection id. Dispose sets this to Nothing, which makes GetClient rebuild it.
    ''' </summary>
    Private _Clients As New Dictionary(Of Integer, Models.Settings)


    ''' <summary>
    ''' Looks up the Absences ID for a HID and returns it as a string. UpdateDossier treats a blank
    ''' result as "request not found".
    ''' </summary>
    Private Function GetRequestID(HID As Integer) As String
        Dim qb As New Exact.Data.QueryBuilder(env.Connection) With {.Select = "ID", .From = "Absences"}
        qb.AppendWhereParameter("HID")
        Return CStr(env.Connection.Query(qb, HID, CType(16, Exact.Data.EDLQueryOptions)))
    End Function

    ''' <summary>
    ''' Counts calls per clock minute and sleeps until the next minute once the count passes the
    ''' ceiling minus a margin.
    ''' </summary>
    Private Sub RequestThrottling(Optional ForDocuments As Boolean = False)

        ' The first call ever opens a window with a count of 1 and never waits.
        If mLastCall Is Nothing Then
            mLastCall = Date.Now
            mCallCounter = 1
            Exit Sub
        End If

        Dim vNow As Date = Date.Now
        ' Day, hour and minute are compared, so a window lasts until the clock minute changes, not
        ' 60 seconds from its start. For example, a last call at 10:15:59 and a call now at
        ' 10:16:00 open a new window.
        If vNow.Day <> mLastCall.Value.Day OrElse
                vNow.Minute <> mLastCall.Value.Minute OrElse
                vNow.Hour <> mLastCall.Value.Hour Then
            mLastCall = Date.Now
            mCallCounter = 1
            Exit Sub
        End If

        ' Same clock minute, so this call is counted.
        mCallCounter += 1

        ' Normal calls may reach 300 - 5 = 295 per minute. Document downloads stop at 300 - 15 =
        ' 285, which leaves more headroom.
        Dim vMargin As Integer = 5
        If ForDocuments Then vMargin = 15
        Dim vMaxCalls = CALLS_PER_MINUTE - vMargin

        If mCallCounter <= vMaxCalls Then Exit Sub

        ' Sleeps until the start of the next minute. For example, at 10:15:20.5 the target is
        ' 10:16:20.5; minus 20 s that gives 10:16:00.5, and the difference is 40 s, so the wait is
        ' 40000 ms. The counter is not reset here; the next call sees the new minute and resets
        ' it.
        Dim vTargetTime = vNow.AddMinutes(1)
        Dim vTimeoutMs = (vTargetTime.AddSeconds(vNow.Second * -1) - vNow).Seconds * 1000
        Thread.Sleep(vTimeoutMs)
    End Sub

    ''' <summary>
    ''' Creates the dossier remotely, then logs it, saves its progress and updates the Request
    ''' records of the dossier and its matched signers. Returns the remote dossier id.
    ''' </summary>
    Public Function CreateDossier(ByRef client As StiplyClient, ByRef Dossier As CreateDossier) As Integer
        Dim vDossierRead As Models.Read.Dossier = Nothing
        Dim vRequestID As String
        Try
            RequestThrottling()
            vDossierRead = client.CreateDossier(Dossier.Dossier).GetAwaiter.GetResult
        Catch ex As SelmeRo.Models.ValidationException
            Dim vValidationResult As SelmeRo.Models.ValidationResult = ex.ValidationResult
            If vValidationResult.Errors IsNot Nothing AndAlso
                vValidationResult.Errors.Count > 0 Then
                Dim vErrors As String = "Validation errors:" & vbNewLine
                For Each vError In vValidationResult.Errors
                    vErrors &= vbNewLine & vError.ObjectName & "." & vError.PropertyName
                    If vError.IsMandatory Then vErrors &= " (Mandatory)"
                    If vError.MaximumLengthExceeded Then vErrors &= String.Format(" (Maximum length {0} exceed)", vError.MaximumLength)
                    If vError.MinimumValueExceeded Then vErrors &= String.Format(" (Minimum value is {0})", vError.MinimumValue)
                    If vError.MaximumValueExceeded Then vErrors &= String.Format(" (Maximum value is {0})", vError.MaximumValue)
                Next

                Throw New Exception(vErrors)
            Else
                ' A validation exception with no error list is reported with a generic message.
                Throw New Exception("Unexpected error occured")
            End If
        Catch ex As Exception
            Throw
        End Try

        ' The dossier's ExternalKey holds the Request HID. CInt throws if it is not numeric.
        vRequestID = GetRequestID(CInt(Dossier.Dossier.ExternalKey))

        ' The log row stores the remote id, which LogTable_Update later uses to find this row.
        LogTable_Create(vRequestID, vDossierRead.Id, Dossier)

        RequestThrottling()
        ' Progress is fetched right after creation, so the Request shows the first remote action.
        Dim vProgress = client.GetDossierProgress(vDossierRead.Id).GetAwaiter.GetResult

        SaveProgressLog(vRequestID, vProgress)

        ' One business component is reused, first for the dossier's Request and then for each
        ' signer's Request.
        Dim vBC As New Exact.Repository.BusinessComponent(env, "Request")
        With vBC
            .Edit(vRequestID)
            .Prop("Status").Value = 1
            ' FreeTextField_15 holds the remote dossier id here; on signer records it holds the
            ' remote signer id.
            .Prop("FreeTextField_15").Value = vDossierRead.Id
            .Prop("FreeDateField_05").Value = vDossierRead.ExpiresAt

            If vProgress IsNot Nothing AndAlso vProgress.Count > 0 Then
                ' The newest entry by CreatedAt supplies the action, value and date shown on the
                ' Request.
                Dim vProgess = vProgress.OrderByDescending(Function(x) x.CreatedAt).First
                .Prop("FreeTextField_14").Value = vProgess.Action
                If String.IsNullOrWhiteSpace(vProgess.Value) Then
                    .Prop("FreeTextField_13").Value = ""
                Else
                    .Prop("FreeTextField_13").Value = vProgess.Value
                End If

                .Prop("StartDateActual").Value = vProgess.CreatedAt
            End If

            .Update(False)
        End With

        'Update signer information
        If vDossierRead.Signers IsNot Nothing Then
            For Each vSigner In vDossierRead.Signers
                ' Remote signers are matched to local signers by e-mail, ignoring case. Remote
                ' signers with no local match are skipped. Two local signers sharing one e-mail
                ' make SingleOrDefault throw.
                If Dossier.Dossier.Signers.Any(Function(x) String.Compare(x.Email, vSigner.Email, True) = 0) Then
                    ' A local signer's ExternalKey is the id of that signer's own Request record,
                    ' so vRequestID now points at the signer.
                    vRequestID = Dossier.Dossier.Signers.SingleOrDefault(Function(x) String.Compare(x.Email, vSigner.Email, True) = 0).ExternalKey
                    With vBC
                        .Edit(vRequestID)
                        .Prop("Status").Value = 1
                        .Prop("FreeTextField_15").Value = vSigner.Id

                        RequestThrottling()
                        ' The signer is fetched again so its progress list can be stored and
                        ' shown.
                        Dim vSignerRead = client.GetSigner(vDossierRead.Id, vSigner.Id).GetAwaiter.GetResult()
                        If vSignerRead IsNot Nothing Then
                            SaveProgressLog(vRequestID, vSignerRead.Progress)

                            If vSignerRead.Progress IsNot Nothing AndAlso vSignerRead.Progress.Count > 0 Then
                                Dim vSignerProgress = vSignerRead.Progress.OrderByDescending(Function(x) x.CreatedAt).First
                                .Prop("FreeTextField_14").Value = vSignerProgress.Action
                                .Prop("StartDateActual").Value = vSignerProgress.CreatedAt
                            End If
                        End If
                        .Update(True)
                    End With
                End If
            Next
        End If

        Return vDossierRead.Id

    End Function
    ''' <summary>
    ''' Writes one SelmeRoLog row per created dossier, with counts of documents, attachments and
    ''' signer authentication methods.
    ''' </summary>
    Private Sub LogTable_Create(RequestID As String, StiplyID As Integer, ByRef Dossier As CreateDossier)

        Dim qb As New Exact.Data.InsertBuilder(env.Connection) With {.Table = "SelmeRoLog"}
        qb.AppendField("RequestID", RequestID)
        qb.AppendField("RequestHID", Dossier.Dossier.ExternalKey)
        qb.AppendField("RequestDescription", Dossier.Dossier.Title)
        qb.AppendField("StiplyID", StiplyID)
        qb.AppendField("ConnectionId", Dossier.ConnectionId)

        ' Terms attachments only set a flag. For example, three terms attachments still store
        ' HasGeneralConditions = 1.
        Dim vNumberOfTermsAndConditions = Dossier.Dossier.Attachments.Where(Function(x) x.Type = Enums.AttachmentTypes.Terms).Count
        If vNumberOfTermsAndConditions > 1 Then vNumberOfTermsAndConditions = 1

        qb.AppendField("DocumentSignCount", Dossier.Dossier.Documents.Count)
        ' Every attachment that is not of the Terms type counts as a plain attachment.
        qb.AppendField("DocumentAttachmentCount", Dossier.Dossier.Attachments.Where(Function(x) x.Type <> Enums.AttachmentTypes.Terms).Count)
        qb.AppendField("HasGeneralConditions", vNumberOfTermsAndConditions)

        ' Only signers whose role is Signer or Approver are counted in the three authentication
        ' counts.
        Dim vSMSSignerCount = Dossier.Dossier.Signers.Where(Function(x) (x.Role = Enums.SignerRoles.Signer OrElse x.Role = Enums.SignerRoles.Approver) AndAlso x.AuthenticationMethod = Enums.AuthenticationMethods.SMS).Count
        Dim viDinSignerCount = Dossier.Dossier.Signers.Where(Function(x) (x.Role = Enums.SignerRoles.Signer OrElse x.Role = Enums.SignerRoles.Approver) AndAlso x.AuthenticationMethod = Enums.AuthenticationMethods.IDIN).Count
        Dim viDinSignerCompletedCount = Dossier.Dossier.Signers.Where(Function(x) (x.Role = Enums.SignerRoles.Signer OrElse x.Role = Enums.SignerRoles.Approver) AndAlso x.AuthenticationMethod = CType(3, Enums.AuthenticationMethods)).Count

        qb.AppendField("SMSCount", vSMSSignerCount)
        qb.AppendField("iDinCount", viDinSignerCount)
        qb.AppendField("iDinCompleteCount", viDinSignerCompletedCount)

        env.Connection.Exec(qb)
    End Sub
    ''' <summary>
    ''' Marks the log row found by the remote id as completed or rejected. If no row exists, nothing
    ''' is done.
    ''' </summary>
    Private Sub LogTable_Update(StiplyID As Integer, Result As LogResults)
        Dim vID = env.Connection.QueryUnsecure("select ID from SelmeRoLog where StiplyID = @P1", StiplyID, CType(16, Exact.Data.EDLQueryOptions))
        If vID Is Nothing Then Exit Sub

        Dim qb As New Exact.Data.UpdateBuilder(env.Connection)
        With qb
            .Table = "SelmeRoLog"
            .AppendWhereParameter("ID")
            .AppendSetValue("Sysmodified", Date.Now)
            ' Completed sets IsCompleted; every other result sets IsRejected.
            If Result = LogResults.Completed Then
                .AppendSetValue("IsCompleted", 1)
            Else
                .AppendSetValue("IsRejected", 1)
            End If
        End With

        ' The looked-up row id fills the single ID where parameter.
        env.Connection.Exec(qb, vID)

    End Sub

    ''' <summary>
    ''' Marks a Request as expired: Status 2, action "dossier_expired", empty value and the current
    ''' time.
    ''' </summary>
    Private Sub RejectRequest(RequestID As String)
        Dim vBC As New Exact.Repository.BusinessComponent(env, "Request")
        With vBC
            .Edit(RequestID)
            .Prop("Status").Value = 2
            .Prop("FreeTextField_14").Value = "dossier_expired"
            .Prop("FreeTextField_13").Value = ""
            .Prop("StartDateActual").Value = Date.Now

            .Update(False)
        End With
    End Sub
    ''' <summary>
    ''' Polls one dossier and updates its signers, attachments and Request inside a transaction.
    ''' Returns the same Dossier with its new status fields set. Returns a new expired info object
    ''' when the remote record is gone, and Nothing when the remote read returns nothing.
    ''' </summary>
    Public Function UpdateDossier(ByRef client As StiplyClient, ByRef Dossier As StatusUpdateDossierInfo) As StatusUpdateDossierInfo

        Dim vDossierRead As Models.Read.Dossier = Nothing
        Dim vRequestID As String = GetRequestID(Dossier.ExternalKey)

        ' A missing Request stops here, before any remote call is made.
        If String.IsNullOrWhiteSpace(vRequestID) Then Throw New Exception(String.Format("Request with HID {0} not found.", Dossier.ExternalKey))

        Try
            RequestThrottling()
            vDossierRead = client.GetDossier(Dossier.ID).GetAwaiter.GetResult
        Catch ex As Exception
            ' Only the exact message "Record not found" is handled. The Request is marked expired
            ' and an info object with no signees is returned; every other error is rethrown.
            If ex.Message = "Record not found" Then
                RejectRequest(vRequestID)
                Return New StatusUpdateDossierInfo With
                {
                    .ExternalKey = Dossier.ExternalKey,
                    .ID = Dossier.ID,
                    .LastStatus = "dossier_expired",
                    .LastStatusDate = Date.Now,
                    .NewStatus = "dossier_expired",
                    .NewStatusDate = Date.Now,
                    .Title = Dossier.Title,
                    .Signees = New List(Of StatusUpdateDossierInfoSignee)
                }
            Else
                Throw
            End If
        End Try


        ' No remote dossier means no local writes at all.
        If vDossierRead Is Nothing Then
            Return Nothing
        End If

        Dim vDocFunctions As New Exact.Documents.Common.DocFunctionsInc(env)
        Dim vResultDocs As List(Of ResultDocument) = Nothing

        'Everything as transaction
        Dim vTrans As Exact.Data.EDLTransaction = env.Connection.CreateTransaction(IsolationLevel.ReadUncommitted)
        Try
            'Get dossier update
            RequestThrottling()
            Dim vProgress = client.GetDossierProgress(vDossierRead.Id).GetAwaiter.GetResult
            SaveProgressLog(vRequestID, vProgress)

            ' True once the dossier has reached a final state. A Completed dossier counts as final
            ' only when a proof document is among its downloads.
            Dim vDossierCompleted As Boolean = False

            If vDossierRead.Status = Models.Enums.DossierStatus.Completed Then

                RequestThrottling(True)
                ' Downloads use the larger throttling margin.
                vResultDocs = client.DownloadAllDocuments(vDossierRead.Id).GetAwaiter.GetResult
                If vResultDocs IsNot Nothing AndAlso vResultDocs.Count > 0 Then

                    ' Without a proof document, nothing is stored and the dossier is not treated
                    ' as final on this poll.
                    If vResultDocs.Exists(Function(x) x.DocumentType = ResultDocument.DocumentTypes.ProofDocument) Then
                        vDossierCompleted = True
                    Else
                        vDossierCompleted = False
                    End If

                    If vDossierCompleted Then
                        For Each vFile In vResultDocs
                            Select Case vFile.DocumentType
                                ' Attachments are skipped here; they are stored per signer further
                                ' below.
                                Case ResultDocument.DocumentTypes.Attachment

                                Case ResultDocument.DocumentTypes.ProofDocument
                                    ' The proof and the zip get fixed file names; every other type
                                    ' keeps its own file name.
                                    vDocFunctions.InsertDocumentAttachment(vRequestID, 4, "Proof.pdf", vFile.Document)

                                Case ResultDocument.DocumentTypes.ZIP
                                    vDocFunctions.InsertDocumentAttachment(vRequestID, 4, "Dossier.zip", vFile.Document)

                                Case Else
                                    vDocFunctions.InsertDocumentAttachment(vRequestID, 4, vFile.Filename, vFile.Document)

                            End Select
                        Next
                    End If
                End If

            ElseIf vDossierRead.Status = Models.Enums.DossierStatus.Expired OrElse
                    vDossierRead.Status = Models.Enums.DossierStatus.Canceled OrElse
                    vDossierRead.Status = Models.Enums.DossierStatus.Rejected OrElse
                    vDossierRead.Status = Models.Enums.DossierStatus.Purged Then
                ' Expired, canceled, rejected and purged dossiers are final without downloading
                ' anything.
                vDossierCompleted = True
            End If

            Dim vBC As New Exact.Repository.BusinessComponent(env, "Request")

            ' Each signee is handled separately. An exception is caught and its message is written
            ' into that signee's NewStatus, so the remaining signees and the Request update still
            ' run.
            For Each vSigner In Dossier.Signees
                Try
                    Dim vSignerSSN As String = vSigner.ExternalKey

                    RequestThrottling()
                    Dim vDossierSigner = client.GetSigner(vDossierRead.Id, vSigner.ID).GetAwaiter.GetResult

                    ' Attachments uploaded by this signer are stored on the signer's own Request
                    ' record.
                    If vDossierRead.Status = Models.Enums.DossierStatus.Completed AndAlso
                        vResultDocs IsNot Nothing AndAlso vResultDocs.Count > 0 Then
                        For Each vDoc In vResultDocs
                            If vDoc.DocumentType = ResultDocument.DocumentTypes.Attachment AndAlso vDoc.SignerID = vSigner.ID Then
                                ' The index prefixes the file name when the attachment's name
                                ' matches one of the signer's three upload descriptions. For
                                ' example, a match in FreeTextField_08 gives "2. scan.pdf", while
                                ' no match keeps the plain name.
                                Dim vIndex = GetNumberOfFileUpload(vSignerSSN, vDoc.Name)
                                Dim vFilename As String
                                If vIndex = 0 Then
                                    vFilename = vDoc.Filename
                                Else
                                    vFilename = String.Format("{0}. {1}", vIndex, vDoc.Filename)
                                End If
                                vDocFunctions.InsertDocumentAttachment(vSignerSSN, 4, vFilename, vDoc.Document)
                            End If
                        Next
                    End If


                    ' The signer's ExternalKey serves both as the key for its status rows and as
                    ' the Request record being edited.
                    SaveProgressLog(vSignerSSN, vDossierSigner.Progress)

                    With vBC
                        ' A signer without progress is not edited at all.
                        If vDossierSigner.Progress IsNot Nothing AndAlso vDossierSigner.Progress.Count > 0 Then
                            .Edit(vSignerSSN)

                            Dim vSignerProgress = vDossierSigner.Progress.OrderByDescending(Function(x) x.CreatedAt).First
                            .Prop("FreeTextField_14").Value = vSignerProgress.Action
                            .Prop("StartDateActual").Value = vSignerProgress.CreatedAt
                            If Not String.IsNullOrWhiteSpace(vDossierSigner.RejectReason) Then
                                .Prop("WorkflowComments").Value = vDossierSigner.RejectReason
                            End If

                            ' The new status is written onto the caller's signee object so the
                            ' returned info reflects it.
                            vSigner.NewStatus = vSignerProgress.Action
                            vSigner.NewStatusDate = vSignerProgress.CreatedAt

                            ' IDIN data and end dates are only saved once the dossier is final.
                            If vDossierCompleted Then
                                SaveiDinData(vSignerSSN, vDossierSigner.iDin)

                                ' The signer is closed with Status 4 when the dossier is Completed
                                ' or when its last action is one of these three.
                                If vDossierRead.Status = Models.Enums.DossierStatus.Completed OrElse
                                    vSignerProgress.Action = "completed" OrElse
                                    vSignerProgress.Action = "mail_signed_doc_to_signer_sent" OrElse
                                    vSignerProgress.Action = "document_fields_filled" Then
                                    .Prop("EndDateActual").Value = vSignerProgress.CreatedAt
                                    .Prop("Status").Value = 4

                                ElseIf vDossierRead.Status = Models.Enums.DossierStatus.Expired OrElse
                                        vDossierRead.Status = Models.Enums.DossierStatus.Canceled OrElse
                                        vDossierRead.Status = Models.Enums.DossierStatus.Purged Then
                                    ' Missing dates are filled with the current time. CanceledAt
                                    ' is read again when the dossier's Request is updated.
                                    If Not vDossierRead.CanceledAt.HasValue Then vDossierRead.CanceledAt = Date.Now
                                    If Not Dossier.NewStatusDate.HasValue Then Dossier.NewStatusDate = Date.Now
                                    .Prop("EndDateActual").Value = Dossier.NewStatusDate

                                ElseIf vDossierRead.Status = Models.Enums.DossierStatus.Rejected Then
                                    ' For a rejected dossier, a signer with no reject reason gets
                                    ' the dossier's NewStatusDate; the signer who gave a reason
                                    ' gets its own progress date.
                                    If String.IsNullOrWhiteSpace(vDossierSigner.RejectReason) Then
                                        .Prop("EndDateActual").Value = Dossier.NewStatusDate
                                    Else
                                        .Prop("EndDateActual").Value = vSignerProgress.CreatedAt
                                    End If

                                End If
                            End If

                            .Update(True)
                        End If
                    End With
                Catch ex As Exception
                    vSigner.NewStatus = ex.Message
                End Try
            Next

            ' The dossier's own Request is updated after all signees.
            With vBC
                .Edit(vRequestID)

                ' Only final dossiers close the log row and set the Status: Completed gives
                ' IsCompleted and Status 4; the terminal states give IsRejected and Status 2.
                If vDossierCompleted Then
                    If vDossierRead.Status = Models.Enums.DossierStatus.Completed Then
                        LogTable_Update(vDossierRead.Id, LogResults.Completed)
                        .Prop("Status").Value = 4

                    ElseIf vDossierRead.Status = Models.Enums.DossierStatus.Expired OrElse
                            vDossierRead.Status = Models.Enums.DossierStatus.Canceled OrElse
                        vDossierRead.Status = Models.Enums.DossierStatus.Purged OrElse
                            vDossierRead.Status = Models.Enums.DossierStatus.Rejected Then
                        LogTable_Update(vDossierRead.Id, LogResults.Rejected)
                        .Prop("Status").Value = 2

                    End If
                End If

                ' For expired, canceled and purged dossiers, the action is always
                ' "dossier_expired", dated at CanceledAt, which was filled earlier if it was
                ' empty.
                If vDossierRead.Status = Models.Enums.DossierStatus.Expired OrElse
                    vDossierRead.Status = Models.Enums.DossierStatus.Canceled OrElse
                        vDossierRead.Status = Models.Enums.DossierStatus.Purged Then
                    .Prop("FreeTextField_14").Value = "dossier_expired"
                    .Prop("FreeTextField_13").Value = ""
                    .Prop("StartDateActual").Value = vDossierRead.CanceledAt.GetValueOrDefault(Date.Now)

                ElseIf vDossierRead.Status = Models.Enums.DossierStatus.Rejected Then
                    .Prop("FreeTextField_14").Value = "dossier_rejected"
                    If String.IsNullOrWhiteSpace(vDossierRead.RejectedReason) Then
                        .Prop("FreeTextField_13").Value = ""
                    Else
                        ' The reason is cut to 60 characters; a 75-character reason keeps its
                        ' first 60.
                        .Prop("FreeTextField_13").Value = If(vDossierRead.RejectedReason.Length > 60, vDossierRead.RejectedReason.Substring(0, 60), vDossierRead.RejectedReason)
                    End If
                    ' RejectedAt must have a value for a rejected dossier; .Value throws
                    ' otherwise.
                    .Prop("StartDateActual").Value = vDossierRead.RejectedAt.Value

                ElseIf vProgress IsNot Nothing AndAlso vProgress.Count > 0 Then
                    ' Any other status shows the newest progress entry and copies it onto the
                    ' returned info.
                    Dim vProgess = vProgress.OrderByDescending(Function(x) x.CreatedAt).First
                    .Prop("FreeTextField_14").Value = vProgess.Action
                    If String.IsNullOrWhiteSpace(vProgess.Value) Then
                        .Prop("FreeTextField_13").Value = ""
                    Else
                        .Prop("FreeTextField_13").Value = vProgess.Value
                    End If
                    .Prop("StartDateActual").Value = vProgess.CreatedAt

                    Dossier.NewStatus = vProgess.Action
                    Dossier.NewStatusDate = vProgess.CreatedAt

                    ' Once all signers have signed, the newest progress date also becomes the end
                    ' date.
                    If vDossierRead.AllSignedAt.HasValue Then
                        .Prop("EndDateActual").Value = vProgess.CreatedAt
                    End If
                End If

                .Update(True)
            End With
            vTrans.Commit()

        Catch ex As Exception
            vTrans.Rollback()
            Throw
        End Try

        Return Dossier
    End Function
    ''' <summary>
    ''' Compares the description, ignoring case, with three upload fields in order and returns the
    ''' position of the first match (1 to 3). Returns 0 when nothing matches or the row is missing.
    ''' </summary>
    Private Function GetNumberOfFileUpload(RequestID As String, description As String) As Integer
        Dim vResult = env.Connection.QueryUnsecure("select FreeTextField_07, FreeTextField_08, FreeTextField_09 from Absences where ID = @P1", RequestID, CType(32, Exact.Data.EDLQueryOptions))
        If vResult Is Nothing Then
            Return 0
        End If

        If Not String.IsNullOrWhiteSpace(vResult(0)) AndAlso
                String.Compare(vResult(0), description, True) = 0 Then
            Return 1
        ElseIf Not String.IsNullOrWhiteSpace(vResult(1)) AndAlso
                String.Compare(vResult(1), description, True) = 0 Then
            Return 2
        ElseIf Not String.IsNullOrWhiteSpace(vResult(2)) AndAlso
                String.Compare(vResult(2), description, True) = 0 Then
            Return 3
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Replaces all status rows of a Request with the given progress list. Nothing or an empty list
    ''' leaves the existing rows untouched.
    ''' </summary>
    Private Sub SaveProgressLog(RequestID As String, ByRef progress As List(Of Models.Read.Progress))
        If progress Is Nothing OrElse progress.Count = 0 Then Exit Sub

        ' Deleting first keeps repeated polls from duplicating rows.
        env.Connection.ExecUnsecure("delete from SelmeRoStatus where RequestID = @P1", RequestID)

        ' Details longer than this are cut; a 300-character value stores its first 255.
        Const DetailsLength As Integer = 255

        For Each vProgress In progress
            Dim qb As New Exact.Data.InsertBuilder(env.Connection)
            With qb
                .Table = "SelmeRoStatus"
                .AppendField("RequestID", RequestID)
                .AppendField("Action", vProgress.Action)
                .AppendField("ActionDate", vProgress.CreatedAt)
                If Not String.IsNullOrWhiteSpace(vProgress.Value) Then
                    If vProgress.Value.Length > DetailsLength Then
                        .AppendField("Details", vProgress.Value.Substring(0, DetailsLength))
                    Else
                        .AppendField("Details", vProgress.Value)
                    End If
                End If
                ' Optional columns are only written when they have text.
                If Not String.IsNullOrWhiteSpace(vProgress.IP) Then .AppendField("IP", vProgress.IP)
                If Not String.IsNullOrWhiteSpace(vProgress.Location) Then .AppendField("Location", vProgress.Location)
                If Not String.IsNullOrWhiteSpace(vProgress.System) Then .AppendField("System", vProgress.System)
                .AppendField("Syscreator", env.ResourceID)
            End With

            env.Connection.Exec(qb)
        Next
    End Sub

    ''' <summary>
    ''' Keeps at most one IDIN row per Request by replacing it. A blank id or Nothing as data leaves
    ''' the table unchanged.
    ''' </summary>
    Private Sub SaveiDinData(RequestID As String, ByRef idin As Models.Read.DossierSigneriDin)
        If String.IsNullOrWhiteSpace(RequestID) Then Exit Sub
        If idin Is Nothing Then Exit Sub

        env.Connection.ExecUnsecure("delete from SelmeRoiDin where RequestID = @P1", RequestID)

        Dim qb As New Exact.Data.InsertBuilder(env.Connection)
        With qb
            .Table = "SelmeRoiDin"
            .AppendField("RequestID", RequestID)
            If Not String.IsNullOrWhiteSpace(idin.Name) Then .AppendField("Name", idin.Name)
            ' The date of birth is written only when the nullable value is present.
            If idin.DateOfBirth IsNot Nothing Then .AppendField("DateOfBirth", idin.DateOfBirth.Value)
            If Not String.IsNullOrWhiteSpace(idin.Gender) Then .AppendField("Gender", idin.Gender)
            If Not String.IsNullOrWhiteSpace(idin.Address) Then .AppendField("Address", idin.Address)
            If Not String.IsNullOrWhiteSpace(idin.Email) Then .AppendField("Email", idin.Email)
            If Not String.IsNullOrWhiteSpace(idin.Phone) Then .AppendField("Phone", idin.Phone)
            If Not String.IsNullOrWhiteSpace(idin.Bin) Then .AppendField("Bin", idin.Bin)
        End With

        env.Connection.Exec(qb)
    End Sub

    ''' <summary>
    ''' Sends a reminder, then re-polls the dossier through UpdateDossier so local status reflects
    ''' it. The poll result is discarded.
    ''' </summary>
    Public Sub SendReminder(ByRef client As StiplyClient, DossierID As Integer, RequestID As String, RequestHID As Integer)
        RequestThrottling()
        client.SendReminder(DossierID).GetAwaiter.GetResult()

        Dim qDossiersToUpdate As New Queries.GetDossiersToUpdate(env, False)
        Dim vDossiersToUpdate As List(Of StatusUpdateDossierInfo) = qDossiersToUpdate.GetDossiersToUpdate(RequestID, RequestHID)
        ' Only the first dossier returned by the query is polled.
        If vDossiersToUpdate IsNot Nothing AndAlso vDossiersToUpdate.Count > 0 Then
            UpdateDossier(client, vDossiersToUpdate(0))
        End If
    End Sub

    ''' <summary>
    ''' Optionally cancels the dossier remotely, notifying signers, and then sets the Request to
    ''' Status 2. Errors in either step are ignored, so the status update runs even when the cancel
    ''' fails.
    ''' </summary>
    Public Sub DeleteDossier(ByRef client As StiplyClient, ByRef Dossier As DeleteDossierInfo, Cancel As Boolean)

        Dim vRequestID As String = GetRequestID(Dossier.ExternalKey)

        If Cancel Then
            Try
                RequestThrottling()
                client.CancelDossier(
                    Dossier.ID,
                    New Models.Update.CancelDossier With {.NotifySigners = True}
                ).GetAwaiter.GetResult()
            Catch ex As Exception

            End Try
        End If

        Try
            Dim vBC As New Exact.Repository.BusinessComponent(env, "Request")
            With vBC
                .Edit(vRequestID)
                .Prop("Status").Value = 2
                .Update(True)
            End With
        Catch ex As Exception

        End Try
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Reset to False by GetClient whenever it rebuilds the cache.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Private Sub Dispose(disposing As Boolean)
        ' On a Dispose after the cache was built, each cached connection's settings are written
        ' back as JSON to the OAuth column that GetClient reads. The cache is then dropped.
        If Not Me.disposedValue Then
            ' Settings are only saved on an explicit Dispose.
            If disposing Then
                If _Clients IsNot Nothing Then
                    For Each vClient In _Clients
                        Dim vSettingS As String = JSON.Serialize(vClient.Value)

                        ' The parameter order fills @P1 with the JSON, @P2 with the modifier and
                        ' @P3 with the connection id.
                        Dim vParameters As New List(Of Object)
                        vParameters.Add(vSettingS)
                        vParameters.Add(env.ResourceID)
                        vParameters.Add(vClient.Key)

                        Dim vSQL As String =
                         "update [dbo].[SelmeRoConnections] " &
                         "set [OAuth] = @P1, [SysModified] = getdate(), [SysModifier] = @P2 " &
                         "where [ID] = @P3"

                        env.Connection.ExecUnsecure(vSQL, vParameters.ToArray)
                    Next
                    _Clients.Clear()
                    ' Nothing tells GetClient to build a new cache on its next call.
                    _Clients = Nothing
                End If
            End If

            Me.disposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Column positions in the row that GetClient reads, in the order of its select list.
    ''' </summary>
    Private Enum ConnectionFields
        ClientId
        Secret
        OAuth
    End Enum

    ''' <summary>
    ''' The outcome LogTable_Update records: Completed sets IsCompleted, Rejected sets IsRejected.
    ''' </summary>
    Private Enum LogResults
        Completed
        Rejected
    End Enum
End Class
