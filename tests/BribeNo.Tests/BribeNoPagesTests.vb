Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports System.Web
Imports Xunit

''' <summary>BribeNo's pages and widget, run by the host on a fresh database, unlicensed.</summary>
Public Class BribeNoPagesTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for every Fact, so each test gets its own session.
    ''' </summary>
    Private ReadOnly web As HostSession
    ' Supported pages of the schema's seed: the request card, an employee card with a monitor, the dashboard.
    Friend Const RequestPage As String = "6f1d3c2a-0b1e-4c55-9a01-000000000001"
    Friend Const EmployeePage As String = "6f1d3c2a-0b1e-4c55-9a01-000000000003"
    Friend Const DashboardPage As String = "6f1d3c2a-0b1e-4c55-9a01-000000000005"

    Public Sub New()
        ' The database is reset before the session is created, so every test starts from the
        ' schema's seed alone.
        HostSession.FreshDatabase()
        web = New HostSession()
    End Sub


    ''' <summary>A section saved on the section card (enabled, SQL criteria, unless these are given as Nothing); its ID.</summary>
    Friend Shared Function NewSection(web As HostSession, pageID As String, ParamArray more As String()) As String
        ' Post takes no page, so the new-section card must be the page last fetched.
        web.Get("BribeNoSection.aspx?BCAction=0")
        ' These defaults go first so that the caller's pairs, applied next, can override them.
        Dim f = Fields("BCAction", "Save", "PageID", pageID, "Enabled", "1", "IsSqlCriteria", "1")
        For Each kv In Fields(more)
            f(kv.Key) = kv.Value
        Next
        ' A key the caller set to Nothing is dropped rather than posted, as a browser leaves out
        ' an unticked box. ToList copies the keys first, because removing entries from a
        ' dictionary while enumerating it throws.
        For Each unticked In f.Where(Function(kv) kv.Value Is Nothing).Select(Function(kv) kv.Key).ToList()
            f.Remove(unticked)
        Next
        web.Post(f)
        ' The saved card echoes the new section's ID in the hidden BCKey field. If the save did
        ' not come back to the card, the match fails and an empty string is returned.
        Return Regex.Match(web.Html, "name=""BCKey"" id=""BCKey"" value=""([^""]+)""").Groups(1).Value
    End Function

    ''' <summary>The rows of a list on the last page, each as its cells' texts joined by "|".</summary>
    Friend Shared Function Rows(web As HostSession, Optional list As String = "List") As List(Of String)
        ' Singleline lets the lazy pattern span lines, so it takes the first tbody after the table
        ' with this id.
        Dim body = Regex.Match(web.Html, "<table id=""" & list & """ class=""ListView"">.*?<tbody>(.*?)</tbody>", RegexOptions.Singleline).Groups(1).Value
        ' Rows must be plain <tr> elements on one line. Each cell loses its inner tags, is
        ' HTML-decoded and trimmed, so the cells "Notes", "" and "Employee" become
        ' "Notes||Employee".
        Return Regex.Matches(body, "<tr>(.*?)</tr>").Cast(Of Match).Select(Function(m) String.Join("|", Regex.Matches(m.Groups(1).Value, "<td[^>]*>(.*?)</td>").Cast(Of Match).Select(Function(c) HttpUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]+>", "")).Trim()))).ToList()
    End Function

    ''' <summary>The snippet that the wizard hands back to the page that opened it, read as a browser reads it: the script element ends at its first "</script", the string at its first unescaped quote.</summary>
    Friend Shared Function HandedBack(web As HostSession) As String
        ' The tempered dot keeps the match inside a single script element, the one that sets
        ' window.parent.returnValue.
        Dim script = Regex.Match(web.Html, "<script[^>]*>((?:(?!</script).)*?window\.parent\.returnValue = .*?)</script", RegexOptions.Singleline Or RegexOptions.IgnoreCase).Groups(1).Value
        ' The pattern captures the single-quoted string, letting backslash escapes through and
        ' stopping at an unescaped quote or a line break.
        Dim js = Regex.Match(script, "window\.parent\.returnValue = '((?:[^'\\\r\n]|\\.)*)'; window\.parent\.SysCloseModalPopup\(\);").Groups(1).Value
        ' \n and \r become LF and CR, and any other escaped character stands for itself. So \\' in
        ' the page yields \' here, which is why later asserts still see escaped quotes.
        Return Regex.Replace(js, "\\(.)", Function(m) If(m.Groups(1).Value = "n", vbLf, If(m.Groups(1).Value = "r", vbCr, m.Groups(1).Value)))
    End Function

    ''' <summary>Posts the last page's view state and fields, with values repeated under one name as a browser posts ticked rows.</summary>
    Friend Shared Function PostRepeated(page As String, lastHtml As String, fields As Dictionary(Of String, String), name As String, ParamArray values As String()) As String
        ' A dictionary cannot hold a name twice, so the repeated values are added as separate
        ' pairs below.
        Dim pairs = fields.Select(Function(kv) HttpUtility.UrlEncode(kv.Key) & "=" & HttpUtility.UrlEncode(kv.Value)).ToList()
        ' The view state is read from the given HTML, decoded from its attribute form and
        ' URL-encoded for the body. If it is absent, it is posted empty.
        pairs.Add("__VIEWSTATE=" & HttpUtility.UrlEncode(HttpUtility.HtmlDecode(Regex.Match(lastHtml, "name=""__VIEWSTATE"" id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value)))
        ' For example, two ticked rows give List$cCheck=<id1>&List$cCheck=<id2>.
        pairs.AddRange(values.Select(Function(v) HttpUtility.UrlEncode(name) & "=" & HttpUtility.UrlEncode(v)))
        Dim bytes = Text.Encoding.UTF8.GetBytes(String.Join("&", pairs))
        ' The host is reached through HostSession's private shared field "app" and called
        ' directly. The response is returned as text and is never loaded into the session, so
        ' web.Html still shows the previous page.
        Dim app = CType(GetType(HostSession).GetField("app", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Host.WebHost)
        Return Text.Encoding.UTF8.GetString(app.Process("POST", "/docs/" & page, "", {New String() {"Content-Type", "application/x-www-form-urlencoded"}, New String() {"Content-Length", bytes.Length.ToString()}}, bytes).Body)
    End Function

    <Fact>
    Public Sub SectionsOfEachTypeAreListedFilteredAndSwitchedOnAndOff()
        ' The test makes one section of each type: a tab, a section under it, a script on the
        ' request card and a widget on the dashboard.
        Dim tab = NewSection(web, EmployeePage, "Caption", "Details", "SectionType", "T", "ShowCaption", "1", "Description", "Employee details")
        NewSection(web, EmployeePage, "Caption", "Notes", "SectionType", "S", "ParentSectionID", tab, "Script", "<b>Notes</b>")
        NewSection(web, RequestPage, "Caption", "Check", "SectionType", "J", "Script", "alert(1)")
        Dim widget = NewSection(web, DashboardPage, "Caption", "Hello", "SectionType", "W", "Script", "<p>Hello</p>")

        web.Get("BribeNoSections.aspx")
        ' The database is unlicensed, so the list warns of the demo license.
        Assert.Contains("Demo license", web.Messages())
        ' Each row is cut after its last "|", dropping the final cell before comparing. The ✔
        ' marks an enabled section.
        Assert.Equal({"Details|Employee details|Employee||Tab|||✔||", "Notes||Employee||Section|Details||✔||", "Check||Request Edit||Script|||✔||", "Hello||Dashboard||Widget|||✔||"},
                     Rows(web).Select(Function(r) r.Substring(0, r.LastIndexOf("|"c) + 1)))
        web.Post(Fields("FilterSectionType", "T"))
        Assert.Equal({"Details"}, Rows(web).Select(Function(r) r.Split("|"c)(0)))
        ' The empty filter lifts the type filter in the same post that switches the widget off.
        ' That is why the widget shows up again, now without its ✔.
        web.Post(Fields("FilterSectionType", "", "ChangeState", widget))
        ' The widget is the fourth row and, once disabled, its enabled cell is empty.
        Assert.EndsWith("Widget|||||", Rows(web)(3).Substring(0, Rows(web)(3).LastIndexOf("|"c) + 1))
    End Sub

    <Fact>
    Public Sub ATabListsItsSectionsMovesThemAndHasItsCaptionTranslated()
        Dim tab = NewSection(web, EmployeePage, "Caption", "Details", "SectionType", "T")
        ' The sections are created in the order Beta, Alpha, Gamma, and each one's ID is kept by
        ' caption.
        Dim ids = {"Beta", "Alpha", "Gamma"}.ToDictionary(Function(c) c, Function(c) NewSection(web, EmployeePage, "Caption", c, "SectionType", "S", "ParentSectionID", tab))
        Dim card = "BribeNoSection.aspx?BCAction=1&ID=" & tab
        Dim shown = Function() Rows(web).Select(Function(r) r.Split("|"c)(0)).ToList()
        web.Get(card)
        ' The tab's card lists its sections in caption order, not in the order they were created.
        Assert.Equal({"Alpha", "Beta", "Gamma"}, shown())
        ' Moving Alpha down swaps it with Beta.
        web.Post(Fields("PageID", EmployeePage, "IsSqlCriteria", "1", "MoveDirection", "D", "MoveID", ids("Alpha")))
        Assert.Equal({"Beta", "Alpha", "Gamma"}, shown())
        ' Beta is already first, so moving it up leaves the order alone. Moving Gamma up then
        ' swaps it with Alpha, giving Beta, Gamma, Alpha.
        web.Post(Fields("PageID", EmployeePage, "IsSqlCriteria", "1", "MoveDirection", "U", "MoveID", ids("Beta")))
        web.Post(Fields("PageID", EmployeePage, "IsSqlCriteria", "1", "MoveDirection", "U", "MoveID", ids("Gamma")))
        Assert.Equal({"Beta", "Gamma", "Alpha"}, shown())
        ' Switching Gamma off marks its row with the cross icon.
        web.Post(Fields("PageID", EmployeePage, "IsSqlCriteria", "1", "ChangeActiveID", ids("Gamma")))
        Assert.Contains("src=""images/cross.svg""", Regex.Match(web.Html, "<tr><td ><a [^>]*>Gamma</a>.*?</tr>").Value)

        web.Get(card)
        ' Saving with DoTranslate set makes the card open the title translation popup for this
        ' section.
        web.Post(Fields("BCAction", "Save", "DoTranslate", "1", "PageID", EmployeePage, "SectionType", "T", "Caption", "Details", "IsSqlCriteria", "1"))
        Assert.Contains("showTranslate('BribeNoSectionTitle.aspx?SectionID=" & tab & "');", web.Html)
        web.Get("BribeNoSectionTitle.aspx?SectionID=" & tab)
        ' Saving a Dutch caption closes the popup. The card then shows the translated marker.
        web.Post(Fields("SaveTitles", "1", "CaptionNL", "Gegevens"))
        Assert.Contains("SysCloseModalPopup();", web.Html)
        Assert.Contains("id=""imgTranslated""", web.Get(card))
    End Sub

    ''' <summary>An Easy List definition: a request of the list type on the host's request card, its SQL taking @P1; its ID.</summary>
    Private Function NewEasyList() As String
        ' The first two settings posts come before creating a request of type 9300; its comments
        ' field holds the list's SQL with the @P1 parameter.
        web.Get("SelvoRioettings.aspx")
        web.Post(Fields("Action", "1"))
        web.Post(Fields("Action", "2", "RequestType", "9300"))
        web.Get("WflRequest.aspx?BCAction=0&Type=9300")
        web.Post(Fields("BCAction", "Save", "Type", "9300", "Description", "People", "RequestComments", "select fullname from humres where res_id = @P1", "FreeTextField_03", "Synergy"))
        ' The new request's ID is read from the hidden RequestID field.
        Return Regex.Match(web.Html, "name=""RequestID"" value=""([^""]+)""").Groups(1).Value
    End Function

    ''' <summary>Posts the wizard (opened in this mode for the employee card) with its hidden fields and these.</summary>
    Private Sub PostWizard(mode As Integer, ParamArray more As String())
        ' The wizard's hidden fields are posted every time, and the caller's pairs override them.
        Dim f = Fields("MyPageMode", mode.ToString(), "PageID", EmployeePage, "IsRequest", "0", "IsSearch", "0", "IsWorkspace", "0")
        For Each kv In Fields(more)
            f(kv.Key) = kv.Value
        Next
        web.Post(f)
    End Sub

    <Fact>
    Public Sub TheWizardHandsBackEachKindOfSnippet()
        ' Modal=1 is passed on every opening; without it, the wizard answers 403, as the end of
        ' this test checks.
        Dim open = Sub(mode As Integer) web.Get("BribeNoSectionWizard.aspx?MyPageMode=" & mode & "&PageID=" & EmployeePage & "&IsRequest=0&IsSearch=0&IsWorkspace=0&Modal=1")
        open(2)
        ' AddLine adds a second button row, and Generate then builds the snippet from both rows.
        PostWizard(2, "txtButtonTitle1", "Open", "txtButtonURL1", "HRMResourceCard.aspx?ID={{KeyValue}}", "AddLine", "1")
        Assert.Contains("name=""txtButtonTitle2""", web.Html)
        PostWizard(2, "txtButtonTitle1", "Open", "txtButtonURL1", "HRMResourceCard.aspx?ID={{KeyValue}}", "txtButtonTitle2", "Hi", "txtButtonJavaScript2", "alert('hi')", "Generate", "1")
        ' A button with a URL opens it through SysButton, while one with JavaScript runs that
        ' script as its onclick.
        Assert.Matches("^<div class=""exButtonBar"">\s*<div id=""btnBar\w+"">\s*<div style=""float:left;""><button [^>]*onclick=""SysButton\(event, 'HRMResourceCard.aspx\?ID=\{\{KeyValue\}\}'\);""[^>]*><span class=""buttonLabel"">Open</span></button></div>\s*<div style=""float:left;""><button [^>]*onclick=""alert\('hi'\)""", HandedBack(web))
        open(5)
        PostWizard(5, "txtButtonTitle1", "Say 'hi'", "txtButtonJavaScript1", "alert('hi')", "Generate", "1")
        ' In mode 5 the bar is appended through a JavaScript string, so the quotes in the script
        ' and the title stay escaped.
        Assert.Contains("$inner.append('<div style=""float:left;""><button", HandedBack(web))
        Assert.Contains("onclick=""alert(\'hi\')""", HandedBack(web))
        Assert.Contains("<span class=""buttonLabel"">Say \'hi\'</span>", HandedBack(web))
        open(3)
        PostWizard(3, "Generate", "1")
        Assert.Matches("^<div id=""csMonitor2"" class=""CardGridMonitor Free""><div id=""cmiTest1"" class=""GridMonitorItemInfo""><a href=""BribeNoSections.aspx""", HandedBack(web))
        open(4)
        PostWizard(4, "txtMonitorID1", "cmiTest1", "txtMonitorURL1", "GarlaTorCategories.aspx", "txtMonitorTitle1", "Categories", "Generate", "1")
        Assert.Contains("$('#cmiTest1').find('a').attr('href', 'GarlaTorCategories.aspx');" & System.Environment.NewLine & "  $('#cmiTest1').find('span').html('Categories');", HandedBack(web))
        open(6)
        Assert.Contains("<option value=""cross.svg"">cross.svg</option>", web.Html)
        PostWizard(6, "txtItemTitle1", "Ann's orders", "txtItemURL1", "TopMenu.aspx", "chkItemPopup1", "1", "Generate", "1")
        ' The item's id drops the apostrophe and the space from the title, while its label keeps
        ' the apostrophe escaped.
        Assert.Contains("{ id: 'cmiEasyAnnsorders', label: 'Ann\'s orders', url: 'TopMenu.aspx', icoon: '', popup: true }", HandedBack(web))
        Assert.EndsWith("</script>" & System.Environment.NewLine, HandedBack(web))

        Dim list = NewEasyList()
        open(1)
        PostWizard(1, "Generate", "1")
        ' Generating without a list gives exactly one mandatory message.
        Assert.Equal({"Mandatory: East List"}, web.Messages().Where(Function(m) m.StartsWith("Mandatory")))
        PostWizard(1, "Generate", "1", "bfEasyList", list, "EasyListType", "1")
        Dim embed = HandedBack(web)
        ' On the employee card, P1 is taken from the {{KeyValue}} placeholder and passed to the
        ' list's URL.
        Assert.Contains("var P1 = '{{KeyValue}}';" & System.Environment.NewLine & "  var Url = 'AlreTorList.aspx?ID=" & list & "&js=1&P1=' + P1;" & System.Environment.NewLine & "  $('#iframeEL", embed)
        Assert.Matches("<iframe [^>]*id=""iframeEL\w+""", embed)

        web.Get("BribeNoSectionWizard.aspx?MyPageMode=2&PageID=" & EmployeePage)
        ' Opened without Modal=1, the wizard refuses with 403.
        Assert.Equal(403, web.Status)
    End Sub

    <Fact>
    Public Sub OpenedFromTheRequestTypeCardTheWizardGivesTheEasyListFieldStoredThere()
        Dim list = NewEasyList()
        web.Get("WflRequestType.aspx?BCAction=1&ID=5")
        ' The wizard's URL is taken from the script on the request type card, and Modal=1 is added
        ' to it.
        web.Get(Regex.Match(web.Html, "var url = '(BribeNoSectionWizard\.aspx\?[^']+)'").Groups(1).Value & "&Modal=1")
        ' The list type stored on the request type, 2, arrives preselected.
        Assert.Matches("<select id=""EasyListType"" name=""EasyListType""><option value=""""></option><option value=""2"" selected>div</option></select>", web.Html)
        web.Post(Fields("MyPageMode", "1", "PageID", RequestPage, "IsRequest", "0", "IsRequestType", "1", "Generate", "1", "bfEasyList", list, "EasyListType", "2"))
        Dim js = HandedBack(web)
        ' Opened from a request type, the snippet reads P1 from the RequestID field and adds
        ' noheader=1 to the list's URL.
        Assert.Contains("var P1 = $('#RequestID').val();", js)
        Assert.Contains("&noheader=1", js)
        web.Get("WflRequestType.aspx?BCAction=1&ID=5")
        web.Post(Fields("RequestTypeID", "5", "txtEasyListAction", "1", "txtEasyListJS", js))
        ' Saving the snippet on request type 5 stores it unchanged as the DefaultString of its
        ' field options.
        Assert.Equal(js, New Exact.Core.Environment().Connection.QueryUnsecure("select DefaultString from RequestFieldOptions where RequestType = 5"))
    End Sub

    <Fact>
    Public Sub TwoSectionsExportedAreImportedElsewhereParentFirstWithTheirConnectionsAndCategory()
        web.Get("GarlaTorCategory.aspx?BCAction=0")
        web.Post(Fields("BCAction", "Save", "Description", "Finance"))
        web.Get("BribeNoSection.aspx?BCAction=0")
        ' The category's ID is read without its braces from the section card's dropdown, then
        ' posted with braces.
        Dim category = Regex.Match(web.Html, "<option value=""\{([^}]+)\}"">Finance</option>").Groups(1).Value
        Dim tab = NewSection(web, EmployeePage, "Caption", "Details", "SectionType", "T", "CategoryID", "{" & category & "}")
        Dim child = NewSection(web, EmployeePage, "Caption", "Notes", "SectionType", "S", "ParentSectionID", tab, "Script", "<b>Notes</b>", "Criteria", "1 = 1")
        web.Get("BribeNoExport.aspx")
        ' Both sections are ticked in the export list, and the file that comes back is parsed as
        ' XML.
        Dim file = XDocument.Parse(PostRepeated("BribeNoExport.aspx", web.Html, Fields("DoExport", "1"), "List$cCheck", tab, child))
        ' Only the tab carries the category's description.
        Assert.Equal({"Finance", Nothing}, file.Root.Elements("EasySection").Select(Function(x) CStr(x.Element("CategoryDescription"))))
        ' The sections are reversed so that the child comes first in the file, and the import
        ' still has to create the parent first.
        Dim sections = file.Root.Elements("EasySection").Reverse().ToList()
        file.Root.ReplaceNodes(sections)

        HostSession.FreshDatabase()
        Dim sql = SqlServer.TdsServer.Start(0)
        Try
            web.Get("GarlaTorSettings.aspx")
            web.Post(Fields("Action", "1"))
            web.Post(Fields("Action", "2", "ifConnName1", "Reporting", "ifConnString1", "Server=127.0.0.1," & sql.Port & ";Database=host;User Id=sa;Password=x;"))
        Finally
            sql.Stop()
        End Try
        web.Get("BribeNoImport.aspx")
        web.Post(New Dictionary(Of String, String), "FileAttachment", Text.Encoding.UTF8.GetBytes(file.ToString()))
        ' The confirm list shows the rows in file order, child first. Substring(1) drops each
        ' row's leading character.
        Assert.Equal({"Notes||Synergy|-- Please select -- SynergyReporting", "Details||Synergy|-- Please select -- SynergyReporting"}, Rows(web, "lvConfirm").Select(Function(r) r.Substring(1)))
        ' Each section's connection is chosen in a field named UseConn plus its ID with the dashes
        ' removed.
        Dim connection = Function(id As String) "UseConn" & id.Replace("-", "")
        ' The tab is given the first connection and the child the Reporting one, and both rows are
        ' ticked.
        PostRepeated("BribeNoImport.aspx", web.Html, Fields(connection(tab), "Synergy", connection(child), "Reporting"), "lvConfirm$cCheck", tab, child)

        Dim env As New Exact.Core.Environment()
        ' The import recreates the category under its original ID.
        Assert.Equal("Finance", env.Connection.QueryUnsecure("select Description from GarlaTorCategories where ID = @P1", category))
        Dim imported = env.Connection.QueryUnsecure("select ID, ParentSectionID, CategoryID, Connection, Criteria from BribeNoSections order by rowid", Nothing, Exact.Data.EDLQueryOptions.Rows)
        ' The 2×5 result is flattened row by row. The tab's row comes first although the child
        ' came first in the file, and the child keeps its parent, connection and criteria.
        Assert.Equal({tab, Nothing, category, "Synergy", Nothing, child, tab, Nothing, "Reporting", "1 = 1"}, CType(imported, Object(,)).Cast(Of Object).Select(Function(v) If(v Is Nothing, Nothing, CStr(v))))
    End Sub

    ''' <summary>The dashboard after BribeNo's widget was set to show this section.</summary>
    Friend Shared Function DashboardShowing(web As HostSession, sectionID As String) As String
        web.Get("Dashboard.aspx")
        ' The widget's web part is named wp followed by digits, found from its bEasyScript field.
        Dim part = Regex.Match(web.Html, "name=""(wp\d+)\$bEasyScript""").Groups(1).Value
        web.Post(Fields(part & "$Properties$save", "1", part & "$bEasyScript", sectionID))
        ' The dashboard is fetched again, after the properties were saved, so it shows the chosen
        ' section.
        Return web.Get("Dashboard.aspx")
    End Function

    <Fact>
    Public Sub TheWidgetShowsTheChosenScriptOnTheDashboard()
        Dim hello = NewSection(web, DashboardPage, "Caption", "Hello", "SectionType", "W", "Script", "<p id=""hello"">Hello</p>")
        Assert.Contains("<p id=""hello"">Hello</p>", DashboardShowing(web, hello))
    End Sub
End Class
