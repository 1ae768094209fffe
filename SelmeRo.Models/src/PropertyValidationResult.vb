''' <summary>
''' Records the outcome of checking one property of a named object. It holds a flag for each kind of
''' failure and the limit that applied.
''' </summary>
Public Class PropertyValidationResult
    Public Property ObjectName As String
    Public Property PropertyName As String
    Public Property IsMandatory As Boolean = False
    Public Property MaximumLengthExceeded As Boolean = False
    Public Property MaximumLength As Integer = 0
    Public Property MinimumValueExceeded As Boolean = False
    Public Property MinimumValue As Integer = 0
    Public Property MaximumValueExceeded As Boolean = False
    Public Property MaximumValue As Integer = 0

    Public ReadOnly Property WasError As Boolean
        Get
            ' Only the four Boolean flags decide; the stored limits play no part.
            Return IsMandatory _
            OrElse MaximumLengthExceeded _
            OrElse MinimumValueExceeded _
            OrElse MaximumValueExceeded
        End Get
    End Property
End Class
