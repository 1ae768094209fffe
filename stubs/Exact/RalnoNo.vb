' Stand-in for the parts of the host ERP's SDK that RalnoNo's libraries call (025, 027, 029, 030,
' 028): entity props and modes, documents and their attachments, host mail, scheduled-job logging
' and command line. Plain behaviour only.
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports Exact.Core
Imports Exact.Data

Namespace Exact.Repository

    Public Enum ERBasicType
        [String]
        [Integer]
        [Double]
        [Boolean]
        DateTime
        Guid
        Binary
        Blob = Binary
        Picture
        HID
        Number = [Double]
        Money
        conString = [String]
        conBoolean = [Boolean]
        conBinary = Binary
    End Enum

    Partial Public Class Prop
        Public Property BasicType As ERBasicType
    End Class

    Partial Public Class BusinessComponent
        ''' <summary>Set by the host when the record is saved as a copy: the rules then run in copy mode.</summary>
        Public Property Copying As Boolean

        Private Shared Function BasicTypeOf(columnType As String) As ERBasicType
            Dim t = columnType.ToLowerInvariant()
            If t.Contains("date") OrElse t.Contains("time") Then Return ERBasicType.DateTime
            If t.Contains("uniqueidentifier") Then Return ERBasicType.Guid
            If t = "bit" Then Return ERBasicType.Boolean
            If t.Contains("int") Then Return ERBasicType.Integer
            If t.Contains("float") OrElse t.Contains("decimal") OrElse t.Contains("numeric") OrElse t.Contains("money") Then Return ERBasicType.Double
            If t.Contains("binary") OrElse t.Contains("image") Then Return ERBasicType.Binary
            Return ERBasicType.String
        End Function

        ''' <summary>A new record starts with its columns' defaults and, with a human ID (HID), the next free number.</summary>
        Private Sub NewRecordValues()
            Dim defaults = env.Connection.QueryUnsecure("select name, dflt_value from pragma_table_info(@P1) where dflt_value is not null and pk = 0", Table, EDLQueryOptions.Rows)
            If defaults IsNot Nothing Then
                For i = 0 To UBound(defaults)
                    props(CStr(defaults(i, 0))).Value = env.Connection.QueryUnsecure("select " & CStr(defaults(i, 1)), Nothing, EDLQueryOptions.SingleValue)
                Next
            End If
            If Not columns.Any(Function(c) c.Name.Equals("HID", StringComparison.OrdinalIgnoreCase)) Then Return
            Dim max = env.Connection.QueryUnsecure("select max(HID) from " & Table, Nothing, EDLQueryOptions.SingleValue)
            props("HID").Value = If(max Is Nothing, 1, CInt(max) + 1)
        End Sub

        Public Function Delete(id As Object) As Boolean
            If Not Edit(id) Then Return False
            Return Delete()
        End Function

        ''' <summary>Runs the rules' validation of the props, as a save does; False with Errors filled when they refuse.</summary>
        Public Function Validate() As Boolean
            Errors.Clear()
            PushProps()
            For Each erc In Rules.OfType(Of IErcValidate)()
                For Each p In props.Values
                    If Not erc.Validate(p.Name) Then Errors.Add(If(erc.ValidationError(p.Name), p.Name))
                Next
            Next
            ' A refusal is thrown, as the callers (a validate button, the merge's document check) catch it.
            If Errors.Count > 0 Then Throw New Exact.Common.FunctionalException(String.Join(vbCrLf, Errors))
            Return True
        End Function
    End Class

End Namespace

Namespace Exact.Core

    Partial Public NotInheritable Class Registrations
        ''' <summary>The third field of the "kind name value" lines, for registrations that name no class.</summary>
        Public Shared Function Names(kind As String, name As String) As List(Of String)
            Return Lines(kind, name).Where(Function(x) x <> "").ToList()
        End Function
    End Class

    Partial Public Class Environment
        ''' <summary>The command line that started the scheduled job (Host.exe job Class NAME=value ...).</summary>
        Public ReadOnly Property ProcessCommand As String
            Get
                Return System.Environment.CommandLine
            End Get
        End Property

    End Class


End Namespace

Namespace Exact.Documents.Common

    ''' <summary>Host documents: attachments stored on a record (EntityType 1 a request, 2 a document).</summary>
    Partial Public Class DocFunctionsInc

        ''' <summary>The documents have the standard structure (no owner fields).</summary>
        Public ReadOnly Property StandardDocStructure As Boolean
            Get
                Return True
            End Get
        End Property

        Public Sub InsertDocumentAttachment(entityID As Object, entityType As Integer, fileName As String, data As Byte())
            Dim extension = If(Path.GetExtension(fileName), "").TrimStart("."c)
            env.Connection.ExecUnsecure("insert into Attachments (ID, Entity, EntityType, Attachment, AttachmentFileName, AttachmentFileExtension) values (@P1, @P2, @P3, @P4, @P5, @P6)",
                                        New Object() {Guid.NewGuid(), entityID, entityType, data, fileName, extension})
        End Sub
    End Class

End Namespace

Namespace Exact.Documents.Tools

    ''' <summary>Host mail: a message is written as an .eml file into App_Data/mail.</summary>
    Partial Public NotInheritable Class ExactSmtpMail
        Private Shared folder As String

        Public Shared Sub InitMail(env As Environment)
            folder = Path.Combine(HostDatabase.WebRoot, "App_Data", "mail")
            Directory.CreateDirectory(folder)
        End Sub

        ''' <summary>The html's images go with the message as the caller's own attachments; nothing more to embed.</summary>
        Public Shared Sub EmbedImagesInMail(env As Environment, html As String, attachments As System.Net.Mail.AttachmentCollection)
        End Sub

        Public Shared Sub Send(message As System.Net.Mail.MailMessage)
            Dim client As New System.Net.Mail.SmtpClient With {.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = folder}
            client.Send(message)
        End Sub
    End Class

End Namespace

Namespace Exact.Common

    ''' <summary>An error that the user caused and can mend, as opposed to a fault of the program.</summary>
    Partial Public Class FunctionalException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace Exact.Data

    Public Enum EDLDataType
        [String] = 1
        [Integer]
        [Double]
        [Date]
        Guid
    End Enum

    Partial Public Class EDLException
        Inherits Exception

        Public Sub New(code As Integer, message As String)
            MyBase.New(message)
            Me.Code = code
        End Sub

        Public ReadOnly Property Code As Integer
    End Class

    Partial Public Class QueryBuilder
        Private parameterCount As Integer
        Private keyLookup As Boolean

        ''' <summary>
        ''' Without options a builder's rows come as a 2-D array; a look-up by a key parameter
        ''' (AppendWhereParameter without a number, or on the key column ID for other columns than
        ''' the key) gives its one record, or that record's one value.
        ''' </summary>
        Friend Function ShapeOf(options As EDLQueryOptions) As EDLQueryOptions
            If options <> EDLQueryOptions.None Then Return options
            Dim idLookup = wheres.Any(Function(w) Regex.IsMatch(w, "^ID = @P\d+$", RegexOptions.IgnoreCase)) AndAlso Not Regex.IsMatch([Select], "(^|[\s,.])ID($|[\s,])", RegexOptions.IgnoreCase)
            Return If(keyLookup OrElse idLookup, EDLQueryOptions.Record, EDLQueryOptions.Rows)
        End Function

        Public ReadOnly Property SQL As String
            Get
                Return Inline(ToSql())
            End Get
        End Property

        ''' <summary>A condition on the next positional parameter (@P1, @P2, ... in the order appended).</summary>
        Public Sub AppendWhereParameter(column As String, dataType As EDLDataType)
            parameterCount += 1
            wheres.Add(column & " = @P" & parameterCount)
        End Sub

        Public Sub AppendWhereParameter(column As String)
            AppendWhereParameter(column, EDLDataType.String)
            keyLookup = IsKeyColumn(column)
        End Sub

        Public Sub AppendWhere(column As String, op As Operators)
            wheres.Add(ListCondition(column, op, Nothing))
        End Sub

        Public Sub AppendWhere(condition As LogicalBuilder)
            If condition.SQL.Length > 0 Then wheres.Add(condition.SQL)
        End Sub

        ''' <summary>A join whose on-clause also compares two columns with given values.</summary>
        Public Sub AppendFrom(join As JoinType, table As String, onClause As String, column1 As String, value1 As Object, column2 As String, value2 As Object)
            AppendFrom(join, table, onClause & " and " & column1 & " = " & AddValue(value1) & " and " & column2 & " = " & AddValue(value2))
        End Sub

        ''' <summary>The conditions that take a list (in, not in, like any) or no value (null, empty).</summary>
        Private Function ListCondition(column As String, op As Operators, value As Object) As String
            Select Case op
                Case Operators.IsNull : Return column & " is null"
                Case Operators.IsNotNull : Return column & " is not null"
                Case Operators.IsEmpty : Return "(" & column & " is null or " & column & " = '')"
                Case Operators.IsNotEmpty : Return "(" & column & " is not null and " & column & " <> '')"
            End Select
            Dim items = If(TypeOf value Is Array, CType(value, Array).Cast(Of Object)().ToList(), New List(Of Object) From {value})
            If items.Count = 0 Then Return If(op = Operators.NotIn_, "1 = 1", "1 = 0")
            If op = Operators.Like OrElse op = Operators.IsInList_Like Then
                Return "(" & String.Join(" or ", items.Select(Function(v) column & " like " & AddValue(v))) & ")"
            End If
            Return column & If(op = Operators.NotIn_, " not in (", " in (") & String.Join(", ", items.Select(Function(v) AddValue(v))) & ")"
        End Function
    End Class

    ''' <summary>Conditions joined by and/or; its SQL holds the values as literals, to be placed in other SQL.</summary>
    Partial Public MustInherit Class LogicalBuilder
        Private ReadOnly conn As EDLConnection
        Private ReadOnly conditions As New List(Of String)
        Private ReadOnly joiner As String

        Protected Sub New(conn As EDLConnection, joiner As String)
            Me.conn = conn
            Me.joiner = joiner
        End Sub

        Public Sub AppendWhere(column As String, value As Object)
            conditions.Add(column & " = " & conn.Literal(value))
        End Sub

        Public Sub AppendWhere(column As String, op As Operators, Optional value As Object = Nothing)
            Select Case op
                Case Operators.IsNull : conditions.Add(column & " is null")
                Case Operators.IsNotNull : conditions.Add(column & " is not null")
                Case Operators.IsEmpty : conditions.Add("(" & column & " is null or " & column & " = '')")
                Case Operators.IsNotEmpty : conditions.Add("(" & column & " is not null and " & column & " <> '')")
                Case Operators.NotEqual : conditions.Add(column & " <> " & conn.Literal(value))
                Case Operators.Like : conditions.Add(column & " like " & conn.Literal(value))
                Case Operators.NotLike : conditions.Add(column & " not like " & conn.Literal(value))
                Case Else : conditions.Add(column & " = " & conn.Literal(value))
            End Select
        End Sub

        Public ReadOnly Property SQL As String
            Get
                If conditions.Count = 0 Then Return ""
                Return "(" & String.Join(" " & joiner & " ", conditions) & ")"
            End Get
        End Property
    End Class

    Partial Public Class AndBuilder
        Inherits LogicalBuilder
        Public Sub New(conn As EDLConnection)
            MyBase.New(conn, "and")
        End Sub
    End Class

    Partial Public Class OrBuilder
        Inherits LogicalBuilder
        Public Sub New(conn As EDLConnection)
            MyBase.New(conn, "or")
        End Sub
    End Class

    ''' <summary>The union of queries, selected from as one table.</summary>
    Partial Public Class UnionBuilder
        Implements ISqlBuilder

        Private ReadOnly queries As New List(Of QueryBuilder)

        Public Sub New(conn As EDLConnection)
        End Sub

        Public Property FromAlias As String = "u"
        Public Property OrderBy As String
        Private selects As String

        Public Sub AddQuery(query As QueryBuilder)
            queries.Add(query)
        End Sub

        Public Sub AppendSelect(columns As String)
            selects = If(selects Is Nothing, columns, selects & ", " & columns)
        End Sub

        Public ReadOnly Property Values As Dictionary(Of String, Object) Implements ISqlBuilder.Values
            Get
                Return queries.SelectMany(Function(q) q.Values).GroupBy(Function(kv) kv.Key).ToDictionary(Function(g) g.Key, Function(g) g.First().Value)
            End Get
        End Property

        Public Function ToSql() As String Implements ISqlBuilder.ToSql
            Dim sql = "select " & If(selects, "*") & " from (" & String.Join(" union ", queries.Select(Function(q) q.ToSql())) & ") " & FromAlias
            If Not String.IsNullOrEmpty(OrderBy) Then sql &= " order by " & OrderBy
            Return sql
        End Function
    End Class

    ''' <summary>Builds an update: set values travel as parameters @U1..., conditions as in QueryBuilder.</summary>
    Partial Public Class DeleteBuilder
        Public Property From As String
            Get
                Return Table
            End Get
            Set(value As String)
                Table = value
            End Set
        End Property

        Public Sub AppendWhereParameter(column As String, parameterNumber As Integer)
            Where = If(String.IsNullOrEmpty(Where), "", Where & " and ") & column & " = @P" & parameterNumber
        End Sub
    End Class

    Partial Public Class EDLConnection
        ''' <summary>
        ''' A result as a table whose integer columns are Int32 (as the server's int), bigint ones
        ''' Int64; without rows, a column that is an integer literal ("1 as [name]") is an int too.
        ''' </summary>
        Private Shared Function LoadTable(reader As IDataReader, sql As String) As DataTable
            Dim table As New DataTable("Table")
            For i = 0 To reader.FieldCount - 1
                Dim type = reader.GetFieldType(i)
                If String.IsNullOrEmpty(reader.GetDataTypeName(i)) AndAlso sql IsNot Nothing AndAlso Regex.IsMatch(sql, "[\s,]-?\d+\s+as\s+\[?" & Regex.Escape(reader.GetName(i)) & "\]?(\s|$)", RegexOptions.IgnoreCase) Then type = GetType(Long)
                If type Is GetType(Long) AndAlso Not reader.GetDataTypeName(i).ToLowerInvariant().Contains("bigint") Then type = GetType(Integer)
                If type Is GetType(Object) Then type = GetType(String)
                table.Columns.Add(reader.GetName(i), type)
            Next
            Do While reader.Read()
                Dim row = table.NewRow()
                For i = 0 To reader.FieldCount - 1
                    Dim v = reader.GetValue(i)
                    row(i) = If(TypeOf v Is DBNull, DBNull.Value, Convert.ChangeType(v, table.Columns(i).DataType))
                Next
                table.Rows.Add(row)
            Loop
            Return table
        End Function

        Public Function Query(builder As UnionBuilder, Optional parameters As Object = Nothing, Optional options As EDLQueryOptions = EDLQueryOptions.None, Optional reserved As Object = Nothing, Optional maxRows As Integer = -1) As Object
            Return Run(builder.ToSql(), Merge(parameters, builder.Values), options, True)
        End Function

        ''' <summary>
        ''' The server's "EXEC sp_describe_first_result_set @tsql = '...'": one row per result column
        ''' of the query (name, column_ordinal, system_type_name), without its rows. A column that
        ''' is an expression without an alias has no name.
        ''' </summary>
        Private Function DescribeStatement(sql As String, ByRef result As Object) As Boolean
            Dim table = Describe(cn, If(transaction Is Nothing, Nothing, transaction.Inner), sql)
            If table Is Nothing Then Return False
            Dim ds As New DataSet
            ds.Tables.Add(table)
            result = ds
            Return True
        End Function

        ''' <summary>The rows of a describe statement on a SQLite connection (also the SQL Server stand-in's); Nothing for other SQL.</summary>
        Public Shared Function Describe(cn As Mono.Data.Sqlite.SqliteConnection, inner As Mono.Data.Sqlite.SqliteTransaction, sql As String) As DataTable
            Dim m = Regex.Match(sql, "^\s*exec(ute)?\s+sp_describe_first_result_set\s+@tsql\s*=\s*N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
            If Not m.Success Then Return Nothing
            Dim table As New DataTable("Table")
            table.Columns.Add("name", GetType(String))
            table.Columns.Add("column_ordinal", GetType(Integer))
            table.Columns.Add("system_type_name", GetType(String))
            Using cmd = cn.CreateCommand()
                cmd.CommandText = TSql.ToSqlite(m.Groups(2).Value.Replace("''", "'"))
                cmd.Transaction = inner
                Using reader = cmd.ExecuteReader()
                    Dim first = reader.Read()
                    For i = 0 To reader.FieldCount - 1
                        Dim name = reader.GetName(i)
                        If name.IndexOfAny("()+-*/',".ToCharArray()) >= 0 Then name = ""
                        Dim type = reader.GetDataTypeName(i)
                        If String.IsNullOrEmpty(type) OrElse Not Regex.IsMatch(type, "[a-z]", RegexOptions.IgnoreCase) Then
                            Dim v = If(first, reader.GetValue(i), Nothing)
                            type = If(TypeOf v Is Long OrElse TypeOf v Is Integer, "int", If(TypeOf v Is Double, "float", If(TypeOf v Is Byte(), "varbinary(max)", "nvarchar(max)")))
                        End If
                        table.Rows.Add(name, i + 1, type.ToLowerInvariant())
                    Next
                End Using
            End Using
            Return table
        End Function
    End Class

    ' T-SQL functions that the parts' SQL calls, made available to SQLite.
    <Mono.Data.Sqlite.SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
    Partial Public Class RightFunction
        Inherits Mono.Data.Sqlite.SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If args(0) Is Nothing OrElse TypeOf args(0) Is DBNull Then Return DBNull.Value
            Dim s = CStr(args(0))
            Dim n = Math.Min(CInt(args(1)), s.Length)
            Return s.Substring(s.Length - n)
        End Function
    End Class

    ''' <summary>OBJECT_NAME of the catalog rewrite: its objects are named by their names already.</summary>
    <Mono.Data.Sqlite.SqliteFunction(Name:="object_name", Arguments:=1, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
    Partial Public Class ObjectNameFunction
        Inherits Mono.Data.Sqlite.SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return args(0)
        End Function
    End Class

    <Mono.Data.Sqlite.SqliteFunction(Name:="col_name", Arguments:=2, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
    Partial Public Class ColNameFunction
        Inherits Mono.Data.Sqlite.SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return args(1)
        End Function
    End Class

End Namespace

Namespace Exact.Common

    Public Enum LicenseReturnType
        Active = 3
    End Enum

    ''' <summary>The host's terms as seen through their base type.</summary>
    Partial Public MustInherit Class BaseTerm
        Public Function [String](termID As Integer, text As String) As String
            Return CType(Me, Exact.Core.Term).String(termID, text)
        End Function
    End Class

End Namespace

Namespace Exact.Core

    Partial Public Class Term
        Inherits Exact.Common.BaseTerm
    End Class

    Partial Public Class SDKModule
        Public Property ID As Integer
    End Class

    ''' <summary>The host's add-on modules (none installed here).</summary>
    Partial Public Class SDKInfo
        Public ReadOnly Property Modules As New List(Of SDKModule)
    End Class

    Partial Public Class UserInfo
        Public Property ResourceID As Integer
        Public Property UserName As String
        Public Property FullName As String
    End Class

    Partial Public Class Environment
        Public ReadOnly Property SDK As New SDKInfo

        ''' <summary>The administrator holds every role; other users none.</summary>
        Public Function IsUserInRole(role As Object, Optional a As Object = Nothing, Optional b As Object = Nothing, Optional c As Object = Nothing) As Boolean
            Return IsAdmin
        End Function

        Public ReadOnly Property UserInfo As UserInfo
            Get
                Dim name = Connection.QueryUnsecure("select fullname from humres where res_id = @P1", ResourceID, EDLQueryOptions.SingleValue)
                Return New UserInfo With {.ResourceID = ResourceID, .UserName = "user" & ResourceID, .FullName = If(name, "")}
            End Get
        End Property

        Public Function FormatNumber(value As Object, decimals As Integer, leadingDigit As Boolean, parentheses As Boolean, groupDigits As Boolean) As String
            Return CDbl(value).ToString(If(groupDigits, "N", "F") & decimals, System.Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
