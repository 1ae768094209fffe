''' <summary>
''' Defines an action that works on one BinaryDocument or a list of them with a list of parameters,
''' is given a data connection, environment and IMerge object through InitAction, and lists the
''' parameters it can take.
''' </summary>
Public Interface IAction

    Sub InitAction(ByRef conn As Exact.Data.EDLConnection, ByRef env As Exact.Core.Environment, ByRef mergeObject As IMerge)
    Sub SingleDocumentAction(ByRef Document As BinaryDocument, ByRef Params As List(Of ActionParam))
    Sub MultipleDocumentsAction(ByRef Document As List(Of BinaryDocument), ByRef Params As List(Of ActionParam))
    ReadOnly Property PossibleActionParams() As List(Of PossibleActionParam)
End Interface
