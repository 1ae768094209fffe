' Replacement for the outside e-signing service that SelmeRo's client calls: an OAuth
' client-credentials token for the one client it knows (its id and secret given at its start) and the
' v2/sign_requests calls, on 127.0.0.1. It keeps the sign requests it is sent and answers from them. Signers sign on its own plain pages:
' GET / lists the invitations (the signers' inbox), /sign/{key} shows one request to sign or
' reject. Past MaxRequests calls of one token within Window it answers 429 with Retry-After.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json.Linq

Public Class SignServer
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly requests As New List(Of SignRequest)
    Private ReadOnly tokens As New Dictionary(Of String, String)
    Private ReadOnly calls As New Dictionary(Of String, (Start As Date, Count As Integer))
    Private lastId As Integer
    Private ReadOnly clientId As String, secret As String

    Public ReadOnly Property BaseUrl As String
    Public Property MaxRequests As Integer = 300
    Public Property Window As TimeSpan = TimeSpan.FromMinutes(1)

    Public Sub New(port As Integer, clientId As String, secret As String)
        Me.clientId = clientId : Me.secret = secret
        BaseUrl = "http://127.0.0.1:" & port & "/"
        listener.Prefixes.Add(BaseUrl)
    End Sub

    ''' <summary>The sign requests received so far.</summary>
    Public ReadOnly Property SignRequests As List(Of SignRequest)
        Get
            Return requests
        End Get
    End Property

    Public Sub Start()
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Listen()
        Do While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Try
                SyncLock requests
                    Answer(ctx)
                End SyncLock
            Catch ex As Exception
                Try
                    Reply(ctx, 500, New JObject From {{"message", ex.Message}})
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Function NextId() As Integer
        lastId += 1
        Return lastId
    End Function

    Private Shared Sub Reply(ctx As HttpListenerContext, status As Integer, body As Byte(), contentType As String, Optional fileName As String = Nothing)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        If fileName IsNot Nothing Then ctx.Response.AddHeader("Content-Disposition", "attachment; filename=""" & fileName & """")
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub

    Private Shared Sub Reply(ctx As HttpListenerContext, status As Integer, json As JToken)
        Reply(ctx, status, Encoding.UTF8.GetBytes(json.ToString()), "application/json")
    End Sub

    Private Shared Sub Html(ctx As HttpListenerContext, body As String)
        Reply(ctx, 200, Encoding.UTF8.GetBytes("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>ESign</title></head><body>" & body & "</body></html>"), "text/html; charset=utf-8")
    End Sub

    Private Shared Function Data(j As JToken) As JObject
        Return New JObject From {{"data", j}}
    End Function

    Private Sub Answer(ctx As HttpListenerContext)
        Dim body As Byte()
        Using ms As New MemoryStream()
            ctx.Request.InputStream.CopyTo(ms)
            body = ms.ToArray()
        End Using
        Dim path = ctx.Request.Url.AbsolutePath.Trim("/"c)
        Dim verb = ctx.Request.HttpMethod
        Dim form = Forms.Parse(ctx.Request.ContentType, body)
        Dim field = Function(name As String) form.FirstOrDefault(Function(p) p.Name = name AndAlso p.FileName Is Nothing)?.Text

        If path = "" Then
            Html(ctx, Inbox())
            Return
        ElseIf path.StartsWith("sign/") Then
            SignPage(ctx, path.Substring(5), verb = "POST", form, field)
            Return
        ElseIf path = "oauth/token" AndAlso verb = "POST" Then
            If field("grant_type") <> "client_credentials" OrElse field("client_id") <> clientId OrElse field("client_secret") <> secret Then
                Reply(ctx, 401, New JObject From {{"message", "Unauthenticated."}})
                Return
            End If
            Dim token = Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N")
            ' Tokens are kept until the process ends and their age is never checked, although the
            ' reply says expires_in 3600; under OAuth a token stops being valid once that many
            ' seconds have passed.
            tokens(token) = field("client_id")
            Reply(ctx, 200, New JObject From {{"token_type", "Bearer"}, {"expires_in", 3600}, {"access_token", token}})
            Return
        End If

        Dim auth = If(ctx.Request.Headers("Authorization"), "").Split(","c)(0).Trim()
        Dim bearer = If(auth.StartsWith("Bearer "), auth.Substring(7), "")
        If Not path.StartsWith("v2/sign_requests") Then
            Reply(ctx, 404, New JObject From {{"message", "Not found"}})
            Return
        ElseIf Not tokens.ContainsKey(bearer) Then
            Reply(ctx, 401, New JObject From {{"message", "Unauthenticated."}})
            Return
        End If
        Dim wait = Throttle(bearer)
        If wait > 0 Then
            ctx.Response.AddHeader("Retry-After", wait.ToString())
            Reply(ctx, 429, New JObject From {{"message", "Too Many Attempts."}})
            Return
        End If

        Dim client = tokens(bearer)
        Dim segments = path.Split("/"c).Skip(2).ToArray()
        If segments.Length = 0 Then
            If verb = "POST" Then
                CreateRequest(ctx, client, form, field)
            Else
                Dim page = CInt(If(ctx.Request.QueryString("$page"), "1")), size = CInt(If(ctx.Request.QueryString("$page_size"), "100"))
                Dim own = requests.Where(Function(r) r.ClientId = client).ToList()
                own.ForEach(Sub(r) r.CheckExpiry())
                Reply(ctx, 200, Data(New JArray(own.Skip((page - 1) * size).Take(size).Select(Function(r) r.ToJson()))))
            End If
            Return
        End If

        Dim request = requests.FirstOrDefault(Function(r) r.ClientId = client AndAlso r.Id.ToString() = segments(0))
        If request Is Nothing Then
            Reply(ctx, 404, New JObject From {{"message", "Record not found"}})
            Return
        End If
        request.CheckExpiry()
        Dim route = String.Join("/", segments.Skip(1).Select(Function(s, i) If(i = 1 AndAlso (segments(1) = "signers" OrElse segments(1) = "documents" OrElse segments(1) = "signer_attachments"), "{id}", s)))
        Dim sub2 = If(segments.Length > 2, segments(2), "")
        Select Case verb & " " & route
            Case "GET "
                Reply(ctx, 200, Data(request.ToJson()))
            Case "DELETE "
                requests.Remove(request)
                Reply(ctx, 200, New JObject From {{"message", "Deleted"}})
            Case "GET progress"
                Reply(ctx, 200, Data(New JArray(request.Progress.Select(AddressOf SignRequest.ProgressJson))))
            Case "GET signers"
                Reply(ctx, 200, Data(New JArray(request.Signers.Select(Function(s) request.SignerJson(s, BaseUrl, False)))))
            Case "GET signers/{id}"
                Dim s = request.Signers.FirstOrDefault(Function(x) x.Id.ToString() = sub2)
                If s Is Nothing Then
                    Reply(ctx, 404, New JObject From {{"message", "Record not found"}})
                Else
                    Reply(ctx, 200, Data(request.SignerJson(s, BaseUrl, True)))
                End If
            Case "POST actions/send_reminder"
                If request.Status <> "published" Then
                    Reply(ctx, 422, New JObject From {{"message", "The sign request is " & request.Status & "."}})
                    Return
                End If
                For Each s In request.SignersToInvite()
                    ' As with invitations, the reminder is only logged and no mail is sent to the
                    ' signer.
                    request.Log(s, "reminder_sent", s.Email)
                Next
                Reply(ctx, 200, New JObject From {{"message", "Reminder sent"}})
            Case "POST actions/extend_term"
                Dim term = JObject.Parse(Encoding.UTF8.GetString(body)).Value(Of String)("term")
                If request.Status <> "published" OrElse String.IsNullOrEmpty(term) Then
                    Reply(ctx, 422, New JObject From {{"message", "The term of a " & request.Status & " sign request cannot be extended."}})
                    Return
                End If
                request.ExpiresAt = SignRequest.AddTerm(request.ExpiresAt, term)
                request.Log(Nothing, "term_extended", term)
                Reply(ctx, 200, Data(request.ToJson()))
            Case "POST actions/cancel"
                If request.Status <> "published" Then
                    Reply(ctx, 422, New JObject From {{"message", "The sign request is " & request.Status & "."}})
                    Return
                End If
                Dim notify = JObject.Parse(Encoding.UTF8.GetString(body)).Value(Of Boolean?)("notify_signers").GetValueOrDefault()
                request.Status = "canceled"
                request.CanceledAt = Date.Now
                request.Log(Nothing, "canceled", If(notify, "signers notified", Nothing))
                Reply(ctx, 200, Data(request.ToJson()))
            Case "GET actions/download_proof_document", "GET actions/download_files"
                If request.Status <> "completed" Then
                    Reply(ctx, 422, New JObject From {{"message", "The sign request is " & request.Status & "."}})
                ElseIf route.EndsWith("proof_document") Then
                    Reply(ctx, 200, ProofDocument.Make(request), "application/pdf", "proof.pdf")
                Else
                    Reply(ctx, 200, Zip(request), "application/zip", "documents.zip")
                End If
            Case "GET documents"
                Reply(ctx, 200, Data(New JArray(request.Documents.Select(AddressOf SignRequest.DocumentJson))))
            Case "GET documents/{id}/actions/download_file"
                Dim d = request.Documents.FirstOrDefault(Function(x) x.Id.ToString() = sub2)
                If d Is Nothing Then Reply(ctx, 404, New JObject From {{"message", "Record not found"}}) Else Reply(ctx, 200, d.Data, d.ContentType, d.FileName)
            Case "GET signer_attachments"
                Reply(ctx, 200, Data(New JArray(request.Signers.SelectMany(Function(s) s.Uploads.Select(Function(u) SignRequest.UploadJson(s, u))))))
            Case "GET signer_attachments/{id}/actions/download_file"
                Dim u = request.Signers.SelectMany(Function(s) s.Uploads).FirstOrDefault(Function(x) x.Id.ToString() = sub2 AndAlso x.File IsNot Nothing)
                If u Is Nothing Then Reply(ctx, 404, New JObject From {{"message", "Record not found"}}) Else Reply(ctx, 200, u.File.Data, u.File.ContentType, u.File.FileName)
            Case Else
                Reply(ctx, 404, New JObject From {{"message", "Not found"}})
        End Select
    End Sub

    ''' <summary>Seconds to wait when this token has used up its calls for the current window, else 0.</summary>
    Private Function Throttle(token As String) As Integer
        Dim now = Date.Now
        Dim c As (Start As Date, Count As Integer) = Nothing
        If Not calls.TryGetValue(token, c) OrElse now - c.Start >= Window Then c = (now, 0)
        c.Count += 1
        calls(token) = c
        If c.Count <= MaxRequests Then Return 0
        Return Math.Max(1, CInt(Math.Ceiling((c.Start + Window - now).TotalSeconds)))
    End Function

    Private Sub CreateRequest(ctx As HttpListenerContext, client As String, form As List(Of FormPart), field As Func(Of String, String))
        Dim errors As New JObject
        Dim r As New SignRequest With {
            .ClientId = client, .Title = field("title"), .Subject = field("subject"), .Message = field("message"),
            .Comment = field("comment"), .ExternalKey = field("external_key"), .CallBackUrl = field("call_back_url"),
            .SigningSequence = If(field("signing_sequence_type"), "sequential"), .Term = If(field("term"), "2w"),
            .BackgroundColorFields = field("background_color_fields")}
        For Each f In form.Where(Function(p) p.Name = "files[]")
            r.Documents.Add(New StoredFile With {.FileName = f.FileName, .Name = IO.Path.GetFileNameWithoutExtension(f.FileName), .Data = f.Data, .ContentType = ContentTypeOf(f)})
        Next
        Dim a = 0
        Do While form.Any(Function(p) p.Name = "attachments[" & a & "][file]")
            Dim f = form.First(Function(p) p.Name = "attachments[" & a & "][file]")
            r.Attachments.Add(New StoredFile With {.FileName = f.FileName, .Name = f.FileName, .Data = f.Data, .ContentType = ContentTypeOf(f), .Type = field("attachments[" & a & "][type]")})
            a += 1
        Loop
        Dim i = 0
        Do While field("signers[" & i & "][email]") IsNot Nothing
            Dim p = "signers[" & i & "]"
            Dim s As New Signer With {
                .Email = field(p & "[email]"), .Name = field(p & "[name]"), .Role = If(field(p & "[role]"), "signer"),
                .Language = If(field(p & "[language]"), "nl"), .AuthMethod = field(p & "[auth_method]"), .Phone = field(p & "[phone]"),
                .Subject = field(p & "[subject]"), .Message = field(p & "[message]"), .RedirectUrl = field(p & "[redirect_url]"),
                .AllowAddFields = field(p & "[allow_add_fields]") IsNot Nothing, .AttachmentMessage = field(p & "[attachment_message]")}
            Dim j = 0
            Do While field(p & "[fields][" & j & "][name]") IsNot Nothing
                s.Fields.Add(New SignerField With {.Name = field(p & "[fields][" & j & "][name]"), .Type = field(p & "[fields][" & j & "][type]"), .FieldGroup = field(p & "[fields][" & j & "][field_group]"), .Optional = field(p & "[fields][" & j & "][optional]") = "1"})
                j += 1
            Loop
            j = 0
            Do While field(p & "[attachments][" & j & "][description]") IsNot Nothing
                s.Uploads.Add(New SignerUpload With {.Description = field(p & "[attachments][" & j & "][description]"), .Optional = field(p & "[attachments][" & j & "][optional]") = "1"})
                j += 1
            Loop
            If String.IsNullOrWhiteSpace(s.Email) OrElse Not s.Email.Contains("@") Then errors(p & "[email]") = New JArray("The email must be a valid email address.")
            If r.Signers.Any(Function(x) String.Equals(x.Email, s.Email, StringComparison.OrdinalIgnoreCase)) Then errors(p & "[email]") = New JArray("The email has already been taken.")
            r.Signers.Add(s)
            i += 1
        Loop
        If String.IsNullOrWhiteSpace(r.Title) Then errors("title") = New JArray("The title field is required.")
        If r.Documents.Count = 0 Then errors("files") = New JArray("The files field is required.")
        If Not r.Signers.Any(Function(s) s.MustAct) Then errors("signers") = New JArray("At least one signer is required.")
        If Not Text.RegularExpressions.Regex.IsMatch(r.Term, "^[1-9][0-9]*[dwm]$") Then errors("term") = New JArray("The term format is invalid.")
        If errors.Count > 0 Then
            Reply(ctx, 422, New JObject From {{"message", "The given data was invalid."}, {"errors", errors}})
            Return
        End If
        r.Id = NextId()
        r.Documents.ForEach(Sub(d) d.Id = NextId())
        r.Attachments.ForEach(Sub(d) d.Id = NextId())
        For Each s In r.Signers
            s.Id = NextId()
            s.Uploads.ForEach(Sub(u) u.Id = NextId())
        Next
        r.SentAt = Date.Now
        r.ExpiresAt = SignRequest.AddTerm(r.SentAt.Value, r.Term)
        r.Log(Nothing, "sign_request_created", r.Title)
        r.InviteNext()
        requests.Add(r)
        Dim j2 = r.ToJson()
        j2("signers") = New JArray(r.Signers.Select(Function(s) r.SignerJson(s, BaseUrl, False)))
        Reply(ctx, 201, Data(j2))
    End Sub

    Private Shared Function ContentTypeOf(f As FormPart) As String
        If Not String.IsNullOrEmpty(f.ContentType) AndAlso f.ContentType <> "application/octet-stream" Then Return f.ContentType
        Return MimeMapping.GetMimeMapping(If(f.FileName, "file"))
    End Function

    Private Shared Function Zip(request As SignRequest) As Byte()
        Using ms As New MemoryStream()
            Using archive As New Compression.ZipArchive(ms, Compression.ZipArchiveMode.Create, True)
                For Each d In request.Documents
                    Using s = archive.CreateEntry(d.FileName).Open()
                        s.Write(d.Data, 0, d.Data.Length)
                    End Using
                Next
                Dim proof = ProofDocument.Make(request)
                Using s = archive.CreateEntry("proof.pdf").Open()
                    s.Write(proof, 0, proof.Length)
                End Using
            End Using
            Return ms.ToArray()
        End Using
    End Function

    Private Function Inbox() As String
        Dim h As New StringBuilder("<h1>Invitations to sign</h1><table border=""1""><tr><th>Sign request</th><th>Status</th><th>Signer</th><th>Role</th><th>Signed</th><th></th></tr>")
        For Each r In requests
            r.CheckExpiry()
            For Each s In r.Signers
                h.AppendFormat("<tr><td>{0} {1}</td><td>{2}</td><td>{3} &lt;{4}&gt;</td><td>{5}</td><td>{6}</td><td>{7}</td></tr>", r.Id, Enc(r.Title), r.Status, Enc(s.Name), Enc(s.Email), s.Role,
                               If(s.SignedAt.HasValue, s.SignedAt.Value.ToString("yyyy-MM-dd HH:mm"), Enc(s.RejectReason)),
                               If(s.Invited, "<a href=""sign/" & s.Key & """>open</a>", ""))
            Next
        Next
        Return h.ToString() & "</table>"
    End Function

    Private Shared Function Enc(s As String) As String
        Return HttpUtility.HtmlEncode(s)
    End Function

    ''' <summary>
    ''' The signer's page: the documents, the fields to fill in, the uploads asked for, the identity
    ''' to confirm for iDIN, and Sign or Reject. Signing in sequence waits for the earlier signers.
    ''' </summary>
    Private Sub SignPage(ctx As HttpListenerContext, key As String, posted As Boolean, form As List(Of FormPart), field As Func(Of String, String))
        Dim r = requests.FirstOrDefault(Function(x) x.Signers.Any(Function(y) y.Key = key))
        If r Is Nothing Then
            Reply(ctx, 404, Encoding.UTF8.GetBytes("No such invitation."), "text/plain")
            Return
        End If
        r.CheckExpiry()
        Dim s = r.Signers.First(Function(x) x.Key = key)
        Dim docIndex = ctx.Request.QueryString("document")
        If docIndex IsNot Nothing Then
            Dim d = r.Documents.Concat(r.Attachments).First(Function(x) x.Id.ToString() = docIndex)
            Reply(ctx, 200, d.Data, d.ContentType, d.FileName)
            Return
        End If
        Dim message = ""
        Dim canAct = r.Status = "published" AndAlso s.MustAct AndAlso s.SignedAt Is Nothing AndAlso r.SignersToInvite().Contains(s)
        If posted AndAlso canAct Then
            If field("action") = "reject" Then
                s.RejectReason = If(field("reason"), "")
                r.Status = "rejected"
                r.RejectedAt = Date.Now
                r.RejectReason = s.RejectReason
                r.Log(s, "rejected", s.RejectReason)
                canAct = False
            Else
                Dim missing = s.Fields.Where(Function(f) Not f.Optional AndAlso f.Type <> "signature" AndAlso String.IsNullOrWhiteSpace(field("field_" & f.Name))).Select(Function(f) f.Name).
                    Concat(s.Uploads.Where(Function(u) Not u.Optional AndAlso Not form.Any(Function(p) p.Name = "upload_" & u.Id AndAlso p.Data.Length > 0)).Select(Function(u) u.Description)).ToList()
                If IsIdin(s) AndAlso String.IsNullOrWhiteSpace(field("idin_name")) Then missing.Add("iDIN name")
                If missing.Count > 0 Then
                    message = "Missing: " & String.Join(", ", missing)
                Else
                    For Each f In s.Fields
                        f.Value = If(f.Type = "signature", s.Name, field("field_" & f.Name))
                    Next
                    For Each u In s.Uploads
                        Dim p = form.FirstOrDefault(Function(x) x.Name = "upload_" & u.Id AndAlso x.Data.Length > 0)
                        If p IsNot Nothing Then u.File = New StoredFile With {.Id = u.Id, .FileName = p.FileName, .Name = u.Description, .Data = p.Data, .ContentType = ContentTypeOf(p)}
                    Next
                    If IsIdin(s) Then
                        s.Idin = {"name", "date_of_birth", "gender", "address", "telephone_number", "email_address", "bin"}.ToDictionary(Function(k) k, Function(k) If(String.IsNullOrWhiteSpace(field("idin_" & k)), Nothing, field("idin_" & k)))
                        r.Log(s, "idin_verified", s.Idin("name"))
                    End If
                    If s.Fields.Any(Function(f) f.Type <> "signature") Then r.Log(s, "document_fields_filled")
                    s.SignedAt = Date.Now
                    r.Log(s, "completed", s.Name)
                    canAct = False
                    If r.Signers.Where(Function(x) x.MustAct).All(Function(x) x.SignedAt.HasValue) Then
                        r.AllSignedAt = Date.Now
                        r.Log(Nothing, "all_signed")
                        r.Log(Nothing, "proof_document_created")
                        For Each c In r.Signers
                            r.Log(c, "mail_signed_doc_to_signer_sent", c.Email)
                        Next
                        r.Status = "completed"
                        r.Log(Nothing, "completed")
                    Else
                        r.InviteNext()
                    End If
                End If
            End If
        End If
        Dim h As New StringBuilder
        h.AppendFormat("<h1>{0}</h1><p>{1} &lt;{2}&gt;, {3}</p><p>{4}</p><p>Sign request {5}: {6}</p>", Enc(r.Title), Enc(s.Name), Enc(s.Email), s.Role, Enc(If(s.Message, r.Message)), r.Id, r.Status)
        For Each d In r.Documents.Concat(r.Attachments)
            h.AppendFormat("<p><a href=""?document={0}"">{1}</a></p>", d.Id, Enc(d.FileName))
        Next
        If message <> "" Then h.Append("<p class=""error"">" & Enc(message) & "</p>")
        If s.SignedAt.HasValue Then
            h.Append("<p class=""done"">Signed " & s.SignedAt.Value.ToString("yyyy-MM-dd HH:mm:ss") & "</p>")
        ElseIf s.RejectReason IsNot Nothing Then
            h.Append("<p class=""done"">Rejected: " & Enc(s.RejectReason) & "</p>")
        ElseIf Not canAct Then
            h.Append("<p>Nothing to sign now.</p>")
        Else
            h.Append("<form method=""post"" enctype=""multipart/form-data"">")
            For Each f In s.Fields.Where(Function(x) x.Type <> "signature")
                h.AppendFormat("<p>{0} ({1}{2}): <input name=""field_{0}""/></p>", Enc(f.Name), f.Type, If(f.Optional, ", optional", ""))
            Next
            If Not String.IsNullOrEmpty(s.AttachmentMessage) Then h.Append("<p>" & Enc(s.AttachmentMessage) & "</p>")
            For Each u In s.Uploads
                h.AppendFormat("<p>{0}{1}: <input type=""file"" name=""upload_{2}""/></p>", Enc(u.Description), If(u.Optional, " (optional)", ""), u.Id)
            Next
            If IsIdin(s) Then
                h.Append("<fieldset><legend>iDIN identity</legend>")
                For Each k In {"name", "date_of_birth", "gender", "address", "telephone_number", "email_address", "bin"}
                    h.AppendFormat("<p>{0}: <input name=""idin_{0}""/></p>", k)
                Next
                h.Append("</fieldset>")
            End If
            h.Append("<p><button name=""action"" value=""sign"">Sign</button></p><p>Reason: <input name=""reason""/> <button name=""action"" value=""reject"">Reject</button></p></form>")
        End If
        Html(ctx, h.ToString())
    End Sub

    Private Shared Function IsIdin(s As Signer) As Boolean
        Return s.AuthMethod IsNot Nothing AndAlso s.AuthMethod.StartsWith("idin")
    End Function
End Class
