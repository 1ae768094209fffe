' Adds merge buttons to a search page's results view and, on the next postback, hands the current
' search query to a generation or definition page. BeforeInit puts two hidden GUID fields on the
' form. AfterLoad resolves the page's integration, then checks that the search control shows
' results and that the page's query builder can be read by reflection. Only after those checks
' does it add buttons and handle any click. A button writes IDs into hidden fields with SysSet and
' posts with SysSubmit(1); the postback reads them back, copies the query's clauses into
' RalnoNoSearchMergeCache under a new GUID and redirects with only that GUID. Subclasses supply
' the definition query through GetQueryBuilderForCreateDefinition and may override the control
' names used in the lookups.
Imports RalnoNo.General
Imports Exact.Core
Imports Exact.Web.UI.Controls
Imports Exact.Data

''' <summary>
''' This base class is for search-page extensions. It adds merge buttons while results are shown and
''' sends the current query through RalnoNoSearchMergeCache to the generation or definition pages.
''' </summary>
Public MustInherit Class SearchExtensionBase
    Inherits Exact.Web.UI.Page.ApplicationExtensionBase

    ' fixed names of hidden input fields.
    Const INPUTNAME_START_INTEGRATION_ID As String = "RalnoNoMergeStartIntegrationID"
    Const INPUTNAME_START_DEFINITION_ID As String = "RalnoNoMergeStartDefinitionID"
    ''' <summary>
    ''' Unlike the two GUID fields, this field is added only by AddButton_GenerateDefinition; it
    ''' holds 0 or 1, and a posted 1 marks a click on the definition header button.
    ''' </summary>
    Const INPUTNAME_GENERATE_DEFINITION As String = "RalnoNoGenDef"

    ''' <summary>
    ''' Set by FindSearchControl during AfterLoad; it stays Nothing when no Search control has the
    ''' ID in SearchControlName.
    ''' </summary>
    Protected search As Exact.Web.UI.Controls.Search = Nothing

    ' the query builder of the search page. This query builder might need a join.
    Protected qbSearch As QueryBuilder = Nothing

    ''' <summary>
    ''' Built in AfterLoad from page.AppName. Its PageID keys the RalnoNoIntegrationPages queries,
    ''' and its Page value decides the CRM join in RedirectToGenerator.
    ''' </summary>
    Private Integration As General.Integration

    ''' <summary>
    ''' Set in AfterLoad; when True, every generated merge button gets the DEMO caption suffix.
    ''' </summary>
    Private InDemoMode As Boolean

    ''' <summary>
    ''' Backing field for DataHelper, which creates it on first use and reuses it for later calls in
    ''' the same request.
    ''' </summary>
    Private mDataHelper As DataHelper = Nothing

    ''' <summary>
    ''' Called only after a definition header button click; returning Nothing stops
    ''' RedirectToGenerateDefinition before any cache row is written.
    ''' </summary>
    MustOverride Protected Friend Function GetQueryBuilderForCreateDefinition() As QueryBuilder


    Private ReadOnly Property DataHelper As DataHelper
        Get
            If mDataHelper Is Nothing Then mDataHelper = New DataHelper(conn, env)
            Return mDataHelper
        End Get
    End Property


    ''' <summary>
    ''' Hides the page's standard search buttons when Consts.DisableStandardWordMerge is set.
    ''' AfterLoad calls it before any integration check, so it applies to pages with no integration
    ''' too.
    ''' </summary>
    Private Sub HideButtons()
        If (Consts.DisableStandardWordMerge(env)) Then
            Dim oButtonHelper As New ButtonHelper(page)
            oButtonHelper.HideButtonsSearch()
        End If
    End Sub


    ''' <summary>
    ''' Tells FindQueryBuilder where to look for the query builder field: on the page type's base
    ''' type when True, on the page type itself when False.
    ''' </summary>
    Public Overridable ReadOnly Property UsesCodeBehind As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' These names are passed to page.FindControl or to reflection, so an override must match the
    ''' real control or field ID; a mismatch makes the matching step exit quietly.
    ''' </summary>
    Public Overridable ReadOnly Property SearchControlName As String
        Get
            Return "Search"
        End Get
    End Property
    Public Overridable ReadOnly Property SearchButtonBarName As String
        Get
            Return "SearchBtn"
        End Get
    End Property
    Public Overridable ReadOnly Property QueryBuilderName As String
        Get
            Return "qbSearch"
        End Get
    End Property
    Public Overridable ReadOnly Property HeaderControlName As String
        Get
            Return "hdr"
        End Get
    End Property

    ''' <summary>
    ''' An empty title means RedirectToGenerateDefinition adds no Title parameter, because it checks
    ''' Length &gt; 0.
    ''' </summary>
    Public Overridable ReadOnly Property DefinitionTitle As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Gates both the adding of the merge buttons and the handling of their postback.
    ''' </summary>
    Public Overridable ReadOnly Property DoAddButtons As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Off by default; gates both the header button and its postback handling, together with the
    ''' definition edit-rights check.
    ''' </summary>
    Public Overridable ReadOnly Property DoAddDefinitionButton As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The hidden fields are added before any integration check, so they are on the form of every
    ''' page this extension is attached to.
    ''' </summary>
    Public Overrides Sub BeforeInit()
        MyBase.BeforeInit()

        'Add two hidden input fields to the form. They are used to redirect to the generation page
        AddCaneMergeStartHiddenInputField()

    End Sub


    ''' <summary>
    ''' In this Method All adjustments need to be done.
    ''' </summary>
    Public Overrides Sub AfterLoad()
        MyBase.AfterLoad()

        HideButtons()

        ' Demo mode is the default and is cleared only when the user has word merge access.
        InDemoMode = True
        If Security.HasWordMergeAccess(env, Nothing) Then
            InDemoMode = False
        End If


        ' A failing Integration constructor is treated like a page with no integration, and the
        ' page is left unchanged.
        Try
            Integration = New General.Integration(page.AppName, env, conn)
        Catch
            Exit Sub
        End Try
        ' Without a PageID there are no RalnoNoIntegrationPages rows to query.
        If (Integration.PageID Is Nothing) Then Exit Sub

        If Not Integration.IsSearchPage Then Exit Sub

        ' The order matters: InResultsMode reads search, and the button and redirect code read
        ' qbSearch. Any exit skips all later steps, so buttons and click handling occur only on a
        ' results view.
        If Not FindSearchControl() Then Exit Sub
        If Not InResultsMode() Then Exit Sub
        If Not FindQueryBuilder() Then Exit Sub

        ' Buttons are rebuilt on every results load. The handlers below then inspect this
        ' request's posted hidden fields and redirect when one is set.
        AddButtons_Generate()
        AddButton_GenerateDefinition()

        HandleGenerateClicked()
        HandleGenerateDefinitionClicked()
    End Sub

    Private Function FindSearchControl() As Boolean
        ' TryCast yields Nothing both when the control is missing and when it has another type.
        search = TryCast(page.FindControl(SearchControlName), Exact.Web.UI.Controls.Search)
        Return (search IsNot Nothing)
    End Function

    Private Function InResultsMode() As Boolean
        Return (search.Action = SearchAction.Result)
    End Function

    ''' <summary>
    ''' Reads a non-public instance field by reflection. GetField with these flags does not return
    ''' private fields declared on a base type, so for code-behind pages it is asked of BaseType,
    ''' where the field is declared.
    ''' </summary>
    Public Overridable Function FindQueryBuilder() As Boolean

        Dim field As System.Reflection.FieldInfo = Nothing
        If UsesCodeBehind Then
            field = page.GetType.BaseType.GetField(QueryBuilderName, System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
        Else
            field = page.GetType.GetField(QueryBuilderName, System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
        End If

        If field Is Nothing Then Return False

        ' Returns False when the field holds Nothing or an object that is not a QueryBuilder.
        qbSearch = TryCast(field.GetValue(page), QueryBuilder)
        If qbSearch Is Nothing Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Column positions in the RalnoNoIntegrationPages Select of AddButtons_Generate and
    ''' RedirectToGenerator. The order must follow that Select list; for example "ID as IntID" is
    ''' column 2, which is IntegrationID.
    ''' </summary>
    Private Enum Fields
        Caption = 0
        CaptionTermID
        IntegrationID
        Criteria
        ButtonType
        ShowAsButtons
    End Enum

    ''' <summary>
    ''' Column positions of d.Title and d.ID in the query of AddButtonsExtraButtonBar.
    ''' </summary>
    Private Enum FieldsExtraButtons
        Title = 0
        DefID
    End Enum

    ''' <summary>
    ''' Redirects only when the integration hidden field was posted with a parsable GUID and the
    ''' search has SQL to cache.
    ''' </summary>
    Private Sub HandleGenerateClicked()

        If Not DoAddButtons Then Exit Sub
        Dim IntegrationID, DefinitionID As Guid

        If RalnoNoMergeStartButtonClicked(IntegrationID, DefinitionID) Then

            ' An empty search SQL leaves nothing to cache, so no redirect is made.
            If String.IsNullOrEmpty(qbSearch.SQL) Then Exit Sub

            RedirectToGenerator(IntegrationID, DefinitionID)
        End If
    End Sub

    'Redirect to the generation page.
    Private Sub RedirectToGenerator(IntegrationID As Guid, DefinitionID As Guid)

        ' Re-reads the clicked integration row, filtered by both this page's PageID and the posted
        ' ID. A posted ID that belongs to another page returns no row and stops here.
        Dim qb As New QueryBuilder(conn)
        qb.Select = "Caption, CaptionTermID, ID as IntID, DisplayCriteria, ButtonType, ShowAsButtons"
        qb.From = "RalnoNoIntegrationPages"
        qb.AppendWhereParameter("PageID", 1)
        qb.AppendWhereParameter("ID", 2)
        qb.OrderBy = "DisplayOrder"
        Dim data = conn.Query(qb, New Object() {Integration.PageID, IntegrationID}, CType(32, EDLQueryOptions))
        If data Is Nothing Then Exit Sub

        ' Normalised the same way as in AddButtons_Generate: 0 becomes False and any other value
        ' becomes True, so both methods decide on the same ButtonType and ShowAsButtons cases.
        If data(Fields.ShowAsButtons) = 0 Then
            data(Fields.ShowAsButtons) = False
        Else
            data(Fields.ShowAsButtons) = True
        End If

        ' Looks up the posted DefinitionID in RalnoNoIntegrationPageDefs joined to RalnoNoDefs.
        ' Allowed statuses are T or R for users with edit rights, and R alone for everyone else.
        Dim qbDef As New QueryBuilder(conn)
        With qbDef
            .Top = 1
            .Select = "pd.DefID"
            .From = "RalnoNoIntegrationPageDefs pd"
            .AppendFrom(JoinType.InnerJoin, "RalnoNoDefs d", "d.ID = pd.DefID")
            .AppendWhereParameter("pd.DefID", 1)
            If Consts.UserHasEditRights(env) Then
                .AppendWhere("d.Status", Operators.In, {"T", "R"})
            Else
                .AppendWhere("d.Status", "R")
            End If
        End With

        ' Uses the same status filter but is keyed by integration, so it answers whether the
        ' integration still has any usable definition.
        Dim qbDef2 As New QueryBuilder(conn)
        With qbDef2
            .Top = 1
            .Select = "pd.DefID"
            .From = "RalnoNoIntegrationPageDefs pd"
            .AppendFrom(JoinType.InnerJoin, "RalnoNoDefs d", "d.ID = pd.DefID")
            .AppendWhereParameter("pd.IntegrationID", 1)
            If Consts.UserHasEditRights(env) Then
                .AppendWhere("d.Status", Operators.In, {"T", "R"})
            Else
                .AppendWhere("d.Status", "R")
            End If
        End With

        ' Only "D" rows, and "G" rows whose definitions are listed as separate buttons, need a
        ' definition chosen on the client. DefinitionID must be non-empty and found in
        ' RalnoNoIntegrationPageDefs with an allowed status. Otherwise only a "G" row listed in
        ' one button goes on, and only if its integration still has an allowed definition. Any
        ' other ButtonType stops here with no redirect.
        If (data(Fields.ButtonType) = "D") OrElse (data(Fields.ButtonType) = "G" And data(Fields.ShowAsButtons)) Then
            If DefinitionID = Nothing Then Exit Sub
            If conn.Query(qbDef, DefinitionID, CType(16, EDLQueryOptions)) Is Nothing Then Exit Sub
        ElseIf Not (data(Fields.ButtonType) = "G" And Not data(Fields.ShowAsButtons)) OrElse conn.Query(qbDef2, data(Fields.IntegrationID), CType(16, EDLQueryOptions)) Is Nothing Then
            Exit Sub
        End If

        ' Adds the join only when From does not already contain "cicntp cn " (case-insensitive,
        ' trailing space included). It changes the page's own query builder object, so the cached
        ' From clause includes the join.
        If Integration.Page = Integration.PagesEnum.CRMSearch AndAlso Not qbSearch.From.ToLower.Contains("cicntp cn ") Then
            qbSearch.AppendFrom(JoinType.InnerJoin, "cicntp cn", "cn.cnt_id = c.cnt_id")
        End If


        ' The query travels as separate clauses in one cache row keyed by a new GUID; only that
        ' GUID goes on the URL, as mc.
        Dim CacheID As Guid = Guid.NewGuid
        Dim ins As New InsertBuilder(conn)
        ins.Table = "RalnoNoSearchMergeCache"
        ins.AppendField("ID", CacheID)
        ins.AppendField("[Select]", qbSearch.Select)
        ins.AppendField("[From]", qbSearch.From)
        ins.AppendField("[Where]", qbSearch.Where)
        ins.AppendField("[OrderBy]", qbSearch.OrderBy)
        ins.AppendField("[GroupBy]", qbSearch.GroupBy)

        ' The row is written before the URL is built, so the cache ID in the redirect already
        ' points at a stored row.
        conn.Exec(ins, Nothing)


        Dim uc As New UrlCreator(env)

        With uc
            ' Same test as the check above. A chosen definition goes to RalnoNoGenerate.aspx with
            ' DefinitionID, and the one-button "G" case goes to
            ' RalnoNoSynergyIntegrationGenerate.aspx with no DefinitionID.
            If (data(Fields.ButtonType) = "D") OrElse (data(Fields.ButtonType) = "G" And data(Fields.ShowAsButtons)) Then
                .Ref = "RalnoNoGenerate.aspx"
                .Add("DefinitionID", DefinitionID)
            Else
                .Ref = "RalnoNoSynergyIntegrationGenerate.aspx"
            End If

            ' iid is the row's IntID, which equals the posted IntegrationID because the query was
            ' filtered by it.
            .Add("iid", data(Fields.IntegrationID))
            .Add("mc", CacheID)
        End With

        page.RedirectClient(uc.ToString)

    End Sub


    ''' <summary>
    ''' Both fields validate as GUIDs and allow empty values, since they stay empty on any postback
    ''' that no merge button started.
    ''' </summary>
    Private Sub AddCaneMergeStartHiddenInputField()
        'Add 2 hidden input fields to the form, used to call the SysSubmit javascript method fromt the buttons.
        Dim inp As New InputField()
        inp.Hidden = True
        inp.CreateClientControl = True
        inp.ID = INPUTNAME_START_INTEGRATION_ID
        inp.ValidationAs = Exact.Web.UI.Controls.ValidationAs.Guid
        inp.AllowEmpty = True
        page.Form.Controls.Add(inp)

        inp = New InputField()
        inp.Hidden = True
        inp.CreateClientControl = True
        inp.ID = INPUTNAME_START_DEFINITION_ID
        inp.ValidationAs = Exact.Web.UI.Controls.ValidationAs.Guid
        inp.AllowEmpty = True
        page.Form.Controls.Add(inp)
    End Sub

    ''' <summary>
    ''' Adds one button to the search button bar for each integration row of this page, in
    ''' DisplayOrder. "D" rows and one-button "G" rows post directly. "G" rows with ShowAsButtons
    ''' open their own hidden bar of definition buttons. Rows of other types, and rows whose
    ''' integration has no usable definition, get no button.
    ''' </summary>
    Private Sub AddButtons_Generate()

        If Not DoAddButtons Then Exit Sub

        Dim qb As New QueryBuilder(conn)
        qb.Select = "Caption, CaptionTermID, ID as IntID, DisplayCriteria, ButtonType, ShowAsButtons"
        qb.From = "RalnoNoIntegrationPages"
        qb.AppendWhereParameter("PageID", 1)
        qb.OrderBy = "DisplayOrder"
        Dim data = conn.Query(qb, Integration.PageID)
        If data Is Nothing Then Exit Sub

        Dim btnBar As SearchButtons = TryCast(page.FindControl(SearchButtonBarName), SearchButtons)
        If btnBar Is Nothing Then Exit Sub

        Dim qbDef As New QueryBuilder(conn)
        With qbDef
            .Top = 1
            .Select = "pd.DefID"
            .From = "RalnoNoIntegrationPageDefs pd"
            .AppendFrom(JoinType.InnerJoin, "RalnoNoDefs d", "d.ID = pd.DefID")
            .AppendWhereParameter("pd.IntegrationID", 1)
            If Consts.UserHasEditRights(env) Then
                .AppendWhere("d.Status", Operators.In, {"T", "R"})
            Else
                .AppendWhere("d.Status", "R")
            End If
        End With

        ' Row indexes of the buttons that own an extra bar; the script generation after the loop
        ' reads it.
        Dim listSeparateButtonBars As New List(Of Integer)
        Dim listExtraButtons As New List(Of Exact.Web.UI.Controls.Button)
        For i As Integer = 0 To UBound(data)
            If (data(i, Fields.ButtonType) = "D") Then
                If conn.Query(qbDef, data(i, Fields.IntegrationID), CType(16, EDLQueryOptions)) Is Nothing Then
                    Continue For
                End If
            Else
                If conn.Query(qbDef, data(i, Fields.IntegrationID), CType(16, EDLQueryOptions)) Is Nothing Then
                    Continue For
                End If
            End If

            Dim btn As New Exact.Web.UI.Controls.Button
            With btn
                ' IDs use the row index, so skipped rows leave gaps, for example btnRalnoNo0 and
                ' btnRalnoNo2. The toggle scripts use the same index to pair a button with its
                ' bar.
                .ID = GetButtonName(i)
                .Caption = data(i, Fields.Caption)
                .CaptionID = data(i, Fields.CaptionTermID)
                If InDemoMode Then
                    .CaptionSuffix = "DEMO"
                    .CaptionSuffixID = 0
                End If

                .ButtonStyle = ButtonStyle.Normal
                .ButtonType = ButtonType.Standard

                If data(i, Fields.ShowAsButtons) = 0 Then
                    data(i, Fields.ShowAsButtons) = False
                Else
                    data(i, Fields.ShowAsButtons) = True
                End If

                If (data(i, Fields.ButtonType) = "D") OrElse (data(i, Fields.ButtonType) = "G") AndAlso Not data(i, Fields.ShowAsButtons) Then
                    Dim defID As String = ""
                    If (data(i, Fields.ButtonType) = "D") Then
                        ' A "D" button carries the DefID of a single link row for its integration.
                        ' When there is none, an empty string is posted,
                        ' RalnoNoMergeStartButtonClicked turns it into Guid.Empty, and
                        ' RedirectToGenerator then stops at its DefinitionID check.
                        defID = DataHelper.SingleValue("RalnoNoIntegrationPageDefs", "IntegrationID", data(i, Fields.IntegrationID), "DefID")
                        If defID Is Nothing Then
                            defID = ""
                        End If
                    End If

                    ' A "G" row posts an empty definition ID, which RedirectToGenerator handles
                    ' through its one-button "G" path.
                    .OnClick = String.Format("SysSet('{0}', '{1}'); SysSet('{2}', '{3}'); SysSubmit(1);", INPUTNAME_START_INTEGRATION_ID, data(i, Fields.IntegrationID), INPUTNAME_START_DEFINITION_ID, defID)
                Else
                    If (data(i, Fields.ButtonType) = "G") AndAlso data(i, Fields.ShowAsButtons) Then
                        ' The RalnoNoShowHideButtonBar{i} function is emitted after the loop. When
                        ' the integration yields no definition buttons, this group button is
                        ' dropped as well.
                        If AddButtonsExtraButtonBar(data(i, Fields.IntegrationID), i) Then
                            .OnClick = "RalnoNoShowHideButtonBar" & i.ToString() & "();"
                            listSeparateButtonBars.Add(i)
                        Else
                            Continue For
                        End If
                    Else
                        Continue For
                    End If
                End If

            End With
            btnBar.Buttons.Add(btn)
        Next

        ' The scripts are registered only when at least one extra bar was created.
        If listSeparateButtonBars.Count > 0 Then
            page.ClientScript.RegisterClientScriptBlock(MyBase.GetType(), "RalnoNoToggleButtonBar", GetToggleButtonBarScript(), True)

            Dim sbShowHideScripts As New Text.StringBuilder()

            For Each i As Integer In listSeparateButtonBars
                Dim buttonBarName As String = GetButtonBarName(i)
                ' Each extra bar's parent is hidden at startup and moved to the end of the first
                ' .exButtonBar element, so it shows next to the standard bar only when toggled.
                page.AppendStartUpScript("$('#" & buttonBarName & "').parent().hide();")
                page.AppendStartUpScript("$('#" & buttonBarName & "').parent().appendTo($('.exButtonBar:first'));")
                page.AppendStartUpScript("$('#" & buttonBarName & "').css(""margin-top"", ""5px"");")

                sbShowHideScripts.AppendLine(GetShowHideButtonScript(i, listSeparateButtonBars))
            Next

            page.ClientScript.RegisterClientScriptBlock(MyBase.GetType(), "RalnoNoShowHideButtonBars", sbShowHideScripts.ToString(), True)
        End If
    End Sub

    ''' <summary>
    ''' Shared by the generate buttons and the toggle scripts; both must produce the same ID for the
    ''' client selector to find the button.
    ''' </summary>
    Private Function GetButtonName(ByVal btnID As Integer) As String
        Return "btnRalnoNo" & btnID.ToString()
    End Function

    ''' <summary>
    ''' Gives the ButtonBar ID that the startup scripts and the toggle functions select with '#'.
    ''' </summary>
    Private Function GetButtonBarName(ByVal btnID As Integer) As String
        Return "btnBarRalnoNo" & btnID.ToString()
    End Function

    ''' <summary>
    ''' Builds RalnoNoShowHideButtonBar{i}, which toggles bar i and force-hides every other listed
    ''' bar. For example, with bars 1 and 3, function 3 passes true for bar 1 and false for bar 3,
    ''' so at most one extra bar is open at a time.
    ''' </summary>
    Private Function GetShowHideButtonScript(ByVal CurrentButtonID As Integer, ByRef AllButtons As List(Of Integer)) As String

        Dim sb As New System.Text.StringBuilder()

        With sb
            .AppendLine("function RalnoNoShowHideButtonBar" & CurrentButtonID.ToString() & "(){")

            For Each i As Integer In AllButtons
                .AppendLine("RalnoNoToggleButtonBar('" & GetButtonBarName(i) & "', '" & GetButtonName(i) & "', " & (If(i = CurrentButtonID, "false", "true")) & ");")
            Next

            .AppendLine("}")
        End With

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The client function hides or toggles the bar's parent. It then finds the owning button by an
    ''' id ending in "_" plus its ID and appends '*' to the first caption span while the bar is
    ''' visible, or strips it when hidden. It stops early if no such span exists.
    ''' </summary>
    Private Function GetToggleButtonBarScript() As String

        Dim sb As New System.Text.StringBuilder()

        With sb
            .AppendLine("function RalnoNoToggleButtonBar(idButtonBar, idButton, explicitHideButtonBar) {")

            .AppendLine("var selectorBtnBar = '#' + idButtonBar;")
            .AppendLine("var selectorBtn = '[id$=_' + idButton + '] span:first-child';")
            .AppendLine("")
            .AppendLine("if (explicitHideButtonBar)")
            .AppendLine("$(selectorBtnBar).parent().hide();")
            .AppendLine("else")
            .AppendLine("$(selectorBtnBar).parent().toggle();")
            .AppendLine("")
            .AppendLine("var html = $(selectorBtn).html();")
            .AppendLine("if (html == undefined)")
            .AppendLine("return;")
            .AppendLine("var lastChar = html.substr(html.length - 1);")
            .AppendLine("")
            .AppendLine("if ($(selectorBtnBar).parent().is("":visible"")) {")
            .AppendLine("if (lastChar != '*') {")
            .AppendLine("html = html + '*';")
            .AppendLine("$(selectorBtn).html(html);")
            .AppendLine("}")
            .AppendLine("} else {")
            .AppendLine("if (lastChar == '*') {")
            .AppendLine("html = html.substr(0, html.length - 1);")
            .AppendLine("$(selectorBtn).html(html);")
            .AppendLine("}")
            .AppendLine("}")

            .AppendLine("}")
        End With

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' This returns False when the integration has no allowed definitions, so the caller drops its
    ''' group button. Buttons are ordered by title and get IDs of the form btnRalnoNo{btnID}_{row}.
    ''' </summary>
    Private Function AddButtonsExtraButtonBar(IntegrationID As Object, btnID As Integer) As Boolean

        ' Uses the same status filter as the other definition lookups and orders by title, so
        ' buttons appear alphabetically.
        Dim qb As New QueryBuilder(conn)
        With qb
            .Select = "d.Title, d.ID"
            .From = "RalnoNoIntegrationPageDefs pd"
            .AppendFrom(JoinType.InnerJoin, "RalnoNoDefs d", "d.ID = pd.DefID")
            .AppendWhereParameter("pd.IntegrationID", 1)
            If Consts.UserHasEditRights(env) Then
                .AppendWhere("d.Status", Operators.In, {"T", "R"})
            Else
                .AppendWhere("d.Status", "R")
            End If
            .OrderBy = "d.Title"
        End With
        Dim data = conn.Query(qb, IntegrationID)
        If data Is Nothing Then Return False

        Dim btnBar As ButtonBar = New ButtonBar()

        btnBar.ID = GetButtonBarName(btnID)


        For i As Integer = 0 To UBound(data)
            Dim btn As Exact.Web.UI.Controls.Button = New Exact.Web.UI.Controls.Button
            With btn
                ' Each button posts this integration and its own definition ID, so
                ' RedirectToGenerator sees the ShowAsButtons "G" case with a non-empty
                ' DefinitionID.
                .ID = "btnRalnoNo" & btnID.ToString() & "_" & i.ToString()
                .Caption = data(i, FieldsExtraButtons.Title)
                .CaptionID = 0

                If InDemoMode Then
                    .CaptionSuffix = "DEMO"
                    .CaptionSuffixID = 0
                End If

                .OnClick = String.Format("SysSet('{0}', '{1}'); SysSet('{2}', '{3}'); SysSubmit(1);", INPUTNAME_START_INTEGRATION_ID, IntegrationID, INPUTNAME_START_DEFINITION_ID, data(i, FieldsExtraButtons.DefID))
            End With
            btnBar.Buttons.Add(btn)
        Next

        If btnBar.Buttons.Count = 0 Then
            Return False
        End If

        ' The bar is added to the page's Controls rather than to the form; the startup scripts in
        ' AddButtons_Generate then move it next to the standard bar on the client.
        page.Controls.Add(btnBar)
        Return True
    End Function

    ''' <summary>
    ''' Returns True only for a parsable integration GUID; both ByRef arguments stay untouched when
    ''' it returns False. A missing or unparsable definition value does not fail the click but
    ''' yields Guid.Empty, so an integration posted with an empty definition field gives
    ''' (IntegrationID, Guid.Empty).
    ''' </summary>
    Protected Function RalnoNoMergeStartButtonClicked(ByRef IntegrationID As Guid, ByRef DefinitionID As Guid) As Boolean

        Dim sGuidInt As String = page.Request.Form(INPUTNAME_START_INTEGRATION_ID)
        Dim sGuidDef As String = page.Request.Form(INPUTNAME_START_DEFINITION_ID)

        If String.IsNullOrEmpty(sGuidInt) Then
            Return False
        End If

        Dim parsedGuidInt As Guid
        If Not Guid.TryParse(sGuidInt, parsedGuidInt) Then
            Return False
        End If

        IntegrationID = parsedGuidInt

        Dim parsedGuidDef As Guid
        If Guid.TryParse(sGuidDef, parsedGuidDef) Then
            DefinitionID = parsedGuidDef
        Else
            DefinitionID = Guid.Empty
        End If

        Return True
    End Function
    ''' <summary>
    ''' Repeats the DoAddDefinitionButton and edit-rights checks of AddButton_GenerateDefinition, so
    ''' a posted 1 is ignored for users who are not shown the button.
    ''' </summary>
    Private Sub HandleGenerateDefinitionClicked()
        If Not DoAddDefinitionButton Then Exit Sub
        If Not Security.HasDefinitionEditRights(env) Then Exit Sub

        If RalnoNoGenerateDefinitionButtonClicked() Then
            If qbSearch Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(qbSearch.SQL) Then Exit Sub

            RedirectToGenerateDefinition()
        End If

    End Sub

    ''' <summary>
    ''' The integer range 0 to 1 with default 0 matches the values that
    ''' RalnoNoGenerateDefinitionButtonClicked checks.
    ''' </summary>
    Private Sub AddCaneGenDefHiddenInputField()
        'Add a hidden input field to the form, used to call the SysSubmit javascript method fromt the button.
        Dim inp As New InputField()
        inp.Hidden = True
        inp.CreateClientControl = True
        inp.ID = INPUTNAME_GENERATE_DEFINITION
        inp.ValidationAs = Exact.Web.UI.Controls.ValidationAs.Integer
        inp.ValidationLowerRange = 0
        inp.ValidationUpperRange = 1
        inp.ValidationDefault = 0
        inp.AllowEmpty = True
        page.Form.Controls.Add(inp)
    End Sub

    Private Sub AddButton_GenerateDefinition()
        If Not DoAddDefinitionButton Then Exit Sub
        If Not Security.HasDefinitionEditRights(env) Then Exit Sub

        ' Without the header control, neither the button nor its hidden field is added.
        Dim hdr As Header = TryCast(page.FindControl(HeaderControlName), Header)
        If hdr Is Nothing Then Exit Sub

        'Add a hidden input field to the form, used to call the SysSubmit javascript method fromt the button.
        AddCaneGenDefHiddenInputField()

        Dim btn As New HeaderButton()
        btn.ID = "btnRalnoNoGenDef"
        btn.ButtonStyle = HeaderButtonStyle.Standard
        btn.Image = "documents.svg"
        btn.ToolTip = "Create a Definition based on this search"
        btn.TooltipID = 421221   ' [Create a Definition based on this search][1]
        btn.Visible = True
        ' Sets the hidden field to 1 and posts. RalnoNoGenerateDefinitionButtonClicked accepts
        ' exactly that value.
        btn.OnClick = String.Format("SysSet('{0}', '1'); SysSubmit(1);", INPUTNAME_GENERATE_DEFINITION)
        hdr.Buttons.Add(btn)
    End Sub

    ''' <summary>
    ''' Anything other than the integer 1, including an empty or non-numeric value, counts as no
    ''' click.
    ''' </summary>
    Protected Function RalnoNoGenerateDefinitionButtonClicked() As Boolean
        Dim sGenDef As String = page.Request.Form(INPUTNAME_GENERATE_DEFINITION)

        If String.IsNullOrEmpty(sGenDef) Then
            Return False
        End If

        Dim iGenDef As Integer
        If Not Integer.TryParse(sGenDef, iGenDef) Then
            Return False
        End If

        If iGenDef <> 1 Then
            Return False
        End If

        Return True
    End Function

    Private Sub RedirectToGenerateDefinition()

        ' The query comes from the subclass rather than from qbSearch. Its clauses are cached the
        ' same way as in RedirectToGenerator, and the URL carries the cache ID as cacheid.
        Dim qb As QueryBuilder = GetQueryBuilderForCreateDefinition()
        If qb Is Nothing Then Exit Sub

        Dim CacheID As Guid = Guid.NewGuid
        Dim ins As New InsertBuilder(conn)
        ins.Table = "RalnoNoSearchMergeCache"
        ins.AppendField("ID", CacheID)
        ins.AppendField("[Select]", qb.Select)
        ins.AppendField("[From]", qb.From)
        ins.AppendField("[Where]", qb.Where)
        ins.AppendField("[OrderBy]", qb.OrderBy)
        ins.AppendField("[GroupBy]", qb.GroupBy)

        conn.Exec(ins, Nothing)

        Dim uc As New UrlCreator(env)

        With uc
            .Ref = "RalnoNoDefinition.aspx"
            .Add("BCAction", 0) 'New

            If DefinitionTitle.Length > 0 Then
                .Add("Title", DefinitionTitle)
            End If

            .Add("cacheid", CacheID)
        End With

        page.RedirectClient(uc.ToString)
    End Sub

End Class
