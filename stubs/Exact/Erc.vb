' Stand-in for the host ERP's business-rule hooks (ERC classes) on its entities. The classes that
' serve an entity are named in the parts' *.reg files ("erc <Entity> <Class>, <Assembly>"); a
' BusinessComponent hands them its props, asks defaults, validation and processing, and tells them
' of a delete.
Imports Exact.Core
Imports Exact.Data

Namespace Exact.Repository

    Public Enum EREditMode
        Modified = 0
        emAddNew = 1
        emAdd = 1
        emNew = 1
        emInsert = 1
        Insert = 1
        InsertMode = 1
        edAppend = 1
        emCopy = 2
        Deleted = 3
    End Enum

    Public Interface IErcProp
        Property Value(PropName As String) As Object
    End Interface

    Public Interface IErcPropDirty
        WriteOnly Property Dirty(PropName As String) As Boolean
    End Interface

    Public Interface IErcDefault
        ReadOnly Property [Default](PropName As String) As Object
    End Interface

    Public Interface IErcValidate
        Function Validate(PropName As String) As Boolean
        ReadOnly Property ValidationError(PropName As String) As String
    End Interface

    Public Interface IErcProcess
        Sub Process(EditMode As EREditMode)
    End Interface

    Public Interface IErcDelete
        Sub Delete()
    End Interface

    ''' <summary>Base of the ERC classes: the environment of the save, and the props by name.</summary>
    Partial Public MustInherit Class ERCBase
        Protected env As Environment
        Protected conn As EDLConnection
        Protected term As Term

        Friend Sub Attach(environment As Environment)
            env = environment
            conn = environment.Connection
            term = environment.Term
        End Sub

        Default Public Property Item(PropName As String) As Object
            Get
                Return CType(Me, IErcProp).Value(PropName)
            End Get
            Set(value As Object)
                CType(Me, IErcProp).Value(PropName) = value
            End Set
        End Property
    End Class

    Partial Public Class BusinessComponent
        Private ercs As List(Of Object)

        Private ReadOnly Property Rules As List(Of Object)
            Get
                If ercs Is Nothing Then
                    ercs = New List(Of Object)
                    For Each t In Registrations.Find("erc", Entity)
                        Dim erc = Activator.CreateInstance(t)
                        If TypeOf erc Is ERCBase Then CType(erc, ERCBase).Attach(env) : CType(erc, ERCBase).m_relationValue = Entity
                        ercs.Add(erc)
                    Next
                End If
                Return ercs
            End Get
        End Property

        ''' <summary>Hands every prop (and whether it changed) to the rules.</summary>
        Private Sub PushProps()
            For Each erc In Rules
                For Each p In props.Values
                    If TypeOf erc Is IErcProp Then CType(erc, IErcProp).Value(p.Name) = p.Value
                    If TypeOf erc Is IErcPropDirty Then CType(erc, IErcPropDirty).Dirty(p.Name) = Not Equals(p.Value, p.Original)
                Next
                If TypeOf erc Is IErcProp Then CType(erc, IErcProp).Value("KeyValue") = props(KeyName).Value
            Next
        End Sub

        Private Sub PullProps()
            For Each erc In Rules.OfType(Of IErcProp)()
                For Each p In props.Values
                    p.Value = erc.Value(p.Name)
                Next
            Next
        End Sub

        Private Sub RunDefaults()
            If Rules.Count = 0 Then Return
            PushProps()
            For Each erc In Rules.OfType(Of IErcDefault)()
                For Each p In props.Values
                    Dim d = erc.Default(p.Name)
                    If d IsNot Nothing Then p.Value = d
                Next
            Next
            PushProps()
        End Sub

        ''' <summary>Validation by the rules before a write; False with Errors filled when they refuse.</summary>
        Private Function RunRules(mode As EREditMode) As Boolean
            If Rules.Count = 0 Then Return True
            PushProps()
            For Each erc In Rules.OfType(Of IErcValidate)()
                For Each p In props.Values
                    If Not erc.Validate(p.Name) Then Errors.Add(If(erc.ValidationError(p.Name), p.Name))
                Next
            Next
            If Errors.Count > 0 Then Return False
            PullProps()
            Return True
        End Function

        ''' <summary>Processing by the rules once the record is written; False with Errors filled when one fails.</summary>
        Private Function RunProcess(mode As EREditMode) As Boolean
            Try
                For Each erc In Rules.OfType(Of IErcProcess)()
                    erc.Process(mode)
                Next
            Catch ex As Exception
                Errors.Add(ex.Message)
                Return False
            End Try
            Return True
        End Function

        Private Sub RunDelete()
            If Rules.Count = 0 Then Return
            PushProps()
            For Each erc In Rules.OfType(Of IErcDelete)()
                erc.Delete()
            Next
        End Sub
    End Class

End Namespace
