' Shows, per supported ASPX page, the integrations defined for it, with one card section and list
' view for each page that has at least one integration. Page_Init sets the license and security
' level, and Page_Load checks access and works out edit rights into IsEditable. Page_Load then
' builds the lists (InitLists, GetPages) and sets up the new button and the PageID selector
' (InitUI, InitUI_IntegrationPages). Each list view loads its rows through the Query handler
' (GetPageData) and renders them in the GetData handler. Add and edit actions open PAGE_EDIT in a
' modal window, using links that carry BCAction plus a page or integration ID.
Imports RalnoNo.General
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Controls

Public Class RalnoNoSynergyIntegrations
    Inherits Exact.Web.UI.Page.Base


#Region "Consts"

    'Pagename
    
    Private Const PAGE_EDIT = "RalnoNoSynergyIntegration.aspx"

    
#End Region

#Region "Variables"

    ''' <summary>
    ''' Set from the user's edit rights in Page_Load and forced to False when list building throws.
    ''' It controls the new button and the per-list Add buttons.
    ''' </summary>
    Private IsEditable As Boolean

#End Region

#Region " Web Form Designer Generated Code "


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.LimitedUser
        AppSecurityLevel = Global.Exact.Common.UserSecurityKey.CompanyData

    End Sub

#End Region

