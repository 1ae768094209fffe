' Shows business component properties, grouped by section, in a two-column list. Page_Load fills
' the properties dictionary, and ListColumnsOnGetData later walks it to emit one header row per
' section and one row per key/value pair. GetData depends on Load having run first, because until
' then properties is Nothing.
Option Explicit On

Imports QuavaVan.General
Imports Exact.Common
Imports Exact.Core
Imports Exact.Web.UI.Page
Imports Exact.Web.UI.Controls

Public Class QuavaVanInsertProp
	Inherits Exact.Web.UI.Page.Base

	''' <summary>
	''' Maps a section name to that section's property names and their values.
	''' </summary>
	Private properties As Dictionary(Of String, Dictionary(Of String, String))

	' *****************************************************************************
	' 	EVENT: Init
	'	PURPOSE: Initialize user control      
	' *****************************************************************************
	Private Sub Page_Init(ByVal Sender As Object, ByVal e As System.EventArgs) Handles Me.Init

		' Configure page
		MultiBrowserSupport = True
		AppUserLicenseType = UserLicenseType.Base
		AppSecurityLevel = 10
		RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.None
		IgnoreCallStack = true
		
	End Sub

	' *****************************************************************************
	' 	EVENT: Page Load
	'	PURPOSE: Initialize the page
	' *****************************************************************************
	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

		' load component properties
		Me.RenderDirtyCheck = Exact.Web.UI.Page.DirtyCheck.None

		' Guid.Parse throws a FormatException when the PageID field does not hold a valid Guid.
		' The session ID is shown only when the Action field is exactly "T".
		properties = UIHelpers.LoadBusinessComponentProperties(New UIHelpers.LoadPropertiesCommand() With {.cmb = Nothing,
																					.env = env,
																					.PageID = Guid.Parse(PageID.Value.ToString()),
																					.ShowChangedProperties = true,
																					.ShowPreviousValueProperties = true,
																					.ShowSessionID = CBool(Action.Value = "T")})
	End Sub

	''' <summary>
	''' Empty handler, so a query event on the list does nothing.
	''' </summary>
	Protected Sub ListColumnsOnQuery(ByVal sender As System.Object, ByVal e As System.EventArgs)

	End Sub

	Protected Sub ListColumnsOnGetData(ByVal sender As System.Object, ByVal e As System.EventArgs)

		With ListColumns

			Dim section As KeyValuePair(Of String, Dictionary(Of String, String))
			Dim item As KeyValuePair(Of String, String)
			Dim index As Int32

			' If properties is Nothing, this loop throws a NullReferenceException.
			For Each section In properties
				' Row indices restart in each section: a section with 3 items gives rows 0, 1 and
				' 2, and the next section starts again at 0.
				index = 0
				.RowStartHeader()
				.RowCell(section.Key, , True)
				' An empty second cell keeps the header row at the same two columns as the data
				' rows.
				.RowCell(String.Empty, , True)
				.RowEnd()
				For Each item In section.Value
					' The property name is also used as the row's key.
					.RowStart(index, , item.Key)
					.RowCell(item.Key, , True)
					.RowCell(item.Value, , True)
					.RowEnd()
					index += 1
				Next
			Next

		End With

	End Sub

End Class
