Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>QuavaVan's pages and the rules that they set up, run by the host on a fresh database, unlicensed (demo mode).</summary>
Public Class QuavaVanPagesTests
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
    Public Sub TheListFiltersByPageAndTheAdminSwitchesARuleOff()
        ' The first rule takes the default page. The second is tied to the employee page with
        ' timing D.
        NewRule(web, "Description", "On save", "Message", "Refused")
        NewRule(web, "Description", "On the card", "PageID", EmployeePage, "MessageTiming", "D", "Message", "Shown")
        Dim list = web.Get("QuavaVanVerifications.aspx")
        Assert.Contains(">On save<", list)
        Assert.Contains(">On the card<", list)
        ' Filtering by the employee page hides the rule on the default page.
        web.Post(Fields("FilterPage", EmployeePage))
        Assert.DoesNotContain(">On save<", web.Html)
        ' The filtered list must hold exactly one ChangeActiveState link, the one for the card
        ' rule.
        Dim id = Values(web.Html, "ChangeActiveState\('([0-9a-f-]+)'\)").Single()
        ' The filter is posted again together with ChangeState, so the list stays filtered while
        ' the rule is switched off.
        web.Post(Fields("FilterPage", EmployeePage, "ChangeState", id))
        Assert.False(CBool(Query("select Active from QuavaVanVerifications where Description = 'On the card'").Single()))
        ' The filter is remembered: a fresh GET still has Employee selected.
        Assert.Contains("selected>Employee<", web.Get("QuavaVanVerifications.aspx"))
    End Sub

    <Fact>
    Public Sub TheCardRefusesAMessageRuleWithoutMessageAndCopiesARuleInactive()
        ' A message rule without a Message is refused.
        NewRule(web, "Description", "Long trips")
        Assert.Contains("Mandatory: Message", web.Messages())
        NewRule(web, "Description", "Long trips", "Message", "Too long")
        Dim id = Query("select ID from QuavaVanVerifications").Single()
        For i = 1 To 2
            web.Get("QuavaVanVerification.aspx?BCAction=1&ID=" & CStr(id))
            ' BCAction 7 with MakeCopy copies the rule. The first copy gets " (Copy)" and the
            ' second " (Copy 1)"; both copies are inactive, while the original stays active.
            web.Post(Fields("BCAction", "7", "MakeCopy", "1"))
        Next
        Assert.Equal({"Long trips/1", "Long trips (Copy 1)/0", "Long trips (Copy)/0"}, Query("select concat(Description, '/', Active) from QuavaVanVerifications order by Description").Cast(Of String))
    End Sub
    <Fact>
    Public Sub AMessageRuleBlocksTheSaveOfARequestAndAnotherShowsOnTheEmployeeCard()
        ' @Description in both the criteria and the message is filled from the request being
        ' saved.
        NewRule(web, "Description", "Blocked requests", "Criteria", "@Description = 'Blocked'", "Message", "Request @Description refused")
        SaveRequest(web, "Blocked")
        ' In demo mode the message is prefixed, and the blocked request is not saved, so only
        ' "Fine" is stored.
        Assert.Equal({"Easy Verify Demo Mode - Request Blocked refused"}, web.Messages())
        SaveRequest(web, "Fine")
        Assert.Empty(web.Messages())
        Assert.Equal({"Fine"}, Query("select Description from Absences").Cast(Of String))
        NewRule(web, "Description", "Ann", "PageID", EmployeePage, "MessageTiming", "D", "MessageType", "I", "Criteria", "@fullname like 'Ann%'", "Message", "Mind @fullname")
        ' The message element is moved in front of the picture section by script.
        Assert.Contains("$('#errmsgEasyVerify1').insertBefore($('#csPicture'));", web.Get("HRMResourceCard.aspx?ID=2"))
        Assert.Contains("Easy Verify Demo Mode - Mind Ann Example", web.Messages())
        web.Get("HRMResourceCard.aspx?ID=3")
        Assert.DoesNotContain("errmsgEasyVerify", web.Html)
    End Sub

    <Fact>
    Public Sub AnN8nRulePostsTheSavedRequestToItsWebhookWithTheConnectionsHeader()
        ' Webhook server on port 0, assigned by the system, that records each request along with
        ' its X-Key header.
        Dim hook = Global.N8n.WebhookServer.Start(0, "X-Key", "secret")
        Try
            web.Get("QuavaVanSettings.ascx")
            web.Post(Fields("Action", "1"))
            web.Post(Fields("Action", "2", "Disable", "1", "N8nEnabled", "1", "N8nTimeout", "10", "N8nName1", "Local", "N8nUrl1", "http://127.0.0.1:" & hook.Port & "/", "N8nHeaderName1", "X-Key", "N8nHeaderValue1", "secret"))
            ' Licence and contact messages are ignored; any other message fails the save.
            Assert.Empty(web.Messages().Where(Function(m) Not m.Contains("licen") AndAlso Not m.Contains("contact")))
            ' @ID is sent as a quoted string although the template has no quotes around it.
            ' @Description goes inside the template's own quotes, and @_Description_Changed gives
            ' 1 for a new request.
            NewRule(web, "Description", "To n8n", "Action", "N", "N8nConnection", "Local", "N8nPath", "webhook/request", "N8nBody", "{""id"": @ID, ""description"": ""@Description"", ""changed"": @_Description_Changed}")
            SaveRequest(web, "Trip to Delft")
            Assert.Empty(web.Messages())
            Dim id = CStr(Query("select ID from Absences").Single())
            ' There must be exactly one call, to the connection URL plus N8nPath, with the filled
            ' body.
            Assert.Equal({"/webhook/request {""id"": """ & id & """, ""description"": ""Trip to Delft"", ""changed"": 1}"}, hook.Received.Select(Function(r) r.Path & " " & r.Body))
            Assert.Equal("secret", hook.Received.Single().Headers("X-Key"))
        Finally
            hook.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AProcedureRuleChangesTheSavedRequestThroughItsWorkTable()
        web.Get("QuavaVanTable.aspx")
        ' Creates the work table for the Request component, named _AlreTor_Request.
        web.Post(Fields("Action", "1", "ComponentName", "Request"))
        Assert.Contains("Created _AlreTor_Request", web.Messages())
        Assert.Contains(">_AlreTor_Request<", web.Get("QuavaVanTables.aspx"))
        ' The procedure writes a comment row for the request into the work table, with _BCAction 1
        ' and the session ID. The rule then carries that row over to the saved request.
        Call New Exact.Core.Environment().Connection.ExecUnsecure("create procedure dbo.spCheckRequest @ID uniqueidentifier, @SessionID uniqueidentifier as insert into _AlreTor_Request (ID, RequestComments, _BCAction, _Session) values (@ID, concat('Checked: ', (select Description from Absences where ID = @ID)), 1, @SessionID);")
        ' The rule form is posted three times. The first post fills the procedure list, the second
        ' picks the procedure so that its parameters show, and the third saves.
        Dim rule = Fields("Description", "Check requests", "PageID", RequestPage, "Action", "T", "MessageTiming", "S", "Connection", "Synergy", "SortOrder", "0", "Active", "1", "Criteria", "@RequestComments is null")
        web.Get("QuavaVanVerification.aspx?BCAction=0")
        web.Post(rule)
        rule("ActionDetails") = Values(web.Html, "<option value=""(\d+)"">dbo.spCheckRequest<").Single()
        web.Post(rule)
        ' Param2, the @SessionID parameter, comes prefilled with @_SessionID.
        Assert.Equal({"@_SessionID"}, Values(web.Html, "id=""Param2""[^>]*value=""([^""]*)"""))
        For Each kv In Fields("BCAction", "Save", "Param1", "@ID", "Param2", "@_SessionID", "ExecuteTables", "_AlreTor_Request")
            rule(kv.Key) = kv.Value
        Next
        web.Post(rule)
        SaveRequest(web, "Trip to Delft")
        Assert.Empty(web.Messages())
        ' The criteria '@RequestComments is null' hold for the new request, so the procedure runs.
        ' Its comment reaches the request, and the work-table row ends with _Status 1.
        Assert.Equal({"Checked: Trip to Delft"}, Query("select RequestComments from Absences").Cast(Of String))
        Assert.Equal({1}, Query("select _Status from _AlreTor_Request").Select(Function(v) CInt(v)))
        ' On a page that is no maintenance screen, the rule shows its table again when it is opened.
        rule("Description") = "Check employees"
        rule("PageID") = EmployeePage
        web.Get("QuavaVanVerification.aspx?BCAction=0")
        web.Post(rule)
        web.Get("QuavaVanVerification.aspx?BCAction=1&ID=" & CStr(Query("select ID from QuavaVanVerifications where Description = 'Check employees'").Single()))
        Assert.Matches("<option value=""_AlreTor_Request"" selected>", web.Html)
    End Sub
    <Fact>
    Public Sub TwoExportedRulesImportUnderTheChosenConnectionWithTheirCategory()
        Dim env As New Exact.Core.Environment()
        ' Creates the Travel category and returns its ID. The "B" format puts braces around the ID
        ' for the form.
        Dim category = GarlaTor.General.Queries.CategoriesImport.EnsureCategory(env, Guid.NewGuid(), "Travel")
        NewRule(web, "Description", "Blocked", "CategoryID", category.ToString("B"), "Criteria", "@Description = 'Blocked'", "Message", "No")
        NewRule(web, "Description", "Ann", "PageID", EmployeePage, "MessageTiming", "D", "Message", "Mind")
        web.Get("QuavaVanExport.aspx")
        ' The name of the tick field. Every rule ID is posted under this one name.
        Dim check = Regex.Match(web.Html, "name=""([^""]*cCheck)"" value=").Groups(1).Value
        PostRepeated(web, {"DoExport", "1"}.Concat(Values(web.Html, "name=""[^""]*cCheck"" value=""([^""]+)""").SelectMany(Function(id) {check, id})).ToArray())
        ' The harness's request thread goes on after Response.End, so the page follows the file.
        Dim file = web.Html.Substring(0, web.Html.IndexOf("</ExportImport>") + "</ExportImport>".Length)
        ' One Verification element per exported rule.
        Assert.Equal(2, Regex.Matches(file, "<Verification>").Count)

        ' A second fresh database receives the import, while the exported file stays in memory.
        HostSession.FreshDatabase()
        Dim other As New HostSession()
        Dim helper As New GarlaTor.General.ConnectionStringHelper()
        Dim otherEnv As New Exact.Core.Environment()
        ' Connection 1 is stored as the name padded to 30 characters followed by the encrypted
        ' string.
        otherEnv.Setting(Exact.Core.SettingType.Custom, "AlreTorConnection1") = "Reporting".PadRight(30) & helper.EncryptConnectionString("Server=127.0.0.1,1;Database=host;", "Reporting")
        other.Get("Import.aspx")
        other.Post(New Dictionary(Of String, String), "FileAttachment", Text.Encoding.UTF8.GetBytes(file))
        check = Regex.Match(other.Html, "name=""([^""]*cCheck)"" value=").Groups(1).Value
        Dim checks = Values(other.Html, "name=""[^""]*cCheck"" value=""([^""]+)""")
        Assert.Equal(2, checks.Count)
        ' Every rule is ticked, and every UseConn select is set to Reporting.
        PostRepeated(other, checks.SelectMany(Function(id) {check, id}).Concat(Values(other.Html, "<select name=""(UseConn\w+)""").SelectMany(Function(n) {n, "Reporting"})).ToArray())
        Assert.Equal({"Ann/Reporting", "Blocked/Reporting"}, Query("select concat(Description, '/', Connection) from QuavaVanVerifications order by Description").Cast(Of String))
        ' The rule's category is recreated in the new database by its description.
        Assert.Equal({"Travel"}, Query("select c.Description from GarlaTorCategories c inner join QuavaVanVerifications v on v.CategoryID = c.ID").Cast(Of String))
    End Sub

    <Fact>
    Public Sub AFileSavedWithAByteOrderMarkIsReadForImport()
        ' A minimal file with one verification holding only an ID and a description.
        Dim file = "<ExportImport><Verifications><Verification><ID>" & Guid.NewGuid().ToString() & "</ID><Description>Blocked</Description></Verification></Verifications></ExportImport>"
        web.Get("Import.aspx")
        ' Encoding.UTF8 has a non-empty preamble, so the byte order mark comes before the XML.
        web.Post(New Dictionary(Of String, String), "FileAttachment", Text.Encoding.UTF8.GetPreamble().Concat(Text.Encoding.UTF8.GetBytes(file)).ToArray())
        Assert.Single(Values(web.Html, "name=""[^""]*cCheck"" value=""([^""]+)"""))
    End Sub

    <Fact>
    Public Sub TheListShowsARuleWhosePageIsNotKnown()
        NewRule(web, "Description", "Elsewhere", "Message", "Shown")
        ' Every rule gets a random page ID, and the list must still show the rule.
        Call New Exact.Core.Environment().Connection.ExecUnsecure("update QuavaVanVerifications set PageID = @P1", Guid.NewGuid())
        Assert.Contains(">Elsewhere<", web.Get("QuavaVanVerifications.aspx"))
    End Sub

    <Fact>
    Public Sub TheOrbisServerIsKeptEncryptedTestedAndAnOrbisRuleQueuesItsTaskOnSave()
        ' Task server store under App_Data/orbis with a random name. The file name without .xml is
        ' what the settings use as the server.
        Dim store = IO.Path.Combine(HostSession.WebRoot, "App_Data", "orbis", "test-" & Guid.NewGuid().ToString("N") & ".xml")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(store))
        ' One Requests folder holding task 7 with two variables, and an Invoices subfolder inside
        ' it.
        IO.File.WriteAllText(store, "<TaskServer><User Name=""bpa"" Password=""pw"" /><Folder Name=""Requests""><Task ID=""7"" Name=""Archive request"" Disabled=""false""><Variable Name=""Request"" Value="""" Flags=""1"" /><Variable Name=""Result"" Value="""" Flags=""2"" /></Task><Folder Name=""Invoices"" /></Folder></TaskServer>")
        Dim server = IO.Path.GetFileNameWithoutExtension(store)
        Try
            web.Get("QuavaVanSettings.ascx")
            Assert.Contains("CREATE ASSEMBLY QuavaVanRegExFunctions", web.Html)
            web.Post(Fields("Action", "1"))
            ' A wrong password is refused with a login message. The right one saves the server
            ' name in encrypted form.
            web.Post(Fields("Action", "2", "Disable", "1", "OrbisEnabled", "1", "OrbisServer", server, "OrbisUser", "bpa", "OrbisPass", "wrong"))
            Assert.Contains("Login failed for user bpa", String.Join(" ", web.Messages()))
            web.Post(Fields("Action", "2", "Disable", "1", "OrbisEnabled", "1", "OrbisServer", server, "OrbisUser", "bpa", "OrbisPass", "pw"))
            Dim stored = CStr(New Exact.Core.Environment().Setting(Exact.Core.SettingType.Solution, "QuavaVanOrbisServer"))
            Assert.NotEqual(server, stored)
            Assert.Equal(server, QuavaVan.General.OrbisHelper.DecryptOrbisValue(stored))

            ' ActionDetails 7 is the task's ID in the store.
            Dim rule = Fields("Description", "Archive", "PageID", RequestPage, "Action", "O", "MessageTiming", "S", "Connection", "Synergy", "SortOrder", "0", "Active", "1", "ActionDetails", "7")
            web.Get("QuavaVanVerification.aspx?BCAction=0")
            web.Post(rule)
            Assert.Contains(">Archive request<", web.Html)
            ' Folders show as disabled options, and a nested folder shows its path.
            Assert.Contains("<option disabled>Requests</option>", web.Html)
            Assert.Contains("<option disabled>Requests / Invoices</option>", web.Html)
            ' Only one parameter input is offered for this task.
            Assert.Equal({"Param1"}, Values(web.Html, "<input type=""text"" id=""(Param\d)"""))
            ' Its insert icon comes from the host's images.
            Dim icon As New HostSession()
            ' The icon URL is fetched in a separate session and must answer 200.
            icon.Get(Values(web.Html, "id=""imgParam1"" src=""([^""]*)""").Single())
            Assert.Equal(200, icon.Status)
            rule("BCAction") = "Save"
            rule("Param1") = "@Description"
            web.Post(rule)
            ' The saved rule opens with its stored parameters.
            Assert.Equal({"@Description"}, Values(web.Html, "id=""Param1""[^>]*value=""([^""]*)"""))
            ' Saving a request queues a run of task 7 in the store, with Request filled from the
            ' description.
            SaveRequest(web, "Trip to Delft")
            Assert.Contains("<Run Task=""7"" Type=""Queue""", IO.File.ReadAllText(store))
            Assert.Contains("<Variable Name=""Request"" Value=""Trip to Delft"" />", IO.File.ReadAllText(store))
        Finally
            IO.File.Delete(store)
        End Try
    End Sub

    <Fact>
    Public Sub ThePropertyPickerListsTheComponentsPropsAndTheCategoryPagesOpenGarlaTors()
        Dim picker = web.Get("QuavaVanInsertProp.aspx?PageID=" & RequestPage & "&Action=T")
        ' For Action T on the request page the picker lists properties, their change and
        ' previous-value forms, _CurrentUser and _SessionID. Both sides are sorted, so the order
        ' on the page does not matter.
        Assert.Equal({"Description", "FreeTextField_03", "RequestComments", "_RequestComments_Changed = 1", "_Description_Changed = 1", "Prev_Description", "Prev_RequestComments", "_CurrentUser", "_SessionID"}.OrderBy(Function(x) x), Values(picker, "data-key=""([^""]+)""").OrderBy(Function(x) x))
        ' The category pages open with Easy titles.
        Assert.Contains("<title>Easy - Categories", web.Get("QuavaVanCategories.aspx"))
        Assert.Contains("Easy - Category", web.Get("QuavaVanCategory.aspx"))
    End Sub
End Class
