' Web page that lets the user pick a document type and sends them to DocDocumentEdit.aspx to
' create a document of that type. Page_Load handles a direct "NEW" action by redirecting at once,
' and otherwise forces the outline list view. OnPreRendeOutline queries the allowed group and type
' pairs into the shared dtGroup field, and OnGetOutlineData turns those rows into a two-level list
' of links, so dtGroup must be filled before OnGetOutlineData reads it. TreeViewQuery fills the
' same field with group, category and subcategory rows for the tree view, and
' OnGetRecentDocumentType lists the user's recently created types. Every link repeats the
' Resultcols, Resultformats and IsModal request values.
Imports System.data
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Controls
Imports Exact.Documents
Imports Exact.Common
Imports Exact.HRM.Tools
Imports Exact.Documents.Tools
Imports Exact.Security.Document
Imports Exact.Web.UI.Controls.BaseUIControl
Imports Exact.Web.UI.Controls.BaseValidatedControl
Imports Exact.Web.UI.Controls.BaseControls
Imports Exact.Web.UI.Controls.BaseValidatedListControl
Imports Exact.Web.UI.Controls.BCErrorMessages

Partial Public Class RalnoNoTemplateDocumentNew
    Inherits Exact.Web.UI.Page.Base

    Private Const ESSPortal As Integer = 961
    Private Const intActive As Integer = 1
    Private Const sTable As String = "BacoDiscussions"

    ''' <summary>
    ''' Target of every link and redirect on this page; BCAction=0 is always added to it.
    ''' </summary>
    Private Const PAGE_REDIRECT_CREATE_REQUEST As String = "DocDocumentEdit.aspx"

    ''' <summary>
    ''' Two-dimensional row-by-column query result shared between handlers; it is Nothing when a
    ''' query returns no rows.
    ''' </summary>
    Dim dtGroup As Object(,)

    ''' <summary>
    ''' Only two fixed column names can come out of this property, which is interpolated straight
    ''' into the WHERE clauses below: "ContainsBaseTemplates" when the query string has Base=1, and
    ''' "ContainsTemplates" for any other value or when Base is missing.
    ''' </summary>
    Private ReadOnly Property DocumentTypeColumn As String
        Get
            If Request.QueryString("Base") = "1" Then
                Return "ContainsBaseTemplates"
            Else
                Return "ContainsTemplates"
            End If
        End Get
    End Property

    Private Enum TypeDesc
        Employee = 70
        Reseller = 71
        Customer = 72
    End Enum

    ''' <summary>
    ''' Column positions in dtGroup as filled by OnPreRendeOutline: group ID, group description,
    ''' type ID, then type description.
    ''' </summary>
    Private Enum MainCategory
        MID = 0
        MDesc = 1
        MCategory = 2
        MSubCategory = 3
    End Enum

    ''' <summary>
    ''' Column positions in dtGroup as filled by TreeViewQuery: group ID, group description,
    ''' category, then subcategory.
    ''' </summary>
    Private Enum Groups
        GID = 0
        GDesc = 1
        SubID = 2
        SubDesc = 3
        SubSysType = 4
    End Enum

    Private Enum SubGroups
        SubID = 0
        SubDesc = 1
        SubSysType = 2
    End Enum

    Private Enum Role
        RoleID = 0
        RoleLevel = 1
    End Enum

    Private Enum DisplayType
        Category = 0
        List = 1
    End Enum

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Page settings applied at init, before Page_Load runs.
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.Normal
        AppSecurityLevel = 10
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim docFunctions As New DocFunctionsInc(env)
        Dim hrmFunctions As New HRMfunctions(env)

        General.Security.HasWordMergeAccess(env, errmsg)

        rdOption.ListItem(DisplayType.Category).Visible = False
        docSearch.Visible = False
        Outline.Visible = False
        treeview.Visible = False

        ' UCase makes the check case-insensitive, so "new" and "New" also go straight to the edit
        ' page.
        Select Case UCase(Action.Value)
            Case "NEW"
                RedirectToEdit()
            Case Else

        End Select

        If rdOption.Value = DisplayType.Category Then
            treeview.Visible = True
        Else
            Outline.Visible = True
        End If

        ' Always list view , dont show type option
        rdOption.Value = CInt(DisplayType.List)
        rdOption.Visible = False
        Outline.Visible = True
        treeview.Visible = False

    End Sub

    ''' <summary>
    ''' Sends the browser to the edit page with BCAction=0 and no type, so the type is left for that
    ''' page to choose.
    ''' </summary>
    Private Sub RedirectToEdit()
        Dim qdt As New QueryBuilder(conn)
        Dim url As New UrlCreator(PAGE_REDIRECT_CREATE_REQUEST, env)
        url.Add("BCAction", 0)
        RedirectClient(url.toString)
    End Sub


    Protected Sub OnPreRendeOutline(ByVal sender As Object, ByVal e As EventArgs)
        Dim qdt As New QueryBuilder(conn)
        Dim qdtor As New OrBuilder(conn)
        Dim qdtor1 As New OrBuilder(conn)
        Dim qdtand As New AndBuilder(conn)
        Dim qdtor2 As New OrBuilder(conn)
        Dim subSelect As Object = Nothing
        Dim docSecProv As New DocumentSecurityProvider(env)
        Dim sUserLicenseSql As New Text.StringBuilder(docSecProv.FilterUserLicenseDocumentType)

        ' Selected columns line up with the MainCategory enum, which OnGetOutlineData uses to
        ' index the rows.
        With qdt
            .select = "fg.ID, fg.Description,  dt.TypeID, dt.Description, dt.SystemType "
            .from = "BacoDiscussionFixedGroups fg"

            If subSelect IsNot Nothing Then
                .AppendWhere(subSelect)
            End If

            ' Excludes type IDs 70, 71 and 72, which match the TypeDesc values, plus inactive
            ' types and types whose description starts with '*'.
            .AppendFrom(JoinType.Inner, "BacoDiscussionFixedTypes dt", "dt.GroupID = FG.ID and  dt.TypeID NOT IN (70,71,72)  AND dt.Active=1 AND dt.Description NOT lIKE '*%'")
            .AppendFrom(JoinType.Inner, "RalnoNoDocumentType", "RalnoNoDocumentType.LinkID = dt.TypeID")

            ' Keeps only types flagged in the column chosen by the Base query-string value.
            .AppendWhere($"RalnoNoDocumentType.{DocumentTypeColumn}", 1)
            .AppendWhere("fg.Description", Operators.NotLike, "Forum")


            ' This OR group admits a type when BlockHiddenManEntry is empty, or when it is
            ' neither "B" nor "H".
            qdtor.AppendWhere("dt.BlockHiddenManEntry", "")
            qdtand.AppendWhere("dt.BlockHiddenManEntry", Operators.NotLike, "B")
            qdtand.AppendWhere("dt.BlockHiddenManEntry", Operators.NotLike, "H")
            qdtor.AppendWhere(qdtand)
            .AppendWhere(qdtor)

            ' Fresh builders are needed here so the license conditions below are not added into
            ' the BlockHiddenManEntry group that was already appended.
            qdtor = New OrBuilder(conn)
            qdtand = New AndBuilder(conn)
            qdtor2 = New OrBuilder(conn)

            ' Basic users in the role see only types with Pr_Use=2; Basic users outside it get the
            ' outline hidden and a "No data found" alert, although the query still runs.
            If env.UserLicenseType = UserLicenseType.Basic Then
                If env.IsUserInRole(LicensedRole.LoA_Controls_access_for_all_employees, "", "", 3) Then
                    .AppendWhere("dt.Pr_Use", 2)
                Else
                    Outline.Visible = False
                    BcErr.Mode = BCErrorMessagesMode.AlertBox
                    BcErr.Errors.Add(term.String(6450, "No data found."))
                End If
            ElseIf env.UserLicenseType = UserLicenseType.Normal Then
                ' Normal users in the role match Re_Use=2 or Pr_Use=2, and other Normal users
                ' match only Re_Use=2; both also get the license filter SQL from
                ' DocumentSecurityProvider.
                Dim qdtor3 As New OrBuilder(conn)
                If env.IsUserInRole(LicensedRole.LoA_Controls_access_for_all_employees, "", "", 3) Then
                    qdtor3.AppendWhere("dt.Re_Use", 2)
                    qdtor3.AppendWhere("dt.Pr_Use", 2)
                    .AppendWhere(qdtor3)
                Else
                    .AppendWhere("dt.Re_Use", 2)
                End If
                qdtor.AppendWhereUnsecure(sUserLicenseSql.ToString)

                .AppendWhere(qdtor)
            Else
                ' For all other license types, the license filter SQL is applied unless the check
                ' for function 258 passes for the current division.
                If Not env.CheckFunction(258, env.Division) Then
                    qdtor.AppendWhereUnsecure(sUserLicenseSql.ToString)
                    .AppendWhere(qdtor)
                End If
            End If

            ' Sorting by group description keeps each group's rows next to each other, which
            ' OnGetOutlineData relies on to start a new heading only when the description changes.
            .OrderBy = "fg.Description, dt.Description"

        End With

        dtGroup = CType(conn.Query(qdt, Nothing, EDLQueryOptions.None, Nothing, -1), Object(,))

        ' A Nothing result means no rows matched, so the outline is hidden and an alert is shown.
        If dtGroup Is Nothing Then
            Outline.Visible = False
            ' No data found 
            BcErr.Mode = BCErrorMessagesMode.AlertBox
            BcErr.Errors.Add(term.String(6450, "No data found."))
        End If

    End Sub

    ''' <summary>
    ''' Builds links for up to 10 types the current user created documents of in the last 90 days,
    ''' newest first. Only active types within the user's security level and template column are
    ''' included.
    ''' </summary>
    Protected Sub OnGetRecentDocumentType(ByVal sender As Object, ByVal e As EventArgs)
        Dim qdt As New QueryBuilder(conn)
        Dim qdtSub As New QueryBuilder(conn)
        Dim docFunctions As New DocFunctionsInc(env)
        Dim url As UrlCreator
        Dim sLI As String
        Dim sDisplay As String
        Dim item As OutlineViewItem

        qdt.Top = 10
        With qdt
            .AppendSelect("do.type, doft.description")
            .AppendFrom("bacoDiscussions do")
            .AppendFrom(JoinType.Inner, "bacoDiscussionFixedTypes doft", "do.type=doft.typeID")
            .AppendFrom(JoinType.Inner, "RalnoNoDocumentType", "RalnoNoDocumentType.LinkID = doft.TypeID")
            .AppendWhere($"RalnoNoDocumentType.{DocumentTypeColumn}", 1)
            .AppendWhere("do.createdby", env.ResourceID)
            .AppendWhere("do.createddate", Operators.GreaterThanEqualTo, DateAdd(DateInterval.Day, -90, Now))
            .AppendWhere("doft.Cr_Security", Operators.LessThanEqualTo, env.SecurityLevel)
            .AppendWhere("doft.active", 1)
            ' Grouping by type makes each type appear once, and MAX(createdDate) orders the types
            ' by their latest use.
            .groupBy = "do.type, doft.description"
            .OrderBy = "MAX(do.createdDate) DESC"
        End With

        Dim recentType = conn.Query(qdt, Nothing, EDLQueryOptions.None, Nothing, -1)

        If recentType IsNot Nothing Then
            ' Internet Explorer gets display:inline and other browsers inline-block for the
            ' fixed-width caption box.
            If ClientIs(Exact.Web.UI.Page.Client.InternetExplorer) Then
                sDisplay = "inline"
            Else
                sDisplay = "inline-block"
            End If

            Dim columns As String = Request("Resultcols")
            Dim formats As String = Request("Resultformats")

            For I As Integer = 0 To recentType.GetUpperBound(0)
                url = New UrlCreator(PAGE_REDIRECT_CREATE_REQUEST, env)
                url.Add("BCAction", 0)
                url.Add("Type", recentType(I, 0))

                If Not String.IsNullOrEmpty(columns) Then url.Add("Resultcols", columns)
                If Not String.IsNullOrEmpty(formats) Then url.Add("Resultformats", formats)
                If IsModal Then url.Add("IsModal", 1)

                sLI = url.ToString
                item = New OutlineViewItem
                With item
                    ' The caption is raw HTML, so the type description is HTML-encoded by hand
                    ' before it is inserted into the link.
                    .HtmlEncoded = False
                    .LIMargin = "auto auto 5px"
                    .ULMargin = "0px"
                    .Caption = "<div style=""width:350px; display:" & sDisplay & ";""><a href=""" & sLI & """>" & Server.HtmlEncode(CStr(recentType(I, 1))) & "</a></div>"
                    .ExtraHTML = ""
                    .ShowKey = False
                End With
                OutlineRecentlyCreated.Controls.Add(item)
            Next
        Else
            ' When no recent types exist, a single text item is shown in their place.
            item = New OutlineViewItem()
            With item
                .Caption = "You have not created any document recently"
                .CaptionID = "40639"
            End With
            OutlineRecentlyCreated.Controls.Add(item)
        End If
    End Sub


    ''' <summary>
    ''' Turns the dtGroup rows from OnPreRendeOutline into bold group headings, each with a link per
    ''' type. For example, rows (HR, 5 Leave), (HR, 8 Expense), (Sales, 9 Quote) give the heading
    ''' "HR" with two links and the heading "Sales" with one.
    ''' </summary>
    Protected Sub OnGetOutlineData(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim mainCategoryItem As OutlineViewItem = Nothing
        Dim subMainCategroy As OutlineViewItem = Nothing
        Dim blnMainCategory As Boolean = False
        Dim intGroupID As Integer
        Dim sMainCategory As String = String.Empty

        ' One UrlCreator is reused for every type link; only its Type value is set again in each
        ' pass.
        Dim url As New UrlCreator(PAGE_REDIRECT_CREATE_REQUEST, env)
        url.Add("BCAction", 0)
        If Request("Resultcols") IsNot Nothing Then url.Add("Resultcols", Request("Resultcols"))
        If Request("Resultformats") IsNot Nothing Then url.Add("Resultformats", Request("Resultformats"))
        If IsModal() Then url.Add("IsModal", 1)

        'Handle fixed categories & types
        For I As Integer = 0 To UBound(dtGroup)
            ' A new heading starts whenever the group description differs from the previous row,
            ' so two groups with the same description share one heading.
            If sMainCategory <> dtGroup(I, MainCategory.MDesc) Then
                blnMainCategory = True
                mainCategoryItem = New OutlineViewItem
                mainCategoryItem.Caption = dtGroup(I, MainCategory.MDesc)
                mainCategoryItem.Bold = True
                mainCategoryItem.ULMargin = "auto auto 10px"
                mainCategoryItem.LIMargin = "auto auto 5px"
                Outline.Controls.Add(mainCategoryItem)
                sMainCategory = CStr(dtGroup(I, MainCategory.MDesc))
            End If

            ' Compares the type ID with the previous row, so a type is linked once even if it
            ' repeats.
            If intGroupID <> dtGroup(I, MainCategory.MCategory) Then
                url.Add("Type", dtGroup(I, MainCategory.MCategory))
                subMainCategroy = New OutlineViewItem
                subMainCategroy.Caption = CStr(dtGroup(I, MainCategory.MSubCategory))
                subMainCategroy.HRef = url.ToString
                subMainCategroy.ShowKey = False
                subMainCategroy.ULMargin = "auto auto 10px"
                subMainCategroy.LIMargin = "auto auto 5px"
                mainCategoryItem.Controls.Add(subMainCategroy)
                intGroupID = CInt(dtGroup(I, MainCategory.MCategory))
            End If

        Next

        ' blnMainCategory stays False only when the loop adds no heading.
        If blnMainCategory = False Then
            ' No data found 
            BcErr.Mode = BCErrorMessagesMode.AlertBox
            BcErr.Errors.Add(term.String(6450, "No data found."))
        End If

    End Sub

    ''' <summary>
    ''' Builds a three-level tree of group, category and subcategory, where each node links to the
    ''' edit page filtered to its level. The query keeps only subcategories not flagged for any
    ''' forum.
    ''' </summary>
    Protected Sub TreeViewQuery(ByVal sender As Object, ByVal e As EventArgs)
        Dim qdt As New QueryBuilder(conn)
        Dim subSelect As Object = Nothing
        Dim GroupID As Integer = -1
        Dim prevCategory As String = String.Empty
        Dim prevSubCategory As String = String.Empty
        Dim strHREF As String
        Dim url As UrlCreator
        ' Fixed search node
        Dim mainNode As TreeViewNode = Nothing
        Dim GroupsNode As TreeViewNode = Nothing
        Dim SubGroupsNode As TreeViewNode = Nothing
        Dim qdtor As New OrBuilder(conn)
        Dim docFunctions As New DocFunctionsInc(env)

        'Handle fixed categories & types

        With qdt
            .Distinct = True
            .Select = "bdg.ID, bdg.Description, bdsc.Category,bdsc.SubCategory"
            .From = "BacoDiscussionGroups bdg"
            .AppendFrom(JoinType.Inner, "BacoDiscussionSubCategories bdsc", "bdsc.GroupID = bdg.ID")
            .AppendFrom(JoinType.Inner, "BacoDiscussionFixedTypes dt", "bdsc.DocumentTypeID=dt.TypeID")
            .AppendFrom(JoinType.Inner, "RalnoNoDocumentType", "RalnoNoDocumentType.LinkID = dt.TypeID")

            .AppendWhere($"RalnoNoDocumentType.{DocumentTypeColumn}", 1)
            .AppendWhere("bdsc.ForumEmployee", 0)
            .AppendWhere("bdsc.ForumReseller", 0)
            .AppendWhere("bdsc.ForumCustomer", 0)

            ' The security-level limit is skipped when the check for function 258 passes for the
            ' current division.
            If Not env.CheckFunction(258, env.Division) Then
                .AppendWhere("dt.Cr_Security", Operators.LessThanEqualTo, env.SecurityLevel)
            End If

            If env.UserLicenseType = UserLicenseType.Basic Then
                If env.IsUserInRole(LicensedRole.LoA_Controls_access_for_all_employees, "", "", 3) Then
                    .AppendWhere("dt.Pr_Use", 2)
                End If
            ElseIf env.UserLicenseType = UserLicenseType.Normal Then
                qdtor.AppendWhere("dt.Re_Use", 2)
                If env.IsUserInRole(LicensedRole.LoA_Controls_access_for_all_employees, "", "", 3) Then
                    qdtor.AppendWhere("dt.Pr_Use", 2)
                End If
                .AppendWhere(qdtor)
            ElseIf env.UserLicenseType = UserLicenseType.CandidateWithHRModule OrElse env.UserLicenseType = UserLicenseType.Candidate Then
                qdtor.AppendWhere("dt.Ac_Use", 2)
                qdtor.AppendWhere("dt.Re_Use", 2)
                If env.IsUserInRole(LicensedRole.LoA_Controls_access_for_all_employees, "", "", 3) Then
                    qdtor.AppendWhere("dt.Pr_Use", 2)
                End If
                .AppendWhere(qdtor)
            End If

            ' The sort order keeps each group's categories, and each category's subcategories,
            ' next to each other, so a change from the previous row marks a new node.
            .OrderBy = "bdg.Description, bdsc.Category, bdsc.SubCategory"
        End With

        dtGroup = CType(conn.Query(qdt, Nothing, EDLQueryOptions.None, Nothing, -1), Object(,))

        If dtGroup IsNot Nothing Then
            url = New UrlCreator(PAGE_REDIRECT_CREATE_REQUEST, env)

            For I As Integer = 0 To UBound(dtGroup)
                With url
                    ' The URL is rebuilt from scratch on each row with the group, the pass-through
                    ' values and, for Normal licenses, the current user as Person.
                    .Clear()
                    .Add("BCAction", 0)
                    .Add("Group", dtGroup(I, Groups.GID))
                    If Request("Resultcols") IsNot Nothing Then url.Add("Resultcols", Request("Resultcols"))
                    If Request("Resultformats") IsNot Nothing Then url.Add("Resultformats", Request("Resultformats"))
                    If IsModal() Then url.Add("IsModal", 1)
                    If env.UserLicenseType = UserLicenseType.Normal Then
                        url.Add("Person", env.ResourceID)
                    End If
                End With

                ' GroupID starts at -1, so the first row always opens a group node.
                If GroupID <> dtGroup(I, Groups.GID) Then
                    mainNode = New TreeViewNode(CStr(dtGroup(I, Groups.GID)), Server.HtmlEncode(CStr(dtGroup(I, Groups.GDesc))), ImageIndex.Document)
                    mainNode.HRef = url.ToString
                    mainNode.Collapsed = True
                End If

                ' A category node is created when the group or the category changes. For example,
                ' rows (1, HR, Leave, Sick) and (1, HR, Leave, Annual) give one HR node with one
                ' Leave node holding Sick and Annual.
                If GroupID <> dtGroup(I, Groups.GID) OrElse prevCategory <> dtGroup(I, Groups.SubID) Then

                    url.Add("Category", dtGroup(I, Groups.SubID))
                    GroupsNode = New TreeViewNode(CStr(dtGroup(I, Groups.SubID)), Server.HtmlEncode(CStr(dtGroup(I, Groups.SubID))), ImageIndex.Document)
                    GroupsNode.Collapsed = True
                    GroupsNode.HRef = url.ToString
                    mainNode.TreeNodes.Add(GroupsNode)

                End If

                If GroupID <> dtGroup(I, Groups.GID) OrElse prevCategory <> dtGroup(I, Groups.SubID) OrElse prevSubCategory <> dtGroup(I, Groups.SubDesc) Then
                    With url
                        .Add("Category", dtGroup(I, Groups.SubID))
                        .Add("SubCategory", dtGroup(I, Groups.SubDesc))
                        ' The leaf caption is a ready-made anchor with Category and SubCategory
                        ' added, and the URL is cleared afterwards.
                        strHREF = "<a href=" & .ToString & ">" & Server.HtmlEncode(CStr(dtGroup(I, Groups.SubDesc))) & "</a>"
                        .Clear()
                    End With
                    SubGroupsNode = New TreeViewNode(CStr(dtGroup(I, Groups.SubDesc)), strHREF, ImageIndex.Document)
                    GroupsNode.TreeNodes.Add(SubGroupsNode)
                End If

                ' The group node is attached to the tree only on its first row, and later rows
                ' keep adding children to the same node object.
                If GroupID <> dtGroup(I, Groups.GID) Then
                    treeview.TreeNodes.Add(mainNode)
                End If
                ' These previous values drive the change checks on the next row.
                GroupID = dtGroup(I, Groups.GID)
                prevCategory = dtGroup(I, Groups.SubID)
                prevSubCategory = dtGroup(I, Groups.SubDesc)

                Next
        Else
            treeview.Visible = False
            ' No data found 
            BcErr.Mode = BCErrorMessagesMode.AlertBox
            BcErr.Errors.Add(term.String(6450, "No data found."))
        End If

    End Sub
End Class
