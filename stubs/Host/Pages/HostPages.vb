' Stand-ins for the host pages that the extensions extend, holding only what the extensions look up,
' and the host's top menu (the start page), which lists the pages of the web root and asks each
' registered menu-security extension before it shows the entry that it guards.
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports Exact.Core
Imports Exact.Web.UI.Controls

''' <summary>The host's HR resource card: the field ID holds the employee (res_id) of the card.</summary>
Public Class HRMResourceCard
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents phCard As PlaceHolder
    Protected WithEvents lblName As Label

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Dim field As New InputField With {.ID = "ID", .Value = Request.QueryString("ID")}
        phCard.Controls.Add(field)
        lblName.Text = HttpUtility.HtmlEncode(CStr(conn.QueryUnsecure("select fullname from humres where res_id = @P1", field.Value, Exact.Data.EDLQueryOptions.SingleValue)))
    End Sub
End Class

''' <summary>The host's delegation page: AssumeResourceHandler posts the chosen employee, whom the session then acts as.</summary>
Public Class SysDelegation
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents lblState As Label

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If IsPostBack AndAlso Request.Form("AssumeResource") = "1" Then
            Session("ResourceID") = CInt(Request.Form("_ID"))
        ElseIf IsPostBack AndAlso Request.Form("EndDelegation") = "1" Then
            Session.Remove("ResourceID")
        End If
        Dim current = If(Session("ResourceID"), env.RealResourceID)
        lblState.Text = HttpUtility.HtmlEncode("Acting as: " & CStr(conn.QueryUnsecure("select fullname from humres where res_id = @P1", current, Exact.Data.EDLQueryOptions.SingleValue)) & " (" & CStr(current) & ")")
    End Sub
End Class

Public Class TopMenu
    Inherits Exact.Web.UI.Page.Base

    Private Shared ReadOnly HostPages As String() = {"TopMenu", "HRMResourceCard", "HRMResourceSearch", "SysDelegation"}

    Protected WithEvents phMenu As PlaceHolder
    Protected WithEvents phAdminMenu As PlaceHolder

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        For Each file In Directory.GetFiles(Server.MapPath("."), "*.aspx").Select(Function(f) Path.GetFileNameWithoutExtension(f)).Where(Function(f) Not HostPages.Contains(f)).OrderBy(Function(f) f)
            phMenu.Controls.Add(New HyperLink With {.NavigateUrl = file & ".aspx", .Text = file})
            phMenu.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = " "})
        Next
        Dim admin As New Application With {.Name = "AlreTorAdmin"}
        Dim guards = Registrations.Find("menu", admin.Name)
        If guards.Count > 0 AndAlso guards.All(Function(t) CType(Activator.CreateInstance(t, env), MenuSecurityExtension).IsAllowed(admin)) Then
            phAdminMenu.Controls.Add(New HyperLink With {.NavigateUrl = "AlreTorAdminSettings.aspx", .Text = "Easy admin"})
        End If
    End Sub
End Class
