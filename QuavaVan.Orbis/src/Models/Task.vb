' Holds one task's ID, name, disabled and ParametersRead flags, and a parameter list that starts
' empty.
Namespace Models
Public Class Task

    Public Property ID As Integer

    Public Property Name As String

    Public Property Disabled As Boolean

    Public Property ParametersRead As Boolean

    Public Property Parameters As New List(Of TaskParameter)

End Class
End Namespace
