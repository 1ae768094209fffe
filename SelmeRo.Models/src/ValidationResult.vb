''' <summary>
''' Pairs an overall OK flag with the per-property results.
''' </summary>
Public Class ValidationResult

    Public Property OK As Boolean

    Public Property Errors As List(Of PropertyValidationResult)

End Class
