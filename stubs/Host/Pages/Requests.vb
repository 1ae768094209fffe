' Stand-ins for the host pages that SelvoRio's extensions open: the card of one field of a request
' type (WflRequestField), and the dashboard (Dashboard) that shows the web parts registered for it
' ("webpart Dashboard <control>.ascx").
Imports System.Web
Imports Exact.Core
Imports Exact.Web.UI.Controls

Public Class WflRequestField
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents bc As BCDataSource

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        bc.Apply()
    End Sub
End Class

Public Class Dashboard
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents phWebParts As System.Web.UI.WebControls.PlaceHolder

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Dim i = 0
        For Each control In Registrations.Names("webpart", "Dashboard")
            i += 1
            Dim part = LoadControl(control)
            part.ID = "wp" & i
            phWebParts.Controls.Add(part)
        Next
    End Sub
End Class
