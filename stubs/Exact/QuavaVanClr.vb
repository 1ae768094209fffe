' Stand-in for SQL Server's CLR functions, which QuavaVan's settings page installs from 002's assembly
' (QuavaVanSettings.ascx's script) and its rules call in their criteria. "create assembly name from
' 'path'" loads the assembly and keeps it in HostAssemblies (sys.assemblies); "create function ...
' as external name assembly.[class].method" keeps the function in HostFunctions, so that every
' connection has it; "drop function"/"drop assembly" (also after "if object_id('...') is not null"
' or "if exists(...)") remove them. A call dbo.name(...) runs the method through clr_function; a
' table function (returns table) gives the rows of its fill-row method where a query selects from it.
' The lines that only prepare a real server (sp_configure, reconfigure, trustworthy, the assembly's
' hash, sp_add_trusted_assembly) do nothing.
Imports System.Data.SqlTypes
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.Server
Imports Mono.Data.Sqlite

Namespace Exact.Data

    Partial Public NotInheritable Class TSql
        Private Const Options = RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline
        Private Shared ReadOnly ServerPreparation As New Regex("^[ \t]*(?:exec(?:ute)?\s+sp_configure\s+N?'[^']*'\s*,\s*\d+|reconfigure(?:\s+with\s+override)?|alter\s+database\s+\S+\s+set\s+trustworthy\s+\w+|declare\s+(@\w+)\s+varbinary\s*\(\s*\d+\s*\)\s+set\s+\1\s*=\s*\(\s*select\s+hashbytes\s*\(.*?openrowset\s*\(\s*bulk\b.*?\)\s*as\s+\w+\s*\)|exec(?:ute)?\s+sp_add_trusted_assembly\b[^;]*)\s*;?", Options)
        Private Shared ReadOnly DropObject As New Regex("^[ \t]*(?:if\s+(.+?)\s+)?drop\s+(function|assembly)\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*;?", Options)
        Private Shared ReadOnly CreateAssembly As New Regex("^[ \t]*create\s+assembly\s+\[?(\w+)\]?\s+from\s+N?'([^']*)'(?:\s+with\s+permission_set\s*=\s*\w+)?\s*;?", Options)
        Private Shared ReadOnly CreateFunction As New Regex("^[ \t]*create\s+function\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?\s*\(.*?\)\s*returns\s+(?:table\s*\((.*?)\)|.*?)\s*as\s+external\s+name\s+\[?(\w+)\]?\.\[?([\w.]+)\]?\.\[?(\w+)\]?\s*;?", Options)
        Private Shared ReadOnly FunctionCall As New Regex("(?:\[dbo\]|\bdbo)\.\[?(\w+)\]?\s*\(", RegexOptions.IgnoreCase)

        ''' <summary>The CLR forms of a batch: its statements on the catalog, or its calls of CLR functions.</summary>
        Friend Shared Function ClrForms(sql As String) As String
            sql = Regex.Replace(sql, "\bobject_id\s*\(\s*N?'(?:\[?dbo\]?\.)?\[?(\w+)\]?'\s*\)", "(select object_id(Name) from (select Name from HostFunctions union all select Name from HostProcedures union all select name from sqlite_master) where Name = '$1' collate nocase)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bsys\.assemblies\b", "(select Name as name from HostAssemblies)", RegexOptions.IgnoreCase)
            Dim statement = ServerPreparation.IsMatch(sql) OrElse DropObject.IsMatch(sql) OrElse CreateAssembly.IsMatch(sql) OrElse CreateFunction.IsMatch(sql)
            If Not statement Then Return ClrCalls(sql)
            ' A statement that does nothing (and counts no rows).
            sql = ServerPreparation.Replace(sql, "delete from HostAssemblies where 0;")
            sql = DropObject.Replace(sql, Function(m) "delete from " & If(m.Groups(2).Value.ToLowerInvariant() = "function", "HostFunctions", "HostAssemblies") & " where Name = " & Quote(m.Groups(3).Value) & If(m.Groups(1).Success, " and (" & m.Groups(1).Value & ")", "") & ";")
            sql = CreateAssembly.Replace(sql, Function(m)
                                                  Assembly.LoadFrom(m.Groups(2).Value)
                                                  Return "insert into HostAssemblies (Name, Path) values (" & Quote(m.Groups(1).Value) & ", " & Quote(m.Groups(2).Value) & ");"
                                              End Function)
            Return CreateFunction.Replace(sql, Function(m) "insert into HostFunctions (Name, AssemblyName, ClassName, Method, Columns) values (" & Quote(m.Groups(1).Value) & ", " & Quote(m.Groups(3).Value) & ", " & Quote(m.Groups(4).Value) & ", " & Quote(m.Groups(5).Value) & ", " &
                If(m.Groups(2).Success, Quote(String.Join(",", SplitOutside(m.Groups(2).Value, ","c).Select(Function(c) c.Split(" "c)(0).Trim("["c, "]"c)))), "null") & ");")
        End Function

        ''' <summary>dbo.name( of a function in HostFunctions (not one of the schemas'): clr_function('path', 'class', 'method', ...; a table function as a subquery of its rows.</summary>
        Private Shared Function ClrCalls(sql As String) As String
            Dim calls = FunctionCall.Matches(sql).Cast(Of Match).Where(Function(c) Not Functions().ContainsKey(c.Groups(1).Value)).ToList()
            If calls.Count = 0 OrElse Not IO.File.Exists(HostDatabase.FilePath) Then Return sql
            Dim known As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
            Using cn As New SqliteConnection(HostDatabase.ConnectionString(HostDatabase.FilePath))
                cn.Open()
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = "select f.Name, a.Path, f.ClassName, f.Method, f.Columns from HostFunctions f join HostAssemblies a on a.Name = f.AssemblyName"
                    Using r = cmd.ExecuteReader()
                        Do While r.Read()
                            known(r.GetString(0)) = {r.GetString(1), r.GetString(2), r.GetString(3), If(r.IsDBNull(4), Nothing, r.GetString(4))}
                        Loop
                    End Using
                End Using
            End Using
            ' From the last call to the first, so that a call inside another one's arguments is done first.
            For Each m In calls.AsEnumerable().Reverse().Where(Function(c) known.ContainsKey(c.Groups(1).Value))
                Dim f = known(m.Groups(1).Value)
                Dim head = "clr_function(" & Quote(f(0)) & ", " & Quote(f(1)) & ", " & Quote(f(2)) & If(Regex.IsMatch(sql.Substring(m.Index + m.Length), "^\s*\)"), "", ", ")
                If f(3) Is Nothing Then
                    sql = sql.Substring(0, m.Index) & head & sql.Substring(m.Index + m.Length)
                Else
                    Dim close = ClosingParenthesis(sql, m.Index + m.Length)
                    Dim columns = String.Join(", ", f(3).Split(","c).Select(Function(c, i) "json_extract(value, '$[" & i & "]') as " & c))
                    sql = sql.Substring(0, m.Index) & "(select " & columns & " from json_each(" & head & sql.Substring(m.Index + m.Length, close - m.Index - m.Length + 1) & "))" & sql.Substring(close + 1)
                End If
            Next
            Return sql
        End Function

        Private Shared Function ClosingParenthesis(sql As String, start As Integer) As Integer
            Dim depth = 0, inQuote = False
            For i = start To sql.Length - 1
                If sql(i) = "'"c Then inQuote = Not inQuote
                If inQuote Then Continue For
                If sql(i) = "("c Then depth += 1
                If sql(i) = ")"c Then depth -= 1
                If depth < 0 Then Return i
            Next
            Throw New InvalidOperationException("Incorrect syntax near '" & sql.Substring(start) & "'.")
        End Function
    End Class

    ''' <summary>clr_function(path, class, method, arguments...): the method of the assembly run on SQL types; a table function's rows as a JSON array of arrays.</summary>
    <SqliteFunction(Name:="clr_function", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Partial Public Class ClrFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim type = Assembly.LoadFrom(CStr(args(0))).GetType(CStr(args(1)), True)
            Dim method = type.GetMethod(CStr(args(2)))
            Dim parameters = method.GetParameters().Select(Function(p, i) SqlValue(p.ParameterType, args(i + 3))).ToArray()
            Dim result = method.Invoke(Nothing, parameters)
            If method.ReturnType IsNot GetType(IEnumerable) Then Return Value(result)
            If result Is Nothing Then Return "[]"
            Dim fill = type.GetMethod(method.GetCustomAttribute(Of SqlFunctionAttribute)().FillRowMethodName)
            Dim rows As New List(Of String)
            For Each item In CType(result, IEnumerable)
                Dim row = New Object(fill.GetParameters().Length - 1) {}
                row(0) = item
                fill.Invoke(Nothing, row)
                rows.Add("[" & String.Join(",", row.Skip(1).Select(Function(v) Value(v)).Select(Function(v) If(TypeOf v Is DBNull, "null", """" & Regex.Replace(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), "[\\""\x00-\x1f]", Function(c) "\u" & AscW(c.Value(0)).ToString("x4")) & """"))) & "]")
            Next
            Return "[" & String.Join(",", rows) & "]"
        End Function

        ''' <summary>A SQLite value as the SQL type (SqlString, ...) that the method takes.</summary>
        Private Shared Function SqlValue(type As Type, value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return type.GetField("Null").GetValue(Nothing)
            Return Activator.CreateInstance(type, Convert.ChangeType(value, type.GetProperty("Value").PropertyType, Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>A SQL type's value for SQLite: NULL, a bit as 1 or 0, or its value.</summary>
        Private Shared Function Value(result As Object) As Object
            If result Is Nothing OrElse TypeOf result Is INullable AndAlso CType(result, INullable).IsNull Then Return DBNull.Value
            If TypeOf result Is INullable Then result = result.GetType().GetProperty("Value").GetValue(result)
            If TypeOf result Is Boolean Then Return If(CBool(result), 1, 0)
            Return result
        End Function
    End Class

End Namespace
