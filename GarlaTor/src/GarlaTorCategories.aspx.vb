' Admin-only list page that shows every category returned by the categories query, each row
' linking to the maintenance page. Page_Load rejects non-admins before anything else runs.
' List_OnQuery loads and sorts the data into mData, and List_OnGetData then writes one row per
' entry from that same field, so the query event must fire first. If nothing comes back, the list
' is hidden and a no-data message is shown instead.
Option Compare Text
Option Strict On
Option Explicit On
Imports Exact
Imports Exact.Web.UI
Imports GarlaTor.General

Public Class GarlaTorCategories
    Inherits Page.Base

#Region "Properties"
    Private Const PAGE_MAINT As String = "GarlaTorCategory.aspx"
    ''' <summary>
    ''' Filled by GetData during List_OnQuery and read by List_OnGetData. It stays Nothing until the
    ''' query has run.
    ''' </summary>
    Private mData As List(Of Models.Category) = Nothing
#End Region

#Region "Page Events"

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True
        MyBase.AppSecurityLevel = 10
        MyBase.AppUserLicenseType = Common.UserLicenseType.Basic
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Non-admins get the access-denied response, and InitUI is skipped for them.
        If Not env.IsAdmin Then MyBase.AccessDenied() : Exit Sub
        InitUI()
    End Sub

#End Region

#Region "Init UI"

    Private Sub InitUI()
        Me.btnNew.navigateURL = CreateURL(PAGE_MAINT, Exact.Web.UI.Controls.BCDataSourceAction.New, Nothing)
    End Sub

    Protected Sub List_OnQuery(ByVal sender As Object, ByVal e As EventArgs)
        With lst
            GetData()

            If mData Is Nothing OrElse mData.Count = 0 Then
                errNoDataFound.Errors.Add(term.String(6450, "No data found."))
                .Visible = False
            End If
        End With
    End Sub

    ''' <summary>
    ''' A BCAction below zero (the default -1) or a missing ID leaves that parameter out. For
    ''' example, (PAGE_MAINT, SetActive, id) gives the page reference plus BCAction and ID
    ''' parameters, while (PAGE_MAINT, New, Nothing) adds only BCAction.
    ''' </summary>
    Private Function CreateURL(ByVal url As String, Optional ByVal BCAction As Int32 = -1, Optional ByVal ID As Guid? = Nothing) As String
        Dim urlCreator As Core.UrlCreator = New Core.UrlCreator(env)
        urlCreator.Ref = url

        If BCAction >= 0 Then urlCreator.Add("BCAction", BCAction)
        If ID.HasValue Then urlCreator.Add("ID", ID)

        Return urlCreator.ToString
    End Function

    Protected Sub List_OnGetData(ByVal sender As Object, ByVal e As EventArgs)
        ' lp is the zero-based row index passed to RowStart, and it rises by one for each
        ' category.
        Dim lp = 0

        With lst
            For Each x In mData
                .RowStart(lp)
                Dim url As String = CreateURL(PAGE_MAINT, Exact.Web.UI.Controls.BCDataSourceAction.SetActive, x.ID)
                .RowCellRef(x.Description, url, String.Empty, String.Empty)
                .RowEnd()
                lp += 1
            Next
        End With
    End Sub

    Private Sub GetData()
        Dim query As New General.Queries.CategoriesQueries(env)
        mData = query.GetAllCategories
        '
        ' Sorting
        '
        If mData Is Nothing Then Exit Sub
        If mData.Count = 0 Then Exit Sub
        ' Option Compare Text makes this match case-insensitive. Any other sort column keeps the
        ' order returned by the query.
        If lst.SortColumn = "colDescription" Then
            If lst.SortDescending Then
                mData = mData.OrderByDescending(Function(x) x.Description).ToList()
            Else
                mData = mData.OrderBy(Function(x) x.Description).ToList()
            End If
        End If
    End Sub

#End Region

End Class
