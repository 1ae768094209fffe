Namespace Models
''' <summary>
''' The task server to sign in to, and the user and password of its TaskCenter sign-in.
''' </summary>
Public Class OrbisConnectionInfo

    Public Property Server As String

    Public Property Username As String

    Public Property Password As String

End Class
End Namespace
