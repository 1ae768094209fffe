' Shows the rows of the RalnoNoGroups table as a list, ordered by DisplayOrder, with a check box
' per row and links to the edit page. Page_Load checks page access and edit rights, and on any
' error hides the list and the edit buttons. List_OnQuery must run before List_OnGetData. It loads
' one row more than the page size into List.Data, and List_OnGetData reads that data back as a
' two-dimensional array and renders it row by row.
Imports RalnoNo.General
Imports Exact.Core
Imports Exact.Common
Imports Exact.Web.UI.Controls
Imports Exact.Data

Public Class RalnoNoGroups
    Inherits Exact.Web.UI.Page.Base

#Region " Controls "

    Protected WithEvents hdr As Global.Exact.Web.UI.Controls.Header
    Protected WithEvents hbFavorite As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents hbExcel As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents hbPrint As Global.Exact.Web.UI.Controls.HeaderButton
    Protected WithEvents btnBar As Global.Exact.Web.UI.Controls.ButtonBar
    Protected WithEvents btnRefresh As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents btnNew As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents btnClose As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents btnDelete As Global.Exact.Web.UI.Controls.Button
    Protected WithEvents errMsg As Global.Exact.Web.UI.Controls.BCErrorMessages
    Protected WithEvents bc As Global.Exact.Web.UI.Controls.BCDataList
    Protected WithEvents List As Global.Exact.Web.UI.Controls.ListView
    Protected WithEvents cCheck As Global.Exact.Web.UI.Controls.ListViewCheckBoxColumn
    Protected WithEvents errNoDataFound As Global.Exact.Web.UI.Controls.BCErrorMessages

#End Region

#Region " Page Properties "
    ''' <summary>
    ''' The values are column positions in List.Data, so they must stay in the same order as the
    ''' columns in BuildQuery's select list: ID=0, HID=1, Title=2, TitleTermID=3, DisplayOrder=4.
    ''' </summary>
    Private Enum Fields
        ID
        HID
        Title
        TitleTermID
        DisplayOrder
    End Enum

    Private Const PAGE_EDIT As String = "RalnoNoGroup.aspx"

    ''' <summary>
    ''' Set in Page_Load and read by InitUI to show or hide btnNew and btnDelete.
    ''' </summary>
    Private IsEditable As Boolean

#End Region

#Region " Page Init "

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppUserLicenseType = Exact.Common.UserLicenseType.CRM
        AppSecurityLevel = 10
    End Sub

#End Region

#Region " Page Load "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Access Right User;
        If Not Security.HasPageAccess(env) Then AccessDenied()
        IsEditable = Consts.UserHasEditRights(env)
        ' An exception from either call shows its message, hides the list and the refresh button,
        ' and clears IsEditable, so InitUI then also hides the New and Delete buttons.
        Try
            Security.HasWordMergeAccess(env, errMsg)
            bc.Apply(cCheck)
        Catch ex As Exception
            errMsg.Errors.Add(ex.Message)
            IsEditable = False
            List.Visible = False
            btnRefresh.Visible = False
        End Try

        ' Called after the Try block so that it sees the final value of IsEditable.
        InitUI()

    End Sub

    Private Sub InitUI()

        btnNew.Visible = IsEditable
        btnDelete.Visible = IsEditable

        hdr.Caption = "Definition Groups"
        hdr.CaptionID = 421048

        List.ShowPageSize = False
        List.PageSize = 99999 'oversized pagesize is used because the paging is handled in the query itself

    End Sub

    Private Function BuildQuery() As QueryBuilder
        Dim query As New QueryBuilder(conn)
        ' One row beyond the page size is fetched, so List_OnGetData can tell when more rows
        ' exist; that extra row is never rendered.
        query.Top = List.PageSize + 1
        query.AppendSelect("ID, HID, Title, TitleTermID, DisplayOrder")
        query.AppendFrom("RalnoNoGroups")
        query.OrderBy = "DisplayOrder"
        Return query
    End Function

    Protected Sub List_OnQuery(ByVal sender As Object, ByVal e As System.EventArgs)
        With List
            .Data = conn.Query(BuildQuery())
            ' The no-data message is only shown on the first page; an empty later page keeps the
            ' list visible.
            If .Rows = 0 And .Paging.PageNumber = 1 Then
                errNoDataFound.Mode = BCErrorMessages.BCErrorMessagesMode.Info
                errNoDataFound.Errors.Add(term.String(6450, "No data found."))
                .Visible = False
            End If
        End With
    End Sub

    Protected Sub List_OnGetData(ByVal sender As Object, ByVal e As System.EventArgs)

        ' This is the last row index to render. If the query returned PageSize+1 rows, for example
        ' 100000 with PageSize 99999, the index is 99998, so the extra row is skipped. With zero
        ' rows it is -1, and the loop does not run.
        Dim rowCount As Integer = CType(IIf(List.Rows > List.PageSize, List.Rows - 2, List.Rows - 1), Integer)

        With List
            For i As Integer = 0 To rowCount
                .RowStart(i)
                Dim ID As String = CStr(CType(.Data, Object(,))(i, CInt(Fields.ID)))
                cCheck.RowCellCheck(CType(.Data, Object(,))(i, CInt(Fields.ID)))
                .RowCellNumber(CType(.Data, Object(,))(i, CInt(Fields.DisplayOrder)), 0, "")
                ' The title goes through the same term lookup used for the no-data message, keyed
                ' by TitleTermID with the stored Title as the text argument. Both the title cell
                ' and the HID cell link to the same edit URL.
                .RowCellRef(term.String(CInt(CType(.Data, Object(,))(i, CInt(Fields.TitleTermID))), CStr(CType(.Data, Object(,))(i, CInt(Fields.Title)))), CreateEditGroupHyperLink(ID), "", "")
                .RowCellRef(Exact.Core.Tools.FormatHumanID(CStr(CType(List.Data, Object(,))(i, CInt(Fields.HID)))), CreateEditGroupHyperLink(ID), "", "")
                .RowEnd()
            Next
        End With

    End Sub

    ''' <summary>
    ''' Builds the edit page URL for one group, carrying BCAction Edit and the row's ID as query
    ''' values.
    ''' </summary>
    Private Function CreateEditGroupHyperLink(ByVal ID As String) As String
        Dim url As New UrlCreator(env)
        url.Ref = PAGE_EDIT
        url.Add("BCAction", BCAction.Edit)
        url.Add("ID", ID)
        Return url.ToString()
    End Function

#End Region

End Class
