Namespace Models.ExecuteTask
    ''' <summary>
    ''' The outcome of a task that a rule starts: an OkResult with its message, or an ErrorResult
    ''' with its errors.
    ''' </summary>
    Public MustInherit Class Result
    End Class

    Public Class OkResult
        Inherits Result

        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public ReadOnly Property Message As String
    End Class

    Public Class ErrorResult
        Inherits Result

        Public Sub New(errors As List(Of String))
            Me.Errors = errors
        End Sub

        Public ReadOnly Property Errors As List(Of String)
    End Class
End Namespace