#Region "Events"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Security.HasPageAccess(env) Then
            AccessDenied()
        End If

        IsEditable = Consts.UserHasEditRights(env)

        'TRY
        Try

            Security.HasWordMergeAccess(env, errMsg)

            'Initialize the lists
            InitLists()

            'Catch technical sql errors.
        Catch ex As Exception
            ' Any exception from the access check or list building is shown through errMsg instead
            ' of failing the page. Editing is switched off, so InitUI, which runs afterwards, also
            ' hides btnNew.
            errMsg.Errors.Add(ex.Message)
            IsEditable = False
            btnRefresh.Visible = False
        End Try

        ' InitUI runs after the Try block so that it sees IsEditable as reset by the Catch.
        InitUI()
        InitUI_IntegrationPages()


    End Sub

    ''' <summary>
    ''' Fills the PageID selector. For each group, a header item (value "-" plus group ID, style 1)
    ''' comes first, followed by that group's pages indented with style 2. Groups are ordered by
    ''' DisplayOrder and pages by PageName.
    ''' </summary>
    Private Sub InitUI_IntegrationPages()

        'First get all the groups
        Dim qbTermGroups As New QueryBuilder(conn)
        With qbTermGroups
            .Select = "ID, TermID, Caption"
            .From = "RalnoNoASPXSupportedGroups"
            .OrderBy = "DisplayOrder"
        End With


        'Then all the pages in these groups
        Dim qbPages As New QueryBuilder(conn)
        With qbPages
            .Select = "ID, PageName, CaptionID, Caption, CaptionSuffixID, CaptionSuffix"
            .From = "[RalnoNoASPXSupported]"
            ' Parameter 1 is bound to each group's ID when the query runs inside the loop below.
            .AppendWhereParameter("GroupID", 1) '"?"
            .OrderBy = "PageName"
        End With
        'Retrieve the actual groups
        Dim groups = conn.Query(qbTermGroups)
        ' A Nothing result is treated as no rows, so the selector stays empty.
        If groups Is Nothing Then
            Return
        End If

        '...and for each group check which pages
        For i As Integer = 0 To UBound(groups, 1)
            ' Group columns are 0 = ID, 1 = TermID, 2 = Caption. A group whose page query returns
            ' Nothing gets no header item either.
            Dim pages = conn.Query(qbPages, groups(i, 0))
            If pages Is Nothing Then
                Continue For
            End If

            '...and add them to the list.
            PageID.ListItems.Add(CreateListItem("-" & groups(i, 0), groups(i, 1), groups(i, 2), Nothing, Nothing, 1))


            ' Page columns used are 0 = ID, 2 = CaptionID, 3 = Caption, 4 = CaptionSuffixID and 5
            ' = CaptionSuffix.
            For j As Integer = 0 To UBound(pages, 1)
                PageID.ListItems.Add(CreateListItem(pages(j, 0), pages(j, 2), pages(j, 3), pages(j, 4), pages(j, 5), 2)) 'indent the pages (2)
            Next
        Next


    End Sub

    ''' <summary>
    ''' A Nothing caption becomes "". The suffix ID and text are set only when termSuffixID is not
    ''' Nothing, which is why group headers pass Nothing for both.
    ''' </summary>
    Private Function CreateListItem(val As String, termID As Integer, termText As String, termSuffixID As Object, termSuffixText As Object, listItemStyle As ListItemStyles) As ListItem
        If termText Is Nothing Then termText = ""
        If termSuffixID Is Nothing Then
            Return New ListItem() With {.Value = val, .Caption = termText, .CaptionID = termID, .ListItemStyle = listItemStyle}
        Else
            Return New ListItem() With {.Value = val, .Caption = termText, .CaptionID = termID, .CaptionSuffixID = CInt(termSuffixID), .CaptionSuffix = CStr(termSuffixText), .ListItemStyle = listItemStyle}
        End If
    End Function

    ''' <summary>
    ''' Configures btnNew, which is visible only for users with edit rights.
    ''' </summary>
    Private Sub InitUI()

        btnNew.Visible = IsEditable

        If (IsEditable) Then
            Dim url As New UrlCreator(env)
            With url
                .Ref = PAGE_EDIT
                .Add("BCAction", BCENTRYACTION.Add)
                ' The PageID parameter is added only when a page is selected, so the edit page
                ' receives the current selection.
                If PageID.Value IsNot Nothing Then
                    .Add("PageID", PageID.Value)
                End If
            End With

            ' The modal window is sized to 90% of the browser's inner width and height.
            btnNew.OnClick = "OpenModalWindow('" & url.ToString & "', (innerWidth * 0.9), (innerHeight * 0.9));"
        End If

    End Sub

    ''' <summary>
    ''' Returns one row per supported page that has at least one row in RalnoNoIntegrationPages,
    ''' together with its group. Columns follow PageFields, and the rows are ordered by group
    ''' DisplayOrder, then PageName.
    ''' </summary>
    Private Function GetPages()
        Dim qb As New QueryBuilder(conn)
        With qb
            'Select
            .AppendSelect("sg.ID, sg.TermID, sg.Caption")
            .AppendSelect("s.ID, s.CaptionID, s.Caption, s.CaptionSuffixID, s.CaptionSuffix")
            'From
            .From = "RalnoNoASPXSupportedGroups sg"
            ' The inner join drops pages whose GroupID matches no group.
            .AppendFrom(JoinType.InnerJoin, "RalnoNoASPXSupported s", "s.GroupID = sg.ID")

            'only select the pages with integrations present. Often joins are not allowed,
            'as the resulting recordset is not updatable, which sorta defeats the purpose of the listview
            .AppendWhereUnsecure("exists(select * from RalnoNoIntegrationPages p where p.PageID = s.ID)")

            ' When a value is selected in PageID, only that page is returned.
            If PageID.Value IsNot Nothing Then
                .AppendWhere("s.ID", PageID.Value)
            End If
            'Order by
            .OrderBy = "sg.DisplayOrder, s.PageName"
        End With
        Return conn.Query(qb)
    End Function

    ''' <summary>
    ''' Returns the integrations of one page, ordered by DisplayOrder, with columns as in
    ''' IntegrationFields. NrOfDefs counts the definition rows for each integration.
    ''' </summary>
    Private Function GetPageData(ByVal PageID As Object)
        Dim qb As New QueryBuilder(conn)
        With qb
            'Select
            .Select = "p.ID, p.Caption, p.CaptionTermID, p.DisplayOrder, dd.TermID, dd.Description, (select count(*) from RalnoNoIntegrationPageDefs pd where pd.IntegrationID = p.ID) as NrOfDefs, p.Active"
            'From
            .From = "RalnoNoIntegrationPages p"
            .AppendFrom(JoinType.InnerJoin, "RalnoNoASPXSupported ps", "ps.ID = p.PageID")
            ' The button type label comes from DDTests, matched on DatabaseChar. Because this is
            ' an inner join, an integration whose ButtonType has no matching DDTests row is left
            ' out.
            .AppendFrom(JoinType.InnerJoin, "DDTests dd", "dd.TableName = 'RalnoNoIntegrationPages' and dd.FieldName = 'ButtonType' and dd.DatabaseChar = p.ButtonType")
            'where
            .AppendWhereParameter("p.PageID", 1)
            'Order by
            .OrderBy = "p.DisplayOrder"
        End With
        Return conn.Query(qb, PageID)

    End Function


    ''' <summary>
    ''' Column indexes into the GetPages result. The first three are the group fields and the last
    ''' five are the page fields, in select order.
    ''' </summary>
    Private Enum PageFields
        GroupID = 0
        GroupTermID = 1
        GroupCaption = 2
        ID = 3
        CaptionID = 4
        Caption = 5
        CaptionSuffixID = 6
        CaptionSuffix = 7
    End Enum

    ''' <summary>
    ''' Column indexes into the GetPageData result, in select order.
    ''' </summary>
    Private Enum IntegrationFields
        ID = 0
        Caption = 1
        CaptionTermID = 2
        DisplayOrder = 3
        ButtonTypeTermID = 4
        ButtonTypeDescription = 5
        NrOfDefs = 6
        Active = 7
    End Enum


    ''' <summary>
    ''' Adds, for each row from GetPages, a card section holding a list view with five columns and,
    ''' for editors, an Add button.
    ''' </summary>
    Private Sub InitLists()
        Dim pages = GetPages()

        If pages IsNot Nothing Then
            For i As Integer = 0 To UBound(pages, 1)

                Dim lvPage As New ListView
                'Add the section for this page
                Dim csPage As New CardSection
                ' The index i keeps control IDs unique across pages, for example csPage0 and
                ' lvPage0.
                csPage = New CardSection With {.ID = "csPage" & i}
                cc.Controls.Add(csPage)

                'and create the listview
                With lvPage
                    .ID = "lvPage" & i
                    .Caption = pages(i, PageFields.GroupCaption)
                    .CaptionID = pages(i, PageFields.GroupTermID)
                    ' The list caption is the group name, and the suffix is "-" followed by the
                    ' page's constructed term.
                    .CaptionSuffix = "-" & term.ConstructTerm(pages(i, PageFields.CaptionID), pages(i, PageFields.Caption), pages(i, PageFields.CaptionSuffixID), pages(i, PageFields.CaptionSuffix))
                    .ShowPageSize = False
                    ' The page ID stored here is read back by ListViewOnQuery to load this list's
                    ' rows.
                    .Value = pages(i, PageFields.ID)

                    .ScrollBar = ListScrollbar.Auto

                    'displayorder
                    Dim col As ListViewColumn
                    col = New ListViewColumn
                    col.ID = "colDisplayOrder"
                    col.Caption = "Sorting"
                    col.CaptionID = 1272
                    ' The column widths 5 + 55 + 23 + 2 + 15 add up to 100%.
                    col.Width = "5%"

                    .Columns.Add(col)

                    'name
                    col = New ListViewColumn
                    col.ID = "colCaption"
                    col.Caption = "Label"
                    col.CaptionID = 205
                    col.Width = "55%"
                    .Columns.Add(col)

                    col = New ListViewColumn
                    col.ID = "colButtonType"
                    col.Caption = "Button type"
                    col.CaptionID = 421107
                    col.Width = "23%"
                    .Columns.Add(col)

                    col = New ListViewColumn
                    col.ID = "colActive"
                    col.Caption = "Active"
                    col.CaptionID = 2212
                    col.Width = "2%"
                    .Columns.Add(col)

                    col = New ListViewColumn
                    col.ID = "colNrOfDefs"
                    col.Caption = "Count"
                    col.CaptionID = 654
                    col.CaptionSuffix = ":Definitions"
                    col.CaptionSuffixID = 421029
                    col.Width = "15%"

                    .Columns.Add(col)

                    If IsEditable Then
                        .ShowButton = True

                        'And add the button to add a new integration
                        Dim btn As New Button
                        btn.ID = "btnAdd" & i
                        btn.Caption = "Add"
                        btn.CaptionID = 8343
                        btn.ButtonStyle = ButtonStyle.Standard
                        ' Each Add button opens the edit page in Add mode for this list's page ID.
                        btn.OnClick = "OpenModalWindow('" & CreateAddNewIntegrationLink(pages(i, PageFields.ID)) & "', (innerWidth * 0.9), (innerHeight * 0.9));"

                        .Buttons.Add(btn)

                    Else
                        .ShowButton = False
                    End If
                    ' Query fills listView.Data and GetData renders it, so both handlers must be
                    ' attached for rows to appear.
                    AddHandler .Query, AddressOf ListViewOnQuery
                    AddHandler .GetData, AddressOf ListViewOnGetData
                End With
                csPage.Controls.Add(lvPage)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads the integrations of the page whose ID is stored in the list view's Value.
    ''' </summary>
    Private Sub ListViewOnQuery(sender As Object, e As System.EventArgs)
        Dim listView As ListView = CType(sender, ListView)
        If listView IsNot Nothing Then
            'call some function to request the details of the definitions
            listView.Data = CType(GetPageData(listView.Value), Object(,))
        End If
    End Sub

    ''' <summary>
    ''' Writes one row per data row. The cells are written in the column order set up in InitLists:
    ''' display order, caption, button type, active, count.
    ''' </summary>
    Private Sub ListViewOnGetData(sender As Object, e As System.EventArgs)
        Dim listView As ListView = CType(sender, ListView)

        ' Rendering is skipped when there is no data or the list reports zero rows.
        If listView IsNot Nothing AndAlso listView.Data IsNot Nothing AndAlso listView.Rows <> 0 Then
            With listView
                For counter As Integer = 0 To (CType(.Data, Object(,)).GetUpperBound(0)) Step 1
                    .RowStart(counter)
                    'Displayorder
                    .RowCellNumber(CType(.Data, Object(,))(counter, IntegrationFields.DisplayOrder), 0)
                    'Caption & reference to edit page
                    Dim script As String = "OpenModalWindow('" & CreateEditIntegrationLink(CStr(CType(.Data, Object(,))(counter, IntegrationFields.ID))) & "', (innerWidth * 0.9), (innerHeight * 0.9));"
                    ' The caption is shown as a term, with the stored caption as fallback text. It
                    ' is rendered as a "#" link whose onClick opens this integration in the edit
                    ' page.
                    .RowCellRef(term.String(CInt(CType(.Data, Object(,))(counter, IntegrationFields.CaptionTermID)), CStr(CType(.Data, Object(,))(counter, IntegrationFields.Caption))), "#", "", "onClick=""" & script & """")
                    'Buttontype
                    .RowCellTerm(CInt(CType(.Data, Object(,))(counter, IntegrationFields.ButtonTypeTermID)), CStr(CType(.Data, Object(,))(counter, IntegrationFields.ButtonTypeDescription)))
                    ',Active
                    .RowCellCheck(CBool(CType(.Data, Object(,))(counter, IntegrationFields.Active)))
                    ',Nr of definitions
                    .RowCellNumber(CType(.Data, Object(,))(counter, IntegrationFields.NrOfDefs))
                    'End the row
                    .RowEnd()
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds the edit page URL in Change mode for one integration ID.
    ''' </summary>
    Private Function CreateEditIntegrationLink(ByVal ID As String) As String
        Dim url As New UrlCreator(env)
        With url
            .Ref = PAGE_EDIT
            .Add("BCAction", BCENTRYACTION.Change)
            .Add("ID", ID)
        End With
        Return url.ToString
    End Function

    ''' <summary>
    ''' Builds the edit page URL in Add mode, preset to the given page ID.
    ''' </summary>
    Private Function CreateAddNewIntegrationLink(ByVal PageID As String) As String
        Dim url As New UrlCreator(env)
        With url
            .Ref = PAGE_EDIT
            .Add("BCAction", BCENTRYACTION.Add)
            .Add("PageID", PageID)
        End With
        Return url.ToString
    End Function

#End Region
End Class
