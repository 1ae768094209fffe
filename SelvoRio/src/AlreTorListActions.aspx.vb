' Shows an admin list of the actions that belong to one list record, identified by EasyListID, and
' lets editors switch each action on or off and move it up or down in the sort order. During Load,
' Page_Load checks the ID and sets edit rights, then runs InitUI, DoChangeState and DoMove in that
' order, so a posted toggle or move is saved in the same request. List_OnQuery loads rows through
' GetData. List_OnGetData renders each row by Fields index and writes onClick calls that carry the
' row ID to ChangeActiveState and MoveUpDown.
Imports Exact.Web.UI.Controls
Imports Exact.Common
Imports Exact.Repository
Imports Exact.Data
Imports System.Collections.Generic
Imports GarlaTor.General
Imports SelvoRio.General


Public Class AlreTorListActions
Inherits Page.Base

#Region "Declarations"
    ''' <summary>
    ''' Target page for the New link and for each row's modify link, both built by CreateURL.
    ''' </summary>
    Private Const PAGE_MAINT As String = "AlreTorListAction.aspx"

    ''' <summary>
    ''' Set from env.IsAdmin on each load; it gates the New button, the Enabled toggle, moving, and
    ''' the clickable cells.
    ''' </summary>
    Private IsEditable As Boolean
#End Region

#Region "Events"
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True
        MyBase.AppSecurityLevel = 10
        MyBase.AppUserLicenseType = Common.UserLicenseType.EasyListenAdmin
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Without a list ID no query can be scoped, so access is denied and the rest of the load
        ' is skipped.
        If EasyListID.Value Is Nothing Then
            MyBase.AccessDenied()
            Return
        End If

        'Check Administrator role
        IsEditable = env.IsAdmin

        InitUI()
        DoChangeState()
        DoMove()

    End Sub

    Private Sub InitUI()
        'Create the caption
        Dim lsTitle As Object = conn.QueryUnsecure("select Description, HID from Absences where ID = @P1", EasyListID.Value, EDLQueryOptions.OneRecord)
        ' Column 0 is Description and column 1 is HID, shown as a human ID; if no record is found
        ' the caption keeps no suffix.
        If lsTitle IsNot Nothing Then
            hdr.CaptionSuffix = String.Format("- Bulkacties: {0} {1}", Core.Tools.FormatHumanID(CStr(lsTitle(1))), lsTitle(0))
            hdr.CaptionSuffixID = 0
        End If

        'Menu
        btnNew.Visible = IsEditable
        If btnNew.Visible Then
            btnNew.navigateURL = CreateURL(PAGE_MAINT, 0)
        End If

        ShowLicenseErrors(env, errMsg)
        ShowEasyVerifyLicenseInfo(env, errEasyVerify)
    End Sub

    ''' <summary>
    ''' EasyListID is always added. BCAction is added only when it is zero or more, so the default
    ''' -1 leaves it out, and ID is added only when not empty. For example, CreateURL(PAGE_MAINT, 0)
    ''' gives a link with EasyListID and BCAction=0.
    ''' </summary>
    Private Function CreateURL(ByVal url As String, Optional ByVal BCAction As Integer = -1, Optional ByVal ID As String = "") As String
        Dim lobjURL As Core.UrlCreator
        lobjURL = New Core.UrlCreator(env)
        lobjURL.Ref = url
        lobjURL.Add("EasyListID", EasyListID.Value)
        If BCAction > -1 Then
            lobjURL.Add("BCAction", BCAction)
        End If
        If ID.Length > 0 Then
            lobjURL.Add("ID", ID)
        End If
        If IsModal OrElse IsInModal Then
            Dim r As New Random()
            ' Inside a modal, IsModal=1 and a random v from 1 to 999998 are added as well.
            lobjURL.Add("IsModal", 1)
            lobjURL.Add("v", r.Next(1, 999999))
        End If
        Return lobjURL.ToString
    End Function

    Private Sub DoChangeState()
        'Check if data not yet saved and changestate needed
        If IsEditable AndAlso ChangeState.Value IsNot Nothing Then
            Try
                Dim bc As New BusinessComponent(env, "AlreTorListActions")
                ' Waits for the lock without a time limit, then flips Enabled and saves. Any
                ' exception is shown in errMsg rather than stopping the page.
                bc.Edit(ChangeState.Value, ERLockMode.Wait_Indefinite)
                bc.Prop("Enabled").Value = Not bc.Prop("Enabled").Value
                bc.Update(False)
                bc = Nothing
            Catch ex As Exception
                errMsg.Errors.Add(ex.Message)
            End Try
        End If
        ' Cleared in every case, also when not editable or after an error, so the same toggle is
        ' not applied again on a later load.
        ChangeState.Value = Nothing
    End Sub

    Private Sub DoMove()
        'Verplaatst de sorteervolgorde van de acties
        If IsEditable AndAlso MoveID.Value IsNot Nothing Then
            If MoveDirection.Value = "U" OrElse MoveDirection.Value = "D" Then
                Dim ids As New List(Of String)
                ' Reads the IDs in the same order as GetData (SortOrder, then Caption), so a
                ' position in ids matches the row shown on screen.
                Dim data As Object = conn.QueryUnsecure("select ID from AlreTorListActions where EasyListID = @P1 order by SortOrder, Caption", EasyListID.Value, EDLQueryOptions.Default)
                If data IsNot Nothing Then
                    For i As Integer = 0 To UBound(data)
                        ids.Add(data(i, 0).ToString)
                    Next
                End If

                'First perform move action, then build the new sort order for the rows
                Dim curIndex As Integer = ids.FindIndex(Function(x As String) String.Equals(x, MoveID.Value.ToString, StringComparison.OrdinalIgnoreCase))
                ' FindIndex compares without regard to case and gives -1 when the ID is missing.
                ' For ids [A,B,C], moving B up gives curIndex 1 and newIndex 0, so the swap gives
                ' [B,A,C]. Moving A up gives newIndex -1, and nothing is written.
                Dim newIndex As Integer = If(MoveDirection.Value = "U", curIndex - 1, curIndex + 1)
                If curIndex >= 0 AndAlso newIndex >= 0 AndAlso newIndex < ids.Count Then
                    Dim s As String = ids(curIndex)
                    ids(curIndex) = ids(newIndex)
                    ids(newIndex) = s

                    'First perform move action, then build the new sort order for the rows
                    For i As Integer = 0 To ids.Count - 1
                        ' Every row's SortOrder is rewritten to its index (0, 1, 2, ...), which
                        ' also removes duplicate or gapped values.
                        conn.ExecUnsecure("update AlreTorListActions set SortOrder = @P2 where ID = @P1", New Object() {ids(i), i})
                    Next
                End If
            End If
        End If
        ' Both move fields are cleared whether or not a move happened, so it is not repeated on a
        ' later load.
        MoveDirection.Value = ""
        MoveID.Value = Nothing
    End Sub

    Protected Sub List_OnQuery(ByVal sender As Object, ByVal e As EventArgs)
        Dim lst As ListView
        lst = List
        lst.Data = GetData()
        ' With no rows, a message is shown and the list is hidden.
        If lst.Rows = 0 Then
            errNoDataFound.Errors.Add(term.String(6450, "No data found."))
            lst.Visible = False
        End If
    End Sub

    Protected Sub List_OnGetData(ByVal sender As Object, ByVal e As EventArgs)
        Dim lst As ListView = List
        For row As Integer = 0 To List.Rows - 1
            lst.RowStart(row)
            ' Caption and suffix are looked up by term ID, with the stored text as fallback. The
            ' suffix is added only when it is not blank.
            Dim lsCaption As String = term.String(CInt(lst.Data(row, Fields.CaptionID)), CStr(lst.Data(row, Fields.Caption)))
            If Not String.IsNullOrWhiteSpace(lst.Data(row, Fields.CaptionSuffix)) Then
                lsCaption = lsCaption & term.String(CInt(lst.Data(row, Fields.CaptionSuffixID)), CStr(lst.Data(row, Fields.CaptionSuffix)))
            End If
            lst.RowCellRef(lsCaption, CreateURL(PAGE_MAINT, Common.BCAction.Modify, lst.Data(row, Fields.ID)), "", "")
            lst.RowCell(lst.Data(row, Fields.StoredProcedure), "", True)
            ' A blank Tables value still takes one cell, so the columns stay aligned.
            If String.IsNullOrWhiteSpace(lst.Data(row, Fields.Tables)) Then
                lst.RowCellSpace(1, "")
            Else
                lst.RowCell(lst.Data(row, Fields.Tables), "", True)
            End If

            lst.RowCellNumber(lst.Data(row, Fields.ParamCount), 0, "")
            If IsEditable Then
                lst.RowCellCheck(CBool(lst.Data(row, Fields.Enabled)), , "align=""center"" style=""cursor: pointer;"" onClick=""ChangeActiveState('" & lst.Data(row, Fields.ID) & "');""")
            Else
                lst.RowCellCheck(CBool(lst.Data(row, Fields.Enabled)), , "align=""center""")
            End If

            ' The first row gets no up arrow and the last row gets no down arrow; an empty cell
            ' takes their place.
            If IsEditable AndAlso row > 0 Then
                lst.RowCellImageRef("sort_asc_active_.svg", "#", "", $"title=""{term.ConstructTerm(10535, "Move", 31309, ":Up")}"" onClick=""MoveUpDown('U', '{lst.Data(row, Fields.ID)}');""")
            Else
                lst.RowCellSpace(1, "")
            End If
            If IsEditable AndAlso row < List.Rows - 1 Then
                lst.RowCellImageRef("sort_desc_active_.svg", "#", "", $"title=""{term.ConstructTerm(10535, "Move", 31310, ":Down")}"" onClick=""MoveUpDown('D', '{lst.Data(row, Fields.ID)}');""")
            Else
                lst.RowCellSpace(1, "")
            End If
            lst.RowEnd()
        Next
    End Sub
