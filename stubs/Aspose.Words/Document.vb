' Replacement for the paid document library that RalnoNo.Merge calls (namespace Aspose.Words): only
' the members that the merge calls, written from its callers, doing the work on .docx packages
' through DocumentFormat.OpenXml. A Document holds one package in memory; its nodes stand for the
' package's elements; a PDF or HTML file that it saved is read back as the text of its paragraphs.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Aspose.Words

    ''' <summary>Licensing is not needed here: setting a licence enables nothing.</summary>
    Public Class License
        ''' <summary>
        ''' Any name is accepted and nothing is read, whereas Aspose.Words throws when the licence
        ''' file cannot be found or is not valid.
        ''' </summary>
        Public Sub SetLicense(licenseName As String)
        End Sub
    End Class

    Public Enum SectionStart
        Continuous
        NewColumn
        NewPage
        EvenPage
        OddPage
    End Enum

    Public Enum SaveFormat
        Docx
        Html
        Pdf
    End Enum

    Public Enum ImportFormatMode
        UseDestinationStyles
        KeepSourceFormatting
    End Enum

    Public Enum HeaderFooterType
        HeaderEven
        HeaderPrimary
        FooterEven
        FooterPrimary
        HeaderFirst
        FooterFirst
    End Enum

    Public Enum BreakType
        ParagraphBreak
        PageBreak
        LineBreak
    End Enum

    Public Enum StyleIdentifier
        Normal = 0
        Heading1 = 1
        Heading2 = 2
    End Enum

    Public Enum LineStyle
        None
        [Single]
    End Enum

    Public Enum NodeType
        Any
        Document
        Section
        Body
        Paragraph
        Table
        Row
        Cell
        Run
        FieldStart
        Shape
        Other
    End Enum

    ''' <summary>A document: one .docx package held in memory.</summary>
    Public Class Document
        Inherits CompositeNode

        Private ReadOnly stream As New MemoryStream()
        Friend ReadOnly Package As WordprocessingDocument
        Friend ReadOnly PendingCharts As New List(Of Drawing.Shape)

        ''' <summary>
        ''' Only a .docx package, or a PDF or HTML file of the kind this replacement saves, can be
        ''' opened. Aspose.Words detects and loads many other formats, such as DOC and RTF, which
        ''' fail here when the package is opened. A PDF or HTML file comes back as plain paragraphs
        ''' of text, without its tables, styles or images.
        ''' </summary>
        Public Sub New(source As Stream)
            MyBase.New(Nothing, Nothing)
            source.CopyTo(stream)
            Dim head = Encoding.ASCII.GetString(stream.ToArray(), 0, CInt(Math.Min(16, stream.Length)))
            If head.StartsWith("%PDF") OrElse head.StartsWith("<!DOCTYPE html", StringComparison.OrdinalIgnoreCase) Then
                ' A PDF or an HTML file, as this library saves them, is read as the text of its paragraphs.
                Dim paragraphs = TextLines(stream.ToArray(), head.StartsWith("%PDF")).Select(Function(t) New W.Paragraph(New W.Run(New W.Text(t) With {.Space = SpaceProcessingModeValues.Preserve})))
                stream.SetLength(0)
                Using created = WordprocessingDocument.Create(stream, WordprocessingDocumentType.Document)
                    created.AddMainDocumentPart().Document = New W.Document(New W.Body(paragraphs.Cast(Of OpenXmlElement)()))
                End Using
            End If
            stream.Position = 0
            Package = WordprocessingDocument.Open(stream, True)
            Element = Package.MainDocumentPart.Document.Body
            Fields.Normalize(Package.MainDocumentPart.Document)
        End Sub

        ''' <summary>The lines of a PDF's text ("(...) Tj"), or the paragraphs and headings of an HTML file.</summary>
        Private Shared Function TextLines(data As Byte(), pdf As Boolean) As IEnumerable(Of String)
            If pdf Then
                Dim shown = Regex.Matches(Encoding.GetEncoding(1252).GetString(data), "\(((?:\\.|[^\\)])*)\) Tj")
                Return shown.Cast(Of Match)().Select(Function(m) Regex.Replace(m.Groups(1).Value, "\\(.)", "$1")).ToList()
            End If
            Dim blocks = Regex.Matches(Encoding.UTF8.GetString(data), "<(p|h1|h2)>(.*?)</\1>", RegexOptions.Singleline)
            Return blocks.Cast(Of Match)().Select(Function(m) System.Net.WebUtility.HtmlDecode(Regex.Replace(m.Groups(2).Value, "<[^>]+>", ""))).ToList()
        End Function

        Friend ReadOnly Property Main As MainDocumentPart
            Get
                Return Package.MainDocumentPart
            End Get
        End Property

        Friend ReadOnly Property BodyElement As W.Body
            Get
                Return Main.Document.Body
            End Get
        End Property

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Document
            End Get
        End Property

        ''' <summary>The sections: the body's blocks up to each section break, the last one ending at the body's end.</summary>
        Public ReadOnly Property Sections As List(Of Section)
            Get
                ' Each read builds new Section objects from the body, so two reads never give the
                ' same objects. In Aspose.Words, Sections is a live collection of the document's
                ' own section nodes.
                Dim result As New List(Of Section)
                Dim blocks As New List(Of OpenXmlElement)
                For Each el In BodyElement.ChildElements.ToList()
                    If TypeOf el Is W.SectionProperties Then Continue For
                    blocks.Add(el)
                    Dim p = TryCast(el, W.Paragraph)
                    Dim sp = If(p Is Nothing OrElse p.ParagraphProperties Is Nothing, Nothing, p.ParagraphProperties.GetFirstChild(Of W.SectionProperties)())
                    If sp IsNot Nothing Then
                        result.Add(New Section(Me, sp, blocks))
                        blocks = New List(Of OpenXmlElement)
                    End If
                Next
                result.Add(New Section(Me, FinalSectionProperties(), blocks))
                Return result
            End Get
        End Property

        Public ReadOnly Property FirstSection As Section
            Get
                Return Sections(0)
            End Get
        End Property

        Friend Function FinalSectionProperties() As W.SectionProperties
            Dim sp = BodyElement.GetFirstChild(Of W.SectionProperties)()
            If sp Is Nothing OrElse sp IsNot BodyElement.LastChild Then
                If sp IsNot Nothing Then sp.Remove() Else sp = New W.SectionProperties()
                BodyElement.AppendChild(sp)
            End If
            Return sp
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator(Of Node)
            Return Sections.Cast(Of Node)().GetEnumerator()
        End Function

        Public ReadOnly Property Range As New Range(Me)

        Private mMailMerge As MailMerging.MailMerge
        Public ReadOnly Property MailMerge As MailMerging.MailMerge
            Get
                If mMailMerge Is Nothing Then mMailMerge = New MailMerging.MailMerge(Me)
                Return mMailMerge
            End Get
        End Property

        Public ReadOnly Property Watermark As New Watermark(Me)

        Private mBuiltIn As Properties.BuiltInDocumentProperties
        Public ReadOnly Property BuiltInDocumentProperties As Properties.BuiltInDocumentProperties
            Get
                If mBuiltIn Is Nothing Then mBuiltIn = New Properties.BuiltInDocumentProperties(Me)
                Return mBuiltIn
            End Get
        End Property

        Private mCustom As Properties.CustomDocumentProperties
        Public ReadOnly Property CustomDocumentProperties As Properties.CustomDocumentProperties
            Get
                If mCustom Is Nothing Then mCustom = New Properties.CustomDocumentProperties(Me)
                Return mCustom
            End Get
        End Property

        Public ReadOnly Property HasMacros As Boolean
            Get
                Return Main.VbaProjectPart IsNot Nothing
            End Get
        End Property

        Public Sub RemoveMacros()
            If Main.VbaProjectPart IsNot Nothing Then Main.DeletePart(Main.VbaProjectPart)
        End Sub

        ''' <summary>A copy of the whole document (the argument is the library's "with children", always so here).</summary>
        Public Overloads Function Clone(isCloneChildren As Boolean) As Node
            Using ms As New MemoryStream()
                Save(ms, SaveFormat.Docx)
                ms.Position = 0
                Return New Document(ms)
            End Using
        End Function

        ''' <summary>Appends the source's sections after this document's last section.</summary>
        Public Sub AppendDocument(src As Document, mode As ImportFormatMode)
            src.RenderCharts()
            Dim importer As New NodeImporter(src, Me, mode)
            ' This document's last section is closed by a break that keeps its properties.
            Dim final = FinalSectionProperties()
            Dim closing As New W.Paragraph(New W.ParagraphProperties(final.CloneNode(True)))
            final.InsertBeforeSelf(closing)
            For Each el In src.BodyElement.ChildElements.ToList()
                If TypeOf el Is W.SectionProperties Then Continue For
                final.InsertBeforeSelf(importer.ImportElement(el))
            Next
            Dim srcFinal = importer.ImportSectionProperties(src.FinalSectionProperties())
            final.InsertAfterSelf(srcFinal)
            final.Remove()
        End Sub

        ''' <summary>Word count, character count and paragraph count of the extended properties.</summary>
        Public Sub UpdateWordCount()
            Dim text = String.Join(" ", BodyElement.Descendants(Of W.Paragraph)().Select(Function(p) p.InnerText))
            Dim app = If(Package.ExtendedFilePropertiesPart, Package.AddExtendedFilePropertiesPart())
            If app.Properties Is Nothing Then app.Properties = New DocumentFormat.OpenXml.ExtendedProperties.Properties()
            Dim words = text.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).Length
            SetExtended(app, New DocumentFormat.OpenXml.ExtendedProperties.Words(words.ToString()))
            SetExtended(app, New DocumentFormat.OpenXml.ExtendedProperties.Characters(text.Replace(" ", "").Length.ToString()))
            SetExtended(app, New DocumentFormat.OpenXml.ExtendedProperties.Paragraphs(BodyElement.Descendants(Of W.Paragraph)().Count().ToString()))
        End Sub

        Private Shared Sub SetExtended(app As ExtendedFilePropertiesPart, value As OpenXmlElement)
            Dim old = app.Properties.ChildElements.FirstOrDefault(Function(e) e.LocalName = value.LocalName)
            If old IsNot Nothing Then old.Remove()
            app.Properties.AppendChild(value)
        End Sub

        ''' <summary>No page renderer here: the package keeps the thumbnail it has.</summary>
        Public Sub UpdateThumbnail()
        End Sub

        Friend Sub RenderCharts()
            For Each c In PendingCharts
                c.Render()
            Next
            PendingCharts.Clear()
        End Sub

        Public Sub Save(output As Stream, format As SaveFormat)
            If format = SaveFormat.Html Then
                Save(output, New Saving.HtmlSaveOptions(SaveFormat.Html))
            Else
                Save(output, New Saving.SaveOptions With {.SaveFormat = format})
            End If
        End Sub

        Public Sub Save(output As Stream, options As Saving.SaveOptions)
            RenderCharts()
            Main.Document.Save()
            Select Case options.SaveFormat
                Case SaveFormat.Docx
                    Using copy = Package.Clone(output, True)
                        If copy.DocumentType <> DocumentFormat.OpenXml.WordprocessingDocumentType.Document Then copy.ChangeDocumentType(DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                    End Using
                Case SaveFormat.Html
                    Saving.HtmlWriter.Write(Me, output, CType(options, Saving.HtmlSaveOptions))
                Case SaveFormat.Pdf
                    Saving.PdfWriter.Write(Me, output)
            End Select
        End Sub
    End Class

    ''' <summary>The page settings of a section: its start, and its page size in points.</summary>
    Public Class PageSetup
        Private ReadOnly props As W.SectionProperties

        Friend Sub New(props As W.SectionProperties)
            Me.props = props
        End Sub

        ''' <summary>
        ''' Only Continuous and NewPage are told apart here. A section that starts on an even page,
        ''' an odd page or a new column reads as NewPage, and setting EvenPage, OddPage or NewColumn
        ''' writes a next-page break. Aspose.Words keeps each of these kinds.
        ''' </summary>
        Public Property SectionStart As SectionStart
            Get
                Dim t = props.GetFirstChild(Of W.SectionType)()
                If t Is Nothing OrElse t.Val Is Nothing Then Return SectionStart.NewPage
                Return If(t.Val.Value = W.SectionMarkValues.Continuous, SectionStart.Continuous, SectionStart.NewPage)
            End Get
            Set(value As SectionStart)
                Dim t = props.GetFirstChild(Of W.SectionType)()
                If t Is Nothing Then
                    t = New W.SectionType()
                    props.InsertAt(t, 0)
                End If
                t.Val = If(value = SectionStart.Continuous, W.SectionMarkValues.Continuous, W.SectionMarkValues.NextPage)
            End Set
        End Property

        Private ReadOnly Property Size As W.PageSize
            Get
                Dim s = props.GetFirstChild(Of W.PageSize)()
                If s Is Nothing Then
                    s = New W.PageSize With {.Width = 11906UI, .Height = 16838UI}
                    props.AppendChild(s)
                End If
                Return s
            End Get
        End Property

        Public Property PageWidth As Double
            Get
                Return If(Size.Width Is Nothing, 595.3, Size.Width.Value / 20.0)
            End Get
            Set(value As Double)
                Size.Width = CUInt(value * 20)
            End Set
        End Property

        Public Property PageHeight As Double
            Get
                Return If(Size.Height Is Nothing, 841.9, Size.Height.Value / 20.0)
            End Get
            Set(value As Double)
                Size.Height = CUInt(value * 20)
            End Set
        End Property
    End Class

    ''' <summary>A section: its properties and the blocks of its body.</summary>
    Public Class Section
        Inherits CompositeNode

        Friend ReadOnly Properties As W.SectionProperties

        Friend Sub New(doc As Document, props As W.SectionProperties, blocks As List(Of OpenXmlElement))
            MyBase.New(doc, doc.BodyElement)
            Properties = props
            Body = New Body(doc, blocks)
            PageSetup = New PageSetup(props)
        End Sub

        Public ReadOnly Property Body As Body
        Public ReadOnly Property PageSetup As PageSetup

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Section
            End Get
        End Property
    End Class

    ''' <summary>The blocks (paragraphs, tables) of one section.</summary>
    Public Class Body
        Inherits CompositeNode

        Private ReadOnly blocks As List(Of OpenXmlElement)

        Friend Sub New(doc As Document, blocks As List(Of OpenXmlElement))
            MyBase.New(doc, doc.BodyElement)
            Me.blocks = blocks
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Body
            End Get
        End Property

        Public Overrides Function GetEnumerator() As IEnumerator(Of Node)
            Return blocks.Select(Function(b) Node.Wrap(Document, b)).GetEnumerator()
        End Function
    End Class

    ''' <summary>Copies nodes of one document into another, with the images, charts and links they refer to.</summary>
    Public Class NodeImporter
        Private ReadOnly src As Document
        Private ReadOnly dst As Document

        ''' <summary>
        ''' The mode is ignored, so both modes act alike. Only source styles whose id the
        ''' destination lacks are copied, so a source paragraph in a style that the destination also
        ''' defines takes the destination's look. With KeepSourceFormatting, Aspose.Words keeps the
        ''' source's look for such clashing styles.
        ''' </summary>
        Public Sub New(src As Document, dst As Document, mode As ImportFormatMode)
            Me.src = src
            Me.dst = dst
            CopyMissingStyles()
        End Sub

        Public Function ImportNode(node As Node, isImportChildren As Boolean) As Node
            Return Node.Wrap(dst, ImportElement(node.Element))
        End Function

        Friend Function ImportElement(el As OpenXmlElement) As OpenXmlElement
            Dim copy = el.CloneNode(True)
            CopyReferences(copy, src.Main, dst.Main)
            Return copy
        End Function

        ''' <summary>Section properties with their own headers and footers.</summary>
        Friend Function ImportSectionProperties(props As W.SectionProperties) As W.SectionProperties
            Dim copy = CType(props.CloneNode(True), W.SectionProperties)
            For Each ref In copy.Elements(Of W.HeaderFooterReferenceType)().ToList()
                Dim part = src.Main.GetPartById(ref.Id.Value)
                ref.Id = dst.Main.GetIdOfPart(dst.Main.AddPart(part))
            Next
            Return copy
        End Function

        ''' <summary>Every relationship id in the copied xml points at a copy of its part (or link) in the destination.</summary>
        Private Shared Sub CopyReferences(el As OpenXmlElement, fromPart As OpenXmlPart, toPart As OpenXmlPart)
            For Each e In el.Descendants().Concat({el}).ToList()
                For Each a In e.GetAttributes().Where(Function(x) x.NamespaceUri = "http://schemas.openxmlformats.org/officeDocument/2006/relationships").ToList()
                    Dim newId As String = Nothing
                    Dim part As OpenXmlPart = Nothing
                    If fromPart.TryGetPartById(a.Value, part) Then
                        newId = toPart.GetIdOfPart(toPart.AddPart(part))
                    Else
                        Dim link = fromPart.HyperlinkRelationships.FirstOrDefault(Function(h) h.Id = a.Value)
                        If link IsNot Nothing Then newId = toPart.AddHyperlinkRelationship(link.Uri, link.IsExternal).Id
                    End If
                    If newId IsNot Nothing Then e.SetAttribute(New OpenXmlAttribute(a.Prefix, a.LocalName, a.NamespaceUri, newId))
                Next
            Next
        End Sub

        ''' <summary>Keeps the source's look: its styles that the destination lacks are copied.</summary>
        Private Sub CopyMissingStyles()
            Dim fromStyles = If(src.Main.StyleDefinitionsPart Is Nothing, Nothing, src.Main.StyleDefinitionsPart.Styles)
            If fromStyles Is Nothing Then Return
            Dim toStyles = Styles.Ensure(dst)
            Dim have = New HashSet(Of String)(toStyles.Elements(Of W.Style)().Select(Function(s) s.StyleId.Value))
            For Each s In fromStyles.Elements(Of W.Style)()
                If s.StyleId IsNot Nothing AndAlso Not have.Contains(s.StyleId.Value) Then toStyles.AppendChild(s.CloneNode(True))
            Next
        End Sub
    End Class

    ''' <summary>The styles that the builder sets, made when a document lacks them.</summary>
    Friend Module Styles
        Function Ensure(doc As Document) As W.Styles
            Dim part = If(doc.Main.StyleDefinitionsPart, doc.Main.AddNewPart(Of StyleDefinitionsPart)())
            If part.Styles Is Nothing Then part.Styles = New W.Styles()
            Return part.Styles
        End Function

        Sub EnsureHeading(doc As Document, level As Integer)
            Dim styles = Ensure(doc)
            Dim id = "Heading" & level
            If styles.Elements(Of W.Style)().Any(Function(s) s.StyleId IsNot Nothing AndAlso s.StyleId.Value = id) Then Return
            styles.AppendChild(New W.Style(
                New W.StyleName With {.Val = "heading " & level},
                New W.BasedOn With {.Val = "Normal"},
                New W.NextParagraphStyle With {.Val = "Normal"},
                New W.StyleParagraphProperties(New W.KeepNext(), New W.SpacingBetweenLines With {.Before = If(level = 1, "360", "240"), .After = "120"}, New W.OutlineLevel With {.Val = level - 1}),
                New W.StyleRunProperties(New W.Bold(), New W.FontSize With {.Val = If(level = 1, "32", "26")})) With {.Type = W.StyleValues.Paragraph, .StyleId = id})
        End Sub
    End Module

End Namespace
