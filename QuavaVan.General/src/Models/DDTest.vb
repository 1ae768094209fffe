Namespace Models
    ''' <summary>
    ''' One allowed value of a field, from the host's data dictionary table DDTests.
    ''' </summary>
    Public Class DDTest
        Public Property Caption As String
        Public Property CaptionID As Integer
        Public Property DatabaseChar As String
    End Class
End Namespace
