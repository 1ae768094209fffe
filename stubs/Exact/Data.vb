' Stand-in for the host ERP's Exact.Data: the connection to the host database (here one SQLite file,
' made at the first start from the schemas in App_Data/sql), its query builders and result shapes.
' The project's SQL is T-SQL; the forms that SQLite lacks are rewritten before a statement runs.
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports Mono.Data.Sqlite

Namespace Exact.Data

    Public Enum EDLQueryOptions
        None = 0
        ExistsCheck = 1
        NoHistory = 2
        SingleValue = 16
        ScalarQuery = 32
        Row = 32
        Rows = 64
        Record = 128
        FirstColumn = 2048
        DataSet = 8192
        SingleRow = 32
        SingleColumn = 2048
        PreferNoLocking = 128
        LoadFromExecutables = 32 Or 256
        ForceMasterOnly = 32 Or 512
        Generic = 32 Or 1024
        EmptyIsNull = 4096
        ReturnScalar = 16
        uniValue = 16
        FirstValue = 16
        ReturnFirstRecord = 32
        SingleRecord = 32
        ' Read without locks, or inside the open transaction: their callers read one column as a list.
        noLock = 2048 Or 256
        UseTransaction = 2048 Or 512
        Normal = 0
        Optimistic = 4
        ThrowDuplicate = 128
        TryAddQuotes = 256
        ScalarValue = 16
        executeScalar = 16
        QSO_Scalar = 16
        IDs = 2048
        DisableStaticFields = 2048
        ' The one caller of these two reads the result as one row.
        QSO_DataSet = 32
        QSO_ImportSchema = 32
        ReturnNullIfNoData = 4
        NoCache = 16384
        Text = 16
        Scalar = 16
        OneRecord = 32
        SingleResult = 32
        ' Rows as a 2-D array, also for one row of one column.
        [Default] = 64
        ' Terms of all languages: its callers read one column as a list.
        UseGlobalTerms = 2048 Or 1024
        NoData = 32
        Cursor = 32
        ' The distinct values of the first column, as a list.
        Distinct = 2048 Or 16384
        LimitRowsNoCheck = 4
        ParamProhibited = 8
        NoPaging = 2048
    End Enum

    ' The callers' numbers: 0 is an inner join (RalnoNo's definition helpers), 1 a left join (SelmeRo's log
    ' viewer, which marks a row whose request is gone).
    Public Enum JoinType
        Inner = 0
        Join = 0
        InnerJoin = 0
        JoinInner = 0
        [Default] = 0
        Standard = 0
        Left = 1
        LeftOuterJoin = 1
        LeftJoin = 1
        Left_Join = 1
        jtLeftOuter = 1
        LEFTOUTER = 1
    End Enum

    Public Enum Operators
        Equal = 0
        [Like] = 1
        IsInList_Like = 2
        NotEqual = 3
        StartsWith = 4
        Greater = 5
        Less = 6
        Equals = 0
        NotLike = 7
        InList = 8
        GreaterThanOrEqual = 14
        SmallerThanOrEqual = 15
        GreaterThan = 5
        NotEqual_ = 3
        NotEquals = 3
        [In] = 8
        In_ = 8
        inRange = 8
        IsNull = 9
        IsNotNull = 10
        NotIn_ = 11
        NotIn = 11
        OpIn = 8
        notInRange = 11
        IsEmpty = 12
        Empty = 12
        IsNotEmpty = 13
        GreaterOrEqual = 14
        NotInList = 11
        eIsNotEqualTo = 3
        Unequal = 3
        NotEqualTo = 3
        LessThanEqualTo = 15
        GreaterThanEqualTo = 14
    End Enum

    ''' <summary>The web root of the host (out/web) and its database file App_Data/host.db.</summary>
    Partial Public NotInheritable Class HostDatabase
        Private Shared ReadOnly CreateLock As New Object

        Public Shared ReadOnly Property WebRoot As String
            Get
                Dim root = System.Environment.GetEnvironmentVariable("HOST_WEBROOT")
                If String.IsNullOrEmpty(root) Then
                    If HttpRuntime.AppDomainAppPath IsNot Nothing Then
                        root = HttpRuntime.AppDomainAppPath
                    Else
                        root = AppDomain.CurrentDomain.BaseDirectory
                        If Path.GetFileName(root.TrimEnd("/"c, "\"c)).Equals("bin", StringComparison.OrdinalIgnoreCase) Then root = Path.GetDirectoryName(root.TrimEnd("/"c, "\"c))
                    End If
                End If
                Return Path.GetFullPath(root)
            End Get
        End Property

        Public Shared ReadOnly Property FilePath As String
            Get
                Dim file = System.Environment.GetEnvironmentVariable("HOST_DB")
                If String.IsNullOrEmpty(file) Then file = Path.Combine(WebRoot, "App_Data", "host.db")
                Return file
            End Get
        End Property

        ''' <summary>Makes the database from every schema file in App_Data/sql when it does not exist yet.</summary>
        Public Shared Sub EnsureCreated()
            EDLConnection.RegisterFunctions()
            SyncLock CreateLock
                If File.Exists(FilePath) Then Return
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                Dim temp = FilePath & ".new"
                If File.Exists(temp) Then File.Delete(temp)
                Using cn As New SqliteConnection(ConnectionString(temp))
                    cn.Open()
                    Dim files = Directory.GetFiles(Path.Combine(WebRoot, "App_Data", "sql"), "*.sql").OrderBy(Function(f) If(Path.GetFileName(f) = "Host.sql", "0", If(Path.GetFileName(f).StartsWith("Host"), "1", "2")) & Path.GetFileName(f))
                    For Each f In files
                        ' Only a line that holds GO alone splits the script into batches. A GO
                        ' followed by a count is not a separator here, unlike SQL Server's tools,
                        ' which run the batch above it that many times.
                        For Each statement In Regex.Split(File.ReadAllText(f), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                            If statement.Trim().Length = 0 Then Continue For
                            Using cmd = cn.CreateCommand()
                                cmd.CommandText = TSql.ToSqlite(statement)
                                Try
                                    cmd.ExecuteNonQuery()
                                Catch ex As Exception
                                    Throw New InvalidOperationException(Path.GetFileName(f) & ": " & ex.Message, ex)
                                End Try
                            End Using
                        Next
                    Next
                End Using
                File.Move(temp, FilePath)
            End SyncLock
        End Sub

        Friend Shared Function ConnectionString(file As String) As String
            Return "Data Source=" & file & ";Version=3;BinaryGUID=False;DateTimeFormat=ISO8601;Default Timeout=30"
        End Function
    End Class

    ''' <summary>Rewrites the T-SQL forms that the parts' SQL uses and SQLite lacks.</summary>
    Partial Public NotInheritable Class TSql
        ''' <summary>
        ''' The rules run in order over the whole text, quoted strings included. A uniqueidentifier
        ''' column compares through the guid collation as text, unlike SQL Server, which orders such
        ''' values by its own byte grouping, so an order by on one can differ. A + becomes || only
        ''' beside a quoted literal or between end and case. Two string columns joined by + stay
        ''' arithmetic here, unlike SQL Server, which joins them. INFORMATION_SCHEMA.COLUMNS gives
        ''' only TABLE_NAME, COLUMN_NAME and DATA_TYPE, the last in SQLite's declared form, unlike
        ''' SQL Server's fuller view.
        ''' </summary>
        Private Shared ReadOnly Rules As (Pattern As Regex, Replacement As String)() = {
            (New Regex("(?<!\bas\s+)\buniqueidentifier\b", RegexOptions.IgnoreCase), "uniqueidentifier collate guid"),
            (New Regex("\bwith\s*\(\s*nolock\s*\)|\(\s*nolock\s*\)", RegexOptions.IgnoreCase), ""),
            (New Regex("(?<![\w'])N'", RegexOptions.IgnoreCase), "'"),
            (New Regex("\bn?varchar\s*\(\s*max\s*\)", RegexOptions.IgnoreCase), "text"),
            (New Regex("\bvarbinary\s*\(\s*max\s*\)", RegexOptions.IgnoreCase), "blob"),
            (New Regex("\s+collate\s+database_default\b", RegexOptions.IgnoreCase), ""),
            (New Regex("\[dbo\]\.|\bdbo\.", RegexOptions.IgnoreCase), ""),
            (New Regex("\bint\s+identity\s*\(\s*1\s*,\s*1\s*\)(\s+not\s+null)?\s+primary\s+key", RegexOptions.IgnoreCase), "integer primary key autoincrement"),
            (New Regex("INFORMATION_SCHEMA\.TABLES", RegexOptions.IgnoreCase), "(select name as TABLE_NAME, 'BASE TABLE' as TABLE_TYPE from sqlite_master where type = 'table')"),
            (New Regex("INFORMATION_SCHEMA\.ROUTINES", RegexOptions.IgnoreCase), "(select 'dbo' as ROUTINE_SCHEMA, Name as ROUTINE_NAME, 'PROCEDURE' collate nocase as ROUTINE_TYPE from HostProcedures where Name not like 'sp\_%' escape '\')"),
            (New Regex("INFORMATION_SCHEMA\.PARAMETERS", RegexOptions.IgnoreCase), "(select 'dbo' as SPECIFIC_SCHEMA, ProcedureName as SPECIFIC_NAME, '@' || Name as PARAMETER_NAME, Position as ORDINAL_POSITION, DataType as DATA_TYPE, MaxLength as CHARACTER_MAXIMUM_LENGTH, Mode as PARAMETER_MODE from HostProcedureParameters)"),
            (New Regex("\bOBJECT_ID\s*\(\s*([\w.]+)\s*\+\s*'\.'\s*\+\s*([\w.]+)\s*\)", RegexOptions.IgnoreCase), "object_id($1 || '.' || $2)"),
            (New Regex("INFORMATION_SCHEMA\.COLUMNS", RegexOptions.IgnoreCase), "(select m.name as TABLE_NAME, p.name as COLUMN_NAME, p.type as DATA_TYPE from sqlite_master m join pragma_table_info(m.name) p where m.type = 'table')"),
            (New Regex("\b(\w+)\.query\(\s*'((?:[^']|'')*)'\s*\)", RegexOptions.IgnoreCase), "xmlquery($1, '$2', @P1)"),
            (New Regex("\bright\s*\(", RegexOptions.IgnoreCase), "tsql_right("),
            (New Regex("\bisnull\s*\(", RegexOptions.IgnoreCase), "ifnull("),
            (New Regex("\bsys\.foreign_keys\b", RegexOptions.IgnoreCase), "(select m.name || '/' || p.id as object_id, m.name as parent_object_id, p.""table"" as referenced_object_id from sqlite_master m join pragma_foreign_key_list(m.name) p where m.type = 'table' group by m.name, p.id)"),
            (New Regex("\bsys\.foreign_key_columns\b", RegexOptions.IgnoreCase), "(select m.name || '/' || p.id as constraint_object_id, m.name as parent_object_id, p.""from"" as parent_column_id from sqlite_master m join pragma_foreign_key_list(m.name) p where m.type = 'table')"),
            (New Regex("INFORMATION_SCHEMA\.TABLES", RegexOptions.IgnoreCase), "(select name as TABLE_NAME from sqlite_master where type = 'table')"),
            (New Regex("\btry_cast\s*\(\s*([\w\.]+)\s+as\s+uniqueidentifier\s*\)", RegexOptions.IgnoreCase), "tsql_guid($1)"),
            (New Regex("(?<='\)?\s+)\+(?=\s)|(?<=\s)\+(?=\s+')|(?<=\bend\s+)\+(?=\s+case\b)", RegexOptions.IgnoreCase), "||")
        }
        ''' <summary>
        ''' Only a top at the very start of the statement becomes a limit. A top inside a subquery
        ''' or after a with clause is left as written, unlike SQL Server, which accepts it there.
        ''' </summary>
        Private Shared ReadOnly TopRule As New Regex("^\s*select\s+(distinct\s+)?top\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)

        Public Shared Function ToSqlite(sql As String) As String
            Dim definition = ProcedureDefinition(sql)
            If definition IsNot Nothing Then Return definition
            sql = MoreForms(ClrForms(sql))
            For Each r In Rules
                sql = r.Pattern.Replace(sql, r.Replacement)
            Next
            Dim m = TopRule.Match(sql)
            If m.Success Then
                sql = "select " & m.Groups(1).Value & sql.Substring(m.Length) & " limit " & m.Groups(2).Value
            End If
            Return sql
        End Function
    End Class

    ' SQL Server functions that the parts' SQL calls, made available to SQLite.
    <SqliteFunction(Name:="getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Partial Public Class GetDateFunction
        Inherits SqliteFunction
        ''' <summary>
        ''' Local time as text to the whole second, unlike SQL Server's GETDATE, which gives a
        ''' datetime with fractions of a second.
        ''' </summary>
        Public Overrides Function Invoke(args() As Object) As Object
            Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
        End Function
    End Class

    <SqliteFunction(Name:="newid", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Partial Public Class NewIdFunction
        Inherits SqliteFunction
        ''' <summary>
        ''' Lower-case text without braces, unlike SQL Server's NEWID, which gives a
        ''' uniqueidentifier value shown in upper case. In a uniqueidentifier column the guid
        ''' collation ignores that case.
        ''' </summary>
        Public Overrides Function Invoke(args() As Object) As Object
            Return Guid.NewGuid().ToString()
        End Function
    End Class

    <SqliteFunction(Name:="isnull", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Partial Public Class IsNullFunction
        Inherits SqliteFunction
        ''' <summary>
        ''' Either argument comes back as it is, unlike SQL Server's ISNULL, which converts the
        ''' result to the type of its first argument.
        ''' </summary>
        Public Overrides Function Invoke(args() As Object) As Object
            Return If(args(0) Is Nothing OrElse TypeOf args(0) Is DBNull, args(1), args(0))
        End Function
    End Class

    ''' <summary>xml.query('for $d in PATH return data($d)') with sql:variable("@P1") bound to the first parameter.</summary>
    <SqliteFunction(Name:="xmlquery", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Partial Public Class XmlQueryFunction
        Inherits SqliteFunction
        ''' <summary>
        ''' Handles only the form for $x in PATH return data($x), taking PATH as an XPath, or else
        ''' the whole text as an XPath. It returns the joined inner texts as a string, unlike SQL
        ''' Server's xml query method, which takes any XQuery and returns an xml value.
        ''' </summary>
        Public Overrides Function Invoke(args() As Object) As Object
            If args(0) Is Nothing OrElse TypeOf args(0) Is DBNull Then Return DBNull.Value
            Dim query = CStr(args(1)).Replace("''", "'")
            Dim m = Regex.Match(query, "for\s+\$(\w+)\s+in\s+(.+?)\s+return\s+data\(\$\1\)")
            Dim xpath = If(m.Success, m.Groups(2).Value, query)
            xpath = Regex.Replace(xpath, "sql:variable\(""@P1""\)", "'" & CStr(args(2)) & "'")
            Dim doc As New System.Xml.XmlDocument
            doc.LoadXml(CStr(args(0)))
            Dim nodes = doc.SelectNodes(xpath)
            Return String.Concat(nodes.Cast(Of System.Xml.XmlNode).Select(Function(n) n.InnerText))
        End Function
    End Class

    Partial Public Class EDLTransaction
        Private ReadOnly conn As EDLConnection
        Private ReadOnly tran As SqliteTransaction

        Friend Sub New(conn As EDLConnection, tran As SqliteTransaction)
            Me.conn = conn
            Me.tran = tran
        End Sub

        Friend ReadOnly Property Inner As SqliteTransaction
            Get
                Return tran
            End Get
        End Property

        ''' <summary>A transaction inside another one: a savepoint of that name.</summary>
        Friend Property Savepoint As String

        Public Sub Commit()
            If Savepoint IsNot Nothing Then
                conn.ExecUnsecure("commit tran " & Savepoint)
            Else
                tran.Commit()
                conn.EndTransaction(Me)
            End If
        End Sub

        Public Sub Rollback()
            If Savepoint IsNot Nothing Then
                conn.ExecUnsecure("rollback tran " & Savepoint)
            Else
                If tran.Connection IsNot Nothing Then tran.Rollback()
                conn.EndTransaction(Me)
            End If
        End Sub
    End Class

    ''' <summary>The host connection: queries, statements and transactions on the host database.</summary>
    Partial Public Class EDLConnection
        Private ReadOnly cn As SqliteConnection
        Private transaction As EDLTransaction
        Private savepoints As Integer

        Shared Sub New()
            For Each t In GetType(EDLConnection).Assembly.GetTypes()
                If t.GetCustomAttributes(GetType(SqliteFunctionAttribute), False).Length > 0 Then SqliteFunction.RegisterFunction(t)
            Next
        End Sub

        ''' <summary>Makes sure that SQLite knows the SQL Server functions, also for the schemas' defaults.</summary>
        Friend Shared Sub RegisterFunctions()
        End Sub

        Public Sub New(env As Exact.Core.Environment)
            HostDatabase.EnsureCreated()
            cn = New SqliteConnection(HostDatabase.ConnectionString(HostDatabase.FilePath))
            cn.Open()
        End Sub

        Public Sub Close()
            cn.Close()
        End Sub

        ''' <summary>A transaction; inside an open one it is a savepoint, which SQLite nests.</summary>
        Public Function CreateTransaction(level As IsolationLevel) As EDLTransaction
            If transaction IsNot Nothing OrElse savepoints > 0 Then
                Dim name = "EDL" & Guid.NewGuid().ToString("N")
                ExecUnsecure("save tran " & name)
                Return New EDLTransaction(Me, If(transaction Is Nothing, Nothing, transaction.Inner)) With {.Savepoint = name}
            End If
            transaction = New EDLTransaction(Me, cn.BeginTransaction())
            Return transaction
        End Function

        Friend Sub EndTransaction(t As EDLTransaction)
            If transaction Is t Then transaction = Nothing
        End Sub

        ''' <summary>A value written as a SQL literal.</summary>
        Public Function Literal(value As Object, Optional kind As Integer = 0) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return "NULL"
            If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
            If TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short OrElse TypeOf value Is Double OrElse TypeOf value Is Decimal Then
                Return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)
            End If
            If TypeOf value Is Date Then Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss") & "'"
            Return "'" & TSql.GuidText(value).ToString().Replace("'", "''") & "'"
        End Function

        ''' <summary>A query of the top row (Top = 1) reads as that row.</summary>
        Public Function Query(builder As QueryBuilder, Optional parameters As Object = Nothing, Optional options As EDLQueryOptions = EDLQueryOptions.None, Optional reserved As Object = Nothing, Optional maxRows As Integer = -1) As Object
            Dim result = Run(builder.ToSql(), Merge(parameters, builder.Values), builder.ShapeOf(options), True)
            If builder.Top = 1 AndAlso options = EDLQueryOptions.None AndAlso TypeOf result Is Object(,) Then
                Dim rows = CType(result, Object(,))
                Return Enumerable.Range(0, rows.GetLength(1)).Select(Function(j) rows(0, j)).ToArray()
            End If
            Return result
        End Function

        Public Function QueryUnsecure(sql As String, Optional parameters As Object = Nothing, Optional options As EDLQueryOptions = EDLQueryOptions.None, Optional reserved As Object = Nothing, Optional maxRows As Integer = -1) As Object
            Return Run(sql, Merge(parameters, Nothing), options, True)
        End Function

        Public Function Exec(builder As ISqlBuilder, Optional parameters As Object = Nothing, Optional options As EDLQueryOptions = EDLQueryOptions.None, Optional reserved As Object = Nothing, Optional maxRows As Integer = -1) As Object
            Return Run(builder.ToSql(), Merge(parameters, builder.Values), options, False)
        End Function

        Public Function ExecUnsecure(sql As String, Optional parameters As Object = Nothing, Optional options As EDLQueryOptions = EDLQueryOptions.None, Optional reserved As Object = Nothing, Optional maxRows As Integer = -1) As Object
            Return Run(sql, Merge(parameters, Nothing), options, False)
        End Function

        Private Shared Function Merge(parameters As Object, named As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
            Dim result As New Dictionary(Of String, Object)
            If parameters IsNot Nothing Then
                Dim list As IEnumerable(Of Object)
                If TypeOf parameters Is Array Then
                    list = CType(parameters, Array).Cast(Of Object)()
                ElseIf TypeOf parameters Is IList AndAlso Not TypeOf parameters Is String Then
                    list = CType(parameters, IList).Cast(Of Object)()
                Else
                    list = {parameters}
                End If
                Dim i = 1
                For Each p In list
                    result("@P" & i) = p
                    i += 1
                Next
            End If
            If named IsNot Nothing Then
                For Each kv In named
                    result(kv.Key) = kv.Value
                Next
            End If
            Return result
        End Function

        ''' <summary>Handles @@TRANCOUNT and named begin/save/commit/rollback tran; False when the text is none of them.</summary>
        Private Function TransactionStatement(sql As String, ByRef result As Object) As Boolean
            Dim s = sql.Trim()
            If s.Equals("select @@TRANCOUNT", StringComparison.OrdinalIgnoreCase) Then
                ' Savepoints count toward @@TRANCOUNT here: save tran raises it and a rollback to
                ' a savepoint lowers it. In SQL Server, SAVE TRANSACTION and a rollback to a
                ' savepoint leave @@TRANCOUNT unchanged.
                result = If(transaction IsNot Nothing, 1, 0) + savepoints
                Return True
            End If
            Dim m = Regex.Match(s, "^(begin|save|commit|rollback)\s+tran(saction)?\s+(\w+)$", RegexOptions.IgnoreCase)
            If Not m.Success Then Return False
            Dim name = m.Groups(3).Value
            Select Case m.Groups(1).Value.ToLowerInvariant()
                Case "begin", "save"
                    RunRaw("SAVEPOINT " & name) : savepoints += 1
                Case "commit"
                    ' Commit tran with a name releases the savepoint of that name. In SQL Server,
                    ' COMMIT TRANSACTION ignores the name and only lowers @@TRANCOUNT by one.
                    RunRaw("RELEASE " & name) : savepoints -= 1
                Case "rollback"
                    RunRaw("ROLLBACK TO " & name) : RunRaw("RELEASE " & name) : savepoints -= 1
            End Select
            Return True
        End Function

        Private Sub RunRaw(sql As String)
            Using cmd = cn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Runs a statement; a missing table is SQL Server's error 208 ("Invalid object name"), as the host reports it.</summary>
        Private Function Run(sql As String, parameters As Dictionary(Of String, Object), options As EDLQueryOptions, isQuery As Boolean) As Object
            Try
                Return RunSql(sql, parameters, options, isQuery)
            Catch ex As SqliteException When ex.Message.Contains("no such table")
                Throw New EDLException(208, ex.Message)
            End Try
        End Function

        Private Function RunSql(sql As String, parameters As Dictionary(Of String, Object), options As EDLQueryOptions, isQuery As Boolean) As Object
            Dim special As Object = Nothing
            If TransactionStatement(sql, special) Then Return special
            If DescribeStatement(sql, special) Then Return special
            If ProcedureCall(sql, parameters, options, special) Then Return special
            ' A positional parameter that the caller leaves out is NULL.
            For Each m As Match In Regex.Matches(sql, "@P\d+")
                If Not parameters.ContainsKey(m.Value) Then parameters(m.Value) = Nothing
            Next
            Using cmd = cn.CreateCommand()
                cmd.CommandText = TSql.ToSqlite(sql)
                If transaction IsNot Nothing Then cmd.Transaction = transaction.Inner
                For Each kv In parameters
                    Dim v = kv.Value
                    If v Is Nothing Then v = DBNull.Value
                    If TypeOf v Is Guid Then v = v.ToString()
                    Dim g As Guid
                    If TypeOf v Is String AndAlso CStr(v).Length >= 36 AndAlso Guid.TryParse(CStr(v), g) Then v = g.ToString()
                    If TypeOf v Is Boolean Then v = If(CBool(v), 1, 0)
                    ' A DateTimeOffset goes into a datetime column as its clock time, as SQL Server converts it.
                    If TypeOf v Is DateTimeOffset Then v = CType(v, DateTimeOffset).DateTime
                    cmd.Parameters.Add(New SqliteParameter(kv.Key, v))
                Next
                If Not isQuery AndAlso options = EDLQueryOptions.None Then
                    Return cmd.ExecuteNonQuery()
                End If
                Using reader = cmd.ExecuteReader()
                    Return Shape(reader, options, cmd.CommandText)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Shapes a result as the callers read it (NULL as Nothing, a GUID as its text): one value (SingleValue, or a plain query of one
        ''' row and one column), one row as a 1-D array, the first column as a 1-D array, a DataSet,
        ''' or rows as a 2-D array. An empty result is Nothing; a NULL is Nothing, a GUID its text and
        ''' a bit 1 or 0, as the callers compare them.
        ''' </summary>
        Private Shared Function Shape(reader As IDataReader, options As EDLQueryOptions, Optional sql As String = Nothing) As Object
            If (options And EDLQueryOptions.DataSet) <> 0 Then
                Dim ds As New DataSet
                ds.Tables.Add(LoadTable(reader, sql))
                Return ds
            End If
            Dim rows As New List(Of Object())
            Do While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                For k = 0 To values.Length - 1
                    If TypeOf values(k) Is DBNull Then values(k) = Nothing
                    If TypeOf values(k) Is Guid Then values(k) = values(k).ToString()
                    If TypeOf values(k) Is Boolean Then values(k) = If(CBool(values(k)), 1, 0)
                Next
                rows.Add(values)
                ' One row, but a one-column result of Row (32) is that column's list, as its callers read it.
                If (options And (EDLQueryOptions.SingleValue Or EDLQueryOptions.ExistsCheck)) <> 0 OrElse ((options And EDLQueryOptions.Row) <> 0 AndAlso values.Length > 1) Then Exit Do
            Loop
            If rows.Count = 0 Then Return Nothing
            If (options And EDLQueryOptions.ExistsCheck) <> 0 Then Return True
            If (options And EDLQueryOptions.SingleValue) <> 0 Then Return rows(0)(0)
            If (options And EDLQueryOptions.Row) <> 0 Then Return If(rows(0).Length = 1, rows.Select(Function(r) r(0)).ToArray(), rows(0))
            If (options And EDLQueryOptions.Distinct) = EDLQueryOptions.Distinct Then Return rows.Select(Function(r) r(0)).Distinct().ToArray()
            If (options And EDLQueryOptions.Record) <> 0 AndAlso rows.Count = 1 Then Return If(rows(0).Length = 1, rows(0)(0), rows(0))
            If (options And EDLQueryOptions.FirstColumn) <> 0 Then Return rows.Select(Function(r) r(0)).ToArray()
            Dim columns = rows(0).Length
            If (options And EDLQueryOptions.Rows) = 0 AndAlso rows.Count = 1 AndAlso columns = 1 Then Return rows(0)(0)
            Dim result(rows.Count - 1, columns - 1) As Object
            For i = 0 To rows.Count - 1
                For j = 0 To columns - 1
                    result(i, j) = rows(i)(j)
                Next
            Next
            Return result
        End Function

        ''' <summary>The columns of a table: name, declared type, not null, default.</summary>
        Friend Function TableColumns(table As String) As List(Of (Name As String, Type As String, NotNull As Boolean, HasDefault As Boolean, Key As Boolean))
            Dim result As New List(Of (Name As String, Type As String, NotNull As Boolean, HasDefault As Boolean, Key As Boolean))
            Using cmd = cn.CreateCommand()
                cmd.CommandText = "select name, type, ""notnull"", dflt_value, pk from pragma_table_info(@t)"
                cmd.Parameters.Add(New SqliteParameter("@t", table))
                Using r = cmd.ExecuteReader()
                    Do While r.Read()
                        result.Add((r.GetString(0), r.GetString(1), Convert.ToInt64(r.GetValue(2)) = 1, Not r.IsDBNull(3), Convert.ToInt64(r.GetValue(4)) > 0))
                    Loop
                End Using
            End Using
            Return result
        End Function
    End Class

    Public Interface ISqlBuilder
        Function ToSql() As String
        ReadOnly Property Values As Dictionary(Of String, Object)
    End Interface

    ''' <summary>Builds a select statement; values given to AppendWhere travel as parameters @Q1...</summary>
    Partial Public Class QueryBuilder
        Implements ISqlBuilder

        Private ReadOnly selects As New List(Of String)
        Private ReadOnly froms As New List(Of String)
        Private ReadOnly wheres As New List(Of String)
        Private ReadOnly orders As New List(Of String)
        Private ReadOnly named As New Dictionary(Of String, Object)

        Public Sub New(conn As EDLConnection)
            connection = conn
        End Sub

        Public Property Distinct As Boolean
        Public Property Top As Integer

        Public Property [Select] As String
            Get
                Return String.Join(", ", selects)
            End Get
            Set(value As String)
                selects.Clear() : If Not String.IsNullOrEmpty(value) Then selects.Add(value)
            End Set
        End Property

        Public Property From As String
            Get
                Return String.Join(" ", froms)
            End Get
            Set(value As String)
                froms.Clear() : If Not String.IsNullOrEmpty(value) Then froms.Add(value)
            End Set
        End Property

        Public Property Where As String
            Get
                Return Inline(Conditions())
            End Get
            Set(value As String)
                wheres.Clear() : If Not String.IsNullOrEmpty(value) Then wheres.Add(value)
            End Set
        End Property

        ''' <summary>The where conditions joined, with their parameters still named.</summary>
        Private Function Conditions() As String
            Return String.Join(" and ", wheres.Select(Function(w) "(" & w & ")"))
        End Function

        Public Property OrderBy As String
            Get
                Return String.Join(", ", orders)
            End Get
            Set(value As String)
                orders.Clear() : If Not String.IsNullOrEmpty(value) Then orders.Add(value)
            End Set
        End Property

        Public ReadOnly Property Values As Dictionary(Of String, Object) Implements ISqlBuilder.Values
            Get
                Return named
            End Get
        End Property

        Public Sub AppendSelect(columns As String)
            selects.Add(columns)
        End Sub

        Public Sub AppendFrom(table As String)
            froms.Add(If(froms.Count = 0, table, ", " & table))
        End Sub

        Public Sub AppendFrom(join As JoinType, table As String, onClause As String)
            Dim word = If(join = JoinType.Left, "left join", "inner join")
            froms.Add(word & " " & table & " on " & onClause)
        End Sub

        Private Function AddValue(value As Object) As String
            Dim name = "@Q" & (named.Count + 1)
            named(name) = value
            Return name
        End Function

        Private Shared Function Compare(column As String, op As Operators, p As String) As String
            Select Case op
                Case Operators.Like, Operators.IsInList_Like : Return column & " like " & p
                Case Operators.StartsWith : Return column & " like " & p & " || '%'"
                Case Operators.NotEqual : Return column & " <> " & p
                Case Operators.Greater : Return column & " > " & p
                Case Operators.GreaterOrEqual : Return column & " >= " & p
                Case Operators.Less : Return column & " < " & p
                Case Operators.NotLike : Return column & " not like " & p
                Case Operators.GreaterThanOrEqual : Return column & " >= " & p
                Case Operators.SmallerThanOrEqual : Return column & " <= " & p
                Case Else : Return column & " = " & p
            End Select
        End Function

        Public Sub AppendWhere(column As String, value As Object)
            wheres.Add(column & " = " & AddValue(value))
        End Sub

        ''' <summary>
        ''' A value Nothing compares with NULL (is null, is not null); the list and empty operators,
        ''' and an array of values, go through ListCondition.
        ''' </summary>
        Public Sub AppendWhere(column As String, op As Operators, value As Object)
            If value Is Nothing AndAlso op < Operators.In Then
                wheres.Add(column & If(op = Operators.NotLike OrElse op = Operators.NotEqual, " is not null", " is null"))
                Return
            End If
            If (op >= Operators.In AndAlso op <= Operators.IsNotEmpty) OrElse (TypeOf value Is Array AndAlso Not TypeOf value Is Byte()) Then
                wheres.Add(ListCondition(column, op, value))
                Return
            End If
            If op = Operators.Like OrElse op = Operators.IsInList_Like Then
                Dim s = CStr(value)
                If Not s.Contains("%") Then s = "%" & s & "%"
                value = s
            End If
            wheres.Add(Compare(column, op, AddValue(value)))
        End Sub

        Public Sub AppendWhere(column As String, fromValue As Object, toValue As Object)
            If fromValue IsNot Nothing Then wheres.Add(column & " >= " & AddValue(fromValue))
            If toValue IsNot Nothing Then wheres.Add(column & " <= " & AddValue(toValue))
        End Sub

        Public Sub AppendWhereUnsecure(condition As String)
            wheres.Add(condition)
        End Sub

        ''' <summary>A condition on parameter n; one on the table's key column ID may be a key look-up (see ShapeOf).</summary>
        Public Sub AppendWhereParameter(column As String, parameterNumber As Integer)
            wheres.Add(column & " = @P" & parameterNumber)
        End Sub

        Public Sub AppendWhereParameter(column As String, op As Operators, parameterNumber As Integer)
            wheres.Add(Compare(column, op, "@P" & parameterNumber))
        End Sub

        Public Sub AppendOrderBy(column As String, Optional descending As Boolean = False)
            orders.Add(column & If(descending, " desc", ""))
        End Sub

        Public Function ToSql() As String Implements ISqlBuilder.ToSql
            ' A select of constants only (no table) has no from clause.
            Dim fromText = String.Join(" ", froms).Replace(" , ", ", ")
            Dim sql = "select " & If(Distinct, "distinct ", "") & If(selects.Count = 0, "*", [Select]) & If(fromText.Trim().Length = 0, "", " from " & fromText)
            If wheres.Count > 0 Then sql &= " where " & Conditions()
            If Not String.IsNullOrEmpty(GroupBy) Then sql &= " group by " & GroupBy
            If orders.Count > 0 Then sql &= " order by " & OrderedBy()
            If Top > 0 Then sql &= " limit " & Top
            Return sql
        End Function

        Public Overrides Function ToString() As String
            Return ToSql()
        End Function
    End Class

    Partial Public Class DeleteBuilder
        Implements ISqlBuilder

        Public Sub New(conn As EDLConnection)
        End Sub

        Public Property Table As String
        Public Property Where As String

        Public ReadOnly Property Values As New Dictionary(Of String, Object) Implements ISqlBuilder.Values

        Public Function ToSql() As String Implements ISqlBuilder.ToSql
            Return "delete from " & Table & If(String.IsNullOrEmpty(Where), "", " where " & Where)
        End Function
    End Class

    Partial Public Class InsertBuilder
        Implements ISqlBuilder

        Private ReadOnly columns As New List(Of (Name As String, Number As Integer))

        Public Sub New(conn As EDLConnection)
        End Sub

        Public Property Table As String

        Public ReadOnly Property Values As New Dictionary(Of String, Object) Implements ISqlBuilder.Values

        Public Sub AppendParameter(column As String, parameterNumber As Integer)
            columns.Add((column, parameterNumber))
        End Sub

        Public Function ToSql() As String Implements ISqlBuilder.ToSql
            Return "insert into " & Table & " (" & String.Join(", ", columns.Select(Function(c) c.Name)) & ") values (" & String.Join(", ", columns.Select(Function(c) If(c.Number > 0, "@P" & c.Number, "@F" & -c.Number))) & ")"
        End Function
    End Class

End Namespace
