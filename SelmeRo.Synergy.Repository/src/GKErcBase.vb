Imports Exact.Repository

''' <summary>
''' Base of the rules on a business component: it keeps the props that the host hands over and
''' which of them this save changed, and passes the host's hooks on to GetDefault, GetValidate,
''' PerformProcess and PerformDelete. Me(name) tells whether the save changed that prop; Value(name)
''' is its value.
''' </summary>
Public MustInherit Class GKErcBase
    Inherits ERCBase
    Implements IErcProp, IErcPropDirty, IErcDefault, IErcValidate, IErcProcess, IErcDelete

    Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly changed As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

    Public Property Value(PropName As String) As Object Implements IErcProp.Value
        Get
            Dim v As Object = Nothing
            values.TryGetValue(PropName, v)
            Return v
        End Get
        Set(v As Object)
            values(PropName) = v
        End Set
    End Property

    Public WriteOnly Property Dirty(PropName As String) As Boolean Implements IErcPropDirty.Dirty
        Set(v As Boolean)
            changed(PropName) = v
        End Set
    End Property

    Default Public Shadows ReadOnly Property Item(PropName As String) As Boolean
        Get
            Dim v As Boolean
            Return changed.TryGetValue(PropName, v) AndAlso v
        End Get
    End Property

    Public MustOverride ReadOnly Property GetDefault(PropName As String) As Object
    Public MustOverride ReadOnly Property GetValidate(PropName As String) As Boolean
    Public MustOverride Sub PerformProcess(EditMode As EREditMode)
    Public MustOverride Sub PerformDelete()

    Private ReadOnly Property DefaultOf(PropName As String) As Object Implements IErcDefault.Default
        Get
            Return GetDefault(PropName)
        End Get
    End Property

    Private Function Validate(PropName As String) As Boolean Implements IErcValidate.Validate
        Return GetValidate(PropName)
    End Function

    Private ReadOnly Property ValidationError(PropName As String) As String Implements IErcValidate.ValidationError
        Get
            Return Nothing
        End Get
    End Property

    Private Sub Process(EditMode As EREditMode) Implements IErcProcess.Process
        PerformProcess(EditMode)
    End Sub

    Private Sub Delete() Implements IErcDelete.Delete
        PerformDelete()
    End Sub
End Class
