' Stand-in for the parts of the host ERP's SDK that GarlaLix (001, 015-018) calls: the process log,
' human IDs, the update builder, HTML script removal, document attachments and pictures, and the
' rebuild of a request's workflow. Plain behaviour only.
Imports System.Text.RegularExpressions
Imports System.Web
Imports Exact.Data

Namespace Exact.Core

    Public Enum ProcessLogTypes
        Information
        Warning
        [Error]
        Error_Message
        Exception
        pltStart
        pltEnd
        pltInfo
        pltError
    End Enum

    Partial Public Class Environment
        ''' <summary>A line of a scheduled job's log, written to the host's console.</summary>
        Public Sub LogProcess(processName As String, type As ProcessLogTypes, message As String)
            Console.WriteLine(processName & " " & type.ToString() & ": " & message)
        End Sub
    End Class


    Partial Public MustInherit Class ProcessBase
        Protected Sub New()
        End Sub

        Protected Sub New(environment As Environment)
            env = environment
            conn = environment.Connection
        End Sub
    End Class

End Namespace

Namespace Exact.Core.Free

    ''' <summary>Removes scripts from HTML: script elements, event attributes and javascript: links.</summary>
    Partial Public Class RegExMatch
        Public Enum RegExMode
            RemoveSimpleHTMLTagsOnly
            HtmlTagPairs
        End Enum

        Public Sub New(mode As RegExMode)
        End Sub

        Public Function RemoveScript(html As String, removeEvents As Boolean) As String
            html = Regex.Replace(html, "<script\b[^>]*>.*?</script\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If removeEvents Then html = Regex.Replace(html, "\s+on\w+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)", "", RegexOptions.IgnoreCase)
            Return Regex.Replace(html, "javascript:", "", RegexOptions.IgnoreCase)
        End Function
    End Class

End Namespace

Namespace Exact.Data

    Public Interface IQueryBuilder
        Inherits ISqlBuilder
    End Interface

    Partial Public Class InsertBuilder
        Implements IQueryBuilder

        ''' <summary>A column with its value; the values travel as parameters @P10001...</summary>
        Public Sub AppendField(column As String, value As Object)
            Dim number = 10001 + Values.Count
            Values("@P" & number) = value
            columns.Add((column, number))
        End Sub
    End Class

    ''' <summary>Builds an update statement: set values and where conditions travel as parameters.</summary>
    Partial Public Class UpdateBuilder
        Implements IQueryBuilder

        Private ReadOnly sets As New List(Of String)
        Private ReadOnly where As QueryBuilder
        Private parameters As Integer

        Public Sub New(conn As EDLConnection)
            where = New QueryBuilder(conn)
        End Sub

        Public Property Table As String

        Public ReadOnly Property Values As Dictionary(Of String, Object) Implements ISqlBuilder.Values
            Get
                Return where.Values
            End Get
        End Property

        Public Sub AppendSetValue(column As String, value As Object)
            Dim name = "@U" & (sets.Count + 1)
            where.Values(name) = value
            sets.Add(column & " = " & name)
        End Sub

        ''' <summary>A value Nothing of the query builder's type sets the column to null.</summary>
        Public Sub AppendSetValue(column As String, value As QueryBuilder)
            sets.Add(column & " = null")
        End Sub

        ''' <summary>Sets a column to an expression (another column, a calculation).</summary>
        Public Sub AppendSetField(column As String, expression As Object)
            sets.Add(column & " = " & CStr(expression))
        End Sub

        Public Sub AppendWhere(column As String, value As Object)
            where.AppendWhere(column, value)
        End Sub

        ''' <summary>A condition on a positional parameter; without its number, on the next one.</summary>
        Public Sub AppendWhereParameter(column As String, Optional parameterNumber As Integer = 0)
            parameters += 1
            where.AppendWhereParameter(column, If(parameterNumber = 0, parameters, parameterNumber))
        End Sub

        Public Sub AppendWhereParameter(column As String, op As Operators, parameterNumber As Integer)
            parameters += 1
            where.AppendWhereParameter(column, op, parameterNumber)
        End Sub

        Public Sub AppendWhere(column As String, op As Operators, value As Object)
            where.AppendWhere(column, op, value)
        End Sub

        Public Function ToSql() As String Implements ISqlBuilder.ToSql
            ' With nothing to set, there is nothing to update.
            If sets.Count = 0 Then Return "select 0 where 1 = 0"
            Return "update " & Table & " set " & String.Join(", ", sets) & If(String.IsNullOrEmpty(where.Where), "", " where " & where.Where)
        End Function
    End Class

End Namespace

Namespace Exact.Documents.Common

    ''' <summary>Files on host records (table Attachments) and the pictures of document bodies (DocumentPictures).</summary>
    Partial Public Class DocFunctionsInc
        Private ReadOnly env As Exact.Core.Environment

        Public Sub New(env As Exact.Core.Environment)
            Me.env = env
        End Sub

        Public Function GetFileContentType(fileName As String) As String
            Return MimeMapping.GetMimeMapping(fileName)
        End Function


        Public Sub SavePictures(pictureID As String, fileName As String, content As Byte())
            env.Connection.ExecUnsecure("insert into DocumentPictures (ID, FileName, Picture) values (@P1, @P2, @P3)", New Object() {pictureID, fileName, content})
        End Sub

        Public Sub InsertDocumentPictureRef(documentID As Object, pictureID As String)
            env.Connection.ExecUnsecure("update DocumentPictures set DocumentID = @P1 where ID = @P2", New Object() {CStr(documentID), pictureID})
        End Sub
    End Class

