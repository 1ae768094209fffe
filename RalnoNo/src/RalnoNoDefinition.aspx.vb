' Drives the card page for one RalnoNo definition: it settles page access and edit rights, applies
' posted card values through bc, and handles status moves, query validation, SELECT generation and
' copying before it fills the card's lists and buttons. Page_Load is the single path for each
' request. Hidden fields such as NewStatus, DoValidate, DoCreateSelect and DoCopy carry the user's
' request in, each is acted on after bc.Apply, and InitControls clears them again so a later
' postback does not repeat the action. CanEdit and the page's ReadOnly flag, both settled in
' Page_Load, are shared state read by InitControls and the list renderers to choose between plain
' cells and links that open edit pages in modal windows. Each list pairs an OnQuery handler, which
' loads rows for the current definition ID, with an OnGetData handler that reads those rows by
' column position, so select order and indexes must change together.
Imports System.Data
Imports Exact.Web.UI.Page
Imports Exact.HRM.Tools
Imports RalnoNo.General

Public Class RalnoNoDefinition
    Inherits Base

    ''' <summary>
    ''' Ordinals follow the column order selected in ListEmpDataGetData, from ID at 0 to InUse at 6,
    ''' so each value equals the index of that column in the returned rows.
    ''' </summary>
    Private Enum EmployeeFields
        ID = 0
        DefID = 1
        ColumnName = 2
        DisplayName = 3
        DisplayNameTermID = 4
        Level = 5
        InUse = 6
    End Enum

    ''' <summary>
    ''' Placeholder texts for the four query fields. RemoveWatermarkFromQuery compares the posted
    ''' field values with these, ignoring case, and clears any field that still holds one so the
    ''' sample text is not applied as query text.
    ''' </summary>
    Private Const WATERMARK_SELECT As String = "SELECT column1, column2"
    Private Const WATERMARK_FROM As String = "FROM table"
    Private Const WATERMARK_WHERE As String = "WHERE column3 = 15"
    Private Const WATERMARK_ORDERBY As String = "ORDER BY column4"

    Private customization As CardCustomization
    ''' <summary>
    ''' Starts False and is set in Page_Load from the user's edit rights, then turned off again if
    ''' the word merge access check throws; InitControls and most list renderers read it to decide
    ''' between plain cells and edit links.
    ''' </summary>
    Private CanEdit As Boolean = False
    Private mDataHelper As DataHelper = Nothing

    ''' <summary>
    ''' Creates the helper on first use from the page's connection and environment and reuses that
    ''' one instance for the rest of this page object; InitControls uses it to test whether the
    ''' definition has columns.
    ''' </summary>
    Private ReadOnly Property DataHelper As DataHelper
        Get
            If mDataHelper Is Nothing Then
                mDataHelper = New DataHelper(conn, env)
            End If
            Return mDataHelper
        End Get
    End Property

    ''' <summary>
    ''' Sets browser support, the required license type and the security level during Init, ahead of
    ''' the Load stage where Page_Load runs.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.Extended
        AppSecurityLevel = 10
    End Sub

    ''' <summary>
    ''' Walks the header buttons and hides the first one whose ID is btnCustomize; when no button
    ''' has that ID nothing changes.
    ''' </summary>
    Private Sub HideCustomizeButton()
        For Each btn As Exact.Web.UI.Controls.HeaderButton In hdr.Buttons
            If btn.ID = "btnCustomize" Then
                btn.Visible = False
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs once pre-rendering has completed, so the customize button ends up hidden regardless of
    ''' what earlier stages of the page life cycle did to it.
    ''' </summary>
    Private Sub RalnoNoDefinition_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete
        HideCustomizeButton()
    End Sub

    ''' <summary>
    ''' Order matters: rights and read-only state are settled first, posted data is cleaned of
    ''' placeholders and applied once through bc.Apply, the requested follow-up (SELECT generation,
    ''' validation, status redirect, copy) then works on the applied data, and InitControls comes
    ''' last so buttons and lists reflect the final status and read-only state.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Security.HasPageAccess(env) Then
            AccessDenied()
        End If

        ' Users without edit rights see the whole card read-only for this request.
        CanEdit = Consts.UserHasEditRights(env)
        If Not CanEdit Then [ReadOnly] = True

        ' A throw from the word merge access check counts as missing access. Its message goes to
        ' bc.Errors and editing is turned off, but the page still goes on to load.
        Try
            Security.HasWordMergeAccess(env, validationMessages)
        Catch ex As Exception
            bc.Errors.Add(ex.Message)
            CanEdit = False 'No WordTab, so no access to edit
            [ReadOnly] = True
        End Try

        customization = New CardCustomization(conn, env, Card, Nothing, CardCustomization.Application.Definition, bc.StartAction, True, Me, bc, CardCustomization.AdvancedPropertyColumn.NotSet, Nothing)

        ' A request that starts with no data but asks for Edit is rewritten to Authorize before
        ' any later check reads bc.Action.
        If bc.StartAction = Exact.Web.UI.Controls.BCDataSourceAction.NoData AndAlso _
           bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Edit Then
            bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Authorize
        End If

        RenderDirtyCheck = DirtyCheck.None

        ' Reset to False on every request; only a requested status change away from R sets it to
        ' True further down, before bc.Apply runs.
        bc.Prop("IgnoreSQLValidationErrors").Value = False

        ' Holds the status from before a requested change and stays empty when no change was
        ' requested; after validation an empty value skips the revert-or-redirect step.
        Dim oldStatus As String = ""
        ' Three cases: no change requested on an R definition, a change requested, or no change on
        ' any other status. In the first case the write-type actions Update, Authorize and Edit
        ' are replaced by Change and the card is made read-only.
        If (NewStatus.Value Is Nothing OrElse NewStatus.Value.Length = 0) AndAlso bc.Prop("Status").Value = "R" Then 'Released can only be edited to development from no status change.
            If bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Update OrElse bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Authorize OrElse bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Edit Then
                bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Change
                [ReadOnly] = True
            End If
        ElseIf NewStatus.Value IsNot Nothing AndAlso NewStatus.Value.Length > 0 Then


            ' Release to development is written straight to RalnoNoDefs, outside the business
            ' component, and the page reloads in Change mode. Nothing else from this request is
            ' applied to the definition, so edits typed on the released card are not carried into
            ' the development version.
            If CanEdit AndAlso bc.Prop("Status").Value = "R" AndAlso NewStatus.Value = "D" Then
                Dim uBuilder As New Exact.Data.UpdateBuilder(conn)
                uBuilder.Table = "RalnoNoDefs"
                uBuilder.AppendSetValue("Status", "D")
                uBuilder.AppendWhere("ID", bc.Prop("ID").Value)
                conn.Exec(uBuilder)

                Dim uc As New Exact.Core.UrlCreator(env)
                uc.Ref = "RalnoNoDefinition.aspx"
                uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
                uc.Add("ID", bc.Prop("ID").Value)
                RedirectClient(uc.ToString(), True)
            End If

            ' For a requested change the new status goes into both bc's Status property and the
            ' Status field before bc.Apply, so it is applied together with the rest of the card
            ' and can be put back if Apply reports errors. Example: moving from T to R sets R now;
            ' if bc.Errors is not empty after Apply, the block after validation restores T.
            oldStatus = bc.Prop("Status").Value
            bc.Prop("Status").Value = NewStatus.Value
            Status.Value = NewStatus.Value

            If oldStatus = "R" Then 'Prevent SQL validations errors for definitions with Status Released, bacause the SQl query succeeded then.
                bc.Prop("IgnoreSQLValidationErrors").Value = True
            End If
        Else
            If bc.Prop("Status").Value = "R" OrElse bc.Prop("Status").Value = "A" Then
                [ReadOnly] = True
            End If
            ' With edit rights, TemplateDocumentID is flagged as changed on every request without
            ' a status change, even when its value was not edited.
            If CanEdit Then
                bc.Prop("TemplateDocumentID").Dirty = True
            End If
        End If

        ' Must run before bc.Apply: it clears placeholder text in both the field and bc, so the
        ' placeholder never reaches Apply as query text.
        RemoveWatermarkFromQuery()

        ' The hidden DoValidate field holds 1 when the user asked for validation; the flag is
        ' passed to bc as ValidateQueryOnly before Apply, and InitControls sets the field back to
        ' 0.
        Dim DoValidate As Boolean = (Me.DoValidate.Value = 1)

        bc.Prop("ValidateQueryOnly").Value = DoValidate

        ' The single point where posted card values are applied; everything below works on its
        ' result, and the errors it leaves in bc.Errors decide whether a status change is kept and
        ' whether a copy is made.
        bc.Apply()

        ' Runs after Apply so the parser sees the FROM text and ID as just applied; the generated
        ' SELECT replaces the field value only when parsing succeeds.
        If DoCreateSelect.Value = 1 Then
            CreateSelectClause()
        End If

        ' Exactly one message is added here: the translated success text, or the exception message
        ' when Validate throws. Both go into validationMessages.Errors.
        If DoValidate Then
            Try
                bc.BusinessComponent.Validate()
                validationMessages.Errors.Add(term.String(421170, "The SQL Query contains no errors."))
            Catch ex As Exception
                validationMessages.Errors.Add(ex.Message, True)
            End Try
        End If
        ' A requested change that ends with errors puts oldStatus back into bc and the Status
        ' field, so the card keeps showing the earlier status; without errors the user is
        ' redirected to the card in Change mode. An empty oldStatus skips both. Example: D to T
        ' with a query error shows D again.
        If NewStatus.Value IsNot Nothing AndAlso NewStatus.Value.Length > 0 AndAlso oldStatus.Length > 0 AndAlso bc.Errors.Count > 0 Then
            bc.Prop("Status").Value = oldStatus
            Me.Status.Value = oldStatus
        ElseIf NewStatus.Value IsNot Nothing AndAlso NewStatus.Value.Length > 0 AndAlso oldStatus.Length > 0 Then
            RedirectClient(GetURLDefinitionEdit(bc.Prop("ID").Value), True)
        End If

        ' Runs after the status handling; CopyDefinition does nothing unless DoCopy is 1 and
        ' bc.Errors is still empty.
        CopyDefinition()

        ' Checked again after Apply because the status may have changed in this request; an R or A
        ' result locks the card before InitControls hides the editing buttons.
        If bc.Prop("Status").Value = "R" OrElse _
         bc.Prop("Status").Value = "A" Then
            [ReadOnly] = True
        End If

        ' Fills the query fields from a cached search only for editors, only on the first GET of a
        ' card that started and stays without data, and only when a cacheid was sent.
        If CanEdit AndAlso _
           bc.StartAction = Exact.Web.UI.Controls.BCDataSourceAction.NoData AndAlso _
           bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.NoData AndAlso _
           Not cacheid.Value Is Nothing AndAlso _
           Not IsPostBack Then

            Dim csBuilder As New Exact.Data.QueryBuilder(conn)
            csBuilder.Select = "[Select], [From], [Where], [OrderBy]"
            csBuilder.From = "RalnoNoSearchMergeCache"
            csBuilder.AppendWhereParameter("ID", 1)

            ' The cacheid value binds to parameter 1 and at most one row is read; when no cache
            ' row exists, data is Nothing and the fields stay as they are.
            Dim data As Object = conn.Query(csBuilder, cacheid.Value, Exact.Data.EDLQueryOptions.SingleRow)

            If Not data Is Nothing Then
                If Not String.IsNullOrWhiteSpace(CStr(data(0))) Then
                    ' The cache holds clauses without their keywords, so each keyword is put back;
                    ' an empty clause (a search without conditions) is left out.
                    ' For example, a From value of "Employees" becomes "FROM Employees".
                    SQLQuerySelect.Value = "SELECT " & data(0)
                End If
                If Not String.IsNullOrWhiteSpace(CStr(data(1))) Then
                    ' Each clause is handled on its own, so a cache row with only FROM and WHERE
                    ' filled leaves SELECT and ORDER BY as they were.
                    SQLQueryFrom.Value = "FROM " & data(1)
                End If
                If Not String.IsNullOrWhiteSpace(CStr(data(2))) Then
                    SQLQueryWhere.Value = "WHERE " & data(2)
                End If
                If Not String.IsNullOrWhiteSpace(CStr(data(3))) Then
                    SQLQueryOrderBy.Value = "ORDER BY " & data(3)
                End If

                ' The cache row is deleted after use, so a reload with the same cacheid finds
                ' nothing and does not overwrite the fields again.
                Dim deleteBuilder As New Exact.Data.DeleteBuilder(conn)
                deleteBuilder.Table = "RalnoNoSearchMergeCache"
                deleteBuilder.AppendWhereParameter("ID", 1)

                conn.Exec(deleteBuilder, cacheid.Value)
            End If
        End If

        ' Comes last so captions, buttons and lists use the status, action and read-only state
        ' reached above.
        InitControls()
    End Sub

    ''' <summary>
    ''' Builds a SELECT clause from the columns the parser reports for the FROM text, one bracketed
    ''' column per line, and writes it to SQLQuerySelect. Any failure becomes messages on bc.Errors
    ''' and leaves the field unchanged.
    ''' </summary>
    Private Sub CreateSelectClause()
        ' Cleared first so the request flag does not fire again on the next postback, even when
        ' parsing fails.
        Me.DoCreateSelect.Value = 0

        ' Parses with the connection held in the card's Connection field.
        Dim helper As New SQLParserHelpers(env, Me.Connection.Value)

        Try
            Dim onlySQLKeywordValidation As Boolean = False
            Dim strBuilder As New Text.StringBuilder()

            ' Only the FROM text and the definition ID are passed; the other clause arguments are
            ' Nothing and the keyword-only flag is False.
            Dim columnNames As Dictionary(Of String, SQLParserHelpers.ColumnInfo) = helper.ValidateAndParseSQLToColumns(onlySQLKeywordValidation, Nothing, Me.SQLQueryFrom.Value, Nothing, Nothing, bc.Prop("ID").Value, True)

            ' Example: a column EmpID with alias EmpID and a column FullName with alias Name give
            ' SELECT, then a line with a tab and [EmpID], and a line with a tab and [FullName] as
            ' [Name], each ended by a comma that the trim below removes from the last one.
            For Each col As SQLParserHelpers.ColumnInfo In columnNames.Values
                ' String.Equals compares case-sensitively, so a column and alias that differ only
                ' in case still get an explicit as clause.
                If String.Equals(col.ColumnName, col.AliasName) Then
                    strBuilder.AppendFormat("{0}{1}[{2}],", Environment.NewLine, vbTab, col.AliasName)
                Else
                    'Prevent EEW-10086
                    strBuilder.AppendFormat("{0}{1}[{2}] as [{3}],", Environment.NewLine, vbTab, col.ColumnName, col.AliasName)
                End If
            Next

            Dim selectClause As String = "SELECT" & strBuilder.ToString()

            ' Only the trailing comma left by the last column is removed; with no columns the
            ' clause is just SELECT and nothing is cut.
            If Right(selectClause, 1) = "," Then
                selectClause = Left(selectClause, selectClause.Length - 1)
            End If

            SQLQuerySelect.Value = selectClause
        Catch ex As SQLParserHelpers.ValidateSQLQueryExceptions
            'Perform sanity check on SQL
            For Each sqlEx As SQLParserHelpers.ValidateSQLQueryException In ex.Errors
                ' One translated message per parser error goes to bc.Errors, with the column
                ' number or alias filled in; error types not listed in this Select Case add
                ' nothing.
                Select Case sqlEx.Type
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasAlreadyInUse
                        bc.Errors.Add(String.Format(term.String(421017, "- Column {0}: alias {1} already in use."), sqlEx.ColumnNr, sqlEx.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasColumnNameCouldNotBeDetermined
                        bc.Errors.Add(String.Format(term.String(421064, "- Column {0}: Original column name (for use in WHERE-clause) could not be determinded."), sqlEx.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasMissing
                        bc.Errors.Add(String.Format(term.String(421016, "- Column {0}: alias is missing"), sqlEx.ColumnNr))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasMustStartWithALetter
                        bc.Errors.Add(String.Format(term.String(421069, "- Column {0}: Alias must start with a letter."), sqlEx.AliasName))
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasTooLong
                        bc.Errors.Add(String.Format(term.String(421021, "- Column {0}: too long, maximum length is 128 characters."), sqlEx.AliasName)) 'Default name size in SQL
                    Case SQLParserHelpers.ValidateSQLQueryException.TypeEnum.AliasWithEnterNotSupported
                        bc.Errors.Add(String.Format(term.String(421070, "- Column {0}: - Column {0}: Alias with an 'enter' is not supported."), sqlEx.ColumnNr))
                End Select
            Next
        Catch ex As Exception
            ' Database errors are recognised by type: code 208 gets the translated
            ' table-or-view-not-found text, and every other error keeps its own message.
            Dim edlEx As Exact.Data.EDLException = TryCast(ex, Exact.Data.EDLException)
            If edlEx Is Nothing Then
                bc.Errors.Add(ex.Message)
            Else
                If edlEx.DBCode = 208 Then
                    bc.Errors.Add(term.String(421202, "Table or view not found."))
                Else
                    bc.Errors.Add(ex.Message)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Acts only for editors and only for the Start, Update, Authorize and Edit actions. Each field
    ''' is cleared, in the control and in bc, when its text equals its placeholder ignoring case:
    ''' from TABLE in the FROM field is cleared, while FROM table x is kept.
    ''' </summary>
    Private Sub RemoveWatermarkFromQuery()
        If CanEdit Then
            If bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Start OrElse _
            bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Update OrElse _
            bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Authorize OrElse _
            bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Edit Then

                ' An empty or missing value never compares equal to a placeholder, so empty fields
                ' are left alone.
                If String.Compare(CStr(SQLQuerySelect.Value), WATERMARK_SELECT, True) = 0 Then
                    SQLQuerySelect.Value = Nothing
                    bc.Prop("SQLQuerySelect").Value = Nothing
                End If

                If String.Compare(CStr(SQLQueryFrom.Value), WATERMARK_FROM, True) = 0 Then
                    SQLQueryFrom.Value = Nothing
                    bc.Prop("SQLQueryFrom").Value = Nothing
                End If

                If String.Compare(CStr(SQLQueryWhere.Value), WATERMARK_WHERE, True) = 0 Then
                    SQLQueryWhere.Value = Nothing
                    bc.Prop("SQLQueryWhere").Value = Nothing
                End If

                If String.Compare(CStr(SQLQueryOrderBy.Value), WATERMARK_ORDERBY, True) = 0 Then
                    SQLQueryOrderBy.Value = Nothing
                    bc.Prop("SQLQueryOrderBy").Value = Nothing
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies through bc: a new GUID in braces becomes CopyToID, the action is forced to Authorize,
    ''' and Apply runs a second time in this request. Only when that leaves bc.Errors empty does the
    ''' user move to the new definition's card. An error from the first Apply in Page_Load also
    ''' blocks the copy.
    ''' </summary>
    Private Sub CopyDefinition()
        If Not DoCopy.Value Is Nothing AndAlso DoCopy.Value = 1 AndAlso bc.Errors.Count = 0 Then
            ' Save the current data
            Dim newid As String = Guid.NewGuid.ToString("B")
            bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Authorize
            bc.Prop("CopyToID").Value = newid
            bc.Apply()
            If bc.Errors.Count = 0 Then
                RedirectClient(GetURLDefinitionEdit(newid), True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets up captions, buttons and read-only fields once Page_Load has settled status and rights,
    ''' then resets the one-shot hidden fields so the rendered page carries no pending request.
    ''' </summary>
    Private Sub InitControls()

        ' A single row with ContainsTemplates = 1 is enough; with none, a warning is shown but the
        ' page continues.
        If conn.QueryUnsecure("select top 1 1 from RalnoNoDocumentType where ContainsTemplates = 1") Is Nothing Then
            validationMessages.Errors.Add(term.String(421189, "No document type with templates found. Please create a document type with templates first."))
        End If

        ' The template document field is only made visible here; when the option is off its
        ' visibility is left as it was.
        If RunInBackgroundJob.Value Then
            cfTemplateDocumentID.Visible = True
        End If

        ' Start, Change and Authorize show an existing definition; every other action falls to
        ' Case Else, which sets up the card as new.
        Select Case bc.Action
            Case Exact.Web.UI.Controls.BCDataSourceAction.Start, _
                 Exact.Web.UI.Controls.BCDataSourceAction.Change, _
                 Exact.Web.UI.Controls.BCDataSourceAction.Authorize

                Description.StartFocus = True
                hdr.CaptionSuffix = String.Format(": {0} - {1}", Exact.Core.Tools.FormatHumanID(bc.Prop("HID").Value), bc.Prop("Title").Value)
                hdr.CaptionSuffixID = 0
                If CanEdit Then
                    ' Generate is hidden for D and A. For other statuses it links to the generate
                    ' page with this definition's ID, a Source value and a return URL back to this
                    ' card, and for T its caption gets the Preview suffix.
                    If bc.Prop("Status").Value = "D" OrElse bc.Prop("Status").Value = "A" Then
                        btnGenerate.Visible = False
                    Else
                        ' The ID is URL-encoded before it goes into the return URL, which then
                        ' travels as one parameter value of the generate URL.
                        Dim returnURL = "RalnoNoDefinition.aspx?BCAction=1&ID=" + Me.Server.UrlEncode(bc.Prop("ID").Value)
                        Dim uc As New Exact.Core.UrlCreator(env)
                        uc.Ref = "RalnoNoGenerate.aspx"
                        uc.Add("DefinitionID", bc.Prop("ID").Value)
                        uc.Add("ReferenceURL", returnURL)
                        uc.Add("Source", 2)
                        btnGenerate.navigateURL = uc.ToString()
                        uc = Nothing

                        If bc.Prop("Status").Value = "T" Then
                            btnGenerate.CaptionSuffix = "Preview"
                            btnGenerate.CaptionSuffixID = 23150
                        End If
                    End If

                    ' Each status hides the button named after it; A hides release, test, archive
                    ' and generate together.
                    If bc.Prop("Status").Value = "D" Then
                        btnDevelopment.Visible = False
                    ElseIf bc.Prop("Status").Value = "T" Then
                        btnTest.Visible = False
                    ElseIf bc.Prop("Status").Value = "R" Then
                        btnRelease.Visible = False
                    ElseIf bc.Prop("Status").Value = "A" Then
                        btnRelease.Visible = False
                        btnTest.Visible = False
                        btnArchived.Visible = False
                        btnGenerate.Visible = False
                    End If
                Else
                    ' Without edit rights the status and copy buttons are hidden, and only an R
                    ' definition gets a generate link.
                    btnRelease.Visible = False
                    btnTest.Visible = False
                    btnDevelopment.Visible = False
                    btnArchived.Visible = False
                    btnCopy.Visible = False

                    If bc.Prop("Status").Value = "R" Then ' released definitions are ok to generate.

                        Dim returnURL = "RalnoNoDefinition.aspx?BCAction=1&ID=" + Me.Server.UrlEncode(bc.Prop("ID").Value)
                        Dim uc As New Exact.Core.UrlCreator(env)
                        uc.Ref = "RalnoNoGenerate.aspx"
                        uc.Add("DefinitionID", bc.Prop("ID").Value)
                        uc.Add("ReferenceURL", returnURL)
                        uc.Add("Source", 2)
                        btnGenerate.navigateURL = uc.ToString()
                        uc = Nothing

                    End If
                End If

            Case Else
                ' A new card gets the New caption and loses generate, delete, the status and copy
                ' buttons, and the crTab tab.
                hdr.CaptionSuffix = ":New"
                hdr.CaptionSuffixID = 1355
                btnGenerate.Visible = False
                crTab.Visible = False
                btnDelete.Visible = False
                btnDevelopment.Visible = False
                btnTest.Visible = False
                btnRelease.Visible = False
                btnArchived.Visible = False
                btnCopy.Visible = False
        End Select

        ' Read-only cards and users without edit rights lose the add, validate and query helper
        ' buttons, and every CardField directly inside csGeneral and csQuery is set read-only.
        If [ReadOnly] OrElse _
           Not CanEdit Then
            btnRoleAdd.Visible = False
            btnFunctionAdd.Visible = False
            btnOutputFormatAdd.Visible = False
            btnSelectionAdd.Visible = False
            btnListAdd.Visible = False
            btnFixedAttachmentsAdd.Visible = False
            btnSynergyIntegrationAdd.Visible = False
            btnActionsAdd.Visible = False
            btnValidate.Visible = False
            btnCopyQuery.Visible = False
            btnCreateSelect.Visible = False
            cfSQLQueryButtons.Visible = False

            For Each field As Exact.Web.UI.Controls.CardField In csGeneral.Controls.OfType(Of Exact.Web.UI.Controls.CardField)()
                field.ReadOnly = True
            Next

            For Each field As Exact.Web.UI.Controls.CardField In csQuery.Controls.OfType(Of Exact.Web.UI.Controls.CardField)()
                field.ReadOnly = True
            Next
        End If

        ' Reduces to: not read-only, and either StartAction is not NoData or Action is Authorize,
        ' Start or Edit. Each add button then opens its page for the current definition ID in a
        ' modal window, either at a fixed size or at 90 percent of the browser window.
        If Not [ReadOnly] AndAlso ( _
                 bc.StartAction <> Exact.Web.UI.Controls.BCDataSourceAction.NoData OrElse _
                  ( _
                     bc.StartAction = Exact.Web.UI.Controls.BCDataSourceAction.NoData AndAlso _
                       ( _
                         bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Authorize OrElse _
                         bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Start OrElse _
                         bc.Action = Exact.Web.UI.Controls.BCDataSourceAction.Edit _
                       ) _
                  ) _
               ) Then

            btnRoleAdd.OnClick = "OpenModalWindow('" & GetURLDefinitionRoleAddNew(bc.Prop("ID").Value) & "', 800, 400);"
            btnFunctionAdd.OnClick = "OpenModalWindow('" & GetURLDefinitionFunctionAddNew(bc.Prop("ID").Value) & "', 800, 400);"
            btnOutputFormatAdd.OnClick = "OpenModalWindow('" & GetURLDefinitionOutputFormatAddNew(bc.Prop("ID").Value) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
            btnSelectionAdd.OnClick = "OpenModalWindow('" & GetURLDefinitionSelectionAddNew(bc.Prop("ID").Value) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
            btnListAdd.OnClick = "OpenModalWindow('" & GetURLDefinitionListAddNew(bc.Prop("ID").Value) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
            btnChartAdd.OnClick = "OpenModalWindow('" & GetURLDefinitionChartAddNew(bc.Prop("ID").Value) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
            btnFixedAttachmentsAdd.OnClick = "OpenModalWindow('" & GetURLDefinitionFixedAttachmentAddNew(bc.Prop("ID").Value) & "', 800, 600);"
            btnSynergyIntegrationAdd.OnClick = "OpenModalWindow('" & GetURLSynergyIntegrationAddNew(bc.Prop("ID").Value) & "', 800, 600);"
            btnActionsAdd.OnClick = "OpenModalWindow('" & GetURLActionAddNew(bc.Prop("ID").Value) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
            btnEmpDataEdit.OnClick = "OpenModalWindow('" & GetURLDefinitionEmpDataEdit(bc.Prop("ID").Value) & "', 800, 600);"
        End If

        ' Word macro and template buttons appear only on an editable card whose definition already
        ' has at least one row in RalnoNoDefColumns.
        If Not [ReadOnly] AndAlso DataHelper.RecordExists("RalnoNoDefColumns", "DefID", bc.Prop("ID").Value) Then
            hbWordMacro.Visible = True
            hbWordMacro.navigateURL = "RalnoNoDefinitionVBScript.aspx?ID=" & bc.Prop("ID").Value
            hbWordTemplate.Visible = True
            hbWordTemplate.OnClick = "OpenModalWindow('RalnoNoDefinitionCreateTemplate.aspx?DefinitionID=" & bc.Prop("ID").Value & "', 800, 600);"
        End If

        ' Cleared so a later postback carries no leftover status change, copy or validate request;
        ' Page_Load acts on each only when it is set.
        NewStatus.Value = Nothing
        DoCopy.Value = 0

        ' The tab chosen before the postback is restored when one was sent.
        If Not currentTab.Value Is Nothing Then
            tab.Value = currentTab.Value
        End If

        DoValidate.Value = 0

        ' Export is offered only to editors and only when the request started with data.
        If CanEdit AndAlso bc.StartAction <> Exact.Web.UI.Controls.BCDataSourceAction.NoData Then
            hbExport.Visible = True
            Dim uc As New Exact.Core.UrlCreator(env)
            uc.Ref = "RalnoNoDefinitionExport.aspx"
            uc.Add("ExportID", bc.Prop("ID").Value)
            hbExport.navigateURL = uc.ToString()
            uc = Nothing
        End If

        ' On the first GET of a card that started without data, the user's saved skip-preview and
        ' skip-result settings are copied into their hidden fields.
        If bc.StartAction = Exact.Web.UI.Controls.BCDataSourceAction.NoData AndAlso _
            Not IsPostBack Then

            With env 'This is page wide switch, but needed to restore.
                SkipPreview.Value = .Setting(Exact.Core.SettingType.User, "RalnoNoSkipPreview")
                SkipResult.Value = .Setting(Exact.Core.SettingType.User, "RalnoNoSkipResult")
            End With

        End If

        ' Any Generated query parameter, whatever its value, adds the generated message.
        If Request.QueryString("Generated") IsNot Nothing Then
            validationMessages.Errors.Add(term.String(421286, "Document(s) generated"))
        End If
    End Sub

    ''' <summary>
    ''' Parameter 1 is the definition ID. Both DDTests joins are left joins with IsNull defaults of
    ''' 0 and an empty text, so a column whose FormattingOptions or BinaryType has no DDTests entry
    ''' is still listed. Select order fixes the indexes used in ListColumnsOnGetData: 0 ID, 1
    ''' ColumnName, 2 Alias, 3 DataType, 4 and 5 formatting term, 6 and 7 binary type term, 8
    ''' IntegerType.
    ''' </summary>
    Protected Sub ListColumnsOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim columnBuilder As New Exact.Data.QueryBuilder(conn)
        columnBuilder.AppendSelect("c.ID, c.ColumnName, c.Alias, c.DataType, IsNull(dd.TermId, 0), IsNull(dd.Description, ''), IsNull(ddType.TermId, 0), IsNull(ddType.Description, ''), c.IntegerType")
        columnBuilder.From = "RalnoNoDefColumns c"
        columnBuilder.AppendFrom(Exact.Data.JoinType.Left, "DDTests dd", "dd.Tablename = 'RalnoNoDefColumns' and dd.FieldName = 'FormattingOptions' and dd.DatabaseChar = c.FormattingOptions")
        columnBuilder.AppendFrom(Exact.Data.JoinType.Left, "DDTests ddType", "ddType.Tablename = 'RalnoNoDefColumns' and ddType.FieldName = 'BinaryType' and ddType.DatabaseChar = c.BinaryType")
        columnBuilder.AppendWhereParameter("c.DefID", 1)
        columnBuilder.OrderBy = "c.Alias"

        ListColumns.Data = conn.Query(columnBuilder, bc.Prop("ID").Value)
    End Sub

    ''' <summary>
    ''' Each row shows alias, column name and data type, then a formatting cell and a type cell;
    ''' editors get the first two as links to the column edit page. Integer with IntegerType D shows
    ''' an empty formatting cell and Document action; other integers show their formatting and an
    ''' empty type cell; any non-integer shows both terms.
    ''' </summary>
    Protected Sub ListColumnsOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        With ListColumns
            Dim js As String
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                If Not CanEdit Then
                    .RowCell(.Data(row, 2), , True)
                    .RowCell(.Data(row, 1), , True)
                Else
                    js = "OpenModalWindow('" & GetURLDefinitionColumnEdit(.Data(row, 0)) & "', 640, 340);"
                    .RowCellRef(.Data(row, 2), "#", , "onClick=""" & js & """")
                    .RowCellRef(.Data(row, 1), "#", , "onClick=""" & js & """")
                End If
                .RowCell(.Data(row, 3), , True)
                If .Data(row, 3) = "Integer" AndAlso .Data(row, 8) = "D" Then
                    .RowCellSpace(1)
                Else
                    .RowCellTerm(.Data(row, 4), .Data(row, 5))
                End If
                If .Data(row, 3) = "Integer" Then
                    If .Data(row, 8) = "D" Then
                        .RowCellTerm(421278, "Document action")
                    Else
                        .RowCellSpace(1)
                    End If
                Else
                    .RowCellTerm(.Data(row, 6), .Data(row, 7))
                End If
                .RowEnd()
            Next row
        End With
    End Sub

    ''' <summary>
    ''' Charts are tied to their list with an inner join, so a chart whose ListID matches no list is
    ''' not shown; the chart type text comes through a left join and may be missing. SeriesCount
    ''' counts the RalnoNoDefChartSeries rows for each chart.
    ''' </summary>
    Protected Sub ListChartsOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim chartBuilder As New Exact.Data.QueryBuilder(conn)
        chartBuilder.AppendSelect("c.ID, c.Name, dd.Description as TypeDescription, dd.TermId as TypeTermId, l.Name as ListName, c.Description")
        chartBuilder.AppendSelect("(select count(*) from RalnoNoDefChartSeries sub where sub.ChartID = c.ID) as SeriesCount")

        chartBuilder.From = "RalnoNoDefCharts c"
        chartBuilder.AppendFrom(Exact.Data.JoinType.Inner, "RalnoNoDefLists l", "l.ID = c.ListID")
        chartBuilder.AppendFrom(Exact.Data.JoinType.Left, "DDTests dd", "dd.TableName = 'RalnoNoDefCharts' and dd.FieldName = 'ChartType' and dd.DatabaseChar = c.ChartType")

        chartBuilder.AppendWhereParameter("c.DefID", 1)

        chartBuilder.AppendOrderBy("c.Name")

        ListCharts.Data = conn.Query(chartBuilder, bc.Prop("ID").Value)
        ' On a read-only card the list's button is hidden; each OnQuery handler below repeats this
        ' rule for its own list.
        If [ReadOnly] Then
            ListCharts.ShowButton = False
        End If
    End Sub

    ''' <summary>
    ''' Cells are the name (a link to the chart edit page for editors), the type term, list name,
    ''' description and series count, read by the select's column positions.
    ''' </summary>
    Protected Sub ListChartsOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        With ListCharts
            Dim js As String
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                If Not CanEdit Then
                    .RowCell(.Data(row, 1), , True)
                Else
                    js = "OpenModalWindow('" & GetURLDefinitionChartEdit(.Data(row, 0)) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
                    .RowCellRef(.Data(row, 1), "#", , "onClick=""" & js & """")
                End If

                .RowCellTerm(.Data(row, 3), .Data(row, 2))

                .RowCell(.Data(row, 4), , True)
                .RowCell(.Data(row, 5), , True)
                .RowCellNumber(.Data(row, 6))

                .RowEnd()
            Next row
        End With
    End Sub

    Private Function GetURLDefinitionChartAddNew(DefID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionChart.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.NewRecord)
        uc.Add("DefID", DefID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionChartEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionChart.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    ''' <summary>
    ''' ParamCount counts the RalnoNoDefListSelection rows for each list; rows sort by name.
    ''' </summary>
    Protected Sub ListListsOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim listBuilder As New Exact.Data.QueryBuilder(conn)
        listBuilder.AppendSelect("ID, Name, Description, (select count(*) from RalnoNoDefListSelection sub where sub.ListID = RalnoNoDefLists.ID) as ParamCount, Connection")
        listBuilder.From = "RalnoNoDefLists"
        listBuilder.AppendWhereParameter("DefID", 1)
        listBuilder.OrderBy = "Name"

        ListLists.Data = conn.Query(listBuilder, bc.Prop("ID").Value)
        If [ReadOnly] Then
            ListLists.ShowButton = False
        End If
    End Sub

    ''' <summary>
    ''' The connection column (index 4) is rendered before the parameter count (index 3), so cell
    ''' order differs from select order.
    ''' </summary>
    Protected Sub ListListsOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        With ListLists
            Dim js As String
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                If Not CanEdit Then
                    .RowCell(.Data(row, 1), , True)
                Else
                    js = "OpenModalWindow('" & GetURLDefinitionListEdit(.Data(row, 0)) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
                    .RowCellRef(.Data(row, 1), "#", , "onClick=""" & js & """")
                End If

                .RowCell(.Data(row, 2), , True)
                .RowCell(.Data(row, 4), , True)
                .RowCellNumber(.Data(row, 3))

                .RowEnd()
            Next row
        End With
    End Sub

    ''' <summary>
    ''' The DDTests join is an inner join, so a format whose code has no Format entry there is left
    ''' out; rows sort by that description.
    ''' </summary>
    Protected Sub ListOutputFormatsOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim builder As New Exact.Data.QueryBuilder(conn)
        builder.AppendSelect("f.ID, IsNull(dd.TermId, 0), dd.Description, f.SaveDocument, f.IsDefault")

        builder.From = "RalnoNoDefFormats f"
        builder.AppendFrom(Exact.Data.JoinType.Inner, "DDTests dd", "dd.Tablename = 'RalnoNoDefFormats' and dd.FieldName = 'Format' and dd.DatabaseChar = f.Format")

        builder.AppendWhereParameter("f.DefID", 1)
        builder.OrderBy = "dd.Description"

        ListOutputFormats.Data = conn.Query(builder, bc.Prop("ID").Value)
        If [ReadOnly] Then
            ListOutputFormats.ShowButton = False
        End If
    End Sub

    ''' <summary>
    ''' The format name comes first, resolved through term from its term ID and description and made
    ''' a link for editors; IsDefault (index 4) and SaveDocument (index 3) follow as check cells.
    ''' </summary>
    Protected Sub ListOutputFormatsOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        With ListOutputFormats
            Dim js As String
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                If Not CanEdit Then
                    .RowCellTerm(.Data(row, 1), .Data(row, 2))
                Else
                    js = "OpenModalWindow('" & GetURLDefinitionOutputFormatEdit(.Data(row, 0)) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
                    .RowCellRef(term.String(.Data(row, 1), .Data(row, 2)), "#", , "onClick=""" & js & """")
                End If
                .RowCellCheck(.Data(row, 4), Checkmark.True)
                .RowCellCheck(.Data(row, 3))
                .RowEnd()
            Next row
        End With
    End Sub

    ''' <summary>
    ''' Rows sort by DisplayOrder. The topic join is an inner join, so a topic code missing from
    ''' DDTests hides the row; a missing caption term ID or caption falls back to 0 or an empty
    ''' text.
    ''' </summary>
    Protected Sub ListSelectionOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim builder As New Exact.Data.QueryBuilder(conn)
        builder.AppendSelect("s.ID, s.[DisplayOrder], IsNull(s.CaptionTermID, 0), IsNull(s.Caption, ''), IsNull(ddTopic.TermId, 0), ddTopic.Description, s.ColumnName, s.Enabled")

        builder.From = "RalnoNoDefSelection s"
        builder.AppendFrom(Exact.Data.JoinType.Inner, "DDTests ddTopic", "ddTopic.Tablename = 'RalnoNoDefSelection' and ddTopic.FieldName = 'Topic' and ddTopic.DatabaseChar = s.Topic")

        builder.AppendWhereParameter("s.DefID", 1)
        builder.OrderBy = "s.[DisplayOrder]"

        ListSelection.Data = conn.Query(builder, bc.Prop("ID").Value)
        If [ReadOnly] Then
            ListSelection.ShowButton = False
        End If
    End Sub

    ''' <summary>
    ''' Editors get both the order number and the caption as links to the same selection edit page;
    ''' others see plain cells. Topic, column name and the Enabled check follow for everyone.
    ''' </summary>
    Protected Sub ListSelectionOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        With ListSelection
            Dim js As String
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                If Not CanEdit Then
                    .RowCellNumber(.Data(row, 1))
                    .RowCellTerm(.Data(row, 2), .Data(row, 3))
                Else
                    js = "OpenModalWindow('" & GetURLDefinitionSelectionEdit(.Data(row, 0)) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
                    .RowCellRef(.Data(row, 1), "#", , "onClick=""" & js & """")
                    .RowCellRef(term.String(.Data(row, 2), .Data(row, 3)), "#", , "onClick=""" & js & """")
                End If

                .RowCellTerm(.Data(row, 4), .Data(row, 5))
                .RowCell(.Data(row, 6), , True)
                .RowCellCheck(.Data(row, 7), Checkmark.True)

                .RowEnd()
            Next row
        End With
    End Sub

    ''' <summary>
    ''' Index 0 and 1 hold the function's ID and description; index 2 is the ID of the row in
    ''' RalnoNoDefSecFuncs that ties the function to this definition.
    ''' </summary>
    Protected Sub ListSecurityFunctionsOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim builder As New Exact.Data.QueryBuilder(conn)
        builder.AppendSelect("bf.ID, bf.Description, f.ID")

        builder.From = "RalnoNoDefSecFuncs f"
        builder.AppendFrom(Exact.Data.JoinType.Inner, "BacoFunctions bf", "bf.ID = f.FunctionID")

        builder.AppendWhereParameter("f.DefID", 1)
        builder.OrderBy = "bf.ID"

        With ListSecurityFunctions
            .Data = conn.Query(builder, bc.Prop("ID").Value)
            If [ReadOnly] Then
                .ShowButton = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' Links here follow the page's ReadOnly flag rather than CanEdit, so an editor viewing a
    ''' locked R or A card gets plain cells. The edit URL is built from the link row's ID in index
    ''' 2, not the function ID in index 0.
    ''' </summary>
    Protected Sub ListSecurityFunctionsOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        With ListSecurityFunctions
            Dim js As String
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                If [ReadOnly] Then
                    .RowCell(.Data(row, 0), , True)
                    .RowCell(.Data(row, 1), , True)
                Else
                    js = "OpenModalWindow('" & GetURLDefinitionFunctionEdit(.Data(row, 2)) & "', 800, 400);"
                    .RowCellRef(.Data(row, 0), "#", , "onClick=""" & js & """")
                    .RowCellRef(.Data(row, 1), "#", , "onClick=""" & js & """")
                End If
                .RowEnd()
            Next row
        End With
    End Sub

    ''' <summary>
    ''' Same shape as the function list: role ID and description from HRRoleDefs, plus the ID of the
    ''' link row in RalnoNoDefSecRoles.
    ''' </summary>
    Protected Sub ListSecurityRolesOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim builder As New Exact.Data.QueryBuilder(conn)
        builder.AppendSelect("h.ID, h.Description, r.ID")

        builder.From = "RalnoNoDefSecRoles r"
        builder.AppendFrom(Exact.Data.JoinType.Inner, "HRRoleDefs h", "h.ID = r.RoleID")

        builder.AppendWhereParameter("r.DefID", 1)
        builder.OrderBy = "h.ID"

        With ListSecurityRoles
            .Data = conn.Query(builder, bc.Prop("ID").Value)
            If [ReadOnly] Then
                .ShowButton = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' As in the function list, links follow ReadOnly and the edit page opens for the link row ID
    ''' in index 2.
    ''' </summary>
    Protected Sub ListSecurityRolesOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        With ListSecurityRoles
            Dim js As String
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                If [ReadOnly] Then
                    .RowCell(.Data(row, 0), , True)
                    .RowCell(.Data(row, 1), , True)
                Else
                    js = "OpenModalWindow('" & GetURLDefinitionRoleEdit(.Data(row, 2)) & "', 800, 400);"
                    .RowCellRef(.Data(row, 0), "#", , "onClick=""" & js & """")
                    .RowCellRef(.Data(row, 1), "#", , "onClick=""" & js & """")
                End If
                .RowEnd()
            Next row
        End With
    End Sub

    ''' <summary>
    ''' All three joins are inner joins, so an attachment appears only when its document exists in
    ''' BacoDiscussions and both type codes exist in DDTests; rows sort by document subject.
    ''' </summary>
    Protected Sub ListFixedAttachmentsOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim builder As New Exact.Data.QueryBuilder(conn)
        builder.AppendSelect("a.ID, bd.HID, bd.Subject, ddAttType.TermId, ddAttType.Description, ddMergeType.TermId, ddMergeType.Description")

        builder.From = "RalnoNoDefFixedAttachments a"
        builder.AppendFrom(Exact.Data.JoinType.Inner, "BacoDiscussions bd", "bd.ID = a.DocumentID")
        builder.AppendFrom(Exact.Data.JoinType.Inner, "DDTests ddAttType", "ddAttType.Tablename = 'RalnoNoDefFixedAttachments' and ddAttType.FieldName = 'AttachmentType' and ddAttType.DatabaseChar = a.AttachmentType")
        builder.AppendFrom(Exact.Data.JoinType.Inner, "DDTests ddMergeType", "ddMergeType.Tablename = 'RalnoNoDefFixedAttachments' and ddMergeType.FieldName = 'AttachmentMergeType' and ddMergeType.DatabaseChar = a.AttachmentMergeType")

        builder.AppendWhereParameter("a.DefID", 1)
        builder.OrderBy = "bd.Subject"

        ListFixedAttachments.Data = conn.Query(builder, bc.Prop("ID").Value)
        If [ReadOnly] Then
            ListFixedAttachments.ShowButton = False
        End If
    End Sub

    ''' <summary>
    ''' The HID is formatted before display in both the plain and the link variant; attachment type
    ''' and merge type terms follow.
    ''' </summary>
    Protected Sub ListFixedAttachmentsOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        With ListFixedAttachments
            Dim js As String
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                If Not CanEdit Then
                    .RowCell(Exact.Core.Tools.FormatHumanID(.Data(row, 1)), , True)
                    .RowCell(.Data(row, 2), , True)
                Else
                    js = "OpenModalWindow('" & GetURLDefinitionFixedAttachmentEdit(.Data(row, 0)) & "', 800, 600);"
                    .RowCellRef(Exact.Core.Tools.FormatHumanID(.Data(row, 1)), "#", , "onClick=""" & js & """")
                    .RowCellRef(.Data(row, 2), "#", , "onClick=""" & js & """")
                End If
                .RowCellTerm(.Data(row, 3), .Data(row, 4))
                .RowCellTerm(.Data(row, 5), .Data(row, 6))
                .RowEnd()
            Next row
        End With
    End Sub

    ''' <summary>
    ''' Selects the integration pages linked to this definition through RalnoNoIntegrationPageDefs;
    ''' the ID goes into the subquery text through conn.Literal, so no parameter is passed to
    ''' conn.Query. Sorting by page name, then display order, keeps a page's rows together for the
    ''' grouping in the renderer below.
    ''' </summary>
    Protected Sub ListSynergyIntegrationOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim builder As New Exact.Data.QueryBuilder(conn)
        builder.AppendSelect("p.ID, p.DisplayOrder, a.PageName, p.CaptionTermID, p.Caption, dd.TermID, dd.Description, p.ButtonType, p.Active")

        builder.From = "RalnoNoIntegrationPages p"
        builder.AppendFrom(Exact.Data.JoinType.Inner, "RalnoNoASPXSupported a", "a.ID = p.PageID")
        builder.AppendFrom(Exact.Data.JoinType.Inner, "DDTests dd", "dd.TableName = 'RalnoNoIntegrationPages' and dd.FieldName = 'ButtonType' and dd.DatabaseChar = p.ButtonType")

        builder.AppendWhereUnsecure("p.ID in (select IntegrationID from RalnoNoIntegrationPageDefs where DefID = " & conn.Literal(bc.Prop("ID").Value, 0) & ")")
        builder.OrderBy = "a.PageName, p.DisplayOrder"

        ListSynergyIntegration.Data = conn.Query(builder)
        If [ReadOnly] Then
            ListSynergyIntegration.ShowButton = False
        End If
    End Sub

    ''' <summary>
    ''' The page name is printed only on the first of consecutive rows with the same name, compared
    ''' ignoring case; prevPageName starts empty, so the first row shows its name unless that name
    ''' is empty. Example: rows for pages Main, Main, Detail show Main, a blank cell, Detail.
    ''' Editors get the caption as a link to the edit page.
    ''' </summary>
    Protected Sub ListSynergyIntegrationOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        With ListSynergyIntegration
            Dim js As String
            Dim prevPageName As String = ""
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                js = "OpenModalWindow('" & GetURLSynergyIntegrationEdit(.Data(row, 0)) & "', 800, 600);"

                If String.Compare(prevPageName, .Data(row, 2), True) = 0 Then
                    .RowCellSpace(1)
                Else
                    .RowCell(.Data(row, 2), , True)
                End If
                .RowCellNumber(.Data(row, 1))
                If Not CanEdit Then
                    .RowCellTerm(.Data(row, 3), .Data(row, 4))
                Else
                    .RowCellRef(term.String(.Data(row, 3), .Data(row, 4)), "#", , "onClick=""" & js & """")
                End If
                .RowCellTerm(.Data(row, 5), .Data(row, 6))
                .RowCellCheck(.Data(row, 8), Checkmark.True)
                .RowEnd()
                prevPageName = .Data(row, 2)
            Next row
        End With
    End Sub

    ''' <summary>
    ''' Actions sort by ActionOrder; the Moment text comes through an inner join with DDTests, so an
    ''' action whose Moment code has no entry there is not listed.
    ''' </summary>
    Protected Sub ListActionsOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim builder As New Exact.Data.QueryBuilder(conn)
        builder.AppendSelect("da.ID, da.ActionOrder, da.Title, dd.TermID, dd.Description")
        builder.From = "RalnoNoDefActions da"
        builder.AppendFrom(Exact.Data.JoinType.Inner, "DDTests dd", "dd.TableName = 'RalnoNoDefActions' and dd.FieldName = 'Moment' and dd.DatabaseChar = da.Moment")
        builder.AppendWhereParameter("da.DefID", 1)
        builder.OrderBy = "da.ActionOrder"

        ListActions.Data = conn.Query(builder, bc.Prop("ID").Value)
        If [ReadOnly] Then
            ListActions.ShowButton = False
        End If
    End Sub

    ''' <summary>
    ''' Cells are the order number, the title (a link to the action edit page for editors) and the
    ''' moment term.
    ''' </summary>
    Protected Sub ListActionsOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        With ListActions
            Dim js As String
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                .RowCellNumber(.Data(row, 1))
                If Not CanEdit Then
                    .RowCell(.Data(row, 2), , True)
                Else
                    js = "OpenModalWindow('" & GetURLActionEdit(.Data(row, 0)) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
                    .RowCellRef(.Data(row, 2), "#", , "onClick=""" & js & """")
                End If
                .RowCellTerm(.Data(row, 3), .Data(row, 4))
                .RowEnd()
            Next row
        End With
    End Sub

    ''' <summary>
    ''' Returns the in-use employee fields of this definition for one level, sorted by display name.
    ''' The three array values bind to parameters 1 to 3 in order: definition ID, InUse 1 and the
    ''' level. ListEmpDataOnQuery asks for E and ListManagerDataOnQuery for M.
    ''' </summary>
    Private Function ListEmpDataGetData(Level As String)
        Dim builder As New Exact.Data.QueryBuilder(conn)

        builder.AppendSelect("ID, DefID, ColumnName, DisplayName, DisplayNameTermID, Level, InUse")

        builder.From = "RalnoNoDefEmployeeFields"
        builder.AppendWhereParameter("DefID", 1)
        builder.AppendWhereParameter("InUse", 2)
        builder.AppendWhereParameter("Level", 3)
        builder.OrderBy = "DisplayName"

        Return conn.Query(builder, New String() {bc.Prop("ID").Value, 1, Level})

    End Function

    ''' <summary>
    ''' Shared renderer for both employee field lists: the column name (index 2), then the display
    ''' name term from DisplayNameTermID (index 4) and DisplayName (index 3). No links are made,
    ''' whatever the rights.
    ''' </summary>
    Private Sub ListEmpDataShowData(ByRef lst As Exact.Web.UI.Controls.ListView)
        With lst
            For row As Integer = 0 To .Rows - 1
                .RowStart(row)
                .RowCell(.Data(row, 2), , True)
                .RowCellTerm(.Data(row, 4), .Data(row, 3))
                .RowEnd()
            Next row
        End With
    End Sub
    ''' <summary>
    ''' Loads level E rows into the employee list; the list button follows the same read-only rule
    ''' as the other lists.
    ''' </summary>
    Protected Sub ListEmpDataOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        ListEmpData.Data = ListEmpDataGetData("E")
        If [ReadOnly] Then
            ListEmpData.ShowButton = False
        End If
    End Sub

    Protected Sub ListEmpDataOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        ListEmpDataShowData(ListEmpData)
    End Sub

    ''' <summary>
    ''' Same as the employee list but for level M, rendered by the same shared renderer.
    ''' </summary>
    Protected Sub ListManagerDataOnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        ListManagerData.Data = ListEmpDataGetData("M")
        If [ReadOnly] Then
            ListManagerData.ShowButton = False
        End If
    End Sub

    Protected Sub ListManagerDataOnGetData(ByVal sender As Object, ByVal e As System.EventArgs)
        ListEmpDataShowData(ListManagerData)
    End Sub

    ''' <summary>
    ''' The URL helpers below come in pairs: an add URL opens the target page with BCAction
    ''' NewRecord and the parent DefID, an edit URL opens it with BCAction Change and the row's own
    ''' ID.
    ''' </summary>
    Private Function GetURLDefinitionRoleAddNew(DefID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionRole.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.NewRecord)
        uc.Add("DefID", DefID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionRoleEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionRole.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionFunctionAddNew(DefID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionFunction.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.NewRecord)
        uc.Add("DefID", DefID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionFunctionEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionFunction.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionColumnEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionColumn.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionOutputFormatAddNew(DefID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionOutputFormat.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.NewRecord)
        uc.Add("DefID", DefID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionOutputFormatEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionOutputFormat.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionSelectionAddNew(DefID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionSelection.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.NewRecord)
        uc.Add("DefID", DefID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionSelectionEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionSelection.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionListEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionList.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionListAddNew(DefID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionList.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.NewRecord)
        uc.Add("DefID", DefID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionFixedAttachmentAddNew(DefID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionFixedAttachment.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.NewRecord)
        uc.Add("DefID", DefID)
        Return uc.ToString()
    End Function

    Private Function GetURLDefinitionFixedAttachmentEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionFixedAttachment.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    ''' <summary>
    ''' Used after a successful status change and after a copy, to reload this card in Change mode
    ''' for the given ID.
    ''' </summary>
    Private Function GetURLDefinitionEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinition.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    Private Function GetURLSynergyIntegrationAddNew(DefID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoSynergyIntegration.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.NewRecord)
        uc.Add("DefID", DefID)
        Return uc.ToString()
    End Function

    Private Function GetURLSynergyIntegrationEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoSynergyIntegration.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    Private Function GetURLActionAddNew(DefID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionAction.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.NewRecord)
        uc.Add("DefID", DefID)
        Return uc.ToString()
    End Function

    Private Function GetURLActionEdit(ID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionAction.aspx"
        uc.Add("BCAction", Exact.Web.UI.Controls.BCDataSourceAction.Change)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

    ''' <summary>
    ''' Unlike the other helpers, this URL carries no BCAction, only the DefID.
    ''' </summary>
    Private Function GetURLDefinitionEmpDataEdit(DefID As Object) As String
        Dim uc As New Exact.Core.UrlCreator(env)
        uc.Ref = "RalnoNoDefinitionEnvVars.aspx"
        uc.Add("DefID", DefID)
        Return uc.ToString()
    End Function

End Class
