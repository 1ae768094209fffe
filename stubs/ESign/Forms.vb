' Reads the form bodies that the replacement service is sent: multipart/form-data (fields and
' files) and application/x-www-form-urlencoded.
Imports System.Text

Public Class FormPart
    Public Property Name As String
    Public Property FileName As String
    Public Property ContentType As String
    Public Property Data As Byte()

    Public ReadOnly Property Text As String
        Get
            Return Encoding.UTF8.GetString(Data)
        End Get
    End Property
End Class

Public Module Forms
    Public Function Parse(contentType As String, body As Byte()) As List(Of FormPart)
        Dim parts As New List(Of FormPart)
        If contentType Is Nothing Then Return parts
        If contentType.StartsWith("application/x-www-form-urlencoded", StringComparison.OrdinalIgnoreCase) Then
            Dim values = System.Web.HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body))
            For Each k As String In values.Keys
                parts.Add(New FormPart With {.Name = k, .Data = Encoding.UTF8.GetBytes(values(k))})
            Next
            Return parts
        End If
        Dim m = RegularExpressions.Regex.Match(contentType, "boundary=""?([^"";]+)""?")
        If Not m.Success Then Return parts
        Dim delimiter = Encoding.ASCII.GetBytes("--" & m.Groups(1).Value)
        Dim pos = IndexOf(body, delimiter, 0)
        Do While pos >= 0
            Dim start = pos + delimiter.Length
            If start + 1 < body.Length AndAlso body(start) = AscW("-"c) AndAlso body(start + 1) = AscW("-"c) Then Exit Do
            start += 2 ' CRLF after the delimiter
            Dim headerEnd = IndexOf(body, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), start)
            Dim nextPos = IndexOf(body, delimiter, headerEnd)
            If headerEnd < 0 OrElse nextPos < 0 Then Exit Do
            Dim headers = Encoding.UTF8.GetString(body, start, headerEnd - start)
            Dim part As New FormPart With {
                .Name = Header(headers, "name"),
                .FileName = Header(headers, "filename"),
                .ContentType = RegularExpressions.Regex.Match(headers, "Content-Type:\s*([^\r\n]+)", RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value}
            Dim dataStart = headerEnd + 4
            Dim dataEnd = nextPos - 2 ' CRLF before the next delimiter
            part.Data = New Byte(Math.Max(0, dataEnd - dataStart) - 1) {}
            Array.Copy(body, dataStart, part.Data, 0, part.Data.Length)
            parts.Add(part)
            pos = nextPos
        Loop
        Return parts
    End Function

    Private Function Header(headers As String, name As String) As String
        Dim m = RegularExpressions.Regex.Match(headers, "[;\s]" & name & "=(?:""([^""]*)""|([^;\r\n]*))", RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value).Trim()
    End Function

    Private Function IndexOf(data As Byte(), pattern As Byte(), start As Integer) As Integer
        If start < 0 Then Return -1
        For i = start To data.Length - pattern.Length
            Dim j = 0
            Do While j < pattern.Length AndAlso data(i + j) = pattern(j)
                j += 1
            Loop
            If j = pattern.Length Then Return i
        Next
        Return -1
    End Function
End Module
