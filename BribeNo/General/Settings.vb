''' <summary>
''' Returns the version string from the resources and sanitizes file names through the shared IO
''' helper.
''' </summary>
Public Module Settings

    Public Function GetVersion() As String
        Return My.Resources.Version
    End Function

    Public Function ReplaceIllegalFileNameChars(fileName As String) As String
        Return GarlaTor.General.IOHelpers.SanitizeFileName(fileName)
    End Function

End Module
