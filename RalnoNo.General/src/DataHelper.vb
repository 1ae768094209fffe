' Wraps one connection and environment to run small lookup, existence-check and delete queries
' against any table. Each method builds its own QueryBuilder or DeleteBuilder with numbered
' where-parameters and passes the matching values to the connection in that same order. Scalar
' lookups treat a Nothing result as "no row". First-record lookups read columns by position and
' turn them into display text through the environment's Term service. DeleteRecords hands each
' found key to a named business component, and CanDeleteRecord walks the SQL Server foreign-key
' catalog and uses TableDescription to name a blocking child table in its exception.
Imports Exact.Core
Imports Exact.Data
Imports Exact.Common

Public Class DataHelper

#Region "  Members"

  ''' <summary>
  ''' Every query in the class runs through this connection; the constructor only stores the
  ''' reference it is given.
  ''' </summary>
  Private mConnection As EDLConnection
  ''' <summary>
  ''' Used for term translation and, in DeleteRecords, to construct the business component that
  ''' performs each delete.
  ''' </summary>
  Private mEnvironment As Environment

#End Region

#Region " Constructor "

  ''' <summary>
  ''' The constructor only assigns the two references, so the helper shares the caller's connection
  ''' and environment rather than holding its own.
  ''' </summary>
  Public Sub New(ByRef conn As EDLConnection, ByRef env As Environment)

    mConnection = conn
    mEnvironment = env

  End Sub

#End Region

