Namespace Models
    ''' <summary>
    ''' Pairs a Guid identifier with a display description.
    ''' </summary>
    Public Class Category
        Public Property ID As Guid
        Public Property Description As String
    End Class
End Namespace
