' Replacement document library (see Document.vb): the builder, a cursor in one paragraph that
' writes text, fields, breaks, tables and charts, in headers and footers too; and the watermark.
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Aspose.Words

    ''' <summary>
    ''' Only bold and italic exist here, and ClearFormatting resets just these two. The Aspose.Words
    ''' Font also carries name, size, colour and more.
    ''' </summary>
    Public Class Font
        Public Property Bold As Boolean
        Public Property Italic As Boolean

        Public Sub ClearFormatting()
            Bold = False
            Italic = False
        End Sub

        Friend Function RunProperties() As W.RunProperties
            If Not Bold AndAlso Not Italic Then Return Nothing
            Dim rp As New W.RunProperties()
            If Bold Then rp.AppendChild(New W.Bold())
            If Italic Then rp.AppendChild(New W.Italic())
            Return rp
        End Function
    End Class

    ''' <summary>The formatting of the builder's current paragraph.</summary>
    Public Class ParagraphFormat
        Private ReadOnly builder As DocumentBuilder

        Friend Sub New(builder As DocumentBuilder)
            Me.builder = builder
        End Sub

        Public Sub ClearFormatting()
            Dim p = builder.Paragraph
            If p.ParagraphProperties Is Nothing Then Return
            For Each c In p.ParagraphProperties.ChildElements.Where(Function(x) Not TypeOf x Is W.SectionProperties).ToList()
                c.Remove()
            Next
        End Sub

        ''' <summary>
        ''' Only Normal, Heading1 and Heading2 are recognised. Any other paragraph style, such as a
        ''' title or a third-level heading, reads as Normal, whereas Aspose.Words reports the
        ''' paragraph's actual built-in style.
        ''' </summary>
        Public Property StyleIdentifier As StyleIdentifier
            Get
                Dim s = If(builder.Paragraph.ParagraphProperties Is Nothing, Nothing, builder.Paragraph.ParagraphProperties.ParagraphStyleId)
                If s Is Nothing Then Return StyleIdentifier.Normal
                Return If(s.Val.Value = "Heading1", StyleIdentifier.Heading1, If(s.Val.Value = "Heading2", StyleIdentifier.Heading2, StyleIdentifier.Normal))
            End Get
            Set(value As StyleIdentifier)
                Dim p = builder.Paragraph
                If p.ParagraphProperties Is Nothing Then p.PrependChild(New W.ParagraphProperties())
                If value = StyleIdentifier.Normal Then
                    p.ParagraphProperties.ParagraphStyleId = Nothing
                Else
                    Styles.EnsureHeading(builder.Document, CInt(value))
                    p.ParagraphProperties.ParagraphStyleId = New W.ParagraphStyleId With {.Val = "Heading" & CInt(value)}
                End If
            End Set
        End Property
    End Class

    Public Class Border
        Public Property LineStyle As LineStyle
        Public Property LineWidth As Double
    End Class

    Public Class CellFormat
        Public ReadOnly Property Borders As New Border

        Public Sub ClearFormatting()
            Borders.LineStyle = LineStyle.None
            Borders.LineWidth = 0
        End Sub
    End Class

    Public Class RowFormat
        Public Property HeadingFormat As Boolean
    End Class

    Public Class DocumentBuilder
        Friend ReadOnly Document As Document
        Friend Paragraph As W.Paragraph
        ' The element before which the builder writes; Nothing writes at the paragraph's end.
        Private before As OpenXmlElement
        Private table As W.Table
        Private row As W.TableRow
        Private afterTable As W.Paragraph

        Public Sub New(doc As Document)
            Document = doc
            MoveToDocumentStart()
        End Sub

        Public ReadOnly Property Font As New Font
        Public ReadOnly Property ParagraphFormat As New ParagraphFormat(Me)
        Public ReadOnly Property CellFormat As New CellFormat
        Public ReadOnly Property RowFormat As New RowFormat

        Public ReadOnly Property CurrentParagraph As Paragraph
            Get
                Return New Paragraph(Document, Paragraph)
            End Get
        End Property

        Private Function FirstContent(p As W.Paragraph) As OpenXmlElement
            Return p.ChildElements.FirstOrDefault(Function(c) Not TypeOf c Is W.ParagraphProperties)
        End Function

        Public Sub MoveToDocumentStart()
            Paragraph = Document.BodyElement.Descendants(Of W.Paragraph)().FirstOrDefault()
            If Paragraph Is Nothing Then
                Paragraph = New W.Paragraph()
                Document.BodyElement.PrependChild(Paragraph)
            End If
            before = FirstContent(Paragraph)
        End Sub

        Public Sub MoveToDocumentEnd()
            Paragraph = Document.BodyElement.Elements(Of W.Paragraph)().LastOrDefault()
            If Paragraph Is Nothing Then
                Paragraph = New W.Paragraph()
                Document.FinalSectionProperties().InsertBeforeSelf(Paragraph)
            End If
            before = Nothing
        End Sub

        ''' <summary>Moves past the named merge field, which is removed.</summary>
        Public Function MoveToMergeField(fieldName As String) As Boolean
            Dim f = Document.BodyElement.Descendants(Of W.SimpleField)().FirstOrDefault(Function(x) Fields.Field.IsMergeField(x) AndAlso String.Compare(Fields.FieldMergeField.NameOf(x), fieldName, True) = 0)
            If f Is Nothing Then Return False
            MoveTo(f, True)
            f.Remove()
            Return True
        End Function

        Public Function MoveToField(field As Fields.Field, isAfter As Boolean) As Boolean
            MoveTo(field.Element, isAfter)
            Return True
        End Function

        Private Sub MoveTo(el As OpenXmlElement, isAfter As Boolean)
            Paragraph = el.Ancestors(Of W.Paragraph)().First()
            ' The position is kept as the paragraph-level element beside the field.
            Dim inline = el
            Do While inline.Parent IsNot Paragraph
                inline = inline.Parent
            Loop
            before = If(isAfter, inline.NextSibling(), inline)
        End Sub

        ''' <summary>To the start of a header or footer of the cursor's section; it is made when missing.</summary>
        Public Function MoveToHeaderFooter(type As HeaderFooterType) As Boolean
            Dim props = SectionOf(Paragraph)
            Dim content = HeaderFooter.Ensure(Document, props, type)
            Paragraph = content.Elements(Of W.Paragraph)().FirstOrDefault()
            If Paragraph Is Nothing Then Paragraph = content.AppendChild(New W.Paragraph())
            before = FirstContent(Paragraph)
            Return True
        End Function

        ''' <summary>The section properties of the section that holds a body paragraph.</summary>
        Private Function SectionOf(p As W.Paragraph) As W.SectionProperties
            Dim block As OpenXmlElement = p
            Do While block.Parent IsNot Nothing AndAlso Not TypeOf block.Parent Is W.Body
                block = block.Parent
            Loop
            If block.Parent Is Nothing Then Return Document.FinalSectionProperties()
            Dim el = block
            Do While el IsNot Nothing
                Dim para = TryCast(el, W.Paragraph)
                If para IsNot Nothing AndAlso para.ParagraphProperties IsNot Nothing AndAlso para.ParagraphProperties.GetFirstChild(Of W.SectionProperties)() IsNot Nothing Then Return para.ParagraphProperties.GetFirstChild(Of W.SectionProperties)()
                el = el.NextSibling()
            Loop
            Return Document.FinalSectionProperties()
        End Function

        Private Sub Insert(el As OpenXmlElement)
            If before IsNot Nothing AndAlso before.Parent Is Paragraph Then
                before.InsertBeforeSelf(el)
            Else
                Paragraph.AppendChild(el)
            End If
        End Sub

        Public Sub Write(text As String)
            If String.IsNullOrEmpty(text) Then Return
            For Each r In TextRuns(text, Font.RunProperties())
                Insert(r)
            Next
        End Sub

        ''' <summary>Runs for a text, its line breaks as breaks.</summary>
        Friend Shared Function TextRuns(text As String, props As W.RunProperties) As List(Of W.Run)
            Dim run As New W.Run()
            If props IsNot Nothing Then run.AppendChild(props.CloneNode(True))
            Dim lines = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
            For i = 0 To lines.Length - 1
                If i > 0 Then run.AppendChild(New W.Break())
                run.AppendChild(New W.Text(lines(i)) With {.Space = SpaceProcessingModeValues.Preserve})
            Next
            Return New List(Of W.Run) From {run}
        End Function

        Public Sub Writeln(Optional text As String = Nothing)
            Write(text)
            InsertParagraph()
        End Sub

        ''' <summary>Ends the paragraph at the cursor; the rest of it, and its formatting, go to the new one.</summary>
        Public Function InsertParagraph() As Paragraph
            Dim newParagraph As New W.Paragraph()
            If Paragraph.ParagraphProperties IsNot Nothing Then
                Dim props = CType(Paragraph.ParagraphProperties.CloneNode(True), W.ParagraphProperties)
                Dim sect = props.GetFirstChild(Of W.SectionProperties)()
                If sect IsNot Nothing Then sect.Remove()
                newParagraph.AppendChild(props)
            End If
            Dim moving As New List(Of OpenXmlElement)
            Dim el = If(before IsNot Nothing AndAlso before.Parent Is Paragraph, before, Nothing)
            Do While el IsNot Nothing
                moving.Add(el)
                el = el.NextSibling()
            Loop
            For Each m In moving
                m.Remove()
                newParagraph.AppendChild(m)
            Next
            Paragraph.InsertAfterSelf(newParagraph)
            Paragraph = newParagraph
            before = FirstContent(newParagraph)
            Return New Paragraph(Document, newParagraph)
        End Function

        Public Sub InsertBreak(type As BreakType)
            If type = BreakType.ParagraphBreak Then
                InsertParagraph()
            Else
                Insert(New W.Run(New W.Break With {.Type = If(type = BreakType.PageBreak, W.BreakValues.Page, W.BreakValues.TextWrapping)}))
            End If
        End Sub

        ''' <summary>A field with its code and the result shown until it is updated (a merge field shows «name»).</summary>
        Public Function InsertField(fieldCode As String, Optional fieldValue As String = Nothing) As Fields.Field
            ' The field is written as one simple field, and its result is never computed. A merge
            ' field shows «name», and any other field given no value has an empty result.
            ' Aspose.Words writes a field with start, separator and end nodes and, when no value
            ' is given, updates its result at once.
            Dim f As New W.SimpleField With {.Instruction = " " & fieldCode.Trim() & " "}
            If fieldValue Is Nothing AndAlso Fields.Field.IsMergeField(f) Then fieldValue = "«" & Fields.FieldMergeField.NameOf(f) & "»"
            If Not String.IsNullOrEmpty(fieldValue) Then
                For Each r In TextRuns(fieldValue, Font.RunProperties())
                    f.AppendChild(r)
                Next
            End If
            Insert(f)
            Return Fields.Field.Create(Document, f)
        End Function

        Public Function StartTable() As Tables.Table
            table = New W.Table(New W.TableProperties(New W.TableWidth With {.Type = W.TableWidthUnitValues.Auto, .Width = "0"}))
            Paragraph.InsertBeforeSelf(table)
            afterTable = Paragraph
            row = Nothing
            Return New Tables.Table(Document, table)
        End Function

        Public Function InsertCell() As OpenXmlElement
            If row Is Nothing Then
                row = table.AppendChild(New W.TableRow())
            End If
            Dim cellProps As New W.TableCellProperties()
            If CellFormat.Borders.LineStyle = LineStyle.Single Then
                Dim size = CUInt(Math.Max(2, CellFormat.Borders.LineWidth * 8))
                cellProps.AppendChild(New W.TableCellBorders(
                    New W.TopBorder With {.Val = W.BorderValues.Single, .Size = size},
                    New W.LeftBorder With {.Val = W.BorderValues.Single, .Size = size},
                    New W.BottomBorder With {.Val = W.BorderValues.Single, .Size = size},
                    New W.RightBorder With {.Val = W.BorderValues.Single, .Size = size}))
            End If
            Dim cell = row.AppendChild(New W.TableCell(cellProps, New W.Paragraph()))
            Paragraph = cell.GetFirstChild(Of W.Paragraph)()
            before = Nothing
            Return cell
        End Function

        Public Function EndRow() As Tables.Row
            Dim ended = row
            If RowFormat.HeadingFormat Then ended.PrependChild(New W.TableRowProperties(New W.TableHeader()))
            row = Nothing
            Return New Tables.Row(Document, ended)
        End Function

        Public Function EndTable() As Tables.Table
            Dim columns = table.Elements(Of W.TableRow)().Select(Function(r) r.Elements(Of W.TableCell)().Count()).DefaultIfEmpty(1).Max()
            Dim grid As New W.TableGrid()
            For i = 1 To columns
                grid.AppendChild(New W.GridColumn With {.Width = CStr(9000 \ columns)})
            Next
            table.GetFirstChild(Of W.TableProperties)().InsertAfterSelf(grid)
            Dim ended = table
            table = Nothing
            Paragraph = afterTable
            before = FirstContent(Paragraph)
            Return New Tables.Table(Document, ended)
        End Function

        ''' <summary>A chart at the cursor, drawn from its series when the document is saved.</summary>
        Public Function InsertChart(chartType As Drawing.Charts.ChartType, width As Double, height As Double) As Drawing.Shape
            Dim placeholder As New W.Run()
            Insert(placeholder)
            Dim shape As New Drawing.Shape(Document, placeholder, New Drawing.Charts.Chart(chartType), width, height)
            Document.PendingCharts.Add(shape)
            Return shape
        End Function
    End Class

    ''' <summary>The headers and footers of a section, made on first use.</summary>
    Friend Module HeaderFooter
        Function Ensure(doc As Document, props As W.SectionProperties, type As HeaderFooterType) As OpenXmlCompositeElement
            Dim isHeader = (type = HeaderFooterType.HeaderPrimary OrElse type = HeaderFooterType.HeaderFirst OrElse type = HeaderFooterType.HeaderEven)
            Dim kind = If(type = HeaderFooterType.HeaderFirst OrElse type = HeaderFooterType.FooterFirst, W.HeaderFooterValues.First, If(type = HeaderFooterType.HeaderEven OrElse type = HeaderFooterType.FooterEven, W.HeaderFooterValues.Even, W.HeaderFooterValues.Default))
            If isHeader Then
                Dim ref = props.Elements(Of W.HeaderReference)().FirstOrDefault(Function(r) r.Type IsNot Nothing AndAlso r.Type.Value = kind)
                If ref IsNot Nothing Then Return CType(doc.Main.GetPartById(ref.Id.Value), HeaderPart).Header
                Dim part = doc.Main.AddNewPart(Of HeaderPart)()
                part.Header = New W.Header(New W.Paragraph())
                props.PrependChild(New W.HeaderReference With {.Type = kind, .Id = doc.Main.GetIdOfPart(part)})
                Return part.Header
            Else
                Dim ref = props.Elements(Of W.FooterReference)().FirstOrDefault(Function(r) r.Type IsNot Nothing AndAlso r.Type.Value = kind)
                If ref IsNot Nothing Then Return CType(doc.Main.GetPartById(ref.Id.Value), FooterPart).Footer
                Dim part = doc.Main.AddNewPart(Of FooterPart)()
                part.Footer = New W.Footer(New W.Paragraph())
                Dim lastHeader = props.Elements(Of W.HeaderReference)().LastOrDefault()
                Dim footerRef As New W.FooterReference With {.Type = kind, .Id = doc.Main.GetIdOfPart(part)}
                If lastHeader IsNot Nothing Then lastHeader.InsertAfterSelf(footerRef) Else props.PrependChild(footerRef)
                Return part.Footer
            End If
        End Function
    End Module

    Public Enum WatermarkLayout
        Horizontal
        Diagonal
    End Enum

    Public Class TextWatermarkOptions
        Public Property Layout As WatermarkLayout = WatermarkLayout.Diagonal
        Public Property IsSemitrasparent As Boolean = True
    End Class

    ''' <summary>A text watermark: word-art text behind the page, in the primary header of every section.</summary>
    Public Class Watermark
        Private ReadOnly doc As Document

        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub

        ''' <summary>
        ''' Only the primary header of each section receives the shape, and that header is created
        ''' when missing. Pages that show a first-page or even-page header therefore carry no
        ''' watermark, while Aspose.Words shows its watermark on every page.
        ''' </summary>
        Public Sub SetText(text As String, options As TextWatermarkOptions)
            Dim xml = "<w:r xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" xmlns:v=""urn:schemas-microsoft-com:vml"" xmlns:o=""urn:schemas-microsoft-com:office:office""><w:pict>" &
                "<v:shape id=""PowerPlusWaterMarkObject"" o:spid=""_x0000_s2049"" type=""#_x0000_t136"" style=""position:absolute;margin-left:0;margin-top:0;width:468pt;height:52pt;" &
                If(options.Layout = WatermarkLayout.Diagonal, "rotation:315;", "") & "z-index:-251657216;mso-position-horizontal:center;mso-position-horizontal-relative:margin;mso-position-vertical:center;mso-position-vertical-relative:margin"" o:allowincell=""f"" fillcolor=""silver"" stroked=""f"">" &
                If(options.IsSemitrasparent, "<v:fill opacity="".5""/>", "") &
                "<v:textpath style=""font-family:&quot;Calibri&quot;;font-size:1pt"" string=""" & System.Security.SecurityElement.Escape(text) & """/></v:shape></w:pict></w:r>"
            For Each s In doc.Sections
                Dim header = HeaderFooter.Ensure(doc, s.Properties, HeaderFooterType.HeaderPrimary)
                Dim p = header.Elements(Of W.Paragraph)().FirstOrDefault()
                If p Is Nothing Then p = header.AppendChild(New W.Paragraph())
                p.AppendChild(New W.Run(xml))
            Next
        End Sub
    End Class

End Namespace
