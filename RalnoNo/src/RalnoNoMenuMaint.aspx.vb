' Lists definitions in a paged grid filtered by status and group checkboxes, and links each row to
' the definition edit page. On load the page checks edit rights, sets the default status choice on
' the first request, fills the group checkboxes, then builds the query into the shared qb field.
' The grid's query handler later runs qb, and its data handler reads each column by position
' through the Fields enum. Any exception during load shows its message and hides the new button,
' the filter and the grid.
Imports RalnoNo.General
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Controls

Public Class RalnoNoMenuMaint
    Inherits Exact.Web.UI.Page.Base

    Private Const PAGE_EDIT As String = "RalnoNoDefinition.aspx"

    ''' <summary>
    ''' Values are column positions in the select list built in BuildQuery, so ID is 0 and LastRun
    ''' is 5; reordering either side without the other breaks row rendering.
    ''' </summary>
    Private Enum Fields
        ID
        HID
        Title
        StatusTermID
        StatusDescription
        LastRun
    End Enum

    ' Deklaros kvaerendai
    Private qb As QueryBuilder

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.Administrator
        AppSecurityLevel = 10
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not Security.HasDefinitionEditRights(env) Then
            AccessDenied()
        End If
        Try
            ' Tikrina ar leidziama pasiekti kelia. 
            Security.HasWordMergeAccess(env, errmsg)
            If Not IsPostBack Then
                ' Only on the first request are statuses D, T and R preselected; postbacks keep
                ' whatever the user checked.
                Status.Value = New Object() {"D", "T", "R"}
            End If

            hdrProps.InnerHTML = String.Format("<b>{0}:</b> {1}", term.String(3823, "Version"), Consts.GetVersion())

            InitControls()
            InitGroupsCheckboxes()

            ' qb is rebuilt on every load, postbacks included, so ListDefinitionsOnQuery finds it
            ' set unless an earlier step threw.
            BuildQuery()

        Catch ex As Exception
            errmsg.Errors.Add(ex.Message)
            btnNew.Visible = False
            crFilter.Visible = False
            crDefinitions.Visible = False
        End Try
    End Sub

    Private Sub InitControls()
        Status.Layout = Orientation.Vertical
        Group.Layout = Orientation.Vertical
    End Sub

    Private Sub BuildQuery()
        qb = New QueryBuilder(conn)
        With qb
            .AppendSelect("d.ID, d.HID, d.Title, dd.TermID, dd.Description, d.LastRun")
            .From = "RalnoNoDefs d"
            ' The inner join maps the status character to its term and text; a definition whose
            ' status has no matching DDTests row is left out of the list.
            .AppendFrom(JoinType.Inner, "DDTests dd", "dd.TableName = 'RalnoNoDefs' and dd.FieldName = 'Status' and dd.DatabaseChar = d.Status")
            If Not Status.Value Is Nothing Then
                .AppendWhere("d.Status", Operators.InList, Status.Value)
            End If
            If Not Group.Value Is Nothing Then
                Dim l As New List(Of Object)
                Dim withoutGroup As Boolean = False
                ' Example: checking "-", 3 and 7 gives l = {3, 7} and withoutGroup = True.
                For Each i In DirectCast(Group.Value, IEnumerable)
                    If i <> "-" Then
                        l.Add(i)
                    Else
                        withoutGroup = True
                    End If
                Next
                Dim sub1 = New QueryBuilder(conn)
                sub1.Select = "DefID"
                sub1.From = "RalnoNoGroupDefs"
                ' "-" stands for definitions with no row in RalnoNoGroupDefs. When it is picked,
                ' a definition passes if it is in no group or in one of the other picked groups.
                If withoutGroup Then
                    Dim items = New OrBuilder(conn)
                    items.AppendWhere("d.ID", Operators.NotInList, sub1)
                    ' When "-" is the only group checked, l is empty and just the not-in test is
                    ' applied.
                    If l.Count > 0 Then
                        sub1.AppendWhere("GroupID", Operators.InList, l.ToArray)
                        items.AppendWhere("d.ID", Operators.InList, sub1)
                    End If
                    .AppendWhere(items)
                Else
                    ' Without "-", only definitions linked to at least one checked group pass.
                    sub1.AppendWhere("GroupID", Operators.InList, l.ToArray)
                    .AppendWhere("d.ID", Operators.InList, sub1)
                End If
            End If
            .OrderBy = "d.Title"
        End With
    End Sub

    Private Sub InitGroupsCheckboxes()
        Dim q As New Queries.DefinitionGroupQueries(env)
        Dim groups = q.GetGroups
        If groups IsNot Nothing Then
            cfGroup.Visible = True
            ' The "-" value is the no-group choice that BuildQuery looks for; it is added only
            ' when GetGroups returns a list.
            Group.ListItems.Add(New Exact.Web.UI.Controls.ListItem("-", "Without Definition Group", 421120))

            For Each itm In groups
                Group.ListItems.Add(New Exact.Web.UI.Controls.ListItem(itm.ID.ToString(), itm.Title, itm.TitleTermID))
            Next
        Else
            cfGroup.Visible = False
        End If
    End Sub

    Protected Sub ListDefinitionsOnQuery(sender As Object, e As EventArgs)
        ListDefinitions.Data = conn.Query(qb)
        ' The message appears only on a postback at page 1, so the first view and empty later
        ' pages show none.
        If ListDefinitions.Rows = 0 AndAlso ListDefinitions.Paging.PageNumber = 1 AndAlso IsPostBack Then
            errDefMsg.Errors.Add(term.String(6450, "No data found."))
        End If
    End Sub

    Protected Sub ListDefinitionsOnGetData(sender As Object, e As EventArgs)
        With ListDefinitions
            For rowIdx = 0 To .Rows - 1
                .RowStart(rowIdx)
                ' Both the title and the HID cell link to the edit page for the row's ID.
                .RowCellRef(CStr(.Data(rowIdx, Fields.Title)), GetEditURL(.Data(rowIdx, Fields.ID)), "", "")
                .RowCellRef(Tools.FormatHumanID(CStr(.Data(rowIdx, Fields.HID))), GetEditURL(.Data(rowIdx, Fields.ID)), "", "")
                .RowCellTerm(CInt(.Data(rowIdx, Fields.StatusTermID)), CStr(.Data(rowIdx, Fields.StatusDescription)), 0, "")
                ' A missing LastRun, Nothing or DBNull, still gets an empty cell so every row
                ' keeps the same column count.
                If .Data(rowIdx, Fields.LastRun) Is Nothing OrElse IsDBNull(.Data(rowIdx, Fields.LastRun)) Then
                    .RowCellRef("", "", "", "")
                Else
                    .RowCellDate(CDate(.Data(rowIdx, Fields.LastRun)), Exact.Common.DateTimeFormat.DateOnly, "")
                End If
                .RowEnd()
            Next
        End With
    End Sub

    Private Function GetEditURL(ID As Object) As String
        Dim uc As UrlCreator = New UrlCreator(env) With {
            .Ref = PAGE_EDIT
        }
        ' The edit URL carries BCAction 1 and the row's ID.
        uc.Add("BCAction", 1)
        uc.Add("ID", ID)
        Return uc.ToString()
    End Function

End Class
