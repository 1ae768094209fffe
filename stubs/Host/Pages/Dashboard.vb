' Stand-in for the host's dashboard: the user's web parts (user controls of the web root, kept in
' the settings store as "Dashboard.WebParts"), each with its properties; a web part is added from
' the list of the *.ascx files.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Exact.Core

Public Class Dashboard
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents phWebParts As PlaceHolder
    Protected WithEvents phAdd As PlaceHolder

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Dim parts = CStr(env.Setting(SettingType.User, "Dashboard.WebParts", ""))
        Dim added = Request.Form("AddWebPart")
        If IsPostBack AndAlso Not String.IsNullOrEmpty(added) Then
            parts = If(parts = "", added, parts & "," & added)
            env.Setting(SettingType.User, "Dashboard.WebParts") = parts
        End If
        Dim i = 0
        For Each name In parts.Split(","c).Where(Function(p) p <> "")
            i += 1
            Dim part = LoadControl(name)
            part.ID = "wp" & i
            phWebParts.Controls.Add(New LiteralControl("<div class=""WebPart""><h2>" & HttpUtility.HtmlEncode(name) & "</h2>"))
            phWebParts.Controls.Add(part)
            phWebParts.Controls.Add(New LiteralControl("</div>"))
        Next
        phAdd.Controls.Add(New LiteralControl("<select name=""AddWebPart""><option></option>" & String.Concat(Directory.GetFiles(Server.MapPath("."), "*.ascx").Select(Function(f) "<option>" & HttpUtility.HtmlEncode(Path.GetFileName(f)) & "</option>")) & "</select>"))
    End Sub
End Class
