Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Web
Imports SelvoRio.General
Imports Xunit

''' <summary>The rules that SelvoRio's lists rest on.</summary>
Public Class SelvoRioRulesTests

    Public Sub New()
        HostSession.FreshDatabase()
    End Sub

    ''' <summary>
    ''' Four source rows, pre-sorted by Region then Kind: (A,x,10), (A,x,null), (A,y,20), (B,y,30).
    ''' </summary>
    <Fact>
    Public Sub DynamicValuesGiveDatesWithOffsetsTheUserAndTheResultOfASelect()
        Dim env As New Exact.Core.Environment()
        Dim today = Date.Today
        Assert.Equal(today.AddMonths(1).ToString("yyyy-MM-dd"), DynamicValues.ResolveValue(env, env.Connection, "@TODAY+1M", True))
        ' STARTOFMONTH-1D is the last day of the previous month. For example, on 15 March it is 1
        ' March minus one day, so the last day of February.
        Assert.Equal(New Date(today.Year, today.Month, 1).AddDays(-1).ToString("yyyy-MM-dd"), DynamicValues.ResolveValue(env, env.Connection, "@STARTOFMONTH-1D", True))
        Assert.Equal("Administrator", DynamicValues.ResolveValue(env, env.Connection, "@SELECT fullname from humres where res_id = @ME", False))
        ' @USERNAME is replaced inside the quoted literal, @USERID becomes 1 and @TODAY becomes a
        ' quoted midnight timestamp. The Replace only swaps the resolved name in the result.
        Assert.Equal("select 'O''Brien''s' as n where x = 1 and d = '" & today.ToString("yyyy-MM-dd") & "T00:00:00'", DynamicValues.ResolveSql(env, "select '@USERNAME''s' as n where x = @USERID and d = @TODAY").Replace("Administrator", "O''Brien"))
        ' A token followed directly by a letter is not a token, so @TODAYX comes back unchanged.
        Assert.Equal("@TODAYX", DynamicValues.ResolveSql(env, "@TODAYX"))
    End Sub

    <Fact>
    Public Sub AColumnAliasGivesLabelTermAndWidthAndItsPrefixHidesOrLinksTheNextColumn()
        Dim label As String = Nothing, termID As Integer, width As String = Nothing
        ' An alias is label, term number and width, separated by commas.
        TotalsWorker.ParseAlias("Naam,5,500px", label, termID, width)
        Assert.Equal(("Naam", 5, "500px"), (label, termID, width))
        ' When the middle part is not a number, it stays in the label, the term becomes 0 and the
        ' width is still taken.
        TotalsWorker.ParseAlias("A,B,10px", label, termID, width)
        Assert.Equal(("A,B", 0, "10px"), (label, termID, width))
        ' The HTML prefix is removed from the label, and -3 is not taken as a term, so it stays in
        ' the label.
        TotalsWorker.ParseAlias("HTMLNote,-3", label, termID, width)
        Assert.Equal(("Note,-3", 0), (label, termID))

        Dim web As New HostSession()
        web.Get("SelvoRioettings.aspx")
        ' Posts request type 9300 on the settings page before any request of that type is created.
        web.Post(New Dictionary(Of String, String) From {{"Action", "2"}, {"RequestType", "9300"}})
        web.Get("WflRequest.aspx?BCAction=0&Type=9300")
        web.Post(New Dictionary(Of String, String) From {{"BCAction", "Save"}, {"Type", "9300"}, {"Description", "Aliases"}, {"FreeTextField_03", "Synergy"}, {"FreeIntField_01", "1"},
                 {"RequestComments", "select 'WflRequest.aspx?ID=' || res_id as URLN, fullname as [Name,0,200px], '<b>' || res_id || '</b>' as HTMLNote, 'x<y' as Plain from humres where res_id = 2"}})
        ' The saved request's ID is read from the RequestID hidden field of the page returned
        ' after saving.
        Dim id = Regex.Match(web.Html, "name=""RequestID"" value=""([^""]+)""").Groups(1).Value
        Dim page = web.Get("AlreTorList.aspx?ID=" & HttpUtility.UrlEncode(id))
        ' Only the sort links of the visible columns are checked. URLN produces no header, the
        ' HTML prefix is dropped, and ",0,200px" is parsed out of the Name alias.
        Assert.Equal({"Name", "Note", "Plain"}, Regex.Matches(page, "SysListSort\('List','col\d+',''\)"">([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
        ' The URLN value becomes the link on the next column's cell. In the fresh database, res_id
        ' 2 is Ann Example.
        Assert.Contains("<a href=""WflRequest.aspx?ID=2"" target=""_blank"">Ann Example</a>", page)
        ' The HTML column's content is written as-is, while the plain column is HTML-encoded.
        Assert.Contains("<td ><b>2</b></td><td >x&lt;y</td>", page)
    End Sub

    <Fact>
    Public Sub UnlicensedAListShowsTenRowsAtMostAndHalfOfFewer()
        Dim web As New HostSession()
        web.Get("SelvoRioettings.aspx")
        web.Post(New Dictionary(Of String, String) From {{"Action", "2"}, {"RequestType", "9300"}})
        For Each count In {12, 7}
            web.Get("WflRequest.aspx?BCAction=0&Type=9300")
            ' Builds the rows with union all; for example, a count of 2 gives "select 1 as n union
            ' all select 2 as n".
            Dim sql = String.Join(" union all ", Enumerable.Range(1, count).Select(Function(n) "select " & n & " as n"))
            web.Post(New Dictionary(Of String, String) From {{"BCAction", "Save"}, {"Type", "9300"}, {"Description", "Numbers"}, {"FreeTextField_03", "Synergy"}, {"RequestComments", sql}})
            Dim id = Regex.Match(web.Html, "name=""RequestID"" value=""([^""]+)""").Groups(1).Value
            Dim page = web.Get("AlreTorList.aspx?ID=" & HttpUtility.UrlEncode(id))
            Dim numbers = Regex.Matches(page, "<td style=""text-align: right;[^""]*"">(\d+)</td>").Count
            ' 12 rows are capped at 10. 7 rows show 4, so half of 7 is rounded up.
            Assert.Equal(If(count = 12, 10, 4), numbers)
            ' The record total still counts every row, not just the rows shown.
            Assert.Contains("Total number of records: " & count, page)
        Next
    End Sub

    <Fact>
    Public Sub TotalsSplitSortedRowsIntoSegmentsPerLevelAndAverageWithOrWithoutEmptyValues()
        Dim table As New DataTable()
        table.Columns.Add("col2", GetType(String))
        table.Columns.Add("col3", GetType(String))
        table.Columns.Add("col4", GetType(Decimal))
        For Each r In {({"A", "x", CObj(10D)}), ({"A", "x", CObj(DBNull.Value)}), ({"A", "y", CObj(20D)}), ({"B", "y", CObj(30D)})}
            table.Rows.Add(r)
        Next
        ' ColumnNr in the definitions is 1-based over these columns: 1 is Region, 2 is Kind, 3 is
        ' Amount.
        Dim visible = TotalsWorker.VisibleColumns(table, Function(c) c.ColumnName.Replace("col2", "Region").Replace("col3", "Kind").Replace("col4", "Amount"))
        Dim def As New TotalsWorker.TotalsDefinition()
        def.Columns.Add(New TotalsWorker.TotalColumn With {.ColumnNr = 3, .Aggregate = "avg", .IncludeNulls = True})
        ' A sum on the text column Region is rejected with the first warning.
        def.Columns.Add(New TotalsWorker.TotalColumn With {.ColumnNr = 1, .Aggregate = "sum"})
        def.Groups.Add(New TotalsWorker.TotalGroup With {.Level = 2, .ColumnNr = 2})
        def.Groups.Add(New TotalsWorker.TotalGroup With {.Level = 1, .ColumnNr = 1})
        ' A level-0 group without a column asks for the grand total.
        def.Groups.Add(New TotalsWorker.TotalGroup With {.Level = 0})
        ' Level 4 is dropped with a warning, and the remaining groups come out ordered by level:
        ' Region, then Kind.
        def.Groups.Add(New TotalsWorker.TotalGroup With {.Level = 4, .ColumnNr = 3})
        Dim rt = TotalsWorker.Resolve(def, visible)

        Assert.Equal({"Totaal op kolom 1 (Region): som kan alleen op een getalkolom, dit is tekst.", "Niveau 4 wordt niet getoond: maximaal 3 subtotaalniveaus."}, rt.Warnings.ToArray())
        Assert.Equal({"Region", "Kind"}, rt.Groups.Select(Function(g) g.Column.Label).ToArray())
        Assert.NotNull(rt.GrandTotal)
        Dim segments = TotalsWorker.BuildSegments(table, rt, 3)
        ' Region splits into A (rows 0-2) and B (row 3).
        Assert.Equal({"0-2", "3-3"}, segments(0).Select(Function(s) s.StartIndex & "-" & s.EndIndex).ToArray())
        ' Kind also breaks where Region changes, so rows 2 and 3 are separate segments even though
        ' both are y.
        Assert.Equal({"0-1", "2-2", "3-3"}, segments(1).Select(Function(s) s.StartIndex & "-" & s.EndIndex).ToArray())
        ' Average over rows 0-2 with the empty value counted as 0: (10+0+20)/3 = 10.
        Assert.Equal(10D, TotalsWorker.Aggregate(table, 0, 2, rt.Columns)(0).Value)
        rt.Columns(0).Definition.IncludeNulls = False
        ' Without empty values, the average is (10+20)/2 = 15.
        Assert.Equal(15D, TotalsWorker.Aggregate(table, 0, 2, rt.Columns)(0).Value)
    End Sub
End Class
