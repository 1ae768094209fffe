' Reads the global "AlreTorListRequestType" setting on load and redirects the client: to the
' settings page when the setting is unset, or otherwise to WflRequest.aspx with BCAction=0 and
' that request type. Page_Init first requires read-write access and a full-user license.
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Repository
Imports Exact.Web.UI.Page
Imports System.Data.SqlTypes
Imports System.Configuration
Imports System.Web.UI.HtmlControls

Public Class AlreTorListEntry : Inherits Exact.Web.UI.Page.Base

#Region "Page_Init"

	Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
		MultiBrowserSupport = True

		' *** Security settings as adjusted ***'
		AppSecurityLevel = Exact.Common.SecurityLevel.SecReadWrite
		AppUserLicenseType = UserLicenseType.FullUser
		IgnoreCallStack = True

	End Sub

#End Region '"Page_Init"

#Region " Page_Load "

	Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
		Dim RequestType As Integer = env.Setting(SettingType.Global, "AlreTorListRequestType", -1)
		' Any negative value, including the -1 default returned when the setting is missing,
		' counts as unconfigured; a stored 5, for example, redirects to
		' WflRequest.aspx?BCAction=0&Type=5.
		If RequestType < 0 Then
			RedirectClient("SelvoRioettings.aspx", True)
		Else
			RedirectClient("WflRequest.aspx?BCAction=0&Type=" & RequestType.ToString, True)
		End If
	End Sub

#End Region

End Class
