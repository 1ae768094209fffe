' Maintenance page for one message, bound through the bc data source. Non-admins see it read-only
' and cannot start a new record. Page_Load applies bc before InitUI, because InitUI reads the
' loaded Description value to build the header. InitUI also sets focus, hides the save and delete
' buttons when read-only, and adds a banner preview rendered once as HTML and once as literal
' markup text.
Imports Exact
Imports Exact.Web.UI
Imports Exact.Web.UI.Controls
Imports HtmlControls = System.Web.UI.HtmlControls

Public Class GarlaTorMessage
    Inherits Page.Base

#Region "Page Events"

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        MyBase.MultiBrowserSupport = True
        MyBase.AppSecurityLevel = 10
        MyBase.AppUserLicenseType = Common.UserLicenseType.Basic
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        MyBase.ReadOnly = Not env.IsAdmin
        ' Non-admins may open existing messages read-only but are denied when the action is New.
        If bc.StartAction = BCDataSourceAction.New AndAlso Not env.IsAdmin Then MyBase.AccessDenied()

        bc.ListPage = CreateURL("GarlaTorMessages.aspx")

        ' Apply must run before InitUI so that StartAction and Description.Value reflect the
        ' loaded record.
        bc.Apply()
        InitUI()

    End Sub

    Private Sub InitUI()
        hdr.Caption = $"Easy Menu - {term.String(1778, "Message")}"
        hdr.CaptionID = 0

        If bc.StartAction <> BCDataSourceAction.New Then
            ' For an existing record, the header shows its description and focus goes to the
            ' message field. A new record gets a fixed suffix and focuses the description instead.
            hdr.CaptionSuffix = ":" & Description.Value
            Message.StartFocus = True
        Else
            hdr.CaptionSuffix = ":New"
            hdr.CaptionSuffixID = 1355
            Description.StartFocus = True
        End If

        If MyBase.ReadOnly Then
            btnSave.Visible = False
            btnDelete.Visible = False
        End If

        '' Voorbeeld bericht opmaken en plaatsen


        Dim divElement As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("div")
        ' InnerHtml renders this markup, so the banner appears styled.
        divElement.InnerHtml = "<div style=""font-weight: bold; color: black; background-color: #fcb900; width: 98%; border: 2px solid #ff6900; margin-top: 5px; padding-top: 5px; padding-bottom: 5px;"">Test Omgeving</div>"
        divElement.Attributes.Add("style", "text-align: center;")
        MessageExample.Controls.Add(divElement)

        '' Media Formaat preview
        divElement = New HtmlControls.HtmlGenericControl("div")
        ' InnerText encodes the same markup, so it is shown as source text rather than rendered.
        divElement.InnerText = "<div style=""font-weight: bold; color: black; background-color: #fcb900; width: 98%; border: 2px solid #ff6900; margin-top: 5px; padding-top: 5px; padding-bottom: 5px;"">Test Omgeving</div>"
        MessageExampleText.Controls.Add(divElement)
    End Sub
    ''' <summary>
    ''' The URL is built from the page reference alone.
    ''' </summary>
    Private Function CreateURL(ByVal url As String, Optional ByVal ID As String = "") As String
        Dim urlCreator As Core.UrlCreator = New Core.UrlCreator(env)
        urlCreator.Ref = url

        Return urlCreator.ToString
    End Function

#End Region

End Class
