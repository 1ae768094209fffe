Imports RalnoNo.General
Imports Exact.Common
Imports Exact.Data
Imports Exact.Repository

Public Class RalnoNoDefSelection
	Inherits RalnoNoErcBase

	Private mSQLParserHelper As SQLParserHelpers = Nothing
	Private ReadOnly Property SQLParserHelper As SQLParserHelpers
		Get
			If mSQLParserHelper Is Nothing Then
				' The connection name is read from the parent definition only on first use and
				' then cached for this object's lifetime, so a later change of DefID does not
				' rebuild the helper.
				Dim DefName = DataHelper.SingleValue("RalnoNoDefs", "ID", Me("DefID"), "Connection")
				mSQLParserHelper = New SQLParserHelpers(env, CStr(DefName))
			End If
			Return mSQLParserHelper
		End Get
	End Property

	''' <summary>
	''' Routes validation per property and accepts any other property. For ColumnName, AndAlso means
	''' the data type check runs only after the column itself has proved queryable, so a bad column
	''' yields a single error.
	''' </summary>
	Public Overrides Function PerformValidate(PropName As String) As Boolean
		Select Case PropName
			Case "ColumnName"
				Return IsValidColumnName(PropName) AndAlso IsValidDataType(PropName)
			Case "SelectionValues"
				Return IsValidSelectionValues(PropName)
			Case "SelectionCriteria"
				Return IsValidSelectionCriteria(PropName)
			Case Else
				Return True
		End Select
	End Function

	Private Function IsValidColumnName(PropName As String) As Boolean
		' A column already listed in RalnoNoDefColumns for this definition is accepted without
		' running any query.
		If DataHelper.RecordExists("RalnoNoDefColumns", "DefID", Me("DefID"), "ColumnName", Me("ColumnName")) Then Return True

		Dim qb As New QueryBuilder(conn)
		qb.Select = "SQLQuerySelect, SQLQueryFrom, SQLQueryWhere, SQLQueryOrderBy"
		qb.From = "RalnoNoDefs"
		qb.AppendWhereParameter("ID", 1)
		qb.AppendWhere("SQLQuerySelect", CType(10, Operators), Nothing)
		' Res is indexed by position in the Select list: Res(1), Res(2) and Res(3) are the stored
		' From, Where and OrderBy parts, reused below with the select clause replaced by this one
		' column.
		Dim Res = conn.Query(qb, Me("DefID"), CType(32, EDLQueryOptions))
		If Res Is Nothing Then
			AddError(PropName, term.String(421039, "SQL Query is missing in Definition."))
			Return False
		End If

		Dim Query As String = ""
		Try
			Query = SQLParserHelper.BuildQuery("SELECT " & Me("ColumnName"), Res(1), Res(2), Res(3))
		Catch ex As Exception
			AddError(PropName, term.ConstructTerm(20006, "Invalid", 13207, "-Column name") & ": " & ex.Message)
			Return False
		End Try
		Try
			' The rebuilt query is actually run against the definition's tables, so a column that
			' parses but does not exist still fails here and its database message is added to the
			' error.
			conn.QueryUnsecure(Query, Nothing, CType(1024, EDLQueryOptions), Nothing, -1)
			Return True
		Catch ex As Exception
			AddError(PropName, term.ConstructTerm(20006, "Invalid", 13207, "-Column name") & ": " & ex.Message)
			Return False
		End Try
	End Function

	''' <summary>
	''' Works out which type group the column belongs to and checks it against the one the Topic
	''' demands. Without a Topic or a ColumnName there is nothing to compare, so it passes.
	''' </summary>
	Private Function IsValidDataType(PropName As String) As Boolean
		If Me("Topic") Is Nothing OrElse Me("ColumnName") Is Nothing Then Return True

		' The stored DataType of a known column is used when present; only unknown columns fall
		' back to executing the definition's query.
		Dim ColType As String = DataHelper.SingleValue("RalnoNoDefColumns", "DefID", Me("DefID"), "ColumnName", Me("ColumnName"), "DataType")
		If ColType Is Nothing Then
			Dim qb As New QueryBuilder(conn)
			qb.Select = "SQLQuerySelect, SQLQueryFrom, SQLQueryWhere, SQLQueryOrderBy"
			qb.From = "RalnoNoDefs"
			qb.AppendWhereParameter("ID", 1)
			qb.AppendWhere("SQLQuerySelect", CType(10, Operators), Nothing)
			Dim Res = conn.Query(qb, Me("DefID"), CType(32, EDLQueryOptions))
			If Res Is Nothing Then
				AddError(PropName, term.String(421039, "SQL Query is missing in Definition."))
				Return False
			End If

			Dim Query As String = ""
			Try

				Query = SQLParserHelper.BuildQuery("SELECT " & Me("ColumnName"), Res(1), Res(2), Res(3))
			Catch ex As Exception
				AddError(PropName, term.ConstructTerm(20006, "Invalid", 13207, "-Column name") & ": " & ex.Message)
				Return False
			End Try
			Try
				Dim resSel As Object = conn.QueryUnsecure(Query, Nothing, CType(1024, EDLQueryOptions), Nothing, -1)
				Dim ColInfo = New RalnoNoDefs.ColumnInfo
				ColInfo.ColumnName = Me("ColumnName")
				ColInfo.AliasName = Me("ColumnName")
				' The type name taken from the query result is turned into a group name through
				' ColumnInfo.DataTypeGroup, so it compares against the same strings as the stored
				' DataType.
				ColInfo.DataType = resSel(0, 1).Name
				ColType = ColInfo.DataTypeGroup
			Catch ex As Exception
				AddError(PropName, term.ConstructTerm(20006, "Invalid", 13207, "-Column name") & ": " & ex.Message)
				Return False
			End Try
		End If

		If Not IsValidDataType(PropName, ColType) Then
			AddError(PropName, term.String(421045, "The datatype of the selection field and the columnname do not match."))
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Maps each Topic code to the single type group it accepts; any code not listed requires
	''' "String". For example, Topic "G" passes only when colType is "Double", and Topic "D" only
	''' when it is "Boolean".
	''' </summary>
	Private Function IsValidDataType(PropName As String, colType As String) As Boolean
		Select Case Me("Topic")
			Case "0", "1", "7", "E", "9"
				Return colType = "String"
			Case "6", "8", "F", "H"
				Return colType = "Integer"
			Case "4", "2", "3", "5", "A"
				Return colType = "Guid"
			Case "B", "C"
				Return colType = "DateTime"
			Case "G"
				Return colType = "Double"
			Case "D"
				Return colType = "Boolean"
			Case Else
				Return colType = "String"
		End Select
	End Function

	Private Function IsValidSelectionValues(PropName As String) As Boolean
		' Only Topics "E" and "F" carry selection values; every other Topic, or an empty value,
		' passes unchecked.
		If Me("SelectionValues") Is Nothing OrElse (Me("Topic") <> "E" AndAlso Me("Topic") <> "F") Then Return True
		' Values are ';'-separated entries whose fields are ','-separated. For example,
		' "1,Open;2,Closed;" gives "1,Open", "2,Closed" and a trailing empty entry, which is
		' skipped.
		Dim items() As String = Split(Me("SelectionValues"), ";")

		For Each item As String In items
			If item.Length = 0 Then Continue For
			Dim row() As String = Split(item, ",")
			' For Topic "F" the first field of each entry must parse as an Integer, so "x,Open"
			' fails. For Topic "E" the entries are split but not checked.
			If Me("Topic") = "F" AndAlso Not Integer.TryParse(row(0), 0) Then
				AddError(PropName, term.ConstructTerm(20006, "Invalid", 8792, "-Selection", 421046, ":Value of selection values must be an integer."))
				Return False
			End If
		Next
		Return True
	End Function

	Private Function IsValidSelectionCriteria(PropName As String) As Boolean
		If Me("SelectionCriteria") Is Nothing OrElse Me("Topic") = "B" OrElse Me("Topic") = "C" OrElse Me("Topic") = "D" OrElse Me("Topic") = "E" OrElse Me("Topic") = "F" OrElse Me("Topic") = "G" Then Return True
		'Object en Singletables niet valideren
		Dim qb As New QueryBuilder(conn)
		' A Top 1 query over the Topic's base table, with the same joins, lets the filter refer to
		' joined columns such as humres or cicmpy fields. Running it proves the filter is valid
		' SQL without fetching much data.
		With qb
			.Top = 1
			.AppendWhere(Me("SelectionCriteria"))
			Select Case Me("Topic")
				Case "0", "1"
					.Select = "PrProject.ProjectNr"
					.From = "PRProject"
					.AppendFrom(JoinType.InnerJoin, "humres", "humres.res_id = prproject.Responsible")
					.AppendFrom(JoinType.InnerJoin, "DDTests dType", "prproject.Type=dType.Databasechar AND dType.tablename = N'PRProject' AND dType.FieldName=N'TYPE'")
					.AppendFrom(JoinType.InnerJoin, "DDTests dStatus", "prproject.STATUS=dStatus.Databasechar AND dStatus.tablename = N'PRProject' AND dStatus.FieldName=N'STATUS'")
					.AppendFrom(JoinType.LeftJoin, "cicmpy", "cicmpy.cmp_wwn = prproject.IDCustomer")
				Case "2", "3", "4"
					.Select = "c.cmp_wwn"
					.From = "cicmpy c"
					.AppendFrom(JoinType.InnerJoin, "DDTests d", "c.cmp_type=d.Databasechar AND d.TableName=N'cicmpy' AND d.FieldName=N'cmp_type'")
					.AppendFrom(JoinType.LeftJoin, "bedryf b", "c.administration = b.bedrnr")
				Case "5"
					.Select = "cicntp.cnt_id"
					.From = "cicntp"
				Case "6"
					.Select = "ItemAssortment.Assortment"
					.From = "ItemAssortment"
				Case "7"
					.Select = "Items.ItemCode"
					.From = "Items"
					.AppendFrom(JoinType.InnerJoin, "ItemAssortment", "Items.Assortment=ItemAssortment.Assortment")
				Case "8"
					.Select = "humres.res_id"
					.From = "humres"
					.AppendFrom(JoinType.InnerJoin, "ResourceTypes types", "humres.emp_type=types.Type")
					.AppendFrom(JoinType.InnerJoin, "ResourceStatus stats", "humres.emp_stat=stats.Status")
					.AppendFrom(JoinType.LeftJoin, "hrjbtl", "humres.job_title=hrjbtl.job_title")
					.AppendFrom(JoinType.InnerJoin, "bedryf", "humres.comp=bedryf.bedrnr")
				Case "9"
					.Select = "o.Code"
					.From = "Opportunities o"
					.AppendFrom(JoinType.InnerJoin, "humres h", "h.res_id=o.Owner")
					.AppendFrom(JoinType.InnerJoin, "cicmpy c", "c.cmp_wwn=o.AccountID")
					.AppendFrom(JoinType.InnerJoin, "ddtests d", "d.tablename=N'cicmpy' and d.fieldname=N'cmp_type' and d.Displaychar=c.cmp_type")
					.AppendFrom(JoinType.LeftJoin, "bedryf b", "b.bedrnr=o.Division")
					.AppendFrom(JoinType.LeftJoin, "OpportunitySources s", "s.ID=o.SourceID")
					.AppendFrom(JoinType.InnerJoin, "SalesCycleDefinitions sc", "sc.ID=o.SalesCycleID")
					.AppendFrom(JoinType.InnerJoin, "ddtests ds", "ds.tablename = N'opportunities' and ds.fieldname = N'DealStatus' AND ds.Displaychar=o.DealStatus")
				Case "A" 'Absences
					.Select = "absences.HID"
					.From = "absences"
					.AppendFrom(JoinType.LeftJoin, "humres", "absences.EmpID = humres.res_id")
					.AppendFrom(JoinType.InnerJoin, "absencetypes", "absencetypes.ID=absences.Type")
				' A Topic with no base query defined here is accepted without running the filter.
				Case Else
					Return True
			End Select
		End With
		Try
			' Any exception while executing the filter is reported as an invalid filter, with the
			' database message appended.
			conn.Query(qb, Nothing)
			Return True
		Catch ex As Exception
			AddError(PropName, term.ConstructTerm(20006, "Invalid", 1378, "-Filter") & ": " & ex.Message)
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes the row and closes the gap it leaves in DisplayOrder within the same definition. For
	''' example, deleting order 2 of 1..4 turns 3 and 4 into 2 and 3.
	''' </summary>
	Public Overrides Sub PerformDelete()
		If Me("ID") Is Nothing Then Exit Sub
		Dim tr As EDLTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)
		Try
			DataHelper.DeleteRecord("RalnoNoDefSelection", "ID", Me("ID"))
			Dim ub As New UpdateBuilder(conn)
			ub.Table = "RalnoNoDefSelection"
			' The set value is an expression on the column, so each matching row is decremented in
			' the database rather than being given a fixed number.
			ub.AppendSetField("DisplayOrder", "DisplayOrder-1")
			ub.AppendWhereParameter("DefID", 1)
			ub.AppendWhereParameter("DisplayOrder", Operators.Greater, 2)
			conn.Exec(ub, New Object() {Me("DefID"), Me("DisplayOrder")})
			tr.Commit()
		Catch ex As Exception
			tr.Rollback()
			Throw
		End Try
	End Sub

	Public Overrides Sub PerformProcess(EditMode As EREditMode)
		If Me("ID") Is Nothing Then Exit Sub
		If EditMode = EREditMode.emAdd Then
			' A new row goes to the end of its definition's list as max(DisplayOrder)+1, or 1 when
			' the definition has no rows yet.
			Dim DisplayOrder As Object = DataHelper.SingleValue("RalnoNoDefSelection", "DefID", Me("DefID"), "max(DisplayOrder)")
			If DisplayOrder Is Nothing Then DisplayOrder = 0
			DisplayOrder = DisplayOrder + 1
			Dim ub As New UpdateBuilder(conn)
			ub.Table = "RalnoNoDefSelection"
			ub.AppendSetValue("DisplayOrder", DisplayOrder)
			ub.AppendWhereParameter("ID", 1)
			conn.Exec(ub, Me("ID"))
		Else
			' On an edit, the other rows of the definition are renumbered 1, 2, 3... in their
			' current order, leaving a hole at this row's own DisplayOrder.
			Dim qb As New QueryBuilder(conn)
			qb.Select = "ID"
			qb.From = "RalnoNoDefSelection"
			qb.AppendWhereParameter("DefID", 1)
			qb.AppendWhereParameter("ID", Operators.NotEquals, 2)
			qb.OrderBy = "DisplayOrder"

			Dim Res = conn.Query(qb, New Object() {Me("DefID"), Me("ID")}, CType(2048, EDLQueryOptions))
			If Res IsNot Nothing Then
				Dim i As Integer = 1
				For r As Integer = 0 To UBound(Res, 1)
					' Skipping the number this row holds keeps it unique. For example, if the row
					' has order 2 and siblings A, B, C, they become A=1, B=3, C=4.
					If i = Me("DisplayOrder") Then i += 1
					Dim ub As New UpdateBuilder(conn)
					ub.Table = "RalnoNoDefSelection"
					ub.AppendSetValue("DisplayOrder", i)
					ub.AppendWhereParameter("ID", 1)
					conn.Exec(ub, Res(r))
					i += 1
				Next
			End If
		End If
	End Sub

	Public Overrides Function PerformDefault(PropName As String) As Object
		Return Nothing
	End Function
