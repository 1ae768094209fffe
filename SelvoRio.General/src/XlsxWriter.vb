Imports System.Globalization
Imports System.IO
Imports System.Web
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' Writes an ExcelReport as an .xlsx workbook of one sheet: the header, the parameter sections
''' side by side (three columns each: label, value, space), then the grid with its header row.
''' Numbers are number cells, dates date cells, the rest text.
''' </summary>
Public NotInheritable Class XlsxWriter

    ''' <summary>
    ''' These indexes point into the CellFormats list that Styles builds, in that order, so the two
    ''' must change together.
    ''' </summary>
    Private Const STYLE_BOLD As UInteger = 1
    Private Const STYLE_DATE As UInteger = 2
    Private Const STYLE_BOLD_DATE As UInteger = 3

    ''' <summary>
    ''' With a private constructor, the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Sends the workbook to the browser as a download and ends the response.</summary>
    Public Shared Sub Download(report As ExcelReport, fileName As String)
        ' This needs a current web request, and the workbook is built completely in memory before
        ' any byte is written.
        Dim response = HttpContext.Current.Response
        response.Clear()
        response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
        ' Splitting on invalid file-name characters and joining the pieces drops them, so
        ' "Q1/Q2.xlsx" becomes "Q1Q2.xlsx"; quotes are removed so the quoted header value stays
        ' closed.
        response.AddHeader("Content-Disposition", "attachment;filename=""" & String.Concat(fileName.Split(Path.GetInvalidFileNameChars())).Replace("""", "") & """")
        response.BinaryWrite(ToBytes(report))
        response.End()
    End Sub

    Private Shared Function ToBytes(report As ExcelReport) As Byte()
        Using stream As New MemoryStream()
            Using document = SpreadsheetDocument.Create(stream, SpreadsheetDocumentType.Workbook)
                Dim workbookPart = document.AddWorkbookPart()
                workbookPart.Workbook = New Workbook()
                Dim stylesPart = workbookPart.AddNewPart(Of WorkbookStylesPart)()
                stylesPart.Stylesheet = Styles()
                Dim sheetPart = workbookPart.AddNewPart(Of WorksheetPart)()
                Dim data As New SheetData()
                sheetPart.Worksheet = New Worksheet(data)
                ' The sheet is linked to its worksheet part through the relationship id; as the
                ' only sheet it gets SheetId 1.
                workbookPart.Workbook.AppendChild(New Sheets(New Sheet With {.Id = workbookPart.GetIdOfPart(sheetPart), .SheetId = 1UI, .Name = SheetName(report.SheetName)}))

                ' Cells are put out of row order, so rows are gathered by index here and handed to
                ' SheetData in ascending order at the end.
                Dim rows As New SortedDictionary(Of Integer, Row)
                Dim put = Sub(rowIndex As Integer, columnIndex As Integer, value As Object, bold As Boolean)
                              If Not rows.ContainsKey(rowIndex) Then rows(rowIndex) = New Row With {.RowIndex = CUInt(rowIndex)}
                              rows(rowIndex).AppendChild(MakeCell(columnIndex, rowIndex, value, bold))
                          End Sub

                ' Rows 1 to 3 hold the header: a bold title, the administration, then the user
                ' name with the current date and time in column B.
                put(1, 1, report.Title, True)
                ' Empty parts are dropped before joining, so a missing code gives just the name
                ' with no dash.
                put(2, 1, String.Join(" - ", {report.AdministrationCode, report.AdministrationName}.Where(Function(s) Not String.IsNullOrEmpty(s))), False)
                put(3, 1, report.UserName, False)
                put(3, 2, Date.Now, False)

                ' Row 4 stays empty; each section's Row is an offset from row 5.
                Dim nextRow = 5
                Dim bottom = nextRow
                ' Sorting by column first means cells in any one row are appended left to right,
                ' the order Excel expects within a row.
                For Each section In report.Sections.OrderBy(Function(s) s.Column).ThenBy(Function(s) s.Row)
                    Dim r = nextRow + section.Row
                    ' Each section takes three columns, so Column 1 starts at column 4 (D); Row 0
                    ' puts its title on row 5 and its items from row 6.
                    Dim c = 1 + section.Column * 3
                    If Not String.IsNullOrEmpty(section.Title) Then
                        put(r, c, section.Title, True)
                        r += 1
                    End If
                    For Each item In section.Items
                        put(r, c, item.Label, False)
                        put(r, c + 1, ParameterValue(item.Value, item.Type), False)
                        r += 1
                    Next
                    ' A section at Row 0 with a title and two items leaves r at 8, so bottom
                    ' becomes 8.
                    bottom = System.Math.Max(bottom, r)
                Next
                ' One blank row follows the lowest section: in that example the grid header goes
                ' on row 9. Without sections the grid starts on row 5.
                If report.Sections.Count > 0 Then nextRow = bottom + 1

                ' A missing grid writes nothing below the parameters.
                Dim grid = If(report.Grid, New ExcelGrid)
                For i = 0 To grid.Columns.Count - 1
                    put(nextRow, i + 1, grid.Columns(i).Header, True)
                Next
                For Each gridRow In grid.Rows
                    nextRow += 1
                    Dim emphasis As Object = Nothing
                    ' Only a real Boolean True makes a row bold; the text "true" does not.
                    Dim bold = Not String.IsNullOrEmpty(grid.EmphasisField) AndAlso gridRow.TryGetValue(grid.EmphasisField, emphasis) AndAlso TypeOf emphasis Is Boolean AndAlso CBool(emphasis)
                    For i = 0 To grid.Columns.Count - 1
                        Dim value As Object = Nothing
                        ' A field absent from a row leaves that cell out instead of writing an
                        ' empty value.
                        If gridRow.TryGetValue(grid.Columns(i).Field, value) Then put(nextRow, i + 1, JsonValue(value), bold)
                    Next
                Next

                For Each row In rows.Values
                    data.AppendChild(row)
                Next
                workbookPart.Workbook.Save()
            End Using
            ' The stream is read after the document is disposed, since disposing it is what writes
            ' the finished package into the stream.
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>Excel refuses a sheet name with : \ / ? * [ ] or longer than 31 characters.</summary>
    Private Shared Function SheetName(name As String) As String
        Dim clean = String.Concat(If(name, "").Where(Function(ch) ":\/?*[]".IndexOf(ch) < 0)).Trim()
        If clean.Length = 0 Then clean = "Sheet1"
        Return If(clean.Length > 31, clean.Substring(0, 31), clean)
    End Function

    ''' <summary>JSON gives dates as text (yyyy-MM-ddTHH:mm:ss): those become dates again.</summary>
    Private Shared Function JsonValue(value As Object) As Object
        Dim d As Date
        ' Only this exact pattern converts; text with fractional seconds or a time zone stays
        ' text.
        If TypeOf value Is String AndAlso Date.TryParseExact(CStr(value), "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return value
    End Function

    ''' <summary>
    ''' A value that does not fit its declared type, such as text given as Amount, is written as
    ''' text rather than failing.
    ''' </summary>
    Private Shared Function ParameterValue(value As Object, type As ExcelValueType) As Object
        If value Is Nothing Then Return Nothing
        Select Case type
            Case ExcelValueType.DateOnly, ExcelValueType.DateTime
                If TypeOf value Is Date Then Return value
            Case ExcelValueType.WholeNumber, ExcelValueType.Number, ExcelValueType.Amount, ExcelValueType.Percentage
                If IsNumeric(value) Then Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
        End Select
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Nothing and DBNull still give a cell with its reference and bold style, just without a
    ''' value.
    ''' </summary>
    Private Shared Function MakeCell(columnIndex As Integer, rowIndex As Integer, value As Object, bold As Boolean) As Cell
        Dim cell As New Cell With {.CellReference = ColumnName(columnIndex) & rowIndex}
        If bold Then cell.StyleIndex = STYLE_BOLD
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return cell
        If TypeOf value Is Date Then
            ' Dates are stored as OLE Automation serial numbers; the date style replaces plain
            ' bold, while bold rows keep bold through the bold-date style.
            cell.CellValue = New CellValue(CDate(value).ToOADate().ToString(CultureInfo.InvariantCulture))
            cell.StyleIndex = If(bold, STYLE_BOLD_DATE, STYLE_DATE)
        ElseIf TypeOf value Is Boolean Then
            cell.DataType = CellValues.Boolean
            cell.CellValue = New CellValue(If(CBool(value), "1", "0"))
        ElseIf TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Short OrElse TypeOf value Is Byte Then
            ' Numbers are written with invariant formatting, so the separator is always "."; with
            ' no DataType set, Excel reads the cell as a number.
            cell.CellValue = New CellValue(Convert.ToDecimal(value).ToString(CultureInfo.InvariantCulture))
        Else
            ' Inline strings avoid needing a shared-string table.
            cell.DataType = CellValues.InlineString
            cell.InlineString = New InlineString(New Text(value.ToString()))
        End If
        Return cell
    End Function

    ''' <summary>
    ''' Bijective base 26: 1 gives "A", 26 gives "Z", and 28 gives "B" and then "A", read as "AB".
    ''' Zero or less gives "".
    ''' </summary>
    Private Shared Function ColumnName(index As Integer) As String
        Dim name = ""
        Do While index > 0
            Dim m = (index - 1) Mod 26
            name = Chr(65 + m) & name
            index = (index - m - 1) \ 26
        Loop
        Return name
    End Function

    ''' <summary>Styles: 0 plain, 1 bold, 2 date, 3 bold date.</summary>
    Private Shared Function Styles() As Stylesheet
        ' Font 1 is bold. Number format 22 is Excel's built-in date-and-time format. The fills
        ' none and gray125 are the two Excel expects at positions 0 and 1.
        Return New Stylesheet(
            New Fonts(New Font(), New Font(New Bold())),
            New Fills(New Fill(New PatternFill With {.PatternType = PatternValues.None}), New Fill(New PatternFill With {.PatternType = PatternValues.Gray125})),
            New Borders(New Border()),
            New CellFormats(
                New CellFormat(),
                New CellFormat With {.FontId = 1UI, .ApplyFont = True},
                New CellFormat With {.NumberFormatId = 22UI, .ApplyNumberFormat = True},
                New CellFormat With {.FontId = 1UI, .ApplyFont = True, .NumberFormatId = 22UI, .ApplyNumberFormat = True}))
    End Function

End Class
