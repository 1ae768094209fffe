' Shows a filterable list of verification records, lets admins flip a record's active flag, and
' links to a maintenance page for creating or editing records. On each load the page clears some
' session keys and runs InitUI, which restores or saves the per-user filters and loads the lookup
' dictionaries and the page and category lists. It then applies any pending active-state toggle.
' List_OnQuery fills mData through GetData, which filters and sorts the records. List_OnGetData
' then renders mData using the lookups from InitUI, so it depends on both InitUI and List_OnQuery
' having run first.
Imports System.Collections.Generic
Imports QuavaVan.General
Imports QuavaVan.General.Models
Imports System.Linq

Partial Public Class QuavaVanVerifications
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Target of the new and edit links that CreateURL builds.
    ''' </summary>
    Private Const PAGE_MAINT As String = "QuavaVanVerification.aspx"

    ''' <summary>
    ''' Set from env.IsAdmin on every load. It gates the New button, the toggle in DoChangeState,
    ''' and whether the checkmark cells are clickable.
    ''' </summary>
    Private IsEditable As Boolean
    ''' <summary>
    ''' Caption lookups keyed by stored value strings such as MessageType_Value, filled in InitUI
    ''' and read in List_OnGetData. A value with no matching key throws during rendering.
    ''' </summary>
    Private ddTestMessageTypes As Dictionary(Of String, General.Models.DDTest) = Nothing
    Private ddTestMessageFormats As Dictionary(Of String, General.Models.DDTest) = Nothing
    Private ddTestMessageTimings As Dictionary(Of String, General.Models.DDTest) = Nothing
    Private ddTestActions As Dictionary(Of String, General.Models.DDTest) = Nothing
    ''' <summary>
    ''' Used to turn the page and category IDs on each row into display text.
    ''' </summary>
    Private mCategories As List(Of GarlaTor.General.Models.Category) = Nothing
    Private mPages As List(Of General.Models.PageInfo) = Nothing
    ''' <summary>
    ''' Filtered and possibly re-sorted records from GetData. It stays Nothing until List_OnQuery
    ''' runs.
    ''' </summary>
    Private mData As List(Of General.Models.Verification) = Nothing

