Imports Exact.Core
Imports Exact.Data
Imports Exact.Repository

''' <summary>
''' Applies the rows that one run (its session ID, also given to the run's stored procedure as
''' @_SessionID) wrote into an _AlreTor_ work table to their business component (_BCComponent), in
''' _SortOrder: a new record, an edit, a delete, or an edit that adds the record when it is missing
''' (_BCAction, Settings.ExecuteTableAction), with the row's own columns as props and ID as the key.
''' _AddNewProps names the props set first on a new record, _UpdateColumns the props written
''' (empty: all); _SkipNulls keeps a prop whose value is null, _SkipAllNulls leaves a row of nulls
''' alone. Each row gets its _Status (Settings.ExecuteTableStatus) and _ErrorMessage; a failed row
''' makes ExecuteTable throw with the errors.
''' </summary>
Public Class ExecuteTableHelper
    Private ReadOnly env As Environment
    Private ReadOnly conn As EDLConnection

    Public Sub New(ByRef env As Environment)
        Me.env = env
        conn = env.Connection
    End Sub

    Public Sub ExecuteTable(tableName As String, sessionID As Guid)
        Dim tables As New Queries.TablesQueries(env)
        If Not tables.TableExists(tableName) OrElse Not tables.TableIsEasyTable(tableName) Then
            Throw New ArgumentException(env.Term.ConstructTerm(20006, "Invalid", 0, ":Tabel uitvoeren", 0, tableName))
        End If

        Dim ds As DataSet = conn.QueryUnsecure($"select * from {tableName} where _Session = @P1 and _Status = @P2 order by _SortOrder",
                                               New Object() {sessionID, CInt(Settings.ExecuteTableStatus.New)}, EDLQueryOptions.DataSet)
        Dim errors As New List(Of String)
        For Each row As DataRow In ds.Tables(0).Rows
            Dim message As String = Nothing
            Try
                ApplyRow(row)
            Catch ex As Exception
                message = ex.Message
                errors.Add(message)
            End Try
            Dim status = If(message Is Nothing, Settings.ExecuteTableStatus.Success, Settings.ExecuteTableStatus.Error)
            conn.ExecUnsecure($"update {tableName} set _Status = @P1, _ErrorMessage = @P2, _SysModified = @P3 where _ID = @P4",
                              New Object() {CInt(status), message, DateTime.Now, row("_ID")})
        Next
        If errors.Count > 0 Then Throw New Exception(String.Join(vbCrLf, errors))
    End Sub

    Private Sub ApplyRow(row As DataRow)
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each c As DataColumn In row.Table.Columns
            If Not c.ColumnName.StartsWith("_") Then values(c.ColumnName) = If(row.IsNull(c), Nothing, row(c))
        Next
        If IsTrue(row("_SkipAllNulls")) AndAlso values.Values.All(Function(v) v Is Nothing) Then Return

        Dim bc As New BusinessComponent(env, CStr(row("_BCComponent")))
        Dim id As Object = Nothing
        values.TryGetValue("ID", id)
        Dim isNew As Boolean
        Select Case CType(CInt(row("_BCAction")), Settings.ExecuteTableAction)
            Case Settings.ExecuteTableAction.New
                isNew = True
            Case Settings.ExecuteTableAction.NewOrEdit
                isNew = id Is Nothing OrElse Not bc.Edit(id)
            Case Else
                If id Is Nothing OrElse Not bc.Edit(id) Then Throw New Exception(env.Term.ConstructTerm(11337, "Not found", 0, ":" & bc.Name, 0, If(id, "").ToString()))
                If CInt(row("_BCAction")) = Settings.ExecuteTableAction.Delete Then
                    bc.Delete()
                    Return
                End If
        End Select

        Dim names = values.Keys.Where(Function(n) Not n.Equals("ID", StringComparison.OrdinalIgnoreCase) OrElse (isNew AndAlso id IsNot Nothing)).ToList()
        If isNew Then
            bc.AddNew()
            Dim first = NameList(row("_AddNewProps"))
            names = names.OrderBy(Function(n) If(first.Contains(n), 0, 1)).ToList()
        Else
            Dim written = NameList(row("_UpdateColumns"))
            If written.Count > 0 Then names = names.Where(Function(n) written.Contains(n)).ToList()
        End If
        For Each name In names
            If values(name) Is Nothing AndAlso IsTrue(row("_SkipNulls")) Then Continue For
            bc.Prop(name).Value = values(name)
        Next
        If Not bc.Update() Then Throw New Exception(String.Join(vbCrLf, bc.Errors))
    End Sub

    Private Shared Function NameList(value As Object) As List(Of String)
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return New List(Of String)
        Return CStr(value).Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(n) n.Trim()).ToList()
    End Function

    Private Shared Function IsTrue(value As Object) As Boolean
        Return value IsNot Nothing AndAlso Not TypeOf value Is DBNull AndAlso CBool(value)
    End Function
End Class