#Region "Methods"

  ''' <summary>Return true if DatabaseChar exists in DDTests table.</summary>
  Public Function IsValidDDTestDatabaseChar(TableName As String, FieldName As String, DatabaseChar As String) As Boolean

    ' A Nothing DatabaseChar returns False before any query runs.
    If DatabaseChar Is Nothing Then Return False

    Dim qb As New QueryBuilder(mConnection)
    With qb
      .Select = "ID"
      .From = "DDTests"
      .AppendWhereParameter("Tablename", 1)
      .AppendWhereParameter("FieldName", 2)
      .AppendWhereParameter("DatabaseChar", 3)
    End With

    ' The array binds in order to parameters 1 to 3 (Tablename, FieldName, DatabaseChar);
    ' ReturnScalar gives Nothing when no row matches, which becomes False.
    Return Not (mConnection.Query(qb, New Object() {TableName, FieldName, DatabaseChar}, EDLQueryOptions.ReturnScalar) Is Nothing)

  End Function

  ''' <summary>
  ''' Finds the row of TableName whose ValueColumn equals Value, looks up the DDTests entry for that
  ''' row's FieldName value, and returns its translated description, or an empty string when nothing
  ''' matches.
  ''' </summary>
  Public Function DDTestDescription(ByVal TableName As String, ByVal FieldName As String, ByVal ValueColumn As String, ByVal Value As Object) As String

    Dim qb As QueryBuilder
    qb = New QueryBuilder(mConnection)
    With qb
      .Select = "dd.Description, dd.TermId"
      .From = TableName & " t"
      ' The join matches dd.DatabaseChar to the row's FieldName column, with dd.Tablename and
      ' dd.FieldName paired with the given table and field names.
      .AppendFrom(JoinType.InnerJoin, "DDTests dd", "dd.DatabaseChar = t." & FieldName, "dd.Tablename", TableName, "dd.FieldName", FieldName)
      .AppendWhereParameter(ValueColumn, 1)
      ' Rows whose FieldName value is NULL are excluded.
      .AppendWhere("t." & FieldName, Operators.IsNotNull)
    End With
    Dim oValue As Object = mConnection.Query(qb, Value, EDLQueryOptions.ReturnFirstRecord)
    If oValue Is Nothing Then
      Return ""
    Else
      ' Indexes follow the Select list. Index 1 is TermId, used as the term number, and index 0 is
      ' Description, passed as the fallback text.
      Return mEnvironment.Term.String(CInt(oValue(1)), CStr(oValue(0)))
    End If

  End Function


  ''' <summary>Return true if a record with the supplied values exists.</summary>
  Public Function RecordExists(ByVal TableName As String, ByVal FieldName As String, ByVal Value As Object) As Boolean

    ' A Nothing value short-circuits to False without querying.
    If Value Is Nothing Then Return False

    Dim qb As New QueryBuilder(mConnection)
    With qb
      ' TOP 1 with a scalar result is enough, because only the presence of a row matters and the
      ' selected value itself is discarded.
      .Top = 1
      .Select = FieldName
      .From = TableName
      .AppendWhereParameter(FieldName, 1)
    End With

    'Use TOP 1 instead of F_EXISTS
    Return Not (mConnection.Query(qb, Value, EDLQueryOptions.ReturnScalar) Is Nothing)

  End Function

  ''' <summary>Return true if a record with the supplied values exists.</summary>
  Public Function RecordExists(ByVal TableName As String, ByVal FieldName As String, ByVal Value As Object,
                               ByVal FieldName2 As String, ByVal Value2 As Object) As Boolean
    ' Delegates with ExcludeField2 False, so both fields must equal their values.
    Return RecordExists(TableName, FieldName, Value, FieldName2, Value2, False)
  End Function

  ''' <summary>
  ''' When ExcludeField2 is True, the second condition becomes not-equal. For example, passing Code,
  ''' "A", ID, 5, True asks whether code "A" exists on any row other than ID 5.
  ''' </summary>
  Public Function RecordExists(ByVal TableName As String, ByVal FieldName As String, ByVal Value As Object,
                               ByVal FieldName2 As String, ByVal Value2 As Object,
                               ByVal ExcludeField2 As Boolean) As Boolean

    Dim qb As New QueryBuilder(mConnection)
    With qb
      .Top = 1
      .Select = FieldName
      .From = TableName
      .AppendWhereParameter(FieldName, 1)
      If ExcludeField2 Then
        ' Parameter 2 still binds to Value2; only the comparison operator changes.
        .AppendWhereParameter(FieldName2, Operators.NotEqual, 2)
      Else
        .AppendWhereParameter(FieldName2, 2)
      End If
    End With

    Return Not (mConnection.Query(qb, New Object() {Value, Value2}, EDLQueryOptions.ReturnScalar) Is Nothing)

  End Function

  ''' <summary>Return true if no record with the supplied ID has the supplied field value.</summary>
  Public Function FieldChanged(ByVal TableName As String, ByVal IDFieldName As String, ByVal IDValue As Object, ByVal FieldName As String, ByVal Value As Object) As Boolean

    ' Looks for a row that has both the ID and the given field value. Finding none returns True,
    ' so a missing ID also counts as changed.
    Dim qb As New QueryBuilder(mConnection)
    With qb
      .Select = IDFieldName
      .From = TableName
      .AppendWhereParameter(IDFieldName, 1)
      .AppendWhereParameter(FieldName, 2)
    End With

    Return mConnection.Query(qb, New Object() {IDValue, Value}, EDLQueryOptions.ReturnScalar) Is Nothing

  End Function

  ''' <summary>Returns the value from the first record found.</summary>
  Public Function SingleValue(ByVal TableName As String, ByVal ValueFieldName As String, ByVal Value As Object, ByVal SelectColumnName As String) As Object

    ' A Nothing filter value returns Nothing, the same result as no matching row, so callers
    ' cannot tell the two apart.
    If Value Is Nothing Then Return Nothing

    Dim qb As New QueryBuilder(mConnection)
    With qb
      .Top = 1
      .Select = SelectColumnName
      .From = TableName
      .AppendWhereParameter(ValueFieldName, 1)
    End With
    ' With no ORDER BY, the database decides which row TOP 1 returns when several match.
    Return mConnection.Query(qb, Value, EDLQueryOptions.ReturnScalar)

  End Function

  ''' <summary>Returns the value from the first record found.</summary>
  Public Function SingleValue(ByVal TableName As String, ByVal SelectColumnName As String) As Object

    ' With no filter, this returns the column from whichever row the database yields first, or
    ' Nothing for an empty table.
    Dim qb As New QueryBuilder(mConnection)
    With qb
      .Top = 1
      .Select = SelectColumnName
      .From = TableName
    End With
    ' The parameter argument is omitted because the query has no placeholders.
    Return mConnection.Query(qb, , EDLQueryOptions.ReturnScalar)

  End Function

  ''' <summary>Returns the value from the first record found.</summary>
  Public Function SingleValue(ByVal TableName As String, ByVal ValueFieldName As String, ByVal Value As Object, ByVal ValueFieldName2 As String, ByVal Value2 As Object, ByVal SelectColumnName As String) As Object

    ' Only the first value is checked for Nothing; Value2 is passed through as is.
    If Value Is Nothing Then Return Nothing

    Dim qb As New QueryBuilder(mConnection)
    With qb
      .Top = 1
      .Select = SelectColumnName
      .From = TableName
      .AppendWhereParameter(ValueFieldName, 1)
      .AppendWhereParameter(ValueFieldName2, 2)
    End With
    Return mConnection.Query(qb, New Object() {Value, Value2}, EDLQueryOptions.ReturnScalar)

  End Function

  ''' <summary>Returns the value from the first record found.</summary>
  Public Function SingleValue(ByVal TableName As String, ByVal ValueFieldName As String, ByVal Value As Object, ByVal ValueFieldName2 As String, ByVal Value2 As Object, ByVal ValueFieldName3 As String, ByVal Value3 As Object, ByVal SelectColumnName As String) As Object

    If Value Is Nothing Then Return Nothing

    Dim qb As New QueryBuilder(mConnection)
    With qb
      .Top = 1
      .Select = SelectColumnName
      .From = TableName
      .AppendWhereParameter(ValueFieldName, 1)
      .AppendWhereParameter(ValueFieldName2, 2)
      .AppendWhereParameter(ValueFieldName3, 3)
    End With
    ' Values bind to parameters 1, 2 and 3 in array order, matching the three AppendWhereParameter
    ' calls above.
    Return mConnection.Query(qb, New Object() {Value, Value2, Value3}, EDLQueryOptions.ReturnScalar)

  End Function

  ''' <summary>Delete a record.</summary>
  Public Sub DeleteRecord(ByVal TableName As String, ByVal FieldName As String, ByVal Value As Object)

    ' Deletes directly through the connection every row where FieldName equals Value, without
    ' going through a business component as DeleteRecords does.
    Dim qb As New DeleteBuilder(mConnection)
    With qb
      .From = TableName
      .AppendWhereParameter(FieldName, 1)
    End With

    mConnection.Exec(qb, Value)

  End Sub

  ''' <summary>Delete all records in the specified table matching the value and checks business logic as well. Assumes the table has an Identity column.</summary>
  ''' <remarks>IDFieldName = Identity field of the table being deleted.</remarks>
  ''' <remarks>WhereClauseFieldName/Value and ExtraWhereColumn/Value filter the table to be deleted.</remarks>
  Public Sub DeleteRecords(ByVal TableName As String, ByVal IDFieldName As String, ByVal WhereClauseFieldName As String, ByVal WhereClauseValue As Object, ByVal BusinessComponentName As String, Optional ByVal ExtraWhereColumn As String = Nothing, Optional ByVal ExtraWhereValue As Object = Nothing, Optional ByVal ExtraWhereValueMustBeNull As Boolean = False)

    ' The query selects only IDFieldName, so each result row holds the key in column 0.
    Const KeyIndex As Integer = 0
    Dim values As Object
    ' Each placeholder number is taken from params.Count right after the Add, so placeholder
    ' numbers stay aligned with array positions whether or not the extra value is added.
    Dim params As New List(Of Object)

    'Get the list of records to delete
    Dim qb As New QueryBuilder(mConnection)
    With qb
      .Select = IDFieldName
      .From = TableName
      params.Add(WhereClauseValue)
      .AppendWhereParameter(WhereClauseFieldName, params.Count)
      ' With a non-Nothing ExtraWhereValue, the column must equal it. With Nothing, the column
      ' must be NULL when ExtraWhereValueMustBeNull is True, and NOT NULL otherwise.
      If Not String.IsNullOrEmpty(ExtraWhereColumn) Then
        If ExtraWhereValue Is Nothing Then
          If ExtraWhereValueMustBeNull Then
            .AppendWhere(ExtraWhereColumn, Operators.IsNull)
          Else
            .AppendWhere(ExtraWhereColumn, Operators.IsNotNull)
          End If
        Else
          params.Add(ExtraWhereValue)
          .AppendWhereParameter(ExtraWhereColumn, params.Count)
        End If
      End If
    End With

    ' With no options, the result is indexed as rows by columns, or is Nothing when no rows match.
    values = mConnection.Query(qb, params.ToArray)
    If values IsNot Nothing Then
      ' One component instance is created per call and reused for every key, so each delete runs
      ' through that component's own Delete.
      Dim bc As New Exact.Repository.BusinessComponent(mEnvironment, BusinessComponentName)
      For i As Integer = LBound(values) To UBound(values)
        bc.Delete(values(i, KeyIndex))
      Next
      values = Nothing
    End If

  End Sub

  ''' <summary>Raises an exception if child records exist. Table10/Column10.</summary>
  Public Sub CanDeleteRecord(ByVal TableName As String, ByVal KeyValue As Object)

    ' A Nothing key skips the check entirely and no exception is raised.
    If KeyValue Is Nothing Then Exit Sub

    Const ParentIndex As Integer = 0
    Const ReferenceIndex As Integer = 1

    Dim values As Object

    Dim qb As New QueryBuilder(mConnection)
    With qb
      ' Uses SQL Server catalog views to list each table and column holding a foreign key that
      ' references TableName; a multi-column key yields one row per column.
      .Select = "OBJECT_NAME(f.parent_object_id) AS TableName, COL_NAME(fc.parent_object_id, fc.parent_column_id) AS ColumnName"
      .From = "sys.foreign_keys AS f"
      .AppendFrom(JoinType.InnerJoin, "sys.foreign_key_columns AS fc", "f.OBJECT_ID = fc.constraint_object_id")
      .AppendWhereParameter("OBJECT_NAME (f.referenced_object_id)", 1)
    End With
    values = mConnection.Query(qb, TableName)
    If values Is Nothing Then Exit Sub

    Dim strParentTable As String
    Dim strParentColumn As String
    ' Child tables are checked in turn, and the first one found holding KeyValue ends the method
    ' with an exception.
    For i As Integer = 0 To UBound(values)

      strParentTable = values(i, ParentIndex)
      strParentColumn = values(i, ReferenceIndex)

      qb = New QueryBuilder(mConnection)
      With qb
        .Top = 1
        .Select = strParentColumn
        .From = strParentTable
        ' Looks for a child row whose foreign-key column equals KeyValue; one such row is enough
        ' to block the delete.
        .AppendWhereParameter(strParentColumn, 1)
      End With

      If mConnection.Query(qb, KeyValue, EDLQueryOptions.ReturnScalar) IsNot Nothing Then
        ' The exception message is the child table's description, or its raw name when
        ' TableDescription finds none.
        Throw New Exception(TableDescription(strParentTable))
      End If

    Next

  End Sub

  ''' <summary>Returns the Exact 10 description for a table, or the table name if none is found.</summary>
  Public Function TableDescription(ByVal TableName As String) As String

    ' Matches the data component whose BaseTable is TableName, with relation type 0 and component
    ' type 2 as fixed filters, and reads the related component's term and description.
    Dim qb As New QueryBuilder(mConnection)
    With qb
      .Select = "comp.TermId, comp.Description"
      .From = "EbcComponentRelations ecr"
      .AppendFrom(JoinType.InnerJoin, "EbcComponents comp", "comp.CompId = ecr.CompId1")
      .AppendFrom(JoinType.InnerJoin, "EbcComponents data", "data.CompId = ecr.CompId2")
      .AppendWhere("ecr.CompRelationTypeId", 0)
      .AppendWhere("data.ComponentTypeId", 2)
      .AppendWhereParameter("data.BaseTable", 1)
    End With
    Dim values As Object = mConnection.Query(qb, TableName, EDLQueryOptions.ReturnFirstRecord)
    If values Is Nothing Then
      Return TableName
    Else
      ' Here index 0 is TermId and index 1 is Description, the reverse of the column order in
      ' DDTestDescription.
      Return mEnvironment.Term.String(CInt(values(0)), CStr(values(1)))
    End If

  End Function

  ''' <summary>Returns the Exact 10 description for a column, or the table name if none is found.</summary>
  Public Function ColumnDescription(ByVal TableName As String, ByVal ColumnName As String) As String

    ' Uses the same component lookup as TableDescription, joined to the component's properties and
    ' narrowed to the property whose PropName equals ColumnName.
    Dim qb As New QueryBuilder(mConnection)
    With qb
      .Select = "prop.CaptionTermId, prop.Caption, prop.CaptionSuffixTermID, prop.CaptionSuffix"
      .From = "EbcComponentRelations ecr"
      .AppendFrom(JoinType.InnerJoin, "EbcComponents comp", "comp.CompId = ecr.CompId1")
      .AppendFrom(JoinType.InnerJoin, "EbcComponents data", "data.CompId = ecr.CompId2")
      .AppendFrom(JoinType.InnerJoin, "EbcProps prop", "prop.CompId = comp.CompId")
      .AppendWhere("ecr.CompRelationTypeId", 0)
      .AppendWhere("data.ComponentTypeId", 2)
      .AppendWhereParameter("data.BaseTable", 1)
      .AppendWhereParameter("prop.PropName", 2)
    End With
    Dim values As Object = mConnection.Query(qb, New Object() {TableName, ColumnName}, EDLQueryOptions.ReturnFirstRecord)
    If values Is Nothing Then
      ' When no match is found, the fallback is the table name, not the column name.
      Return TableName
    ElseIf values(2) Is Nothing OrElse Len(Trim(values(2))) = 0 Then
      ' When the suffix term ID is NULL or blank, only the caption is translated. Otherwise,
      ' ConstructTerm combines caption and suffix, each passed with its term ID and fallback text.
      Return mEnvironment.Term.String(CInt(values(0)), CStr(values(1)))
    Else
      Return mEnvironment.Term.ConstructTerm(CInt(values(0)), CStr(values(1)), CInt(values(2)), CStr(values(3)))
    End If

  End Function

#End Region

End Class
