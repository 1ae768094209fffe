' Shows and edits the single global "AlreTorListRequestType" setting, driven by a posted Action
' value that moves between View, Edit and Save. Page_Load forces View for non-administrators, then
' loads, validates or saves according to Action, and InitUI shows the Edit or Save button from the
' Action value left at the end. AllowEditSettings, set at the start of each load from admin
' status, gates editing in SetReadOnly, ValidateSettings and SaveSettings.
Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Repository
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports System.Data.SqlTypes
Imports System.Configuration
Imports System.Web.UI.HtmlControls

Public Class SelvoRioettings : Inherits Exact.Web.UI.Page.Base
	Private Enum PageModes
		View = 0
		Edit = 1
		Save = 2
	End Enum

	''' <summary>
	''' Recomputed on every request in Page_Load before any other method reads it.
	''' </summary>
	Private AllowEditSettings As Boolean = False

#Region "Page_Init"

	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
		MultiBrowserSupport = True

		' *** Security settings as adjusted ***'
		AppSecurityLevel = Exact.Common.SecurityLevel.SecReadWrite
		AppUserLicenseType = UserLicenseType.FullUser
		IgnoreCallStack = True

	End Sub

#End Region '"Page_Init"

#Region " Page_Load "

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' *** Setup for user/administrator
		Me.AllowEditSettings = (Me.env.IsAdmin)
		' Because non-admins are pinned to View whatever Action was posted, they never reach the
		' Save branch.
		If Not Me.AllowEditSettings Then
			Me.Action.Value = PageModes.View
		End If

		' *** Set Version Information
		Me.hdrProps.InnerHTML = String.Format("<b>{0}</b>: {1}", Me.term.String(3823, "Version"), General.Settings.GetVersion)

		' *** Determine Processing depending on action
		Select Case Me.Action.Value
			Case PageModes.View
				' *** Display Settings
				Me.LoadSettings()
				Me.SetReadOnly(True)

			Case PageModes.Edit
				Me.SetReadOnly(False)
				Me.LoadSettings()

			Case PageModes.Save
				' On success Action returns to View, so the stored value is reloaded and InitUI
				' shows Edit again; on failure Action stays Edit so the entered value and the Save
				' button remain.
				If Me.ValidateSettings() Then
					Me.SaveSettings()
					Me.Action.Value = PageModes.View
					Me.LoadSettings()
					Me.SetReadOnly(True)
				Else
					Me.SetReadOnly(False)
					Me.Action.Value = PageModes.Edit
				End If

		End Select

		Me.InitUI()
	End Sub

#End Region ' Page_Load


	Private Sub InitUI()

		' *** Show/hide Edit and Save Buttons as appropriate
		Dim Buttons = Me.btnBar.Controls
		Select Case Me.Action.Value
			Case PageModes.View, PageModes.Save
				btnEdit.Visible = Me.AllowEditSettings
				btnSave.Visible = False

			Case PageModes.Edit
				btnEdit.Visible = False
				btnSave.Visible = Me.AllowEditSettings
		End Select

		General.Settings.ShowLicenseErrors(Me.env, Me.ErrorMsg)
	End Sub

	Private Sub LoadSettings()
		' *** Load the settings
		Dim env = Me.env
		' Passing Nothing as the default leaves the field empty when the setting has never been
		' stored.
		Me.RequestType.Value = env.Setting(SettingType.Global, "AlreTorListRequestType", Nothing)
	End Sub

	Private Sub SaveSettings()
		' *** Save Settings
		Dim env = Me.env

		If AllowEditSettings Then
			env.Setting(SettingType.Global, "AlreTorListRequestType") = Me.RequestType.Value
		End If
	End Sub

	Private Sub SetReadOnly(Optional ByVal bReadOnly As Boolean = True)
		If Not Me.AllowEditSettings Then
			' Non-admins always get read-only fields, even when a caller passes False.
			bReadOnly = True
		End If

		Me.RequestType.ReadOnly = bReadOnly
		Me.ReadOnly = bReadOnly
	End Sub

	Private Function ValidateSettings() As Boolean
		' *** Validate Settings contents
		If Me.AllowEditSettings Then
			' *** Check Mandatory Fields
			With Me.RequestType
				' Only an empty value fails; any selected request type passes.
				If .Value Is Nothing Then
					.Valid = False
					.ValidationError = Me.term.ConstructTerm(1795, "Mandatory", Me.cfRequestType.CaptionID, ":" & Me.cfRequestType.Caption)
					Me.ErrorMsg.Errors.Add(.ValidationError)
				End If
			End With
		End If

		' *** Return Validation Status
		Return (Me.ErrorMsg.Errors.Count = 0)
	End Function

End Class
