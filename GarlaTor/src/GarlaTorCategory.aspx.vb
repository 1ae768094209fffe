' Card page for editing one category record. On load it turns away non-administrators; otherwise
' it points the data source back to the category list, applies it and sets the header caption and
' close link.
Imports Exact.Web.UI.Controls



Public Class GarlaTorCategory
    Inherits Exact.Web.UI.Page.Base

    Protected WithEvents Card As CardControl
    Protected WithEvents hdr As Header
    Protected WithEvents hdrProps As HeaderProperties
    Protected WithEvents Buttons As ButtonBar
    Protected WithEvents btnSave As Button
    Protected WithEvents btnSaveNew As Button
    Protected WithEvents btnDelete As Button
    Protected WithEvents btnClose As Button
    Protected WithEvents errMsg As BCErrorMessages
    Protected WithEvents bc As BCDataSource
    Protected WithEvents cr As CardRow
    Protected WithEvents cc As CardColumn
    Protected WithEvents csCategory As CardSection
    Protected WithEvents cfDescription As CardField
    Protected WithEvents Description As InputField


    Private Const PAGE_LIST As String = "GarlaTorCategories.aspx"

    ''' <summary>
    ''' Runs at Init, before Page_Load, so the security level and license type are set before any
    ''' data is applied.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MultiBrowserSupport = True
        AppSecurityLevel = 10
        AppUserLicenseType = Exact.Common.UserLicenseType.EasyMenu
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The admin check comes first, so bc.Apply is never reached for a denied user.
        If Not env.IsAdmin Then
            AccessDenied()
        Else
            ' ListPage is set before Apply, so the data source already has the list URL.
            bc.ListPage = CreateURL(PAGE_LIST)
            bc.Apply()
            InitUI()
        End If
    End Sub

    Private Sub InitUI()
        hdr.Caption = term.ConstructTerm(0, "Easy", 1205, "-Category")
        hdr.CaptionID = 0
        btnClose.navigateURL = CreateURL(PAGE_LIST)
    End Sub

    Private Function CreateURL(ByVal url As String, Optional ID As String = "") As String
        Dim creator As New Exact.Core.UrlCreator(env)
        creator.Ref = url
        ' With the default empty ID only the page reference is used; ID "5" would add
        ' BCAction=view and ID=5.
        If ID.Length > 0 Then
            creator.Add("BCAction", Exact.Web.UI.Page.Base.BCActions.bcaView)
            creator.Add("ID", ID)
        End If
        Return creator.ToString
    End Function

End Class
