' Adds document-generation buttons to a page's button bar for the entity that page shows, but only
' when the user holds an active integration license at modify level. AfterInit builds the
' Integration for the page, reads the entity key through FindCurrentEntity, hooks up the page's bc
' data source and calls AddButtons. AddButtons reads the button rows and their linked definitions
' from the database. It creates direct links, sub-bars of per-definition buttons with client
' toggle scripts, or save-first buttons. For save-first buttons, the posted RalnoNoSaved value
' selects a URL that bc_AfterUpdate redirects to once the save succeeds.
Imports RalnoNo.General
Imports Exact
Imports Exact.Data

Public Class IntegrationHandler
    Inherits Exact.Web.UI.Page.ApplicationExtensionBase

#Region "Declarations"
    ''' <summary>
    ''' Column positions in the extra-button query rows; the order must match its select list
    ''' "d.Title, d.ID".
    ''' </summary>
    Private Enum FieldsExtraButtons
        Title
        DefID
    End Enum

    ''' <summary>
    ''' Column positions in the main button query rows. Each member is used as a column index, so
    ''' the order must match the select list in AddButtons.
    ''' </summary>
    Private Enum FieldsMainButtons
        Caption
        CaptionTermID
        IntegrationID
        Criteria
        ButtonType
        ShowAsButtons
        MyWorkflow
        SaveRequestFirst
    End Enum

    ''' <summary>
    ''' Key of the entity on the page, set by FindCurrentEntity. It is used in the criteria and task
    ''' queries and in every generated URL.
    ''' </summary>
    Private _CurrentEntity As Object
    Private _CurrentEntityDescription As String

    Private Integration As General.Integration

    ''' <summary>
    ''' Declared WithEvents so that bc_AfterUpdate fires. It is assigned only when the page has a
    ''' control named "bc".
    ''' </summary>
    WithEvents bc As Exact.Web.UI.Controls.BCDataSource
    ''' <summary>
    ''' Generation URL of the save-first button whose integration ID was posted back; an empty value
    ''' means no redirect after update.
    ''' </summary>
    Private navigateUrlAfterSave As String = ""

    Private mDataHelper As DataHelper = Nothing

#End Region

