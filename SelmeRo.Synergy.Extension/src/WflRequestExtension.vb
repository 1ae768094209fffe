Imports System.Web.UI.WebControls
Imports SelmeRo.Synergy.General

''' <summary>
''' Page extension for WflRequest. It only acts when the dossier request type setting is at
''' least 1 and the open request is of the dossier or the signee type. All other requests are
''' left untouched.
''' </summary>
Public Class WflRequestExtension
    Inherits Exact.Web.UI.Page.ApplicationExtensionBase

    ''' <summary>
    ''' The member order must match the column order of the select in GetSignersData, because
    ''' rows are read by position. StiplyStatus maps to FreeTextField_14, StiplyStatusDate to
    ''' StartDateActual and SigningOrder to FreeIntField_05.
    ''' </summary>
    Private Enum SignerFields
        ID
        HID
        Name
        Role
        Email
        StatusDescription
        StatusDescriptionTermID
        Status
        StiplyStatus
        StiplyStatusDate
        SigningOrder
    End Enum

    ''' <summary>
    ''' The order must match the select in GetLogData: Action, ActionDate, Details.
    ''' </summary>
    Private Enum LogFields
        Action
        ActionDate
        Details
    End Enum

    ''' <summary>
    ''' The order must match the select in GetiDinData. This is the storage order, not the order
    ''' in which the rows are displayed.
    ''' </summary>
    Private Enum iDinFields
        Name
        DateOfBirth
        Gender
        Address
        Email
        Phone
    End Enum

    Private RequestType_Dossier As Integer
    Private RequestType_Signee As Integer

    Private WithEvents lvSigners As Exact.Web.UI.Controls.ListView
    Private WithEvents lvLog As Exact.Web.UI.Controls.ListView
    Private WithEvents lviDin As Exact.Web.UI.Controls.ListView
    Private mRequestID As String
    Private mStatus As Integer?

    Public Overrides Sub AfterLoad()
        MyBase.AfterLoad()

        ' A missing setting yields 0, and any value below 1 stops all processing below.
        RequestType_Dossier = env.Setting(Exact.Core.SettingType.AdministrationVal, "AlreTorSelmeRoReqTypeDossier", 0)
        RequestType_Signee = env.Setting(Exact.Core.SettingType.AdministrationVal, "AlreTorSelmeRoReqTypeSigner", 0)

        ' we do not need to work on SelmeRo when the RequestType_Dossier is not defined ...
        If RequestType_Dossier < 1 Then
            Exit Sub
        End If

        ' we need to know the request type current activity is working on
        Dim NowRequestType As Integer = GetCurrentRequestType()
        If NowRequestType <> RequestType_Dossier AndAlso NowRequestType <> RequestType_Signee Then
            Exit Sub
        End If

        ' now we need to hide all buttons not to be used
        HideButtons(NowRequestType)

        ' we only add the resend button if App:ActSign is licenced
        Dim licensed As Boolean = Validators.SelmeRoIsLicensed(env, Nothing)
        ' This runs whether or not a licence exists. Without a licence it still adds the
        ' button, but disabled. Only HandleResendButton, which actually sends, is gated on the
        ' licence.
        ResendButton(licensed)
        ' we cannot do anything extra for App:ActSign when not licensed
        ' else we handle a 'Resend button'
        If licensed Then
            HandleResendButton(NowRequestType = RequestType_Dossier)
        End If

        ' the log is always filled and is shown for some actions only
        AddListWithLog()

        ' now we setup the remainder of the screen
        Select NowRequestType
            ' The case values are variables. If both settings hold the same type, the first
            ' matching branch, the dossier branch, is taken.
            Case RequestType_Dossier
                SetFilterToDocumentField()
                AddListWithSigners()
                DisableExtention()
                ShowConnections()

            Case RequestType_Signee
                SetFilterToRelatedRequestIDField()
                SetRedirectTo()
                AddListWithiDinData()
        End Select

    End Sub

    ''' <summary>
    ''' gives us the current requestType
    ''' </summary>
    Private Function GetCurrentRequestType() As Integer

        ' our button insert 'BCAction = 0'
        If page.Request.QueryString("BCAction") = 0 Then
            ' With BCAction 0 the request is new and has no ID yet, so the type comes from the
            ' query string. GetNewSignerLink relies on this by passing Type there.
            Return page.Request.QueryString("Type")
        End If

        Dim requestID As String = GetCurrentRequestID()
        ' Without an ID the type is 0, which matches neither setting, so AfterLoad stops.
        If String.IsNullOrWhiteSpace(requestID) Then
            Return 0
        End If

        Dim requestType As Object = conn.QueryUnsecure(
            "select Type from Absences where ID = @P1",
            requestID, Exact.Data.EDLQueryOptions.SingleValue, Nothing, -1)

        If requestType Is Nothing Then
            ' should not normally happen
            Return 0
        End If

        Return requestType
    End Function

    ''' <summary>
    ''' gives us the requestID we are working on
    ''' </summary>
    Private Function GetCurrentRequestID() As String
        ' The ID is resolved once and cached, so every query on this page uses the same ID.
        ' The RequestID field, which is filled during save, takes precedence over the ID in
        ' the query string.
        If String.IsNullOrWhiteSpace(mRequestID) Then
            ' during save, the ID is in the RequestID field
            Dim id As Exact.Web.UI.Controls.InputField = TryCast(page.FindControl("RequestID"), Exact.Web.UI.Controls.InputField)
            If id Is Nothing OrElse id.Value Is Nothing Then
                mRequestID = page.Request.QueryString("ID")
            Else
                mRequestID = CStr(id.Value)
            End If
        End If
        Return mRequestID
    End Function

    ''' <summary>
    ''' gives us the status for the requestID we are working on
    ''' </summary>
    Private Function GetCurrentStatus() As Integer
        ' The status is read once per page instance and cached. A missing row counts as status
        ' 0, so it is treated like a new request.
        If Not mStatus.HasValue Then
            Dim newStatus As Object = conn.QueryUnsecure(
                "select Status from Absences where ID = @P1",
                GetCurrentRequestID(), Exact.Data.EDLQueryOptions.SingleValue, Nothing, -1)

            If newStatus Is Nothing Then
                ' should not happen ...
                newStatus = 0
            End If

            mStatus = newStatus
        End If

        Return mStatus.Value
    End Function

    ''' <summary>
    ''' hide all buttons not needed for SelmeRo
    ''' </summary>
    ''' <remarks>
    ''' here we need to supress the buttons not needed,
    ''' and this depends on the state the request is in
    ''' </remarks>
    Private Sub HideButtons(RequestType As Integer)

        ' buttons not needed in general
        HideButton("btnCopy")
        HideButton("btnApprove")
        HideButton("btnRealize")
        HideButton("btnDraft")
        HideButton("btnAssign")
        HideButton("btnRemark")
        HideButton("btnReopen")
        HideButton("btnWMerge")
        HideButton("btnSRS")

        ' we hide resubmit/delete for Signee
        ' this way we avoid that the supervisor must deal with them
        If RequestType = RequestType_Dossier Then
        ElseIf RequestType = RequestType_Signee Then
            ' For signees, hiding Delete and Resubmit means only the dossier flow creates or
            ' removes signer requests.
            HideButton("btnDelete")
            HideButton("btnResubmit")
        End If

        ' depending status, hide too
        Dim Status As Integer = GetCurrentStatus()
        ' Statuses 0 and 1 keep Reject and Delete. Any other status hides both.
        Select Case Status
            Case 0
                ' we always hide "Realize/Approve/draft/..."buttons

            Case 1
                ' waiting for feedback, btsBar most likely not there
                ' we always hide *REALIZE* and other buttons
                ' resend button is enables/disabled for App:ActSign

            Case Else
                ' the request is closed, we neither can redo nor delete
                ' correct, this also hides the NEW sign button
                HideButton("btnReject")
                HideButton("btnDelete")
        End Select

        ' now we have some button changes in EDIT mode
        If RequestType = RequestType_Dossier AndAlso page.Request.QueryString("BCAction") = 0 Then
            ' during edit, we do not use the submit button
            HideButton("btnSubmit")

            ' instead we make the Edit button to doThe wrk ...
            Dim edit As Exact.Web.UI.Controls.Button = TryCast(page.FindControl("btnEdit"), Exact.Web.UI.Controls.Button)
            If edit IsNot Nothing Then
                ' basically we need to make/call this btn "CREATE+EDIT" in EDIT mode
                edit.Caption = "Create"
                edit.CaptionID = 20180
                edit.CaptionSuffix = "+Edit"
                edit.CaptionSuffixID = 25319
            End If
        End If

        ' and when we deal with a request of type dossier,
        ' we should no longer edit the elements in the list of requests
        If RequestType = RequestType_Dossier AndAlso Status = 0 AndAlso page.Request.QueryString("BCAction") <> 0 Then
            ' The ready-to-send button is offered only on an existing dossier that still has
            ' status 0.
            ReadyToSendButton()
        End If

        ' Clears the click handlers, titles and pointer cursor on the workflow block cells, so
        ' its rows can no longer be opened from this page.
        page.AppendStartUpScript(
            "$('.WorkflowBlock td').attr('onclick', ''); " &
            "$('.WorkflowBlock td').attr('title', ''); " &
            "$('.WorkflowBlock td').css('cursor', 'default');")
    End Sub

    ''' <summary>
    ''' The button is hidden both on the server and by client script. The script is added even
    ''' when FindControl does not find the control, which also covers buttons rendered outside
    ''' the found control tree.
    ''' </summary>
    Private Sub HideButton(id As String)
        Dim btn As Exact.Web.UI.Controls.Button = TryCast(page.FindControl(id), Exact.Web.UI.Controls.Button)
        If btn IsNot Nothing Then
            btn.Visible = False
        End If
        page.AppendStartUpScript("$('#" & id & "').hide();")
    End Sub

    ''' <summary>
    ''' add a button, that should only appear when all work is done
    ''' </summary>
    Private Sub ReadyToSendButton()
        Dim btnBar As Exact.Web.UI.Controls.ButtonBar = TryCast(page.FindControl("btnBar"), Exact.Web.UI.Controls.ButtonBar)
        If btnBar Is Nothing Then
            ' no current ... no buttons?????
            Exit Sub
        End If

        ' if the bool is not set ...
        Dim bReady As Exact.Web.UI.Controls.CheckBox = TryCast(page.FindControl("FreeBoolField_01"), Exact.Web.UI.Controls.CheckBox)
        ' Once FreeBoolField_01 is set, the button is no longer offered. If the checkbox is
        ' not found, the button is still added.
        If bReady IsNot Nothing AndAlso bReady.Value Then
            Exit Sub
        End If

        ' we hide the FreeBoolField_01 control,
        ' replace this by a button which can set this value
        Dim btn As New Exact.Web.UI.Controls.Button()
        btn.ID = "btnActSignReadyToSend"
        btn.Caption = "Klaar om te verzenden"
        btn.CaptionID = 0
        ' The click checks the hidden FreeBoolField_01 and then triggers Save, so the flag is
        ' stored through the normal save path.
        btn.OnClick = "SysSetValue('FreeBoolField_01_chk', 1); $('#FreeBoolField_01').attr('checked', 'checked'); $('#btnSave').trigger('click');"
        btnBar.Controls.Add(btn)
    End Sub

    ''' <summary>
    ''' when requested, app:ActSign object will be visible
    ''' </summary>
    Private Sub ResendButton(bHaveLicense As Boolean)
        ' resend button do not work for dossier
        ' also not needed when new

        ' when we make a new dossier, we wait untill all data is known
        ' disabled resend before there is something to resend
        ' disable actions on other data changes
        If page.Request.QueryString("BCAction") = 0 Then
            ' New requests get neither the hidden resend field nor the button.
            Exit Sub
        End If

        ' resend is allowed when Signers are waiting for action
        Dim status As Integer = GetCurrentStatus()
        ' A reminder only makes sense while signers are waiting, which is status 1.
        If status <> 1 Then
            Exit Sub
        End If

        Dim btnBar As Exact.Web.UI.Controls.ButtonBar = TryCast(page.FindControl("btnBar"), Exact.Web.UI.Controls.ButtonBar)
        If btnBar Is Nothing Then
            ' no current ... no buttons?????
            Exit Sub
        End If

        ' as RequestID is a required BrowseControl : Resend setting
        ' we add it to the parent of the BC control...
        Dim requestId As Exact.Web.UI.Controls.InputField = TryCast(page.FindControl("RequestID"), Exact.Web.UI.Controls.InputField)

        ' A hidden numeric field limited to 0..1 with default 0. The button sets it to 1
        ' before submitting, and HandleResendButton acts only on a posted "1".
        Dim resend As New Exact.Web.UI.Controls.InputField()
        resend.ID = "ActSignResend"
        resend.ValidationAs = Exact.Web.UI.Controls.ValidationAs.Number
        resend.ValidationDefault = 0
        resend.ValidationLowerRange = 0
        resend.ValidationUpperRange = 1
        resend.Hidden = True
        ' after save typically the value will be set to false, no resend action can occur anymore

        ' and we need a resend button on the grid
        ' available until reject or repair or new sign dossier will 
        Dim btn As New Exact.Web.UI.Controls.Button()
        btn.ID = "btnActSignResend"
        btn.Caption = "Stuur herinnering"
        btn.CaptionID = 0
        btn.OnClick = "SysSetValue('ActSignResend', 1); _sysDirtyIDs = null; SysSubmit(1);"
        ' Without a licence the button is still shown, but disabled and with no click script.
        If Not bHaveLicense Then
            btn.Enabled = False
            btn.OnClick = ""
        End If
        btnBar.Controls.Add(btn)

        requestId.Parent.Controls.Add(resend)
    End Sub

    ''' <summary>
    ''' handle resendbutton
    ''' </summary>
    Private Sub HandleResendButton(IsDossier As Boolean)

        ' this flag is set by pressing the resend button
        ' this call is a resend
        If Not page.IsPostBack OrElse page.Request.Form("ActSignResend") <> "1" Then Exit Sub

        ' In eAct, relatedrequestID and requestID and all sign data 
        '  is stored in the dossier
        ' when the resend button is used for the signee,
        '  we need the relatedRequestID for the dossier 
        ' aka: find the data from the dossier

        Dim dossierID As String = GetCurrentRequestID()
        ' For a signee, the dossier is found through RelatedRequestID, because all signing
        ' data is stored on the dossier.
        If Not IsDossier Then
            dossierID = conn.QueryUnsecure(
                "select RelatedRequestID from Absences where ID = @P1",
                dossierID, Exact.Data.EDLQueryOptions.SingleValue, Nothing, -1)
        End If

        ' we can only  momentum, one sign is final before the next is send
        ' in the easyTouch, all options are possible, sign in any sequence
        Dim stiplyId As Object = conn.QueryUnsecure(
            "select FreeTextField_15 from Absences where ID = @P1",
            dossierID, Exact.Data.EDLQueryOptions.SingleValue, Nothing, -1)

        ' On the dossier, FreeIntField_05 holds the ID of a SelmeRoConnections row, which is
        ' the value the combo box in ShowConnections stores. On signee requests the same field
        ' holds the signing order instead, as set by GetNewSignerLink and sorted on in
        ' GetSignersData.
        Dim hyperlinkId As Object = conn.QueryUnsecure(
            "select FreeIntField_05 from Absences where ID = @P1",
            dossierID, Exact.Data.EDLQueryOptions.SingleValue, Nothing, -1)

        ' SendTask, not needed here, this relates to the requestTask object, not anything about SelmeRo
        Using helper As StiplyClientHelper = StiplyClientHelper.Instance(env)
            ' CInt turns a null field into 0 before the value is passed to the client helper.
            Using client As SelmeRo.Application.StiplyClient = helper.GetClient(CInt(hyperlinkId), False)
                helper.SendReminder(client, CInt(stiplyId), dossierID, 0)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' New requests are always filtered. Existing ones are filtered only in statuses 0, 2 and
    ''' 5. In other statuses the lookup is left as it is.
    ''' </summary>
    Private Sub SetFilterToDocumentField()

        ' for the docID, we only select docID that apply to the requirements
        ' other changes can only be set when the document is set
        ' so after init, current(s), and edit we can only use the correct range
        If page.Request.QueryString("BCAction") <> 0 Then
            Dim Status As Integer = GetCurrentStatus()
            Select Case Status
                Case 0, 2, 5
                Case Else
                    Exit Sub
            End Select
        End If

        Dim docID As Exact.Web.UI.Controls.BrowseField = TryCast(page.FindControl("DocID"), Exact.Web.UI.Controls.BrowseField)
        If docID IsNot Nothing Then
            ' make a filter with docs having Approved(30) status
            ' and docs having an attachment (docx/doc/pdf/xlsx)
            Dim filter As String = "BacoDiscussions.Status = 30 and exists(select * from Attachments a_sub where a_sub.Entity = BacoDiscussions.ID and a_sub.AttachmentFileExtension in ('docx', 'doc', 'pdf', 'xlsx'))"

            ' An existing clause is wrapped in parentheses before the AND is added, so an OR
            ' inside it cannot widen the result past this filter.
            If String.IsNullOrWhiteSpace(docID.BrowserWhereClause) Then
                docID.BrowserWhereClause = filter
            Else
                ' else extend the filter securely
                docID.BrowserWhereClause = String.Format(
                    "({0}) and {1}", docID.BrowserWhereClause, filter)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Limits the RelatedRequestID lookup to dossiers of the configured type that still have
    ''' status 0. The same status rule as SetFilterToDocumentField decides when the filter
    ''' applies.
    ''' </summary>
    Private Sub SetFilterToRelatedRequestIDField()

        ' for the RelatedRequestID, we only select dossier
        ' those that are in the waiting mode (status = 0)
        ' and visible to our query (app:pmr)
        ' if the related ID is set, we do no longer select this relatedID
        ' so after init, current(s), and edit we can only use the correct range
        If page.Request.QueryString("BCAction") <> 0 Then
            Dim Status As Integer = GetCurrentStatus()
            Select Case Status
                Case 0, 2, 5
                Case Else
                    Exit Sub
            End Select
        End If

        Dim RelatedRequestID As Exact.Web.UI.Controls.BrowseField = TryCast(page.FindControl("RelatedRequestID"), Exact.Web.UI.Controls.BrowseField)
        If RelatedRequestID IsNot Nothing Then
            ' Type is easyTouch. Waiting state = 0
            ' also: working type security should be added!
            Dim FilterWhereClause As String = String.Format("Absences.Type = {0} and Absences.Status = 0", RequestType_Dossier)

            If String.IsNullOrWhiteSpace(RelatedRequestID.BrowserWhereClause) Then
                RelatedRequestID.BrowserWhereClause = FilterWhereClause
            Else
                ' we extend the filter securely
                RelatedRequestID.BrowserWhereClause = String.Format(
                    "({0}) and {1}", RelatedRequestID.BrowserWhereClause, FilterWhereClause)
            End If
        End If

    End Sub

    Private Sub SetRedirectTo()

        Dim ReturnURL As Exact.Web.UI.Controls.InputField = TryCast(page.FindControl("ReturnTo"), Exact.Web.UI.Controls.InputField)
        ' Only an empty ReturnTo is filled. It then points back to the related dossier in view
        ' mode (BCAction 1).
        If ReturnURL IsNot Nothing AndAlso ReturnURL.Value Is Nothing Then
            ' if our returnURL is empty,
            '  find the relatedid and create a URL
            '  for now, there is no coding needed,
            '  as the bc handles to redirect properly ...
            ' but eventually, we may need to have a
            '  a specific url with correct (valid) ID

            Dim RelatedRequestID As Exact.Web.UI.Controls.BrowseField = TryCast(page.FindControl("RelatedRequestID"), Exact.Web.UI.Controls.BrowseField)
            If RelatedRequestID IsNot Nothing AndAlso RelatedRequestID.Value IsNot Nothing Then
                Dim url As New Exact.Core.UrlCreator("WflRequest.aspx", env)
                url.Add("BCAction", 1)
                url.Add("ID", RelatedRequestID.Value)
                ReturnURL.Value = url.ToString()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Only an existing dossier shows its signers. The list is placed in the parent of the
    ''' button bar, so without a button bar nothing is added.
    ''' </summary>
    Private Sub AddListWithSigners()

        ' when editing we can add signers
        ' after init, current(s), and edit we can only use the correct range
        If page.Request.QueryString("BCAction") = 0 Then
            Exit Sub
        End If

        Dim btnBar As Exact.Web.UI.Controls.ButtonBar = TryCast(page.FindControl("btnBar"), Exact.Web.UI.Controls.ButtonBar)
        If btnBar Is Nothing Then
            ' no current ... no buttons?????
            Exit Sub
        End If

        lvSigners = New Exact.Web.UI.Controls.ListView()
        lvSigners.ID = "lvActSigners"
        lvSigners.Caption = "Ondertekenaars"
        lvSigners.CaptionID = 0
        lvSigners.ShowButton = True
        lvSigners.ShowPageSize = False
        lvSigners.ScrollBar = Exact.Web.UI.Controls.ListScrollbar.None
        lvSigners.EnableSetting = False

        lvSigners.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSignID", .Caption = "ID", .CaptionID = 0, .Width = "5%"})
        lvSigners.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSignName", .Caption = "Ondertekenaar", .CaptionID = 0})
        lvSigners.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSignRole", .Caption = "Rol", .CaptionID = 0, .Width = "5%"})
        lvSigners.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSignEmail", .Caption = "E-mail", .CaptionID = 5804})
        lvSigners.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSignStatus", .Caption = "Status", .CaptionID = 4332, .CaptionSuffix = ":Request", .CaptionSuffixID = 16, .Width = "10%"})
        lvSigners.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSignStatus", .Caption = "Status", .CaptionID = 4332, .CaptionSuffix = ":Ondertekening", .CaptionSuffixID = 0, .Width = "10%"})
        lvSigners.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSignStatusDate", .Caption = "", .CaptionID = 0, .Width = "10%"})

        ' The next signing order is the highest existing order plus 1. For example, orders 1,
        ' 1 and 2 give 3, and no signers gives 1.
        Dim SigningOrder As Integer = 0
        ' data provided for this line does not use an order
        ' So we fill down to the lowest signing order
        lvSigners.Data = DirectCast(GetSignersData(), Global.System.Array)
        If lvSigners.Data IsNot Nothing Then
            ' UBound on the two-dimensional result returns the last row index, which is the
            ' row count minus 1.
            For i As Integer = 0 To UBound(lvSigners.Data)
                If lvSigners.Data(i, SignerFields.SigningOrder) > SigningOrder Then SigningOrder = CInt(lvSigners.Data(i, SignerFields.SigningOrder))
            Next
        End If
        SigningOrder += 1

        ' we add the new sign button, not to be used when allready signing has started
        If GetCurrentStatus() = 0 Then
            ' as soon as we have 10 sigers, we abort the option to add a new one ...
            If lvSigners.Data Is Nothing OrElse (lvSigners.Data IsNot Nothing AndAlso UBound(lvSigners.Data) < 9) Then

                Dim btn As New Exact.Web.UI.Controls.Button()
                btn.ID = "btnActSignNewSigner"
                btn.Caption = "New"
                btn.CaptionID = 1355
                btn.NavigateURL = GetNewSignerLink(SigningOrder)
                lvSigners.Buttons.Add(btn)

            End If
        End If

        btnBar.Parent.Controls.Add(lvSigners)
    End Sub

    ''' <summary>
    ''' Opens a new signee request in create mode, already linked to this dossier and carrying
    ''' the next signing order in FreeIntField_05.
    ''' </summary>
    Private Function GetNewSignerLink(SignOrder As Integer) As String
        Dim url As New Exact.Core.UrlCreator("WflRequest.aspx", env)
        url.Add("BCAction", 0)
        url.Add("Type", RequestType_Signee)
        url.Add("RelatedRequestID", GetCurrentRequestID())
        url.Add("FreeIntField_05", SignOrder)
        Return url.ToString()
    End Function

    ''' <summary>
    ''' Returns the signee requests of the current dossier as a two-dimensional array in
    ''' SignerFields order, or Nothing when there are none.
    ''' </summary>
    Private Function GetSignersData() As Object
        Dim parameters As New List(Of Object)()
        Dim qb As New Exact.Data.QueryBuilder(conn)

        qb.AppendSelect("a.ID, a.HID")
        ' we select the name based on all options for the name to be used
        ' (internal (hidden), external, contact and supplier)
        qb.AppendSelect("case " & vbCrLf &
             "when cp.cnt_ID is not null then cp.FullName collate database_default " & vbCrLf &
             "when h.res_id is not null then h.fullname collate database_default " & vbCrLf &
             "else a.FreeTextField_02 collate database_default " & vbCrLf &
         "end as Name")
        qb.AppendSelect("a.FreeIntField_01 as Role")
        ' For employees, FreeBoolField_05 chooses mail over email. A null result becomes an
        ' empty string, so the e-mail cell is never null.
        qb.AppendSelect("IsNull(case " & vbCrLf &
             "when cp.cnt_ID is not null then cp.cnt_email collate database_default " & vbCrLf &
             "when h.res_id is not null then case when IsNull(a.FreeBoolField_05, 0) = 1 then h.mail else h.email end collate database_default " & vbCrLf &
             "else a.FreeTextField_03 collate database_default " & vbCrLf &
         "end, '') as Email")
        qb.AppendSelect("stat.Description, stat.DescriptionTermID, a.Status")
        qb.AppendSelect("a.FreeTextField_14, a.StartDateActual")
        qb.AppendSelect("a.FreeIntField_05")

        qb.From = "Absences a"
        qb.AppendFrom(Exact.Data.JoinType.Left, "cicntp cp", "cp.cnt_id = a.CustomerContactID")
        ' EmpID 0 is mapped to NULL, so rows without an employee never join a humres row and
        ' fall through to the next name and e-mail source.
        qb.AppendFrom(Exact.Data.JoinType.Left, "humres h", "h.res_id = case when a.EmpID = 0 then NULL else a.EmpID end")
        ' With no status row for this type and status, the description is null, and the list
        ' shows the numeric status instead.
        qb.AppendFrom(Exact.Data.JoinType.Left, "RequestTypeStatus stat", "stat.AbsenceTypesID = a.Type and stat.StatusID = a.Status")

        With qb ' Where
            ' The index passed is the 1-based position of the value just added to parameters,
            ' so the Add and Append calls must stay paired in this order.
            parameters.Add(RequestType_Signee)
            .AppendWhereParameter("a.Type", parameters.Count)

            parameters.Add(GetCurrentRequestID())
            .AppendWhereParameter("a.RelatedRequestID", parameters.Count)
        End With

        ' Sorting by signing order first keeps signers in the order in which they are asked to
        ' sign.
        qb.OrderBy = "a.FreeIntField_05, a.HID"

        Return conn.Query(qb, parameters.ToArray(), Exact.Data.EDLQueryOptions.None, Nothing, -1)
    End Function

    Private Sub lvSigners_OnQuery(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvSigners.Query
    End Sub

    ''' <summary>
    ''' The cells must be written in the same order as the columns added in AddListWithSigners.
    ''' </summary>
    Private Sub lvSigners_OnGetData(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvSigners.GetData
        With lvSigners
            If .Data Is Nothing Then
                .RowStart(0)
                .RowCell(term.[String](6450, "No data found."), String.Format("colspan=""{0}""", lvSigners.ColSpan), True)
                .RowEnd()
                Return
            End If

            For i As Integer = 0 To UBound(.Data)
                .RowStart(i)

                .RowCellStandardRef(
                    Exact.Core.Tools.FormatHumanID(CStr(.Data(i, SignerFields.HID))),
                    Exact.Web.Standard.StandardRef.Request,
                    CStr(.Data(i, SignerFields.ID)),
                    "",
                    "")

                .RowCell(
                    CStr(.Data(i, SignerFields.Name)),
                    "",
                    True)

                ' workflow role
                If .Data(i, SignerFields.Role) = 0 Then
                    ' Signer
                    .RowCell(
                        "Ondertekenaar",
                        "",
                        True)
                ElseIf .Data(i, SignerFields.Role) = 1 Then
                    ' CC
                    .RowCell(
                        "CC",
                        "",
                        True)
                ElseIf .Data(i, SignerFields.Role) = 2 Then
                    ' DC
                    .RowCell(
                        "DC",
                        "",
                        True)
                ElseIf .Data(i, SignerFields.Role) = 3 Then
                    ' Approver
                    .RowCell(
                        "Goedkeurder",
                        "",
                        True)
                End If

                ' e-mail
                .RowCell(
                    CStr(.Data(i, SignerFields.Email)),
                    "",
                    True)

                ' status of the request
                If Not .Data(i, SignerFields.StatusDescription) Is Nothing Then
                    .RowCellTerm(
                        CInt(.Data(i, SignerFields.StatusDescriptionTermID)),
                        CStr(.Data(i, SignerFields.StatusDescription)),
                        0,
                        "")
                Else
                    .RowCell(CStr(.Data(i, SignerFields.Status)),
                        "",
                        True)
                End If

                ' stiply status
                If String.IsNullOrWhiteSpace(.Data(i, SignerFields.StiplyStatus)) Then
                    .RowCellSpace(1, "")
                Else
                    .RowCell(
                        CStr(.Data(i, SignerFields.StiplyStatus)),
                        "",
                        True)
                End If

                ' date of last stiply status change
                If .Data(i, SignerFields.StiplyStatusDate) Is Nothing Then
                    .RowCellSpace(1, "")
                Else
                    .RowCellDate(
                        CDate(.Data(i, SignerFields.StiplyStatusDate)),
                        Exact.Common.DateTimeFormat.DateTime,
                        "")
                End If

                .RowEnd()
            Next
        End With
    End Sub

    ''' <summary>
    ''' Add a list with the log of the actions
    ''' </summary>
    Private Sub AddListWithLog()

        ' A dossier in status 0 has not been sent, so no log list is shown.
        If GetCurrentStatus = 0 Then
            Exit Sub
        End If

        Dim btnBar As Exact.Web.UI.Controls.ButtonBar = TryCast(page.FindControl("btnBar"), Exact.Web.UI.Controls.ButtonBar)
        If btnBar Is Nothing Then
            ' no current ... no buttons?????
            Exit Sub
        End If

        lvLog = New Exact.Web.UI.Controls.ListView()
        lvLog.ID = "lvActLog"
        lvLog.Caption = "Log"
        lvLog.CaptionID = 218
        lvLog.ShowPageSize = False
        lvLog.ScrollBar = Exact.Web.UI.Controls.ListScrollbar.None
        lvLog.EnableSetting = False

        lvLog.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSignLogDate", .Caption = "Date", .CaptionID = 8516, .Width = "10%"})
        lvLog.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSignLogAction", .Caption = "Action", .CaptionID = 10221, .Width = "10%"})
        lvLog.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSignLogDetails", .Caption = "Details", .CaptionID = 9772})

        lvLog.Data = DirectCast(GetLogData(), Array)
        btnBar.Parent.Controls.Add(lvLog)
    End Sub

    ''' <summary>
    ''' Returns the log rows in LogFields order, oldest first.
    ''' </summary>
    Private Function GetLogData() As Object
        Return conn.QueryUnsecure(
            "select Action, ActionDate, Details from [SelmeRoStatus] where RequestID = @P1 order by ActionDate",
            GetCurrentRequestID(), Exact.Data.EDLQueryOptions.None, Nothing, -1)
    End Function

    Private Sub lvLog_OnQuery(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvLog.Query
    End Sub

    ''' <summary>
    ''' The cells are written as date, action, details to match the column order, not the
    ''' LogFields order.
    ''' </summary>
    Private Sub lvLog_OnGetData(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvLog.GetData
        With lvLog
            If .Data Is Nothing Then
                .RowStart(0)
                .RowCell(term.[String](6450, "No data found."), String.Format("colspan=""{0}""", lvLog.ColSpan), True)
                .RowEnd()
                Return
            End If

            For i As Integer = 0 To UBound(.Data)
                .RowStart(i)
                .RowCellDate(
                    CDate(.Data(i, LogFields.ActionDate)),
                    Exact.Common.DateTimeFormat.DateTime,
                    "")

                .RowCell(
                    CStr(.Data(i, LogFields.Action)),
                    "",
                    True)

                .RowCell(
                    CStr(.Data(i, LogFields.Details)),
                    "",
                    True)

                .RowEnd()
            Next
        End With
    End Sub

    Private Sub AddListWithiDinData()

        Dim Status As Integer = GetCurrentStatus()

        ' when Realized or Approved, we show the iDin infomation as provided by Stiply
        If Status <> 4 AndAlso Status <> 3 Then
            Exit Sub
        End If

        Dim iDindata As Object = GetiDinData()
        If iDindata Is Nothing Then
            Exit Sub
        End If

        Dim btnBar As Exact.Web.UI.Controls.ButtonBar = TryCast(page.FindControl("btnBar"), Exact.Web.UI.Controls.ButtonBar)
        If btnBar Is Nothing Then
            ' no current ... no buttons?????
            Exit Sub
        End If

        lviDin = New Exact.Web.UI.Controls.ListView()
        lviDin.ID = "lvActiDin"
        lviDin.Caption = "iDin"
        lviDin.CaptionID = 0
        lviDin.ShowPageSize = False
        lviDin.ScrollBar = Exact.Web.UI.Controls.ListScrollbar.None
        lviDin.EnableSetting = False

        lviDin.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSigniDinLabel", .Caption = "Label", .CaptionID = 205, .Width = "5%"})
        lviDin.Columns.Add(New Exact.Web.UI.Controls.ListViewColumn() With {.ID = "colActSigniDinValue", .Caption = "Value", .CaptionID = 2514, .Width = "95%"}) ' 2514 = "Value:"

        lviDin.Data = DirectCast(iDindata, Array)
        btnBar.Parent.Controls.Add(lviDin)

    End Sub

    Private Function GetiDinData() As Object
        Return conn.QueryUnsecure(
            "select [Name], [DateOfBirth], [Gender], [Address], [Email], [Phone] from [SelmeRoiDin] where RequestID = @P1",
            GetCurrentRequestID(), Exact.Data.EDLQueryOptions.None, Nothing, -1)
    End Function

    Private Sub lviDin_OnQuery(ByVal sender As Object, ByVal e As System.EventArgs) Handles lviDin.Query
    End Sub

    ''' <summary>
    ''' Only the first row is used. Each non-empty value becomes its own row, and rowNr counts
    ''' only the rows written so that row indices stay contiguous.
    ''' </summary>
    Private Sub lviDin_OnGetData(ByVal sender As Object, ByVal e As System.EventArgs) Handles lviDin.GetData
        With lviDin
            If .Data Is Nothing Then
                .RowStart(0)
                .RowCell(term.[String](6450, "No data found."), String.Format("colspan=""{0}""", lvLog.ColSpan), True)
                .RowEnd()
                Return
            End If

            Dim rowNr = 0

            If Not String.IsNullOrWhiteSpace(.Data(0, iDinFields.Name)) Then
                WriteiDinLine(rowNr, 206, "Name", .Data(0, iDinFields.Name))
                rowNr += 1
            End If

            If Not String.IsNullOrWhiteSpace(.Data(0, iDinFields.Gender)) Then
                WriteiDinLine(rowNr, 30718, "Gender", .Data(0, iDinFields.Gender))
                rowNr += 1
            End If

            If Not .Data(0, iDinFields.DateOfBirth) Is Nothing Then
                WriteiDinLineDate(rowNr, 3026, "Date of birth", .Data(0, iDinFields.DateOfBirth))
                rowNr += 1
            End If

            If Not String.IsNullOrWhiteSpace(.Data(0, iDinFields.Address)) Then
                WriteiDinLine(rowNr, 6817, "Address", .Data(0, iDinFields.Address))
                rowNr += 1
            End If

            If Not String.IsNullOrWhiteSpace(.Data(0, iDinFields.Phone)) Then
                WriteiDinLine(rowNr, 31218, "Phone", .Data(0, iDinFields.Phone))
                rowNr += 1
            End If

            If Not String.IsNullOrWhiteSpace(.Data(0, iDinFields.Email)) Then
                WriteiDinLine(rowNr, 5804, "E-mail", .Data(0, iDinFields.Email))
                rowNr += 1
            End If

        End With
    End Sub

    Private Sub WriteiDinLine(rowNr As Integer,
                              LabelID As Int32, Label As String,
                              Value As String)
        With lviDin
            .RowStart(rowNr)
            .RowCellTerm(LabelID, Label, 0, "")
            .RowCell(Value, "", True)
            .RowEnd()
        End With
    End Sub

    Private Sub WriteiDinLineDate(rowNr As Integer,
                                  LabelID As Int32, Label As String,
                                  Value As Date)
        With lviDin
            .RowStart(rowNr)
            .RowCellTerm(LabelID, Label, 0, "")
            .RowCellDate(Value, Exact.Common.DateTimeFormat.[Date], "")
            .RowEnd()
        End With
    End Sub


    ''' <summary>
    ''' FreeDateField_01 and FreeDateField_02 become read-only once they hold a value. While
    ''' FreeDateField_01 is still editable, FreeDateField_02 and its container are hidden.
    ''' </summary>
    Private Sub DisableExtention()

        ' normally Freedatefield_01 is the SSO duration
        '  get the fields to work with
        Dim SSODuration As Exact.Web.UI.Controls.DateField = TryCast(page.FindControl("FreeDateField_01"), Exact.Web.UI.Controls.DateField)
        If SSODuration Is Nothing Then
            Exit Sub
        End If

        ' after init, current(s), and edit we can only use the correct range
        Dim Disable As Boolean = (SSODuration.Value IsNot Nothing)
        If Disable Then
            SSODuration.ReadOnly = True
        End If

        ' Signing Duration is not required/needed
        ' Maybe change this later
        Dim SigningDuration As Exact.Web.UI.Controls.DateField = TryCast(page.FindControl("FreeDateField_02"), Exact.Web.UI.Controls.DateField)
        If SigningDuration Is Nothing Then
            Exit Sub
        End If

        If SigningDuration.Value IsNot Nothing Then
            SigningDuration.ReadOnly = True
        End If

        ' Signing duration option can be supressed
        If Not SSODuration.ReadOnly Then
            SigningDuration.Visible = False
            SigningDuration.Parent.Visible = False
        End If


        ' when not supressed 
        ' we can change its range
        ' based on approval date
        ' get the date the request was approved
        ' plus the actsign settings regarding the millitary service
        Dim array As Object = conn.QueryUnsecure(
            "select Approved, FreeTextField_02, FreeIntField_02 from Absences (nolock) where ID = @P1",
            GetCurrentRequestID(), Exact.Data.EDLQueryOptions.SingleRow, Nothing, -1)

        ' SingleRow returns Nothing when the request has no row yet.
        If array Is Nothing Then
            ' should not happen ... but
            ' neither should we
            Exit Sub
        End If

        Dim aproved As Object = array(0) ' is nothing during init of our dossier
        Dim confirmWith As Object = array(1) ' UVS/ eigen
        Dim before As Object = array(2)

        ' during save we get a minimum date that should be returned
        ' after save we need to find a min/max values

        If Not SSODuration.ReadOnly Then
            ' The upper bound is 9 months after the minimum date. For example, 15 Jan gives 15
            ' Oct. AddMonths clamps to the month end, so 31 May gives 28 or 29 Feb.
            Dim minDate As Date = Synergy.General.Helpers.GetMinimumDateForExtension(aproved, confirmWith, before)

            ' our range will be min_date .. min_date + 9 months
            SSODuration.ValidationLowerRange = minDate
            SSODuration.ValidationUpperRange = minDate.AddMonths(9)

            ' we want a title bubble about the range
            page.AppendStartUpScript("$(""#FreeDateField_01"").prop('title', 'Datum moet vallen tussen " & env.FormatDateTime(minDate, Exact.Common.DateTimeFormat.Date) & " en " & env.FormatDateTime(minDate.AddMonths(9), Exact.Common.DateTimeFormat.Date) & "');")

        Else
            ' The range starts the day after the FreeDateField_01 value. For example, 30 Jun
            ' gives 1 Jul through 1 Apr of the next year.
            Dim minDate As Object = SSODuration.Value.AddDays(1)

            ' our range will be mmin_date  .. min_date  + 9 months
            SigningDuration.ValidationLowerRange = minDate
            SigningDuration.ValidationUpperRange = minDate.AddMonths(9)

            ' we want a title bubble about the range
            page.AppendStartUpScript("$(""#FreeDateField_02"").prop('title', 'Datum moet vallen tussen " & env.FormatDateTime(minDate, Exact.Common.DateTimeFormat.Date) & " en " & env.FormatDateTime(minDate.AddMonths(9), Exact.Common.DateTimeFormat.Date) & "');")
        End If
    End Sub

    ''' <summary>
    ''' Replaces the FreeIntField_05 input with a combo box of SelmeRoConnections rows. The
    ''' combo box keeps the ID "FreeIntField_05" and the data source "bc", so the posted value
    ''' still saves to that field.
    ''' </summary>
    Private Sub ShowConnections()

        ' the field FreeIntField_05 is not visibile in the GUI ...
        ' We replace the input field by a combo=box showing the data of the table with SIgn2Act-connections 
        ' based on keys, the SignOrder

        Dim SignOrder As Exact.Web.UI.Controls.BaseValidatedControl = TryCast(page.FindControl("FreeIntField_05"), Exact.Web.UI.Controls.BaseValidatedControl)
        If SignOrder Is Nothing Then
            Exit Sub
        End If

        ' we may edit only if the signer has not yet been used
        ' status 0 = signer not yet used
        ' we may edit if the status is 0 and also if there is a task for that user
        Dim EnableEdit As Boolean = False
        Dim [ReadOnly] As Boolean = True
        ' This reads mRequestID directly rather than calling GetCurrentRequestID. It depends
        ' on HideButtons having already called GetCurrentStatus, which always fills mRequestID
        ' before ShowConnections runs in AfterLoad.
        Dim iStatus As Integer = conn.QueryUnsecure(
            "select top 1 Status from Absences where ID = @P1",
            mRequestID, Exact.Data.EDLQueryOptions.SingleValue, Nothing, -1)

        ' The combo box is editable only while the dossier has status 0 and the current
        ' resource has a task on it. In every other case it stays read-only and disabled.
        If iStatus = 0 Then
            ' there is a task for this (signingOrder - request) combination
            Dim task As Object = conn.QueryUnsecure(
                "select top 1 1 from RequestTasks where RequestID = @P1 and EmpID = @P2",
                New Object() {mRequestID, env.ResourceID}, Exact.Data.EDLQueryOptions.SingleValue, Nothing, -1)

            If task IsNot Nothing Then
                EnableEdit = True
                [ReadOnly] = False
            End If
        End If

        ' replace the Freeintfield by a combobox
        Dim cb As New Exact.Web.UI.Controls.ComboBox
        cb.ID = "FreeIntField_05"
        cb.ValidationAs = Exact.Web.UI.Controls.ValidationAs.Number
        cb.ListValues = "select [ID], [Name] from [dbo].[SelmeRoConnections] order by [Name]"
        ' The default is the lowest connection ID. When the table is empty, the single-value
        ' query returns Nothing.
        cb.ValidationDefault = conn.QueryUnsecure("select top 1 [ID] from [dbo].[SelmeRoConnections] order by [ID]", Nothing, Exact.Data.EDLQueryOptions.SingleValue, Nothing, -1)
        cb.DataSource = "bc" ' on save/post we need the update query to get the db-field value(s), 
        cb.AllowEmpty = False

        ' Carries over the value already stored, so replacing the control does not change the
        ' saved connection.
        cb.Value = SignOrder.Value
        cb.ReadOnly = [ReadOnly]
        cb.Enabled = EnableEdit

        ' The combo box is added to the same parent before the original field is removed, so
        ' it takes the field's place in the form.
        SignOrder.Parent.Controls.Add(cb)
        SignOrder.Parent.Controls.Remove(SignOrder)

    End Sub

End Class
