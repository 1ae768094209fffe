Imports Exact.Repository

''' <summary>
''' Base of RalnoNo's business-rule classes. The host hands it the record's props and asks defaults,
''' validation, processing and deletes; each is passed on to the Perform methods that a rule class
''' overrides. A refused prop keeps the messages that AddError gave it. The record's look-ups go
''' through RalnoNo.General's DataHelper, which is also reachable as the methods of this class.
''' </summary>
Public MustInherit Class RalnoNoErcBase
    Inherits ERCBase
    Implements IErcProp, IErcPropDirty, IErcDefault, IErcValidate, IErcProcess, IErcDelete

    ''' <summary>
    ''' The record's prop values, keyed without regard to case, so "Subject" and "subject" are one
    ''' entry.
    ''' </summary>
    Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Dirty flags as the host sets them. A prop that was never flagged counts as clean.
    ''' </summary>
    Private ReadOnly dirty As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Messages per prop, gathered by AddError while PerformValidate runs and cleared at the start
    ''' of each Validate for that prop.
    ''' </summary>
    Private ReadOnly errors As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private mDataHelper As RalnoNo.General.DataHelper

    ''' <summary>The "table|field" that a code-checking rule checks its value against.</summary>
    Protected m_relationValue As String = ""

    ''' <summary>
    ''' These four hooks receive the host's calls. Default, Validate, Process and Delete each
    ''' forward to exactly one of them.
    ''' </summary>
    Public MustOverride Function PerformDefault(PropName As String) As Object
    Public MustOverride Function PerformValidate(PropName As String) As Boolean
    Public MustOverride Sub PerformProcess(EditMode As EREditMode)
    Public MustOverride Sub PerformDelete()

    Protected ReadOnly Property DataHelper As RalnoNo.General.DataHelper
        Get
            ' The helper is created on first use and reused afterwards, so conn and env must be
            ' set before the first look-up.
            If mDataHelper Is Nothing Then mDataHelper = New RalnoNo.General.DataHelper(conn, env)
            Return mDataHelper
        End Get
    End Property

    Protected Sub AddError(PropName As String, Message As String)
        ' Messages accumulate. Two AddError calls for one prop yield both, joined by line breaks
        ' in ValidationError.
        If Not errors.ContainsKey(PropName) Then errors(PropName) = New List(Of String)
        errors(PropName).Add(Message)
    End Sub

    Protected Function IsDirty(PropName As String) As Boolean
        Return dirty.ContainsKey(PropName) AndAlso dirty(PropName)
    End Function

    Private Property Value(PropName As String) As Object Implements IErcProp.Value
        Get
            Dim v As Object = Nothing
            ' TryGetValue leaves v as Nothing for a prop that was never set, so such a prop reads
            ' as Nothing instead of throwing.
            values.TryGetValue(PropName, v)
            Return v
        End Get
        Set(v As Object)
            ' DBNull is stored as Nothing, so rule classes can test values with Is Nothing.
            values(PropName) = If(TypeOf v Is DBNull, Nothing, v)
        End Set
    End Property

    Private WriteOnly Property PropDirty(PropName As String) As Boolean Implements IErcPropDirty.Dirty
        Set(v As Boolean)
            dirty(PropName) = v
        End Set
    End Property

    Private ReadOnly Property DefaultOf(PropName As String) As Object Implements IErcDefault.Default
        Get
            ' Nothing is cached here. Each request runs PerformDefault again.
            Return PerformDefault(PropName)
        End Get
    End Property

    Private Function Validate(PropName As String) As Boolean Implements IErcValidate.Validate
        ' Messages from an earlier validation of this prop are dropped first, so they do not
        ' outlive a later pass. The returned Boolean decides the outcome, and the messages only
        ' explain it.
        errors.Remove(PropName)
        Return PerformValidate(PropName)
    End Function

    Private ReadOnly Property ValidationError(PropName As String) As String Implements IErcValidate.ValidationError
        Get
            ' A prop with no messages gives Nothing, for example after a validation that added
            ' none.
            If Not errors.ContainsKey(PropName) Then Return Nothing
            Return String.Join(vbCrLf, errors(PropName))
        End Get
    End Property

    Private Sub Process(EditMode As EREditMode) Implements IErcProcess.Process
        PerformProcess(EditMode)
    End Sub

    Private Sub Delete() Implements IErcDelete.Delete
        PerformDelete()
    End Sub

#Region "The DataHelper's look-ups, for the rule classes"

    ''' <summary>
    ''' This wrapper and the others below pass their arguments unchanged to the lazily created
    ''' DataHelper.
    ''' </summary>
    Protected Function SingleValue(TableName As String, SelectColumnName As String) As Object
        Return DataHelper.SingleValue(TableName, SelectColumnName)
    End Function

    Protected Function SingleValue(TableName As String, ValueFieldName As String, Value As Object, SelectColumnName As String) As Object
        Return DataHelper.SingleValue(TableName, ValueFieldName, Value, SelectColumnName)
    End Function

    Protected Function SingleValue(TableName As String, ValueFieldName As String, Value As Object, ValueFieldName2 As String, Value2 As Object, SelectColumnName As String) As Object
        Return DataHelper.SingleValue(TableName, ValueFieldName, Value, ValueFieldName2, Value2, SelectColumnName)
    End Function

    Protected Function RecordExists(TableName As String, FieldName As String, Value As Object) As Boolean
        Return DataHelper.RecordExists(TableName, FieldName, Value)
    End Function

    Protected Function RecordExists(TableName As String, FieldName As String, Value As Object, FieldName2 As String, Value2 As Object) As Boolean
        Return DataHelper.RecordExists(TableName, FieldName, Value, FieldName2, Value2)
    End Function

    Protected Sub DeleteRecord(TableName As String, FieldName As String, Value As Object)
        DataHelper.DeleteRecord(TableName, FieldName, Value)
    End Sub

    Protected Sub DeleteRecords(TableName As String, IDFieldName As String, WhereClauseFieldName As String, WhereClauseValue As Object, BusinessComponentName As String)
        DataHelper.DeleteRecords(TableName, IDFieldName, WhereClauseFieldName, WhereClauseValue, BusinessComponentName)
    End Sub

    Protected Sub CanDeleteRecord(TableName As String, KeyValue As Object)
        DataHelper.CanDeleteRecord(TableName, KeyValue)
    End Sub

#End Region

End Class
