' Lists database table names on an admin-only page. Init sets the security level and admin license
' type, and each load gets editability from env.IsAdmin before setting up the New button and the
' license check. List_OnQuery fills the shared TableNames through GetData, and hides the list with
' a "No data found." message when there are no names. List_OnGetData then writes one row per name,
' so it relies on the query step having run first.
#Region "Imports"

Imports QuavaVan.General
Imports QuavaVan.General.Queries
Imports Exact.Web.UI.Controls
Imports Exact.Common

#End Region

Partial Class QuavaVanTables
    Inherits Exact.Web.UI.Page.Base

#Region "Local Constants"

    Private Const PAGE_MAINT As String = "QuavaVanTable.aspx"

#End Region

#Region "Local Variables"

    Private IsEditable As Boolean
    ''' <summary>
    ''' Stays Nothing until GetData runs, and List_OnGetData loops over it directly.
    ''' </summary>
    Private TableNames As List(Of String) = Nothing

#End Region

#Region " Me.Init "
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True

        AppSecurityLevel = 10
        AppUserLicenseType = UserLicenseType.Admin
    End Sub
#End Region

#Region "Page_Load"
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'Page Security 
        IsEditable = env.IsAdmin

        Me.InitUI()
    End Sub
#End Region

#Region "InitUI"
    Private Sub InitUI()
        ' Only admins get the New button, which links to the maintenance page.
        btnNew.Visible = IsEditable
        If btnNew.Visible = True Then
            btnNew.navigateURL = Me.CreateURL(PAGE_MAINT)
        End If

        LicenseHelper.HasValidLicense(Me.env, Me.errMsg)
    End Sub
#End Region

#Region "List_OnQuery"
    Protected Sub List_OnQuery(ByVal sender As System.Object, ByVal e As System.EventArgs)
        With lst
            Me.GetData()
            If TableNames Is Nothing OrElse TableNames.Count = 0 Then
                Me.errNoDataFound.Errors.Add(term.String(6450, "No data found."))
                .Visible = False
            End If
        End With
    End Sub
#End Region

#Region "CreateURL"
    Private Function CreateURL(ByVal url As String, Optional ByVal BCAction As Integer = -1, Optional ByVal TableName As String = Nothing) As String
        Dim url_cr As Exact.Core.UrlCreator = New Exact.Core.UrlCreator(env)
        url_cr.Ref = url
        ' The default -1 leaves BCAction out, so CreateURL(PAGE_MAINT) gives only the page
        ' reference, while 0 or more adds it as a parameter.
        If BCAction >= 0 Then
            url_cr.Add("BCAction", BCAction)
        End If
        Return url_cr.ToString
    End Function
#End Region

#Region "List_OnGetData"
    Protected Sub List_OnGetData(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim i As Integer = 0
        With lst
            For Each tnm As String In TableNames
                ' Row indexes start at 0 and follow the order of the list that GetTables returns.
                .RowStart(i)
                .RowCell(tnm, "", True)
                .RowEnd()
                i += 1
            Next
        End With
    End Sub
#End Region

#Region "GetData"
    Private Sub GetData()
        Dim queries As New TablesQueries(env)
        TableNames = queries.GetTables()
    End Sub
#End Region

End Class