End Namespace

Namespace Exact.Workflow

    Partial Public NotInheritable Class RequestFunctions
        ''' <summary>A request's workflow here is one task, for its employee.</summary>
        Public Shared Sub RebuildWorkflow(env As Exact.Core.Environment, requestID As Object)
            env.Connection.ExecUnsecure("delete from RequestTasks where RequestID = @P1", CStr(requestID))
            env.Connection.ExecUnsecure("insert into RequestTasks (RequestID, EmpID, WorkflowRead) select ID, EmpID, 0 from Absences where ID = @P1 and EmpID is not null", CStr(requestID))
        End Sub
    End Class

End Namespace

Namespace Exact.Data

    ''' <summary>
    ''' SQL functions that a part's schema defines (create function dbo.Name(@a type, ...) returns
    ''' ... as begin return (select ...) end, or returns table as return (select ...)): SQLite has
    ''' none, so a call dbo.Name(x, y) is replaced by the function's select with its parameters
    ''' replaced by the arguments. The definitions are read from the schemas in App_Data/sql.
    ''' </summary>
    Partial Public NotInheritable Class TSql
        Private Shared ReadOnly Definition As New Regex("^\s*create\s+function\s+(?:dbo\.)?(\w+)\s*\(([^)]*)\)\s*returns\s+.*?\bas\s+(?:begin\s+)?return\s*\((.*)\)\s*(?:end)?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly Definitions As New Dictionary(Of String, Dictionary(Of String, (Params As String(), Body As String)))

        Private Shared Function Functions() As Dictionary(Of String, (Params As String(), Body As String))
            Dim folder = IO.Path.Combine(HostDatabase.WebRoot, "App_Data", "sql")
            SyncLock Definitions
                If Not Definitions.ContainsKey(folder) Then
                    Dim found As New Dictionary(Of String, (Params As String(), Body As String))(StringComparer.OrdinalIgnoreCase)
                    If IO.Directory.Exists(folder) Then
                        For Each f In IO.Directory.GetFiles(folder, "*.sql")
                            For Each statement In Regex.Split(IO.File.ReadAllText(f), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                                Dim m = Definition.Match(Regex.Replace(statement, "^\s*--.*$", "", RegexOptions.Multiline))
                                If m.Success Then found(m.Groups(1).Value) = (Regex.Matches(m.Groups(2).Value, "@\w+").Cast(Of Match).Select(Function(p) p.Value).ToArray(), m.Groups(3).Value)
                            Next
                        Next
                    End If
                    Definitions(folder) = found
                End If
                Return Definitions(folder)
            End SyncLock
        End Function

        Private Shared ReadOnly IfNotExists As New Regex("^\s*if\s+not\s+exists\s*\((.*?)\)\s*insert\s+into\s+(\w+)\s*\(([^)]*)\)\s*values\s*\((.*?)\)\s*else\s+(update\s.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly UpdateFrom As New Regex("^\s*update\s+(\w+)\s+set\s+(.*?)\s+from\s+(\w+)\s+\1\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        ''' <summary>
        ''' More T-SQL forms: the schemas' functions, case-sensitive collation, IsNull(a, b), "if not exists(...)
        ''' insert ... else update ..." and "update alias set ... from table alias join ...".
        ''' </summary>
        Private Shared Function MoreForms(sql As String) As String
            sql = InlineFunctions(sql)
            sql = Regex.Replace(sql, "\bcollate\s+Latin1_General_CS_AS\b", "collate binary", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bIsNull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            Dim m = IfNotExists.Match(sql)
            If m.Success Then sql = m.Groups(5).Value & "; insert into " & m.Groups(2).Value & " (" & m.Groups(3).Value & ") select " & m.Groups(4).Value & " where not exists (" & m.Groups(1).Value & ")"
            m = UpdateFrom.Match(sql)
            If m.Success Then sql = "update " & m.Groups(3).Value & " set " & Regex.Replace(m.Groups(2).Value, "\b" & m.Groups(1).Value & "\.", "") & " where rowid in (select " & m.Groups(1).Value & ".rowid from " & m.Groups(3).Value & " " & m.Groups(1).Value & " " & m.Groups(4).Value & ")"
            Return sql
        End Function

        Private Shared Function InlineFunctions(sql As String) As String
            If Regex.IsMatch(sql, "^\s*(--.*\s*)*create\s+function\b", RegexOptions.IgnoreCase) Then Return "select 1"
            If sql.IndexOf("dbo.", StringComparison.OrdinalIgnoreCase) < 0 Then Return sql
            Dim defined = Functions()
            Do
                Dim m = Regex.Match(sql, "\bdbo\.(\w+)\s*\(", RegexOptions.IgnoreCase)
                If Not m.Success OrElse Not defined.ContainsKey(m.Groups(1).Value) Then Return sql
                Dim f = defined(m.Groups(1).Value)
                Dim args As New List(Of String), depth = 0, start = m.Index + m.Length, i = start
                Do
                    Dim c = sql(i)
                    If c = "("c Then depth += 1
                    If c = ")"c AndAlso depth = 0 OrElse c = ","c AndAlso depth = 0 Then
                        args.Add(sql.Substring(start, i - start).Trim())
                        start = i + 1
                        If c = ")"c Then Exit Do
                    ElseIf c = ")"c Then
                        depth -= 1
                    End If
                    i += 1
                Loop
                Dim body = f.Body
                For p = 0 To f.Params.Length - 1
                    body = Regex.Replace(body, Regex.Escape(f.Params(p)) & "\b", "(" & args(p).Replace("$", "$$") & ")")
                Next
                sql = sql.Substring(0, m.Index) & "(" & body & ")" & sql.Substring(i + 1)
            Loop
        End Function
    End Class

End Namespace

Namespace Exact.Data

    Partial Public Class QueryBuilder
        ''' <summary>
        ''' The order: a bare column name that the select takes from one of several joined tables
        ''' (t.Name) is ordered as that column, as SQL Server reads it.
        ''' </summary>
        Private Function OrderedBy() As String
            Return String.Join(", ", OrderBy.Split(","c).Select(Function(o)
                                                                   Dim m = Regex.Match([Select], "\b(\w+\." & Regex.Escape(o.Trim().Split(" "c)(0)) & ")\b", RegexOptions.IgnoreCase)
                                                                   Return If(Regex.IsMatch(o.Trim(), "^\w+(\s+(asc|desc))?$", RegexOptions.IgnoreCase) AndAlso m.Success, m.Groups(1).Value & o.Trim().Substring(o.Trim().Split(" "c)(0).Length), o)
                                                               End Function))
        End Function
    End Class

End Namespace
