' Answers schema questions through INFORMATION_SCHEMA views on the environment's connection:
' listing tables that match a name pattern and have a _BCComponent column, checking that a table
' exists, and checking that a table has a full set of thirteen system columns. The listing SQL is
' public, so callers can run or reuse it themselves.
Imports Exact.Data

Namespace Queries
''' <summary>
''' Database table information.
''' </summary>
Public Class TablesQueries

  Private ReadOnly env As Exact.Core.Environment

  Private ReadOnly conn As EDLConnection

  Sub New(ByRef env As Exact.Core.Environment)
    Me.env = env
    conn = env.Connection
  End Sub


  Public Function GetTables() As List(Of String)
    ' Only column 0, Code, is read; it holds the same table name as Value.
    Dim results = conn.QueryUnsecure(GetTablesSQL(), Nothing, EDLQueryOptions.None, Nothing, -1)   ' object-Array() {}
    If results Is Nothing Then
      Return Nothing
    Else
      Dim tables As New List(Of String)
      For i As Integer = 0 To UBound(results)
        tables.Add(CStr(results(i, 0)))
      Next
      Return tables
    End If
  End Function

  Public Function GetTablesSQL() As String
    Return "select t.TABLE_NAME as Code, t.TABLE_NAME as Value" _
           & " from INFORMATION_SCHEMA.TABLES t where t.TABLE_NAME Like '_AlreTor_%'" _
           & " and exists(select * from INFORMATION_SCHEMA.COLUMNS c where c.TABLE_NAME = t.TABLE_NAME and c.COLUMN_NAME in ('_BCComponent'))" _
           & " order by 1"
  End Function

  Public Function TableExists(ByVal TableName As String) As Boolean
    ' The result depends on the query returning Nothing when no row matches.
    Return conn.QueryUnsecure("select top 1 1 from INFORMATION_SCHEMA.TABLES where TABLE_NAME = @P1", TableName, EDLQueryOptions.SingleValue, Nothing, -1) IsNot Nothing
  End Function

  Public Function TableIsEasyTable(ByVal TableName As String) As Boolean
    ' The count must reach exactly 13, the number of names listed, so a table missing any one
    ' column is rejected; adding a name to the list means raising this number too.
    Return conn.QueryUnsecure("select count(*) from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = @P1" _
                              & " and COLUMN_NAME in" _
                              & " ('_ID', '_BCAction', '_BCComponent', '_Status', '_AddNewProps', '_SkipNulls'," _
                              & " '_SkipAllNulls', '_UpdateColumns'," _
                              & " '_SysCreated', '_SysModified', '_Session', '_ErrorMessage', '_SortOrder')", TableName, EDLQueryOptions.SingleValue, Nothing, -1) = 13
  End Function

End Class
End Namespace
