' Code-behind for a card page that edits a list definition. It decides whether the page is
' read-only from access rights and the parent definition's status. It clears placeholder text from
' the four SQL query fields and remaps the data source action before applying it, then sets the
' caption, buttons and field states. Two grids show the list's columns and selections; each is
' filled by a query handler keyed on the record's ID and rendered by a matching GetData handler.
' When a save or insert completes without errors, DoClose is set to 1.
Imports Exact.Data
Imports Exact.Web
Imports Exact.Common
Imports Exact.Web.UI.Controls
Imports RalnoNo.General
Imports Exact.Core

Public Class RalnoNoDefinitionList
    Inherits Exact.Web.UI.Page.Base

    ''' <summary>
    ''' Placeholder texts shown in the empty SQL query fields. Page_Load compares field values
    ''' against these, ignoring case, so a field still holding its placeholder is stored as empty.
    ''' </summary>
    Const WATERMARK_SELECT As String = "SELECT column1, column2"
    Const WATERMARK_FROM As String = "FROM table"
    Const WATERMARK_WHERE As String = "WHERE column3 = 15"
    Const WATERMARK_ORDERBY As String = "ORDER BY column4"

    Private customization As CardCustomization

    Private CanEdit As Boolean = False

    Private mDataHelper As RalnoNo.General.DataHelper = Nothing

    ''' <summary>
    ''' Created on first use from conn and env, then reused for the rest of the request.
    ''' </summary>
    Private ReadOnly Property DataHelper() As RalnoNo.General.DataHelper
        Get
            If mDataHelper Is Nothing Then
                mDataHelper = New RalnoNo.General.DataHelper(conn, env)
            End If

            Return mDataHelper
        End Get
    End Property

    ''' <summary>
    ''' Makes the page read-only when the definition referenced by DefID has Status R or A in
    ''' RalnoNoDefs. With no DefID nothing changes, and this method only ever sets ReadOnly, never
    ''' clears it.
    ''' </summary>
    Private Sub SetReadOnly()
        If bc.Prop("DefID").Value IsNot Nothing Then
            Dim lStatus As Object = 
                DataHelper.SingleValue("RalnoNoDefs", "ID", bc.Prop("DefID").Value, "Status")
            If lStatus = "R" OrElse lStatus = "A" Then
                [ReadOnly] = True
            End If
        End If
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True

        'Page security config
        AppUserLicenseType = Exact.Common.UserLicenseType.EasyMenuClient
        AppSecurityLevel = 10
        IgnoreCallStack = True
        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.Disabled
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If RalnoNo.General.Security.HasPageAccess(env) = False Then AccessDenied()

        ' Without edit rights the page is read-only from the start, which also skips the action
        ' remapping and the DoClose check further down.
        CanEdit = RalnoNo.General.Security.HasDefinitionEditRights(env)
        If CanEdit = False Then
            [ReadOnly] = True
        End If

        'Is Word is enabled and installed
        Try
            ' A thrown error is shown through errMsg and clears CanEdit, which skips the
            ' placeholder clearing below; ReadOnly itself is left as it was.
            RalnoNo.General.Security.HasWordMergeAccess(env, errMsg)
        Catch ex As Exception
            errMsg.Errors.Add(ex.Message)
            CanEdit = False
        End Try

        ' Card customizations
        customization = New CardCustomization(conn, env, Card, Nothing, CardCustomization.Application.Definition, _
                                               bc.StartAction, True, _
                                               Me, bc, _
                                               CardCustomization.ADVANCEDPROPERTYCOLUMN_ALL_CARD)

        'Show watermark text in UI for empty fields in New/Edit mode instead of actual value in the DB
        If CanEdit Then
            ' For these actions the control and the property are both cleared, so the placeholder
            ' is neither shown as a value nor saved.
            If (bc.Action = BCDataSourceAction.Browse OrElse bc.Action = BCDataSourceAction.Copy OrElse _
                bc.Action = BCDataSourceAction.WizardComplete OrElse bc.Action = BCDataSourceAction.Save) Then

                ' String.Compare with ignoreCase True returns 0 only for a case-insensitive exact
                ' match, so "select column1, column2" is cleared. An empty field (Nothing)
                ' compares as lower, never matches, and is left alone.
                If String.Compare(CType(SQLQuerySelect.Value, String), WATERMARK_SELECT, True) = 0 Then
                    SQLQuerySelect.Value = Nothing
                    bc.Prop("SQLQuerySelect").Value = Nothing
                End If

                If String.Compare(CType(SQLQueryFrom.Value, String), WATERMARK_FROM, True) = 0 Then
                    SQLQueryFrom.Value = Nothing
                    bc.Prop("SQLQueryFrom").Value = Nothing
                End If

                If String.Compare(CType(SQLQueryWhere.Value, String), WATERMARK_WHERE, True) = 0 Then
                    SQLQueryWhere.Value = Nothing
                    bc.Prop("SQLQueryWhere").Value = Nothing
                End If

                If String.Compare(CType(SQLQueryOrderBy.Value, String), WATERMARK_ORDERBY, True) = 0 Then
                    SQLQueryOrderBy.Value = Nothing
                    bc.Prop("SQLQueryOrderBy").Value = Nothing
                End If
            End If
        End If

        'The customization library can set the BC action to Update automatically, but we need to know when Insert actually happened
        If Not [ReadOnly] Then
            ' Both mappings run before Apply. For example, a SaveNew post becomes WizardInsert, so
            ' the close check after Apply still sees it as a completed insert.
            If bc.Action = BCDataSourceAction.Copy OrElse bc.Action = BCDataSourceAction.Save Then bc.Action = BCDataSourceAction.WizardComplete
            If bc.Action = BCDataSourceAction.SaveNew Then bc.Action = BCDataSourceAction.WizardInsert
        End If

        ' Apply runs after the placeholder clearing and the remapping, so it works on the cleared
        ' values and the remapped action.
        bc.Apply()

        ' Runs after Apply. A definition with status R or A turns the page read-only here, which
        ' keeps DoClose unset below and locks the fields in InitControls.
        SetReadOnly()

        InitControls()

        If Not [ReadOnly] Then
            If bc.Action = BCDataSourceAction.WizardComplete OrElse bc.Action = BCDataSourceAction.WizardInsert Then
                ' Only an error-free completion sets DoClose to 1; when errors occur the page
                ' stays open.
                If bc.Errors.Count = 0 Then
                    DoClose.Value = 1
                End If
            End If
        End If

        'Never show 'Page data modified' message.
        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.Disabled
    End Sub

    ''' <summary>
    ''' Caption and visibility follow the action left by Page_Load. Any action other than Update,
    ''' Browse or WizardComplete, such as WizardInsert (remapped from SaveNew) or Insert, takes the
    ''' new-record branch, which hides crTab and the delete button.
    ''' </summary>
    Private Sub InitControls()
        'Set Header caption and other controls visibility
        Select Case bc.Action
            Case BCDataSourceAction.Update, BCDataSourceAction.Browse, BCDataSourceAction.WizardComplete
                hdr.Caption = term.ConstructTerm(421073, "Definition: List", 0, CStr(bc.Prop("Name").Value)) 'Definition: List
            Case Else   'New
                hdr.Caption = term.ConstructTerm(421073, "Definition: List", 1355, ":New") 'Definition: List
                crTab.Visible = False
                btnDelete.Visible = False
        End Select

        'Set controls Visible/Enabled according to access rights
        If [ReadOnly] Then
            btnSelectionAdd.Visible = False

            ' Locks every CardField in both the general and the query sections.
            For Each field In csGeneral.Controls.OfType(Of CardField)()
                field.ReadOnly = True
            Next
            For Each field In csQuery.Controls.OfType(Of CardField)()
                field.ReadOnly = True
            Next
        End If

        'Set NavigateURLs
        If Not [ReadOnly] Then
            ' The add-selection link passes this record's ID as ListID, so it is only built when
            ' the action is not Insert.
            If bc.Action <> BCDataSourceAction.Insert Then
                btnSelectionAdd.navigateURL = GetURLDefinitionListSelectionAddNew(bc.Prop("ID").Value)
            End If
        End If

        ' Hide the Save button if the screen is in ReadOnly mode
        If [ReadOnly] Then
            btnSave.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Loads the list's columns for the ListColumns grid. The two left joins to DDTests fetch a
    ''' term ID and description for FormattingOptions and BinaryType; IsNull turns a missing match
    ''' into 0 and an empty string. Parameter 1 is bound to the record's ID.
    ''' </summary>
    Protected Sub ListColumnsOnQuery(ByVal sender As Object, ByVal e As EventArgs)
        Dim qb As New QueryBuilder(conn)
        qb.AppendSelect("c.ID, c.ColumnName, c.Alias, c.DataType, IsNull(dd.TermId, 0), IsNull(dd.Description, ''), " & _
                        "IsNull(ddType.TermId, 0), IsNull(ddType.Description, '')")
        qb.From = "RalnoNoDefListColumns c"
        qb.AppendFrom(JoinType.LeftJoin, "DDTests dd", "dd.Tablename = 'RalnoNoDefListColumns' and dd.FieldName = 'FormattingOptions' and dd.DatabaseChar = c.FormattingOptions")
        qb.AppendFrom(JoinType.LeftJoin, "DDTests ddType", "ddType.Tablename = 'RalnoNoDefColumns' and ddType.FieldName = 'BinaryType' and ddType.DatabaseChar = c.BinaryType")
        qb.AppendWhereParameter("c.ListID", 1)
        qb.OrderBy = "c.Alias"
        ListColumns.Data = conn.Query(qb, bc.Prop("ID").Value)
    End Sub

    ''' <summary>
    ''' Column indexes follow the select: 0 ID, 1 ColumnName, 2 Alias, 3 DataType, 4 and 5 the
    ''' formatting term, 6 and 7 the type term. Alias is rendered before ColumnName, and when the
    ''' page is editable both link to the column edit page by ID.
    ''' </summary>
    Protected Sub ListColumnsOnGetData(ByVal sender As Object, ByVal e As EventArgs)
        With ListColumns
            For i As Integer = 0 To .Rows - 1
                .RowStart(i)
                If [ReadOnly] Then
                    .RowCell(CStr(.Data(i, 2)))
                    .RowCell(CStr(.Data(i, 1)))
                Else
                    .RowCellRef(CStr(.Data(i, 2)), GetURLDefinitionListColumnEdit(.Data(i, 0)))
                    .RowCellRef(CStr(.Data(i, 1)), GetURLDefinitionListColumnEdit(.Data(i, 0)))
                End If
                .RowCell(CStr(.Data(i, 3)))
                .RowCellTerm(CInt(.Data(i, 4)), CStr(.Data(i, 5)))
                .RowCellTerm(CInt(.Data(i, 6)), CStr(.Data(i, 7)))
                .RowEnd()
            Next
        End With
    End Sub

    ''' <summary>
    ''' Inner joins drop any selection row whose definition column or list column has no match. Rows
    ''' sort by definition column alias, then by list column alias.
    ''' </summary>
    Protected Sub ListSelectionOnQuery(ByVal sender As Object, ByVal e As EventArgs)
        Dim qb As New QueryBuilder(conn)
        qb.AppendSelect("ls.ID, dc.Alias, lc.Alias")
        qb.From = "RalnoNoDefListSelection ls"
        qb.AppendFrom(JoinType.InnerJoin, "RalnoNoDefColumns dc", "dc.ID = ls.DefColumnID")
        qb.AppendFrom(JoinType.InnerJoin, "RalnoNoDefListColumns lc", _
                     "lc.ID = ls.ListColumnID")
        qb.AppendWhereParameter("ls.ListID", 1)
        qb.OrderBy = "dc.Alias, lc.Alias"
        ListSelection.Data = conn.Query(qb, bc.Prop("ID").Value)

        If [ReadOnly] Then
            ListSelection.ShowButton = False
        End If
    End Sub

    ''' <summary>
    ''' Index 0 is the selection ID used for the edit link; 1 and 2 are the definition column alias
    ''' and the list column alias.
    ''' </summary>
    Protected Sub ListSelectionOnGetData(ByVal sender As Object, ByVal e As EventArgs)
        With ListSelection
            For i As Integer = 0 To .Rows - 1
                .RowStart(i)
                If [ReadOnly] Then
                    .RowCell(CStr(.Data(i, 1)))
                    .RowCell(CStr(.Data(i, 2)))
                Else
                    .RowCellRef(CStr(.Data(i, 1)), GetURLDefinitionListSelectionEdit(.Data(i, 0)))
                    .RowCellRef(CStr(.Data(i, 2)), GetURLDefinitionListSelectionEdit(.Data(i, 0)))
                End If
                .RowEnd()
            Next
        End With
    End Sub

    ''' <summary>
    ''' Each URL helper builds a URL through env with the target page, an action and a key. The edit
    ''' helpers pass Update with a row ID, and the add helper passes Insert with ListID.
    ''' </summary>
    Private Function GetURLDefinitionListColumnEdit(ByVal ID As Object) As String
        Dim u As New UrlCreator(env)
        u.Ref = "RalnoNoDefinitionListColumn.aspx"
        u.Add("BCAction", BCDataSourceAction.Update)
        u.Add("ID", ID)
        Return u.ToString()
    End Function

    Private Function GetURLDefinitionListSelectionAddNew(ByVal ListID As Object) As String
        Dim u As New UrlCreator(env)
        u.Ref = "RalnoNoDefinitionListSelection.aspx"
        u.Add("BCAction", BCDataSourceAction.Insert)
        u.Add("ListID", ListID)
        Return u.ToString()
    End Function

    Private Function GetURLDefinitionListSelectionEdit(ByVal ID As Object) As String
        Dim u As New UrlCreator(env)
        u.Ref = "RalnoNoDefinitionListSelection.aspx"
        u.Add("BCAction", BCDataSourceAction.Update)
        u.Add("ID", ID)
        Return u.ToString()
    End Function

End Class
