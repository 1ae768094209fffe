''' <summary>
''' Page that shows how a list's totals are set up, with one grid of total columns and one grid of
''' group levels, each row linking to its edit page. Page_Load checks the list ID, sets edit rights
''' from the admin flag, and loads the list's visible column info once. InitUI and ColumnLabel then
''' share that info for warnings and for column labels in both grids. Each grid first loads its rows
''' in OnQuery and hides itself when there are none, then writes its cells in OnGetData. CreateURL
''' builds the new and edit links, all carrying the list ID.
''' </summary>
Public Class AlreTorListTotals
	Inherits Exact.Web.UI.Page.Base

	Const PAGE_COLUMN As String = "AlreTorListTotalColumn.aspx"
	Const PAGE_GROUP As String = "AlreTorListTotalGroup.aspx"

	Dim IsEditable As Boolean

	''' <summary>
	''' The values are used as field indexes into each data row, so their order must match the
	''' select list in GetColumnsData (ID is 0, ColumnNr is 1, and so on).
	''' </summary>
	Private Enum ColumnFields
		ID
		ColumnNr
		Aggregate
		IncludeNulls
		Decimals
	End Enum

	''' <summary>
	''' Must follow the select order of GetGroupsData, because the values index the row fields.
	''' </summary>
	Private Enum GroupFields
		ID
		Level
		ColumnNr
		Caption
		CaptionID
		ShowCount
	End Enum

	Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
		MultiBrowserSupport = True
		AppSecurityLevel = 10
		AppUserLicenseType = Exact.Common.UserLicenseType.Easy
	End Sub

	''' <summary>
	''' Stays Nothing when column info could not be found, and ColumnLabel then falls back to bare
	''' numbers.
	''' </summary>
	Dim visibleColumns As List(Of General.TotalsWorker.ColumnInfo) = Nothing
	Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
		' Without a list ID the page denies access and stops before any data is loaded.
		If EasyListID.Value Is Nothing Then
			AccessDenied()
			Exit Sub
		End If
		IsEditable = env.IsAdmin
		' Loaded before InitUI, because InitUI and the grid callbacks read it.
		visibleColumns = General.TotalsWorker.GetVisibleColumnsForList(env, term, EasyListID.Value.ToString)
		InitUI()
	End Sub

	Private Sub InitUI()
		'Set header caption
		Dim lstData = conn.QueryUnsecure("select Description, HID from Absences where ID = @P1", EasyListID.Value, Exact.Data.EDLQueryOptions.NoCache Or Exact.Data.EDLQueryOptions.OneRecord)
		If lstData IsNot Nothing Then
			' Index 1 is HID and index 0 is Description, following the select order.
			hdr.CaptionSuffix = $"- Totalen: {Exact.Core.Tools.FormatHumanID(lstData(1))} {lstData(0)}"
			hdr.CaptionSuffixID = 0
		End If

		btnNewColumn.Visible = IsEditable
		btnNewGroup.Visible = IsEditable
		If IsEditable Then
			btnNewColumn.navigateURL = CreateURL(PAGE_COLUMN, 0)
			btnNewGroup.navigateURL = CreateURL(PAGE_GROUP, 0)
		End If

		General.Settings.ShowLicenseErrors(env, errMsg)

		If visibleColumns Is Nothing Then
			'couldn't get column info: no query, or it had an error, or there are missing parameters
			errWarnings.Errors.Add("De kolommen van de lijst konden niet worden bepaald (query met verplichte parameters, of een fout in de query). Kolomnummers worden zonder kop getoond en niet gecontroleerd.")
		Else
			' Warnings from the saved definition are only resolved when column info is available
			' to check it against.
			Dim totalsRun = General.TotalsWorker.Resolve(General.TotalsWorker.GetDefinition(env, conn, EasyListID.Value.ToString), visibleColumns)
			For Each warning In totalsRun.Warnings
				errWarnings.Errors.Add(warning)
			Next
		End If
	End Sub

	''' <summary>
	''' BCAction -1 and an empty ID leave those parameters out; callers pass 0 for a new record and
	''' 1 with an ID to edit one.
	''' </summary>
	Private Function CreateURL(url As String, Optional BCAction As Integer = -1, Optional ID As String = "") As String
		Dim u As New Exact.Core.UrlCreator(env)
		u.Ref = url
		u.Add("EasyListID", EasyListID.Value)
		If BCAction > -1 Then
			u.Add("BCAction", BCAction)
		End If
		If ID.Length > 0 Then
			u.Add("ID", ID)
		End If
		If IsModal OrElse IsInModal Then
			' In a modal, the random v value from 1 to 999998 (the upper bound is excluded) makes
			' each URL different.
			Dim rnd As New Random
			u.Add("IsModal", 1)
			u.Add("v", rnd.Next(1, 999999))
		End If
		Return u.ToString
	End Function


	''' <summary>
	''' Returns label of column (nr · colname), or "-" when there is no column
	''' </summary>
	Private Function ColumnLabel(columnNr As Object) As String
		If columnNr Is Nothing OrElse Convert.IsDBNull(columnNr) Then
			Return "-"
		End If
		' For example, ColumnNr 3 matching a visible column labelled "Amount" gives "3 · Amount".
		' A value of 0 or less gives "-", and a number with no match is marked as no longer
		' existing.
		Dim nr As Integer = CInt(columnNr)
		If nr <= 0 Then
			Return "-"
		End If
		If visibleColumns IsNot Nothing Then
			'we have a columns meta info
			For Each info In visibleColumns
				If info.Nr = nr Then
					'yes
					Return $"{nr} · {info.Label}"
				End If
			Next
			Return $"{nr} · (bestaat niet meer)"
		End If
		'no columns meta info, just return numeric value
		Return nr.ToString
	End Function

	Protected Sub ListColumns_OnQuery(sender As Object, e As EventArgs)
		With ListColumns
			.Data = GetColumnsData()
			' With no rows the grid is hidden and a hint is shown instead.
			If .Rows = 0 Then
				errNoColumns.Errors.Add("Nog geen totaalkolommen. Zonder totaalkolom worden er geen totalen getoond.")
				.Visible = False
			End If
		End With
	End Sub

	Protected Sub ListColumns_OnGetData(sender As Object, e As EventArgs)
		With ListColumns
			For i As Integer = 0 To ListColumns.Rows - 1
				.RowStart(i)

				'column
				.RowCellRef(ColumnLabel(.Data(i, ColumnFields.ColumnNr)), CreateURL(PAGE_COLUMN, 1, .Data(i, ColumnFields.ID)))

				'aggregate
				Dim aggregateName As String = If(.Data(i, ColumnFields.Aggregate), "").ToString
				' A null aggregate becomes an empty string before the caption lookup.
				.RowCell(General.TotalsWorker.AggregateCaption(aggregateName), "", True)

				'include nulls
				If General.TotalsWorker.AggregateUsesIncludeNulls(aggregateName) Then
					' The checkbox appears only for aggregates that TotalsWorker says use this
					' setting; otherwise an empty cell keeps the row's cell count the same.
					.RowCellCheck(.Data(i, ColumnFields.IncludeNulls))
				Else
					.RowCellSpace()
				End If

				'decimals
				If .Data(i, ColumnFields.Decimals) Is Nothing OrElse Convert.IsDBNull(.Data(i, ColumnFields.Decimals)) Then
					' Null decimals show a blank cell rather than a number.
					.RowCellSpace()
				Else
					.RowCellNumber(.Data(i, ColumnFields.Decimals))
				End If

				.RowEnd()
			Next
		End With
	End Sub

	Private Function GetColumnsData()
		Dim query As New Exact.Data.QueryBuilder(conn)
		query.Select = "c.ID, c.ColumnNr, c.Aggregate, c.IncludeNulls, c.Decimals"
		query.From = "AlreTorListTotalColumns c"

		' Parameter 1 is filled with EasyListID when conn.Query runs.
		query.AppendWhereParameter("c.EasyListID", 1)

		query.OrderBy = "c.ColumnNr"

		Return conn.Query(query, EasyListID.Value)
	End Function

	Protected Sub ListGroups_OnQuery(sender As Object, e As EventArgs)
		With ListGroups
			.Data = GetGroupsData()
			If .Rows = 0 Then
				errNoGroups.Errors.Add("Nog geen niveaus. Voeg niveau 0 toe voor een totaal generaal, of niveau 1 met een groepeerkolom voor subtotalen.")
				.Visible = False
			End If
		End With
	End Sub


	Protected Sub ListGroups_OnGetData(sender As Object, e As EventArgs)
		With ListGroups
			For i As Integer = 0 To ListGroups.Rows - 1
				.RowStart(i)

				'level
				Dim level As Integer = .Data(i, GroupFields.Level)
				' Level 0 is the grand total, so it gets a fixed label and no group column.
				Dim levelLabel As String = If(level = 0, "0 · totaal generaal", level.ToString)
				.RowCellRef(levelLabel, CreateURL(PAGE_GROUP, 1, .Data(i, GroupFields.ID)), "", "style=""text-align: right;""")

				'group column
				If level = 0 Then
					.RowCellSpace()
				Else
					.RowCell(ColumnLabel(.Data(i, GroupFields.ColumnNr)), "", True)
				End If

				'caption (or captionID)
				Dim caption As String = If(.Data(i, GroupFields.Caption), "").ToString
				' A DBNull or missing CaptionID counts as 0; a positive ID looks up a term,
				' passing the stored caption along with it.
				Dim captionID As Integer = If(Convert.IsDBNull(.Data(i, GroupFields.CaptionID)), 0, CInt(If(.Data(i, GroupFields.CaptionID), 0)))
				If captionID > 0 Then
					caption = term.String(captionID, caption)
				End If
				If String.IsNullOrWhiteSpace(caption) Then
					.RowCellSpace()
				Else
					.RowCell(caption, "", True)
				End If

				'showCount
				.RowCellCheck(.Data(i, GroupFields.ShowCount))

				.RowEnd()
			Next
		End With
	End Sub

	Private Function GetGroupsData()
		Dim query As New Exact.Data.QueryBuilder(conn)
		query.Select = "g.ID, g.Level, g.ColumnNr, g.Caption, g.CaptionID, g.ShowCount"
		query.From = "AlreTorListTotalGroups g"

		query.AppendWhereParameter("g.EasyListID", 1)

		' Sorting by level puts the grand total (level 0) first.
		query.OrderBy = "g.Level"

		Return conn.Query(query, EasyListID.Value)
	End Function

End Class
