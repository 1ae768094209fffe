' Replacement for Microsoft Graph and its token endpoint, on 127.0.0.1, for the calls that
' GarlaLix.General makes: the client-credentials token, users, mail folders and their message
' delta, messages with their attachments and MIME content, the calendar view delta, events with
' their attachments (create, update, delete, decline) and master categories. It keeps each user's
' mailbox and calendar in memory and answers from them; a user changes them through the same calls.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class GraphServer
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly tenant As String, clientId As String, secret As String
    Private ReadOnly tokens As New HashSet(Of String)
    Private ReadOnly users As New Dictionary(Of String, Mailbox)(StringComparer.OrdinalIgnoreCase)
    Private version As Integer
    Private ReadOnly sync As New Object

    ''' <summary>A user's mailbox: folders, messages, events and categories, each with the version of its last change.</summary>
    Private Class Mailbox
        Public Id As String = Guid.NewGuid().ToString()
        Public Folders As New List(Of JObject)
        Public Messages As New List(Of JObject)
        Public Events As New List(Of JObject)
        Public Categories As New List(Of JObject)
    End Class

    Public Sub New(port As Integer, tenant As String, clientId As String, secret As String, userMails As IEnumerable(Of String))
        Me.tenant = tenant : Me.clientId = clientId : Me.secret = secret
        For Each m In userMails
            Dim box As New Mailbox
            box.Folders.Add(New JObject From {{"id", "inbox-" & m}, {"displayName", "Inbox"}, {"parentFolderId", ""}, {"wellKnown", "inbox"}})
            box.Folders.Add(New JObject From {{"id", "sentitems-" & m}, {"displayName", "Sent Items"}, {"parentFolderId", ""}, {"wellKnown", "sentitems"}})
            users(m) = box
        Next
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public ReadOnly Property BaseUrl As String
        Get
            Return listener.Prefixes.First().TrimEnd("/"c)
        End Get
    End Property

    Public Sub Start()
        listener.Start()
        Dim t As New Threading.Thread(Sub()
                                          Do While listener.IsListening
                                              Try
                                                  Dim ctx = listener.GetContext()
                                                  Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(ctx))
                                              Catch ex As Exception
                                                  Exit Do
                                              End Try
                                          Loop
                                      End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    Private Sub Answer(ctx As HttpListenerContext)
        Dim status = 200, body As Object = Nothing
        Try
            Dim text As String
            Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                text = r.ReadToEnd()
            End Using
            SyncLock sync
                body = Route(ctx.Request.HttpMethod, ctx.Request.Url, ctx.Request.Headers("Authorization"), text, status)
            End SyncLock
        Catch ex As Exception
            ' Any exception, including a request body that is not JSON, comes back as 500 here,
            ' whereas Graph answers a malformed request with 400.
            status = 500 : body = GraphError("InternalServerError", ex.Message)
        End Try
        Dim bytes = If(TypeOf body Is Byte(), CType(body, Byte()), Encoding.UTF8.GetBytes(If(body Is Nothing, "", body.ToString())))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = If(TypeOf body Is Byte(), "message/rfc822", "application/json")
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Private Shared Function GraphError(code As String, message As String) As JObject
        Return New JObject From {{"error", New JObject From {{"code", code}, {"message", message}}}}
    End Function

    Private Function Route(verb As String, url As Uri, auth As String, text As String, ByRef status As Integer) As Object
        Dim path = Uri.UnescapeDataString(url.AbsolutePath).Trim("/"c).Split("/"c)
        Dim query = Web.HttpUtility.ParseQueryString(url.Query)
        If path.Length = 4 AndAlso path(1) = "oauth2" AndAlso verb = "POST" Then Return Token(path(0), Web.HttpUtility.ParseQueryString(text), status)
        If auth Is Nothing OrElse Not tokens.Contains(auth.Replace("Bearer ", "")) Then
            status = 401 : Return GraphError("InvalidAuthenticationToken", "Access token is empty or invalid.")
        End If
        If path.Length < 2 OrElse path(0) <> "v1.0" OrElse path(1) <> "users" Then
            status = 400 : Return GraphError("BadRequest", "Unsupported request.")
        End If
        ' Users are listed in a single page with only their id, up to $top or 999. Graph pages
        ' this list through @odata.nextLink and returns further properties such as displayName.
        If path.Length = 2 Then Return New JObject From {{"value", New JArray(users.Values.Take(If(query("$top") Is Nothing, 999, CInt(query("$top")))).Select(Function(u) New JObject From {{"id", u.Id}}))}}
        Dim box As Mailbox = Nothing
        ' A user is found only by the mail address given to the constructor, so the id returned by
        ' the user list does not resolve here. Graph accepts either the id or the
        ' userPrincipalName.
        If Not users.TryGetValue(path(2), box) Then
            status = 404 : Return GraphError("ErrorInvalidUser", "The requested user '" & path(2) & "' is invalid.")
        End If
        Dim rest = path.Skip(3).ToArray()
        Dim body = If(String.IsNullOrWhiteSpace(text), New JObject, JObject.Parse(text))
        Select Case rest(0)
            Case "mailFolders" : Return MailFolders(box, verb, rest, body, query, url, status)
            Case "messages" : Return Messages(box, verb, rest, body, status)
            Case "calendarView" : Return CalendarDelta(box, query, url)
            Case "calendar", "events" : Return Events(box, path(2), verb, If(rest(0) = "calendar", rest.Skip(1).ToArray(), rest), body, status)
            Case "outlook" : Return MasterCategories(box, verb, rest, body, status)
        End Select
        status = 400 : Return GraphError("BadRequest", "Unsupported request.")
    End Function

    ''' <summary>The client-credentials grant: a token for the registered tenant, client and secret.</summary>
    Private Function Token(tenantId As String, form As Specialized.NameValueCollection, ByRef status As Integer) As Object
        If tenantId <> tenant Then
            status = 400 : Return New JObject From {{"error", "invalid_request"}, {"error_description", "AADSTS90002: Tenant '" & tenantId & "' not found."}}
        End If
        If form("client_id") <> clientId Then
            status = 400 : Return New JObject From {{"error", "unauthorized_client"}, {"error_description", "AADSTS700016: Application with identifier '" & form("client_id") & "' was not found in the directory."}}
        End If
        ' A wrong grant_type is reported as invalid_client here, whereas OAuth 2.0 defines
        ' unsupported_grant_type for that case.
        If form("client_secret") <> secret OrElse form("grant_type") <> "client_credentials" Then
            status = 401 : Return New JObject From {{"error", "invalid_client"}, {"error_description", "AADSTS7000215: Invalid client secret provided."}}
        End If
        ' Tokens are random strings kept for the server's lifetime and never expire, despite
        ' expires_in. Graph tokens are signed JWTs that stop working once they expire.
        Dim t = Guid.NewGuid().ToString("N")
        tokens.Add(t)
        Return New JObject From {{"token_type", "Bearer"}, {"expires_in", 3599}, {"ext_expires_in", 3599}, {"access_token", t}}
    End Function

    Private Function Folder(box As Mailbox, id As String) As JObject
        Return box.Folders.FirstOrDefault(Function(f) CStr(f("id")) = id OrElse CStr(f("wellKnown")) = id.ToLowerInvariant())
    End Function

    Private Function FolderJson(box As Mailbox, f As JObject) As JObject
        Return New JObject From {{"id", f("id")}, {"displayName", f("displayName")}, {"parentFolderId", f("parentFolderId")}, {"childFolderCount", box.Folders.Where(Function(c) CStr(c("parentFolderId")) = CStr(f("id"))).Count()}}
    End Function

    Private Function MailFolders(box As Mailbox, verb As String, rest As String(), body As JObject, query As Specialized.NameValueCollection, url As Uri, ByRef status As Integer) As Object
        ' With no folder id this finds no folder and answers 404, while Graph lists the user's
        ' top-level folders.
        Dim f = Folder(box, If(rest.Length > 1, rest(1), ""))
        If f Is Nothing Then
            status = 404 : Return GraphError("ErrorItemNotFound", "The specified object was not found in the store.")
        End If
        If rest.Length = 2 Then Return FolderJson(box, f)
        Select Case rest(2)
            Case "childFolders"
                If verb = "POST" Then
                    Dim child As New JObject From {{"id", Guid.NewGuid().ToString()}, {"displayName", body("displayName")}, {"parentFolderId", f("id")}}
                    box.Folders.Add(child)
                    status = 201 : Return FolderJson(box, child)
                End If
                Return New JObject From {{"value", New JArray(box.Folders.Where(Function(c) CStr(c("parentFolderId")) = CStr(f("id"))).Select(Function(c) FolderJson(box, c)))}}
            Case "messages"
                If rest.Length > 3 AndAlso rest(3) = "delta" Then
                    Dim since = If(query("$deltatoken") Is Nothing, -1, CInt(query("$deltatoken")))
                    Dim changed = box.Messages.Where(Function(m) CStr(m("parentFolderId")) = CStr(f("id")) AndAlso CInt(m("_version")) > since AndAlso (since >= 0 OrElse m("@removed") Is Nothing))
                    ' The delta token is the server-wide change counter, and each delta answer is
                    ' a single page with no @odata.nextLink. Graph's token is opaque, and a Graph
                    ' delta may span several pages.
                    Return New JObject From {{"value", New JArray(changed.Select(Function(m) Visible(m)))}, {"@odata.deltaLink", BaseUrl & url.AbsolutePath & "?$deltatoken=" & version}}
                End If
                ' Graph creates a draft when a message is posted to a folder; here it is stored as
                ' received mail, with its sent and received times filled in.
                If verb = "POST" Then
                    ' A message put into the folder, as mail that arrives.
                    Dim m = CType(body.DeepClone(), JObject)
                    m("id") = Guid.NewGuid().ToString()
                    m("parentFolderId") = f("id")
                    If m("internetMessageId") Is Nothing Then m("internetMessageId") = "<" & m("id").ToString() & "@graph.local>"
                    If m("conversationId") Is Nothing Then m("conversationId") = Guid.NewGuid().ToString()
                    If m("sentDateTime") Is Nothing Then m("sentDateTime") = Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
                    If m("receivedDateTime") Is Nothing Then m("receivedDateTime") = m("sentDateTime")
                    If m("isRead") Is Nothing Then m("isRead") = False
                    Dim attachments = If(TryCast(m("attachments"), JArray), New JArray)
                    For Each a As JObject In attachments
                        a("id") = Guid.NewGuid().ToString()
                        a("@odata.type") = "#microsoft.graph.fileAttachment"
                        If a("isInline") Is Nothing Then a("isInline") = False
                    Next
                    m("attachments") = attachments
                    m("hasAttachments") = attachments.Count > 0
                    Touch(m)
                    box.Messages.Add(m)
                    status = 201 : Return Visible(m)
                End If
        End Select
        status = 400 : Return GraphError("BadRequest", "Unsupported request.")
    End Function

    ''' <summary>A stored item as Graph shows it: without its attachments and bookkeeping.</summary>
    Private Shared Function Visible(item As JObject) As JObject
        Dim v = CType(item.DeepClone(), JObject)
        v.Remove("attachments") : v.Remove("_version")
        Return v
    End Function

    Private Sub Touch(item As JObject)
        version += 1
        item("_version") = version
    End Sub

    Private Function Messages(box As Mailbox, verb As String, rest As String(), body As JObject, ByRef status As Integer) As Object
        Dim m = box.Messages.FirstOrDefault(Function(x) CStr(x("id")) = rest(1) AndAlso x("@removed") Is Nothing)
        If m Is Nothing Then
            status = 404 : Return GraphError("ErrorItemNotFound", "The specified object was not found in the store.")
        End If
        If rest.Length = 2 AndAlso verb = "PATCH" Then
            m.Merge(body)
            Touch(m)
            Return Visible(m)
        End If
        ' A plain GET returns only the id and internetMessageHeaders, whatever $select asks for,
        ' while Graph returns the message's default properties.
        If rest.Length = 2 Then Return New JObject From {{"id", m("id")}, {"internetMessageHeaders", If(m("internetMessageHeaders"), New JArray)}}
        If rest(2) = "attachments" Then Return New JObject From {{"value", m("attachments").DeepClone()}}
        If rest(2) = "$value" Then Return Mime(m)
        status = 400 : Return GraphError("BadRequest", "Unsupported request.")
    End Function

    ''' <summary>The message as a MIME file: its headers, its body and its attachments.</summary>
    Private Shared Function Mime(m As JObject) As Byte()
        Dim boundary = "b" & Guid.NewGuid().ToString("N")
        Dim sb As New StringBuilder
        Dim address = Function(r As JToken) If(r Is Nothing, "", CStr(r("emailAddress")("name")) & " <" & CStr(r("emailAddress")("address")) & ">")
        sb.Append("From: " & address(m("from")) & vbCrLf)
        sb.Append("To: " & String.Join(", ", If(m("toRecipients"), New JArray).Select(Function(r) address(r))) & vbCrLf)
        sb.Append("Subject: " & CStr(m("subject")) & vbCrLf)
        sb.Append("Message-ID: " & CStr(m("internetMessageId")) & vbCrLf)
        For Each h In If(m("internetMessageHeaders"), New JArray)
            sb.Append(CStr(h("name")) & ": " & CStr(h("value")) & vbCrLf)
        Next
        sb.Append("MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""" & boundary & """" & vbCrLf & vbCrLf)
        ' The body part is always labelled text/html here, whatever contentType the message's body
        ' has, unlike the MIME that Graph produces.
        sb.Append("--" & boundary & vbCrLf & "Content-Type: text/html; charset=utf-8" & vbCrLf & vbCrLf & CStr(m("body")?("content")) & vbCrLf)
        For Each a In CType(m("attachments"), JArray)
            sb.Append("--" & boundary & vbCrLf & "Content-Type: " & CStr(a("contentType")) & "; name=""" & CStr(a("name")) & """" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & CStr(a("contentBytes")) & vbCrLf)
        Next
        sb.Append("--" & boundary & "--" & vbCrLf)
        Return Encoding.UTF8.GetBytes(sb.ToString())
    End Function

    Private Shared Function Start(e As JObject) As Date
        Return Date.Parse(CStr(e("start")("dateTime")), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The calendar view delta: the events in the window, then those changed since the token, removed ones marked.</summary>
    Private Function CalendarDelta(box As Mailbox, query As Specialized.NameValueCollection, url As Uri) As Object
        Dim since = If(query("$deltatoken") Is Nothing, -1, CInt(query("$deltatoken")))
        Dim from = Date.Parse(query("startDateTime"), Globalization.CultureInfo.InvariantCulture)
        Dim [to] = Date.Parse(query("endDateTime"), Globalization.CultureInfo.InvariantCulture)
        Dim changed = box.Events.Where(Function(e) CInt(e("_version")) > since AndAlso If(e("@removed") IsNot Nothing, since >= 0, Start(e) >= from AndAlso Start(e) <= [to]))
        Dim value = New JArray(changed.Select(Function(e) If(e("@removed") IsNot Nothing, New JObject From {{"id", e("id")}, {"@removed", e("@removed")}}, Visible(e))))
        Return New JObject From {{"value", value}, {"@odata.deltaLink", BaseUrl & url.AbsolutePath & "?$deltatoken=" & version & "&startDateTime=" & query("startDateTime") & "&endDateTime=" & query("endDateTime")}}
    End Function

    Private Function Events(box As Mailbox, mail As String, verb As String, rest As String(), body As JObject, ByRef status As Integer) As Object
        ' rest: events[/{id}[/attachments[/{id}] | /decline]]
        If rest.Length = 1 AndAlso verb = "POST" Then
            Dim e = CType(body.DeepClone(), JObject)
            e("id") = Guid.NewGuid().ToString("N")
            ' Every created event becomes a single instance even if the body carries a recurrence,
            ' whereas Graph creates a series master in that case.
            e("type") = "singleInstance"
            If e("isOrganizer") Is Nothing Then e("isOrganizer") = True
            If e("organizer") Is Nothing Then e("organizer") = New JObject From {{"emailAddress", New JObject From {{"address", mail}, {"name", mail}}}}
            If e("isCancelled") Is Nothing Then e("isCancelled") = False
            e("hasAttachments") = False
            e("attachments") = New JArray
            If CBool(If(e("isOnlineMeeting"), False)) Then e("onlineMeeting") = New JObject From {{"joinUrl", "https://teams.local/meet/" & CStr(e("id"))}}
            Touch(e)
            box.Events.Add(e)
            status = 201 : Return Visible(e)
        End If
        Dim ev = box.Events.FirstOrDefault(Function(x) CStr(x("id")) = rest(1) AndAlso x("@removed") Is Nothing)
        If ev Is Nothing Then
            status = 404 : Return GraphError("ErrorItemNotFound", "The specified object was not found in the store.")
        End If
        If rest.Length = 2 Then
            Select Case verb
                Case "GET" : Return Visible(ev)
                Case "PATCH"
                    ev.Merge(body, New JsonMergeSettings With {.MergeArrayHandling = MergeArrayHandling.Replace})
                    Touch(ev)
                    Return Visible(ev)
                Case "DELETE"
                    ev("@removed") = New JObject From {{"reason", "deleted"}}
                    Touch(ev)
                    status = 204 : Return Nothing
            End Select
        End If
        If rest(2) = "decline" Then
            If CBool(ev("isOrganizer")) Then
                status = 400 : Return GraphError("ErrorInvalidRequest", "Your request can't be completed. You can't respond to a meeting you organized.")
            End If
            ev("responseStatus") = New JObject From {{"response", "declined"}}
            ev("@removed") = New JObject From {{"reason", "deleted"}}
            Touch(ev)
            status = 202 : Return Nothing
        End If
        If rest(2) = "attachments" Then
            Dim attachments = CType(ev("attachments"), JArray)
            If verb = "POST" Then
                Dim a = CType(body.DeepClone(), JObject)
                a("id") = Guid.NewGuid().ToString()
                attachments.Add(a)
                ev("hasAttachments") = True
                Touch(ev)
                status = 201 : Return a
            ElseIf verb = "DELETE" Then
                ' Removing an attachment id that does not exist still answers 204 here, where
                ' Graph answers 404.
                attachments.Where(Function(a) CStr(a("id")) = rest(3)).ToList().ForEach(Sub(a) a.Remove())
                ev("hasAttachments") = attachments.Count > 0
                Touch(ev)
                status = 204 : Return Nothing
            End If
            Return New JObject From {{"value", attachments.DeepClone()}}
        End If
        status = 400 : Return GraphError("BadRequest", "Unsupported request.")
    End Function

    Private Function MasterCategories(box As Mailbox, verb As String, rest As String(), body As JObject, ByRef status As Integer) As Object
        If rest.Length = 2 AndAlso verb = "POST" Then
            If box.Categories.Any(Function(x) String.Equals(CStr(x("displayName")), CStr(body("displayName")), StringComparison.OrdinalIgnoreCase)) Then
                status = 409 : Return GraphError("ErrorDuplicateCategory", "A category with this name already exists.")
            End If
            Dim c = CType(body.DeepClone(), JObject)
            c("id") = Guid.NewGuid().ToString()
            If c("color") Is Nothing Then c("color") = "preset0"
            box.Categories.Add(c)
            status = 201 : Return c
        End If
        If rest.Length = 3 AndAlso verb = "PATCH" Then
            Dim c = box.Categories.FirstOrDefault(Function(x) CStr(x("id")) = rest(2))
            If c Is Nothing Then
                status = 404 : Return GraphError("ErrorItemNotFound", "The specified object was not found in the store.")
            End If
            c.Merge(body)
            Return c
        End If
        Return New JObject From {{"value", New JArray(box.Categories.Select(Function(c) c.DeepClone()))}}
    End Function
End Class