#Region "Properties"
    ''' <summary>
    ''' Creates the helper on first access and reuses it afterwards.
    ''' </summary>
    Private ReadOnly Property DataHelper As DataHelper
        Get
            If mDataHelper Is Nothing Then mDataHelper = New DataHelper(conn, env)
            Return mDataHelper
        End Get
    End Property
#End Region

#Region "Overrides"
    Public Overrides Sub AfterInit()
        MyBase.AfterInit()
        ' If the license check fails, or the Integration cannot be built, the method returns
        ' without adding anything.
        If env.IsUserInRole(Common.LicensedRole.Integration, , , Common.LicenseReturnType.Active) _
        AndAlso env.UserLicenseRole >= Common.LicensedRoleLevel.Modify Then
            Try
                Integration = New Integration(page.AppName, env, conn)
            Catch ex As Exception
                Exit Sub
            End Try
            ' Buttons are added only when the page is recognised, has a page ID, names its hidden
            ' entity input, and an entity key is found.
            If Integration.Page <> Integration.PagesEnum.Unknown _
            AndAlso Integration.PageID IsNot Nothing _
            AndAlso Not String.IsNullOrEmpty(Integration.EntityValueHiddenInput) Then
                If FindCurrentEntity() Then
                    ' The description is read before the buttons are built so that every URL can
                    ' carry it as idesc.
                    _CurrentEntityDescription = Integration.GetDescriptionForKey(CurrentEntity)
                    Dim CurrentBC As Exact.Web.UI.Controls.BCDataSource = TryCast(page.FindControl("bc"), Exact.Web.UI.Controls.BCDataSource)
                    If CurrentBC IsNot Nothing Then bc = CurrentBC
                    AddButtons()
                End If
            End If
        Else
            Exit Sub
        End If
    End Sub

    Public Overrides Sub AfterLoad()
        MyBase.AfterLoad()
        HideButtons()
    End Sub
#End Region

#Region "Subs"
    Private Sub HideButtons()
        ' Hides the standard buttons only when the setting asks for it; this runs after load,
        ' independently of the integration buttons.
        If Consts.DisableStandardWordMerge(env) Then
            Dim oButtonHelper As New ButtonHelper(page)
            oButtonHelper.HideButtonsPage()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Lookup order is the hidden input's value, then the query string parameter with the input's
    ''' name, then the "ID" parameter. The result is False whenever the input control itself is
    ''' missing, whatever the query string holds.
    ''' </summary>
    Private Function FindCurrentEntity() As Boolean
        Dim oEntityValue As Exact.Web.UI.Controls.InputField = TryCast(page.FindControl(Integration.EntityValueHiddenInput), Exact.Web.UI.Controls.InputField)
        If oEntityValue Is Nothing Then Return False
        _CurrentEntity = If(oEntityValue.Value, page.Request.QueryString(Integration.EntityValueHiddenInput))
        If _CurrentEntity Is Nothing Then _CurrentEntity = page.Request.QueryString("ID")
        Return _CurrentEntity IsNot Nothing
    End Function

    Private ReadOnly Property CurrentEntity As Object
        Get
            Return _CurrentEntity
        End Get
    End Property

    Private ReadOnly Property CurrentEntityDescription As String
        Get
            Return _CurrentEntityDescription
        End Get
    End Property

    Private Sub AddButtons()

        ' True when the page ID has a row in RalnoNoASPXSupported for WflRequest.aspx. This turns
        ' on MyWorkflow filtering and save-first handling below.
        Dim UseAdvancedWM As Boolean = conn.QueryUnsecure("select [ID] from [RalnoNoASPXSupported] where [ID] = @P1 and [PageName] = 'WflRequest.aspx'", Integration.PageID) IsNot Nothing

        '* Standard buttons
        Dim qbMain As New QueryBuilder(conn)
        With qbMain
            .Select = "Caption, CaptionTermID, ID as IntID, DisplayCriteria, ButtonType, ShowAsButtons, MyWorkflow, SaveRequestFirst"
            .From = "RalnoNoIntegrationPages"
            .AppendWhereParameter("PageID")
            .AppendWhere("Active", 1)
            .OrderBy = "DisplayOrder"
        End With
        ' Rows are indexed by row and FieldsMainButtons. Nothing means there are no active buttons
        ' for this page, so nothing is added.
        Dim allButtons As Object = conn.Query(qbMain, Integration.PageID)
        If allButtons Is Nothing Then Exit Sub

        Dim myButtonBar = TryCast(page.FindControl(Integration.ButtonBarName), Exact.Web.UI.Controls.ButtonBar)
        If myButtonBar Is Nothing Then Exit Sub

        ' Finds one definition linked to an integration. Users with edit rights also match status
        ' T, while others match only R. Every button needs a match, and type D takes its
        ' DefinitionID from here.
        Dim qbDef As New QueryBuilder(conn)
        With qbDef
            .Top = 1
            .Select = "pd.DefID"
            .From = "RalnoNoIntegrationPageDefs pd"
            .AppendFrom(JoinType.JoinInner, "RalnoNoDefs d", "d.ID = pd.DefID")
            .AppendWhereParameter("pd.IntegrationID")
            If Consts.UserHasEditRights(env) Then
                .AppendWhere("d.Status", Operators.Like, {"T", "R"})
            Else
                .AppendWhere("d.Status", "R")
            End If
        End With
        Dim DefObject As Object = Nothing

        Dim ButtonsToToggle As New List(Of Integer)

        ' Without word merge access, captions get a DEMO suffix.
        Dim InDemoMode As Boolean = Not General.Security.HasWordMergeAccess(env, Nothing)
        Dim SavedFieldAdded As Boolean = False
        ' Integration ID posted back by a save-first button's click script; each row is compared
        ' with it below.
        Dim navigateUrlAfterSaveID As String = page.Request.Form("RalnoNoSaved")
        Dim standardButtons As New List(Of Exact.Web.UI.Controls.Button)
        ' Button and script IDs come from the row index i, so they follow the DisplayOrder sort.
        For i As Integer = 0 To UBound(allButtons)
            ' A row with criteria is shown only when the entity's key row in the integration table
            ' also satisfies the criteria text. If that query returns no row or throws, the button
            ' is skipped.
            If allButtons(i, FieldsMainButtons.Criteria) IsNot Nothing Then
                Try
                    Dim qbCriteria As New QueryBuilder(conn)
                    qbCriteria.Top = 1
                    qbCriteria.Select = Integration.KeyColumnName
                    qbCriteria.From = Integration.TableName
                    qbCriteria.AppendWhere(Integration.KeyColumnName, CurrentEntity)
                    qbCriteria.AppendWhere(allButtons(i, FieldsMainButtons.Criteria))
                    If conn.Query(qbCriteria) Is Nothing Then Continue For
                Catch ex As Exception
                    Continue For
                End Try
            End If

            ' The button is skipped only when advanced mode is on, the row's MyWorkflow flag is
            ' set, and the current resource has no RequestTasks row with the entity as request ID.
            If Not (UseAdvancedWM AndAlso allButtons(i, FieldsMainButtons.MyWorkflow)) OrElse
               conn.QueryUnsecure("select top 1 1 from RequestTasks (nolock) where RequestID = @P1 and EmpID = @P2",
                                  {CurrentEntity, env.ResourceID}) IsNot Nothing Then
                DefObject = Nothing
                ' Type D needs the definition ID for its URL; other types only need at least one
                ' matching definition to exist.
                If allButtons(i, FieldsMainButtons.ButtonType) = "D" Then
                    DefObject = conn.Query(qbDef, allButtons(i, FieldsMainButtons.IntegrationID), EDLQueryOptions.LimitRowsNoCheck)
                    If DefObject Is Nothing Then Continue For
                Else
                    If conn.Query(qbDef, allButtons(i, FieldsMainButtons.IntegrationID), EDLQueryOptions.LimitRowsNoCheck) Is Nothing Then Continue For
                End If
                Dim newButton As New Exact.Web.UI.Controls.Button
                With newButton
                    .ID = GetButtonName(i)
                    ' In demo mode the caption is the constructed term with a DEMO suffix, and
                    ' CaptionID is cleared. Otherwise the stored caption and its term ID are used.
                    If InDemoMode Then
                        .Caption = env.Term.ConstructTerm(allButtons(i, FieldsMainButtons.CaptionTermID), allButtons(i, FieldsMainButtons.Caption), 0, "DEMO")
                        .CaptionID = 0
                    Else
                        .Caption = allButtons(i, FieldsMainButtons.Caption)
                        .CaptionID = allButtons(i, FieldsMainButtons.CaptionTermID)
                    End If
                    allButtons(i, FieldsMainButtons.ShowAsButtons) = False
                    ' Type D links to RalnoNoGenerate.aspx with its definition, and type G links
                    ' to RalnoNoSynergyIntegrationGenerate.aspx. Both pass the integration ID, the
                    ' entity key, the description and the current page URL.
                    If allButtons(i, FieldsMainButtons.ButtonType) = "D" OrElse (allButtons(i, FieldsMainButtons.ButtonType) = "G" AndAlso Not allButtons(i, FieldsMainButtons.ShowAsButtons)) Then
                        Dim oUrl As New Exact.Core.UrlCreator(env)
                        With oUrl
                            If allButtons(i, FieldsMainButtons.ButtonType) = "D" Then
                                .Ref = "RalnoNoGenerate.aspx"
                                .Add("DefinitionID", DefObject)
                            Else
                                .Ref = "RalnoNoSynergyIntegrationGenerate.aspx"
                            End If
                            .Add("iid", allButtons(i, FieldsMainButtons.IntegrationID))
                            .Add("ival", CurrentEntity)
                            .Add("idesc", CurrentEntityDescription)
                            .Add("ReferenceURL", page.Request.Url.OriginalString)
                        End With
                        .navigateURL = oUrl.ToString
                        ' Save-first buttons do not navigate directly. The click stores the
                        ' integration ID in the hidden RalnoNoSaved field and saves the request.
                        ' On that postback, the matching URL is kept in navigateUrlAfterSave for
                        ' bc_AfterUpdate.
                        If UseAdvancedWM AndAlso allButtons(i, FieldsMainButtons.SaveRequestFirst) Then
                            ' The hidden field is created only once per page, however many
                            ' save-first buttons there are.
                            If Not SavedFieldAdded Then
                                'Add the hidden field to the page
                                Dim hiddenSaved As New Exact.Web.UI.Controls.InputField
                                With hiddenSaved
                                    .ID = "RalnoNoSaved"
                                    .Value = ""
                                    .Hidden = True
                                End With
                                ' The parent is tried in this order: frmMain, the page form, the
                                ' parent of the RequestID input, the button bar's parent, and
                                ' finally the page itself.
                                Dim newParent As System.Web.UI.Control = Nothing
                                newParent = page.FindControl("frmMain")
                                If newParent Is Nothing Then newParent = page.Form
                                If newParent Is Nothing Then
                                    Dim requestIDcontrol As Exact.Web.UI.Controls.InputField
                                    requestIDcontrol = TryCast(page.FindControl("RequestID"), Exact.Web.UI.Controls.InputField)
                                    If requestIDcontrol IsNot Nothing Then newParent = requestIDcontrol.Parent
                                End If
                                If newParent Is Nothing Then newParent = myButtonBar.Parent
                                If newParent Is Nothing Then
                                    page.Controls.Add(hiddenSaved)
                                Else
                                    newParent.Controls.Add(hiddenSaved)
                                End If
                                SavedFieldAdded = True
                            End If
                            ' Case-insensitive comparison of the row's integration ID with the
                            ' posted value; for example, a posted "12" matches the row whose ID is
                            ' 12, so that row's URL is kept.
                            If Not String.IsNullOrWhiteSpace(navigateUrlAfterSaveID) AndAlso String.Compare(allButtons(i, FieldsMainButtons.IntegrationID), navigateUrlAfterSaveID, True) = 0 Then navigateUrlAfterSave = .navigateURL
                            .navigateURL = ""
                            .OnClick = "SysSet('RalnoNoSaved', '" & allButtons(i, FieldsMainButtons.IntegrationID) & "'); SaveRequest();"
                        End If
                    ElseIf allButtons(i, FieldsMainButtons.ButtonType) = "G" AndAlso allButtons(i, FieldsMainButtons.ShowAsButtons) Then
                        If AddButtonsExtraButtonBar(allButtons(i, FieldsMainButtons.IntegrationID), i, InDemoMode) Then
                            .OnClick = "RalnoNoShowHideButtonBar" & i.ToString() & "();"
                            ButtonsToToggle.Add(i)
                        Else
                            Continue For
                        End If
                    Else
                        ' Any other button type is not added.
                        Continue For
                    End If
                End With
                myButtonBar.Buttons.Add(newButton)
            End If
        Next

        ' Scripts are registered only when at least one sub-bar exists; the shared toggle function
        ' is registered once under a fixed key.
        If ButtonsToToggle.Count > 0 Then
            page.ClientScript.RegisterClientScriptBlock(MyBase.GetType(), "RalnoNoToggleButtonBar", GetToggleButtonBarScript, True)
            Dim sb As New Text.StringBuilder
            For Each btnParentID As Integer In ButtonsToToggle
                Dim btnBarID As String = GetButtonBarName(btnParentID)
                ' On start, each sub-bar's parent is hidden and moved next to the main button
                ' bar's parent, with a small top margin.
                page.AppendStartUpScript("$('#" & btnBarID & "').parent().hide();")
                page.AppendStartUpScript("$('#" & btnBarID & "').parent().appendTo($('#" & Integration.ButtonBarName & "').parent());")
                page.AppendStartUpScript("$('#" & btnBarID & "').css(""margin-top"", ""5px"");")
                sb.AppendLine(GetShowHideButtonScript(btnParentID, ButtonsToToggle))
            Next
            ' One show/hide function per toggle button, all registered in a single block.
            page.ClientScript.RegisterClientScriptBlock(MyBase.GetType(), "RalnoNoShowHideButtonBars", sb.ToString, True)
        End If

    End Sub

    ''' <summary>
    ''' For example, row 3 gives btnRalnoNo3, and GetButtonBarName gives btnBarRalnoNo3 for its
    ''' sub-bar.
    ''' </summary>
    Private Function GetButtonName(btnID As Integer) As String
        Return "btnRalnoNo" & btnID.ToString()
    End Function

    Private Function GetButtonBarName(btnID As Integer) As String
        Return "btnBarRalnoNo" & btnID.ToString()
    End Function

    ''' <summary>
    ''' For toggle buttons 1 and 3 with current 1, the generated function toggles bar 1 and hides
    ''' bar 3. This keeps at most one sub-bar open at a time.
    ''' </summary>
    Private Function GetShowHideButtonScript(CurrentButtonID As Integer, ByRef AllButtons As List(Of Integer)) As String
        Dim sb As New Text.StringBuilder
        With sb
            .AppendLine("function RalnoNoShowHideButtonBar" & CurrentButtonID.ToString() & "(){")
            For Each bID As Integer In AllButtons
                .AppendLine("RalnoNoToggleButtonBar('" & GetButtonBarName(bID) & "', '" & GetButtonName(bID) & "', " & IIf(bID = CurrentButtonID, "false", "true") & ");")
            Next
            .AppendLine("}")
        End With
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The client function hides or toggles the bar's parent. It then adds a trailing '*' to the
    ''' button's first span while the bar is visible and removes it when the bar is hidden. If the
    ''' span has no HTML, it returns early.
    ''' </summary>
    Private Function GetToggleButtonBarScript() As String
        Dim sb As New Text.StringBuilder
        With sb
            .AppendLine("function RalnoNoToggleButtonBar(idButtonBar, idButton, explicitHideButtonBar) {")
            .AppendLine("var selectorBtnBar = '#' + idButtonBar;")
            .AppendLine("var selectorBtn = '#' + idButton + ' span:first-child';")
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
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds one button per linked definition, sorted by title, each linking to
    ''' RalnoNoGenerate.aspx with its definition ID. It uses the same status rule as the main
    ''' definition query, adds the bar to the page and returns True, or returns False when no
    ''' definition matches.
    ''' </summary>
    Private Function AddButtonsExtraButtonBar(IntegrationID As Object, btnID As Integer, InDemoMode As Boolean) As Boolean
        Dim qbExtraButtons As New QueryBuilder(conn)
        With qbExtraButtons
            .Select = "d.Title, d.ID"
            .From = "RalnoNoIntegrationPageDefs pd"
            .AppendFrom(JoinType.JoinInner, "RalnoNoDefs d", "d.ID = pd.DefID")
            .AppendWhereParameter("pd.IntegrationID")
            If Consts.UserHasEditRights(env) Then
                .AppendWhere("d.Status", Operators.Like, {"T", "R"})
            Else
                .AppendWhere("d.Status", "R")
            End If
            .OrderBy = "d.Title"
        End With
        Dim extraButtons As Object = conn.Query(qbExtraButtons, IntegrationID)
        If extraButtons Is Nothing Then Return False

        Dim myButtonBar As New Exact.Web.UI.Controls.ButtonBar
        myButtonBar.ID = GetButtonBarName(btnID)

        For i1 As Integer = 0 To UBound(extraButtons)
            Dim newButton As New Exact.Web.UI.Controls.Button
            With newButton
                ' For example, btnID 2 and row 0 give btnRalnoNo2_0. The IDs stay unique across
                ' bars.
                .ID = "btnRalnoNo" & btnID.ToString() & "_" & i1.ToString()
                ' Titles are used as literal captions, so CaptionID stays 0; demo mode only adds
                ' the DEMO suffix.
                If InDemoMode Then
                    .Caption = extraButtons(i1, FieldsExtraButtons.Title)
                    .CaptionID = 0
                    .CaptionSuffix = "DEMO"
                    .CaptionSuffixID = 0
                Else
                    .Caption = extraButtons(i1, FieldsExtraButtons.Title)
                    .CaptionID = 0
                End If
                Dim oUrl As New Exact.Core.UrlCreator(env)
                With oUrl
                    .Ref = "RalnoNoGenerate.aspx"
                    .Add("DefinitionID", extraButtons(i1, FieldsExtraButtons.DefID))
                    .Add("iid", IntegrationID)
                    .Add("ival", CurrentEntity)
                    .Add("idesc", CurrentEntityDescription)
                    .Add("ReferenceURL", page.Request.Url.OriginalString)
                End With
                .navigateURL = oUrl.ToString
            End With
            myButtonBar.Buttons.Add(newButton)
        Next

        ' An empty bar is never added to the page.
        If myButtonBar.Buttons.Count = 0 Then Return False

        ' The bar is added to the page's own controls; the startup script then moves it next to
        ' the main bar on the client.
        page.Controls.Add(myButtonBar)

        Return True
    End Function

    ''' <summary>
    ''' Redirects to the kept generation URL only after bc saves without errors. The URL is set by
    ''' AddButtons during AfterInit of the same postback, and bc must have been assigned there for
    ''' this handler to run.
    ''' </summary>
    Private Sub bc_AfterUpdate(Sender As Object, e As EventArgs) Handles bc.AfterUpdate
        If Not String.IsNullOrWhiteSpace(navigateUrlAfterSave) AndAlso
           bc.Errors.Count <= 0  Then page.RedirectClient(navigateUrlAfterSave, True)
    End Sub

End Class
