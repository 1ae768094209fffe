' Replaces merge fields named "Chart:<name>" in an Aspose.Words document with native Word charts
' built from DataSet tables. ApplyCharts finds those fields and matches each one to a Chart
' definition. DrawChart then takes the rows of the definition's list, inserts a chart at the field
' and adds one series per defined column. It finishes with the title, legend and axes.
' NumericValue and TryParseAmount turn cell values into numbers. Drawing and parsing failures
' become localized messages in the caller's Errors list instead of being thrown out of
' ApplyCharts.
Imports Exact.Common
Imports Exact.Core
Imports RalnoNo.General

Public Class ChartBuilder
    ''' <summary>
    ''' Used here only to look up localized texts for error messages.
    ''' </summary>
    Private env As Environment

    Public Sub New(ByRef env As Environment)
        AsposeLoader.EnsureLoaded()
        Me.env = env
    End Sub

    Public Sub ApplyCharts(ByRef WorkingDocument As Aspose.Words.Document, ByRef MergeData As DataSet, Charts As List(Of Chart), Errors As List(Of String))
        If WorkingDocument Is Nothing Then Exit Sub

        ' The matching fields are copied into a list first, so removing fields inside the loop
        ' below does not disturb the enumeration.
        Dim chartFields = WorkingDocument.Range.Fields.OfType(Of Aspose.Words.Fields.FieldMergeField)().Where(Function(f) f.FieldName IsNot Nothing AndAlso f.FieldName.StartsWith("Chart:", StringComparison.OrdinalIgnoreCase)).ToList()
        If chartFields.Count = 0 Then Exit Sub

        Dim builder As Aspose.Words.DocumentBuilder = New Aspose.Words.DocumentBuilder(WorkingDocument)
        For Each cf As Aspose.Words.Fields.FieldMergeField In chartFields
            ' The prefix test ignores case, so "CHART:Sales" yields the chart name "Sales".
            Dim chartName = cf.FieldName.Substring("Chart:".Length)
            Dim chartDef As Chart = Nothing
            If Charts IsNot Nothing Then
                ' Names are compared without case, and when two definitions share a name the first
                ' one in the list is used.
                chartDef = Charts.FirstOrDefault(Function(c As Chart) String.Compare(c.Name, chartName, True) = 0)
            End If
            ' An exception while drawing is recorded under this chart's name, so the remaining
            ' chart fields are still processed.
            Try
                If chartDef IsNot Nothing Then
                    DrawChart(builder, cf, chartDef, MergeData, Errors)
                End If
            Catch ex As Exception
                AddError(Errors, chartName, ex.Message)
            End Try
            Try
                ' The field is removed in every case: chart drawn, no definition found, or drawing
                ' failed. No chart tag is left in the output.
                cf.Remove()
            Catch ex As Exception
            End Try
        Next
    End Sub

    Private Sub DrawChart(ByRef builder As Aspose.Words.DocumentBuilder, ByRef ChartField As Aspose.Words.Fields.FieldMergeField, ChartDef As Chart, ByRef MergeData As DataSet, Errors As List(Of String))
        Dim rows = GetRows(ChartDef, MergeData)
        ' A missing table or an empty one inserts no chart; the caller still removes the field.
        If rows Is Nothing OrElse rows.Count = 0 Then Exit Sub

        ' Labels are computed once and shared by every series, so all series line up on the same
        ' categories.
        Dim labels() As String = rows.Select(Function(r) CategoryLabel(r, ChartDef.LabelColumn)).ToArray()

        ' Passing False puts the cursor before the field, so the chart lands where the field was.
        builder.MoveToField(ChartField, False)
        Dim stage = builder.InsertChart(AsposeChartType(ChartDef.ChartType), ChartDef.Width, ChartDef.Height)
        Dim wc = stage.Chart
        ' InsertChart creates a chart with sample series; they are cleared so only the defined
        ' series appear.
        wc.Series.Clear()

        ' Ties in DisplayOrder are broken by ColumnAlias, which keeps the series order stable
        ' between runs.
        Dim seriesList = ChartDef.Series.OrderBy(Function(s) s.DisplayOrder).ThenBy(Function(s) s.ColumnAlias).ToList()
        ' For types that pass the single-series check, only the first series in that order is
        ' kept.
        If Enums.IsSingleSeriesChartType(ChartDef.ChartType) AndAlso seriesList.Count > 1 Then
            seriesList = seriesList.Take(1).ToList()
        End If

        For Each s In seriesList
            ' ColumnAlias is both the source column and the series name used in error messages.
            Dim values() As Double = rows.Select(Function(r) NumericValue(r, s.ColumnAlias, ChartDef.Name, s.ColumnAlias, Errors)).ToArray()
            Dim ws = wc.Series.Add(s.DisplayName, labels, values)
            ApplySeriesColor(ws, s)
            ' Point i gets the colour of row i, which holds because the values were built from the
            ' same rows list in the same order.
            ApplyPointColors(ws, rows, ChartDef.ColorColumn)
            ApplyDataLabels(ws, ChartDef)
        Next

        ApplyTitle(wc, ChartDef)
        ApplyLegend(wc, ChartDef)
        ApplyAxisTitles(wc, ChartDef)
    End Sub


    Private Function GetRows(ChartDef As Chart, ByRef MergeData As DataSet) As List(Of DataRow)
        ' Returns Nothing, not an empty list, when there is no DataSet or no table with the list's
        ' name.
        If MergeData Is Nothing OrElse Not MergeData.Tables.Contains(ChartDef.ListName) Then Return Nothing

        Dim rowSet = MergeData.Tables(ChartDef.ListName).Rows.Cast(Of DataRow)()

        ' A MaxRows of zero or less keeps all rows; 5 keeps the first five rows in table order.
        If ChartDef.MaxRows > 0 Then rowSet = rowSet.Take(ChartDef.MaxRows)

        Return rowSet.ToList()
    End Function

    Private Function CategoryLabel(ByRef Row As DataRow, ColumnName As String) As String
        ' A missing label column gives empty category labels rather than an error.
        If ColumnName Is Nothing OrElse Not Row.Table.Columns.Contains(ColumnName) Then Return String.Empty
        If Row.IsNull(ColumnName) Then Return String.Empty

        Return Row(ColumnName).ToString()
    End Function

    Private Function NumericValue(ByRef Row As DataRow, ColumnName As String, ChartName As String, SeriesName As String, Errors As List(Of String)) As Double
        ' A missing column or a null cell counts as 0 and records no error.
        If ColumnName Is Nothing OrElse Not Row.Table.Columns.Contains(ColumnName) Then Return 0.0
        If Row.IsNull(ColumnName) Then Return 0.0

        Dim v As Object = Row(ColumnName)

        ' Non-text values are converted with the invariant culture; if that conversion throws, the
        ' value falls through to text parsing below.
        If Not TypeOf v Is String Then
            Try
                Return Convert.ToDouble(v, System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
            End Try
        End If

        Dim s As String = v.ToString().Trim()

        If s.Length = 0 Then Return 0.0

        Dim amount As Double

        If TryParseAmount(s, amount) Then Return amount

        ' Unparseable text is reported, and 0 is plotted so the rest of the chart is still drawn.
        AddError(Errors, ChartName, env.Term.String(20006, "Invalid") & ": " & SeriesName)

        Return 0.0
    End Function

    Private Function TryParseAmount(Text As String, ByRef Result As Double) As Boolean
        ' Plain spaces and no-break spaces (char 160) are removed so grouped numbers parse: "1
        ' 234,5" becomes "1234,5".
        Dim s As String = Text.Replace(" ", "").Replace(ChrW(160).ToString(), "")

        ' Whichever of '.' or ',' occurs last is the decimal point and all others are dropped. For
        ' "1.234,56", lastSep is 5, giving "1234.56". "1,234" gives "1.234". With neither
        ' separator lastSep is -1 and nothing is replaced.
        Dim lastSep As Integer = Math.Max(s.LastIndexOf("."c), s.LastIndexOf(","c))

        Dim sb As New System.Text.StringBuilder()

        For i As Integer = 0 To s.Length - 1
            Dim ch As Char = s(i)

            If ch = "."c OrElse ch = ","c Then
                If i = lastSep Then sb.Append("."c)
            Else
                sb.Append(ch)
            End If
        Next

        Return Double.TryParse(sb.ToString(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Result)
    End Function

    Private Sub ApplySeriesColor(ByRef Series As Aspose.Words.Drawing.Charts.ChartSeries, SeriesDef As ChartSeries)
        ' An invalid or empty colour leaves the chart's default series colour in place.
        If Not Functions.IsValidHtmlColor(SeriesDef.Color) Then Exit Sub
        Series.Format.Fill.ForeColor = System.Drawing.ColorTranslator.FromHtml(SeriesDef.Color.Trim())
    End Sub

    Private Sub ApplyPointColors(ByRef Series As Aspose.Words.Drawing.Charts.ChartSeries, Rows As List(Of DataRow), ColorColumn As String)
        If String.IsNullOrWhiteSpace(ColorColumn) Then Exit Sub

        For i As Integer = 0 To Rows.Count - 1
            ' All rows come from one table, so a missing colour column ends the loop at the first
            ' row.
            If Not Rows(i).Table.Columns.Contains(ColorColumn) Then Exit For
            If Rows(i).IsNull(ColorColumn) Then Continue For

            Dim css As String = Rows(i)(ColorColumn).ToString()

            If Not Functions.IsValidHtmlColor(css) Then Continue For

            Series.DataPoints(i).Format.Fill.ForeColor = System.Drawing.ColorTranslator.FromHtml(css.Trim())
        Next
    End Sub

    Private Sub ApplyDataLabels(ByRef Series As Aspose.Words.Drawing.Charts.ChartSeries, ChartDef As Chart)
        If Not ChartDef.ShowDataLabels Then Return

        Series.DataLabels.ShowValue = True

        ' Without a format code the data labels keep the chart's default number format.
        If Not String.IsNullOrWhiteSpace(ChartDef.DataLabelFormat) Then Series.DataLabels.NumberFormat.FormatCode = ChartDef.DataLabelFormat
    End Sub

    Private Sub ApplyTitle(ByRef WordChart As Aspose.Words.Drawing.Charts.Chart, ChartDef As Chart)
        ' A blank title hides the title rather than showing an empty one.
        If String.IsNullOrWhiteSpace(ChartDef.Title) Then
            WordChart.Title.Show = False
        Else
            WordChart.Title.Show = True
            WordChart.Title.Text = ChartDef.Title
        End If
    End Sub

    Private Sub ApplyLegend(ByRef WordChart As Aspose.Words.Drawing.Charts.Chart, ChartDef As Chart)
        ' A hidden legend is set to None; otherwise "T", "L" and "R" pick a side, and any other
        ' value, including Nothing, puts it at the bottom.
        If Not ChartDef.ShowLegend Then
            WordChart.Legend.Position = Aspose.Words.Drawing.Charts.LegendPosition.None
            Exit Sub
        End If

        Select Case ChartDef.LegendPosition
            Case "T"
                WordChart.Legend.Position = Aspose.Words.Drawing.Charts.LegendPosition.Top
            Case "L"
                WordChart.Legend.Position = Aspose.Words.Drawing.Charts.LegendPosition.Left
            Case "R"
                WordChart.Legend.Position = Aspose.Words.Drawing.Charts.LegendPosition.Right
            Case Else
                WordChart.Legend.Position = Aspose.Words.Drawing.Charts.LegendPosition.Bottom
        End Select
    End Sub

    Private Sub ApplyAxisTitles(ByRef WordChart As Aspose.Words.Drawing.Charts.Chart, ChartDef As Chart)
        ' Single-series types get no axis titles. For the others, each title is only switched on
        ' when its text is given.
        If Enums.IsSingleSeriesChartType(ChartDef.ChartType) Then Exit Sub

        If Not String.IsNullOrWhiteSpace(ChartDef.CategoryAxisTitle) Then
            WordChart.AxisX.Title.Show = True
            WordChart.AxisX.Title.Text = ChartDef.CategoryAxisTitle
        End If

        If Not String.IsNullOrWhiteSpace(ChartDef.ValueAxisTitle) Then
            WordChart.AxisY.Title.Show = True
            WordChart.AxisY.Title.Text = ChartDef.ValueAxisTitle
        End If
    End Sub

    ''' <summary>
    ''' Maps one-letter type codes to Aspose chart types; an unknown code or Nothing gives a plain
    ''' Column chart.
    ''' </summary>
    Private Function AsposeChartType(ChartType As String) As Aspose.Words.Drawing.Charts.ChartType
        Select Case ChartType
            Case "S"
                Return Aspose.Words.Drawing.Charts.ChartType.ColumnStacked
            Case "B"
                Return Aspose.Words.Drawing.Charts.ChartType.Bar
            Case "T"
                Return Aspose.Words.Drawing.Charts.ChartType.BarStacked
            Case "L"
                Return Aspose.Words.Drawing.Charts.ChartType.Line
            Case "A"
                Return Aspose.Words.Drawing.Charts.ChartType.Area
            Case "P"
                Return Aspose.Words.Drawing.Charts.ChartType.Pie
            Case "D"
                Return Aspose.Words.Drawing.Charts.ChartType.Doughnut
            Case Else
                Return Aspose.Words.Drawing.Charts.ChartType.Column
        End Select
    End Function

    Private Sub AddError(Errors As List(Of String), ChartName As String, Message As String)
        If Errors Is Nothing Then Exit Sub

        ' The message is the localized prefix, the chart name in parentheses, then the detail.
        Dim e = env.Term.String(421338, "The chart could not be drawn") & " (" & ChartName & "): " & Message

        ' Identical messages are added once, so a bad column repeated over many rows yields a
        ' single entry.
        If Not Errors.Contains(e) Then Errors.Add(e)
    End Sub

End Class
