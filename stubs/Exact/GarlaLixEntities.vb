' Stand-in for the host ERP's entity definitions: an entity may stand over a table of another name
' and have props beyond its table's columns. A part's *.reg file says so in plain lines:
'   entity <Entity> <table>                                  the entity's table
'   prop <Entity> <Prop> <column>                            a column of that table under another name
'   prop <Entity> <Prop> <table>.<column> <link column>      kept in an extension table, one row per record
'   prop <Entity> <Prop>, or prop <Entity> <Prop> (null)     kept for the save only (a flag for the rules)
'   prop <Entity> <Prop> (<SQL with @Prop for a prop's value>)  read from an SQL expression
Imports System.IO
Imports System.Text.RegularExpressions
Imports Exact.Core
Imports Exact.Data

Namespace Exact.Core

    Partial Public NotInheritable Class Registrations
        ''' <summary>The rest of each registration line of this kind and name.</summary>
        Public Shared Function Lines(kind As String, name As String) As List(Of String)
            Dim result As New List(Of String)
            Dim folder = Path.Combine(HostDatabase.WebRoot, "App_Data", "registrations")
            If Not Directory.Exists(folder) Then Return result
            For Each f In Directory.GetFiles(folder, "*.reg").OrderBy(Function(x) x)
                For Each line In File.ReadAllLines(f)
                    Dim parts = line.Split({" "c, ControlChars.Tab}, 3, StringSplitOptions.RemoveEmptyEntries)
                    If parts.Length < 2 OrElse parts(0).StartsWith("#") Then Continue For
                    If parts(0).Equals(kind, StringComparison.OrdinalIgnoreCase) AndAlso parts(1).Equals(name, StringComparison.OrdinalIgnoreCase) Then
                        result.Add(If(parts.Length > 2, parts(2).Trim(), ""))
                    End If
                Next
            Next
            Return result
        End Function
    End Class

End Namespace

Namespace Exact.Repository

    Partial Public Class Prop
        Private forced As Boolean

        ''' <summary>Changed since it was read, or marked so by the caller.</summary>
        Public Property Dirty As Boolean
            Get
                Return forced OrElse Not SameValue(Value, Original)
            End Get
            Set(value As Boolean)
                forced = value
            End Set
        End Property

        Friend Sub Reset()
            forced = False
            Original = Value
        End Sub

        ''' <summary>Values equal as the user sees them: empty, number, date or text.</summary>
        Friend Shared Function SameValue(a As Object, b As Object) As Boolean
            Dim emptyA = a Is Nothing OrElse TypeOf a Is DBNull OrElse (TypeOf a Is String AndAlso CStr(a) = "")
            Dim emptyB = b Is Nothing OrElse TypeOf b Is DBNull OrElse (TypeOf b Is String AndAlso CStr(b) = "")
            If emptyA OrElse emptyB Then Return emptyA = emptyB
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim da, db As Double
            If Double.TryParse(Convert.ToString(a, inv), Globalization.NumberStyles.Float, inv, da) AndAlso Double.TryParse(Convert.ToString(b, inv), Globalization.NumberStyles.Float, inv, db) Then Return da = db
            If TypeOf a Is Boolean OrElse TypeOf b Is Boolean Then Return CBool(a) = CBool(b)
            Dim ta, tb As Date
            If (TypeOf a Is Date OrElse TypeOf b Is Date) AndAlso Date.TryParse(Convert.ToString(a, inv), inv, Globalization.DateTimeStyles.None, ta) AndAlso Date.TryParse(Convert.ToString(b, inv), inv, Globalization.DateTimeStyles.None, tb) Then Return ta = tb
            Return String.Equals(a.ToString(), b.ToString())
        End Function
    End Class

    Partial Public Class BusinessComponent
        ''' <summary>A prop kept outside the entity's table: in an extension table, or for the save only.</summary>
        Private Class RegisteredProp
            Public Name As String
            Public Table As String
            Public Column As String
            Public Link As String
        End Class

        Private ReadOnly registered As New List(Of RegisteredProp)
        Private ReadOnly expressions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' The props that are an SQL expression: read with the record and, when the expression names
        ''' props (@Name), again before a save. They are not written back.
        ''' </summary>
        Private Sub EvaluateRegisteredProps(atEdit As Boolean)
            For Each e In expressions.Where(Function(x) atEdit OrElse x.Value.Contains("@"))
                Dim names = Regex.Matches(e.Value, "@(\w+)").Cast(Of Match).Select(Function(m) m.Groups(1).Value).Distinct().ToList()
                Dim sql = Regex.Replace(e.Value, "@(\w+)", Function(m) "@P" & (names.IndexOf(m.Groups(1).Value) + 1))
                props(e.Key).Value = env.Connection.QueryUnsecure("select " & sql, names.Select(Function(n) props(n).Value).ToArray(), EDLQueryOptions.SingleValue)
            Next
        End Sub

        ''' <summary>The entity's table: its "entity" registration, or the table of the same name.</summary>
        Public ReadOnly Property Table As String
            Get
                Dim t = Registrations.Lines("entity", Entity).FirstOrDefault()
                Return If(String.IsNullOrEmpty(t), Entity, t)
            End Get
        End Property

        Private Sub AddRegisteredProps()
            For Each line In Registrations.Lines("prop", Entity)
                Dim parts = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim source = line.Substring(parts(0).Length).Trim()
                If source = "(null)" Then
                    registered.Add(New RegisteredProp With {.Name = parts(0)})
                    props(parts(0)) = New Prop With {.Name = parts(0)}
                ElseIf source.StartsWith("(") Then
                    expressions(parts(0)) = source
                    props(parts(0)) = New Prop With {.Name = parts(0)}
                ElseIf parts.Length = 2 AndAlso Not parts(1).Contains(".") Then
                    props(parts(0)) = props(parts(1))
                ElseIf parts.Length >= 3 Then
                    Dim dot = parts(1).IndexOf("."c)
                    registered.Add(New RegisteredProp With {.Name = parts(0), .Table = parts(1).Substring(0, dot), .Column = parts(1).Substring(dot + 1), .Link = parts(2)})
                    props(parts(0)) = New Prop With {.Name = parts(0)}
                ElseIf parts.Length = 1 Then
                    registered.Add(New RegisteredProp With {.Name = parts(0)})
                    props(parts(0)) = New Prop With {.Name = parts(0)}
                End If
            Next
        End Sub

        Private Sub LoadRegisteredProps()
            Dim key = props(KeyName).Value
            For Each r In registered
                Dim v As Object = Nothing
                If r.Table IsNot Nothing Then v = env.Connection.QueryUnsecure("select " & r.Column & " from " & r.Table & " where " & r.Link & " = @P1", key, EDLQueryOptions.SingleValue)
                props(r.Name).Value = v
            Next
            EvaluateRegisteredProps(True)
            For Each p In props.Values
                p.Reset()
            Next
        End Sub

        ''' <summary>Writes the extension tables' rows: updated when they exist, made when a value is set.</summary>
        Private Sub SaveRegisteredProps()
            Dim key = props(KeyName).Value
            For Each g In registered.Where(Function(r) r.Table IsNot Nothing).GroupBy(Function(r) r.Table & " " & r.Link)
                Dim t = g.First().Table, link = g.First().Link
                Dim values = g.Select(Function(r) props(r.Name).Value).ToList()
                If env.Connection.QueryUnsecure("select 1 from " & t & " where " & link & " = @P1", key, EDLQueryOptions.ExistsCheck) IsNot Nothing Then
                    values.Add(key)
                    env.Connection.ExecUnsecure("update " & t & " set " & String.Join(", ", g.Select(Function(r, i) r.Column & " = @P" & (i + 1))) & " where " & link & " = @P" & values.Count, values.ToArray())
                ElseIf values.Any(Function(v) v IsNot Nothing) Then
                    values.Insert(0, key)
                    env.Connection.ExecUnsecure("insert into " & t & " (" & link & ", " & String.Join(", ", g.Select(Function(r) r.Column)) & ") values (" & String.Join(", ", values.Select(Function(v, i) "@P" & (i + 1))) & ")", values.ToArray())
                End If
            Next
            For Each r In registered.Where(Function(x) x.Table Is Nothing)
                props(r.Name).Value = Nothing
            Next
            For Each p In props.Values
                p.Reset()
            Next
        End Sub
    End Class

End Namespace
