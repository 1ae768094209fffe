''' <summary>
''' An Excel report of a list: a header (title, administration, user), sections of parameters
''' side by side, and the grid of the list's rows. XlsxWriter writes it as a workbook.
''' </summary>
Public Class ExcelReport
    Public Property Title As String
    Public Property AdministrationCode As String
    Public Property AdministrationName As String
    Public Property UserName As String
    Public Property SheetName As String
    Public Property Grid As ExcelGrid
    Public ReadOnly Property Sections As New List(Of ExcelParameterSection)

    ''' <summary>A new section of parameters at the given row and column of the parameter block.</summary>
    Public Function AddSection(title As String, row As Integer, column As Integer) As ExcelParameterSection
        Dim section As New ExcelParameterSection With {.Title = title, .Row = row, .Column = column}
        Sections.Add(section)
        Return section
    End Function
End Class

''' <summary>A titled block of parameters: label and value, each value written as its type.</summary>
Public Class ExcelParameterSection
    Public Property Title As String
    Public Property Row As Integer
    Public Property Column As Integer
    Public ReadOnly Property Items As New List(Of (Label As String, Value As Object, Type As ExcelValueType))

    Public Sub Add(label As String, value As Object, type As ExcelValueType)
        Items.Add((label, value, type))
    End Sub
End Class
