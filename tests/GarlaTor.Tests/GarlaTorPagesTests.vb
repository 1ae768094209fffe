Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>GarlaTor's pages and extensions, run by the host on a fresh database.</summary>
Public Class GarlaTorPagesTests
    Private ReadOnly web As HostSession

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh database and its own
    ''' session, created after the reset.
    ''' </summary>
    Public Sub New()
        HostSession.FreshDatabase()
        web = New HostSession()
    End Sub


    <Fact>
    Public Sub CategoryCardAddsRenamesDeletesAndRefusesAnEmptyDescription()
        web.Get("GarlaTorCategory.aspx?BCAction=0")
        ' An empty description is refused with a mandatory message, and nothing is saved.
        web.Post(Fields("BCAction", "Save", "Description", ""))
        Assert.Contains("Mandatory: Description", web.Messages())
        For Each d In {"Finance", "HR"}
            web.Get("GarlaTorCategory.aspx?BCAction=0")
            web.Post(Fields("BCAction", "Save", "Description", d))
        Next
        ' The links are HTML-decoded because the list escapes the ampersands in their query
        ' strings. Two saved categories must give exactly two links.
        Dim links = Regex.Matches(web.Get("GarlaTorCategories.aspx"), "href=""(GarlaTorCategory\.aspx[^""]+)""").Cast(Of Match).Select(Function(m) System.Web.HttpUtility.HtmlDecode(m.Groups(1).Value)).ToList()
        Assert.Equal(2, links.Count)
        ' The assertions below need the list to show Finance first and HR second: the first link
        ' is renamed and the second is deleted.
        web.Get(links(0))
        web.Post(Fields("BCAction", "Save", "Description", "Finance and control"))
        web.Get(links(1))
        web.Post(Fields("BCAction", "Delete"))
        Dim list = web.Get("GarlaTorCategories.aspx")
        Assert.Contains(">Finance and control<", list)
        Assert.DoesNotContain(">HR<", list)
    End Sub

    <Fact>
    Public Sub AnActiveMessageInItsDateWindowShowsInTheTopMenu()
        For Each m In {({"Active news", "1"}), ({"Hidden news", ""})}
            web.Get("GarlaTorMessage.aspx?BCAction=0")
            ' Both messages run from yesterday to tomorrow. Only the first one posts Active; the
            ' second leaves that field out.
            Dim f = Fields("BCAction", "Save", "Description", m(0), "Message", m(0) & " text", "StartDate", Date.Today.AddDays(-1).ToString("yyyy-MM-dd"), "EndDate", Date.Today.AddDays(1).ToString("yyyy-MM-dd"))
            If m(1) <> "" Then f("Active") = m(1)
            web.Post(f)
        Next
        ' The inactive message is still listed on the maintenance page.
        Assert.Contains("Hidden news text", web.Get("GarlaTorMessages.aspx"))
        ' The top menu carries message texts Base64-encoded in its body tag. Only the active one
        ' may appear there.
        Dim body = Regex.Match(web.Get("TopMenu.aspx"), "<body id=""BodyTopMenu""[^>]*>").Value
        Assert.Contains(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Active news text")), body)
        Assert.DoesNotContain(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Hidden news text")), body)
    End Sub

    <Fact>
    Public Sub SettingsRefuseReservedNamesAndKeepTheDelegationSwitches()
        web.Get("GarlaTorSettings.aspx")
        web.Post(Fields("Action", "1"))
        ' Three connections are posted, and each is refused. Synergy is a reserved name, Globe100
        ' is reserved for division 100, and the third has no connection string.
        web.Post(Fields("Action", "2", "ifConnName1", "Synergy", "ifConnString1", "Server=x", "ifConnName2", "Globe100", "ifConnString2", "Server=x", "ifConnName3", "NoString"))
        Assert.Equal({"Connectie 1: Naam Synergy voor connectie is gereserveerd",
                      "Connectie 2: Naam 'Globe100' voor connectie is gereserveerd voor een Globe connectie voor divisie '100'.",
                      "Connectie 3: Verplicht Connectie"}, web.Messages())
        ' The refused form keeps the posted name in its field.
        Assert.Matches("name=""ifConnName3""[^>]* value=""NoString""", web.Html)
        ' A local TDS server on port 0, assigned by the system, gives a connection string the save
        ' can accept.
        Dim sql = SqlServer.TdsServer.Start(0)
        Dim hostDatabase As String
        Try
            hostDatabase = "Server=127.0.0.1," & sql.Port & ";Database=host;User Id=sa;Password=x;"
            web.Get("GarlaTorSettings.aspx")
            web.Post(Fields("Action", "1"))
            ' Names are compared without regard to case, so 'reporting' clashes with 'Reporting'.
            web.Post(Fields("Action", "2", "ifConnName1", "Reporting", "ifConnString1", hostDatabase, "ifConnName2", "reporting", "ifConnString2", hostDatabase))
            Assert.Equal({"Naam 'reporting' reeds in gebruik."}, web.Messages())
            web.Get("GarlaTorSettings.aspx")
            web.Post(Fields("Action", "1"))
            ' One valid connection plus one delegation switch is saved without any message.
            web.Post(Fields("Action", "2", "ifConnName1", "Reporting", "ifConnString1", hostDatabase, "DelegationEnabledPersonalCard", "1"))
            Assert.Empty(web.Messages())
        Finally
            sql.Stop()
        End Try
        Dim env As New Exact.Core.Environment()
        ' The setting holds the name padded to 30 characters followed by the connection string in
        ' a form that does not show it.
        Assert.StartsWith("Reporting".PadRight(30), env.Setting(Exact.Core.SettingType.Company, "AlreTorConnection1"))
        Assert.DoesNotContain("Database=host", env.Setting(Exact.Core.SettingType.Company, "AlreTorConnection1"))
        ' Looking up the lower-case name returns the decrypted string.
        Assert.Equal(hostDatabase, New GarlaTor.General.ConnectionStringHelper().GetConnectionStringByName(env, "reporting").ConnectionString)
        Dim page = web.Get("GarlaTorSettings.aspx")
        ' Only the posted switch comes back checked.
        Assert.Matches("id=""DelegationEnabledPersonalCard""[^>]* checked", page)
        Assert.DoesNotMatch("id=""DelegationEnabledSearchResults""[^>]* checked", page)
    End Sub

    <Fact>
    Public Sub TheLicencePageListsUnlicensedModulesAndRefusesAFileThatIsNoLicence()
        Dim page = web.Get("GarlaTorLicense.aspx")
        Assert.Contains("<td >Easy List</td>", page)
        ' Without a licence, no module shows the check mark character.
        Assert.DoesNotContain("&#10004;", page)
        ' A file that is not a licence is refused, and the global licence setting stays unset.
        web.Post(New Dictionary(Of String, String), "NewLicFile", Text.Encoding.UTF8.GetBytes("no licence at all"))
        Assert.Equal({"Invalid license file."}, web.Messages())
        Assert.Null(New Exact.Core.Environment().Setting(Exact.Core.SettingType.Global, "AlreTorLicense"))
    End Sub

    <Fact>
    Public Sub TermsInitFillsTheTermTableAndSearchFindsATerm()
        Assert.Contains("value=""EN"" checked", web.Get("GarlaTorTermsInit.aspx"))
        web.Post(Fields("Languages", "EN"))
        Assert.Equal({"Updated: Terms"}, web.Messages())
        ' search opens the search page, checks that EN is preselected, and returns the page from
        ' posting one search field.
        Dim search = Function(field As String, value As String)
                         Assert.Contains("value=""EN"" checked", web.Get("GarlaTorTermsSearch.aspx"))
                         Return web.Post(Fields("Languages", "EN", field, value))
                     End Function
        ' Searches by ID or by term. Each result row shows a term and its kind.
        Assert.Contains("<td >Mandatory</td><td >Standard</td>", search("SearchID", "1795"))
        Assert.Contains("<td >Easy menu</td><td >Customized</td>", search("SearchTerm", "menu"))
        Assert.Contains("<td >Terms (customized)</td><td >Custom solution</td>", search("SearchID", "990"))
        Assert.Contains("<td >Project code</td><td >Request field</td>", search("SearchID", "60001"))
    End Sub

    <Fact>
    Public Sub ImpersonationIsOfferedOnOtherEmployeesAndStartedByTheDelegationPage()
        ' Card 2 links to the delegation page, card 3 shows the button disabled, and card 1 shows
        ' no button.
        Assert.Contains("SysDelegation.aspx?Action=3&amp;_ID=2", web.Get("HRMResourceCard.aspx?ID=2"))
        Assert.Matches("id=""btnGarlaTorImpersonateEmployee""[^>]* disabled", web.Get("HRMResourceCard.aspx?ID=3"))
        Assert.DoesNotContain("btnGarlaTorImpersonateEmployee", web.Get("HRMResourceCard.aspx?ID=1"))
        Assert.Contains("href=""SysDelegation.aspx?Action=3&amp;_ID=2""", web.Get("HRMResourceSearch.aspx"))
        ' The links' tooltip script runs on the host's jQuery, which the page loads before it.
        Dim jquery = Regex.Match(web.Html, "<script src=""/([^""]*jquery[^""]*)""")
        ' The jQuery script tag must start after position 0 and no later than the tooltip script's
        ' first use. If that use is missing, the range check fails.
        Assert.InRange(jquery.Index, 1, web.Html.IndexOf("$(""a[href^='SysDelegation.aspx']"").each("))
        Assert.StartsWith("/*! jQuery v1.10.2", IO.File.ReadAllText(IO.Path.Combine(HostSession.WebRoot, jquery.Groups(1).Value)))
        ' The search page links employee 2 only.
        Assert.DoesNotContain("_ID=3", web.Html)
        ' Action 3 assumes the resource when the page loads. Action 2 opens the page without doing
        ' so.
        Assert.Contains("SysSet('_ID', '2'); AssumeResourceHandler('_ID');", web.Get("SysDelegation.aspx?Action=3&_ID=2"))
        Assert.DoesNotContain("AssumeResourceHandler('_ID');", web.Get("SysDelegation.aspx?Action=2&_ID=2"))
        ' After employee 2 is assumed, card 3 shows no impersonate button.
        web.Post(Fields("_ID", "2", "AssumeResource", "1"))
        Assert.DoesNotContain("btnGarlaTorImpersonateEmployee", web.Get("HRMResourceCard.aspx?ID=3"))
    End Sub
End Class
