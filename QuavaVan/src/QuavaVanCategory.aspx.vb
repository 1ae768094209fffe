' Forwards each request to GarlaTorCategory.aspx, copying a non-blank ID query value and a
' BCAction value; a blank or missing BCAction becomes 1 when an ID is given and 0 otherwise.
Imports Exact
Imports Exact.Web.UI.Controls
Imports Exact.Data
Imports Exact.Repository

Public Class QuavaVanCategory
    Inherits Exact.Web.UI.Page.Base

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        Me.MultiBrowserSupport = True
        Me.AppSecurityLevel = 10
        Me.AppUserLicenseType = Common.UserLicenseType.Standard
        Me.IgnoreCallStack = True
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim pageUrl As New Core.UrlCreator(env)
        pageUrl.Ref = "GarlaTorCategory.aspx"
        Dim ID As String = Me.Request.QueryString("ID")
        ' A whitespace-only ID counts as missing, so it is not forwarded and the default BCAction
        ' becomes 0.
        If Not String.IsNullOrWhiteSpace(ID) Then
            ' For example, ?ID=5 with no BCAction yields BCAction=1 and ID=5.
            pageUrl.Add("BCAction", If(String.IsNullOrWhiteSpace(Me.Request.QueryString("BCAction")), "1", Me.Request.QueryString("BCAction")))
            pageUrl.Add("ID", ID)
        Else
            pageUrl.Add("BCAction", If(String.IsNullOrWhiteSpace(Me.Request.QueryString("BCAction")), "0", Me.Request.QueryString("BCAction")))

        End If

        RedirectClient(pageUrl.ToString, True)
        pageUrl = Nothing
    End Sub
End Class
