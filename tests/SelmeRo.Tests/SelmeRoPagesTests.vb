Imports System.Text.RegularExpressions
Imports SelmeRo.Synergy
Imports Xunit

''' <summary>SelmeRo's pages (006) and its extension of the host's request page (007).</summary>
Public Class SelmeRoPagesTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for each Fact, so every test gets its own
    ''' SelmeRoData and never sees rows saved by another test.
    ''' </summary>
    Private ReadOnly data As New SelmeRoData()


    ''' <summary>The fields that a browser posts from the last page (inputs, ticked boxes, chosen options), with the given ones.</summary>
    Private Shared Function Form(web As HostSession, ParamArray pairs As String()) As Dictionary(Of String, String)
        ' Later writes to the same key replace earlier ones, so the order below matters: page
        ' inputs first, then ticked boxes, then combo choices, and the given pairs last so that
        ' they override whatever the page held.
        Dim d As New Dictionary(Of String, String)
        ' The pattern needs the attributes in the order type, id, name and then value, as the host
        ' renders them; values come back HTML-encoded and are decoded so that they post as the
        ' browser would send them.
        For Each m As Match In Regex.Matches(web.Html, "<input type=""(?:text|date|hidden)"" id=""[^""]*"" name=""([^""]+)""[^>]*? value=""([^""]*)""")
            d(m.Groups(1).Value) = System.Web.HttpUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' Only boxes rendered with checked are added, and always as "1", so an unticked box is
        ' left out of the form as a browser leaves it out.
        For Each m As Match In Regex.Matches(web.Html, "<input type=""checkbox"" value=""1"" id=""[^""]*"" name=""([^""]+)""[^>]*? checked")
            d(m.Groups(1).Value) = "1"
        Next
        ' The pattern runs without Singleline, so it only finds a select whose options sit on the
        ' same line as its tag.
        For Each m As Match In Regex.Matches(web.Html, "<select id=""[^""]*"" name=""([^""]+)""[^>]*>(.*?)</select>")
            ' When no option carries selected, the inner match fails and its group value is an
            ' empty string, so the field posts as empty.
            d(m.Groups(1).Value) = Regex.Match(m.Groups(2).Value, "<option value=""([^""]*)""[^>]* selected").Groups(1).Value
        Next
        ' Fields turns the alternating name and value arguments into pairs; they are applied after
        ' the page's own values.
        For Each kv In Fields(pairs)
            d(kv.Key) = kv.Value
        Next
        Return d
    End Function

    ''' <summary>
    ''' The SelmeRo pages take the numeric HID of the Absences row, not its ID, in their HID input
    ''' fields, so tests convert with this lookup before calling a page.
    ''' </summary>
    Private Function HID(id As String) As Integer
        Return CInt(data.Value("select HID from Absences where ID = @P1", id))
    End Function

    <Fact>
    Public Sub UnlicensedThePagesAreReadOnlyAndTheRequestPageGetsItsButtonsAndListsFromTheExtension()
        Dim web As New HostSession()
        ' Each of the five SelmeRo pages must still answer 200 without a licence, show the demo
        ' notice and leave out the dossier list.
        For Each page In {"SelmeRoDossierSend", "SelmeRoDossierDelete", "SelmeRoDossierReSend", "SelmeRoDossierUpdate", "SelmeRoDossierError"}
            web.Get(page & ".aspx")
            Assert.Equal(200, web.Status)
            Assert.Contains("Demo license", web.Messages())
            Assert.DoesNotContain("id=""lvRequestDossiers""", web.Html)
        Next
        ' Without a licence the settings page renders its edit button disabled.
        Assert.Matches("id=""btnEdit""[^>]* disabled", web.Get("SelmeRoSettings.aspx"))

        ' A new request of type 301 loses the host's submit button and gets the extension's Create
        ' +Edit button instead, as the next line checks.
        Assert.DoesNotContain("id=""btnSubmit""", web.Get("WflRequest.aspx?BCAction=0&Type=301"))
        Assert.Contains(">Create +Edit</button>", web.Html)
        ' The document is stored before the save so that its ID can go into DocID on the posted
        ' form.
        Dim doc = data.NewDocument("contract.pdf", Text.Encoding.ASCII.GetBytes("%PDF-1.4"))
        ' The connection combo preselects the single stored connection, named Main.
        Assert.Contains("<option value=""" & data.ConnectionId & """ selected>Main</option>", web.Html)
        ' Saving through Form keeps every other field of the page as rendered; the answer is the
        ' saved dossier card, which now shows the signer list.
        web.Post(Form(web, "BCAction", "Save", "Description", "Lease", "DocID", doc.ToString()))
        Assert.Contains("id=""lvActSigners""", web.Html)
        Assert.Contains("<option value=""" & data.ConnectionId & """ selected>Main</option>", web.Html)
        Assert.DoesNotContain("id=""btnApprove""", web.Html)
        ' The new-signer button may carry a container prefix before its id; its onclick URL sits
        ' between encoded quotes with &amp; separators, so the captured text is HTML-decoded
        ' before it is used as a URL.
        Dim newSigner = System.Web.HttpUtility.HtmlDecode(Regex.Match(web.Html, "id=""(?:\w+_)?btnActSignNewSigner""[^>]*location.href=&#39;([^&]*(?:&amp;[^&]*)*?)&#39;").Groups(1).Value)
        Assert.Contains("RelatedRequestID=", newSigner)

        web.Get(newSigner)
        ' The new signer page opens with a yes/no combo already set to Yes (value 1).
        Assert.Contains("<option value=""1"" selected>Yes</option>", web.Html)
        ' FreeTextField_02 and FreeTextField_03 give the signer a name and an e-mail address,
        ' which is enough for the save to pass without messages.
        web.Post(Form(web, "BCAction", "Save", "FreeTextField_02", "Ann", "FreeTextField_03", "ann@example.com"))
        Assert.Empty(web.Messages())
        Assert.DoesNotContain("id=""btnDelete""", web.Html)
        ' Signer rows are type 302 and point back to their dossier through RelatedRequestID; this
        ' test has made just one signer, so the first value is its dossier.
        Dim dossierID = CStr(data.Value("select RelatedRequestID from Absences where Type = 302", Nothing))
        Assert.Contains("<td >ann@example.com</td>", web.Get("WflRequest.aspx?BCAction=1&ID=" & dossierID))
        Assert.Contains("id=""btnActSignReadyToSend""", web.Html)
        ' Ticking FreeBoolField_01 runs the dossier validation that the rules tests exercise and
        ' marks the dossier as ready; the database read below confirms that it was stored.
        web.Post(Form(web, "BCAction", "Save", "FreeBoolField_01", "1"))
        Assert.Empty(web.Messages())
        Assert.True(CBool(data.Value("select FreeBoolField_01 from Absences where ID = @P1", dossierID)))

        ' PageCode opens the page class in process and calls its method directly, so sending works
        ' here even though the HTTP pages above were read-only.
        Dim send = PageCode.Open(Of SelmeRoDossierSend)(data.Env)
        CType(PageCode.Get(send, "SendHID"), Exact.Web.UI.Controls.InputField).Value = HID(dossierID)
        PageCode.Call(send, "SendDossier")
        ' The send reports exactly one message, the confirmation.
        Assert.Equal({"Dossier is verzonden!"}, PageCode.Messages(send))
        ' Once the dossier is sent, its card shows the resend button disabled and the log list
        ' holds the service's invitation_sent action.
        Assert.Matches("id=""btnActSignResend""[^>]* disabled", web.Get("WflRequest.aspx?BCAction=1&ID=" & dossierID))
        Assert.Matches("id=""lvActLog"".*invitation_sent", web.Html)
    End Sub

    <Fact>
    Public Sub BehindTheCheckThePagesRefreshRemindCancelAndListTheFailedSends()
        ' The dossier is marked ready before sending, which the send requires.
        Dim id = data.NewDossier("Lease", "ann@example.com")
        data.Save(id, "FreeBoolField_01", True)
        Dim send = PageCode.Open(Of SelmeRoDossierSend)(data.Env)
        CType(PageCode.Get(send, "SendHID"), Exact.Web.UI.Controls.InputField).Value = HID(id)
        PageCode.Call(send, "SendDossier")

        ' The reminder page reads its own HID field, and its confirmation message quotes that HID.
        Dim remind = PageCode.Open(Of SelmeRoDossierReSend)(data.Env)
        CType(PageCode.Get(remind, "ResendHID"), Exact.Web.UI.Controls.InputField).Value = HID(id)
        PageCode.Call(remind, "ReSendDossier")
        Assert.Contains($"De herinnering voor dossier {HID(id)} is verzonden!", PageCode.Messages(remind))
        ' The last request on the test e-signing server is this dossier, and the reminder shows up
        ' in its progress actions.
        Dim sent = SelmeRoData.ESign.Server.SignRequests.Last()
        Assert.Contains("reminder_sent", sent.Progress.Select(Function(p) p.Action))

        ' Signing at the server first lets the refresh report a completed dossier, and the refresh
        ' then writes Status 4 on the dossier row.
        SelmeRoData.ESign.Sign("ann@example.com")
        Dim refresh = PageCode.Open(Of SelmeRoDossierUpdate)(data.Env)
        CType(PageCode.Get(refresh, "UpdateHID"), Exact.Web.UI.Controls.InputField).Value = HID(id)
        PageCode.Call(refresh, "UpdateDossier")
        Assert.Equal({$"Dossier {HID(id)} is bijgewerkt!", "Status: completed", "Ondertekenaar: ann (ann@example.com). Status: mail_signed_doc_to_signer_sent"}, PageCode.Messages(refresh))
        Assert.Equal(4, data.Value("select Status from Absences where ID = @P1", id))

        Dim other = data.NewDossier("Loan", "bob@example.com")
        data.Save(other, "FreeBoolField_01", True)
        ' The same send page object is reused for a second dossier by setting a new HID before
        ' calling it again.
        CType(PageCode.Get(send, "SendHID"), Exact.Web.UI.Controls.InputField).Value = HID(other)
        PageCode.Call(send, "SendDossier")
        Dim remove = PageCode.Open(Of SelmeRoDossierDelete)(data.Env)
        CType(PageCode.Get(remove, "DeleteHID"), Exact.Web.UI.Controls.InputField).Value = HID(other)
        ' CancelFirst set to 1 makes the delete cancel the request at the service before it
        ' removes it.
        CType(PageCode.Get(remove, "CancelFirst"), Exact.Web.UI.Controls.InputField).Value = 1
        ' The reference is taken before the delete because the delete removes the request from the
        ' server's list, and its Status is still checked afterwards.
        Dim loan = SelmeRoData.ESign.Server.SignRequests.Last()
        PageCode.Call(remove, "DeleteDossier")
        Assert.Equal($"Dossier {HID(other)} is verwijderd!", PageCode.Messages(remove).Single())
        Assert.Equal("canceled", loan.Status)
        Assert.DoesNotContain(loan, SelmeRoData.ESign.Server.SignRequests)
        ' The query covers the dossier and its signer row; FirstColumn returns one value per row,
        ' and both end with status 2.
        Assert.Equal({2, 2}, CType(data.Env.Connection.QueryUnsecure("select Status from Absences where ID = @P1 or RelatedRequestID = @P1", other, Exact.Data.EDLQueryOptions.FirstColumn), Object()).Cast(Of Integer).ToArray())

        ' An error-type request is stored directly; employee 2's full name is what the failure
        ' list shows in its last column.
        data.Save(Nothing, "Type", SelmeRoData.Error, "Description", "Error: Loan", "RequestComments", "Validation errors", "EmployeeID", 2)
        Dim failures = PageCode.Open(Of SelmeRoDossierError)(data.Env)
        ' Page_Load is called by hand with no sender; ReadOnly is then forced off and the list
        ' made visible because an unlicensed load hides it, as the first test showed.
        PageCode.Call(failures, "Page_Load", Nothing, EventArgs.Empty)
        PageCode.Set(failures, "ReadOnly", False)
        Dim list = CType(PageCode.Get(failures, "lvRequestDossiers"), Exact.Web.UI.Controls.ListView)
        list.Visible = True
        PageCode.Call(failures, "RequestDossiers_OnGetData")
        ' Each failure row shows the description, the comments and the employee, in that order.
        Assert.Contains("<td >Error: Loan</td><td >Validation errors</td><td >Ann Example</td>", PageCode.Render(list))
    End Sub

    <Fact>
    Public Sub BehindTheCheckTheSettingsAreSavedWithTheProxyPasswordEncryptedAndReadBack()
        Dim page = PageCode.Open(Of SelmeRoSettings)(data.Env)
        ' AllowEditSettings and Action 1 put the page into edit mode; LoadConnections(True) then
        ' yields the stored connection plus a second row that becomes a new connection, as the
        ' name check further down shows.
        PageCode.Set(page, "AllowEditSettings", True)
        CType(PageCode.Get(page, "Action"), Exact.Web.UI.Controls.InputField).Value = 1
        PageCode.Call(page, "LoadConnections", True)
        Dim rows = CType(PageCode.Get(page, "Connections"), IList)
        PageCode.Set(rows(1), "Name", "Second")
        PageCode.Set(rows(1), "ClientId", 8)
        PageCode.Set(rows(1), "Secret", "other")
        ' Each pair names a control and the value to give it; an empty string becomes Nothing, so
        ' ifProxyCurrentUser ends up cleared and the user name and password are used.
        For Each f In {({"RequestTypesDossier", "301"}), ({"RequestTypeSigner", "302"}), ({"RequestTypeError", "303"}), ({"ifUseProxy", "1"}), ({"ifProxyAddress", "http://127.0.0.1:3128"}), ({"ifProxyCurrentUser", ""}), ({"ifProxyUserName", "proxyuser"}), ({"ifProxyUserPassword", "s3cret"})}
            CType(PageCode.Get(page, f(0)), Exact.Web.UI.Controls.BaseValidatedControl).Value = If(f(1) = "", Nothing, f(1))
        Next
        ' The page's own messages serve as the failure text if validation refuses.
        Assert.True(CBool(PageCode.Call(page, "ValidateSettings")), String.Join("; ", PageCode.Messages(page)))
        PageCode.Call(page, "SaveSettings")

        ' The company setting holds the password in a changed form, and decrypting it needs the
        ' proxy user name as well as the stored text.
        Dim stored = CStr(data.Env.Setting(Exact.Core.SettingType.Company, "AlreTorSelmeRoProxyPass"))
        Assert.NotEqual("s3cret", stored)
        Assert.Equal("s3cret", SelmeRo.Synergy.General.Settings.DecryptProxyPassword(data.Env, "proxyuser", stored))
        ' Ordering by Name makes the expected list independent of the order in which the rows were
        ' inserted.
        Assert.Equal({"Main", "Second"}, CType(data.Env.Connection.QueryUnsecure("select Name from SelmeRoConnections order by Name", Nothing, Exact.Data.EDLQueryOptions.FirstColumn), Object()).Cast(Of String).ToArray())

        Dim again = PageCode.Open(Of SelmeRoSettings)(data.Env)
        ' Action 0 opens the settings for viewing; the stored password comes back masked, starting
        ' with asterisks, instead of in plain text.
        CType(PageCode.Get(again, "Action"), Exact.Web.UI.Controls.InputField).Value = 0
        PageCode.Call(again, "LoadSettings")
        Assert.Equal("302", CStr(CType(PageCode.Get(again, "RequestTypeSigner"), Exact.Web.UI.Controls.ComboBox).Value))
        Assert.Equal("proxyuser", CType(PageCode.Get(again, "ifProxyUserName"), Exact.Web.UI.Controls.InputField).Value)
        Assert.StartsWith("*****", CStr(CType(PageCode.Get(again, "ifProxyUserPassword"), Exact.Web.UI.Controls.InputField).Value))
        Assert.Equal("http://127.0.0.1:3128", SelmeRo.Synergy.General.Settings.GetProxySettings(data.Env).Address)
    End Sub

    <Fact>
    Public Sub TheLogViewerListsTheSentDossiersWithItsFilters()
        ' Each dossier is sent through its own send page, so the log holds one row per title.
        For Each title In {"Lease", "Loan"}
            Dim id = data.NewDossier(title, title.ToLower() & "@example.com")
            data.Save(id, "FreeBoolField_01", True)
            Dim send = PageCode.Open(Of SelmeRoDossierSend)(data.Env)
            CType(PageCode.Get(send, "SendHID"), Exact.Web.UI.Controls.InputField).Value = HID(id)
            PageCode.Call(send, "SendDossier")
        Next
        ' Marking only the Loan log row completed gives the Result filter one completed row and
        ' one open row.
        data.Env.Connection.ExecUnsecure("update SelmeRoLog set IsCompleted = 1 where RequestDescription = 'Loan'")
        Dim web As New HostSession()
        Dim page = web.Get("SelmeRoDossierLogViewer.aspx")
        Assert.Contains("<td >Lease</td>", page)
        Assert.Contains("<td >Loan</td>", page)
        ' Result 1 keeps the completed rows only, so only Loan remains.
        web.Post(Fields("Result", "1"))
        Assert.DoesNotContain("<td >Lease</td>", web.Html)
        Assert.Contains("<td >Loan</td>", web.Html)
        ' Clearing Result and searching "eas" with DescriptionOptions 1 finds the text inside
        ' Lease, not only at its start, while Loan does not contain it.
        web.Post(Fields("Result", "", "Description", "eas", "DescriptionOptions", "1"))
        Assert.Contains("<td >Lease</td>", web.Html)
        Assert.DoesNotContain("<td >Loan</td>", web.Html)

        ' Deleting the Loan dossier on the host's card leaves its log row in place, and the viewer
        ' then marks that row as a request that cannot be found.
        web.Get("WflRequest.aspx?BCAction=1&ID=" & CStr(data.Value("select ID from Absences where Description = 'Loan' and Type = 301")))
        web.Post(Form(web, "BCAction", "Delete"))
        Assert.Matches("The request cannot be found.*<td >Loan</td>", web.Get("SelmeRoDossierLogViewer.aspx"))
    End Sub

    <Fact>
    Public Sub ADocumentApprovedOnTheHostsDocumentPageIsSentOverTheRightSecretOnly()
        Dim web As New HostSession()
        web.Get("DocDocumentEdit.aspx")
        ' The document is posted as a multipart form, with the PDF file under the field name File.
        web.Post(Fields("BCAction", "Save", "Type", "2", "Subject", "Lease", "Status", "30"), "File", Text.Encoding.ASCII.GetBytes("%PDF-1.4 Lease"), "lease.pdf")
        Dim doc = CStr(data.Value("select ID from BacoDiscussions where Subject = 'Lease'"))
        ' A connection ID of its own: the client helper keeps each connection's client for the process.
        data.Env.Connection.ExecUnsecure("insert into SelmeRoConnections (ID, Name, ClientId, Secret) values (15, 'Wrong', 7, 'wrong')")
        ' FreeIntField_05 holds the dossier's connection ID; it first points at the connection
        ' with the wrong secret.
        Dim id = data.Save(Nothing, "Type", SelmeRoData.Dossier, "Description", "Lease", "DocumentID", doc, "FreeIntField_01", 0, "FreeIntField_02", 2, "FreeTextField_02", "1", "FreeIntField_05", 15, "FreeBoolField_01", False)
        data.NewSigner(id, "ann@example.com")
        data.Save(id, "FreeBoolField_01", True)

        Dim send = PageCode.Open(Of SelmeRoDossierSend)(data.Env)
        CType(PageCode.Get(send, "SendHID"), Exact.Web.UI.Controls.InputField).Value = HID(id)
        PageCode.Call(send, "SendDossier")
        ' The service's refusal reaches the page's messages, and the dossier's Status stays 0.
        Assert.Contains(PageCode.Messages(send), Function(m) m.Contains("Unauthenticated."))
        Assert.Equal(0, data.Value("select Status from Absences where ID = @P1", id))

        ' Pointing the dossier at the test's own connection is enough for the same page to send
        ' it, carrying the uploaded file's name to the service.
        data.Save(id, "FreeIntField_05", data.ConnectionId)
        CType(PageCode.Get(send, "SendHID"), Exact.Web.UI.Controls.InputField).Value = HID(id)
        PageCode.Call(send, "SendDossier")
        Assert.Contains("Dossier is verzonden!", PageCode.Messages(send))
        Assert.Equal("lease.pdf", SelmeRoData.ESign.Server.SignRequests.Last().Documents.Single().FileName)
    End Sub
End Class
