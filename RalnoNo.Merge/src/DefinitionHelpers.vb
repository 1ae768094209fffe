' Loads a merge definition and its child configuration from the database into one Definition
' object graph, and checks whether the current user may use it. GetDefinition reads the header
' row, then calls a fixed sequence of private readers. Each reader runs a QueryBuilder query keyed
' on the definition ID and adds typed objects to lists on the same Definition. Every reader maps
' result columns through a private enum whose member order must match its select list, because the
' enum value is used as the column index. Columns are read first, because the output format and
' list readers look up definition columns by ID and reuse those same Column instances.
Imports RalnoNo.Actions
Imports Exact.Core
Imports Exact.Data

Public Module DefinitionHelpers

	''' <summary>
	''' Returns Nothing when no ID is given or no header row exists; otherwise it builds the
	''' Definition and fills its child collections. The two Do... flags decide whether template and
	''' fixed attachment file contents are requested, and IsClassic decides whether output format
	''' owner fields are copied.
	''' </summary>
	Public Function GetDefinition(DefinitionID As Object, ByRef conn As EDLConnection, DoReadTemplateDocument As Boolean, DoReadFixedAttachmentDocument As Boolean, Optional IsClassic As Boolean = False) As Definition
		If DefinitionID Is Nothing Then Return Nothing

		Dim qb As New QueryBuilder(conn)
		' The combined order of the three AppendSelect calls must stay in step with
		' DefinitionFields, since objDef is indexed by that enum's positions.
		qb.AppendSelect("ID, HID, Title, Description, Status, SQLQuerySelect, SQLQueryFrom, SQLQueryWhere, SQLQueryOrderBy")
		qb.AppendSelect("TemplateDocumentID, NewPagePerRecord, RunInBackgroundJob")
		qb.AppendSelect("SkipAttachments, SkipPreview, SkipResult, Connection")
		qb.AppendFrom("RalnoNoDefs")
		qb.AppendWhereParameter("ID", 1)
		' This result is indexed with a single index below, so it is read as one row whose fields
		' follow DefinitionFields order.
		Dim objDef = conn.Query(qb, DefinitionID, CType(32, EDLQueryOptions), Nothing, -1)
		If objDef Is Nothing Then Return Nothing
		Dim RetVal As New Definition
		With RetVal
			.ID = objDef(DefinitionHelpers.DefinitionFields.ID)
			.HID = objDef(DefinitionHelpers.DefinitionFields.HID)
			.Title = objDef(DefinitionHelpers.DefinitionFields.Title)
			.Description = objDef(DefinitionHelpers.DefinitionFields.Description)
			.StatusAsString = objDef(DefinitionHelpers.DefinitionFields.Status)
			.Connection = objDef(DefinitionHelpers.DefinitionFields.Connection)
			.SQLQuery_Select = objDef(DefinitionHelpers.DefinitionFields.SQLQuerySelect)
			.SQLQuery_From = objDef(DefinitionHelpers.DefinitionFields.SQLQueryFrom)
			.SQLQuery_Where = objDef(DefinitionHelpers.DefinitionFields.SQLQueryWhere)
			.SQLQuery_OrderBy = objDef(DefinitionHelpers.DefinitionFields.SQLQueryOrderBy)
			' Reset to empty on every load; nothing read here fills it.
			.SQLQuery_WhereFromSelection = String.Empty

			.NewPagePerRecord = objDef(DefinitionHelpers.DefinitionFields.NewPagePerRecord)
			.RunInBackgroundJob = objDef(DefinitionHelpers.DefinitionFields.RunInBackgroundJob)

			.SkipAttachments = True
			.SkipPreview = objDef(DefinitionHelpers.DefinitionFields.SkipPreview)
			.SkipResult = objDef(DefinitionHelpers.DefinitionFields.SkipResult)
		End With

		' Order matters: ReadColumns must run before ReadOutputFormats and ReadLists, which
		' resolve column IDs against def.Columns and would find nothing if it were still empty.
		' The template ID comes from the header row rather than from another query.
		ReadColumns(RetVal, conn)
		ReadTemplateDocument(RetVal, conn, objDef(DefinitionHelpers.DefinitionFields.TemplateDocumentID), DoReadTemplateDocument)
		ReadFixedAttachments(RetVal, conn, DoReadFixedAttachmentDocument)
		ReadSecurity(RetVal, conn)
		ReadSelectionFields(RetVal, conn)
		ReadOutputFormats(RetVal, conn, IsClassic)
		ReadActions(RetVal, conn)
		ReadLists(RetVal, conn)
		ReadCharts(RetVal, conn)
		ReadEnvVars(RetVal, conn)
		ReadIntegrationButtons(RetVal, conn)
		Return RetVal
	End Function

	''' <summary>
	''' Positions match the select list in GetDefinition, with ID at 0 and Connection at 15. Adding
	''' a member or a column on only one side shifts every later field.
	''' </summary>
	Private Enum DefinitionFields
		ID
		HID
		Title
		Description
		Status
		SQLQuerySelect
		SQLQueryFrom
		SQLQueryWhere
		SQLQueryOrderBy
		TemplateDocumentID
		NewPagePerRecord
		RunInBackgroundJob
		SkipAttachments
		SkipPreview
		SkipResult
		Connection
	End Enum

	''' <summary>
	''' Replaces def.Columns with the definition's columns, ordered by the underlying column name.
	''' Each Column takes its display name from Alias and keeps the database name in
	''' OriginalColumnName.
	''' </summary>
	Private Sub ReadColumns(ByRef def As Definition, ByRef conn As EDLConnection)
		def.Columns = New List(Of Column)
		Dim qb As New QueryBuilder(conn)
		qb.Select = "Alias, FormattingOptions, ColumnName, ID, BinaryType, BinaryAction, PreventDoubleSpacing, IntegerType"
		qb.From = "RalnoNoDefColumns"
		qb.AppendWhereParameter("DefID", 1)
		qb.OrderBy = "ColumnName"
		' The result is two-dimensional: the first index is the row and the second is the
		' ColumnFields position.
		Dim objDefColumns = conn.Query(qb, def.ID, CType(0, EDLQueryOptions), Nothing, -1)

		If objDefColumns IsNot Nothing Then
			For x As Integer = 0 To UBound(objDefColumns)
				' Normalises the binary settings before the Column is built. A column without a
				' binary type never carries a binary action, so (null, "I") becomes (null, null).
				' A document column with no stored action gets "I", so ("D", null) becomes ("D",
				' "I").
				If objDefColumns(x, ColumnFields.BinaryType) Is Nothing Then
					objDefColumns(x, ColumnFields.BinaryAction) = Nothing
				ElseIf objDefColumns(x, ColumnFields.BinaryAction) Is Nothing AndAlso objDefColumns(x, ColumnFields.BinaryType) = "D" Then
					'For backwards compatibility if binaryaction is null for a document than assume I 
					objDefColumns(x, ColumnFields.BinaryAction) = "I"
				End If

				def.Columns.Add(New Column With {.FormattingOptionAsString = objDefColumns(x, ColumnFields.FormattingOption), .ColumnName = objDefColumns(x, ColumnFields.Alias), .OriginalColumnName = objDefColumns(x, ColumnFields.ColumnName), .ID = objDefColumns(x, ColumnFields.ID), .BinaryAction = objDefColumns(x, ColumnFields.BinaryAction), .BinaryType = objDefColumns(x, ColumnFields.BinaryType), .PreventDoubleSpacing = objDefColumns(x, ColumnFields.PreventDoubleSpacing), .IntegerType = objDefColumns(x, ColumnFields.IntegerType)})
			Next
		End If
	End Sub

	''' <summary>
	''' Order matches the select list in ReadColumns; FormattingOption is the FormattingOptions
	''' column.
	''' </summary>
	Private Enum ColumnFields
		[Alias]
		FormattingOption
		ColumnName
		ID
		BinaryType
		BinaryAction
		PreventDoubleSpacing
		IntegerType
	End Enum

	''' <summary>
	''' Public, so a caller can load the template for a definition it already holds. It does nothing
	''' when def.TemplateDocument is already set, so a loaded template is never replaced. It leaves
	''' the template Nothing when no ID is given or no matching attachment row exists.
	''' </summary>
	Public Sub ReadTemplateDocument(ByRef def As Definition, ByRef conn As EDLConnection, TemplateDocumentID As Object, ReadBlob As Boolean)
		If def.TemplateDocument Is Nothing Then
			def.TemplateDocument = Nothing
			If TemplateDocumentID IsNot Nothing Then
				'Read template from BacoDiscussions and Attachments
				Dim qb As New QueryBuilder(conn)
				With qb
					.Select = "bd.ID, bd.HID, bd.Subject, a.AttachmentFileName, a.AttachmentFileExtension"
					' When the blob is not wanted, a literal null column is selected instead,
					' keeping Document at the same position so TemplateDocumentFields still lines
					' up.
					If ReadBlob Then
						.AppendSelect("a.Attachment")
					Else
						.AppendSelect("null as Attachment")
					End If
					.From = "BacoDiscussions bd"
					.AppendFrom(CType(0, JoinType), "BacoDiscussionFixedTypes t", "t.TypeID = bd.Type")
					.AppendFrom(CType(0, JoinType), "Attachments a", "a.Entity = bd.ID and a.EntityType = 2 and ((a.VersionID is null and bd.Version is null) or a.VersionID = bd.Version)")
					.AppendWhereParameter("bd.ID", 1)
					' Only attachments whose extension is in the supported template list are
					' returned, so a discussion holding only other files yields no rows and no
					' template.
					.AppendWhere("a.AttachmentFileExtension", CType(8, Operators), CType(RalnoNo.General.Enums.GetSupportedTemplateFileExtensions, Object()))
					.AppendOrderBy("a.AttachmentFileName")
				End With

				' One row per attachment, with the discussion fields repeated on each row.
				Dim obj = conn.Query(qb, TemplateDocumentID, CType(0, EDLQueryOptions), Nothing, -1)
				If obj Is Nothing Then Exit Sub
				def.TemplateDocument = New TemplateDocument

				Dim alAttachment As New List(Of TemplateAttachment)
				With def.TemplateDocument
					' The header is taken from the first row. Every row, the first included,
					' becomes one TemplateAttachment, in file name order.
					.ID = obj(0, TemplateDocumentFields.ID)
					.HID = obj(0, TemplateDocumentFields.HID)
					.Title = obj(0, TemplateDocumentFields.Title)
					For x As Integer = 0 To UBound(obj)
						Dim ta As New TemplateAttachment
						ta.FileName = obj(x, TemplateDocumentFields.FileName)
						ta.Extension = obj(x, TemplateDocumentFields.Extension)
						If ReadBlob Then ta.Document = obj(x, TemplateDocumentFields.Document) Else ta.Document = Nothing
						alAttachment.Add(ta)
					Next
					.AttachmentList = alAttachment
				End With
			End If
		End If
	End Sub

	Private Enum TemplateDocumentFields
		ID
		HID
		Title
		FileName
		Extension
		Document
	End Enum

	''' <summary>
	''' Fills the role and function IDs that restrict use of the definition. A list is assigned only
	''' when rows exist, so with no rows the property keeps whatever the Definition already held;
	''' IsValidUserRoleAndLevel treats Nothing and empty alike.
	''' </summary>
	Private Sub ReadSecurity(ByRef def As Definition, ByRef conn As EDLConnection)
		Dim qb As New QueryBuilder(conn)
		qb.Select = "RoleID"
		qb.From = "RalnoNoDefSecRoles"
		qb.AppendWhereParameter("DefID", 1)
		' Read with a single index per row, one RoleID value each.
		Dim objRoles = conn.Query(qb, def.ID, CType(32, EDLQueryOptions), Nothing, -1)
		If objRoles IsNot Nothing Then
			def.SecurityRoles = New List(Of Integer)
			For x As Integer = 0 To UBound(objRoles)
				def.SecurityRoles.Add(objRoles(x))
			Next
		End If

		' A fresh builder is needed because the previous one already carries the roles table and
		' its parameter.
		qb = New QueryBuilder(conn)
		qb.Select = "FunctionID"
		qb.From = "RalnoNoDefSecFuncs"
		qb.AppendWhereParameter("DefID", 1)
		Dim objFunctions = conn.Query(qb, def.ID, CType(32, EDLQueryOptions), Nothing, -1)
		If objFunctions IsNot Nothing Then
			def.SecurityFunctions = New List(Of Integer)
			For x As Integer = 0 To UBound(objFunctions)
				def.SecurityFunctions.Add(objFunctions(x))
			Next
		End If
	End Sub

	''' <summary>
	''' Replaces def.SelectionFields with the definition's fields in display order. A second pass
	''' then points each field's LinkToSelection at another field of the same definition.
	''' </summary>
	Private Sub ReadSelectionFields(ByRef def As Definition, ByRef conn As EDLConnection)
		def.SelectionFields = New List(Of SelectionField)
		Dim qb As New QueryBuilder(conn)
		qb.Select = "ID, DisplayOrder, Topic, Caption, CaptionTermID, SelectionCriteria, SelectionValues, ColumnName, Enabled"
		qb.From = "RalnoNoDefSelection"
		qb.AppendWhereParameter("DefID", 1)
		qb.OrderBy = "DisplayOrder"
		Dim objSelectionFields = conn.Query(qb, def.ID, CType(0, EDLQueryOptions), Nothing, -1)

		If objSelectionFields IsNot Nothing Then
			For x As Integer = 0 To UBound(objSelectionFields)
				def.SelectionFields.Add(New SelectionField With {.SelectionValuesAsString = objSelectionFields(x, SelectionFields.SelectionValues), .TopicAsDatabaseChar = objSelectionFields(x, SelectionFields.Topic), .ID = objSelectionFields(x, SelectionFields.ID), .DisplayOrder = objSelectionFields(x, SelectionFields.DisplayOrder), .Caption = objSelectionFields(x, SelectionFields.Caption), .CaptionID = objSelectionFields(x, SelectionFields.CaptionTermID), .SelectionCriteria = objSelectionFields(x, SelectionFields.SelectionCriteria), .ColumnName = objSelectionFields(x, SelectionFields.ColumnName), .Enabled = objSelectionFields(x, SelectionFields.Enabled)})
			Next

			' This query returns only pairs: column 0 is the field's own ID and column 1 is the ID
			' it links to.
			qb = New QueryBuilder(conn)
			qb.Select = "ID, LinkToSelectionID"
			qb.From = "RalnoNoDefSelection"
			qb.AppendWhereParameter("DefID", 1)
			qb.AppendWhere("LinkToSelectionID", CType(10, Operators), Nothing)
			qb.OrderBy = "DisplayOrder"
			objSelectionFields = conn.Query(qb, def.ID, CType(0, EDLQueryOptions), Nothing, -1)
			If objSelectionFields IsNot Nothing Then
				For linkIndex As Integer = 0 To UBound(objSelectionFields)
					' SingleOrDefault throws if two loaded fields share an ID. A link is set only
					' when both the field and its target were loaded in the first pass, so a link
					' to an ID outside this definition is ignored.
					Dim ClassicSelectionField As SelectionField = def.SelectionFields.SingleOrDefault(Function(ByVal x As SelectionField) x.ID = objSelectionFields(linkIndex, 0))
					If ClassicSelectionField IsNot Nothing Then
						Dim LinkedClassicSelectionField As SelectionField = def.SelectionFields.SingleOrDefault(Function(ByVal x As SelectionField) x.ID = objSelectionFields(linkIndex, 1))
						If LinkedClassicSelectionField IsNot Nothing Then
							ClassicSelectionField.LinkToSelection = LinkedClassicSelectionField
						End If
					End If
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Matches the first select list in ReadSelectionFields position by position.
	''' </summary>
	Private Enum SelectionFields
		ID
		DisplayOrder
		Topic
		Caption
		CaptionTermID
		SelectionCriteria
		SelectionValues
		ColumnName
		Enabled
	End Enum

	''' <summary>
	''' Replaces def.OutputFormats with one OutputFormat per row, in Format order. Save information
	''' is built only when SaveDocument is true; otherwise Document stays Nothing.
	''' </summary>
	Private Sub ReadOutputFormats(ByRef def As Definition, ByRef conn As EDLConnection, IsClassic As Boolean)
		def.OutputFormats = New List(Of OutputFormat)
		Dim qb As New QueryBuilder(conn)
		qb.AppendSelect("ID, Format, SaveDocument, DocumentName, DocumentSubject, DocumentType, ProjectNr, Assortment, ItemCode, Associate, Contact, SecurityLevel, Resource, IsDefault, DocumentTags, Version, Opportunity, Owner, OwnerType, OwnerTypeValue")
		qb.From = "RalnoNoDefFormats f"
		qb.AppendWhereParameter("DefID", 1)
		qb.OrderBy = "Format"
		Dim objFormats = conn.Query(qb, def.ID, CType(0, EDLQueryOptions), Nothing, -1)

		If objFormats IsNot Nothing Then
			For x As Integer = 0 To UBound(objFormats)
				Dim [of] As New OutputFormat
				With [of]
					.FormatDatabaseChar = objFormats(x, FormatFields.Format)
					.ID = objFormats(x, FormatFields.ID)
					.IsDefault = objFormats(x, FormatFields.IsDefault)
					If objFormats(x, FormatFields.SaveDocument) Then
						.Document = New OutputFormatSaveInformation
						With .Document
							.DocumentType = objFormats(x, FormatFields.DocumentType)
							.FileName = objFormats(x, FormatFields.DocumentName)
							.Subject = objFormats(x, FormatFields.DocumentSubject)
							' Each stored value is a column ID that is resolved to the matching
							' Column object already in def.Columns, so this depends on ReadColumns
							' having run. A null ID or an ID with no match gives Nothing.
							.Column_ProjectNr = GetDefinitionColumnForID(def, objFormats(x, FormatFields.ProjectNr))
							.Column_Assortment = GetDefinitionColumnForID(def, objFormats(x, FormatFields.Assortment))
							.Column_ItemCode = GetDefinitionColumnForID(def, objFormats(x, FormatFields.ItemCode))
							.Column_Associate = GetDefinitionColumnForID(def, objFormats(x, FormatFields.Associate))
							.Column_ContactID = GetDefinitionColumnForID(def, objFormats(x, FormatFields.Contact))
							.Column_SecurityLevel = GetDefinitionColumnForID(def, objFormats(x, FormatFields.SecurityLevel))
							.Column_Resource = GetDefinitionColumnForID(def, objFormats(x, FormatFields.Resource))
							.Column_Opportunity = GetDefinitionColumnForID(def, objFormats(x, FormatFields.Opportunity))
							.Version = objFormats(x, FormatFields.Version)
							' The stored tags are one text value, split into a list by SplitTags.
							.Tags = SplitTags(objFormats(x, FormatFields.DocumentTags))
							' Owner fields are copied only for classic callers; otherwise they
							' keep their defaults.
							If IsClassic Then
								.Owner = objFormats(x, FormatFields.Owner)
								.OwnerType = objFormats(x, FormatFields.OwnerType)
								.OwnerTypeValue = objFormats(x, FormatFields.OwnerTypeValue)
							End If
						End With
					Else
						.Document = Nothing
					End If
				End With
				def.OutputFormats.Add([of])
			Next
		End If
	End Sub

	''' <summary>
	''' Position order matches the select list in ReadOutputFormats, with Owner, OwnerType and
	''' OwnerTypeValue as the last three columns.
	''' </summary>
	Private Enum FormatFields As Integer
		ID
		Format
		SaveDocument
		DocumentName
		DocumentSubject
		DocumentType
		ProjectNr
		Assortment
		ItemCode
		Associate
		Contact
		SecurityLevel
		Resource
		IsDefault
		DocumentTags
		Version
		Opportunity
		Owner
		OwnerType
		OwnerTypeValue
	End Enum

	''' <summary>
	''' Linear search over def.Columns that returns the first column whose ID equals ColumnID,
	''' ignoring case, so "ab" matches a column with ID "AB". Returns Nothing for a null ID or when
	''' nothing matches.
	''' </summary>
	Private Function GetDefinitionColumnForID(ByRef def As Definition, ColumnID As String) As Column
		If ColumnID Is Nothing Then Return Nothing
		For Each Col As Column In def.Columns
			If String.Compare(Col.ID, ColumnID, True) = 0 Then
				Return Col
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Replaces def.Charts with the definition's charts ordered by name, each joined to its list to
	''' get ListName. A chart is kept only if it has at least one series row.
	''' </summary>
	Private Sub ReadCharts(ByRef def As Definition, ByRef conn As EDLConnection)
		def.Charts = New List(Of Chart)
		Dim qb As New QueryBuilder(conn)
		qb.AppendSelect("c.ID, c.ListID, l.Name as ListName, c.Name, c.Description, c.ChartType, c.LabelColumn, c.ColorColumn, c.MaxRows")
		qb.AppendSelect("c.Title, c.ShowLegend, c.LegendPosition, c.ShowDataLabels, c.DataLabelFormat, c.CategoryAxisTitle, c.ValueAxisTitle, c.Width, c.Height")
		qb.From = "RalnoNoDefCharts c"
		qb.AppendFrom(CType(0, JoinType), "RalnoNoDefLists l", "l.ID = c.ListID")
		qb.AppendWhereParameter("c.DefID", 1)
		qb.AppendOrderBy("c.Name")
		Dim objCharts = conn.Query(qb, def.ID, CType(0, EDLQueryOptions), Nothing, -1)
		If objCharts IsNot Nothing Then
			' The series query is built once and run for each chart, with that chart's ID as the
			' parameter.
			Dim qbSeries = New QueryBuilder(conn)
			qbSeries.Select = "ID, ColumnAlias, Caption, DisplayOrder, Color"
			qbSeries.From = "RalnoNoDefChartSeries"
			qbSeries.AppendWhereParameter("ChartID", 1)
			qbSeries.AppendOrderBy("DisplayOrder, ColumnAlias")

			For x As Integer = 0 To UBound(objCharts)
				Dim chart As New Chart
				With chart
					' IDs are stored as strings; this chart ID string is what the series query
					' receives.
					.ID = objCharts(x, ChartFields.ID).ToString
					.ListID = objCharts(x, ChartFields.ListID).ToString
					.ListName = objCharts(x, ChartFields.ListName)
					.Name = objCharts(x, ChartFields.Name)
					.Description = objCharts(x, ChartFields.Description)
					.ChartType = objCharts(x, ChartFields.ChartType)
					.LabelColumn = objCharts(x, ChartFields.LabelColumn)
					.ColorColumn = objCharts(x, ChartFields.ColorColumn)
					.MaxRows = objCharts(x, ChartFields.MaxRows)
					.Title = objCharts(x, ChartFields.Title)
					.ShowLegend = objCharts(x, ChartFields.ShowLegend)
					.LegendPosition = objCharts(x, ChartFields.LegendPosition)
					.ShowDataLabels = objCharts(x, ChartFields.ShowDataLabels)
					.DataLabelFormat = objCharts(x, ChartFields.DataLabelFormat)
					.CategoryAxisTitle = objCharts(x, ChartFields.CategoryAxisTitle)
					.ValueAxisTitle = objCharts(x, ChartFields.ValueAxisTitle)
					.Width = objCharts(x, ChartFields.Width)
					.Height = objCharts(x, ChartFields.Height)
				End With

				Dim objChartSeries = conn.Query(qbSeries, chart.ID, CType(0, EDLQueryOptions), Nothing, -1)
				If objChartSeries IsNot Nothing Then
					For seriesIndex As Integer = 0 To UBound(objChartSeries)
						chart.Series.Add(New ChartSeries With {.ID = objChartSeries(seriesIndex, ChartSeriesFields.ID).ToString,
										 .ColumnAlias = objChartSeries(seriesIndex, ChartSeriesFields.ColumnAlias),
										 .Caption = objChartSeries(seriesIndex, ChartSeriesFields.Caption),
										 .DisplayOrder = objChartSeries(seriesIndex, ChartSeriesFields.DisplayOrder),
										 .Color = objChartSeries(seriesIndex, ChartSeriesFields.Color)})
					Next
				End If

				If chart.Series.Count > 0 Then
					def.Charts.Add(chart)
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Order matches both AppendSelect calls in ReadCharts taken together; ListName is the aliased
	''' column from the joined list table.
	''' </summary>
	Private Enum ChartFields
		ID
		ListID
		ListName
		Name
		Description
		ChartType
		LabelColumn
		ColorColumn
		MaxRows
		Title
		ShowLegend
		LegendPosition
		ShowDataLabels
		DataLabelFormat
		CategoryAxisTitle
		ValueAxisTitle
		Width
		Height
	End Enum

	Private Enum ChartSeriesFields
		ID
		ColumnAlias
		Caption
		DisplayOrder
		Color
	End Enum

	''' <summary>
	''' Replaces def.Lists with the definition's lists ordered by name. For each list it loads the
	''' list's columns and its links to definition columns. A list that returns no column rows is
	''' skipped and not added.
	''' </summary>
	Private Sub ReadLists(ByRef def As Definition, ByRef conn As EDLConnection)
		def.Lists = New List(Of List)
		Dim qbLists As New QueryBuilder(conn)
		qbLists.AppendSelect("ID, Name, Description, SQLQuerySelect, SQLQueryFrom, SQLQueryWhere, SQLQueryOrderBy, UseNoData, Connection")
		qbLists.From = "RalnoNoDefLists"
		qbLists.AppendWhereParameter("DefID", 1)
		qbLists.OrderBy = "Name"
		Dim objLists = conn.Query(qbLists, def.ID, CType(0, EDLQueryOptions), Nothing, -1)
		If objLists IsNot Nothing Then
			' Both child queries are built once and reused for each list, with that list's ID as
			' the parameter.
			Dim qbColumns As New QueryBuilder(conn)
			qbColumns.Select = "ID, Alias, ColumnName, DataType, FormattingOptions, BinaryType, BinaryAction, PreventDoubleSpacing"
			qbColumns.From = "RalnoNoDefListColumns"
			qbColumns.AppendWhereParameter("ListID", 1)
			qbColumns.OrderBy = "Alias"

			Dim qbListSelection As New QueryBuilder(conn)
			qbListSelection.Select = "ID, DefColumnID, ListColumnID"
			qbListSelection.From = "RalnoNoDefListSelection"
			qbListSelection.AppendWhereParameter("ListID", 1)

			For x As Integer = 0 To UBound(objLists)
				Dim objListColumns = conn.Query(qbColumns, objLists(x, ListFields.ID), CType(0, EDLQueryOptions), Nothing, -1)
				If objListColumns IsNot Nothing Then
					Dim lst As New List
					With lst
						.ID = objLists(x, ListFields.ID)
						.Name = objLists(x, ListFields.Name)
						.Description = objLists(x, ListFields.Description)
						.UseNoData = objLists(x, ListFields.UseNoData)
						.SQLQuery_Select = objLists(x, ListFields.SQLQuerySelect)
						.SQLQuery_From = objLists(x, ListFields.SQLQueryFrom)
						.SQLQuery_Where = objLists(x, ListFields.SQLQueryWhere)
						.SQLQuery_OrderBy = objLists(x, ListFields.SQLQueryOrderBy)
						.Connection = objLists(x, ListFields.Connection)

						.Columns = New List(Of Column)
						For cIndex As Integer = 0 To UBound(objListColumns)
							.Columns.Add(New Column With {.FormattingOptionAsString = objListColumns(cIndex, ListColumnFields.FormattingOptions),
										 .ColumnName = objListColumns(cIndex, ListColumnFields.Alias),
										 .OriginalColumnName = objListColumns(cIndex, ListColumnFields.ColumnName),
										 .BinaryAction = objListColumns(cIndex, ListColumnFields.BinaryAction),
										 .BinaryType = objListColumns(cIndex, ListColumnFields.BinaryType),
										 .ID = objListColumns(cIndex, ListColumnFields.ID),
										 .PreventDoubleSpacing = objListColumns(cIndex, ListColumnFields.PreventDoubleSpacing)})
						Next

						'Read the link between list and definition
						Dim objListSelectionFields = conn.Query(qbListSelection, objLists(x, ListFields.ID), CType(0, EDLQueryOptions), Nothing, -1)
						' Each link row names one definition column and one list column by ID.
						' Both are found by a case-insensitive match, and the link is kept only if
						' both exist.
						If objListSelectionFields IsNot Nothing Then
							For selectionIndex As Integer = 0 To UBound(objListSelectionFields)
								Dim defColumn As Column = Nothing
								For Each Col As Column In def.Columns
									If String.Compare(Col.ID, objListSelectionFields(selectionIndex, ListSelectionFields.DefColumnID), True) = 0 Then
										defColumn = Col
										Exit For
									End If
								Next
								Dim ListColumn As Column = Nothing
								For Each Col As Column In .Columns
									If String.Compare(Col.ID, objListSelectionFields(selectionIndex, ListSelectionFields.ListColumnID), True) = 0 Then
										ListColumn = Col
										Exit For
									End If
								Next
								If defColumn IsNot Nothing AndAlso ListColumn IsNot Nothing Then
									' The link list is created only when the first valid link for
									' this list is found.
									If .ListSelectionFields Is Nothing Then .ListSelectionFields = New List(Of ListSelectionField)
									Dim lsf As New ListSelectionField
									With lsf
										.ID = objListSelectionFields(selectionIndex, ListSelectionFields.ID)
										.DefinitionColumn = defColumn
										' Sets the flag on the shared Column instance from
										' def.Columns, so it is visible wherever that definition
										' column is used.
										.DefinitionColumn.InUseAsParamToList = True
										.ListColumn = ListColumn
									End With
									.ListSelectionFields.Add(lsf)
								End If
							Next
						End If
					End With
					def.Lists.Add(lst)
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Matches the qbLists select order.
	''' </summary>
	Private Enum ListFields
		ID
		Name
		Description
		SQLQuerySelect
		SQLQueryFrom
		SQLQueryWhere
		SQLQueryOrderBy
		UseNoData
		Connection
	End Enum

	''' <summary>
	''' Matches the qbColumns select order; ID comes first here, unlike ColumnFields where Alias
	''' comes first.
	''' </summary>
	Private Enum ListColumnFields
		ID
		[Alias]
		ColumnName
		DataType
		FormattingOptions
		BinaryType
		BinaryAction
		PreventDoubleSpacing
	End Enum

	''' <summary>
	''' Matches the qbListSelection select order.
	''' </summary>
	Private Enum ListSelectionFields
		ID
		DefColumnID
		ListColumnID
	End Enum

	''' <summary>
	''' Replaces def.EnvVars with the employee field settings, ordered by Level and then ColumnName.
	''' </summary>
	Private Sub ReadEnvVars(ByRef def As Definition, ByRef conn As EDLConnection)
		def.EnvVars = New List(Of EnvVar)
		Dim qb As New QueryBuilder(conn)
		qb.AppendSelect("Level, ColumnName, DisplayName, DisplayNameTermID, InUse")
		qb.From = "RalnoNoDefEmployeeFields"
		qb.AppendWhereParameter("DefID", 1)
		qb.OrderBy = "Level, ColumnName"
		Dim objEnvVars = conn.Query(qb, def.ID, CType(0, EDLQueryOptions), Nothing, -1)
		If objEnvVars IsNot Nothing Then
			For x As Integer = 0 To UBound(objEnvVars)
				Dim ev As New EnvVar
				With ev
					.LevelAsDatabaseChar = objEnvVars(x, EnvVarFields.Level)
					.ColumnName = objEnvVars(x, EnvVarFields.ColumnName)
					.DisplayName = objEnvVars(x, EnvVarFields.DisplayName)
					.DisplayNameTermID = objEnvVars(x, EnvVarFields.DisplayNameTermID)
					.InUse = objEnvVars(x, EnvVarFields.InUse)
				End With
				def.EnvVars.Add(ev)
			Next
		End If
	End Sub

	Private Enum EnvVarFields
		Level
		ColumnName
		DisplayName
		DisplayNameTermID
		InUse
	End Enum

	''' <summary>
	''' Replaces def.SynergyIntegration with one IntegrationButton per page definition row of this
	''' definition. The integration page and the supported page are joined in to get the page name.
	''' </summary>
	Private Sub ReadIntegrationButtons(ByRef def As Definition, ByRef conn As EDLConnection)
		def.SynergyIntegration = New List(Of IntegrationButton)
		Dim qb As New QueryBuilder(conn)
		qb.AppendSelect("asp.PageName, ip.Caption, ip.CaptionTermID, ip.ButtonType, ip.DisplayCriteria, ipd.DefColumnName, ip.ID, ip.ShowAsButtons, ipd.DefColumnType, ip.MyWorkflow, ip.SaveRequestFirst")
		qb.AppendFrom("RalnoNoIntegrationPageDefs ipd")
		qb.AppendFrom(CType(0, JoinType), "RalnoNoIntegrationPages ip", "ipd.IntegrationID = ip.ID")
		qb.AppendFrom(CType(0, JoinType), "RalnoNoASPXSupported asp", "ip.PageID = asp.ID")
		qb.AppendWhereParameter("DefID", 1)
		Dim objIBs = conn.Query(qb, def.ID, CType(0, EDLQueryOptions), Nothing, -1)
		If objIBs IsNot Nothing Then
			For x As Integer = 0 To UBound(objIBs)
				Dim ib As New IntegrationButton
				With ib
					.PageName = objIBs(x, IntegrationButtonFields.PageName)
					.Caption = objIBs(x, IntegrationButtonFields.Caption)
					.CaptionTermID = objIBs(x, IntegrationButtonFields.CaptionTermID)
					.ButtonType = objIBs(x, IntegrationButtonFields.ButtonType)
					.DisplayCriteria = objIBs(x, IntegrationButtonFields.DisplayCriteria)
					.DefColumnName = objIBs(x, IntegrationButtonFields.DefColumnName)
					.DefColumnType = objIBs(x, IntegrationButtonFields.DefColumnType)
					' ReferenceID receives ip.ID, the seventh selected column.
					.ReferenceID = objIBs(x, IntegrationButtonFields.ReferenceID)
					' Buttons of type "D" never show as buttons, whatever the stored ShowAsButtons
					' value is.
					If .ButtonType = "D" Then
						.ShowAsButtons = False
					Else
						.ShowAsButtons = objIBs(x, IntegrationButtonFields.ShowAsButtons)
					End If
					.MyWorkflow = objIBs(x, IntegrationButtonFields.MyWorkflow)
					.SaveRequestFirst = objIBs(x, IntegrationButtonFields.SaveRequestFirst)
				End With
				def.SynergyIntegration.Add(ib)
			Next
		End If
	End Sub

	''' <summary>
	''' Order follows the select list in ReadIntegrationButtons, where ip.ID sits at the ReferenceID
	''' position between DefColumnName and ShowAsButtons.
	''' </summary>
	Private Enum IntegrationButtonFields
		PageName
		Caption
		CaptionTermID
		ButtonType
		DisplayCriteria
		DefColumnName
		ReferenceID
		ShowAsButtons
		DefColumnType
		MyWorkflow
		SaveRequestFirst
	End Enum

	''' <summary>
	''' Adds one FixedAttachment for each stored row, in modification order, whose discussion
	''' document exists and yields at least one attachment file. def.FixedAttachments is created
	''' only when the first entry is added.
	''' </summary>
	Private Sub ReadFixedAttachments(ByRef def As Definition, ByRef conn As EDLConnection, DoReadFixedAttachmentDocument As Boolean)
		Dim qb As New QueryBuilder(conn)
		qb.Select = "ID, DocumentID, AttachmentType, AttachmentMergeType"
		qb.From = "RalnoNoDefFixedAttachments"
		qb.AppendWhereParameter("DefID", 1)
		qb.OrderBy = "sysmodified"
		Dim objFAs = conn.Query(qb, def.ID, CType(0, EDLQueryOptions), Nothing, -1)
		If objFAs Is Nothing Then Exit Sub

		' Fetches the discussion header (ID, HID, Subject) for one fixed attachment, limited to a
		' single row.
		Dim qbDoc As New QueryBuilder(conn)
		qbDoc.Top = 1
		qbDoc.Select = "ID, HID, Subject"
		qbDoc.From = "Bacodiscussions"
		qbDoc.AppendWhereParameter("ID", 1)

		' Used for merge type "M": the discussion's attachments, filtered to supported template
		' extensions.
		Dim qbFA As New QueryBuilder(conn)
		With qbFA
			.Select = "AttachmentFileName, AttachmentFileExtension, Attachment"
			If DoReadFixedAttachmentDocument Then .AppendSelect("Attachment") Else .AppendSelect("NULL as Attachment")
			.From = "Attachments"
			.AppendWhereParameter("Entity", 1)
			.AppendWhere("EntityType", 2)
			.AppendWhere("AttachmentFileExtension", CType(8, Operators), CType(RalnoNo.General.Enums.GetSupportedTemplateFileExtensions, Object()))
			.OrderBy = "AttachmentFileName"
		End With

		' Used for merge type "F": all attachments of the discussion, with no extension filter.
		Dim qbDocument As New QueryBuilder(conn)
		With qbDocument
			.Select = "AttachmentFileName, AttachmentFileExtension, Attachment"
			If DoReadFixedAttachmentDocument Then .AppendSelect("Attachment") Else .AppendSelect("NULL as Attachment")
			.From = "Attachments"
			.AppendWhereParameter("Entity", 1)
			.AppendWhere("EntityType", 2)
			.OrderBy = "AttachmentFileName"
		End With

		For x As Integer = 0 To UBound(objFAs)
			' The header is indexed with a single index, as one row in
			' FixedAttachmentDocumentFields order; a missing discussion skips this row.
			Dim objDocument = conn.Query(qbDoc, objFAs(x, FixedAttachmentFields.DocumentID), CType(32, EDLQueryOptions), Nothing, -1)
			If objDocument Is Nothing Then Continue For

			Dim objAttachments = Nothing
			' Any merge type other than "M" or "F" leaves objAttachments as Nothing, so the row is
			' skipped.
			If objFAs(x, FixedAttachmentFields.AttachmentMergeType) = "M" Then
				objAttachments = conn.Query(qbFA, objDocument(FixedAttachmentDocumentFields.ID), CType(0, EDLQueryOptions), Nothing, -1)
			ElseIf objFAs(x, FixedAttachmentFields.AttachmentMergeType) = "F" Then
				objAttachments = conn.Query(qbDocument, objDocument(FixedAttachmentDocumentFields.ID), CType(0, EDLQueryOptions), Nothing, -1)
			End If
			If objAttachments Is Nothing Then Continue For

			Dim fa As New FixedAttachment
			With fa
				.ID = objDocument(FixedAttachmentDocumentFields.ID)
				.HID = objDocument(FixedAttachmentDocumentFields.HID)
				.Title = objDocument(FixedAttachmentDocumentFields.Subject)
				.Attachments = New List(Of BinaryDocument)
				.AttachmentTypeAsString = objFAs(x, FixedAttachmentFields.AttachmentType)
				.AttachmentMergeTypeAsString = objFAs(x, FixedAttachmentFields.AttachmentMergeType)
				For y As Integer = 0 To UBound(objAttachments)
					Dim bd As New BinaryDocument
					With bd
						' Each BinaryDocument repeats the parent discussion's ID, HID and Subject;
						' only file name, extension and data differ per attachment.
						.ID = objDocument(FixedAttachmentDocumentFields.ID)
						.HID = objDocument(FixedAttachmentDocumentFields.HID)
						.Subject = objDocument(FixedAttachmentDocumentFields.Subject)
						.FileName = objAttachments(y, FixedAttachmentDocumentAttachmentFields.FileName)
						.Extension = objAttachments(y, FixedAttachmentDocumentAttachmentFields.Extension)
						' File data is copied only when the caller asked for fixed attachment
						' documents.
						If DoReadFixedAttachmentDocument Then
							.Data = objAttachments(y, FixedAttachmentDocumentAttachmentFields.Attachment)
						Else
							.Data = Nothing
						End If
						' Every fixed attachment file is tagged PDF, whatever its extension.
						.Format = Actions.Enums.DocumentFormat.PDF
					End With
					fa.Attachments.Add(bd)
				Next
			End With
			' A fixed attachment with no files is not added.
			If fa.Attachments.Count > 0 Then
				If def.FixedAttachments Is Nothing Then def.FixedAttachments = New List(Of FixedAttachment)
				def.FixedAttachments.Add(fa)
			End If
		Next
	End Sub

	''' <summary>
	''' Positions into the single header row returned by qbDoc.
	''' </summary>
	Private Enum FixedAttachmentDocumentFields
		ID
		HID
		Subject
	End Enum

	''' <summary>
	''' Positions into objAttachments rows: file name, extension and the first selected Attachment
	''' column.
	''' </summary>
	Private Enum FixedAttachmentDocumentAttachmentFields
		FileName
		Extension
		Attachment
	End Enum

	Private Enum FixedAttachmentFields
		ID
		DocumentID
		AttachmentType
		AttachmentMergeType
	End Enum

	''' <summary>
	''' Replaces def.Actions in ActionOrder. Columns are read by literal position following the
	''' select list: 0 ID, 1 Title, 2 Description, 3 ActionOrder, 4 Moment, 5 Assembly, 6 ClassName,
	''' 7 Params. Reordering the select therefore changes what each property receives.
	''' </summary>
	Private Sub ReadActions(ByRef def As Definition, ByRef conn As EDLConnection)
		def.Actions = New List(Of Action)
		Dim qb As New QueryBuilder(conn)
		qb.AppendSelect("ID, Title, Description, ActionOrder, Moment, Assembly, ClassName, Params")
		qb.From = "RalnoNoDefActions"
		qb.AppendWhereParameter("DefID", 1)
		qb.OrderBy = "ActionOrder"
		Dim objActions = conn.Query(qb, def.ID, CType(0, EDLQueryOptions), Nothing, -1)
		If objActions IsNot Nothing Then
			For x As Integer = 0 To UBound(objActions)
				def.Actions.Add(New Action With {.MomentAsDatabaseChar = objActions(x, 4), .ParamsAsString = objActions(x, 7), .ID = objActions(x, 0), .Title = objActions(x, 1), .Description = objActions(x, 2), .ActionOrder = objActions(x, 3), .Assembly = objActions(x, 5), .ClassName = objActions(x, 6)})
			Next
		End If
	End Sub

	''' <summary>
	''' Splits stored tags on carriage returns, drops pieces that are only whitespace and trims the
	''' rest. For "Red" &amp; vbCrLf &amp; " Blue" &amp; vbCrLf the pieces are "Red", vbLf &amp; "
	''' Blue" and vbLf; the last is dropped and the result is "Red", "Blue". Null or blank input
	''' gives an empty list, never Nothing.
	''' </summary>
	Private Function SplitTags(Tags As String) As List(Of String)
		If String.IsNullOrWhiteSpace(Tags) Then Return New List(Of String)
		Dim RetVal As New List(Of String)
		For Each tagItem As String In Tags.ToString.Split(CChar(vbCr))
			If Not String.IsNullOrWhiteSpace(tagItem) AndAlso tagItem <> " " AndAlso tagItem <> vbLf Then RetVal.Add(tagItem.Trim)
		Next
		Return RetVal
	End Function

	''' <summary>
	''' Returns True when there is no definition, or when it has neither role nor function
	''' restrictions. Otherwise the user must pass every listed role check and every listed function
	''' check, and the first failure returns False. For example, a definition with roles 5 and 7
	''' denies a user who is only in role 5.
	''' </summary>
	Public Function IsValidUserRoleAndLevel(ByRef Definition As Definition, ByRef env As Exact.Core.Environment) As Boolean
		If Definition Is Nothing Then Return True
		If (Definition.SecurityFunctions Is Nothing OrElse Definition.SecurityFunctions.Count = 0) AndAlso (Definition.SecurityRoles Is Nothing OrElse Definition.SecurityRoles.Count = 0) Then Return True
		If Definition.SecurityRoles IsNot Nothing AndAlso Definition.SecurityRoles.Count > 0 Then
			For Each Role As Integer In Definition.SecurityRoles
				If Not env.IsUserInRole(Role, "", "", 3) Then Return False
			Next
		End If
		If Definition.SecurityFunctions IsNot Nothing AndAlso Definition.SecurityFunctions.Count > 0 Then
			For Each FunctionID As Integer In Definition.SecurityFunctions
				If Not env.CheckFunction(FunctionID) Then Return False
			Next
		End If
		Return True
	End Function

End Module
