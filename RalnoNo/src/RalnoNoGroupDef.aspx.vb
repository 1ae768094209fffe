' Lets a group administrator choose which definitions belong to a group and set their display
' order. Each load checks access, reads the group's title, applies any posted changes and then
' labels the header. Posted changes compare the checked boxes with a left-joined list of all
' definitions and this group's link rows: a new check adds a link row and a cleared check deletes
' one. The same query from BuildQuery feeds the list grid, and the Fields enum names the column
' positions that both passes rely on.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Exact.Core.Frontend
Imports System.Collections.Generic
Imports Exact.Data
Imports Exact.Repository
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports RalnoNo.General
Imports Exact.Common
Imports Exact.Documents.Common
Imports Exact.Security.Document


Partial Public Class RalnoNoGroupDef
    Inherits Exact.Web.UI.Page.Base

    Dim GroupDescription As String
    Dim GroupDescriptionID As Integer

    Private mDataHelper As DataHelper = Nothing
    ''' <summary>
    ''' Built on first use, so conn and env are already available, and every later call shares this
    ''' one instance.
    ''' </summary>
    Private ReadOnly Property DataHelper() As DataHelper
        Get
            If mDataHelper Is Nothing Then
                mDataHelper = New DataHelper(conn, env)
            End If
            Return mDataHelper
        End Get
    End Property

    ''' <summary>
    ''' Column positions in BuildQuery's result, in select order: d.ID, d.Title, g.ID,
    ''' g.DisplayOrder. RecordID and DisplayOrder are Nothing for definitions not linked to this
    ''' group.
    ''' </summary>
    Private Enum Fields
        DefID
        DefTitle
        RecordID
        DisplayOrder
    End Enum

    ''' <summary>
    ''' Handles the Init event of the Page control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Page should support "Multi Browser Support"
        MultiBrowserSupport = True

        ' Page can be used by any user
        AppUserLicenseType = Exact.Common.UserLicenseType.Anonymous

        ' Page can be viewed by user with at least a certain securitylevel.
        AppSecurityLevel = 10 ' Group administrator

        ' Disable the dirty checking.
        RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.None

        IgnoreCallStack = True
    End Sub

    ''' <summary>
    ''' Handles the Load event of the Page control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Access needs page access, a group ID value and definition edit rights, and any missing
        ' condition denies.
        If Not (Security.HasPageAccess(env) AndAlso GroupID.Value IsNot Nothing AndAlso Security.HasDefinitionEditRights(env)) Then
            AccessDenied()
        End If
        Try
            Security.HasWordMergeAccess(env, errMsg)
        Catch ex As Exception
            AccessDenied()
        End Try
        ' Title and term ID come from the RalnoNoGroups row whose ID equals the group ID.
        ' InitControls uses both.
        GroupDescription = CType(DataHelper.SingleValue("RalnoNoGroups", "ID", GroupID.Value, "Title"), String)
        GroupDescriptionID = CType(DataHelper.SingleValue("RalnoNoGroups", "ID", GroupID.Value, "TitleTermID"), Integer)

        ' Saving runs before the grid queries, so the grid shows the state after this postback's
        ' changes.
        PerformSave()
        InitControls()
        RenderDirtyCheck = DirtyCheck.None
    End Sub

    Private Sub InitControls()
        ' The header caption becomes ":" followed by the group title, with the title's term ID set
        ' next to it.
        hdr.CaptionSuffix = String.Concat(":", GroupDescription)
        hdr.CaptionSuffixID = GroupDescriptionID

        GroupIDTitle.Value = term.String(GroupDescriptionID, GroupDescription)
    End Sub

    Private Sub PerformSave()
        If IsPostBack Then
            ' With no check values posted, every link row for this group is removed, and the
            ' display order step below is skipped too.
            If cCheck.Value Is Nothing Then         'No item checked, so delete all records for this group.
                DataHelper.DeleteRecord("RalnoNoGroupDefs", "GroupID", GroupID.Value)
            Else
                Dim defs As Object = conn.Query(BuildQuery())
                If defs IsNot Nothing Then
                    ' One component instance serves every add and delete in the loop and the
                    ' display order edit after it.
                    Dim obj As New BusinessComponent(env, "RalnoNoGroupDefs")
                    For i As Integer = 0 To UBound(defs)
                        ' Checked and unlinked gets a new row. Checked and already linked is left
                        ' alone, so no duplicate appears. Unchecked and linked is deleted.
                        If DefinitionIsSelected(defs(i, Fields.DefID)) Then
                            If defs(i, Fields.RecordID) Is Nothing Then
                                With obj
                                    .AddNew("GroupID", GroupID.Value)
                                    .Prop("DefID").Value = defs(i, Fields.DefID)
                                    .Update()
                                End With
                            End If
                        Else
                            If defs(i, Fields.RecordID) IsNot Nothing Then
                                With obj
                                    .Edit(defs(i, Fields.RecordID))
                                    .Delete()
                                End With
                            End If
                        End If
                    Next i
                    ' The move runs only after the check sync and only when both hidden values
                    ' were posted. A value of 1 adds one to DisplayOrder and any other value
                    ' subtracts one, so order 2 becomes 3 or 1. Both fields are reset afterwards
                    ' so the next postback doesn't repeat the move.
                    If DisplayOrderRecordID.Value IsNot Nothing AndAlso DisplayOrderMoveUp.Value IsNot Nothing Then
                        With obj
                            .Edit(DisplayOrderRecordID.Value)
                            If DisplayOrderMoveUp.Value = 1 Then
                                .Prop("DisplayOrder").Value += 1
                            Else
                                .Prop("DisplayOrder").Value -= 1
                            End If
                            .Update()
                            DisplayOrderRecordID.Value = Nothing
                            DisplayOrderMoveUp.Value = -1
                        End With
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares each posted check value with the definition ID using late-bound equality, and
    ''' returns False when nothing was checked.
    ''' </summary>
    Private Function DefinitionIsSelected(ByVal DefID As Object) As Boolean
        If cCheck.Value Is Nothing Then
            Return False
        Else
            For Each a As Object In cCheck.Value
                If a = DefID Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    Private Function BuildQuery() As QueryBuilder
        Dim q As New QueryBuilder(conn)

        With q
            .Select = "d.ID, d.Title, g.ID, g.DisplayOrder"
            .From = "RalnoNoDefs d"
            ' The left join keeps every definition, and the group columns stay empty where a
            ' definition has no row for this group.
            .AppendFrom(JoinType.Left, "RalnoNoGroupDefs g", "d.ID = g.DefID", "g.GroupID", GroupID.Value)
            ' Unlinked definitions get 999999999, so they sort after all linked ones, then by
            ' title.
            .OrderBy = "IsNull(g.DisplayOrder, 999999999), d.Title"
        End With

        Return q
    End Function

    Protected Sub List_OnQuery(sender As Object, e As EventArgs)
        With List
            .Data = conn.Query(BuildQuery())
            ' An empty result shows the "No data found." message and hides the grid.
            If .Rows = 0 Then
                errNoDataFound.Errors.Add(term.String(6450, "No data found."))
                .Visible = False
            End If
        End With
    End Sub

    Protected Sub List_OnGetData(sender As Object, e As EventArgs)
        With List
            If Not .Data Is Nothing AndAlso Not .Rows = 0 Then
                Dim Max As Integer

                ' Linked rows come first in ascending DisplayOrder, so the last row with a
                ' RecordID holds the largest order: orders 1, 2, 3 give Max 3.
                For i As Integer = 0 To UBound(.Data)
                    If .Data(i, Fields.RecordID) IsNot Nothing Then
                        Max = CType(.Data(i, Fields.DisplayOrder), Integer)
                    End If
                Next i
                For i As Integer = 0 To UBound(.Data)
                    .RowStart(i)
                    ' Each row writes, in order, the check cell, the order number, the up cell,
                    ' the down cell and the title. Unlinked rows get blank arrow cells.
                    If .Data(i, Fields.RecordID) Is Nothing Then
                        cCheck.RowCellCheck(False, .Data(i, Fields.DefID))
                    Else
                        cCheck.RowCellCheck(True, .Data(i, Fields.DefID))
                    End If
                    .RowCellNumber(.Data(i, Fields.DisplayOrder))
                    If .Data(i, Fields.RecordID) Is Nothing Then
                        .RowCellSpace(1)
                    ElseIf (.Data(i, Fields.DisplayOrder) > 1) Then
                        .RowCellImageRef("ArrowUpGreen.svg", "#", "", "",
                                        String.Format("onclick=""ChangeSortOrder('{0}', {1});""", .Data(i, Fields.RecordID), 0))
                    Else
                        .RowCellSpace(1)
                    End If
                    If .Data(i, Fields.RecordID) Is Nothing Then
                        .RowCellSpace(1)
                    ' The down arrow appears only below Max and passes 1, so the row holding the
                    ' highest order gets a blank cell.
                    ElseIf .Data(i, Fields.DisplayOrder) < Max Then
                        .RowCellImageRef("ArrowDownRed.svg", "#", "", "",
                                        String.Format("onclick=""ChangeSortOrder('{0}', {1});""", .Data(i, Fields.RecordID), 1))
                    Else
                        .RowCellSpace(1)
                    End If
                    .RowCell(CType(.Data(i, Fields.DefTitle), String))
                    .RowEnd()
                Next
            End If
        End With
    End Sub

End Class