#Region "Page state"

    ''' <summary>
    ''' Sets browser support, security level and license type during Init, before Load reads the
    ''' environment.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Me.MultiBrowserSupport = True
        Me.AppSecurityLevel = 10
        Me.AppUserLicenseType = Exact.Common.UserLicenseType.Enduser
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.IsEditable = Me.env.IsAdmin

        Try
            ' The Try discards any exception, so a failed removal does not stop the page from
            ' loading.
            Session.Remove("Baco.BC_QuavaVanVerifications")
        Catch ex As Exception
        End Try

        ' InitUI runs first so filters and lookups are ready. DoChangeState runs before the list
        ' queries, so the list already shows the toggled state.
        Me.InitUI()
        Me.DoChangeState()

        ' These keys are cleared on every load, postbacks included.
        If Session("QuavaVanOrbisTasks") IsNot Nothing Then
            Session.Remove("QuavaVanOrbisTasks")
        End If
        If Session("QuavaVanStoredProcedures") IsNot Nothing Then
            Session.Remove("QuavaVanStoredProcedures")
        End If
        If Session("QuavaVanWordMerges") IsNot Nothing Then
            Session.Remove("QuavaVanWordMerges")
        End If
    End Sub


    Private Sub InitUI()
        ' Load runs before save. Each checks IsPostBack, so only one of them acts per request: the
        ' first request restores stored filters, and a postback stores the current ones.
        LoadFilterSettings()
        SaveFilterSettings()

        Me.btnNew.Visible = Me.IsEditable
        If Me.btnNew.Visible Then
            ' A new-record link uses BCAction 0 with no ID, so CreateURL also adds the current
            ' filter values.
            Me.btnNew.navigateURL = CreateURL(PAGE_MAINT, 0, Nothing)
        End If

        ' mPages is kept both for the filter dropdown and for resolving page captions in rows.
        Me.mPages = (New General.Queries.PageInfoQueries(env)).GetAllPageInfo()
        General.UIHelpers.LoadSupportedPages(env, Me.FilterPage, Me.mPages)
        General.UIHelpers.LoadCategoriesIntoDropDown(env, Me.FilterCategory)

        Dim q As New General.Queries.DDTestQueries(env)
        Me.ddTestMessageFormats = q.GetMessageFormats()
        Me.ddTestMessageTimings = q.GetMessageTimings()
        Me.ddTestMessageTypes = q.GetMessageTypes()
        Me.ddTestActions = q.GetActions()

        Dim qCat As New General.Queries.CategoriesQueries(env)
        Me.mCategories = qCat.GetAllCategories()

        ' SQL for the action filter choices. Codes 'O' and 'W' are dropped when their integrations
        ' are off. With both off, the query ends "and DatabaseChar <> 'O' and DatabaseChar <> 'W'
        ' order by SeqNr".
        Dim actionListValues As String = "select DatabaseChar, Description, TermId from DDtests where Tablename = 'QuavaVanVerifications' and FieldName = 'Action'"
        If Not General.Settings.OrbisIntegrationEnabled(env) Then
            actionListValues &= " and DatabaseChar <> 'O'"
        End If
        If Not General.Settings.EasyWordMergeIntegrationEnabled(env) Then
            actionListValues &= " and DatabaseChar <> 'W'"
        End If
        actionListValues &= " order by SeqNr"
        Me.FilterAction.ListValues = actionListValues

        ' May add license errors to errMsg, and the disabled notice below checks whether any were
        ' added.
        General.LicenseHelper.HasValidLicense(env, Me.errMsg)
        If General.Settings.SolutionDisabled(env) Then
            Dim msg As String = ""
            If Me.env.Term.Language = "EN" Then
                msg = "The solution is disabled."
            Else
                msg = "De oplossing is uitgeschakeld."
            End If
            ' With no earlier errors the box switches to info mode. Otherwise the notice is
            ' appended after the existing errors, prefixed with a line break.
            If Me.errMsg.Errors.Count = 0 Then
                Me.errMsg.Mode = Exact.Web.UI.Controls.BCErrorMessages.BCErrorMessagesMode.InfoBox
            Else
                msg = "<br />" & msg
            End If
            Me.errMsg.Errors.Add(msg, True)
        End If
    End Sub


    Private Sub LoadFilterSettings()
        ' Runs only on the first request. The Nothing default leaves a filter empty when no
        ' setting is stored.
        If Not Page.IsPostBack Then
            Me.FilterCategory.Value = env.Setting(Exact.Core.SettingType.User, "QuavaVanUIFilterCat", Nothing)
            Me.FilterPage.Value = env.Setting(Exact.Core.SettingType.User, "QuavaVanUIFilterPage", Nothing)
            Me.FilterActive.Value = env.Setting(Exact.Core.SettingType.User, "QuavaVanUIFilterActive", Nothing)
            Me.FilterAction.Value = env.Setting(Exact.Core.SettingType.User, "QuavaVanUIFilterAction", Nothing)
        End If
    End Sub

    Private Sub SaveFilterSettings()
        If Page.IsPostBack Then
            env.Setting(Exact.Core.SettingType.User, "QuavaVanUIFilterCat") = Me.FilterCategory.Value
            env.Setting(Exact.Core.SettingType.User, "QuavaVanUIFilterPage") = Me.FilterPage.Value
            env.Setting(Exact.Core.SettingType.User, "QuavaVanUIFilterActive") = Me.FilterActive.Value
            env.Setting(Exact.Core.SettingType.User, "QuavaVanUIFilterAction") = Me.FilterAction.value
        End If
    End Sub

#End Region

    Private Sub DoChangeState()
        ' ChangeState holds the ID of the record to toggle, and only admins can apply it. Any
        ' failure is silently discarded.
        If Me.IsEditable AndAlso Me.ChangeState.Value IsNot Nothing Then
            Try
                Dim _bc As Exact.Repository.BusinessComponent = New Exact.Repository.BusinessComponent(env, "QuavaVanVerifications")
                _bc.Edit(Me.ChangeState.Value)
                ' Negates the stored Active value and saves the record.
                _bc.Prop("Active").Value = Not _bc.Prop("Active").Value
                _bc.Update(False)
                _bc = Nothing
            Catch ex As Exception
            End Try
        End If
        ' Cleared unconditionally so the same toggle is not reapplied on a later postback.
        Me.ChangeState.Value = Nothing
    End Sub

    ''' <summary>
    ''' Loads data through GetData. When nothing is found, it shows the "No data found." message and
    ''' hides the list.
    ''' </summary>
    Protected Sub List_OnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        With lst
            GetData()

            If Me.mData Is Nothing OrElse Me.mData.Count = 0 Then
                Me.errNoDataFound.Errors.Add(Me.term.String(6450, "No data found."))
                .Visible = False
            End If
        End With
    End Sub


    ''' <summary>
    ''' BCAction -1 (the default) leaves out the BCAction parameter, and an ID without a value is
    ''' left out too. For example, CreateURL(PAGE_MAINT, 1, id) gives an edit link with BCAction=1
    ''' and ID. CreateURL(PAGE_MAINT, 0, Nothing) gives a new link carrying the set filters.
    ''' </summary>
    Private Function CreateURL(ByVal url As String, Optional ByVal BCAction As Integer = -1, Optional ByVal ID As Guid? = Nothing) As String
        Dim args As New Exact.Core.UrlCreator(env)
        args.Ref = url
        If BCAction > -1 Then
            args.Add("BCAction", BCAction)
        End If
        If ID.HasValue Then
            args.Add("ID", ID.Value)
        End If


        If BCAction = 0 Then
            If Me.FilterPage.Value IsNot Nothing Then
                args.Add("PageID", Me.FilterPage.Value)
            End If
            If Me.FilterCategory.Value IsNot Nothing Then
                args.Add("CategoryID", Me.FilterCategory.Value)
            End If
            If Me.FilterAction.Value IsNot Nothing Then
                args.Add("Action", Me.FilterAction.Value)
            End If
        End If

        Return args.ToString()
    End Function


    ''' <summary>
    ''' Writes one row per record in mData, in the order GetData left them. Every branch below emits
    ''' the same number of cells, so the columns stay aligned.
    ''' </summary>
    Protected Sub List_OnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cnt As Integer = 0
        With lst
            For Each v As Models.Verification In Me.mData
                .RowStart(cnt)

                Dim url As String = CreateURL(PAGE_MAINT, 1, v.ID)
                .RowCellRef(v.Description, url, "", "")

                If v.PageID = Guid.Empty Then
                    .RowCellSpace(1, "")
                Else
                    ' SingleOrDefault throws if two pages share the ID. It returns Nothing for an
                    ' unknown page, which gives a blank cell.
                    Dim pageInfo As General.Models.PageInfo = Me.mPages.SingleOrDefault(Function(x) x.ID = v.PageID)
                    If pageInfo Is Nothing Then
                        .RowCellSpace(1, "")
                    ElseIf String.IsNullOrWhiteSpace(pageInfo.CaptionSuffix) Then
                        If pageInfo.IsMaintScreen Then
                            .RowCellTerm(pageInfo.CaptionID, pageInfo.Caption, 25319, "Edit")
                        Else
                            .RowCellTerm(pageInfo.CaptionID, pageInfo.Caption, 0, "")
                        End If
                    ElseIf pageInfo.IsMaintScreen Then
                        .RowCell(Me.term.ConstructTerm(pageInfo.CaptionID, pageInfo.Caption, pageInfo.CaptionSuffixID, pageInfo.CaptionSuffix, 25319, "Edit"), "", True)
                    Else
                        .RowCellTerm(pageInfo.CaptionID, pageInfo.Caption, pageInfo.CaptionSuffixID, pageInfo.CaptionSuffix)
                    End If
                End If

                'Category
                If v.CategoryID = Guid.Empty OrElse Me.mCategories Is Nothing OrElse Me.mCategories.Count = 0 OrElse Not Me.mCategories.Any(Function(x) x.ID = v.CategoryID) Then
                    .RowCellSpace(1, "")
                Else
                    ' Reached only after Any found a match, so cat is not Nothing here.
                    Dim cat As GarlaTor.General.Models.Category = Me.mCategories.SingleOrDefault(Function(x) x.ID = v.CategoryID)
                    .RowCell(cat.Description, "", True)
                End If

                .RowCell(v.Criteria, "", True)
                ' Indexed by the raw Action_Value, which throws if that code is missing from the
                ' DDtests lookup.
                .RowCell(Me.ddTestActions(v.Action_Value).Caption, "", True)

                ' The next two cells depend on the action. A message shows its text and type,
                ' Orbis, stored procedure, table and word merge actions show the action object
                ' name plus a blank, n8n shows its description plus a blank, and any other action
                ' gets two blanks.
                If v.Action = Models.Verification.Actions.Message Then
                    .RowCell(v.Message, "", True)

                    .RowCell(Me.ddTestMessageTypes(v.MessageType_Value).Caption, "", True)
                ElseIf v.Action = Models.Verification.Actions.Orbis Then
                    .RowCell(v.ActionDataObject.Name, "", True)

                    .RowCellSpace(1, "")
                ElseIf v.Action = Models.Verification.Actions.StoredProcedure OrElse v.Action = Models.Verification.Actions.ExecuteTable Then
                    .RowCell(v.ActionDataObject.Name, "", True)

                    .RowCellSpace(1, "")
                ElseIf v.Action = Models.Verification.Actions.EasyWordMerge Then
                    .RowCell(v.ActionDataObject.Name, "", True)

                    .RowCellSpace(1, "")
                ElseIf v.Action = Models.Verification.Actions.N8n Then
                    .RowCell(Me.N8nOmschrijving(v.ActionDataObject), "", True)
                    .RowCellSpace(1, "")
                Else
                    .RowCellSpace(1, "")
                    .RowCellSpace(1, "")
                End If

                .RowCell(Me.ddTestMessageTimings(v.MessageTiming_Value).Caption, "", True)

                If v.Action = Models.Verification.Actions.Message Then
                    ' Message format only applies to message actions, so other actions get a blank
                    ' cell.
                    .RowCell(Me.ddTestMessageFormats(v.MessageFormat_Value).Caption, "", True)
                Else
                    .RowCellSpace(1, "")
                End If

                If Me.IsEditable Then
                    ' For admins, clicking the checkmark passes the record ID to the client-side
                    ' ChangeActiveState.
                    .RowCellCheck(v.Active, Checkmark.Custom, "align=""center"" style=""cursor: pointer;"" onClick=""ChangeActiveState('" & v.ID.ToString & "');""")    'CHECKMARK 'ENABLED'
                Else
                    .RowCellCheck(v.Active, Checkmark.Custom, "align=""center""")    'CHECKMARK 'ENABLED'
                End If

                .RowCell(CStr(v.SortOrder), "style=""text-align: right;""", True) ' IMPORTANCE

                .RowCellDate(v.Modified) ' MODIFIED

                .RowEnd()
                cnt += 1
            Next
        End With
    End Sub


    ''' <summary>
    ''' Copies each set filter into the query command. Filters that are not set stay at the
    ''' command's defaults.
    ''' </summary>
    Private Sub GetData()
        Dim q As New General.Queries.VerifyQueries(Me.env)
        Dim qc As New General.Queries.VerifyQueriesCommand()

        'Filters 
        If Me.FilterPage.Value IsNot Nothing Then
            ' Guid.Parse throws if the stored filter value is not a GUID.
            qc.PageID = Guid.Parse(Me.FilterPage.Value.ToString())
        End If

        If Me.FilterCategory.Value IsNot Nothing Then
            qc.CategoryID = Guid.Parse(Me.FilterCategory.Value.ToString())
        End If

        If Me.FilterActive.Value IsNot Nothing Then
            ' Values other than 1 or 0 leave Active unset, so the list is not filtered by state.
            If Me.FilterActive.Value = 1 Then
                qc.Active = TriState.True
            ElseIf Me.FilterActive.Value = 0 Then
                qc.Active = TriState.False
            End If
        End If

        If Me.FilterAction.Value IsNot Nothing Then
            ' Maps the single-letter DatabaseChar codes from the action dropdown to enum values.
            ' An unknown code throws, so any new action code in DDtests needs its own branch here.
            If Me.FilterAction.Value = "M" Then
                qc.Action = Models.Verification.Actions.Message

            ElseIf Me.FilterAction.Value = "O" Then
                qc.Action = Models.Verification.Actions.Orbis

            ElseIf Me.FilterAction.Value = "S" Then
                qc.Action = Models.Verification.Actions.StoredProcedure

            ElseIf Me.FilterAction.Value = "T" Then
                qc.Action = Models.Verification.Actions.ExecuteTable

            ElseIf Me.FilterAction.Value = "A" Then
                qc.Action = Models.Verification.Actions.AccessDenied

            ElseIf Me.FilterAction.Value = "W" Then
                qc.Action = Models.Verification.Actions.EasyWordMerge

            ElseIf Me.FilterAction.Value = "N" Then
                qc.Action = Models.Verification.Actions.N8n

            Else
                Throw New NotImplementedException($"Not implemented: filter action {Me.FilterAction.Value}")
            End If
        End If

        ' Sorting is done in memory on the column the list reports. An unrecognized column keeps
        ' the query's order.
        Me.mData = q.GetVerifications(qc)

        'sort
        If Me.mData Is Nothing OrElse Me.mData.Count = 0 Then
            'nothing to sort
        ElseIf Me.lst.SortColumn = "colDescription" Then
            If Me.lst.SortDescending Then
                Me.mData = Me.mData.OrderByDescending(Function(x) x.Description).ToList()
            Else
                Me.mData = Me.mData.OrderBy(Function(x) x.Description).ToList()
            End If

        ElseIf Me.lst.SortColumn = "colEnabled" Then
            If Me.lst.SortDescending Then
                Me.mData = Me.mData.OrderByDescending(Function(x) x.Active).ToList()
            Else
                Me.mData = Me.mData.OrderBy(Function(x) x.Active).ToList()
            End If

        ElseIf Me.lst.SortColumn = "colModified" Then
            If Me.lst.SortDescending Then
                Me.mData = Me.mData.OrderByDescending(Function(x) x.Modified).ToList()
            Else
                Me.mData = Me.mData.OrderBy(Function(x) x.Modified).ToList()
            End If

        ElseIf Me.lst.SortColumn = "colPriority" Then
            If Me.lst.SortDescending Then
                Me.mData = Me.mData.OrderByDescending(Function(x) x.SortOrder).ToList()
            Else
                Me.mData = Me.mData.OrderBy(Function(x) x.SortOrder).ToList()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the n8n cell text as "connection / path", or just the connection name when there is
    ''' no path. For example, ConnectionName "A" with Path "b" gives "A / b". A null data object
    ''' gives an empty string.
    ''' </summary>
    Private Function N8nOmschrijving(ByRef data As Models.ActionData) As String
        If data Is Nothing Then
            Return ""
        End If

        If String.IsNullOrWhiteSpace(data.Path) Then
            Return If(data.ConnectionName, "")
        Else
            Return $"{data.ConnectionName} / {data.Path}"
        End If
    End Function
End Class
