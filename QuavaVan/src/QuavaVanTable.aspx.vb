' Lets an administrator pick a business component and create a table for it through a stored
' procedure. Page_Load checks admin rights, then either creates the table or only previews its
' name. After that it rebuilds the UI, which refills the component list on every load. Action is
' reset to 0 at the end, so a creation happens only on a post back where Action is 1 again.
Option Explicit On

Imports Exact.Core
Imports Exact.Common
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls
Imports QuavaVan.General

Public Class QuavaVanTable
	Inherits Exact.Web.UI.Page.Base

	'=================================================================================
	' Page_Init event handler
	' 	Purpose: Initialize user control      
	'=================================================================================
	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

		' Set properties to allow Component run on pad type devices
		MultiBrowserSupport = True
		AppSecurityLevel = 10
		AppUserLicenseType = Exact.Common.UserLicenseType.Base

	End Sub

	' *****************************************************************************
	'  EVENT: Page_Load
	'
	'  PURPOSE: Execute when page loads
	' *****************************************************************************
	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

		' Only administrators get past this check without AccessDenied being called.
		If Not env.IsAdmin Then
			AccessDenied()
		End If

		' Creation runs only on a post back whose Action field equals 1. Every other load only
		' refreshes the preview of the table name.
		If IsPostBack AndAlso Action.Value = 1 Then
			If String.IsNullOrWhiteSpace(ComponentName.Value) Then
				' With no component chosen, a "Mandatory" message naming the component field is
				' shown and nothing is created.
				errMsg.Errors.Add(term.ConstructTerm(1795, "Mandatory", cfComponent.CaptionID, ":" & cfComponent.Caption))
			Else
				GenerateTable()
			End If
		Else
			If String.IsNullOrWhiteSpace(ComponentName.Value) Then
				Table.Value = ""
			Else
				' Shows the name the table will get, e.g. component "Account" gives
				' "_AlreTor_Account".
				Table.Value = String.Format("_AlreTor_{0}", ComponentName.Value)
			End If
		End If

		InitUI()

		' Clearing Action stops a later ordinary post back from running creation again.
		Action.Value = 0

	End Sub

	Private Sub InitUI()

		hdr.Caption = "Easy Verify - " & term.String(8890, "Table")
		hdr.CaptionID = 0

		btnClose.navigateURL = "QuavaVanTables.aspx"

		LicenseHelper.HasValidLicense(env, errMsg)

		ShowComponents()

	End Sub

	Private Sub ShowComponents()

		' Each row holds group id, group name and component name. Only components of type 0 are
		' included, sorted by group name and then component name.
		Dim values = conn.QueryUnsecure("select g.GroupId, g.GroupName, c.ComponentName from EbcGroups g inner join EbcComponents c on c.GroupId = g.GroupId where c.ComponentTypeId = 0 order by 2, 3")
		' Starting at -1 gives the first row's group a header, unless that group's id is itself
		' -1.
		Dim groupid As Int32 = -1

		If values Is Nothing Then
			Exit Sub
		End If

		For i As Int32 = 0 To UBound(values)
			' A bold header is added each time the group id changes. For example, rows (5,A,X),
			' (5,A,Y), (7,B,Z) give: A, then X and Y indented, then B, then Z indented.
			If groupid <> values(i, 0) Then
				ComponentName.ListItems.Add(UIHelpers.AddListItem(values(i, 0).ToString, 0, CStr(values(i, 1)), 0, "", Exact.Web.UI.Controls.ListItemStyles.Bold))
				groupid = values(i, 0)
			End If
			ComponentName.ListItems.Add(UIHelpers.AddListItem(values(i, 2).ToString, 0, values(i, 2).ToString, 0, "", Exact.Web.UI.Controls.ListItemStyles.Indent))
		Next

	End Sub

	Private Sub GenerateTable()

		Try

			' The selected component name is passed as the procedure's only parameter.
			Dim values = conn.QueryUnsecure("exec dbo.spQuavaVan_CreateTable @P1", ComponentName.Value)

			If values Is Nothing Then
				errMsg.Errors.Add(term.String(39711, "Not created"))
			Else
				' The first cell of the result is shown in the "Created" message, and the message
				' box switches to success mode.
				errMsg.Errors.Add(term.ConstructTerm(2468, "Created", 0, values(0, 0)))
				errMsg.Mode = BCErrorMessages.BCErrorMessagesMode.SuccessInfo

				' After a successful creation the selection and the preview are cleared.
				ComponentName.Value = Nothing
				Table.Value = ""
			End If

		Catch ex As Exception

			' Any failure, including one from the stored procedure, is shown as a page message
			' instead of propagating.
			errMsg.Errors.Add(ex.Message)

		End Try

	End Sub

End Class
