' Stand-in for the host ERP's Exact.Repository: an entity (business component) over the table of the
' same name (a host entity over its host table), its columns being its props, with the props that
' the parts' registration files add ("prop <Entity> <Name> <column or (SQL expression)>", where
' @Name stands for the value of a prop).
' New records get a new GUID key, SysCreated/SysModified and the user as SysCreator; a save
' refuses an empty mandatory (NOT NULL, no default) column.
Imports Exact.Core
Imports Exact.Data

Namespace Exact.Repository

    Public Enum ERLockMode
        Updating
        ForUpdate
        Optimistic
        Edit
        RowForUpdate
        EditLock
        Update
        WithUpdLock
        NoLock
        Wait_Indefinite
        WriteNoWait
        LockDiscard
        Restrict
        Lock
    End Enum

    Public Enum EREditOptions
        None
        Normal
        EditOnly
        EnsureNewVersion
    End Enum

    Partial Public Class Prop
        Public Property Name As String
        Public Property Value As Object
        Friend Property Original As Object
    End Class

    Partial Public Class BusinessComponent
        Public Enum ListFunctions
            [New] = 0
            Edit = 1
        End Enum

        Private ReadOnly env As Environment
        Private ReadOnly columns As List(Of (Name As String, Type As String, NotNull As Boolean, HasDefault As Boolean, Key As Boolean))
        Public ReadOnly Props As New Dictionary(Of String, Prop)(StringComparer.OrdinalIgnoreCase)
        Private isNew As Boolean

        Public Sub New(env As Environment, entity As String)
            Me.env = env
            Me.Entity = entity
            columns = env.Connection.TableColumns(Table)
            If columns.Count = 0 Then Throw New ArgumentException("Unknown entity: " & entity)
            For Each c In columns
                props(c.Name) = New Prop With {.Name = c.Name, .BasicType = BasicTypeOf(c.Type)}
            Next
            AddRegisteredProps()
        End Sub

        Public ReadOnly Property Entity As String
        Public ReadOnly Property Errors As New List(Of String)

        Public ReadOnly Property KeyName As String
            Get
                Dim k = columns.FirstOrDefault(Function(c) c.Key)
                Return If(k.Name, "ID")
            End Get
        End Property

        Public ReadOnly Property IsNewRecord As Boolean
            Get
                Return isNew
            End Get
        End Property

        Public ReadOnly Property Prop(name As String) As Prop
            Get
                Dim p As Prop = Nothing
                If Not props.TryGetValue(name, p) Then Throw New ArgumentException("Unknown prop " & name & " of " & Entity)
                Return p
            End Get
        End Property

        Public Function HasProp(name As String) As Boolean
            Return props.ContainsKey(name)
        End Function

        Public ReadOnly Property PropNames As IEnumerable(Of String)
            Get
                Return props.Keys
            End Get
        End Property

        ''' <summary>Starts a new record; a prop name and value given set that prop first.</summary>
        Public Sub AddNew(Optional a As Object = Nothing, Optional b As Object = Nothing)
            isNew = True
            For Each p In props.Values
                p.Value = Nothing : p.Original = Nothing
            Next
            Dim key = columns.First(Function(c) c.Key)
            If key.Type.ToLowerInvariant().Contains("uniqueidentifier") Then props(key.Name).Value = Guid.NewGuid().ToString()
            NewRecordValues()
            If TypeOf a Is String AndAlso HasProp(CStr(a)) Then props(CStr(a)).Value = b
            RunDefaults()
            ' AddNew(prop, value) starts the record with that prop set.
            If TypeOf a Is String AndAlso HasProp(CStr(a)) Then props(CStr(a)).Value = b
        End Sub

        Public Function Edit(id As Object, Optional lockMode As ERLockMode = ERLockMode.Updating, Optional options As EREditOptions = EREditOptions.None) As Boolean
            Dim row = env.Connection.QueryUnsecure("select * from " & Table & " where " & KeyName & " = @P1", id, EDLQueryOptions.Row)
            If row Is Nothing Then Return False
            isNew = False
            For i = 0 To columns.Count - 1
                Dim v = If(TypeOf row(i) Is DBNull, Nothing, row(i))
                If v IsNot Nothing AndAlso props(columns(i).Name).BasicType = ERBasicType.Boolean Then v = CBool(v)
                props(columns(i).Name).Value = v
                props(columns(i).Name).Original = v
            Next
            LoadRegisteredProps()
            DefaultRegisteredProps()
            Return True
        End Function

        Private Shared Function IsEmpty(v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso String.IsNullOrWhiteSpace(CStr(v)))
        End Function

        ''' <summary>
        ''' Writes the record; False, with Errors filled, when a rule refuses or a mandatory prop is
        ''' empty. The rules process the written record; what they change is written too.
        ''' </summary>
        Public Function Update(Optional SaveMessagesAsError As Boolean = False) As Boolean
            Errors.Clear()
            Dim now = DateTime.Now
            If HasProp("SysModified") Then props("SysModified").Value = now
            If isNew AndAlso HasProp("SysCreated") Then props("SysCreated").Value = now
            If isNew AndAlso HasProp("SysCreator") AndAlso props("SysCreator").Value Is Nothing Then props("SysCreator").Value = env.ResourceID
            Dim mode = If(isNew, EREditMode.emAddNew, If(Copying, EREditMode.emCopy, EREditMode.Modified))
            EvaluateRegisteredProps(False)
            If Not RunRules(mode) Then Return False
            For Each c In columns
                If c.NotNull AndAlso Not c.HasDefault AndAlso Not (c.Key AndAlso c.Type.ToLowerInvariant().Contains("int")) AndAlso IsEmpty(props(c.Name).Value) Then
                    Errors.Add(env.Term.ConstructTerm(1795, "Mandatory", 0, ":" & c.Name))
                End If
            Next
            If Errors.Count > 0 Then Return False
            BeginWrite()
            Dim written = WriteColumns()
            If Not EndWrite(mode) Then Return False
            If Rules.Count > 0 Then
                PullProps()
                If written.Any(Function(w) Not Exact.Repository.Prop.SameValue(w.Value, props(w.Key).Value)) Then WriteColumns()
            End If
            SaveRegisteredProps()
            For Each p In props.Values
                p.Original = p.Value
            Next
            Return True
        End Function

        ''' <summary>Inserts or updates the entity's row; gives the values written by column.</summary>
        Private Function WriteColumns() As Dictionary(Of String, Object)
            ' A null is not written where the column's default applies: on a new row, and in a not-null column with a default.
            Dim written = columns.Where(Function(c) Not ((isNew OrElse c.NotNull AndAlso c.HasDefault) AndAlso props(c.Name).Value Is Nothing)).ToList()
            Dim values = written.Select(Function(c) props(c.Name).Value).ToList()
            If isNew Then
                env.Connection.ExecUnsecure("insert into " & Table & " (" & String.Join(", ", written.Select(Function(c) c.Name)) & ") values (" & String.Join(", ", written.Select(Function(c, i) "@P" & (i + 1))) & ")", values.ToArray())
                If props(KeyName).Value Is Nothing Then props(KeyName).Value = env.Connection.QueryUnsecure("select last_insert_rowid()", Nothing, EDLQueryOptions.SingleValue)
                isNew = False
            Else
                values.Add(props(KeyName).Value)
                env.Connection.ExecUnsecure("update " & Table & " set " & String.Join(", ", written.Select(Function(c, i) c.Name & " = @P" & (i + 1))) & " where " & KeyName & " = @P" & values.Count, values.ToArray())
            End If
            Return written.ToDictionary(Function(c) c.Name, Function(c) props(c.Name).Value)
        End Function

        Public Function Delete() As Boolean
            RunDelete()
            env.Connection.ExecUnsecure("delete from " & Table & " where " & KeyName & " = @P1", props(KeyName).Value)
            Return True
        End Function
    End Class

End Namespace
