' Describes one named task parameter with an untyped value and a direction that defaults to None.
Namespace Models
Public Class TaskParameter

    Public Enum Directions
        None = 0
        Input = 1
        Output = 2
        InputOutput = 3
        ''' <summary>
        ''' Receive has the same value as Output (2), so the two compare equal.
        ''' </summary>
        Receive = Output
        Answer = 4
    End Enum

    Public Property Name As String

    Public Property Value As Object

    Public Property Direction As Directions = Directions.None

    Public Overrides Function ToString() As String
        Return $"{Name} (Value = {Value}) (Direction: {Direction})"
    End Function

End Class
End Namespace
