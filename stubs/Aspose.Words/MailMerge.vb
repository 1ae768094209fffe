' Replacement document library (see Document.vb): mail merge with regions. A region runs from the
' merge field "TableStart:Name" to "TableEnd:Name" and is repeated for every row of the data table
' of that name: as a row of a table when both tags stand in one table row, inside a paragraph when
' both stand in one paragraph, else as the blocks from the one to the other. Regions nested in a
' region take the child rows of the data set's relation from the outer table.
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace Aspose.Words.MailMerging

    <Flags>
    Public Enum MailMergeCleanupOptions
        ''' <summary>
        ''' Only three cleanup flags exist in this stub; Aspose.Words has more, such as removing
        ''' containing fields or empty table rows.
        ''' </summary>
        None = 0
        RemoveEmptyParagraphs = 1
        RemoveUnusedRegions = 2
        RemoveUnusedFields = 4
    End Enum

    Public Interface IFieldMergingCallback
        Sub FieldMerging(args As FieldMergingArgs)
        Sub ImageFieldMerging(args As ImageFieldMergingArgs)
    End Interface

    Public Class FieldMergingArgs
        Public Property Document As Document
        Public Property DocumentFieldName As String
        Public Property FieldName As String
        Public Property FieldValue As Object
        Public Property TableName As String
        Public Property RecordIndex As Integer
        ''' <summary>Text to put in place of the field; left Nothing, the value is put there.</summary>
        Public Property Text As String
    End Class

    ''' <summary>
    ''' Only an image stream can be handed back here; Aspose.Words also lets a handler give an image
    ''' by file name or set the picture's size.
    ''' </summary>
    Public Class ImageFieldMergingArgs
        Inherits FieldMergingArgs
        ''' <summary>Image bytes to put in place of the field instead of the value.</summary>
        Public Property ImageStream As IO.Stream
    End Class

    Public Class MailMerge
        Private ReadOnly doc As Document
        Private ReadOnly emptied As New HashSet(Of W.Paragraph)

        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub

        ''' <summary>
        ''' UseNonMergeFields is stored but never read in this stub, so setting it changes nothing,
        ''' unlike Aspose.Words, where it lets other kinds of fields and tags take part in the
        ''' merge.
        ''' </summary>
        Public Property UseNonMergeFields As Boolean
        Public Property FieldMergingCallback As IFieldMergingCallback
        Public Property CleanupOptions As MailMergeCleanupOptions

        Public Function GetFieldNames() As String()
            ' Only simple fields are looked at here, so merge fields written as complex field
            ' codes are missed, which Aspose.Words does find.
            Return doc.BodyElement.Descendants(Of W.SimpleField)().Where(AddressOf Fields.Field.IsMergeField).Select(Function(f) Fields.FieldMergeField.NameOf(f)).ToArray()
        End Function

        ''' <summary>Merges every region at the top of the document with the data table of its name.</summary>
        Public Sub ExecuteWithRegions(data As DataSet)
            ' Only a DataSet can be merged with regions in this stub; Aspose.Words also takes
            ' other data sources and offers a plain Execute for merging without regions.
            emptied.Clear()
            Dim root = doc.BodyElement
            For Each region In FindRegions(root.ChildElements.ToList())
                Dim table = If(data.Tables.Contains(region.Name), data.Tables(region.Name), Nothing)
                MergeRegion(region, table, If(table Is Nothing, Nothing, table.Rows.Cast(Of DataRow)().ToList()), Nothing)
            Next
            If (CleanupOptions And MailMergeCleanupOptions.RemoveEmptyParagraphs) <> 0 Then
                For Each p In emptied
                    If p.Parent IsNot Nothing AndAlso IsEmpty(p) AndAlso Not IsLastInCell(p) AndAlso Not IsLastInBody(p) Then p.Remove()
                Next
            End If
        End Sub

        Private Class Region
            Public Name As String
            Public StartField As W.SimpleField
            Public EndField As W.SimpleField
            ''' <summary>The elements repeated per row: inline elements of one paragraph, table rows, or blocks.</summary>
            Public Items As List(Of OpenXmlElement)
        End Class

        Private Shared Function TagOf(f As W.SimpleField, prefix As String) As String
            If Not Fields.Field.IsMergeField(f) Then Return Nothing
            Dim name = Fields.FieldMergeField.NameOf(f)
            If name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return name.Substring(prefix.Length)
            Return Nothing
        End Function

        ''' <summary>The regions among the given elements that no other region encloses, in document order.</summary>
        Private Function FindRegions(scope As List(Of OpenXmlElement)) As List(Of Region)
            Dim fields = scope.SelectMany(Function(e) If(TypeOf e Is W.SimpleField, {CType(e, W.SimpleField)}, e.Descendants(Of W.SimpleField)())).ToList()
            Dim result As New List(Of Region)
            Dim i = 0
            Do While i < fields.Count
                Dim name = TagOf(fields(i), "TableStart:")
                If name Is Nothing Then i += 1 : Continue Do
                Dim depth = 0
                Dim endIndex = -1
                For j = i + 1 To fields.Count - 1
                    If String.Equals(TagOf(fields(j), "TableStart:"), name, StringComparison.OrdinalIgnoreCase) Then depth += 1
                    If String.Equals(TagOf(fields(j), "TableEnd:"), name, StringComparison.OrdinalIgnoreCase) Then
                        If depth = 0 Then endIndex = j : Exit For
                        depth -= 1
                    End If
                Next
                If endIndex < 0 Then i += 1 : Continue Do
                result.Add(MakeRegion(name, fields(i), fields(endIndex)))
                i = endIndex + 1
            Loop
            Return result
        End Function

        Private Function MakeRegion(name As String, startField As W.SimpleField, endField As W.SimpleField) As Region
            ' The smallest element that holds both tags decides what is repeated.
            Dim startChain = startField.Ancestors().ToList()
            Dim common = endField.Ancestors().First(Function(a) startChain.Contains(a))
            Dim rowOf = If(TypeOf common Is W.TableRow, CType(common, OpenXmlElement), Nothing)
            If rowOf Is Nothing AndAlso (TypeOf common Is W.TableCell OrElse TypeOf common Is W.Paragraph) Then rowOf = common.Ancestors(Of W.TableRow)().FirstOrDefault()
            Dim container As OpenXmlElement
            If TypeOf common Is W.Paragraph Then
                container = common
            ElseIf rowOf IsNot Nothing AndAlso Not TypeOf common Is W.Paragraph Then
                container = rowOf.Parent
            Else
                container = common
            End If
            Dim first = ChildOn(container, startField)
            Dim last = ChildOn(container, endField)
            Dim items As New List(Of OpenXmlElement)
            Dim el = first
            Do
                items.Add(el)
                If el Is last Then Exit Do
                el = el.NextSibling()
            Loop
            Return New Region With {.Name = name, .StartField = startField, .EndField = endField, .Items = items}
        End Function

        Private Shared Function ChildOn(container As OpenXmlElement, el As OpenXmlElement) As OpenXmlElement
            Do While el.Parent IsNot container
                el = el.Parent
            Loop
            Return el
        End Function

        ''' <summary>Repeats a region per row (none: the region goes, or stays unmerged), merging each copy.</summary>
        Private Sub MergeRegion(region As Region, table As DataTable, rows As List(Of DataRow), parents As List(Of DataRow))
            If rows Is Nothing OrElse rows.Count = 0 Then
                If (CleanupOptions And MailMergeCleanupOptions.RemoveUnusedRegions) <> 0 Then RemoveItems(region.Items)
                Return
            End If
            Dim anchor = region.Items(0)
            For index = 0 To rows.Count - 1
                Dim copies = region.Items.Select(Function(e) e.CloneNode(True)).ToList()
                For Each c In copies
                    anchor.InsertBeforeSelf(c)
                Next
                ' The copy's own tags go first, so that the regions inside it stand at its top.
                Dim tags = copies.SelectMany(Function(e) If(TypeOf e Is W.SimpleField, {CType(e, W.SimpleField)}, e.Descendants(Of W.SimpleField)())).ToList()
                RemoveField(tags.First(Function(f) String.Equals(TagOf(f, "TableStart:"), region.Name, StringComparison.OrdinalIgnoreCase)))
                RemoveField(tags.Last(Function(f) String.Equals(TagOf(f, "TableEnd:"), region.Name, StringComparison.OrdinalIgnoreCase)))
                Dim chain As New List(Of DataRow)(If(parents, New List(Of DataRow)))
                chain.Insert(0, rows(index))
                MergeScope(copies, table, rows(index), index, chain)
            Next
            RemoveItems(region.Items)
        End Sub

        ''' <summary>Merges the regions nested in a copy with the row's child rows, then the copy's own fields.</summary>
        Private Sub MergeScope(scope As List(Of OpenXmlElement), table As DataTable, row As DataRow, index As Integer, chain As List(Of DataRow))
            Dim live = scope.Where(Function(e) e.Parent IsNot Nothing).ToList()
            Dim regions = FindRegions(live)
            Dim inRegions As New HashSet(Of W.SimpleField)
            For Each r In regions
                For Each item In r.Items
                    For Each f In If(TypeOf item Is W.SimpleField, {CType(item, W.SimpleField)}, item.Descendants(Of W.SimpleField)())
                        inRegions.Add(f)
                    Next
                Next
            Next
            Dim own = live.SelectMany(Function(e) If(TypeOf e Is W.SimpleField, {CType(e, W.SimpleField)}, e.Descendants(Of W.SimpleField)())).Where(Function(f) Not inRegions.Contains(f) AndAlso Fields.Field.IsMergeField(f)).ToList()
            For Each r In regions
                Dim childTable As DataTable = Nothing
                Dim childRows As List(Of DataRow) = Nothing
                Dim relation = table.ChildRelations.Cast(Of DataRelation)().FirstOrDefault(Function(x) String.Equals(x.ChildTable.TableName, r.Name, StringComparison.OrdinalIgnoreCase))
                If relation IsNot Nothing Then
                    childTable = relation.ChildTable
                    childRows = row.GetChildRows(relation).ToList()
                ElseIf table.DataSet IsNot Nothing AndAlso table.DataSet.Tables.Contains(r.Name) Then
                    childTable = table.DataSet.Tables(r.Name)
                    childRows = childTable.Rows.Cast(Of DataRow)().ToList()
                End If
                MergeRegion(r, childTable, childRows, chain)
            Next
            For Each f In own
                If f.Parent Is Nothing Then Continue For
                Dim name = Fields.FieldMergeField.NameOf(f)
                If TagOf(f, "TableStart:") IsNot Nothing OrElse TagOf(f, "TableEnd:") IsNot Nothing Then Continue For
                MergeField(f, name, table, chain, index)
            Next
        End Sub

        ''' <summary>The column of a field in the row or, failing that, in the rows around it.</summary>
        Private Shared Function Lookup(name As String, chain As List(Of DataRow), ByRef value As Object) As Boolean
            Dim plain = If(name.StartsWith("Image:", StringComparison.OrdinalIgnoreCase), name.Substring(6), name)
            For Each r In chain
                For Each candidate In {name, plain}
                    If r.Table.Columns.Contains(candidate) Then
                        value = r(candidate)
                        Return True
                    End If
                Next
            Next
            Return False
        End Function

        Private Sub MergeField(f As W.SimpleField, name As String, table As DataTable, chain As List(Of DataRow), index As Integer)
            Dim value As Object = Nothing
            If Not Lookup(name, chain, value) Then
                If (CleanupOptions And MailMergeCleanupOptions.RemoveUnusedFields) <> 0 Then RemoveField(f)
                Return
            End If
            Dim isImage = name.StartsWith("Image:", StringComparison.OrdinalIgnoreCase)
            Dim args As FieldMergingArgs = If(isImage, New ImageFieldMergingArgs(), New FieldMergingArgs())
            args.Document = doc
            args.DocumentFieldName = name
            args.FieldName = If(isImage, name.Substring(6), name)
            args.FieldValue = value
            args.TableName = table.TableName
            args.RecordIndex = index
            If FieldMergingCallback IsNot Nothing Then
                If isImage Then FieldMergingCallback.ImageFieldMerging(CType(args, ImageFieldMergingArgs)) Else FieldMergingCallback.FieldMerging(args)
            End If
            ' A handler that moved a builder to the field has removed it and written in its place.
            If f.Parent Is Nothing Then Return
            If isImage Then
                Dim img = CType(args, ImageFieldMergingArgs)
                Dim bytes As Byte() = Nothing
                If img.ImageStream IsNot Nothing Then
                    Using ms As New IO.MemoryStream()
                        img.ImageStream.CopyTo(ms)
                        bytes = ms.ToArray()
                    End Using
                ElseIf TypeOf value Is Byte() Then
                    bytes = CType(value, Byte())
                End If
                If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
                    f.InsertBeforeSelf(Drawing.Pictures.Inline(doc, bytes))
                    f.Remove()
                Else
                    RemoveField(f)
                End If
                Return
            End If
            Dim text = If(args.Text, TextOf(value))
            Dim firstRun = f.GetFirstChild(Of W.Run)()
            Dim props = If(firstRun Is Nothing, Nothing, firstRun.RunProperties)
            If text.Length > 0 Then
                For Each r In DocumentBuilder.TextRuns(text, props)
                    f.InsertBeforeSelf(r)
                Next
                f.Remove()
            Else
                RemoveField(f)
            End If
        End Sub

        Private Shared Function TextOf(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse TypeOf value Is Byte() Then Return ""
            If TypeOf value Is Date Then
                Dim d = CDate(value)
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToShortDateString(), d.ToString())
            End If
            Return Convert.ToString(value)
        End Function

        ''' <summary>Removes a field; its paragraph is noted, to go when the cleanup removes emptied paragraphs.</summary>
        Private Sub RemoveField(f As W.SimpleField)
            Dim p = f.Ancestors(Of W.Paragraph)().FirstOrDefault()
            If p IsNot Nothing Then emptied.Add(p)
            f.Remove()
        End Sub

        Private Sub RemoveItems(items As List(Of OpenXmlElement))
            For Each item In items
                Dim p = If(TypeOf item Is W.Paragraph, Nothing, item.Ancestors(Of W.Paragraph)().FirstOrDefault())
                If p IsNot Nothing Then emptied.Add(p)
                If item.Parent IsNot Nothing Then item.Remove()
            Next
        End Sub

        Private Shared Function IsEmpty(p As W.Paragraph) As Boolean
            Return p.InnerText.Trim().Length = 0 AndAlso Not p.Descendants().Any(Function(e) TypeOf e Is W.Drawing OrElse TypeOf e Is W.Picture OrElse TypeOf e Is W.SimpleField OrElse (TypeOf e Is W.Break AndAlso CType(e, W.Break).Type IsNot Nothing) OrElse TypeOf e Is W.SectionProperties)
        End Function

        Private Shared Function IsLastInCell(p As W.Paragraph) As Boolean
            Return TypeOf p.Parent Is W.TableCell AndAlso p.Parent.Elements(Of W.Paragraph)().Count() = 1
        End Function

        Private Shared Function IsLastInBody(p As W.Paragraph) As Boolean
            Return TypeOf p.Parent Is W.Body AndAlso p.Parent.Elements(Of W.Paragraph)().Count() = 1
        End Function
    End Class

End Namespace
