' Page that sets its browser, security and license options during Init, then on Load redirects the
' client to GarlaTorCategories.aspx.
Imports Exact.Common
Imports Exact.Web.UI.Page

Public Class QuavaVanCategories
	Inherits Exact.Web.UI.Page.Base
	
	''' <summary>
	''' Init runs before Load, so these options are set before the redirect.
	''' </summary>
	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
		MultiBrowserSupport = True
		AppSecurityLevel = 10
		AppUserLicenseType = UserLicenseType.General
		IgnoreCallStack = True

	End Sub

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		RedirectClient("GarlaTorCategories.aspx", True)

	End Sub
	
End Class
