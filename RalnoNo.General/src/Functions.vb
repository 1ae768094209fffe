Imports Exact

Public Module Functions
    ''' <summary>
    ''' Check if a Environment has an SDK module installed
    ''' </summary>
    ''' <param name="env">The Exact Environment instance</param>
    ''' <param name="ModuleID">The ID of the module to check</param>
    Public Function IsSDKModuleInstalled(ByRef env As Core.Environment, ModuleID As Integer) As Boolean
        Return env.SDK.Modules.Exists(Function(x) x.ID = ModuleID)
    End Function

    ''' <summary>
    ''' Replace all possible 'Illegal' characters in a filename by an hyphen
    ''' </summary>
    ''' <param name="FileName">The filename to sanitize</param>
    ''' <returns>The sanitized filename</returns>
    Public Function ReplaceIllegalFileNameChars(FileName As String) As String
        ' The replacement rules live in GarlaTor.General.IOHelpers; this only forwards to it.
        Return GarlaTor.General.IOHelpers.SanitizeFileName(FileName)
    End Function

    ''' <summary>
    ''' Check if a string codes for a valid HTML color
    ''' </summary>
    ''' <param name="Value">The value to test (#numnum) if ok</param>
    ''' <returns>True when Value is a valid HTML color</returns>
    Public Function IsValidHtmlColor(Value As String) As Boolean
        ' Nothing, empty and whitespace-only values are rejected before Trim, which would fail on
        ' Nothing.
        If String.IsNullOrWhiteSpace(Value) Then Return False
        Dim NewValue = Value.Trim()
        ' Only the #RRGGBB form passes, so "#fff" and colour names fail. Surrounding spaces pass
        ' because of the Trim.
        If Not NewValue.Length = 7 OrElse NewValue.StartsWith("#") = False Then Return False
        For idx = 1 To 6
            ' Uri.IsHexDigit accepts either case, so " #1a2B3c " is valid.
            If Not Uri.IsHexDigit(NewValue(idx)) Then Return False
        Next
        Return True
    End Function

End Module
