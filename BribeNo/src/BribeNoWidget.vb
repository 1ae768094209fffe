' Web part that marks itself as wide during Init, then on Load passes the bEasyScript value and
' the phScript placeholder to an EasyScript handler built from the page, conn and env.
Imports Exact.Core
Imports Exact.Data
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls.WebParts
Imports Exact.Web.UI.Controls
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports BribeNo.Extension

Partial Public Class BribeNoWidget
    Inherits BaseWebPartControl

    Protected Sub Page_Init() Handles Me.Init

        ' Set during Init, so the widget type is already in place when Load runs.
        Me.WidgetType = WebPartType.Wide
    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim EasyScript As New Extension.EasyScript(Me.Page, conn, env)
        EasyScript.Handler(CStr(Me.bEasyScript.Value), Me.phScript)


    End Sub
End Class
