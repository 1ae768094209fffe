' Replacement document library (see Document.vb): the nodes, which stand for the package's
' elements (paragraphs, tables, rows, fields), and the merge fields of a document.
Imports System.Text.RegularExpressions
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Aspose.Words

    ''' <summary>One element of the document.</summary>
    Public Class Node
        Friend Element As OpenXmlElement
        Private ReadOnly doc As Document

        Friend Sub New(doc As Document, element As OpenXmlElement)
            Me.doc = doc
            Me.Element = element
        End Sub

        ''' <summary>The node that stands for an element: a paragraph, table, row or cell, else a plain node.</summary>
        Friend Shared Function Wrap(doc As Document, el As OpenXmlElement) As Node
            If el Is Nothing Then Return Nothing
            If TypeOf el Is W.Paragraph Then Return New Paragraph(doc, el)
            If TypeOf el Is W.Table Then Return New Tables.Table(doc, el)
            If TypeOf el Is W.TableRow Then Return New Tables.Row(doc, el)
            If TypeOf el Is W.SimpleField Then Return New Fields.FieldStart(doc, el)
            If el.HasChildren Then Return New CompositeNode(doc, el)
            Return New Node(doc, el)
        End Function

        Public Overridable ReadOnly Property Document As Document
            Get
                Return If(doc, TryCast(Me, Document))
            End Get
        End Property

        Public Overridable ReadOnly Property NodeType As NodeType
            Get
                If TypeOf Element Is W.TableCell Then Return NodeType.Cell
                If TypeOf Element Is W.Run Then Return NodeType.Run
                If TypeOf Element Is W.Body Then Return NodeType.Body
                ' Elements not matched above, and not wrapped by a subclass, report NodeType.Other
                ' in this stub, while Aspose.Words gives each kind of node its own type.
                Return NodeType.Other
            End Get
        End Property

        Public ReadOnly Property ParentNode As CompositeNode
            Get
                ' Each call builds a new wrapper, so two reads of ParentNode give different
                ' objects for the same element; in Aspose.Words a node is a single object and
                ' reference comparison works.
                Return CType(Wrap(Document, Element.Parent), CompositeNode)
            End Get
        End Property

        ''' <summary>The nearest enclosing node of the given node class.</summary>
        Public Function GetAncestor(ancestorType As Type) As CompositeNode
            Dim el = Element.Parent
            Do While el IsNot Nothing
                Dim n = Wrap(Document, el)
                If ancestorType.IsInstanceOfType(n) Then Return CType(n, CompositeNode)
                el = el.Parent
            Loop
            Return Nothing
        End Function

        Public Sub Remove()
            If Element.Parent IsNot Nothing Then Element.Remove()
        End Sub
    End Class

    ''' <summary>A node with child nodes.</summary>
    Public Class CompositeNode
        Inherits Node
        Implements IEnumerable(Of Node)

        Friend Sub New(doc As Document, element As OpenXmlElement)
            MyBase.New(doc, element)
        End Sub

        Public Function InsertAfter(newChild As Node, refChild As Node) As Node
            ' In this stub refChild must not be null and need not be a child of this node, since
            ' the new element simply goes right after refChild wherever it is; Aspose.Words
            ' inserts at the start of the children for a null refChild and throws when refChild is
            ' not a child.
            refChild.Element.InsertAfterSelf(newChild.Element)
            Return newChild
        End Function

        Public ReadOnly Property HasChildNodes As Boolean
            Get
                Return Element.ChildElements.Any(Function(c) Not TypeOf c Is W.ParagraphProperties)
            End Get
        End Property

        Public Overridable Function GetEnumerator() As IEnumerator(Of Node) Implements IEnumerable(Of Node).GetEnumerator
            ' Property elements such as paragraph properties are enumerated as nodes here too
            ' (HasChildNodes skips them), whereas Aspose.Words lists only child nodes.
            Return Element.ChildElements.ToList().Select(Function(c) Wrap(Document, c)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Paragraph
        Inherits CompositeNode

        Friend Sub New(doc As Document, element As OpenXmlElement)
            MyBase.New(doc, element)
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Paragraph
            End Get
        End Property

        ''' <summary>The paragraph that ends its section: the body's last, or one holding a section break.</summary>
        Public ReadOnly Property IsEndOfSection As Boolean
            Get
                Dim p = CType(Element, W.Paragraph)
                If p.ParagraphProperties IsNot Nothing AndAlso p.ParagraphProperties.GetFirstChild(Of W.SectionProperties)() IsNot Nothing Then Return True
                Dim nextBlock = p.NextSibling()
                Return TypeOf p.Parent Is W.Body AndAlso (nextBlock Is Nothing OrElse TypeOf nextBlock Is W.SectionProperties)
            End Get
        End Property
    End Class

    ''' <summary>The text of a whole document, with its fields.</summary>
    Public Class Range
        Private ReadOnly doc As Document

        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub

        Public ReadOnly Property Fields As Fields.FieldCollection
            Get
                Return New Fields.FieldCollection(doc)
            End Get
        End Property
    End Class

End Namespace

Namespace Aspose.Words.Tables

    Public Enum AutoFitBehavior
        AutoFitToContents
        AutoFitToWindow
        FixedColumnWidths
    End Enum

    Public Class Table
        Inherits CompositeNode

        Friend Sub New(doc As Document, element As OpenXmlElement)
            MyBase.New(doc, element)
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Table
            End Get
        End Property

        Public ReadOnly Property Rows As New RowCollection(Me)

        ''' <summary>To the window: the table takes the page's full width.</summary>
        Public Sub AutoFit(behavior As AutoFitBehavior)
            Dim t = CType(Element, W.Table)
            Dim props = t.GetFirstChild(Of W.TableProperties)()
            If props Is Nothing Then props = t.PrependChild(New W.TableProperties())
            ' FixedColumnWidths is treated like AutoFitToContents here (an auto width of zero) and
            ' the columns' widths are left alone; in Aspose.Words fixed column widths keep the
            ' columns at their current widths.
            props.TableWidth = If(behavior = AutoFitBehavior.AutoFitToWindow, New W.TableWidth With {.Type = W.TableWidthUnitValues.Pct, .Width = "5000"}, New W.TableWidth With {.Type = W.TableWidthUnitValues.Auto, .Width = "0"})
        End Sub
    End Class

    Public Class RowCollection
        Private ReadOnly table As Table

        Friend Sub New(table As Table)
            Me.table = table
        End Sub

        Public Sub Remove(row As Row)
            row.Remove()
        End Sub
    End Class

    Public Class Row
        Inherits CompositeNode

        Friend Sub New(doc As Document, element As OpenXmlElement)
            MyBase.New(doc, element)
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.Row
            End Get
        End Property

        Public ReadOnly Property ParentTable As Table
            Get
                Return CType(GetAncestor(GetType(Table)), Table)
            End Get
        End Property
    End Class

End Namespace

Namespace Aspose.Words.Fields

    Public Enum FieldType
        FieldNone
        FieldMergeField
        FieldOther
    End Enum

    ''' <summary>Where a field starts: the field's own element.</summary>
    Public Class FieldStart
        Inherits CompositeNode

        Friend Sub New(doc As Document, element As OpenXmlElement)
            MyBase.New(doc, element)
        End Sub

        Public Overrides ReadOnly Property NodeType As NodeType
            Get
                Return NodeType.FieldStart
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A field. Fields are held as simple fields (w:fldSimple): fields written as begin, code,
    ''' separator, result and end runs within one paragraph are turned into that form when a
    ''' document is opened.
    ''' </summary>
    Public Class Field
        Friend ReadOnly Doc As Document
        Friend ReadOnly Element As W.SimpleField

        Friend Sub New(doc As Document, element As W.SimpleField)
            Me.Doc = doc
            Me.Element = element
        End Sub

        Friend Shared Function Create(doc As Document, el As W.SimpleField) As Field
            If IsMergeField(el) Then Return New FieldMergeField(doc, el)
            Return New Field(doc, el)
        End Function

        Friend Shared Function IsMergeField(el As W.SimpleField) As Boolean
            Return el.Instruction IsNot Nothing AndAlso el.Instruction.Value.TrimStart().StartsWith("MERGEFIELD", StringComparison.OrdinalIgnoreCase)
        End Function

        Public ReadOnly Property Type As FieldType
            Get
                Return If(IsMergeField(Element), FieldType.FieldMergeField, FieldType.FieldOther)
            End Get
        End Property

        Public Function GetFieldCode() As String
            Return If(Element.Instruction Is Nothing, "", Element.Instruction.Value)
        End Function

        Public ReadOnly Property Start As FieldStart
            Get
                Return New FieldStart(Doc, Element)
            End Get
        End Property

        Public Function Remove() As Node
            Dim parent = Element.Parent
            If parent IsNot Nothing Then Element.Remove()
            ' This stub always returns Nothing; Aspose.Words returns the node that follows the
            ' removed field.
            Return Nothing
        End Function
    End Class

    Public Class FieldMergeField
        Inherits Field

        Friend Sub New(doc As Document, element As W.SimpleField)
            MyBase.New(doc, element)
        End Sub

        ''' <summary>The name after MERGEFIELD, without quotes or switches.</summary>
        Public ReadOnly Property FieldName As String
            Get
                Return [NameOf](Element)
            End Get
        End Property

        Friend Shared Shadows Function [NameOf](el As W.SimpleField) As String
            Dim m = Regex.Match(el.Instruction.Value, "^\s*MERGEFIELD\s+(""([^""]*)""|(\S+))", RegexOptions.IgnoreCase)
            If Not m.Success Then Return ""
            Return If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
        End Function
    End Class

    Public Class FieldCollection
        Implements IEnumerable(Of Field)

        Private ReadOnly items As List(Of Field)

        Friend Sub New(doc As Document)
            ' Only w:fldSimple elements are collected, so fields that Normalize leaves in run form
            ' (nested ones, or ones that span paragraphs) are missing from the count and the
            ' enumeration, though Aspose.Words lists them.
            items = doc.BodyElement.Descendants(Of W.SimpleField)().Select(Function(f) Field.Create(doc, f)).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Field) Implements IEnumerable(Of Field).GetEnumerator
            Return items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Friend Module FieldForms
        ''' <summary>Turns every field written in runs (begin, code, separator, result, end) inside one paragraph into a simple field.</summary>
        Sub Normalize(root As OpenXmlElement)
            For Each p In root.Descendants(Of W.Paragraph)().ToList()
                Dim runs = p.ChildElements.ToList()
                Dim i = 0
                Do While i < runs.Count
                    Dim begin = FieldChar(runs(i))
                    If begin Is Nothing OrElse begin.FieldCharType.Value <> W.FieldCharValues.Begin Then i += 1 : Continue Do
                    ' Find the code, the result and the end of this field; nested fields are left as they are.
                    Dim code As New Text.StringBuilder
                    Dim result As New List(Of OpenXmlElement)
                    Dim inResult = False
                    Dim [end] = -1
                    Dim nested = False
                    For j = i + 1 To runs.Count - 1
                        Dim fc = FieldChar(runs(j))
                        If fc IsNot Nothing Then
                            If fc.FieldCharType.Value = W.FieldCharValues.Begin Then nested = True : Exit For
                            If fc.FieldCharType.Value = W.FieldCharValues.Separate Then inResult = True : Continue For
                            If fc.FieldCharType.Value = W.FieldCharValues.End Then [end] = j : Exit For
                        End If
                        If inResult Then
                            result.Add(runs(j))
                        Else
                            For Each t In runs(j).Descendants(Of W.FieldCode)()
                                code.Append(t.Text)
                            Next
                        End If
                    Next
                    If nested OrElse [end] < 0 Then i += 1 : Continue Do
                    Dim field As New W.SimpleField With {.Instruction = code.ToString()}
                    For Each r In result
                        field.AppendChild(r.CloneNode(True))
                    Next
                    runs(i).InsertBeforeSelf(field)
                    For j = i To [end]
                        runs(j).Remove()
                    Next
                    i = [end] + 1
                Loop
            Next
        End Sub

        Private Function FieldChar(el As OpenXmlElement) As W.FieldChar
            If Not TypeOf el Is W.Run Then Return Nothing
            Return el.GetFirstChild(Of W.FieldChar)()
        End Function
    End Module

End Namespace
