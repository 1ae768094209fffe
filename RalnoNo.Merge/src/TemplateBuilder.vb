' Turns an uploaded Word template into a merge-ready template. Build loads the bytes into an
' Aspose.Words document and wraps the existing content in the document start and end merge fields.
' It then appends a page listing the tags from the TemplateTagInventory. That page is written
' section by section through one DocumentBuilder, whose cursor and current paragraph, font, row
' and cell formatting are shared state. The helpers clear or reset that formatting around each
' heading and table so settings do not carry over. The result is returned as DOCX bytes.
Imports Exact.Data
Imports Exact.Common
Imports Exact.Core
Imports RalnoNo.General


Public Class TemplateBuilder
    ''' <summary>
    ''' Used only to look up localized captions and instructions.
    ''' </summary>
    Private env As Environment
    Sub New(ByRef env As Environment)
        AsposeLoader.EnsureLoaded()
        Me.env = env
    End Sub

    Public Function Build(BaseTemplate() As Byte, Inventory As RalnoNo.General.TemplateTagInventory, DefinitionTitle As String) As Byte()
        ' An empty array is treated like a missing one and also throws ArgumentNullException.
        If BaseTemplate Is Nothing OrElse BaseTemplate.Length = 0 Then Throw New ArgumentNullException("BaseTemplate")
        If Inventory Is Nothing Then Throw New ArgumentNullException("Inventory")

        Dim lic As New Aspose.Words.License()
        ' The license is loaded from the named file before the document is opened.
        lic.SetLicense("Aspose.Words.NET.lic")

        Dim working As Aspose.Words.Document
        Using ms As New System.IO.MemoryStream()
            ' The bytes are copied into a stream and rewound so Document reads from the start; the
            ' document is fully loaded before the stream is disposed.
            ms.Write(BaseTemplate, 0, BaseTemplate.Length)
            ms.Seek(0, System.IO.SeekOrigin.Begin)
            working = New Aspose.Words.Document(ms)
        End Using

        Dim builder As New Aspose.Words.DocumentBuilder(working)

        'document start/end tags at the very start and end of the template
        builder.MoveToDocumentStart()
        ' The start tag goes in front of the template's existing first content.
        InsertTag(builder, Inventory.DocumentStart)
        builder.MoveToDocumentEnd()
        ' Writeln ends the last paragraph so the end tag sits in its own paragraph after the
        ' content; InsertParagraph then gives the overview a fresh paragraph.
        builder.Writeln()
        InsertTag(builder, Inventory.DocumentEnd)
        builder.InsertParagraph()

        'tag overview at the end of the template
        WriteTagOverview(builder, Inventory, DefinitionTitle)

        Dim out() As Byte
        Using ms As New System.IO.MemoryStream()
            ' Always saved as DOCX, whatever format the base template had.
            working.Save(ms, Aspose.Words.SaveFormat.Docx)
            out = ms.ToArray()
        End Using

        Return out
    End Function

    Private Sub WriteTagOverview(ByRef builder As Aspose.Words.DocumentBuilder, Inventory As RalnoNo.General.TemplateTagInventory, DefinitionTitle As String)

        ' The page break keeps the overview on its own page, which the instruction text tells the
        ' user to delete.
        builder.InsertBreak(Aspose.Words.BreakType.PageBreak)
        WriteHeading(builder, Aspose.Words.StyleIdentifier.Heading1, DefinitionTitle)
        builder.ParagraphFormat.ClearFormatting()
        builder.Font.ClearFormatting()
        builder.Font.Italic = True
        builder.Writeln(env.Term.String(421296, "Copy the tags you need into the letter above and delete this page when the template is finished."))
        builder.Font.ClearFormatting()

        WriteHeading(builder, Aspose.Words.StyleIdentifier.Heading2, env.Term.String(421297, "Document"))
        Dim docTags As New List(Of RalnoNo.General.TemplateTag)
        docTags.Add(Inventory.DocumentStart)
        docTags.Add(Inventory.DocumentEnd)
        ' These two tags are written as placeholder text, not fields, so the overview page holds
        ' no second live copy of the fields placed around the content.
        WriteTagTable(builder, docTags, False)

        ' Column, chart and person sections are skipped when empty, while every list always gets
        ' its own section.
        If Inventory.Columns.Count > 0 Then
            WriteHeading(builder, Aspose.Words.StyleIdentifier.Heading2, env.Term.String(1253, "Columns"))
            WriteTagTable(builder, Inventory.Columns, True)
        End If

        For Each list In Inventory.Lists
            WriteHeading(builder, Aspose.Words.StyleIdentifier.Heading2, env.Term.String(421298, "List") & " - " & list.Name)
            If Not String.IsNullOrWhiteSpace(list.Description) Then
                builder.ParagraphFormat.ClearFormatting()
                builder.Font.ClearFormatting()
                builder.Font.Italic = True
                builder.Writeln(list.Description)
                builder.Font.ClearFormatting()
            End If
            WriteListTable(builder, list)
            WriteNoDataRegion(builder, list)
        Next

        If Inventory.Charts.Count > 0 Then
            WriteHeading(builder, Aspose.Words.StyleIdentifier.Heading2, env.Term.String(421305, "Charts"))
            WriteChartTable(builder, Inventory.Charts)
        End If

        If Inventory.EmployeeFields.Count > 0 Then
            WriteHeading(builder, Aspose.Words.StyleIdentifier.Heading2, env.Term.String(421303, "Person fields"))
            WriteTagTable(builder, Inventory.EmployeeFields, True)
        End If

    End Sub

    ''' <summary>
    ''' Formatting is cleared before setting the style and again after Writeln, so the next
    ''' paragraph returns to defaults instead of inheriting the heading style.
    ''' </summary>
    Private Sub WriteHeading(ByRef builder As Aspose.Words.DocumentBuilder, Style As Aspose.Words.StyleIdentifier, Caption As String)
        builder.ParagraphFormat.ClearFormatting()
        builder.Font.ClearFormatting()
        builder.ParagraphFormat.StyleIdentifier = Style
        builder.Writeln(Caption)
        builder.ParagraphFormat.ClearFormatting()
        builder.Font.ClearFormatting()
    End Sub


    Private Sub WriteTagTable(ByRef builder As Aspose.Words.DocumentBuilder, Tags As List(Of RalnoNo.General.TemplateTag), AsField As Boolean)
        StartTable(builder)
        ' The header flags are set before the first cell and reset after EndRow, so only the
        ' caption row is bold and marked as a heading.
        BeginHeaderRow(builder)
        builder.InsertCell()
        builder.Write(env.Term.String(4243, "Description"))
        builder.InsertCell()
        builder.Write(env.Term.String(421301, "Tag"))
        builder.EndRow()
        EndHeaderRow(builder)

        For Each tag In Tags
            builder.InsertCell()
            builder.Write(tag.Caption)
            builder.InsertCell()
            ' With AsField the tag becomes a live merge field the user can copy; otherwise it is
            ' just placeholder text.
            If AsField Then
                InsertTag(builder, tag)
            Else
                builder.Write(FieldResult(tag.DisplayName))
            End If
            builder.EndRow()
        Next

        FinishTable(builder)
    End Sub

    Private Sub WriteListTable(ByRef builder As Aspose.Words.DocumentBuilder, TagList As RalnoNo.General.TemplateTagList)
        StartTable(builder)
        ' A list without columns becomes a single cell holding the start tag, a space and the end
        ' tag.
        If TagList.Columns.Count = 0 Then
            'if the source list contains no columns, this is typically a list of field values.
            'we add a cell containing the start and end tag
            builder.InsertCell()
            InsertTag(builder, TagList.StartTag)
            builder.Write(" ")
            InsertTag(builder, TagList.EndTag)
            builder.EndRow()
            FinishTable(builder)
            Exit Sub
        End If

        'with columns defined on the list, we will list the columns in the header and place the column tags on the first row of data
        BeginHeaderRow(builder)
        For Each column In TagList.Columns
            builder.InsertCell()
            builder.Write(column.Caption)
        Next
        builder.EndRow()
        EndHeaderRow(builder)

        ' Builds one data row. With three columns the cells are Start+Col0, Col1, Col2+End; with
        ' one column all three tags share one cell.
        For i = 0 To TagList.Columns.Count - 1
            builder.InsertCell()
            If i = 0 Then InsertTag(builder, TagList.StartTag)
            InsertTag(builder, TagList.Columns(i))
            If i = TagList.Columns.Count - 1 Then InsertTag(builder, TagList.EndTag)
        Next
        builder.EndRow()

        FinishTable(builder)
    End Sub

    Private Sub WriteChartTable(ByRef builder As Aspose.Words.DocumentBuilder, Charts As List(Of RalnoNo.General.TemplateTagChart))
        StartTable(builder)

        BeginHeaderRow(builder)
        builder.InsertCell()
        builder.Write(env.Term.String(4243, "Description"))
        builder.InsertCell()
        builder.Write(env.Term.String(421306, "Chart type"))
        builder.InsertCell()
        builder.Write(env.Term.String(421323, "Source list"))
        builder.InsertCell()
        builder.Write(env.Term.String(421301, "Tag"))
        builder.EndRow()
        EndHeaderRow(builder)

        For Each chart In Charts
            builder.InsertCell()
            builder.Write(chart.Name)
            builder.InsertCell()
            builder.Write(chart.TypeCaption)
            builder.InsertCell()
            builder.Write(chart.ListName)
            builder.InsertCell()
            InsertTag(builder, chart.Tag)
            builder.EndRow()
        Next

        FinishTable(builder)
    End Sub

    Private Sub WriteNoDataRegion(ByRef builder As Aspose.Words.DocumentBuilder, TagList As RalnoNo.General.TemplateTagList)
        ' The no-data region is written after the list table only when a start tag exists; a
        ' missing end tag is skipped by InsertTag.
        If TagList.NoDataStartTag IsNot Nothing Then
            builder.ParagraphFormat.ClearFormatting()
            builder.Font.ClearFormatting()
            InsertTag(builder, TagList.NoDataStartTag)
            builder.Write(" " & env.Term.String(421299, "No data") & " ")
            InsertTag(builder, TagList.NoDataEndTag)
            builder.Writeln()
        End If
    End Sub

    Private Sub InsertTag(ByRef builder As Aspose.Words.DocumentBuilder, Tag As RalnoNo.General.TemplateTag)
        ' Nothing is ignored, so optional tags can be passed without checks.
        If Tag Is Nothing Then Exit Sub
        ' The field name is quoted so a name with spaces stays one argument, and \* MERGEFORMAT
        ' keeps the field's formatting on merge. The displayed result is a placeholder, e.g.
        ' DisplayName "Name" shows «Name».
        builder.InsertField(String.Format("MERGEFIELD ""{0}"" \* MERGEFORMAT", Tag.FieldName), FieldResult(Tag.DisplayName))
    End Sub

    Private Function FieldResult(DisplayName As String) As String
        Return "«" & DisplayName & "»"
    End Function

    Private Sub StartTable(ByRef builder As Aspose.Words.DocumentBuilder)
        ' Clearing first stops heading or italic formatting from leaking into the cells; the
        ' border settings then apply to every cell inserted until they are cleared.
        builder.ParagraphFormat.ClearFormatting()
        builder.Font.ClearFormatting()
        builder.StartTable()
        builder.CellFormat.ClearFormatting()
        builder.CellFormat.Borders.LineStyle = Aspose.Words.LineStyle.Single
        builder.CellFormat.Borders.LineWidth = 0.5
    End Sub

    Private Sub BeginHeaderRow(ByRef builder As Aspose.Words.DocumentBuilder)
        ' HeadingFormat marks the row as a header that repeats on each page the table spans.
        builder.RowFormat.HeadingFormat = True
        builder.Font.Bold = True
    End Sub

    Private Sub EndHeaderRow(ByRef builder As Aspose.Words.DocumentBuilder)
        builder.RowFormat.HeadingFormat = False
        builder.Font.Bold = False
    End Sub

    Private Sub FinishTable(ByRef builder As Aspose.Words.DocumentBuilder)
        ' The table is fitted to the page width, and the trailing Writeln adds a paragraph so the
        ' next table or heading does not join this one.
        builder.EndTable().AutoFit(Aspose.Words.Tables.AutoFitBehavior.AutoFitToWindow)
        builder.ParagraphFormat.ClearFormatting()
        builder.Font.ClearFormatting()
        builder.Writeln()
    End Sub

End Class
