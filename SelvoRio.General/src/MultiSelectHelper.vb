''' <summary>
''' Splits a comma-separated value into integers. It skips parts that do not parse and, when the
''' value starts with $1#, also skips the first part.
''' </summary>
Public Module MultiSelectHelper

    Public Function MultiSelectToInteger(value As String) As List(Of Integer)
        Dim lst As New List(Of Integer)
        If Not String.IsNullOrWhiteSpace(value) Then
            Dim parts = Split(value, ",")
            Dim pos As Integer = If(value.StartsWith("$1#"), +1, 0)
            For i = pos To UBound(parts)
                Dim number As Integer
                If Integer.TryParse(parts(i), number) Then lst.Add(number)
            Next
        End If
        Return lst
    End Function

End Module
