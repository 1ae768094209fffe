Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Xunit

''' <summary>SelvoRio's pages and extensions, run by the host on a fresh database, unlicensed.</summary>
Public Class SelvoRioPagesTests
    ''' <summary>
    ''' Each test builds a new instance, so the constructor resets the database and logs a new
    ''' session in first.
    ''' </summary>
    Private ReadOnly web As HostSession
    ''' <summary>
    ''' Amount is res_id times 1.5, giving 1.5, 3 and 4.5 for the three people, a decimal column for
    ''' the totals tests.
    ''' </summary>
    Private Const PeopleSql As String = "select res_id as HID, fullname as Name, blocked, res_id * 1.5 as Amount from humres order by res_id"

    Public Sub New()
        ' The settings are saved twice: first with Action 1 and then with Action 2, which sets
        ' 9300 as the request type the list tests create.
        HostSession.FreshDatabase()
        web = New HostSession()
        web.Get("SelvoRioettings.aspx")
        web.Post(Fields("Action", "1"))
        web.Post(Fields("Action", "2", "RequestType", "9300"))
    End Sub


    ''' <summary>A list definition saved on the host's request card; its ID.</summary>
    Private Function NewList(description As String, sql As String, ParamArray more As String()) As String
        ' The SQL goes into RequestComments and the connection name into FreeTextField_03; extra
        ' pairs replace the defaults, and the ID is read from the saved card's RequestID field.
        web.Get("WflRequest.aspx?BCAction=0&Type=9300")
        Dim f = Fields("BCAction", "Save", "Type", "9300", "Description", description, "RequestComments", sql, "FreeTextField_03", "Synergy", "FreeIntField_01", "1")
        For Each kv In Fields(more)
            f(kv.Key) = kv.Value
        Next
        web.Post(f)
        Return Regex.Match(web.Html, "name=""RequestID"" value=""([^""]+)""").Groups(1).Value
    End Function

    Private Function Rows() As List(Of String)
        ' Only the first pattern uses Singleline; each table row must sit on one line, its tags
        ' become | separators and entities are decoded, giving rows such as
        ' |1||Administrator||||1.50|.
        Dim body = Regex.Match(web.Html, "<table id=""List"" class=""ListView"">.*?<tbody>(.*?)</tbody>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(body, "<tr>(.*?)</tr>").Cast(Of Match).Select(Function(m) HttpUtility.HtmlDecode(Regex.Replace(m.Groups(1).Value, "<[^>]+>", "|"))).ToList()
    End Function

    <Fact>
    Public Sub AListRunsUnlicensedWithItsDemoRowsAndGivesAllRowsAsJsonAndExcel()
        Dim id = NewList("People", PeopleSql)
        web.Get("AlreTorList.aspx?ID=" & HttpUtility.UrlEncode(id))
        Dim shown = Rows()
        ' The unlicensed page shows five body rows, with the record count of 3 in the fourth.
        Assert.Equal(5, shown.Count)
        Assert.Contains("Ann Example", shown(1))
        Assert.Contains("Total number of records: 3", shown(3))
        Assert.Contains("Demo license", web.Messages())

        Dim json = web.Get("AlreTorList.aspx?ID=" & HttpUtility.UrlEncode(id) & "&json=1")
        ' JSON gives every row and keeps the column types: whole numbers, booleans and decimals.
        Assert.Equal("[{""HID"":1,""Name"":""Administrator"",""blocked"":false,""Amount"":1.5},{""HID"":2,""Name"":""Ann Example"",""blocked"":false,""Amount"":3},{""HID"":3,""Name"":""Bob Blocked"",""blocked"":true,""Amount"":4.5}]", json)

        ' The Excel answer is binary, so it is read as raw bytes; a cell's text is either an
        ' inline string or its cell value.
        Dim request = WebRequestBytes("AlreTorList.aspx?ID=" & HttpUtility.UrlEncode(id) & "&Excel=1")
        Using doc = SpreadsheetDocument.Open(New MemoryStream(request), False)
            Dim sheet = doc.WorkbookPart.WorksheetParts.First().Worksheet
            Dim texts = sheet.Descendants(Of Cell)().Select(Function(c) If(c.InlineString IsNot Nothing, c.InlineString.InnerText, c.CellValue?.Text)).ToList()
            Assert.Contains("Bob Blocked", texts)
            Assert.Contains("Amount", texts)
            Assert.Contains("4.5", texts)
        End Using
    End Sub

    Private Const ParamsXml As String = "<table><rows><row><columns><column name=""paramnumber"" value=""1""/><column name=""type"" value=""4""/><column name=""label"" value=""From id""/><column name=""browsername"" value=""""/><column name=""sql"" value=""""/><column name=""defaultvalue"" value=""1""/></columns></row>" &
        "<row><columns><column name=""paramnumber"" value=""2""/><column name=""type"" value=""1""/><column name=""label"" value=""Person""/><column name=""browsername"" value=""""/><column name=""sql"" value=""select res_id, fullname from humres where res_id &gt;= @P1""/></columns></row></rows></table>"

    <Fact>
    Public Sub TheParametersScreenFillsALaterChoiceFromAnEarlierOneAndHandsBothToTheList()
        Dim id = NewList("Range", "select res_id, fullname from humres where res_id >= @P1 and res_id <= @P2", "FreeTextField_09", "2", "XmlData", ParamsXml)
        Dim eid = HttpUtility.UrlEncode(id)
        Assert.Contains("name=""NeedParameters"" value=""1""", web.Get("AlreTorListParamsCallback.aspx?ID=" & eid))
        Assert.Contains("name=""NeedParameters"" value=""0""", web.Get("AlreTorListParamsCallback.aspx?ID=" & HttpUtility.UrlEncode(NewList("People", PeopleSql))))

        web.Get("AlreTorListParams.aspx?ID=" & eid)
        ' With the first parameter at its default of 1, the second list starts with res_id 1.
        Assert.Matches("<select id=""param2""[^>]*><option value=""""></option><option value=""1"">Administrator</option><option value=""2"">Ann Example</option>", web.Html)
        web.Post(Fields("ID", id, "param1", "2", "param2", ""))
        ' After posting 2 as the first parameter, the choices are filled again from res_id 2.
        Assert.Matches("<select id=""param2""[^>]*><option value=""""></option><option value=""2"">Ann Example</option><option value=""3"">Bob Blocked</option></select>", web.Html)
        ' ParamAction 1 runs the list with both values, giving the rows from 2 to 3, two records.
        web.Post(Fields("ID", id, "param1", "2", "param2", "3", "param2_p", "2", "ParamAction", "1"))
        Dim shown = Rows()
        Assert.Contains("Ann Example", shown(0))
        Assert.Contains("Total number of records: 2", shown(2))
        Assert.Equal("[{""res_id"":2,""fullname"":""Ann Example""},{""res_id"":3,""fullname"":""Bob Blocked""}]", web.Get("AlreTorList.aspx?ID=" & eid & "&json=1&P1=2&P2=3"))
        ' An empty result for 9 to 9 answers with a JSON error object instead of an array.
        Assert.StartsWith("{""error"":""", web.Get("AlreTorList.aspx?ID=" & eid & "&json=1&P1=9&P2=9"))
    End Sub

    <Fact>
    Public Sub TotalsCardsMakeTheGrandTotalAndASubtotalPerGroupOfTheList()
        Dim id = NewList("People", PeopleSql)
        Dim eid = HttpUtility.UrlEncode(id)
        web.Get("AlreTorListTotalColumn.aspx?BCAction=0&EasyListID=" & eid)
        Assert.Contains("<option value=""4"">4 &#183; Amount (decimaal)</option>", web.Html)
        ' A sum on column 4 with one decimal makes the grand total: 1.5 + 3 + 4.5 = 9.0.
        web.Post(Fields("BCAction", "Save", "EasyListID", id, "ColumnNr", "4", "Aggregate", "sum", "Decimals", "1"))
        web.Get("AlreTorListTotalGroup.aspx?BCAction=0&EasyListID=" & eid)
        ' Grouping level 1 on column 3 gives a subtotal per blocked value, with {value} in the
        ' caption replaced and the count shown.
        web.Post(Fields("BCAction", "Save", "EasyListID", id, "Level", "1", "ColumnNr", "3", "Caption", "Blocked: {value}", "ShowCount", "1"))
        web.Get("AlreTorListTotals.aspx?EasyListID=" & eid)
        Assert.Contains(">0 &#183; totaal generaal</a>", web.Html)
        Assert.Contains(">3 &#183; blocked</td>", web.Html)
        web.Get("AlreTorList.aspx?ID=" & eid)
        Dim shown = Rows()
        ' The two unblocked rows keep two decimals, and their subtotal 1.5 + 3 = 4.5 reads "No
        ' (2)"; a spacer row follows.
        Assert.Equal({"|1||Administrator||||1.50|", "|2||Ann Example||||3.00|", "|||||Blocked: No (2)||4.5|", "| |"}, shown.Take(4).ToArray())
        Assert.Contains("|Total||9.0|", shown)
    End Sub

    <Fact>
    Public Sub BulkActionsAreListedToggledAndReorderedAndUnlicensedNeitherShownNorRun()
        ' Returning a CHKKEY column gives the list a check-box column for bulk actions.
        Dim id = NewList("People", "select res_id as CHKKEY, fullname as Name from humres", "FreeBoolField_01", "1")
        Dim eid = HttpUtility.UrlEncode(id)
        For Each caption In {"First", "Second"}
            web.Get("AlreTorListAction.aspx?BCAction=0&EasyListID=" & eid)
            web.Post(Fields("BCAction", "Save", "EasyListID", id, "Caption", caption, "Enabled", "1", "SortOrder", "0"))
        Next
        web.Get("AlreTorListActions.aspx?EasyListID=" & eid)
        Dim first = Regex.Match(web.Html, "MoveUpDown\('D', '([^']+)'\)").Groups(1).Value
        Assert.Equal({"First", "Second"}, Regex.Matches(web.Html, ">(First|Second)</a>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
        ' Moving the first action down swaps the two, since both were saved with SortOrder 0.
        web.Post(Fields("EasyListID", id, "MoveDirection", "D", "MoveID", first))
        Assert.Equal({"Second", "First"}, Regex.Matches(web.Html, ">(First|Second)</a>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
        web.Post(Fields("EasyListID", id, "ChangeState", first))
        ' ChangeState toggles the action it names; after the move that action is listed second, so
        ' only the first row keeps its check mark.
        Assert.Equal({"&#10004;", ""}, Regex.Matches(web.Html, "<td align=""center""[^>]*>(.*?)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
        Assert.Contains("EasyVerify zit niet in de licentie", String.Join(" ", web.Messages()))
        ' Without a licence the bulk call for two keys does not report success.
        Dim answer = PostChecked("AlreTorListBulk.aspx", "EasyListID=" & eid & "&Data=" & HttpUtility.UrlEncode("{""ActionID"":""" & first & """,""Keys"":[""1"",""2""]}"), "x")
        Assert.DoesNotContain("Succeeded", answer)
        Dim list = web.Get("AlreTorList.aspx?ID=" & eid)
        ' The list still renders its check-box column but leaves out the bulk-execute script.
        Assert.Matches("name=""List\$col\d+chk"" value=""1""", list)
        Assert.DoesNotContain("AlreTorListBulkExecute", list)
    End Sub

    <Fact>
    Public Sub TwoListsExportedToXmlAreImportedAgainWithTheirBulkActionsTotalsAndCategory()
        Dim category = Guid.NewGuid()
        Dim env As New Exact.Core.Environment()
        ' The category is written straight to the database so that the first list can refer to it.
        env.Connection.ExecUnsecure("insert into GarlaTorCategories (ID, Description) values (@P1, 'Reports')", category)
        Dim one = NewList("People", PeopleSql, "FreeTextField_11", category.ToString())
        Dim two = NewList("Range", "select res_id from humres where res_id >= @P1", "XmlData", ParamsXml)
        web.Get("AlreTorListAction.aspx?BCAction=0&EasyListID=" & HttpUtility.UrlEncode(one))
        web.Post(Fields("BCAction", "Save", "EasyListID", one, "Caption", "Block", "Enabled", "1"))
        web.Get("AlreTorListTotalColumn.aspx?BCAction=0&EasyListID=" & HttpUtility.UrlEncode(one))
        web.Post(Fields("BCAction", "Save", "EasyListID", one, "ColumnNr", "4", "Aggregate", "avg"))

        web.Get("AlreTorListExport.aspx")
        ' The export answers with an XML file and not a page, with one RequestInformation per
        ' ticked list.
        Dim xml = PostChecked("AlreTorListExport.aspx", "DoExport=1", "ListDefinitions$cCheck", one, two)
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8""?>", xml)
        Assert.Equal(2, Regex.Matches(xml, "<RequestInformation>").Count)
        Assert.DoesNotContain("<html", xml)

        ' Requests and categories are removed, so the import has to recreate all of them from the
        ' XML.
        env.Connection.ExecUnsecure("delete from Absences")
        env.Connection.ExecUnsecure("delete from GarlaTorCategories")
        web.Get("AlreTorListImport.aspx")
        web.Post(New Dictionary(Of String, String), "FileAttachment", System.Text.Encoding.UTF8.GetBytes(xml))
        ' The upload first shows a confirmation list with one tick box per list in the file.
        Assert.Equal(2, Regex.Matches(web.Html, "name=""lvConfirm\$cCheck""").Count)
        PostChecked("AlreTorListImport.aspx", "", "lvConfirm$cCheck", one, two)

        ' The lists keep their IDs on import, so their actions, totals and category are found
        ' again under the same IDs.
        Assert.Equal(2L, env.Connection.QueryUnsecure("select count(*) from Absences where Type = 9300"))
        Assert.Equal("Block", env.Connection.QueryUnsecure("select Caption from AlreTorListActions where EasyListID = @P1", one))
        Assert.Equal("avg", env.Connection.QueryUnsecure("select Aggregate from AlreTorListTotalColumns where EasyListID = @P1", one))
        Assert.Equal("Reports", env.Connection.QueryUnsecure("select c.Description from Absences a join GarlaTorCategories c on c.ID = a.FreeTextField_11 where a.ID = @P1", one))
        ' The second list's parameters survive too: 3 as the lower bound leaves only res_id 3.
        Assert.Equal("[{""res_id"":3}]", web.Get("AlreTorList.aspx?ID=" & HttpUtility.UrlEncode(two) & "&json=1&P1=3&P2=3"))
    End Sub

    <Fact>
    Public Sub TheRequestCardOfAListGetsItsSqlEditorAndItsActionsAndTotalsButtons()
        ' A line break inside the SQL must come back unchanged in the memo.
        Dim sql = PeopleSql.Replace(" from ", vbLf & "from ")
        Dim id = NewList("People", sql, "FreeBoolField_01", "1")
        web.Get("WflRequest.aspx?BCAction=1&ID=" & HttpUtility.UrlEncode(id))
        Assert.Contains("font-family: Consolas", web.Html)
        ' The SQL is a memo with the host's full-screen button, which the script sends to the memo popup; the page's scripts define all that it calls.
        Assert.Contains("<textarea id=""RequestComments"" name=""RequestComments"">" & sql & "</textarea><button type=""button"" onclick=""SysSetFullscreen('RequestComments')"">", web.Html)
        ' Scripts with a leading slash are read from the web root, the others from its docs
        ' folder, and their texts are joined so the definitions below can be searched.
        Dim scripts = String.Join(vbLf, Regex.Matches(web.Html, "<script src=""/?([^""?]+)").Cast(Of Match).Select(Function(m) File.ReadAllText(Path.Combine(HostSession.WebRoot, If(m.Value.Contains("""/"), "", "docs"), m.Groups(1).Value))))
        For Each called In {"SysGetElement", "SysShowModalPopup", "getDesiredPopupSize"}
            Assert.Matches("function " & called & "\(", scripts)
        Next
        Assert.Matches("var Sys = \{ Browser: \{ InternetExplorer", scripts)
        Assert.Contains("AlreTorList.js?v=9", web.Html)
        Assert.Matches("id=""btnAlreTorActions""[^>]*onclick=""OpenEasyPopUp\(&#39;AlreTorListActions.aspx\?EasyListID=" & Regex.Escape(id), web.Html)
        Assert.Contains("id=""btnAlreTorTotals""", web.Html)
        ' A card that has not been saved yet has no list ID, and so no actions button.
        Assert.DoesNotContain("btnAlreTorActions", web.Get("WflRequest.aspx?BCAction=0&Type=9300"))
        Assert.Contains("<textarea id=""Memo""", web.Get(Regex.Match(web.Html, "SysShowModalPopup\('(SelvoRioysPopupMemo\.aspx)\?").Groups(1).Value & "?Mode=0&Modal=1"))
    End Sub

    <Fact>
    Public Sub AListOnAnUnknownConnectionSaysThatTheConnectionStringIsMissing()
        ' FreeTextField_03 names a connection that is not configured; the page still answers 200
        ' and reports the missing connection string.
        web.Get("AlreTorList.aspx?ID=" & HttpUtility.UrlEncode(NewList("People", PeopleSql, "FreeTextField_03", "Nowhere")))
        Assert.Equal(200, web.Status)
        Assert.Contains("The following data is missing: Connection String", web.Messages())
    End Sub

    <Fact>
    Public Sub TheRequestTypeCardStoresTheEasyListThatTheWizardHandsBack()
        Dim id = NewList("People", PeopleSql)
        Dim env As New Exact.Core.Environment()
        ' The request type used for lists gets no EasyList button; another type gets the wizard
        ' link and button.
        Assert.DoesNotContain("btnAddEasyList", web.Get("WflRequestType.aspx?BCAction=1&ID=9300"))
        Assert.Contains("PageID=6f1d3c2a-0b1e-4c55-9a01-000000000001&IsRequest=0", web.Get("WflRequestType.aspx?BCAction=1&ID=5"))
        Assert.Contains("id=""FieldList_btnAddEasyList""", web.Html)
        ' The wizard's answer is posted as a script line holding the list URL; the card stores it
        ' as field 92 at position 1, with the list ID in its default.
        web.Post(Fields("RequestTypeID", "5", "txtEasyListAction", "1", "txtEasyListJS", "var Url = 'AlreTorList.aspx?ID=" & id & "&js=1';"))
        Dim field = env.Connection.QueryUnsecure("select FieldID, Position, DefaultString from RequestFieldOptions where RequestType = 5", Nothing, Exact.Data.EDLQueryOptions.Row)
        Assert.Equal({92L, 1L}, {CLng(field(0)), CLng(field(1))})
        Assert.Contains(id, CStr(field(2)))
        ' The label takes the list's description in both languages.
        Assert.Equal("<langs><lang code=""EN"">People</lang><lang code=""NL"">People</lang></langs>", env.Connection.QueryUnsecure("select XMLValue from RequestFieldLabels where RequestType = 5"))
    End Sub

    <Fact>
    Public Sub TheWidgetShowsTheChosenListOnTheDashboard()
        Dim id = NewList("People", PeopleSql, "FreeTextField_06", "Our people")
        web.Get("Dashboard.aspx")
        ' The widget's properties take the list ID and hide the column headers; its title comes
        ' from FreeTextField_06.
        web.Post(Fields("wp1$Properties$save", "1", "wp1$bfEasyList", id, "wp1$ShowColumnHeaders", "N"))
        Dim page = web.Get("Dashboard.aspx")
        Assert.Contains("<h3>Our people</h3>", page)
        Assert.Contains(">Administrator</td>", page)
        Assert.DoesNotContain("<thead>", Regex.Match(page, "<table id=""wp1_ResultList"".*?</table>", RegexOptions.Singleline).Value)
    End Sub

    Private Shared ReadOnly Property App As Host.WebHost
        Get
            ' Reads HostSession's private shared host by reflection so that requests can reach it
            ' directly, outside the session's helpers.
            Return CType(GetType(HostSession).GetField("app", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Host.WebHost)
        End Get
    End Property

    Private Function WebRequestBytes(page As String) As Byte()
        ' The page must contain a "?", or parts(1) does not exist.
        Dim parts = page.Split({"?"c}, 2)
        ' The body is returned as raw bytes, which binary answers such as the Excel file need.
        Return App.Process("GET", "/docs/" & parts(0), parts(1), New String()() {}, New Byte() {}).Body
    End Function

    ''' <summary>Posts the last page's view state with rows ticked in a check-box column, which a browser sends as a repeated field.</summary>
    Private Function PostChecked(page As String, fields As String, column As String, ParamArray values As String()) As String
        ' The view state of the last page is encoded again, then the already encoded fields
        ' follow, then one column=value pair per ticked value.
        Dim body = "__VIEWSTATE=" & HttpUtility.UrlEncode(Regex.Match(web.Html, "name=""__VIEWSTATE"" id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value) & "&" & fields &
            String.Concat(values.Select(Function(v) "&" & HttpUtility.UrlEncode(column) & "=" & HttpUtility.UrlEncode(v)))
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(body)
        Dim headers = {New String() {"Content-Type", "application/x-www-form-urlencoded"}, New String() {"Content-Length", bytes.Length.ToString()}}
        ' The answer is only returned; web.Html keeps the page it held before.
        Return System.Text.Encoding.UTF8.GetString(App.Process("POST", "/docs/" & page, "", headers, bytes).Body)
    End Function
End Class
