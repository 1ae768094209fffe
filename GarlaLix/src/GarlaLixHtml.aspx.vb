' Shows the stored HTML of a request linked to an absence record, after checking the request ID
' and the user's right to view it. One query reads the HTML, the absence description and the
' request comments, and the description becomes the header caption. SchoonHtml cleans the HTML,
' which is then shown in a sandboxed iframe. Without HTML, the comments are shown as plain text.
Imports Exact.Common
Imports Exact.Core.Free
Imports Exact.Web.UI
Imports System.Web.UI.HtmlControls

Public Class GarlaLixHtml
    Inherits Global.Exact.Web.UI.Page.Base

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = UserLicenseType.Searcher
        IgnoreCallStack = True
    End Sub
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' A missing ID or a failed view check ends the page before any query runs.
        If RequestID.Value Is Nothing Then
            AccessDenied()
            Exit Sub
        End If

        If Not General.AuthorizationHelper.MayViewRequestLog(env, conn, RequestID.Value) Then
            AccessDenied()
            Exit Sub
        End If

        ' Columns by index are 0 for the HTML, 1 for the description and 2 for the comments.
        Dim htmlResult = conn.QueryUnsecure("select r.HTMLContent, a.Description, a.RequestComments from Absences a inner join GarlaLixRequest r on a.ID = r.LinkID where r.LinkID = @P1", RequestID.Value, Global.Exact.Data.EDLQueryOptions.LoadFromExecutables, Nothing, -1)
        If htmlResult IsNot Nothing Then
            hdr.Caption = htmlResult(1)
            hdr.CaptionID = 0
            hdr.CaptionSuffix = ""
            hdr.CaptionSuffixID = 0
            If htmlResult(0) IsNot Nothing Then
                Dim text = SchoonHtml(htmlResult(0))
                Dim iframe As New HtmlGenericControl("iframe")
                ' An empty sandbox value applies every restriction, so scripts in the document
                ' cannot run.
                iframe.Attributes.Add("sandbox", "")
                iframe.Attributes.Add("srcdoc", text)
                iframe.Attributes.Add("style", "width: 100%; height: 100%; min-height: 400px; border: 0;")
                phHtml.Controls.Add(iframe)
            ElseIf htmlResult(2) IsNot Nothing
                Dim div As New HtmlGenericControl("div")
                div.Style.Add("width", "100%;")
                div.Style.Add("height", "100%;")
                ' InnerText encodes the comments, so any markup in them shows as text.
                div.InnerText = htmlResult(2)
                phHtml.Controls.Add(div)
            End If
        Else
            AccessDenied()
        End If
    End Sub

    Private Function SchoonHtml(html As String) As String
        If String.IsNullOrWhiteSpace(html) Then Return ""
        Try
            ' If script removal throws, the HTML is encoded instead and shows as source text.
            Return (New RegExMatch(RegExMatch.RegExMode.HtmlTagPairs)).RemoveScript(html, True)
        Catch ex As Exception
            Return Server.HtmlEncode(html)
        End Try
    End Function
End Class