#End Region

#Region "Methods"
    Private Function GetData()
        Dim qry As New QueryBuilder(conn)
        qry.AppendSelect("a.ID, a.Caption, a.CaptionID, a.CaptionSuffix, a.CaptionSuffixID, a.StoredProcedure")
        ' Joins up to five ExecuteTable columns and skips the null ones. For example, Table1 'X',
        ' Table2 null and Table3 'Y' give 'X, Y'.
        qry.AppendSelect("isnull(a.ExecuteTable1, '') + case when a.ExecuteTable2 is null then '' else ', ' + a.ExecuteTable2 end + case when a.ExecuteTable3 is null then '' else ', ' + a.ExecuteTable3 end + case when a.ExecuteTable4 is null then '' else ', ' + a.ExecuteTable4 end + case when a.ExecuteTable5 is null then '' else ', ' + a.ExecuteTable5 end as Tables")
        ' Counts the parameter rows that belong to each action.
        qry.AppendSelect("(select count(*) from AlreTorListActionParams p where p.ActionID = a.ID) as ParamCount")
        qry.AppendSelect("a.Enabled")
        qry.From = "AlreTorListActions a"
        ' Parameter 1 is bound to EasyListID.Value in the conn.Query call below.
        qry.AppendWhereParameter("a.EasyListID", 1)
        qry.OrderBy = "a.SortOrder, a.Caption"
        Return conn.Query(qry, EasyListID.Value, EDLQueryOptions.Default)
    End Function
#End Region

#Region "Enums"
    ''' <summary>
    ''' Column positions in GetData's select list; the order here must match it, because
    ''' List_OnGetData reads row data by these indexes.
    ''' </summary>
    Private Enum Fields
        ID
        Caption
        CaptionID
        CaptionSuffix
        CaptionSuffixID
        StoredProcedure
        Tables
        ParamCount
        Enabled
    End Enum
#End Region

End Class
