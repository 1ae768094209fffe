Imports System.Text.RegularExpressions
Imports Xunit
Imports BribeNo.Tests.BribeNoPagesTests

''' <summary>The rules that BribeNo's jobs rest on: section types per page, tabs, the rendering of sections and the import.</summary>
Public Class BribeNoRulesTests
    Private ReadOnly web As HostSession

    Public Sub New()
        HostSession.FreshDatabase()
        web = New HostSession()
    End Sub

    ''' <summary>
    ''' Opens a new section card, posts the page with IsSqlCriteria set, and returns the SectionType
    ''' option values joined by commas, e.g. "S,T,J" for the employee page. The pattern takes single
    ''' word characters only. Without RegexOptions.Singleline the select must sit on one line of
    ''' HTML, or the result is an empty string.
    ''' </summary>
    Private Function TypesOffered(pageID As String) As String
        web.Get("BribeNoSection.aspx?BCAction=0")
        web.Post(Fields("PageID", pageID, "IsSqlCriteria", "1"))
        Return String.Join(",", Regex.Matches(Regex.Match(web.Html, "<select id=""SectionType"".*?</select>").Value, "<option value=""(\w)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function

    <Fact>
    Public Sub ThePageDecidesTheTypesAndATabKeepsNoScriptOrParent()
        Assert.Equal("J", TypesOffered(RequestPage))
        ' Order matters here: the dashboard card stays in web.Html, and the next assertion reads
        ' it for the missing criteria editor.
        Assert.Equal("J,W", TypesOffered(DashboardPage))
        Assert.DoesNotContain("id=""csCriteria""", web.Html)
        Assert.Equal("S,T,J", TypesOffered(EmployeePage))

        ' other is a second tab that the next section names as its parent. Saving a tab must drop
        ' both the posted Script and the ParentSectionID.
        Dim other = NewSection(web, EmployeePage, "Caption", "Other", "SectionType", "T")
        Dim tab = NewSection(web, EmployeePage, "Caption", "Details", "SectionType", "T", "Script", "alert(1)", "ParentSectionID", other)
        ' With EDLQueryOptions.Row the query returns the row as an object array. Both columns must
        ' be null, so the tab keeps no script and no parent.
        Assert.Equal({Nothing, Nothing}, CType(New Exact.Core.Environment().Connection.QueryUnsecure("select Script, ParentSectionID from BribeNoSections where ID = @P1", tab, Exact.Data.EDLQueryOptions.Row), Object()))
        Assert.Contains("id=""csSections""", web.Html)
        ' Giving the tab a child section is what makes its delete button disabled below. The
        ' child's card hides ShowCaption and offers btnAddMonitorItems.
        NewSection(web, EmployeePage, "Caption", "Notes", "SectionType", "S", "ParentSectionID", tab)
        Assert.DoesNotContain("id=""cfShowCaption""", web.Html)
        Assert.Contains("id=""btnAddMonitorItems""", web.Html)
        ' Delete is disabled only for the tab that has a child. The childless tab other keeps it
        ' enabled.
        Assert.Matches("id=""btnDelete""[^>]* disabled", web.Get("BribeNoSection.aspx?BCAction=1&ID=" & tab))
        Assert.DoesNotMatch("id=""btnDelete""[^>]* disabled", web.Get("BribeNoSection.aspx?BCAction=1&ID=" & other))
    End Sub

    <Fact>
    Public Sub ATabShowsItsEnabledSectionsInTheirOrderAndADisabledSectionNothing()
        ' ShowCaption on the tab is what puts the <h3>Details</h3> heading before its sections in
        ' the expected output.
        Dim tab = NewSection(web, DashboardPage, "Caption", "Details", "SectionType", "T", "ShowCaption", "1")
        ' Zeta is saved before Alpha and is moved up twice below. The expected rendering has it
        ' first.
        Dim first = NewSection(web, DashboardPage, "Caption", "Zeta", "SectionType", "S", "ParentSectionID", tab, "Script", "<i>z</i>")
        NewSection(web, DashboardPage, "Caption", "Alpha", "SectionType", "S", "ParentSectionID", tab, "Script", "<i>a</i>")
        ' Posting Enabled as Nothing saves the section disabled, so its script must be missing
        ' from the rendering.
        NewSection(web, DashboardPage, "Caption", "Off", "SectionType", "S", "ParentSectionID", tab, "Script", "<i>off</i>", "Enabled", Nothing)
        ' Opening the tab's card first gives the two move posts a form to post back to.
        web.Get("BribeNoSection.aspx?BCAction=1&ID=" & tab)
        web.Post(Fields("PageID", DashboardPage, "IsSqlCriteria", "1", "MoveDirection", "U", "MoveID", first))
        web.Post(Fields("PageID", DashboardPage, "IsSqlCriteria", "1", "MoveDirection", "U", "MoveID", first))

        ' Whitespace runs are collapsed to single spaces, so the pattern needs only optional
        ' single spaces between blocks.
        Dim shown = Regex.Replace(DashboardShowing(web, tab), "\s+", " ")
        ' Enabled sections are numbered esSection0 and esSection1 in display order, each with its
        ' own caption heading. The final </div> closes the tab's block.
        Assert.Matches("<h3>Details</h3> ?<div id=""[^""]*esSection0"" class=""CardSection""><h3>Zeta</h3><i>z</i></div> ?<div id=""[^""]*esSection1"" class=""CardSection""><h3>Alpha</h3><i>a</i></div> ?</div>", shown)
        Assert.DoesNotContain("<i>off</i>", shown)

        web.Get("BribeNoSections.aspx")
        ' ChangeState posted from the list switches the tab off. After that the dashboard shows no
        ' heading for it.
        web.Post(Fields("ChangeState", tab))
        Assert.DoesNotContain("<h3>Details</h3>", DashboardShowing(web, tab))
    End Sub

    ''' <summary>
    ''' Builds one EasySection element for an import file. It is always on the employee page,
    ''' enabled, at display order 0, with SQL criteria and an empty category. A top-level section
    ''' passes Guid.Empty as parent.
    ''' </summary>
    Private Shared Function Section(id As Guid, caption As String, type As String, parent As Guid) As XElement
        Return <EasySection><ID><%= id %></ID><Caption><%= caption %></Caption><CaptionID>0</CaptionID><PageID><%= EmployeePage %></PageID><Enabled>true</Enabled><SectionType><%= type %></SectionType>
                   <ParentSectionID><%= parent %></ParentSectionID><DisplayOrder>0</DisplayOrder><FullRow>false</FullRow><IsSqlCriteria>true</IsSqlCriteria><CategoryID><%= Guid.Empty %></CategoryID></EasySection>
    End Function

    <Fact>
    Public Sub AnImportedSectionWithoutAConnectionFailsAloneAnUnknownTypeBecomesASectionAndAnEmptyExportIsRefused()
        Dim tab = Guid.NewGuid(), child = Guid.NewGuid()
        ' The child comes before its parent tab in the file, and the tab carries the unknown type
        ' X.
        Dim file = <ArrayOfEasySection><%= Section(child, "Notes", "S", tab) %><%= Section(tab, "Details", "X", Guid.Empty) %></ArrayOfEasySection>
        web.Get("BribeNoImport.aspx")
        web.Post(New Dictionary(Of String, String), "FileAttachment", Text.Encoding.UTF8.GetBytes(file.ToString()))
        ' The tab gets a connection and the child an empty one, and both are ticked in lvConfirm.
        ' The child's failure must not stop the tab from being imported.
        PostRepeated("BribeNoImport.aspx", web.Html, Fields("UseConn" & tab.ToString("N"), "Synergy", "UseConn" & child.ToString("N"), ""), "lvConfirm$cCheck", tab.ToString(), child.ToString())

        Dim env As New Exact.Core.Environment()
        ' The unknown type X is stored as a plain section, S.
        Assert.Equal("S", env.Connection.QueryUnsecure("select SectionType from BribeNoSections where ID = @P1", tab))
        web.Get("BribeNoExport.aspx")
        ' Nothing is ticked on the export page, so the page answers with a message instead of a
        ' file.
        web.Post(Fields("DoExport", "1"))
        Assert.Contains("You haven't selected anything.", web.Messages())
        ' The child without a connection was not imported at all.
        Assert.Null(env.Connection.QueryUnsecure("select ID from BribeNoSections where ID = @P1", child))
    End Sub

    <Fact>
    Public Sub AnExportFileSavedWithAByteOrderMarkIsReadForImport()
        Dim file = <ArrayOfEasySection><%= Section(Guid.NewGuid(), "Details", "T", Guid.Empty) %></ArrayOfEasySection>
        web.Get("BribeNoImport.aspx")
        ' UTF8Encoding(True).GetPreamble gives the byte order mark, which is placed before the XML
        ' bytes.
        web.Post(New Dictionary(Of String, String), "FileAttachment", New Text.UTF8Encoding(True).GetPreamble().Concat(Text.Encoding.UTF8.GetBytes(file.ToString())).ToArray())
        ' The file must be read into exactly one confirm row, and that row starts with the
        ' caption.
        Assert.StartsWith("|Details|", Assert.Single(Rows(web, "lvConfirm")))
    End Sub

    <Fact>
    Public Sub PropertyCriteriaAreOfferedOnlyForAPageWithAMaintenancePage()
        web.Get("BribeNoSection.aspx?BCAction=0")
        web.Post(Fields("PageID", RequestPage))
        ' The request page's card offers a property select that lists that page's properties.
        Assert.Contains("<option value=""Description"">Description Description</option>", Regex.Match(web.Html, "<select id=""cmbPropsCriteria"".*?</select>").Value)
        ' Posting IsSqlCriteria as Nothing asks for property criteria on both pages.
        Dim onRequest = NewSection(web, RequestPage, "Caption", "Check", "SectionType", "J", "IsSqlCriteria", Nothing, "Criteria", "@Description = 'x'")
        Dim onEmployee = NewSection(web, EmployeePage, "Caption", "Notes", "SectionType", "S", "IsSqlCriteria", Nothing, "Criteria", "@fullname = 'x'")
        ' The employee page's card shows no property criteria select.
        Assert.DoesNotContain("id=""cmbPropsCriteria""", web.Html)
        Dim env As New Exact.Core.Environment()
        ' Only the request section keeps IsSqlCriteria 0. The employee section is stored with 1,
        ' even though property criteria were posted for it.
        Assert.Equal({0L, 1L}, {onRequest, onEmployee}.Select(Function(id) CLng(env.Connection.QueryUnsecure("select IsSqlCriteria from BribeNoSections where ID = @P1", id))))
    End Sub
End Class
