''' <summary>
''' Declares document output formats DOCX, PDF and HTML, numbered from zero.
''' </summary>
Public Module Enums

    Public Enum DocumentFormat
        Docx = 0
        Pdf = 1
        Html = 2
    End Enum

End Module
