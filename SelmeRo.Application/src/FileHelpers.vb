''' <summary>
''' File names for downloaded documents.
''' </summary>
Friend Module FileHelpers
    ''' <summary>
    ''' Replaces the characters that a file name cannot hold by "_".
    ''' </summary>
    Public Function CleanFilename(name As String) As String
        For Each c In IO.Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        Return name.Trim()
    End Function

    ''' <summary>
    ''' The lower-case extension, with its dot, of a MIME type; "" when unknown.
    ''' </summary>
    Public Function GetFileExtensionForMimeType(mimeType As String) As String
        Select Case If(mimeType, "").ToLower()
            Case "application/pdf" : Return ".pdf"
            Case "application/zip" : Return ".zip"
            Case "image/jpeg" : Return ".jpg"
            Case "image/png" : Return ".png"
            Case "text/plain" : Return ".txt"
            Case "application/msword" : Return ".doc"
            Case "application/vnd.openxmlformats-officedocument.wordprocessingml.document" : Return ".docx"
            Case "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet" : Return ".xlsx"
            Case Else : Return ""
        End Select
    End Function
End Module
