' Replacement document library (see Document.vb): saving as HTML and as PDF. Both are plain: the
' HTML holds the paragraphs (headings, bold, italic, line and page breaks), tables and images; the
' PDF holds the document's text, page after page, in one font.
Imports System.IO
Imports System.Text
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Aspose.Words.Saving

    Public Class SaveOptions
        Public Property SaveFormat As SaveFormat
    End Class

    Public Class HtmlSaveOptions
        Inherits SaveOptions

        Public Sub New(format As SaveFormat)
            SaveFormat = format
        End Sub

        Public Property ImageSavingCallback As IImageSavingCallback
        Public Property Encoding As Encoding = New UTF8Encoding(False)
        Public Property PrettyFormat As Boolean
    End Class

    Public Interface IImageSavingCallback
        Sub ImageSaving(args As ImageSavingArgs)
    End Interface

    ''' <summary>One image of the HTML: its file name, and the stream that the handler gives it to be written to.</summary>
    Public Class ImageSavingArgs
        Public Property ImageFileName As String
        Public Property ImageStream As Stream
        Public Property KeepImageStreamOpen As Boolean
    End Class

    Friend Module HtmlWriter
        Sub Write(doc As Document, output As Stream, options As HtmlSaveOptions)
            Dim html As New StringBuilder()
            Dim nl = If(options.PrettyFormat, vbCrLf, "")
            Dim images = 0
            html.Append("<!DOCTYPE html><html><head><meta charset=""" & options.Encoding.WebName & """/><title>" & Enc(doc.BuiltInDocumentProperties.Title) & "</title></head>" & nl & "<body>" & nl)
            Dim writeBlocks As Action(Of IEnumerable(Of OpenXmlElement)) = Nothing
            writeBlocks = Sub(blocks As IEnumerable(Of OpenXmlElement))
                              For Each block In blocks
                                  If TypeOf block Is W.Table Then
                                      html.Append("<table border=""1"" style=""border-collapse:collapse"">" & nl)
                                      For Each row In block.Elements(Of W.TableRow)()
                                          html.Append("<tr>")
                                          For Each cell In row.Elements(Of W.TableCell)()
                                              html.Append("<td>")
                                              writeBlocks(cell.ChildElements)
                                              html.Append("</td>")
                                          Next
                                          html.Append("</tr>" & nl)
                                      Next
                                      html.Append("</table>" & nl)
                                  ElseIf TypeOf block Is W.Paragraph Then
                                      Dim p = CType(block, W.Paragraph)
                                      Dim style = If(p.ParagraphProperties Is Nothing OrElse p.ParagraphProperties.ParagraphStyleId Is Nothing, "", p.ParagraphProperties.ParagraphStyleId.Val.Value)
                                      Dim tag = If(style.StartsWith("Heading1"), "h1", If(style.StartsWith("Heading2"), "h2", "p"))
                                      html.Append("<" & tag & ">")
                                      For Each run In p.Descendants(Of W.Run)()
                                          Dim bold = run.RunProperties IsNot Nothing AndAlso run.RunProperties.Bold IsNot Nothing
                                          Dim italic = run.RunProperties IsNot Nothing AndAlso run.RunProperties.Italic IsNot Nothing
                                          If bold Then html.Append("<b>")
                                          If italic Then html.Append("<i>")
                                          For Each part In run.ChildElements
                                              If TypeOf part Is W.Text Then html.Append(Enc(part.InnerText))
                                              If TypeOf part Is W.Break Then html.Append("<br/>")
                                              If TypeOf part Is W.Drawing Then
                                                  Dim blip = part.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip)().FirstOrDefault()
                                                  If blip IsNot Nothing AndAlso blip.Embed IsNot Nothing Then
                                                      images += 1
                                                      html.Append(ImageTag(doc, blip.Embed.Value, images, options))
                                                  End If
                                              End If
                                          Next
                                          If italic Then html.Append("</i>")
                                          If bold Then html.Append("</b>")
                                      Next
                                      html.Append("</" & tag & ">" & nl)
                                  End If
                              Next
                          End Sub
            writeBlocks(doc.BodyElement.ChildElements)
            html.Append("</body></html>")
            Dim bytes = options.Encoding.GetBytes(html.ToString())
            output.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>An image goes to the stream that the handler gives, under a file name that the html refers to.</summary>
        Private Function ImageTag(doc As Document, relationshipId As String, number As Integer, options As HtmlSaveOptions) As String
            Dim part = CType(doc.Main.GetPartById(relationshipId), ImagePart)
            Dim extension = Path.GetExtension(part.Uri.OriginalString)
            Dim args As New ImageSavingArgs With {.ImageFileName = "Document." & number.ToString("000") & extension}
            If options.ImageSavingCallback IsNot Nothing Then options.ImageSavingCallback.ImageSaving(args)
            ' Without a callback that sets ImageStream, the image data is written nowhere and only
            ' the img tag with its file name reaches the HTML; Aspose.Words saving to a file path
            ' writes the images to files beside the HTML.
            If args.ImageStream IsNot Nothing Then
                Using data = part.GetStream()
                    data.CopyTo(args.ImageStream)
                End Using
                If Not args.KeepImageStreamOpen Then args.ImageStream.Close()
            End If
            Return "<img src=""" & Enc(args.ImageFileName) & """/>"
        End Function

        Private Function Enc(text As String) As String
            Return System.Net.WebUtility.HtmlEncode(If(text, ""))
        End Function
    End Module

    ''' <summary>A PDF of the document's text: one line per paragraph (wrapped), table cells joined by " | ".</summary>
    Friend Module PdfWriter
        Private Const LinesPerPage As Integer = 56
        Private Const CharsPerLine As Integer = 95

        Sub Write(doc As Document, output As Stream)
            Dim lines As New List(Of String)
            For Each block In doc.BodyElement.ChildElements
                If TypeOf block Is W.Table Then
                    For Each row In block.Elements(Of W.TableRow)()
                        Wrap(String.Join(" | ", row.Elements(Of W.TableCell)().Select(Function(c) c.InnerText)), lines)
                    Next
                ElseIf TypeOf block Is W.Paragraph Then
                    ' A page break anywhere in a paragraph pads to a new page before the whole
                    ' paragraph's text, so text that comes before the break also lands on the new
                    ' page; Aspose.Words breaks at the break's own place.
                    If block.Descendants(Of W.Break)().Any(Function(b) b.Type IsNot Nothing AndAlso b.Type.Value = W.BreakValues.Page) Then
                        Do While lines.Count Mod LinesPerPage <> 0
                            lines.Add("")
                        Loop
                    End If
                    Wrap(String.Join("", block.Descendants(Of W.Text)().Select(Function(t) t.Text)), lines)
                End If
            Next
            If lines.Count = 0 Then lines.Add("")
            Dim pages = (lines.Count + LinesPerPage - 1) \ LinesPerPage
            Dim objects As New List(Of String)
            objects.Add("<< /Type /Catalog /Pages 2 0 R >>")
            objects.Add("<< /Type /Pages /Kids [" & String.Join(" ", Enumerable.Range(0, pages).Select(Function(i) (4 + i * 2) & " 0 R")) & "] /Count " & pages & " >>")
            objects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            For i = 0 To pages - 1
                Dim content As New StringBuilder("BT /F1 10 Tf 50 800 Td 13 TL" & vbLf)
                For Each line In lines.Skip(i * LinesPerPage).Take(LinesPerPage)
                    content.Append("(" & Escape(line) & ") Tj T*" & vbLf)
                Next
                content.Append("ET")
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + i * 2) & " 0 R >>")
                objects.Add("<< /Length " & Latin(content.ToString()).Length & " >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream")
            Next
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objects.Count - 1
                offsets.Add(Latin(pdf.ToString()).Length)
                pdf.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = Latin(pdf.ToString()).Length
            pdf.Append("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offsets
                pdf.Append(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
            Dim bytes = Latin(pdf.ToString())
            output.Write(bytes, 0, bytes.Length)
        End Sub

        Private Function Latin(text As String) As Byte()
            ' Characters outside code page 1252 come out through the encoding's replacement
            ' fallback, since only the standard Helvetica font is referenced and none is embedded,
            ' unlike Aspose.Words, which embeds the fonts it needs.
            Return Encoding.GetEncoding(1252).GetBytes(text)
        End Function

        Private Sub Wrap(text As String, lines As List(Of String))
            Do
                ' Lines are cut by character count, not by measured glyph widths, so the length of
                ' a line on the page varies with its letters; Aspose.Words lays text out by the
                ' real font metrics.
                If text.Length <= CharsPerLine Then lines.Add(text) : Exit Do
                Dim cut = text.LastIndexOf(" "c, CharsPerLine)
                If cut <= 0 Then cut = CharsPerLine
                lines.Add(text.Substring(0, cut))
                text = text.Substring(cut).TrimStart()
            Loop
        End Sub

        Private Function Escape(text As String) As String
            Return text.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
        End Function
    End Module

End Namespace
