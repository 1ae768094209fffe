' Stand-in for the parts of the host ERP's SDK that QuavaVan (020-023) calls: entity props as the
' SDK's code names them (ERProperty), a save and its rules' processing as one transaction, props
' read from other tables, stored procedures of the host database, tools, and the page and control
' members of QuavaVan's pages (list items with suffixes, combo boxes from SQL, check-box columns,
' images). Plain behaviour only.
Imports Exact.Core
Imports Exact.Data
Imports System.Text.RegularExpressions
Imports System.Web.UI

Namespace Exact.Repository

    ''' <summary>A prop of an entity, as the SDK's code names it.</summary>
    Public Interface ERProperty
        ReadOnly Property Name As String
        ReadOnly Property BasicType As ERBasicType
        Property Value As Object
    End Interface

    Partial Public Class Prop
        Implements ERProperty

        ''' <summary>The number of decimals of a number prop.</summary>
        Public Property PropScale As Integer = 2

        Private ReadOnly Property ERPropertyName As String Implements ERProperty.Name
            Get
                Return Name
            End Get
        End Property

        Private ReadOnly Property ERPropertyBasicType As ERBasicType Implements ERProperty.BasicType
            Get
                Return BasicType
            End Get
        End Property

        Private Property ERPropertyValue As Object Implements ERProperty.Value
            Get
                Return Value
            End Get
            Set(v As Object)
                Value = v
            End Set
        End Property
    End Class

    Partial Public MustInherit Class ERCBase
        ''' <summary>The entity that the rule serves.</summary>
        Protected Friend m_relationValue As String
    End Class

    ''' <summary>
    ''' The write and the rules' processing after it are one transaction: a rule that throws undoes
    ''' the write, and its message is the save's error. The rules are handed the props again once
    ''' written, with the key (KeyValue) of a new record. Props beyond the table ("prop" lines) take
    ''' the rules' defaults when a record is loaded, or the value that a line "lookup Entity Prop
    ''' SourceProp SQL" reads with the record's source prop as @P1.
    ''' </summary>
    Partial Public Class BusinessComponent
        Private writeWasNew As Boolean
        Private writeKey As Object
        Private writeTransaction As EDLTransaction

        Private Sub DefaultRegisteredProps()
            Dim kept = registered.Where(Function(r) r.Table Is Nothing).Select(Function(r) r.Name).ToList()
            If Rules.OfType(Of IErcDefault)().Any() Then PushProps()
            For Each erc In Rules.OfType(Of IErcDefault)()
                For Each n In kept
                    Dim d = erc.Default(n)
                    If d IsNot Nothing Then Props(n).Value = d
                Next
            Next
            FillLookups()
            For Each p In Props.Values
                p.Reset()
            Next
        End Sub

        Private Sub BeginWrite()
            writeWasNew = isNew
            writeKey = Props(KeyName).Value
            If Rules.OfType(Of IErcProcess)().Any() Then writeTransaction = env.Connection.CreateTransaction(System.Data.IsolationLevel.ReadCommitted)
        End Sub

        Private Sub CancelWrite()
            If writeTransaction Is Nothing Then Return
            writeTransaction.Rollback()
            writeTransaction = Nothing
            isNew = writeWasNew
            Props(KeyName).Value = writeKey
        End Sub

        ''' <summary>The rules process the written record, handed its props (and a new record's key); a rule that fails undoes the write.</summary>
        Private Function ProcessWrite(mode As EREditMode) As Boolean
            If writeTransaction Is Nothing Then Return RunProcess(mode)
            PushProps()
            If RunProcess(mode) Then Return True
            CancelWrite()
            Return False
        End Function

        Private Function EndWrite(mode As EREditMode) As Boolean
            If Not ProcessWrite(mode) Then Return False
            CommitWrite()
            Return True
        End Function

        Private Sub CommitWrite()
            If writeTransaction Is Nothing Then Return
            writeTransaction.Commit()
            writeTransaction = Nothing
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Entity
            End Get
        End Property

    End Class

End Namespace


Namespace Exact.Web.UI.Controls

    Partial Public Class ListItem
        Public Sub New(value As Object, caption As String, captionID As Integer, captionSuffix As String, Optional captionSuffixID As Integer = 0)
            Me.New(value, caption, captionID)
            Me.CaptionSuffix = captionSuffix
            Me.CaptionSuffixID = captionSuffixID
        End Sub

        Public Property CaptionSuffix As String
        Public Property CaptionSuffixID As Integer

        ''' <summary>The caption and its suffix, joined as the host's terms join them.</summary>
        Public ReadOnly Property FullCaption As String
            Get
                If String.IsNullOrEmpty(CaptionSuffix) Then Return Caption
                Return New Exact.Core.Term(Nothing, "EN", "EN", False).ConstructTerm(CaptionID, Caption, CaptionSuffixID, CaptionSuffix)
            End Get
        End Property
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    ''' <summary>A column of check boxes: its rows carry the IDs, its Value is the IDs ticked (or Nothing).</summary>
    Partial Public Class ListViewCheckBoxColumn
        Inherits ListViewColumn

        Public Property Value As Object

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            Dim ids = If(Page.IsPostBack, Page.Request.Form.GetValues(UniqueID), Nothing)
            Value = If(ids Is Nothing OrElse ids.Length = 0, Nothing, ids)
        End Sub

        Public Sub RowCellCheck(id As String)
            CType(Parent, ListView).AppendCell("<td><input type=""checkbox"" name=""" & UniqueID & """ value=""" & Enc(id) & """/></td>")
        End Sub
    End Class

    Partial Public Class ListView
        Friend Sub AppendCell(cell As String)
            html.Append(cell)
        End Sub
    End Class

End Namespace

Namespace Exact.Data

    Partial Public Class EDLConnection
        ''' <summary>The name of the host database.</summary>
        Public ReadOnly Property Database As String = "host"
    End Class

End Namespace

Namespace Exact.Web.UI.Page

    Public Enum DirtyCheck
        None
        Standard
        Disabled = None
        OFF = None
        NoSave = None
        dc_None = None
        DoNotIncludeControls = None
    End Enum

    Partial Public Class Base
        ''' <summary>The host's constants of its pages.</summary>
        Partial Public Class Constants
            Public Enum BCActions
                [New] = 0
                Edit = 1
            End Enum
        End Class

        ''' <summary>Whether the page warns of unsaved changes (not at all here).</summary>
        Public Property RenderDirtyCheck As DirtyCheck

        ''' <summary>Sends the browser to another page.</summary>
        Public Sub RedirectClient(url As String, Optional endResponse As Boolean = False)
            Response.Redirect(url, endResponse)
        End Sub
    End Class

End Namespace

Namespace Exact.Web.UI.Controls

    Partial Public Class InputField
        Public Property InputSize As Integer
        Public Property MaxLength As Integer

        Public Property [ReadOnly] As Boolean
            Get
                Return Not Enabled
            End Get
            Set(value As Boolean)
                Enabled = Not value
            End Set
        End Property
    End Class

    Partial Public Class Button
        ''' <summary>The client script of the button.</summary>
        Public Property OnClick As String
            Get
                Return Script
            End Get
            Set(value As String)
                Script = value
            End Set
        End Property
    End Class

    ''' <summary>An image from the host's images that runs a client script when clicked.</summary>
    Partial Public Class Image
        Inherits ExactControl

        Public Property ImageSource As String
        Public Property ToolTip As String
        Public Property ToolTipID As Integer
        Public Property OnClick As String

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            writer.Write("<img id=""" & ClientID & """ src=""images/" & Enc(ImageSource) & """ alt=""" & Enc(ToolTip) & """ title=""" & Enc(ToolTip) & """ onclick=""" & Enc(OnClick) & """/>")
        End Sub
    End Class

    Partial Public Class ComboBox
        Private mListValues As String
        Private listLoaded As Boolean

        ''' <summary>The items as a query of value, caption and (optionally) caption term: read at once on a page, else when the control is rendered on one.</summary>
        Public Property ListValues As String
            Get
                Return mListValues
            End Get
            Set(sql As String)
                mListValues = sql
                listLoaded = False
                If Page IsNot Nothing Then LoadListValues()
            End Set
        End Property

        Private Sub LoadListValues()
            listLoaded = True
            ListItems.Clear()
            If String.IsNullOrEmpty(mListValues) Then Return
            Dim rows = CType(Page, Exact.Web.UI.Page.Base).Environment.Connection.QueryUnsecure(mListValues, Nothing, Exact.Data.EDLQueryOptions.Rows)
            If rows Is Nothing Then Return
            For i = 0 To UBound(rows)
                ListItems.Add(New ListItem(rows(i, 0), CStr(rows(i, 1)), If(UBound(rows, 2) > 1 AndAlso rows(i, 2) IsNot Nothing, CInt(rows(i, 2)), 0)))
            Next
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If Not listLoaded AndAlso Not String.IsNullOrEmpty(mListValues) Then LoadListValues()
        End Sub
    End Class

    Partial Public MustInherit Class ListControlBase
        ''' <summary>A value and an item's value are the same text, or the same GUID in another form.</summary>
        Private Shared Function SameValue(a As Object, b As Object) As Boolean
            Dim g1, g2 As Guid
            If Guid.TryParse(CStr(a), g1) AndAlso Guid.TryParse(CStr(b), g2) Then Return g1 = g2
            Return String.Equals(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Partial Public Class ListView
        Public Sub RowStartHeader(Optional index As Integer = 0)
            html.Append("<tr class=""Header"">")
        End Sub

        ''' <summary>A row that carries a key (data-key), as a picker's rows do.</summary>
        Public Sub RowStart(index As Integer, Optional attributes As String = "", Optional key As String = Nothing)
            html.Append("<tr data-key=""" & Enc(key) & """ " & attributes & ">")
            rowCount += 1
        End Sub

        Public Sub RowCellSpace(Optional count As Integer = 1, Optional attributes As String = "")
            For i = 1 To count
                html.Append("<td " & attributes & "></td>")
            Next
        End Sub

        Public Sub RowCellTerm(termID As Integer, text As String, suffixID As Integer, suffix As String, Optional suffixID2 As Integer = 0, Optional suffix2 As String = Nothing)
            Dim t As New Exact.Core.Term(Nothing, "EN", "EN", False)
            html.Append("<td>" & Enc(t.ConstructTerm(termID, text, suffixID, suffix, suffixID2, suffix2)) & "</td>")
        End Sub
    End Class

    Partial Public Class ListViewCheckBoxColumn
        Public Sub RowCellCheck(checked As Boolean, id As String)
            CType(Parent, ListView).AppendCell("<td><input type=""checkbox"" name=""" & UniqueID & """ value=""" & Enc(id) & """" & If(checked, " checked", "") & "/></td>")
        End Sub
    End Class

    Partial Public Class BCDataSource
        ''' <summary>A new record's value of a field: its prop's, or for a combo box without an empty choice (AllowEmpty off) its first item.</summary>
        Private Shared Function NewValue(field As BaseValidatedControl, value As Object) As Object
            Dim combo = TryCast(field, ComboBox)
            If value IsNot Nothing OrElse combo Is Nothing OrElse combo.AllowEmpty Then Return value
            Return combo.ListItems.Where(Function(i) i.ListItemStyle <> ListItemStyles.Group).Select(Function(i) i.Value).FirstOrDefault()
        End Function
    End Class

End Namespace

Namespace Exact.Data

    ''' <summary>
    ''' The host database's stored procedures. "create procedure name @p type, ... as body" keeps the
    ''' procedure in HostProcedures and its parameters in HostProcedureParameters (they show in
    ''' INFORMATION_SCHEMA.ROUTINES and PARAMETERS); "exec name @P1, ..." or "exec name @p = @P1, ..."
    ''' runs its body: statements ending in ";", with "declare", "set @v =" and "select @v =" for
    ''' variables, "exec (text)" for SQL built at run time, and the parameters and variables bound by
    ''' name. The result is the last select's.
    ''' </summary>
    Partial Public NotInheritable Class TSql
        Private Shared ReadOnly CreateProcedure As New Regex("^(?:\s*--[^\n]*\n)*\s*create\s+proc(?:edure)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*?)\bas\b(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly ParameterDeclaration As New Regex("@(\w+)\s+(\w+)(?:\s*\(\s*(\d+|max)\s*\))?(\s+out(?:put)?)?", RegexOptions.IgnoreCase)

        ''' <summary>The catalog rows of a "create procedure" statement; Nothing for another statement.</summary>
        Friend Shared Function ProcedureDefinition(sql As String) As String
            Dim m = CreateProcedure.Match(sql)
            If Not m.Success Then Return Nothing
            Dim name = Quote(m.Groups(1).Value)
            Dim result As New Text.StringBuilder
            result.Append("delete from HostProcedureParameters where ProcedureName = " & name & "; delete from HostProcedures where Name = " & name & "; ")
            result.Append("insert into HostProcedures (Name, Body) values (" & name & ", " & Quote(m.Groups(3).Value.Trim()) & "); ")
            Dim position = 0
            For Each p As Match In ParameterDeclaration.Matches(m.Groups(2).Value)
                position += 1
                Dim length = If(p.Groups(3).Success, If(p.Groups(3).Value.ToLowerInvariant() = "max", "-1", p.Groups(3).Value), "null")
                result.Append("insert into HostProcedureParameters (ProcedureName, Name, Position, DataType, MaxLength, Mode) values (" & name & ", " & Quote(p.Groups(1).Value) & ", " & position & ", " & Quote(p.Groups(2).Value.ToLowerInvariant()) & ", " & length & ", " & If(p.Groups(4).Success, "'INOUT'", "'IN'") & "); ")
            Next
            Return result.ToString()
        End Function

        Private Shared Function Quote(text As String) As String
            Return "'" & text.Replace("'", "''") & "'"
        End Function

        ''' <summary>Splits a text at a separator that stands outside quotes and brackets.</summary>
        Friend Shared Function SplitOutside(text As String, separator As Char) As List(Of String)
            Dim parts As New List(Of String)
            Dim depth = 0, inQuote = False, start = 0
            For i = 0 To text.Length - 1
                Dim c = text(i)
                If c = "'"c Then
                    inQuote = Not inQuote
                ElseIf Not inQuote AndAlso c = "("c Then
                    depth += 1
                ElseIf Not inQuote AndAlso c = ")"c Then
                    depth -= 1
                ElseIf Not inQuote AndAlso depth = 0 AndAlso c = separator Then
                    parts.Add(text.Substring(start, i - start))
                    start = i + 1
                End If
            Next
            parts.Add(text.Substring(start))
            Return parts.Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0).ToList()
        End Function
    End Class

    Partial Public Class EDLConnection
        Private Shared ReadOnly ExecProcedure As New Regex("^\s*exec(?:ute)?\s+(?!\()(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*?);?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        ''' <summary>"exec name arguments": runs a procedure's body; False when the text is no such call.</summary>
        Private Function ProcedureCall(sql As String, parameters As Dictionary(Of String, Object), options As EDLQueryOptions, ByRef result As Object) As Boolean
            Dim m = ExecProcedure.Match(sql)
            If Not m.Success OrElse m.Groups(1).Value.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim name = m.Groups(1).Value
            Dim body = Run("select Body from HostProcedures where Name = @P1", New Dictionary(Of String, Object) From {{"@P1", name}}, EDLQueryOptions.SingleValue, True)
            If body Is Nothing Then Throw New InvalidOperationException("Could not find stored procedure '" & name & "'.")
            Dim declared = CType(If(Run("select Name from HostProcedureParameters where ProcedureName = @P1 order by Position", New Dictionary(Of String, Object) From {{"@P1", name}}, EDLQueryOptions.FirstColumn, True), New Object() {}), Object())
            Dim variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each p In declared
                variables("@" & CStr(p)) = Nothing
            Next
            Dim arguments = TSql.SplitOutside(m.Groups(2).Value, ","c)
            For i = 0 To arguments.Count - 1
                Dim named = Regex.Match(arguments(i), "^@(\w+)\s*=\s*(.+)$", RegexOptions.Singleline)
                If Not named.Success AndAlso i >= declared.Length Then Throw New InvalidOperationException("Procedure " & name & " has too many arguments specified.")
                Dim target = If(named.Success, "@" & named.Groups(1).Value, "@" & CStr(declared(i)))
                If Not variables.ContainsKey(target) Then Throw New InvalidOperationException(target & " is not a parameter for procedure " & name & ".")
                Dim value = If(named.Success, named.Groups(2).Value, arguments(i)).Trim()
                variables(target) = If(parameters.ContainsKey(value), parameters(value), Run("select " & value, parameters, EDLQueryOptions.SingleValue, True))
            Next
            result = RunBody(CStr(body), variables, options)
            Return True
        End Function

        Private Function RunBody(body As String, variables As Dictionary(Of String, Object), options As EDLQueryOptions) As Object
            body = Regex.Replace(body, "^\s*begin\b|\bend\s*;?\s*$", "", RegexOptions.IgnoreCase)
            Dim result As Object = Nothing
            For Each statement In TSql.SplitOutside(body, ";"c)
                Dim m = Regex.Match(statement, "^declare\s+(@\w+)\s+[\w\s(),]+?(?:=\s*(.+))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If m.Success Then
                    variables(m.Groups(1).Value) = If(m.Groups(2).Success, Run("select " & m.Groups(2).Value, variables, EDLQueryOptions.SingleValue, True), Nothing)
                    Continue For
                End If
                m = Regex.Match(statement, "^(set|select)\s+(@\w+)\s*=\s*(.+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If m.Success Then
                    variables(m.Groups(2).Value) = Run("select " & m.Groups(3).Value, variables, EDLQueryOptions.SingleValue, True)
                    Continue For
                End If
                m = Regex.Match(statement, "^exec(?:ute)?\s*\((.+)\)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If m.Success Then
                    Run(CStr(Run("select " & m.Groups(1).Value, variables, EDLQueryOptions.SingleValue, True)), variables, EDLQueryOptions.None, False)
                ElseIf statement.StartsWith("select", StringComparison.OrdinalIgnoreCase) Then
                    result = Run(statement, variables, options, True)
                Else
                    Run(statement, variables, EDLQueryOptions.None, False)
                End If
            Next
            Return result
        End Function
    End Class

    ' T-SQL functions that the procedures call, made available to SQLite.
    <Mono.Data.Sqlite.SqliteFunction(Name:="concat", Arguments:=-1, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
    Partial Public Class ConcatFunction
        Inherits Mono.Data.Sqlite.SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return String.Concat(args.Select(Function(a) If(a Is Nothing OrElse TypeOf a Is DBNull, "", Convert.ToString(a, Globalization.CultureInfo.InvariantCulture))))
        End Function
    End Class

    <Mono.Data.Sqlite.SqliteFunction(Name:="quotename", Arguments:=1, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
    Partial Public Class QuoteNameFunction
        Inherits Mono.Data.Sqlite.SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If args(0) Is Nothing OrElse TypeOf args(0) Is DBNull Then Return DBNull.Value
            Return "[" & CStr(args(0)).Replace("]", "]]") & "]"
        End Function
    End Class

    ''' <summary>OBJECT_ID of a procedure's name: a number of its own, the same for each spelling of the name.</summary>
    <Mono.Data.Sqlite.SqliteFunction(Name:="object_id", Arguments:=1, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
    Partial Public Class ObjectIdFunction
        Inherits Mono.Data.Sqlite.SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If args(0) Is Nothing OrElse TypeOf args(0) Is DBNull Then Return DBNull.Value
            Dim name = Regex.Replace(CStr(args(0)).ToLowerInvariant(), "[\[\]]|^dbo\.", "")
            Dim hash As Long = 17
            For Each c In name
                hash = (hash * 31 + AscW(c)) And &H3FFFFFFFL
            Next
            Return CInt(hash)
        End Function
    End Class

    <Mono.Data.Sqlite.SqliteFunction(Name:="string_agg", Arguments:=2, FuncType:=Mono.Data.Sqlite.FunctionType.Aggregate)>
    Partial Public Class StringAggFunction
        Inherits Mono.Data.Sqlite.SqliteFunction
        Public Overrides Sub [Step](args() As Object, stepNumber As Integer, ByRef contextData As Object)
            If args(0) Is Nothing OrElse TypeOf args(0) Is DBNull Then Return
            contextData = If(contextData Is Nothing, "", CStr(contextData) & CStr(args(1))) & CStr(args(0))
        End Sub

        Public Overrides Function Final(contextData As Object) As Object
            Return If(contextData, DBNull.Value)
        End Function
    End Class

End Namespace
