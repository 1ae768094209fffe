' The data of the replacement e-signing service: the sign requests it was sent, their signers,
' documents and progress, kept in memory and shaped as the service's JSON replies.
Imports Newtonsoft.Json.Linq

Public Class StoredFile
    Public Property Id As Integer
    Public Property Name As String
    Public Property FileName As String
    Public Property ContentType As String = "application/octet-stream"
    Public Property Data As Byte()
    Public Property Type As String
    Public Property CreatedAt As Date = Date.Now
End Class

Public Class SignerField
    Public Property Name As String
    Public Property Type As String
    Public Property FieldGroup As String
    Public Property [Optional] As Boolean
    Public Property Value As String
End Class

''' <summary>A document that the signer is asked to upload, and the file once uploaded.</summary>
Public Class SignerUpload
    Public Property Id As Integer
    Public Property Description As String
    Public Property [Optional] As Boolean
    Public Property File As StoredFile
End Class

Public Class ProgressEntry
    Public Property SignerId As Integer
    Public Property Action As String
    Public Property Value As String
    Public Property IP As String = "127.0.0.1"
    Public Property CreatedAt As Date
End Class

Public Class Signer
    Public Property Id As Integer
    Public Property Key As String = Guid.NewGuid().ToString("N")
    Public Property Email As String
    Public Property Name As String
    Public Property Role As String = "signer"
    Public Property Language As String = "nl"
    Public Property AuthMethod As String
    Public Property Phone As String
    Public Property RedirectUrl As String
    Public Property Subject As String
    Public Property Message As String
    Public Property AllowAddFields As Boolean
    Public Property AttachmentMessage As String
    Public Property Fields As New List(Of SignerField)
    Public Property Uploads As New List(Of SignerUpload)
    Public Property Invited As Boolean
    Public Property SignedAt As Date?
    Public Property RejectReason As String
    ''' <summary>The identity that an iDIN signer confirmed, by the service's field names.</summary>
    Public Property Idin As Dictionary(Of String, String)
    Public Property CreatedAt As Date = Date.Now
    Public Property UpdatedAt As Date = Date.Now

    ''' <summary>A copy (cc) only receives the signed documents; every other role acts.</summary>
    Public ReadOnly Property MustAct As Boolean
        Get
            Return Role <> "cc"
        End Get
    End Property
End Class

Public Class SignRequest
    Public Property Id As Integer
    Public Property Key As String = Guid.NewGuid().ToString("N")
    Public Property ClientId As String
    Public Property Title As String
    Public Property Subject As String
    Public Property Message As String
    Public Property Comment As String
    Public Property ExternalKey As String
    Public Property CallBackUrl As String
    Public Property SigningSequence As String = "sequential"
    Public Property Term As String
    Public Property BackgroundColorFields As String
    Public Property Status As String = "published"
    Public Property CreatedAt As Date = Date.Now
    Public Property UpdatedAt As Date = Date.Now
    Public Property SentAt As Date?
    Public Property ExpiresAt As Date
    Public Property CanceledAt As Date?
    Public Property RejectedAt As Date?
    Public Property AllSignedAt As Date?
    Public Property RejectReason As String
    Public Property Documents As New List(Of StoredFile)
    Public Property Attachments As New List(Of StoredFile)
    Public Property Signers As New List(Of Signer)
    Public Property Progress As New List(Of ProgressEntry)

    ''' <summary>Adds a progress entry; entries keep their order in time, a millisecond apart at least.</summary>
    Public Sub Log(signer As Signer, action As String, Optional value As String = Nothing)
        Dim at = Date.Now
        If Progress.Count > 0 AndAlso at < Progress.Last().CreatedAt.AddMilliseconds(1) Then at = Progress.Last().CreatedAt.AddMilliseconds(1)
        Progress.Add(New ProgressEntry With {.SignerId = If(signer Is Nothing, 0, signer.Id), .Action = action, .Value = value, .CreatedAt = at})
        UpdatedAt = at
        If signer IsNot Nothing Then signer.UpdatedAt = at
    End Sub

    ''' <summary>"2w", "5d" or "1m" added to a date.</summary>
    Public Shared Function AddTerm(start As Date, term As String) As Date
        Dim count = CInt(term.Substring(0, term.Length - 1))
        Select Case term.Substring(term.Length - 1).ToLower()
            Case "d" : Return start.AddDays(count)
            Case "w" : Return start.AddDays(7 * count)
            Case "m" : Return start.AddMonths(count)
        End Select
        Throw New FormatException("term " & term)
    End Function

    ''' <summary>A published request whose term has passed expires when it is next looked at.</summary>
    Public Sub CheckExpiry()
        If Status = "published" AndAlso Date.Now > ExpiresAt Then
            Status = "expired"
            Log(Nothing, "dossier_expired")
        End If
    End Sub

    ''' <summary>The signers whose turn it is: all who must act in parallel, else the first who has not signed.</summary>
    Public Function SignersToInvite() As IEnumerable(Of Signer)
        Dim open = Signers.Where(Function(s) s.MustAct AndAlso s.SignedAt Is Nothing).ToList()
        If SigningSequence = "parallel" Then Return open
        Return open.Take(1)
    End Function

    Public Sub InviteNext()
        For Each s In SignersToInvite().Where(Function(x) Not x.Invited)
            s.Invited = True
            ' Only a progress entry is written and no mail goes out, unlike the real e-signing
            ' service, which mails the invitation; here the signer finds it in the inbox page at
            ' GET /.
            Log(s, "invitation_sent", s.Email)
        Next
    End Sub

    Private Shared Function Stamp(d As Date?) As JToken
        If d Is Nothing Then Return JValue.CreateNull()
        Return d.Value.ToString("yyyy-MM-ddTHH:mm:ss.fff")
    End Function

    Public Function ToJson() As JObject
        Return New JObject From {
            {"id", Id}, {"key", Key}, {"external_key", ExternalKey}, {"title", Title},
            {"signing_type", If(Signers.Where(Function(s) s.MustAct).Count() > 1, "multiple", "single")},
            {"signing_sequence_type", SigningSequence}, {"status", Status},
            {"sent_at", Stamp(SentAt)}, {"expires_at", Stamp(ExpiresAt)}, {"canceled_at", Stamp(CanceledAt)},
            {"rejected_at", Stamp(RejectedAt)}, {"all_signed_at", Stamp(AllSignedAt)}, {"call_back_url", CallBackUrl},
            {"reject_reason", RejectReason}, {"message", Message}, {"comment", Comment},
            {"created_at", Stamp(CreatedAt)}, {"updated_at", Stamp(UpdatedAt)}, {"user", New JObject From {{"client_id", ClientId}}}}
    End Function

    Public Function SignerJson(s As Signer, baseUrl As String, detail As Boolean) As JObject
        Dim j As New JObject From {
            {"id", s.Id}, {"key", s.Key}, {"email", s.Email}, {"name", s.Name}, {"role", s.Role}, {"language", s.Language},
            {"auth_method", s.AuthMethod}, {"phone", s.Phone}, {"redirect_url", s.RedirectUrl}, {"sign_url", baseUrl & "sign/" & s.Key},
            {"allow_add_fields", s.AllowAddFields}, {"reject_reason", s.RejectReason},
            {"created_at", Stamp(s.CreatedAt)}, {"updated_at", Stamp(s.UpdatedAt)}}
        If detail Then
            j("attachment_message") = s.AttachmentMessage
            j("attachments") = New JArray(s.Uploads.Select(Function(u) UploadJson(s, u)))
            j("fields") = New JArray(s.Fields.Select(Function(f) New JObject From {{"type", f.Type}, {"signer", s.Id}}))
            j("signer_progresses") = New JArray(Progress.Where(Function(p) p.SignerId = s.Id).Select(AddressOf ProgressJson))
            j("idin") = If(s.Idin Is Nothing, JValue.CreateNull(), JObject.FromObject(s.Idin))
        End If
        Return j
    End Function

    Public Shared Function UploadJson(s As Signer, u As SignerUpload) As JObject
        Return New JObject From {{"id", u.Id}, {"description", u.Description}, {"optional", u.Optional}, {"has_document", u.File IsNot Nothing}, {"signer_id", s.Id}}
    End Function

    Public Shared Function ProgressJson(p As ProgressEntry) As JObject
        Return New JObject From {{"action", p.Action}, {"ip", p.IP}, {"location", "Local"}, {"system", "ESign"}, {"value", p.Value}, {"created_at", Stamp(p.CreatedAt)}}
    End Function

    Public Shared Function DocumentJson(d As StoredFile) As JObject
        Return New JObject From {{"id", d.Id}, {"name", d.Name}, {"filename", d.FileName}, {"file_size", d.Data.Length}, {"created_at", Stamp(d.CreatedAt)}, {"updated_at", Stamp(d.CreatedAt)}}
    End Function
End Class
