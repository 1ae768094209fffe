' Replacement document library (see Document.vb): pictures, and charts. A chart is drawn plainly:
' its title and a table of its categories and series values (with the legend's series names),
' written where the chart was inserted when the document is saved.
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports PIC = DocumentFormat.OpenXml.Drawing.Pictures

Namespace Aspose.Words.Drawing

    Public Class Shape
        Private ReadOnly doc As Document
        Private ReadOnly placeholder As W.Run

        ''' <summary>
        ''' The width and height are ignored in this stub, while in Aspose.Words they give the size
        ''' of the inserted chart shape.
        ''' </summary>
        Friend Sub New(doc As Document, placeholder As W.Run, chart As Charts.Chart, width As Double, height As Double)
            Me.doc = doc
            Me.placeholder = placeholder
            Me.Chart = chart
        End Sub

        Public ReadOnly Property Chart As Charts.Chart

        ''' <summary>
        ''' Saving puts a bold title paragraph and a bordered table of categories against series
        ''' values in place of the chart, where Aspose.Words keeps a real chart shape in the saved
        ''' document.
        ''' </summary>
        Friend Sub Render()
            If placeholder.Parent Is Nothing Then Return
            Dim p = placeholder.Ancestors(Of W.Paragraph)().First()
            If Chart.Title.Show AndAlso Not String.IsNullOrEmpty(Chart.Title.Text) Then
                p.InsertBeforeSelf(New W.Paragraph(New W.Run(New W.RunProperties(New W.Bold()), New W.Text(Chart.Title.Text))))
            End If
            Dim categories = Chart.Series.Items.SelectMany(Function(s) s.Categories).Distinct().ToList()
            Dim table As New W.Table(New W.TableProperties(New W.TableBorders(New W.InsideHorizontalBorder With {.Val = W.BorderValues.Single, .Size = 4UI}, New W.InsideVerticalBorder With {.Val = W.BorderValues.Single, .Size = 4UI}, New W.TopBorder With {.Val = W.BorderValues.Single, .Size = 4UI}, New W.BottomBorder With {.Val = W.BorderValues.Single, .Size = 4UI}, New W.LeftBorder With {.Val = W.BorderValues.Single, .Size = 4UI}, New W.RightBorder With {.Val = W.BorderValues.Single, .Size = 4UI})))
            Dim cellOf = Function(text As String) New W.TableCell(New W.Paragraph(New W.Run(New W.Text(If(text, "")))))
            Dim header As New W.TableRow(cellOf(If(Chart.AxisX.Title.Show, Chart.AxisX.Title.Text, "")))
            For Each s In Chart.Series.Items
                header.AppendChild(cellOf(If(Chart.Legend.Position = Charts.LegendPosition.None, "", s.Name)))
            Next
            table.AppendChild(header)
            For i = 0 To categories.Count - 1
                Dim row As New W.TableRow(cellOf(categories(i)))
                For Each s In Chart.Series.Items
                    Dim v = If(i < s.Values.Length, s.Values(i), 0.0)
                    row.AppendChild(cellOf(s.DataLabels.Format(v)))
                Next
                table.AppendChild(row)
            Next
            p.InsertBeforeSelf(table)
            placeholder.Remove()
        End Sub
    End Class

    ''' <summary>An inline picture made from image bytes, at its own size.</summary>
    Friend Module Pictures
        Function Inline(doc As Document, bytes As Byte()) As W.Run
            Dim widthPx = 100, heightPx = 100
            Dim dpiX = 96.0F, dpiY = 96.0F
            Dim contentType = "image/png"
            Using ms As New IO.MemoryStream(bytes), img = System.Drawing.Image.FromStream(ms)
                widthPx = img.Width : heightPx = img.Height
                dpiX = If(img.HorizontalResolution > 0, img.HorizontalResolution, 96.0F)
                dpiY = If(img.VerticalResolution > 0, img.VerticalResolution, 96.0F)
                If img.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Jpeg) Then contentType = "image/jpeg"
                If img.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Gif) Then contentType = "image/gif"
            End Using
            Dim part = doc.Main.AddImagePart(contentType)
            Using ms As New IO.MemoryStream(bytes)
                part.FeedData(ms)
            End Using
            Dim id = doc.Main.GetIdOfPart(part)
            Dim cx = CLng(widthPx / dpiX * 914400), cy = CLng(heightPx / dpiY * 914400)
            Dim number = CUInt(doc.Main.Parts.Count() + 1)
            Return New W.Run(New W.Drawing(New DW.Inline(
                New DW.Extent With {.Cx = cx, .Cy = cy},
                New DW.DocProperties With {.Id = number, .Name = "Picture " & number},
                New A.Graphic(New A.GraphicData(New PIC.Picture(
                    New PIC.NonVisualPictureProperties(New PIC.NonVisualDrawingProperties With {.Id = 0UI, .Name = "image"}, New PIC.NonVisualPictureDrawingProperties()),
                    New PIC.BlipFill(New A.Blip With {.Embed = id}, New A.Stretch(New A.FillRectangle())),
                    New PIC.ShapeProperties(New A.Transform2D(New A.Offset With {.X = 0, .Y = 0}, New A.Extents With {.Cx = cx, .Cy = cy}), New A.PresetGeometry With {.Preset = A.ShapeTypeValues.Rectangle}))) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"})) With {.DistanceFromTop = 0UI, .DistanceFromBottom = 0UI, .DistanceFromLeft = 0UI, .DistanceFromRight = 0UI}))
        End Function
    End Module

End Namespace

Namespace Aspose.Words.Drawing.Charts

    Public Enum ChartType
        Column
        ColumnStacked
        Bar
        BarStacked
        Line
        Area
        Pie
        Doughnut
    End Enum

    Public Enum LegendPosition
        None
        Top
        Left
        Right
        Bottom
    End Enum

    Public Class ChartFill
        Public Property ForeColor As System.Drawing.Color
    End Class

    Public Class ChartFormat
        Public ReadOnly Property Fill As New ChartFill
    End Class

    Public Class ChartDataPoint
        Public ReadOnly Property Format As New ChartFormat
    End Class

    Public Class ChartDataPointCollection
        Private ReadOnly points As New Dictionary(Of Integer, ChartDataPoint)

        Default Public ReadOnly Property Item(index As Integer) As ChartDataPoint
            Get
                If Not points.ContainsKey(index) Then points(index) = New ChartDataPoint()
                Return points(index)
            End Get
        End Property
    End Class

    Public Class ChartNumberFormat
        Public Property FormatCode As String
    End Class

    Public Class ChartDataLabelCollection
        Public Property ShowValue As Boolean
        Public ReadOnly Property NumberFormat As New ChartNumberFormat

        ''' <summary>A value as its label shows it (in the label's number format when one is set).</summary>
        Friend Function Format(value As Double) As String
            If String.IsNullOrEmpty(NumberFormat.FormatCode) Then Return value.ToString()
            ' The format code goes to .NET's Double.ToString with backslashes dropped, not read as
            ' the Excel-style number format that Aspose.Words charts use, so codes with several
            ' sections or colors can come out differently.
            Return value.ToString(NumberFormat.FormatCode.Replace("\", ""))
        End Function
    End Class

    Public Class ChartSeries
        Friend Name As String
        Friend Categories As String()
        Friend Values As Double()

        Public ReadOnly Property Format As New ChartFormat
        Public ReadOnly Property DataPoints As New ChartDataPointCollection
        Public ReadOnly Property DataLabels As New ChartDataLabelCollection
    End Class

    Public Class ChartSeriesCollection
        Friend ReadOnly Items As New List(Of ChartSeries)

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Function Add(seriesName As String, categories As String(), values As Double()) As ChartSeries
            Dim s As New ChartSeries With {.Name = seriesName, .Categories = categories, .Values = values}
            Items.Add(s)
            Return s
        End Function
    End Class

    Public Class ChartTitle
        Public Property Show As Boolean = True
        Public Property Text As String
    End Class

    Public Class ChartLegend
        Public Property Position As LegendPosition = LegendPosition.Right
    End Class

    Public Class ChartAxisTitle
        Public Property Show As Boolean
        Public Property Text As String
    End Class

    Public Class ChartAxis
        Public ReadOnly Property Title As New ChartAxisTitle
    End Class

    Public Class Chart
        Friend Sub New(type As ChartType)
            Me.Type = type
        End Sub

        ''' <summary>
        ''' The type is stored but never read, so every chart type comes out as the same table.
        ''' </summary>
        Friend ReadOnly Type As ChartType
        Public ReadOnly Property Series As New ChartSeriesCollection
        Public ReadOnly Property Title As New ChartTitle
        Public ReadOnly Property Legend As New ChartLegend
        Public ReadOnly Property AxisX As New ChartAxis
        Public ReadOnly Property AxisY As New ChartAxis
    End Class

End Namespace
