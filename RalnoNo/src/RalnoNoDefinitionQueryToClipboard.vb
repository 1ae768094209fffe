' Displays the SQL text passed in the "sql" query-string parameter in a memo field, so it can be
' copied. Only users with definition edit rights get past Page_Load; there is no data source or
' saving.
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports Exact.Common
Imports RalnoNo.General

Public Class RalnoNoDefinitionQueryToClipboard
	Inherits Base

#Region "Properties"
	Protected WithEvents Card As CardControl
	Protected WithEvents hdr As Header
	Protected WithEvents Buttons As ButtonBar
	Protected WithEvents btnClose As Button
	Protected WithEvents cr As CardRow
	Protected WithEvents cc As CardColumn
	Protected WithEvents csQuery As CardSection
	Protected WithEvents cfQuery As CardField
	Protected WithEvents Query As MemoField
#End Region


#Region "Initialisation"
	Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
		MultiBrowserSupport = True
		AppUserLicenseType = UserLicenseType.Base
		AppSecurityLevel = 10
		RenderDirtyCheck = DirtyCheck.None
		IgnoreCallStack = true
	End Sub

	Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
		' The gate here is definition edit rights, not the page-access check used by the other
		' page.
		If Not Security.HasDefinitionEditRights(env) then AccessDenied()
		InitControls()
		RenderDirtyCheck = DirtyCheck.None
	End Sub

	Private Sub InitControls()
		' The text is shown exactly as received, with no decoding or validation.
		Query.Value = Request.QueryString("sql")
	End Sub

#End Region

End Class