End Class

	Public Class RalnoNoDefListColumns
		Inherits RalnoNoErcBase

		Public Overrides Sub PerformDelete()
			' Rows of this type can never be deleted through the component; every call throws.
			Throw New Exception(term.String(421023, "Not allowed to delete the record using the business component."))
		End Sub

		Public Overrides Sub PerformProcess(EditMode As EREditMode)
			If Me("ID") Is Nothing Then Exit Sub
			If Me("DataType") Is Nothing Then Exit Sub
			' PreventDoubleSpacing is kept only for String columns; for any other type it is
			' cleared after each save.
			If Me("DataType") = "String" Then Exit Sub
			Dim ud As UpdateBuilder = New UpdateBuilder(conn)
			ud.Table = "RalnoNoDefListColumns"
			ud.AppendSetValue("PreventDoubleSpacing", 0)
			ud.AppendWhereParameter("ID", 1)
			' The extra condition limits the update to rows where the flag is currently 1, so rows
			' already at 0 are left alone.
			ud.AppendWhere("PreventDoubleSpacing", 1)
			conn.Exec(ud, Me("ID"))
		End Sub

		Public Overrides Function PerformValidate(PropName As String) As Boolean
			Return True
		End Function

		Public Overrides Function PerformDefault(PropName As String) As Object
			Return Nothing
		End Function
	End Class
