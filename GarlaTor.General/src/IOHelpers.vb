''' <summary>
''' Replaces each character that the platform's Path.GetInvalidFileNameChars reports as invalid.
''' Slashes, angle brackets and the pipe become hyphens, a colon becomes a hyphen plus a space, and
''' a double quote becomes an apostrophe. Every other invalid character is removed, so "Q1: Draft?"
''' becomes "Q1- Draft" where those characters are invalid.
''' </summary>
Public Module IOHelpers

    Public Function SanitizeFileName(fileName As String) As String
        Dim invalidChars() As Char = System.IO.Path.GetInvalidFileNameChars()
        Dim replaceChar As String = ""
        For Each c As Char In invalidChars
            If c = "/" OrElse c = "\" OrElse c = "<" OrElse c = ">" OrElse c = "|" Then
                replaceChar = "-"
            ElseIf c = "*" OrElse c = "?" Then
                replaceChar = ""
            ElseIf c = ":" Then
                replaceChar = "- "
            ElseIf c = """" Then
                replaceChar = "'"
            Else
                replaceChar = ""
            End If
            fileName = fileName.Replace(c, replaceChar)
        Next

        Return fileName
    End Function
End Module
