Imports System.Text.RegularExpressions
Imports GarlaLix.General
Imports Xunit

''' <summary>GarlaLix's jobs and the rules they rest on, on a fresh database with the Graph replacement.</summary>
Public Class GarlaLixTests
    Implements IDisposable

    ''' <summary>
    ''' The port is random in 20000 to 29999, because the upper bound of Next is exclusive. The
    ''' field is Shared, so it is picked once and reused by every test of the class.
    ''' </summary>
    Private Shared ReadOnly Port As Integer = New Random().Next(20000, 30000)
    ''' <summary>
    ''' Local Graph server with one tenant, one app credential and one mailbox. The tests fetch
    ''' tokens from it and read and change its events directly.
    ''' </summary>
    Private ReadOnly graph As New Graph.GraphServer(Port, "contoso", "app1", "s3cret", {"ann@example.com"})
    Private ReadOnly env As Exact.Core.Environment

    ''' <summary>
    ''' Runs in order: reset the database, start the server, point the job's Graph and login URLs at
    ''' it, and mark employee 2 through freefield16. Then register request type 101 and save the
    ''' calendar credentials through the query class. xUnit runs this before every test.
    ''' </summary>
    Public Sub New()
        HostSession.FreshDatabase()
        graph.Start()
        env = New Exact.Core.Environment()
        env.Setting(Exact.Core.SettingType.System, "GarlaLixGraphUrl") = graph.BaseUrl
        env.Setting(Exact.Core.SettingType.System, "GarlaLixLoginUrl") = graph.BaseUrl
        env.Setting(Exact.Core.SettingType.System, "GarlaLixUsersFreeFieldCalendar") = "1"
        env.Setting(Exact.Core.SettingType.System, "GarlaLixCalendarSince") = Date.Today
        env.Connection.ExecUnsecure("update humres set freefield16 = 1 where res_id = 2")
        ' Type 101 is the request type that NewRequest saves.
        env.Connection.ExecUnsecure("insert into GarlaLixRequestTypes (LinkID, UseType, ShowAs) values (101, 1, 'B')")
        Dim q As New Queries.ConnectionQuery(env, env.Connection)
        q.SaveConnectionInfoCalendar(New Models.Settings.ConnectionInfo With {.TenantId = "contoso", .ClientId = "app1", .ClientSecret = "s3cret"})
    End Sub

    ''' <summary>
    ''' xUnit disposes each test's instance, so the server is stopped after every test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        graph.Stop()
    End Sub

    ''' <summary>
    ''' Saves a one-hour request of type 101 for employee 2, two days ahead from 10:00 to 11:00. It
    ''' returns the request ID as text. A failed update fails the test and shows the component's
    ''' errors.
    ''' </summary>
    Private Function NewRequest(description As String) As String
        Dim bc As New Exact.Repository.BusinessComponent(env, "Request")
        bc.AddNew("Type", 101)
        bc.Prop("EmployeeID").Value = 2
        bc.Prop("Description").Value = description
        bc.Prop("StartDate").Value = Date.Today.AddDays(2).AddHours(10)
        bc.Prop("EndDate").Value = Date.Today.AddDays(2).AddHours(11)
        Assert.True(bc.Update(), String.Join(", ", bc.Errors))
        Return CStr(bc.Prop("ID").Value)
    End Function

    <Fact>
    Public Sub CalendarSynchCreatesTheQueuedRequestsEventAndBringsACalendarChangeBack()
        Dim id = NewRequest("Kick-off")
        ' Queue action 0 is the entry that the run below turns into a new event.
        env.Connection.ExecUnsecure("insert into GarlaLixQueue (RequestID, Action) values (@P1, 0)", id)
        Dim messages = New GarlaLix.Jobs.CalenderSynch(env).OnStartProcessASPX(0)
        Assert.DoesNotContain(messages, Function(m) m.StartsWith("Error"))
        ' After the run the request is linked to an event ID in GarlaLixRequest, and the queue is
        ' empty.
        Dim exchangeID = CStr(env.Connection.QueryUnsecure("select ExchangeID from GarlaLixRequest where LinkID = @P1", id))
        Assert.False(String.IsNullOrEmpty(exchangeID))
        Assert.Null(env.Connection.QueryUnsecure("select 1 from GarlaLixQueue"))

        Using client As New Net.WebClient()
            ' A token for the same credentials, taken from the server's token endpoint, lets the
            ' test change the event as an outside calendar client would.
            Dim token = Newtonsoft.Json.Linq.JObject.Parse(client.UploadString(graph.BaseUrl & "/contoso/oauth2/v2.0/token", "client_id=app1&client_secret=s3cret&grant_type=client_credentials"))("access_token").ToString()
            client.Headers.Add("Authorization", "Bearer " & token)
            client.Headers.Add("Content-Type", "application/json")
            ' PATCH changes only the subject. The next run must carry that subject into the
            ' request's Description.
            client.UploadString(graph.BaseUrl & "/v1.0/users/ann@example.com/events/" & exchangeID, "PATCH", "{""subject"":""Kick-off moved""}")
        End Using
        ' The second run starts with an empty queue and still has to pick up the changed event.
        Call New GarlaLix.Jobs.CalenderSynch(env).OnStartProcessASPX(0)
        Assert.Equal("Kick-off moved", env.Connection.QueryUnsecure("select Description from Absences where ID = @P1", id))
    End Sub

    <Fact>
    Public Sub AnAllDayRequestGoesToOutlookEndingAtMidnightAfterItsLastDay()
        Dim id = NewRequest("Day off"), day = Date.Today.AddDays(2)
        ' The request now runs from midnight to 23:00 on a single day, and is then queued for
        ' creation.
        env.Connection.ExecUnsecure("update Absences set StartDate = @P2, EndDate = @P3 where ID = @P1", New Object() {id, day, day.AddHours(23)})
        env.Connection.ExecUnsecure("insert into GarlaLixQueue (RequestID, Action) values (@P1, 0)", id)
        Call New GarlaLix.Jobs.CalenderSynch(env).OnStartProcessASPX(0)
        Using client As New Net.WebClient()
            Dim token = Newtonsoft.Json.Linq.JObject.Parse(client.UploadString(graph.BaseUrl & "/contoso/oauth2/v2.0/token", "client_id=app1&client_secret=s3cret&grant_type=client_credentials"))("access_token").ToString()
            client.Headers.Add("Authorization", "Bearer " & token)
            Dim ev = Newtonsoft.Json.Linq.JObject.Parse(client.DownloadString(graph.BaseUrl & "/v1.0/users/ann@example.com/events/" & CStr(env.Connection.QueryUnsecure("select ExchangeID from GarlaLixRequest where LinkID = @P1", id))))
            Assert.True(ev("isAllDay").ToObject(Of Boolean)())
            ' The event is all day and ends at midnight after the last day. For a request on day D
            ' from 00:00 to 23:00, the end is D+1 00:00.
            Assert.Equal(day.AddDays(1), ev("end")("dateTime").ToObject(Of Date)())
        End Using
    End Sub

    <Fact>
    Public Sub EmailSynchMakesARequestThatOpensAndTheDebugLogListsTheMailsByUserAndDirection()
        For Each s In {({"GarlaLixUsersFreeFieldEmail", "2"}), ({"GarlaLixEmailEmailDomain", "@example.com"}), ({"GarlaLixEmailLogDebug", "1"}), ({"GarlaLixEmailOutEnabled", "1"}), ({"GarlaLixEmailRootFolder", "Easy"}), ({"GarlaLixEmailRootFolderOut", "Easy"})}
            env.Setting(Exact.Core.SettingType.General, s(0)) = s(1)
        Next
        env.Connection.ExecUnsecure("update humres set freefield17 = 1 where res_id = 2")
        ' One mail rule: messages in folder Requests become documents of type 11 and requests of
        ' type 201.
        env.Connection.ExecUnsecure("insert into GarlaLixEmailSettings (Description, Folder, DocumentType, RequestType, CreateRequestMoment) values ('Mail', 'Requests', 11, 201, 'I')")
        Call New Queries.ConnectionQuery(env, env.Connection).SaveConnectionInfoEmail(New Models.Settings.ConnectionInfo With {.TenantId = "contoso", .ClientId = "app1", .ClientSecret = "s3cret"})
        ' This first run has to come before the loop, which reads the folder IDs that the run
        ' leaves in GarlaLixHumres.
        Call New GarlaLix.Jobs.EmailSynch(env).OnStartProces(env)
        Using client As New Net.WebClient()
            Dim token = Newtonsoft.Json.Linq.JObject.Parse(client.UploadString(graph.BaseUrl & "/contoso/oauth2/v2.0/token", "client_id=app1&client_secret=s3cret&grant_type=client_credentials"))("access_token").ToString()
            client.Headers.Add("Authorization", "Bearer " & token)
            client.Headers.Add("Content-Type", "application/json")
            Dim carl = "{""emailAddress"":{""name"":""Carl"",""address"":""carl@client.example""}}"
            For Each box In {({"MailBoxes", "Heating broken"}), ({"MailBoxesOut", "Re: Heating broken"})}
                ' The folder ID is the first <Id> element in the stored MailBoxes or MailBoxesOut
                ' value.
                Dim folder = Regex.Match(CStr(env.Connection.QueryUnsecure("select " & box(0) & " from GarlaLixHumres where LinkID = 2")), "<Id>(.*?)</Id>").Groups(1).Value
                ' One message per direction is posted into its folder, with the same sender and
                ' recipient.
                client.UploadString(graph.BaseUrl & "/v1.0/users/ann@example.com/mailFolders/" & folder & "/messages", "{""subject"":""" & box(1) & """,""body"":{""content"":""<p>Room 4</p>""},""sender"":" & carl & ",""from"":" & carl & ",""toRecipients"":[" & carl & "],""receivedDateTime"":""2026-03-02T09:30:00Z""}")
            Next
        End Using
        ' The second run picks up both messages, and the incoming one becomes a request of type
        ' 201.
        Call New GarlaLix.Jobs.EmailSynch(env).OnStartProces(env)

        Dim web As New HostSession()
        web.Get("WflRequest.aspx?BCAction=1&ID=" & CStr(env.Connection.QueryUnsecure("select ID from Absences where Type = 201")))
        Assert.Contains("value=""Heating broken""", web.Html)
        ' The employee's value is read from the filter select, so the posts below filter by that
        ' employee.
        Dim ann = Regex.Match(web.Get("GarlaLixLogEmailDebug.aspx"), "<option value=""([^""]*)"">Ann Example</option>").Groups(1).Value
        For Each d In {({"I", "Incoming", "Heating broken"}), ({"O", "Outgoing", "Re: Heating broken"})}
            ' Each direction filter must list only its own mail, together with a link to the
            ' stored document.
            web.Post(Fields("FilterUser", ann, "FilterDirection", d(0)))
            Assert.Matches("<td >" & d(1) & "</td><td >" & d(2) & "</td><td ></td><td ><a href=""DocView.aspx\?DocumentID=", web.Html)
            Assert.DoesNotContain(If(d(0) = "I", "Outgoing", "Incoming") & "</td>", web.Html)
        Next
        ' Reads every script that the page references from the web root, dropping a leading slash
        ' and any query string. This lets the check below find where OpenEasyPopUp is defined.
        Dim scripts = Regex.Matches(web.Html, "<script src=""/?([^""?]+)").Cast(Of Match).Select(Function(m) IO.File.ReadAllText(IO.Path.Combine(HostSession.WebRoot, m.Groups(1).Value)))
        Assert.Contains("OpenEasyPopUp('o365log_json.aspx?IsEmail=1", web.Html)
        Assert.Contains(scripts, Function(js) js.Contains("function OpenEasyPopUp("))
    End Sub

    <Fact>
    Public Sub ScheduledRunsStopAtTheLicenceCheckAndAnUnlicensedSaveQueuesNothing()
        ' Without a licence, saving a request queues nothing.
        NewRequest("Unlicensed")
        Assert.Null(env.Connection.QueryUnsecure("select 1 from GarlaLixQueue"))
        ' Start is the scheduled entry, and it stops at the licence check, so no log row is
        ' written.
        Call New GarlaLix.Jobs.CalenderSynch(env).Start(env)
        Assert.Null(env.Connection.QueryUnsecure("select 1 from GarlaLixLog"))
    End Sub

    <Fact>
    Public Sub AWrongSecretFailsWithTheTokenEndpointsMessage()
        Dim info As New Models.Settings.ConnectionInfo With {.TenantId = "contoso", .ClientId = "app1", .ClientSecret = "wrong"}
        ' The service is built directly from a context holding the wrong secret.
        ' TestConnectionAsync is waited on synchronously, and its exception carries the token
        ' endpoint's error code and description joined by " - ".
        Dim svc As New Infra.GraphService(Infra.O365Context.CreateForTest(env, env.Connection, info, False), New Infra.Logger(env, False, Infra.Logger.Modes.CalenderAll))
        Dim ex = Assert.Throws(Of Exception)(Sub() svc.TestConnectionAsync().GetAwaiter().GetResult())
        Assert.Equal("invalid_client - AADSTS7000215: Invalid client secret provided.", ex.Message)
    End Sub

    <Fact>
    Public Sub CategoryColoursFollowTheirCodeAndUnknownCodesGiveNone()
        ' Codes 0 through 24 map to a colour. Code 25 and Nothing both give an empty string.
        Assert.Equal("#DC626D", Settings.GetColour(0))
        Assert.Equal("#C34E98", Settings.GetColour(24))
        Assert.Equal("", Settings.GetColour(25))
        Assert.Equal("", Settings.GetColour(Nothing))
    End Sub

    <Fact>
    Public Sub StoredCredentialsAreEncryptedAndReadBack()
        ' The calendar credentials saved by the constructor are stored under Name 'Calendar'
        ' without the plain secret, and the query decrypts them on read.
        Dim raw = CStr(env.Connection.QueryUnsecure("select ConnectionInfo from GarlaLixConnections where Name = 'Calendar'"))
        Assert.DoesNotContain("s3cret", raw)
        Assert.Equal("s3cret", New Queries.ConnectionQuery(env, env.Connection).GetConnectionInfoCalendar().ClientSecret)
    End Sub
End Class
