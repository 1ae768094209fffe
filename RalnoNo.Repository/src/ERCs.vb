' Two record-rule classes share one pattern: they read the current record through Me(name) and
' write related rows through conn and DataHelper. RalnoNoDefLists validates a list's connection
' name and its SQL query parts, then on processing parses the query into columns and makes
' RalnoNoDefListColumns match it. On delete, it removes the list's selections, its columns and
' then the list itself. Validation only checks the SQL; columns are generated and stored only in
' PerformProcess. RalnoNoGroupDefs keeps DisplayOrder numbered from 1 within each GroupID when a
' record is inserted, edited or deleted.
Imports System.Text

Imports Exact.Common
Imports Exact.Core
Imports Exact.Data
Imports Exact.Repository

Imports GarlaTor.General

Imports RalnoNo
Imports RalnoNo.General
Imports RalnoNo.General.SQLParserHelpers

''' <summary>
''' Maintain the lists definitions
''' </summary>
Public Class RalnoNoDefLists
    Inherits RalnoNoErcBase

    ''' <summary>
    ''' Only Connection gets a default. It comes from the parent definition (RalnoNoDefs by
    ''' DefID). If there is no DefID, or the definition's connection is blank, "Synergy" is
    ''' used.
    ''' </summary>
    Public Overrides Function PerformDefault(PropName As String) As Object
        If PropName = "Connection" Then

            ' When DefID is set but its definition has a blank connection, the code falls through
            ' to the same literal as a missing DefID.
            If Me("DefID") IsNot Nothing Then
                Dim DefConnection As Object = DataHelper.SingleValue("RalnoNoDefs", "ID", Me("DefID"), "Connection")
                If Not String.IsNullOrWhiteSpace(DefConnection) Then Return DefConnection
            End If

            Return "Synergy"
        End If

        Return Nothing
    End Function

    Public Overrides Function PerformValidate(PropName As String) As Boolean

        If PropName = "SQLQuerySelect" Then
            Return ValidateSQLQuery(PropName)
        ElseIf PropName = "Connection" Then
            Return ValidateConnection(PropName)
        End If
        Return True
    End Function

    Private Function ValidateConnection(PropName As String) As Boolean

        ' An empty or whitespace connection name fails here, before the lookup is tried.
        If String.IsNullOrWhiteSpace(Me(PropName)) Then
            AddError(PropName, term.ConstructTerm(1795, "Mandatory", 27055, ":Connection"))
            Return False
        End If

        ' Any exception from the name lookup makes validation fail without adding an error message
        ' for the property.
        Try
            ' Validate conenction name exists
            Dim ConnectionStringHelper As New ConnectionStringHelper
            If Not ConnectionStringHelper.ConnectionNameExists(env, Me(PropName)) Then
                AddError(PropName, term.ConstructTerm(20006, "Invalid", 27055, ":Connection"))
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Function ValidateSQLQuery(PropName As String) As Boolean

        ' The connection name comes from the parent definition, not from this list's own
        ' Connection property, and the parser helper is built with it.
        Dim Connection As Object = conn.QueryUnsecure("select Connection from RalnoNoDefs where ID = @P1", Me("DefID"), CType(16, EDLQueryOptions))
        Dim SQLParserHelpers As New SQLParserHelpers(env, Connection)

        ' Each known parser exception becomes a translated error on PropName and a False result;
        ' any other exception adds its raw message.
        Try
            ' Only validate here - not generate columns. This will be done in PerformProcess
            SQLParserHelpers.ValidateAndParseSQLToColumns(False, Me("SQLQuerySelect"), Me("SQLQueryFrom"), Me("SQLQueryWhere"), Me("SQLQueryOrderBy"), Nothing, False)


        Catch ex As MultipleStatementsException

            AddError(PropName, term.String(421182, "The SQL Query contains multiple statements, which is not supported."))
            Return False

        Catch ex As NotSupportedSQLStatementsException

            AddError(PropName, term.String(421183, "The SQL Query contains not-supported statements (eg. Delete)."))
            Return False

        Catch ex As MissingSQLQueryException

            AddError(PropName, term.ConstructTerm(1795, "Mandatory", 13207, ":Query"))
            Return False

        Catch ex As QueryCouldNotBeSplitIntoLinesException

            AddError(PropName, term.String(421044, "Query could not be split into separate lines."))
            Return False

        Catch ex As MissingSQLSchemaException

            AddError(PropName, term.String(421181, "No schema information could be retreived."))
            Return False

        Catch ex As ValidateSQLQueryExceptions
            ' One line is appended for each reported column problem of a recognised type. If no
            ' reported type is recognised, sb stays empty and validation passes.
            Dim sb As New StringBuilder
            For Each InvalidColumn As ValidateSQLQueryException In ex.Errors

                Select Case InvalidColumn.Type
                    Case ValidateSQLQueryException.TypeEnum.AliasAlreadyInUse
                        sb.AppendLine(String.Format(term.String(421017, "- Column {0}: alias {1} already in use."), InvalidColumn.ColumnNr, InvalidColumn.AliasName))

                    Case ValidateSQLQueryException.TypeEnum.AliasColumnNameCouldNotBeDetermined
                        sb.AppendLine(String.Format(term.String(421064, "- Column {0}: Original column name (for use in WHERE-clause) could not be determinded."), InvalidColumn.AliasName))

                    Case ValidateSQLQueryException.TypeEnum.AliasMissing
                        sb.AppendLine(String.Format(term.String(421016, "- Column {0}: alias is missing"), InvalidColumn.ColumnNr))

                    Case ValidateSQLQueryException.TypeEnum.AliasMustStartWithALetter
                        sb.AppendLine(String.Format(term.String(421069, "- Column {0}: Alias must start with a letter."), InvalidColumn.AliasName))

                    Case ValidateSQLQueryException.TypeEnum.AliasTooLong
                        sb.AppendLine(String.Format(term.String(421021, "- Column {0}: too long, maximum length is 128 characters."), InvalidColumn.AliasName))

                    Case ValidateSQLQueryException.TypeEnum.AliasWithEnterNotSupported
                        sb.AppendLine(String.Format(term.String(421070, "- Column {0}: - Column {0}: Alias with an 'enter' is not supported."), InvalidColumn.ColumnNr))
                End Select

            Next

            If sb.Length > 0 Then
                AddError(PropName, sb.ToString)
                Return False
            End If
            Return True
        Catch ex As Exception
            AddError(PropName, ex.Message)
            Return False
        End Try

        ' Reached only when the parser throws nothing, so the query is accepted.
        Return True
    End Function
    Public Overrides Sub PerformProcess(EditMode As EREditMode)

        ' Column parsing needs the list's ID, because every column row is keyed by ListID.
        If Me("ID") IsNot Nothing Then
            ParseColumnInformation()
        End If

    End Sub


    ''' <summary>
    ''' Parse the selection based on the Defs SQLQuery
    ''' </summary>
    Private Sub ParseColumnInformation()
        ' Columns stays Nothing unless parsing succeeds; each failure path below either exits or
        ' throws before Columns is used.
        Dim Columns As Dictionary(Of String, ColumnInfo) = Nothing

        Dim Connection As Object = conn.QueryUnsecure("select Connection from RalnoNoDefs where ID = @P1", Me("DefID"), CType(16, EDLQueryOptions))
        Dim SQLParserHelpers As New SQLParserHelpers(env, Connection)

        Try
            ' True asks the parser to produce the column dictionary that validation skipped.
            Columns = SQLParserHelpers.ValidateAndParseSQLToColumns(True, Me("SQLQuerySelect"), Me("SQLQueryFrom"), Me("SQLQueryWhere"), Me("SQLQueryOrderBy"), Nothing, False)

            ' A query yielding no columns clears the stored columns and selections instead of
            ' keeping stale ones.
            If Columns Is Nothing OrElse Columns.Count = 0 Then
                ' No valid statements for selection given - delete columns / selections so no data can be retreived.
                DeleteColumnInformation()
                Exit Sub
            End If
        Catch ex As MultipleStatementsException
            ' Parser errors are rethrown as plain exceptions with translated text, so processing
            ' stops before any column row is written.
            Throw New Exception(term.String(421182, "The SQL Query contains multiple statements, which is not supported."))

        Catch ex As NotSupportedSQLStatementsException
            Throw New Exception(term.String(421183, "The SQL Query contains not-supported statements (eg. Delete)."))

        Catch ex As MissingSQLQueryException
            ' No valid statements for selection given - delete columns / selections so no data can be retreived.
            DeleteColumnInformation()
            Exit Sub

        Catch ex As QueryCouldNotBeSplitIntoLinesException
            Throw New Exception(term.String(421044, "Query could not be split into separate lines."))

        Catch ex As MissingSQLSchemaException
            Throw New Exception(term.String(421181, "No schema information could be retreived."))

        Catch ex As ValidateSQLQueryExceptions
            Dim sb As New StringBuilder
            For Each InvalidColumn As ValidateSQLQueryException In ex.Errors

                Select Case InvalidColumn.Type
                    Case ValidateSQLQueryException.TypeEnum.AliasAlreadyInUse
                        sb.AppendLine(String.Format(term.String(421017, "- Column {0}: alias {1} already in use."), InvalidColumn.ColumnNr, InvalidColumn.AliasName))

                    Case ValidateSQLQueryException.TypeEnum.AliasColumnNameCouldNotBeDetermined
                        sb.AppendLine(String.Format(term.String(421064, "- Column {0}: Original column name (for use in WHERE-clause) could not be determinded."), InvalidColumn.AliasName))

                    Case ValidateSQLQueryException.TypeEnum.AliasMissing
                        sb.AppendLine(String.Format(term.String(421016, "- Column {0}: alias is missing"), InvalidColumn.ColumnNr))

                    Case ValidateSQLQueryException.TypeEnum.AliasMustStartWithALetter
                        sb.AppendLine(String.Format(term.String(421069, "- Column {0}: Alias must start with a letter."), InvalidColumn.AliasName))

                    Case ValidateSQLQueryException.TypeEnum.AliasTooLong
                        sb.AppendLine(String.Format(term.String(421021, "- Column {0}: too long, maximum length is 128 characters."), InvalidColumn.AliasName))

                    Case ValidateSQLQueryException.TypeEnum.AliasWithEnterNotSupported
                        sb.AppendLine(String.Format(term.String(421070, "- Column {0}: - Column {0}: Alias with an 'enter' is not supported."), InvalidColumn.ColumnNr))
                End Select

            Next
            ' Throws even if no reported type matched and the message is empty.
            Throw New Exception(sb.ToString)
        Catch ex As Exception
            ' Rethrows any other exception unchanged.
            Throw
        End Try

        ' Store columns
        Dim tr As EDLTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)
        ' The commit or rollback decides the outcome of the column writes. An exception from the
        ' final alias check in UpdateColumnInformation also lands in this Catch.
        Try

            ' The list counts as new only if it has no column rows at all. Then a plain insert is
            ' enough; otherwise existing rows must be compared alias by alias.
            If DataHelper.RecordExists("RalnoNoDefListColumns", "ListID", Me("ID")) Then
                UpdateColumnInformation(Columns)
            Else
                InsertColumnInformation(Columns)
            End If

            tr.Commit()
        Catch ex As Exception
            tr.Rollback()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Selections are removed before columns, the same order PerformDelete uses. This runs before
    ''' the transaction in ParseColumnInformation is opened.
    ''' </summary>
    Private Sub DeleteColumnInformation()

        DataHelper.DeleteRecord("RalnoNoDefListSelection", "ListID", Me("ID"))
        DataHelper.DeleteRecord("RalnoNoDefListColumns", "ListID", Me("ID"))

    End Sub

    Private Sub UpdateColumnInformation(ByRef columns As Dictionary(Of String, ColumnInfo))
        ' One parameterised insert is built once and reused for every new alias, with the five
        ' values passed positionally in the order appended below.
        Dim q As New InsertBuilder(conn) With {.Table = "RalnoNoDefListColumns"}
        Dim qUp As UpdateBuilder
        q.AppendParameter("ListID", 1)
        q.AppendParameter("Alias", 2)
        q.AppendParameter("ColumnName", 3)
        q.AppendParameter("DataType", 4)
        q.AppendParameter("FormattingOptions", 5)

        ' Collects every parsed alias so rows whose alias no longer appears in the query can be
        ' found after the loop.
        Dim aliaslist As New List(Of String)

        For Each column As ColumnInfo In columns.Values
            aliaslist.Add(column.AliasName)
            ' A row is written only when no row has the alias, or when that row's column name or
            ' data type differs. FormattingOptions is not compared, so unchanged columns keep
            ' their formatting.
            If Not (DataHelper.RecordExists("RalnoNoDefListColumns", "ListID", Me("ID"), "Alias", column.AliasName)) _
                OrElse Not Object.Equals(DataHelper.SingleValue("RalnoNoDefListColumns", "ListID", Me("ID"), "Alias", column.AliasName, "ColumnName"), column.ColumnName) _
                    OrElse Not Object.Equals(DataHelper.SingleValue("RalnoNoDefListColumns", "ListID", Me("ID"), "Alias", column.AliasName, "DataType"), column.DataTypeGroup) Then

                ' Check for existance for one or more columns from the update-query. 
                ' Parameters (var array) from SingleValue require parameters as strings, without DataTypes. This is not usefull
                ' so loop column names for existance of current loop column and delete columns after this loop. 
                Dim ColID As Object = DataHelper.SingleValue("RalnoNoDefListColumns", "ListID", Me("ID"), "Alias", column.AliasName, "ID")
                ' No row for this alias means a new column; otherwise the existing row is updated
                ' by its ID. For example, if alias "Total" is stored with ColumnName "Amount" and
                ' the query now yields "Amount2", that row gets the new column name and data type,
                ' and its formatting is reset to the default.
                If ColID Is Nothing Then
                    ' Insert new
                    conn.Exec(q, {Me("ID"), column.AliasName, column.ColumnName, column.DataTypeGroup, column.DefaultFormattingOption})
                Else
                    ' Update existing
                    qUp = New UpdateBuilder(conn) With {.Table = "RalnoNoDefListColumns"}
                    qUp.AppendSetValue("ColumnName", column.ColumnName)
                    qUp.AppendSetValue("DataType", column.DataTypeGroup)
                    qUp.AppendSetValue("FormattingOptions", column.DefaultFormattingOption)
                    qUp.AppendWhere("ID", ColID)
                    conn.Exec(qUp)
                End If
            End If
        Next

        ' Delete columns (cascade delete - selections)
        Dim qGet As New QueryBuilder(conn)
        ' Selects this list's rows whose alias is not among the parsed aliases; these are the
        ' columns the query dropped.
        qGet.Select = "ID, Alias"
        qGet.From = "RalnoNoDefListColumns"
        qGet.AppendWhere("ListID", Me("ID"))
        qGet.AppendWhere("Alias", Operators.NotIn_, aliaslist.ToArray)

        Dim res As Object = conn.Query(qGet)
        If res IsNot Nothing Then
            Dim ID As Object
            Dim I As Integer
            ' The result is indexed as rows by (ID, Alias); column 1 supplies the alias for the
            ' error message.
            For I = 0 To UBound(res, 1)
                ID = res(I, 0)
                Try
                    ' A failure from the delete check or the delete is reported with the column's
                    ' alias and the original message. This stops the loop and leaves the remaining
                    ' stale rows in place.
                    DataHelper.CanDeleteRecord("RalnoNoDefListColumns", ID)
                    DataHelper.DeleteRecord("RalnoNoDefListColumns", "ID", ID)
                Catch ex As Exception
                    Throw New Exception(String.Format(term.String(421184, "Column '{0}' is in use in '{1}' and cannot be removed from the SQL Query."), res(I, 1), ex.Message))
                End Try
            Next
        End If

        ' After inserts, updates and deletes, every parsed alias must have a row. If one is
        ' missing, the exception reaches the caller's Catch and the transaction is rolled back.
        For Each column As ColumnInfo In columns.Values
            If Not (DataHelper.RecordExists("RalnoNoDefListColumns", "ListID", Me("ID"), "Alias", column.AliasName)) Then
                Throw New Exception("Missing column in de ListColumns table: " & column.AliasName)
            End If
        Next
    End Sub

    Private Sub InsertColumnInformation(ByRef columns As Dictionary(Of String, ColumnInfo))
        Dim q As New InsertBuilder(conn) With {.Table = "RalnoNoDefListColumns"}
        q.AppendParameter("ListID", 1)
        q.AppendParameter("Alias", 2)
        q.AppendParameter("ColumnName", 3)
        q.AppendParameter("DataType", 4)
        q.AppendParameter("FormattingOptions", 5)

        ' Writes one row per parsed column, using the parser's default formatting option.
        For Each column As ColumnInfo In columns.Values
            conn.Exec(q, {Me("ID"), column.AliasName, column.ColumnName, column.DataTypeGroup, column.DefaultFormattingOption})
        Next

    End Sub


    Public Overrides Sub PerformDelete()
        If Me("ID") IsNot Nothing Then


            ' A list referenced by a chart is refused before anything is deleted.
            If DataHelper.RecordExists("RalnoNoDefCharts", "ListID", Me("ID")) Then
                Throw New Exception(term.String(421340, "The list is used by a chart and cannot be deleted."))
            End If

            Dim tr As EDLTransaction = conn.CreateTransaction(IsolationLevel.ReadUncommitted)
            Try
                ' Child rows go first: selections, then columns, then the list row, all inside one
                ' transaction.
                DataHelper.DeleteRecord("RalnoNoDefListSelection", "ListID", Me("ID"))
                DataHelper.DeleteRecord("RalnoNoDefListColumns", "ListID", Me("ID"))
                DataHelper.DeleteRecord("RalnoNoDefLists", "ID", Me("ID"))

                tr.Commit()
            Catch ex As Exception
                tr.Rollback()
                Throw
            End Try

        End If


    End Sub

End Class

Public Class RalnoNoGroupDefs
    Inherits RalnoNoErcBase

    Public Overrides Sub PerformProcess(EditMode As EREditMode)
        If Me("ID") IsNot Nothing Then
            ' A new record is placed after the last one in its group: MAX(DisplayOrder) + 1. An
            ' empty group gives 0 + 1 = 1; a group holding 1, 2 and 3 gives 4.
            If EditMode = EREditMode.InsertMode Then
                Dim LastDO As Object = DataHelper.SingleValue("RalnoNoGroupDefs", "GroupID", Me("GroupID"), "max(DisplayOrder)")
                If LastDO Is Nothing Then LastDO = 0

                LastDO = LastDO + 1

                Dim q As New UpdateBuilder(conn) With {.Table = "RalnoNoGroupDefs"}
                q.AppendSetValue("DisplayOrder", LastDO)
                q.AppendWhereParameter("ID", 1)
                conn.Exec(q, Me("ID"))
            Else
                ' When editing, every other record in the same group is renumbered in its current
                ' DisplayOrder order.
                Dim q As New QueryBuilder(conn) With {.Select = "ID", .From = "RalnoNoGroupDefs"}
                q.AppendWhereParameter("GroupID", 1)
                q.AppendWhereParameter("ID", Operators.NotEqual_, 2)
                q.OrderBy = "DisplayOrder"

                Dim res As Object = conn.Query(q, {Me("GroupID"), Me("ID")}, CType(2048, EDLQueryOptions))

                If res IsNot Nothing Then
                    Dim DO_NR As Integer = 1
                    For I As Integer = 0 To UBound(res, 1)

                        ' The number this record holds is skipped. With this record at 2 and
                        ' others A, B, C, they become A = 1, B = 3, C = 4. If the record's number
                        ' is larger than any number reached, no skip happens and the others simply
                        ' get 1..n.
                        If DO_NR = Me("DisplayOrder") Then
                            ' Skip number, because that groupedef needs that number
                            DO_NR = DO_NR + 1
                        End If

                        Dim q2 As New UpdateBuilder(conn) With {.Table = "RalnoNoGroupDefs"}
                        q2.AppendSetValue("DisplayOrder", DO_NR)
                        q2.AppendWhereParameter("ID", 1)
                        conn.Exec(q2, res(I))

                        DO_NR = DO_NR + 1
                    Next
                End If


            End If
        End If
    End Sub

    Public Overrides Sub PerformDelete()
        ' Both ID and GroupID are needed: the row is deleted by ID, and the remaining rows are
        ' renumbered within GroupID.
        If Me("ID") IsNot Nothing AndAlso Me("GroupID") IsNot Nothing Then
            DataHelper.DeleteRecord("RalnoNoGroupDefs", "ID", Me("ID"))
            Dim q = New QueryBuilder(conn) With {.Select = "ID", .From = "RalnoNoGroupDefs"}
            q.AppendWhereParameter("GroupID", 1)
            ' Renumbering in existing order closes the gap. With 1, 2, 3, 4 and record 2 deleted,
            ' the remaining rows become 1, 2, 3.
            q.OrderBy = "DisplayOrder"

            Dim res As Object = conn.Query(q, {Me("GroupID"), Me("ID")}, CType(2048, EDLQueryOptions))

            If res IsNot Nothing Then
                Dim DO_NR As Integer = 1
                For I As Integer = 0 To UBound(res, 1)
                    Dim q2 As New UpdateBuilder(conn) With {.Table = "RalnoNoGroupDefs"}
                    q2.AppendSetValue("DisplayOrder", DO_NR)
                    q2.AppendWhereParameter("ID", 1)
                    conn.Exec(q2, res(I))

                    DO_NR = DO_NR + 1
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Group definitions have no property rules or defaults; every property passes validation.
    ''' </summary>
    Public Overrides Function PerformValidate(PropName As String) As Boolean
        Return True
    End Function

    Public Overrides Function PerformDefault(PropName As String) As Object
        Return Nothing
    End Function

End Class
