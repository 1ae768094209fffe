' Keeps a user's mailbox folders, messages, calendar events and Outlook categories in step with
' the Graph REST API, and records outgoing calendar changes and their outcomes in database log
' tables. One HttpClient is created lazily and reused; before talking to the API, each public
' method except ProbeEventAsync rebuilds that client's default headers from the token ctx
' currently returns, so the Authorization and optional Prefer time-zone header always belong to
' the running call. Mail reading needs InitMailFolders first, because GetEmails only reads folders
' that already carry an Id. Calendar reading needs InitCalendar before GetCalendar. Folder Ids and
' delta links live on the passed user object, which is the state the next run continues from.
' Failed responses mostly become log lines or MessageResponse objects carrying error codes;
' TestConnectionAsync is the method that turns a failed response into an exception.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.RegularExpressions
Imports GarlaLix.General.Models.Errors
Imports Exact.Core
Imports Exact.Data
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Infra
''' <summary>
''' Every operation rewrites the default headers of the single shared HttpClient, so all calls on
''' one instance share that header state and see whatever the latest InitHttpClient or
''' CreateHttpClient left behind.
''' </summary>
Public Class GraphService

    ''' <summary>
    ''' Built on first use by CreateHttpClient and kept for the lifetime of the instance; its
    ''' DefaultRequestHeaders carry the bearer token, the optional Prefer header and, inside
    ''' GetEmails, an extra Accept header from one request to the next.
    ''' </summary>
    Private _httpClient As HttpClient = Nothing

    Private Logger As Logger
    ''' <summary>
    ''' Source of the API base address (ConnectionInfo.ApiUrl), of valid tokens (GetValidToken), of
    ''' user settings (Env.Setting) and of the database connection used by the StoreInLog helpers.
    ''' </summary>
    Private ReadOnly ctx As O365Context
    ''' <summary>
    ''' Only keeps the two references; no client is built and no token is fetched until a method
    ''' first needs one.
    ''' </summary>
    Public Sub New(ByRef ctx As O365Context, ByRef logger As Logger)
        Me.ctx = ctx
        ' Visual Basic names are case-insensitive, so Me.logger and the field Logger are the same
        ' member.
        Me.logger = logger
    End Sub


    ''' <summary>
    ''' Builds the client on the first call only, but clears the default headers on every call, so
    ''' any token, Prefer or Accept header from an earlier operation is gone before the next one
    ''' sets its own.
    ''' </summary>
    Private Sub CreateHttpClient()
        ' The protocol setting on ServicePointManager is process-wide and is assigned, not
        ' combined, so from the first call on, connections made through it are limited to TLS 1.2;
        ' it runs once because it sits inside the same first-call check that builds the client.
        If _httpClient Is Nothing Then
            ' Zorg dat het MS protocol gebruikt wordt
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            _httpClient = New HttpClient()
        End If

        ' Voorkom dat credentials uit memory gehaald kunnen worden als de user uitlogt

        ' This code sets all request headers to null. This addresses a security concern 
        ' with the client credentials flow. Because the client application authenticates with 
        ' its own credentials, as opposed to those of a user, it's possible that an attacker 
        ' can recover the token from memory and use it to access the caller's resources. 

        _httpClient.DefaultRequestHeaders.Clear()

    End Sub

    ''' <summary>
    ''' Resets the client's headers for one operation: CreateHttpClient clears them, then the bearer
    ''' token and, when requested, a Prefer header are added. Mail and calendar reading and all
    ''' calendar writes pass True so returned times use the named Windows time zone; folder setup,
    ''' categories and the connection test use the default False.
    ''' </summary>
    Private Sub InitHttpClient(Optional InclPreferTimeZoneEurope As Boolean = False)

        CreateHttpClient()

        ' A token is requested on every init, so long loops that re-init per folder, such as
        ' GetEmails, pick up a renewed token between folders.
        Dim validToken = ctx.GetValidToken()

        _httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", validToken.access_token)

        If InclPreferTimeZoneEurope Then
            ' Add rather than replace is only correct because CreateHttpClient cleared the
            ' collection a moment earlier; without that clear, repeated inits would stack several
            ' Prefer headers.
            _httpClient.DefaultRequestHeaders.Add("Prefer", "outlook.timezone=""W. Europe Standard Time""")
        End If

    End Sub

    ''' <summary>
    ''' Reconciles the inbox folder list and, when IncludeOutbox is True, the sent-items list with
    ''' the configured MailSettings. Each pass runs in its own Try, so an exception in the inbox
    ''' pass is logged and the sent-items pass still runs; no exception from either pass reaches the
    ''' caller.
    ''' </summary>
    Public Sub InitMailFolders(user As Models.User, folders As List(Of Models.Settings.MailSetting), IncludeOutbox As Boolean)
        If user Is Nothing OrElse folders Is Nothing Then
            ' The single string argument of ArgumentNullException is its parameter name, so the
            ' text appears as the parameter name in the exception message.
            Throw New ArgumentNullException("user/folder is nothing")
        End If

        Try
            InitMailFoldersInMailbox(user, folders, True)
        Catch ex As Exception
            Logger.LogError("Error init mailboxes in inbox", ex)
        End Try

        If IncludeOutbox Then
            Try
                InitMailFoldersInMailbox(user, folders, False)
            Catch ex As Exception
                Logger.LogError("Error init mailboxes in sent items", ex)
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Brings one side of the mailbox (inbox or sentitems) in line with the settings: it adds
    ''' entries for configured folders not yet known, drops entries no longer configured, checks
    ''' stored Ids, and finds or creates the missing folders under an optional custom root folder
    ''' below the well-known folder. The root is looked up at most once per call and reused for all
    ''' later folders. Every entry that reaches the end of the loop is collected in UserMailFolders,
    ''' which replaces the user's list; an entry skipped with Continue For is therefore left out of
    ''' the new list.
    ''' </summary>
    Private Sub InitMailFoldersInMailbox(ByRef user As Models.User, folders As List(Of Models.Settings.MailSetting), IsInbox As Boolean)
        InitHttpClient()

        Dim UserMailFolders As New List(Of Models.UserMailBox)

        Dim response As HttpResponseMessage
        Dim url As String
        Dim result As String
        Dim rootCustom As Models.Mail.Folder = Nothing
        'RootFolderName 
        Dim rootfoldername As String = ""

        Dim MailFolderName As String
        Dim UserMails As List(Of Models.UserMailBox)

        ' inbox and sentitems are well-known folder names that the mailFolders path accepts in
        ' place of an Id.
        If IsInbox Then
            UserMails = user.MailFolders
            MailFolderName = "inbox"
        Else
            UserMails = user.MailFoldersOut
            MailFolderName = "sentitems"
        End If


        ' With no stored list, every configured folder is seeded with empty Id and DeltaLink.
        ' Otherwise only configured names missing case-insensitively are appended, so existing Ids
        ' and DeltaLinks survive. Example: stored [Orders] and settings [orders, Invoices] gives
        ' [Orders with its Id, Invoices empty].
        If UserMails Is Nothing OrElse UserMails.Count = 0 Then
            UserMails = New List(Of Models.UserMailBox)
            ' User kent nog geen mailboxen
            For Each mailSetting In folders
                Dim newMailbox = New Models.UserMailBox With {
                    .DeltaLink = "",
                    .Id = "",
                    .Name = mailSetting.Folder
                }
                UserMails.Add(newMailbox)
            Next
        Else
            For Each mailSetting In folders
                If UserMails.Any(Function(x)
                                     Return String.Compare(x.Name, mailSetting.Folder, True) = 0
                                 End Function) Then
                    ' ok gevonden
                Else
                    Dim newMailbox = New Models.UserMailBox With {
                            .DeltaLink = "",
                            .Id = "",
                            .Name = mailSetting.Folder
                        }
                    UserMails.Add(newMailbox)
                End If
            Next

        End If


        ' The root name comes from the first setting only. An empty folders list makes First
        ' throw, which InitMailFolders catches and logs. With RootFolder empty, the folders are
        ' placed directly under the well-known folder.
        rootfoldername = folders.First().RootFolder

        ' folders checken of alle folders nog bestaan
        Dim UserMailsRemove As New List(Of Models.UserMailBox)

        ' Unwanted entries are collected first and removed afterwards because removing from a List
        ' while enumerating it with For Each throws.
        For Each UserMail In UserMails
            If folders.Any(Function(x)
                               Return String.Compare(x.Folder, UserMail.Name, True) = 0
                           End Function) Then
                ' ok gevonden
            Else
                UserMailsRemove.Add(UserMail)
            End If
        Next

        If UserMailsRemove.Count > 0 Then
            For Each UserMailRemove In UserMailsRemove
                UserMails.Remove(UserMailRemove)
            Next

        End If

        ' langs alle gewenste folders gaan
        For Each folder In UserMails

            ' A stored Id is checked on every run. Only a 404 clears the Id; other failures keep
            ' the Id and DeltaLink.
            If Not String.IsNullOrWhiteSpace(folder.Id) Then
                ' Folder zonder parent: check op bestaan
                url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/mailFolders/{folder.Id}?$select=displayName"
                ' Only the status code of this check is used; the displayName in the body is not
                ' compared with the configured name.
                response = _httpClient.GetAsync(url).GetAwaiter().GetResult()

                If response.StatusCode = HttpStatusCode.NotFound Then
                    ' Folder bestaat niet meer, ook de custom folder weg
                    folder.Id = ""
                    ' With Id and DeltaLink cleared, the same iteration falls into the
                    ' lookup-or-create branch below, and GetEmails will later start a full delta
                    ' sync for the folder.
                    folder.DeltaLink = ""
                End If
            End If

            If String.IsNullOrWhiteSpace(folder.Id) Then


                ' rootCustom stays set once found, so with three folders lacking an Id only the
                ' first one triggers the root lookups; after a failed lookup it stays Nothing and
                ' the next folder tries again.
                If rootCustom Is Nothing Then
                    ' Ophalen id van %ROOTFOLDER%
                    url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/mailFolders/{MailFolderName}?$select=id,childFolderCount,displayName"
                    ' The body is read before the status check so both the success path and the
                    ' error log can use it.
                    response = _httpClient.GetAsync(url).GetAwaiter().GetResult()
                    result = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                    If response.IsSuccessStatusCode Then
                        If Not String.IsNullOrWhiteSpace(result) Then
                            Dim rootfolder = JsonConvert.DeserializeObject(Of Models.Mail.Folder)(result)

                            ' Kijk of er child folders zijn
                            If rootfolder?.ChildFolderCount > 0 Then
                                ' Only one page of at most 999 child folders is read; no nextLink
                                ' is followed here.
                                url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/mailFolders/{rootfolder.Id}/childFolders?$top=999"
                                response = _httpClient.GetAsync(url).GetAwaiter().GetResult()
                                result = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                                If response.IsSuccessStatusCode Then
                                    If Not String.IsNullOrWhiteSpace(result) Then
                                        Dim list = JsonConvert.DeserializeObject(Of Models.Mail.FolderResponse)(result)
                                        If list IsNot Nothing AndAlso list.Value IsNot Nothing Then
                                            rootfolder.ChildFolders = list.Value
                                        Else
                                            ' A missing child list discards the root, which is
                                            ' then reported as having no results just below.
                                            rootfolder = Nothing
                                        End If
                                    Else
                                        ' Error
                                        logger.LogError($"Childfolders for Mailfolder {MailFolderName} returns no results for user {user.EMail}")
                                        ' Skipping here leaves this folder out of the rebuilt list
                                        ' and leaves rootCustom unset, so the next folder repeats
                                        ' the whole root lookup.
                                        Continue For

                                    End If
                                Else
                                    ' Error
                                    logger.LogError($"Childfolders for Mailfolder {MailFolderName} returns error for user {user.EMail}: {response.StatusCode}. {result}")
                                    Continue For
                                End If

                            End If

                            If rootfolder Is Nothing Then
                                ' Error
                                logger.LogError($"Mailfolder {MailFolderName} returns no results for user {user.EMail} (no object)")
                            End If

                            ' kijken of de custom root bij de child folders bestaat
                            rootCustom = Nothing
                            ' An empty root name means the well-known folder itself is the parent
                            ' of the configured folders.
                            If String.IsNullOrWhiteSpace(rootfoldername) Then
                                ' geen custom
                                rootCustom = rootfolder
                            Else
                                ' kijken of er child folders zijn
                                If rootfolder IsNot Nothing AndAlso rootfolder.ChildFolders?.Count > 0 Then

                                    For Each ChildFolder In rootfolder.ChildFolders
                                        ' Names are matched case-insensitively; the first match is
                                        ' re-read by Id to get its own Id and child count, then
                                        ' its children are listed, and the loop stops after that
                                        ' first match whatever the outcome.
                                        If String.Compare(ChildFolder.DisplayName, rootfoldername, True) = 0 Then
                                            ' Root (nog) correct?
                                            url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/mailFolders/{ChildFolder.Id}?$select=id,childFolderCount,displayName"
                                            response = _httpClient.GetAsync(url).GetAwaiter().GetResult()

                                            ' If re-reading the matched child fails, rootCustom
                                            ' stays Nothing and the creation step below runs.
                                            If response.IsSuccessStatusCode Then
                                                result = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                                                rootCustom = JsonConvert.DeserializeObject(Of Models.Mail.Folder)(result)

                                                ' Kijk of er child folders zijn
                                                url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/mailFolders/{rootCustom.Id}/childFolders?$top=999"
                                                response = _httpClient.GetAsync(url).GetAwaiter().GetResult()
                                                result = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                                                If response.IsSuccessStatusCode Then
                                                    Dim list = JsonConvert.DeserializeObject(Of Models.Mail.FolderResponse)(result)
                                                    If list IsNot Nothing AndAlso list.Value IsNot Nothing Then
                                                        rootCustom.ChildFolders = list.Value
                                                    Else
                                                        ' A child list missing from a successful response
                                                        ' also clears rootCustom, which sends the code into
                                                        ' the creation step below.
                                                        rootCustom = Nothing
                                                    End If
                                                Else
                                                    ' Error
                                                    Exit For

                                                End If
                                            End If
                                            ' Only the first child whose name matches is ever
                                            ' used, even when several children share the name.
                                            Exit For
                                        End If

                                    Next
                                End If
                                ' When no usable custom root was found, it is created under the
                                ' well-known folder with a POST that carries only displayName.
                                If rootCustom Is Nothing Then
                                    ' Maak de folder aan
                                    Dim correctionJson As New JObject
                                    correctionJson.Add("displayName", rootfoldername)
                                    ' rootfolder is the well-known folder read above; its Id
                                    ' becomes the parent of the new custom root.
                                    url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/mailFolders/{rootfolder.Id}/childFolders"
                                    response = _httpClient.PostAsync(url, New StringContent(correctionJson.ToString, Encoding.UTF8, "application/json")).GetAwaiter().GetResult()
                                    result = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                                    If response.IsSuccessStatusCode Then
                                        ' A newly created root comes back without a ChildFolders
                                        ' list, so the name matching below finds nothing and every
                                        ' configured folder then goes to the creation step further
                                        ' down.
                                        rootCustom = JsonConvert.DeserializeObject(Of Models.Mail.Folder)(result)
                                    Else
                                        ' Error
                                        logger.LogError($"Error creating {rootfoldername} in {MailFolderName} for user {user.EMail}: {result}")
                                    End If
                                End If

                            End If

                        Else
                            ' Error
                            logger.LogError($"Mailfolder {MailFolderName} returns no results for user {user.EMail}")
                            Continue For
                        End If
                    Else
                        ' Error
                        logger.LogError($"Mailfolder {MailFolderName} returns error for user {user.EMail}: {response.StatusCode}. {result}")
                        Continue For
                    End If

                End If

                ' The configured folder takes the Id of the first child of the custom root whose
                ' display name matches case-insensitively; with no match the Id stays empty and
                ' the folder is created next.
                If rootCustom IsNot Nothing AndAlso rootCustom.ChildFolders?.Count > 0 Then
                    For Each ChildFolder In rootCustom.ChildFolders
                        If String.Compare(ChildFolder.DisplayName, folder.Name, True) = 0 Then
                            folder.Id = ChildFolder.Id
                            Exit For
                        End If
                    Next
                Else
                    ' ERROR
                    logger.LogError($"No rootfolder {MailFolderName} for user {user.EMail}")
                End If

            End If

            ' Runs both for folders never mapped and for folders whose Id was cleared above. If
            ' rootCustom is Nothing, reading rootCustom.Id throws inside this Try, so the error is
            ' logged and the entry is kept without an Id.
            If String.IsNullOrWhiteSpace(folder.Id) Then
                ' Umapped - maak de folder aan
                Try
                    Dim correctionJson = New JObject
                    correctionJson.Add("displayName", folder.Name)
                    ' The new folder is always created directly under the custom root, or under
                    ' the well-known folder when no custom root name is set.
                    url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/mailFolders/{rootCustom.Id}/childFolders"
                    response = _httpClient.PostAsync(url, New StringContent(correctionJson.ToString, Encoding.UTF8, "application/json")).GetAwaiter().GetResult()
                    If response.IsSuccessStatusCode Then
                        result = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                        Dim newfolder = JsonConvert.DeserializeObject(Of Models.Mail.Folder)(result)
                        folder.Id = newfolder.Id
                    Else
                        ' On a failed create the body is read but not logged; the entry keeps an
                        ' empty Id, GetEmails skips it, and the next InitMailFolders run tries
                        ' again.
                        result = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    End If
                Catch ex As Exception
                    logger.LogError($"Error creating folder {folder.Name} in {MailFolderName} for user {user.EMail}")

                End Try
            End If

            ' Entries reach the list here even when their Id is still empty.
            UserMailFolders.Add(folder)
        Next

        ' The user's list is replaced, not merged, so entries removed or skipped above disappear
        ' from the user object.
        If IsInbox Then
            user.MailFolders = UserMailFolders
        Else
            user.MailFoldersOut = UserMailFolders
        End If

    End Sub



    ''' <summary>
    ''' Reads new and changed messages for each folder of one mailbox side that has an Id. Per
    ''' folder it pages through a delta query, starting fresh or from the stored DeltaLink, sorts
    ''' the messages, fills threading headers (inbox only), loads attachments, optionally marks
    ''' messages as read, and downloads each message's MIME content. The result maps folder name to
    ''' the messages plus the folder's current DeltaLink; the new DeltaLink is also written onto the
    ''' user's folder entry, which is where the next run continues from.
    ''' </summary>
    Public Function GetEmails(user As Models.User, folderSettings As List(Of Models.Settings.MailSetting), IsInbox As Boolean) As Dictionary(Of String, Models.Mail.Message.MessageResponse)

        ' Debug logging is on for any setting value other than vbFalse.
        Dim EmailLogDebug = (ctx.Env.Setting(SettingType.User, "GarlaLixEmailLogDebug") <> vbFalse)

        Dim returnResult As New Dictionary(Of String, Models.Mail.Message.MessageResponse)
        Dim UserMailbox As List(Of Models.UserMailBox)
        If IsInbox Then
            UserMailbox = user.MailFolders
        Else
            UserMailbox = user.MailFoldersOut
        End If


        ' Relies on InitMailFolders having filled the list for this side; folders without an Id
        ' are skipped and get no dictionary entry.
        For Each UserMail In UserMailbox

            If Not String.IsNullOrWhiteSpace(UserMail.Id) Then

                ' Bepaal de instellingen
                Dim folderSetting As Models.Settings.MailSetting
                ' Any guards SingleOrDefault, but SingleOrDefault still throws when two settings
                ' share the folder name case-insensitively. A folder with no setting gets
                ' MarkAsRead False.
                If folderSettings.Any(Function(x)
                                          Return String.Compare(x.Folder, UserMail.Name, True) = 0
                                      End Function) Then
                    folderSetting = folderSettings.SingleOrDefault(Function(x)
                                                                       Return String.Compare(x.Folder, UserMail.Name, True) = 0

                                                                   End Function)
                Else
                    folderSetting = New Models.Settings.MailSetting With {
                            .MarkAsRead = False
                        }
                End If

                ' Re-init per folder refreshes the token and also removes the octet-stream Accept
                ' header that the previous folder added before its downloads.
                InitHttpClient(True)

                Dim url As String
                Dim result As String
                Dim response As HttpResponseMessage

                Dim emails = New List(Of Models.Mail.Message.Message)
                ' Without a DeltaLink the delta query lists the whole folder; with one, only
                ' changes since that link was issued come back.
                If String.IsNullOrWhiteSpace(UserMail.DeltaLink) Then
                    url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/mailFolders/{UserMail.Id}/messages/delta"
                Else
                    url = UserMail.DeltaLink
                End If

                ' Each branch below sets url, either to the next page, to a restart of the delta
                ' query, or to an empty string that ends the loop.
                While (url <> "")

                    'volgende (verse) link ophalen
                    response = _httpClient.GetAsync(url).Result

                    If response.IsSuccessStatusCode Then
                        result = response.Content.ReadAsStringAsync().Result

                        If String.IsNullOrWhiteSpace(result) Then
                            url = ""
                        Else
                            ' Each page holds a value list and either a nextLink (more pages) or a
                            ' deltaLink (end of the round).
                            Dim obj = JsonConvert.DeserializeObject(Of Models.Mail.Message.MessageResponse)(result)
                            Dim emaillist = obj.Value

                            If emaillist IsNot Nothing Then
                                ' Email lijst aanvullen met de Subject / BodyPreview / Sender / ToRecipients
                                '  (ed als deze velden is aangepast is de hele Email geeturned)
                                If emaillist.Any(Function(x)
                                                     Return String.IsNullOrWhiteSpace(x.Subject)
                                                 End Function) Then
                                    ' A delta response can carry messages without a Subject. Each
                                    ' such message gets its own raw JSON in _RawJson, matched by
                                    ' position between the typed list and the parsed value array,
                                    ' and only when both have the same count; any parse error just
                                    ' leaves _RawJson unset.
                                    Try
                                        Dim valueList = TryCast(JObject.Parse(result)("value"), JArray)
                                        ' Example: three typed messages and a three-item array
                                        ' pair as 0-0, 1-1, 2-2; a length mismatch skips the whole
                                        ' step.
                                        If valueList IsNot Nothing AndAlso valueList.Count = emaillist.Count Then
                                            For i As Integer = 0 To emaillist.Count - 1
                                                If String.IsNullOrWhiteSpace(emaillist(i).Subject) Then

                                                    emaillist(i)._RawJson = valueList(i).ToString
                                                End If
                                            Next
                                        End If

                                    Catch ex As Exception
                                        ' Exit Try only leaves the Catch; the page itself is still
                                        ' processed.
                                        Exit Try
                                    End Try
                                End If
                            End If

                            ' The full page text is stored, not the individual messages.
                            If EmailLogDebug Then
                                ' We bewaren elk ontvangen complete bericht
                                StoreInLogDebugEmail(user.EMail, "", "", result, "", "", "", "", "", IsInbox)
                            End If

                            ' A deltaLink ends paging. It replaces the stored one only when that
                            ' last page held messages, so a last page with no messages keeps the
                            ' old DeltaLink and the next run asks again from the old position.
                            If Not String.IsNullOrWhiteSpace(obj.DeltaLink) Then
                                ' Deltalink ingevuld: dit is de laatste respons
                                If emaillist IsNot Nothing AndAlso emaillist.Count > 0 Then
                                    ' Alleen als echt data is, opslaan
                                    ' (antwoord zonder data bij doorgaan afhandeling)
                                    UserMail.DeltaLink = obj.DeltaLink
                                    url = ""
                                Else
                                    url = ""
                                End If
                            ElseIf Not String.IsNullOrWhiteSpace(obj.NextLink) Then
                                ' A nextLink is only followed when the current page held messages;
                                ' an empty intermediate page ends paging without storing any new
                                ' delta link.
                                If emaillist IsNot Nothing AndAlso emaillist.Count > 0 Then
                                    ' Alleen als echt data is, doorgaan
                                    url = obj.NextLink
                                Else
                                    url = ""
                                End If
                            Else
                                url = ""
                            End If

                            ' Messages from every page are gathered before any of them is
                            ' processed further.
                            If emaillist IsNot Nothing AndAlso emaillist.Count > 0 Then
                                emails.AddRange(emaillist)
                            End If
                        End If
                    Else
                        ' Error opslaan
                        url = ""
                        ' The error body is parsed by CreateEventMessageResponseEmail, which falls
                        ' back to "Unknown error" when it carries no Graph error detail.
                        result = response.Content.ReadAsStringAsync().Result

                        Dim CalRepEvent = CreateEventMessageResponseEmail("reading", user.EMail, UserMail.Name, "", "", result)
                        ' SyncStateNotFound means the stored delta link is no longer accepted; it
                        ' is logged as a warning, other codes as errors.
                        If CalRepEvent.ErrorCode = "SyncStateNotFound" Then
                            logger.LogWarning($"Error reading e-mail items for {user.EMail} in folder {UserMail.Name}: {CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}")
                        Else
                            logger.LogError($"Error reading e-mail items for {user.EMail} in folder {UserMail.Name}: {CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}")
                        End If

                        If EmailLogDebug Then
                            ' We bewaren ook foute berichten
                            StoreInLogDebugEmail(user.EMail, "", "", result, "", "", "", "", "ERROR", IsInbox)
                        End If
                        ' For an expired delta link, url is set again after being emptied above,
                        ' so the loop continues with a full delta query in the same call; messages
                        ' gathered so far are dropped because the full sync returns them again.
                        If CalRepEvent.ErrorCode = "SyncStateNotFound" Then
                            ' Ongeldige deltalink, verwijder em!
                            url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/mailFolders/{UserMail.Id}/messages/delta"
                            UserMail.DeltaLink = ""
                            emails.Clear()
                        End If
                    End If

                End While

                ' Sorteren op datum
                emails = emails.OrderBy(Function(x)
                                            ' Sorts ascending on the DateTime part of
                                            ' SentDateTime; LINQ OrderBy is stable, so messages
                                            ' with equal times keep their delta order.
                                            Return x.SentDateTime.DateTime
                                        End Function).ToList()

                For Each EMail In emails

                    ' Removed items from the delta query are skipped for every follow-up call but
                    ' stay in the returned list, so callers also receive the deletions.
                    If Not EMail.IsRemoved Then
                        ' Threading headers are collected here only for inbox messages; sent
                        ' messages get them from their MIME content further down.
                        If IsInbox Then
                            ' Ophalen Thread-Index
                            If EMail.InternetMessageHeaders Is Nothing OrElse EMail.InternetMessageHeaders.Count = 0 Then
                                ' Headers are requested per message only when the delta response
                                ' did not include them.
                                url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/messages/{EMail.Id}?$select=internetMessageHeaders"
                                response = _httpClient.GetAsync(url).Result

                                If response.IsSuccessStatusCode Then
                                    result = response.Content.ReadAsStringAsync().Result
                                    Dim EmailHeaderList = JsonConvert.DeserializeObject(Of Models.Mail.Message.InternetMessageHeaderResponse)(result)

                                    If EmailHeaderList IsNot Nothing AndAlso EmailHeaderList.internetMessageHeaders IsNot Nothing Then
                                        ' Header names are compared case-sensitively. Any requires
                                        ' a non-empty value, but SingleOrDefault then selects by
                                        ' name alone and throws when the header occurs more than
                                        ' once.
                                        If EmailHeaderList.internetMessageHeaders.Any(Function(x)
                                                                                          Return x.Name = "Thread-Index" AndAlso Not String.IsNullOrWhiteSpace(x.Value)
                                                                                      End Function) Then
                                            ' The three headers found here become the message's
                                            ' _ThreadIndex, _References and _InReplyTo.
                                            EMail._ThreadIndex = EmailHeaderList.internetMessageHeaders.SingleOrDefault(Function(x)
                                                                                                                            Return x.Name = "Thread-Index"
                                                                                                                        End Function).Value
                                        End If

                                        If EmailHeaderList.internetMessageHeaders.Any(Function(x)
                                                                                          Return x.Name = "References" AndAlso Not String.IsNullOrWhiteSpace(x.Value)
                                                                                      End Function) Then
                                            EMail._References = EmailHeaderList.internetMessageHeaders.SingleOrDefault(Function(x)
                                                                                                                           Return x.Name = "References"
                                                                                                                       End Function).Value
                                        End If

                                        If EmailHeaderList.internetMessageHeaders.Any(Function(x)
                                                                                          Return x.Name = "In-Reply-To" AndAlso Not String.IsNullOrWhiteSpace(x.Value)
                                                                                      End Function) Then
                                            EMail._InReplyTo = EmailHeaderList.internetMessageHeaders.SingleOrDefault(Function(x)
                                                                                                                          Return x.Name = "In-Reply-To"
                                                                                                                      End Function).Value
                                        End If
                                    End If
                                End If
                            Else
                                ' The same three lookups as above, applied to headers that came
                                ' with the delta response; the same duplicate-name rule applies.
                                If EMail.InternetMessageHeaders.Any(Function(x)
                                                                        Return x.Name = "Thread-Index" AndAlso Not String.IsNullOrWhiteSpace(x.Value)
                                                                    End Function) Then
                                    EMail._ThreadIndex = EMail.InternetMessageHeaders.SingleOrDefault(Function(x)
                                                                                                          Return x.Name = "Thread-Index"
                                                                                                      End Function).Value
                                End If

                                If EMail.InternetMessageHeaders.Any(Function(x)
                                                                        Return x.Name = "References" AndAlso Not String.IsNullOrWhiteSpace(x.Value)
                                                                    End Function) Then
                                    EMail._References = EMail.InternetMessageHeaders.SingleOrDefault(Function(x)
                                                                                                         Return x.Name = "References"
                                                                                                     End Function).Value
                                End If

                                If EMail.InternetMessageHeaders.Any(Function(x)
                                                                        Return x.Name = "In-Reply-To" AndAlso Not String.IsNullOrWhiteSpace(x.Value)
                                                                    End Function) Then
                                    EMail._InReplyTo = EMail.InternetMessageHeaders.SingleOrDefault(Function(x)
                                                                                                        Return x.Name = "In-Reply-To"
                                                                                                    End Function).Value
                                End If
                            End If
                        End If

                        ' Ophalen attachments
                        url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/messages/{EMail.Id}/attachments"
                        ' Attachments are requested for every remaining message, whatever its
                        ' HasAttachments value; a failed request leaves Attachments unchanged.
                        response = _httpClient.GetAsync(url).Result

                        If response.IsSuccessStatusCode Then
                            result = response.Content.ReadAsStringAsync().Result
                            Dim AttachmentList = JsonConvert.DeserializeObject(Of Models.Mail.Message.MessageAttachmentResponse)(result)
                            EMail.Attachments = AttachmentList.Value
                        End If

                        ' A PATCH is sent only when the folder's setting asks for it and the
                        ' message is not already read; a failed PATCH is ignored and the message
                        ' is still returned.
                        If folderSetting.MarkAsRead Then
                            If EMail.IsRead <> True Then
                                'Mark As Read
                                url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/messages/{EMail.Id}"

                                ' Only isRead is sent, so no other property of the message
                                ' changes.
                                Dim correctionJson = "{""isRead"": true}"
                                Dim content = New StringContent(correctionJson, Encoding.UTF8, "application/json")

                                response = _httpClient.PatchAsync(url, content).Result
                                If response.IsSuccessStatusCode Then
                                    result = response.Content.ReadAsStringAsync().Result
                                Else
                                    ' Apparently there was an error patching the resource.
                                End If
                            End If
                        End If

                    End If
                Next

                ' The Accept header is added only after the header, attachment and PATCH calls, so
                ' it affects only the MIME downloads; it stays on the client until the next
                ' InitHttpClient clears it.
                _httpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/octet-stream"))

                For Each EMail In emails
                    If Not EMail.IsRemoved Then

                        ' Ophalen email bestand (.eml)

                        url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/messages/{EMail.Id}/$value"
                        ' The $value segment returns the message's MIME content, stored as raw
                        ' bytes; on failure EMLfile keeps whatever it held.
                        response = _httpClient.GetAsync(url).Result
                        If response.IsSuccessStatusCode Then
                            Dim result2 = response.Content.ReadAsByteArrayAsync().Result

                            EMail.EMLfile = result2

                            'we hebben onlangs geconstateerd dat sent header data mogelijk verdwijnt lang voor LD laat zien
                            'omdat we de headers niet via DELTA operatie krijgen moeten we deze parsen uit de EML file zelf
                            'deze EML file is == hetgeen in LD komt als je met de muis over de sluiten icon hovered
                            If IsInbox = False AndAlso EMail.EMLfile IsNot Nothing Then
                                ' Sent messages get In-Reply-To, References and Thread-Index from
                                ' their MIME text, since their headers were not loaded above.
                                ParseHeadersFromMessage(EMail)
                            End If

                        Else
                            ' Geen error afhandeling
                        End If

                    End If

                Next
                ' The returned DeltaLink is the folder's current one, which may still be the old
                ' link when the last page held no messages.
                Dim UserMailDictionary As New Models.Mail.Message.MessageResponse With {
                               .Value = emails,
                               .DeltaLink = UserMail.DeltaLink
                           }
                ' Dictionary.Add throws when two folders carry exactly the same Name.
                returnResult.Add(UserMail.Name, UserMailDictionary)

            End If
        Next

        Return returnResult

    End Function

    ''' <summary>
    ''' Fills the threading fields of a sent message from its MIME text. Each Regex.Match takes the
    ''' first occurrence in the whole text; the top-level headers come before the body in MIME
    ''' content.
    ''' </summary>
    Private Sub ParseHeadersFromMessage(ByRef message As Models.Mail.Message.Message)

        Dim EMLcontent As String
        ' The bytes are decoded as UTF-8 before the regexes run.
        EMLcontent = Encoding.UTF8.GetString(message.EMLfile)

        ' Captures the text inside the first pair of angle brackets; example "In-Reply-To:
        ' <abc@x>" captures abc@x.
        Dim reInReplyTo As Match = Regex.Match(EMLcontent, "In-Reply-To:\s*<([^>]+)>", RegexOptions.IgnoreCase)
        If reInReplyTo.Success Then
            message._InReplyTo = reInReplyTo.Groups(1).Value

            'hier ook weer inputdata niet altijd hetzelfde ::::(
            If message._InReplyTo.StartsWith("<") = False AndAlso message._InReplyTo.EndsWith(">") = False Then
                ' The capture cannot contain ">", so an id without a leading "<" is wrapped; the
                ' example above becomes <abc@x>.
                message._InReplyTo = "<" & message._InReplyTo & ">"
            End If

        End If

        ' Matches one or more bracketed ids separated by whitespace, including the line breaks of
        ' a folded header.
        Dim reReferences As Match = Regex.Match(EMLcontent, "References:\s*((<[^>]+>\s*)+)", RegexOptions.IgnoreCase)
        If reReferences.Success Then

            message._References = ""

            ' Each id is rebuilt in brackets and joined with single spaces; example "References:
            ' <a@x>" then a line break and " <b@y>" gives "<a@x> <b@y>".
            Dim allReferences As MatchCollection = Regex.Matches(reReferences.Groups(1).Value, "<([^>]+)>")
            For Each refMatch As Match In allReferences

                If message._References.Length > 0 Then
                    message._References += " "
                End If

                ' The captured id never ends in ">", so in practice the Else branch adds the
                ' brackets.
                If refMatch.Groups(1).Value.StartsWith("<") AndAlso refMatch.Groups(1).Value.EndsWith(">") Then
                    message._References += refMatch.Groups(1).Value
                Else
                    message._References += "<" & refMatch.Groups(1).Value & ">"
                End If
            Next
        End If

        ' Singleline lets the lazy capture cross line breaks, so continuation lines of a folded
        ' value are kept; the capture stops where a line break is followed by a non-space
        ' character (the next header) or at the end of the text.
        Dim reThread As Match = Regex.Match(EMLcontent, "Thread-Index:\s*(.+?)(\r?\n\S|$)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If reThread.Success Then
            ' Example: "Thread-Index: abc" followed by a line break and "Subject: hi" gives abc;
            ' Trim removes surrounding whitespace.
            message._ThreadIndex = reThread.Groups(1).Value.Trim()
        End If

    End Sub

    ''' <summary>
    ''' Creates empty calendar state once so GetCalendar can read user.Calendar.DeltaLink, which it
    ''' does without a null check; an existing Calendar is returned unchanged.
    ''' </summary>
    Public Function InitCalendar(user As Models.User) As Models.UserCalendar
        If user.Calendar Is Nothing Then
            user.Calendar = New Models.UserCalendar With {
                .DeltaLink = ""
            }
        End If
        Return user.Calendar

    End Function

    ''' <summary>
    ''' Reads calendar changes for the user through a calendarView delta query over a date window
    ''' stored on user.Calendar, then loads attachments for events that report them. The window is
    ''' chosen from the stored state: a first full sync, a yearly roll-forward, or continuation from
    ''' the stored DeltaLink. Events from every page are returned together with the current
    ''' DeltaLink.
    ''' </summary>
    Public Function GetCalendar(user As Models.User, SynchStartDate As DateTime) As Models.Calendar.Event.MessageResponse

        InitHttpClient(True)
        Dim url As String
        Dim result As String
        Dim response As HttpResponseMessage

        ' Same on-unless-vbFalse rule as for mail, using the calendar setting.
        Dim EmailLogDebug = (ctx.Env.Setting(SettingType.User, "GarlaLixCalendarLogDebug") <> vbFalse)

        Dim calendarEvents = New List(Of Models.Calendar.Event.Event)

        Dim DeltaStart As String
        Dim DeltaEnd As String
        ' No DeltaLink means a first sync: for a SynchStartDate of day D the window runs from D
        ' minus 3 months to D plus 2 years, and FirstSynch marks the user so callers can tell.
        If String.IsNullOrWhiteSpace(user.Calendar.DeltaLink) Then
            ' Geen Delta link, initial full sync
            user.FirstSynch = True
            ' DeltaCreated records when this window began, which drives the yearly roll-forward
            ' below.
            user.Calendar.DeltaCreated = Date.Now

            ' Tot 3 maanden oud
            user.Calendar.DeltaStart = SynchStartDate.AddMonths(-3)
            ' Tot 2 jaar in de toekomst
            user.Calendar.DeltaEnd = SynchStartDate.AddYears(2)

            ' The time of day of the stored dates is dropped: the window starts at 00:00:00 on the
            ' first day and ends at 23:59:50 on the last.
            DeltaStart = user.Calendar.DeltaStart.ToString("yyyy-MM-ddT00:00:00")
            DeltaEnd = user.Calendar.DeltaEnd.ToString("yyyy-MM-ddT23:59:50")

            url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendarView/delta?startDateTime={DeltaStart}&endDateTime={DeltaEnd}"

        ElseIf user.Calendar.DeltaCreated <= Date.Now.AddYears(-1) Then
            ' Once the delta is a year old, both window ends move one year on and a new delta
            ' query without a link starts; example: window [S, E] becomes [S plus 1 year, E plus 1
            ' year], and DeltaCreated restarts at now.
            user.Calendar.DeltaCreated = Date.Now

            ' Telkens 1 jaar verder gaan
            user.Calendar.DeltaStart = user.Calendar.DeltaStart.AddYears(1)
            user.Calendar.DeltaEnd = user.Calendar.DeltaEnd.AddYears(1)

            DeltaStart = user.Calendar.DeltaStart.ToString("yyyy-MM-ddT00:00:00")
            DeltaEnd = user.Calendar.DeltaEnd.ToString("yyyy-MM-ddT23:59:50")
            url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendarView/delta?startDateTime={DeltaStart}&endDateTime={DeltaEnd}"
        Else
            ' Delta Link bestaat, kijken of er wijzigingen zijn
            url = user.Calendar.DeltaLink
        End If


        ' Paging ends when url becomes empty, either at the deltaLink, at an empty page, on an
        ' empty body or on an error.
        While (url <> "")

            'volgende (verse) link ophalen
            response = _httpClient.GetAsync(url).Result

            If response.IsSuccessStatusCode Then
                result = response.Content.ReadAsStringAsync().Result

                If String.IsNullOrWhiteSpace(result) Then
                    url = ""
                Else
                    Dim obj = JsonConvert.DeserializeObject(Of Models.Calendar.Event.MessageResponse)(result)
                    Dim eventlist = obj.Value

                    If EmailLogDebug Then
                        ' We bewaren elk ontvangen complete bericht
                        StoreInLogDebug(user.EMail, True, "", result, SynchStartDate, "", "", Nothing, Nothing, "")
                    End If

                    ' Unlike GetEmails, the calendar DeltaLink is stored whenever a deltaLink
                    ' arrives, also after a page with no events.
                    If Not String.IsNullOrWhiteSpace(obj.DeltaLink) Then
                        ' Deltalink ingevuld: dit is de laatste respons
                        url = ""
                        user.Calendar.DeltaLink = obj.DeltaLink
                    ElseIf Not String.IsNullOrWhiteSpace(obj.NextLink) Then
                        ' A nextLink is only followed when the page held events.
                        If eventlist IsNot Nothing AndAlso eventlist.Count > 0 Then
                            ' Alleen als echt data is, doorgaan
                            url = obj.NextLink
                        Else
                            url = ""
                        End If
                    Else
                        url = ""
                    End If

                    If eventlist IsNot Nothing AndAlso eventlist.Count > 0 Then
                        calendarEvents.AddRange(eventlist)
                    End If

                End If
            Else
                ' Error opslaan
                url = ""
                ' On an error the loop ends, the stored DeltaLink stays as it was, and events
                ' already gathered are still returned.
                result = response.Content.ReadAsStringAsync().Result

                Dim CalRepEvent = CreateEventMessageResponseCalendar("reading", user.EMail, "", result)
                logger.LogError($"Error reading calendar items for {user.EMail}: {CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}")

                ' Geen exception maar stoppen? Deze gaat waarlchijnlijk per ongeluk
            End If
        End While


        For Each calendarEvent In calendarEvents
            ' Attachments are requested only when HasAttachments has a value and that value is
            ' True; failures leave Attachments unchanged.
            If calendarEvent.HasAttachments.HasValue Then
                If calendarEvent.HasAttachments Then
                    ' Ophalen attachments
                    url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendar/events/{calendarEvent.Id}/attachments"
                    response = _httpClient.GetAsync(url).Result

                    If response.IsSuccessStatusCode Then
                        result = response.Content.ReadAsStringAsync().Result
                        Dim AttachmentList = JsonConvert.DeserializeObject(Of Models.Mail.Message.MessageAttachmentResponse)(result)
                        calendarEvent.Attachments = AttachmentList.Value
                    End If
                End If
            End If

        Next

        ' DeltaLink here is the user's current link, new or unchanged.
        Dim CalendarCollection As New Models.Calendar.Event.MessageResponse With {
               .Value = calendarEvents,
               .DeltaLink = user.Calendar.DeltaLink
            }

        Return CalendarCollection

    End Function

    ''' <summary>
    ''' Returns the Graph error response in the text, or Nothing for non-JSON text. Parse errors are
    ''' swallowed, so this never throws.
    ''' </summary>
    Private Shared Function LeesGraphFout(json As String) As GraphApiErrorResponse
        Try
            ' A body that is not JSON makes DeserializeObject throw, which the Catch turns into
            ' Nothing.
            Return JsonConvert.DeserializeObject(Of GraphApiErrorResponse)(json)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the Graph error code, or an empty string for blank text, non-JSON text or a body
    ''' without a code; it never returns Nothing.
    ''' </summary>
    Private Shared Function LeesGraphFoutCode(json As String) As String
        If String.IsNullOrWhiteSpace(json) Then
            Return ""
        End If

        Dim respons = LeesGraphFout(json)
        If respons IsNot Nothing AndAlso respons.ErrorDetail IsNot Nothing AndAlso respons.ErrorDetail.Code IsNot Nothing Then
            Return respons.ErrorDetail.Code
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Uses ErrorDetail.ToString, so the text is whatever that class produces; an empty string when
    ''' there is no error detail.
    ''' </summary>
    Private Shared Function LeesGraphFoutTekst(json As String) As String
        If String.IsNullOrWhiteSpace(json) Then
            Return ""
        End If

        Dim respons = LeesGraphFout(json)
        If respons IsNot Nothing AndAlso respons.ErrorDetail IsNot Nothing Then
            Return respons.ErrorDetail.ToString()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Tells a real absence from an id the service could not use: True only for HTTP 404 whose
    ''' Graph code does not start with ErrorInvalidId. Examples: 404 with ErrorItemNotFound or with
    ''' no code gives True; 404 with ErrorInvalidIdMalformed gives False; 410 gives False.
    ''' </summary>
    Private Shared Function IsEchtNietGevonden(httpCode As Integer, graphCode As String) As Boolean
        If httpCode <> 404 Then
            Return False
        End If

        ' The comparison ignores case, so any casing of the ErrorInvalidId prefix counts.
        If graphCode IsNot Nothing AndAlso graphCode.StartsWith("ErrorInvalidId", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Wait in seconds before a retry: the Retry-After delta when present, else 5. A Retry-After
    ''' given as a date is ignored.
    ''' </summary>
    Private Shared Function BepaalWachttijd(response As HttpResponseMessage) As Integer
        Dim tijd As Integer = 5

        If response.Headers.RetryAfter IsNot Nothing Then
            If response.Headers.RetryAfter.Delta.HasValue Then
                tijd = CInt(response.Headers.RetryAfter.Delta.Value.TotalSeconds)
            End If
        End If

        ' Clamped to 1 through 30 seconds; example: Retry-After 120 gives 30, Retry-After 0 gives
        ' 1.
        If tijd < 1 Then tijd = 1
        If tijd > 30 Then tijd = 30

        Return tijd
    End Function

    ''' <summary>
    ''' Deletes are logged as outgoing with no sent JSON, so the Json column keeps its database
    ''' default.
    ''' </summary>
    Private Sub StoreInLogDelete(email As String, requestID As String, url As String, jsonReceived As String, exchangeID As String, isSuccess As Boolean, errorTekst As String)
        StoreInLog("O", Settings.QueActions.Delete, email, requestID, url, "", jsonReceived, exchangeID, isSuccess, errorTekst)
    End Sub

    ''' <summary>
    ''' Declines, like deletes, are logged as outgoing without sent JSON.
    ''' </summary>
    Private Sub StoreInLogDecline(email As String, requestID As String, url As String, jsonReceived As String, exchangeID As String, isSuccess As Boolean, errorTekst As String)
        StoreInLog("O", Settings.QueActions.Decline, email, requestID, url, "", jsonReceived, exchangeID, isSuccess, errorTekst)
    End Sub

    ''' <summary>
    ''' Used for the event PATCH and for each attachment listing, upload and delete that follows it.
    ''' </summary>
    Private Sub StoreInLogOutgoingUpdate(email As String, requestID As String, url As String, jsonSent As String, jsonReceived As String, exchangeID As String, isSuccess As Boolean, errorTekst As String)
        StoreInLog("O", Settings.QueActions.Update, email, requestID, url, jsonSent, jsonReceived, exchangeID, isSuccess, errorTekst)
    End Sub

    ''' <summary>
    ''' Used for the event POST and for each attachment upload to the new event.
    ''' </summary>
    Private Sub StoreInLogOutgoingCreate(email As String, requestID As String, url As String, jsonSent As String, jsonReceived As String, exchangeID As String, isSuccess As Boolean, errorTekst As String)
        StoreInLog("O", Settings.QueActions.[New], email, requestID, url, jsonSent, jsonReceived, exchangeID, isSuccess, errorTekst)
    End Sub

    ''' <summary>
    ''' Writes one row to GarlaLixLog. Empty strings are not written at all, so those columns keep
    ''' their database default.
    ''' </summary>
    Private Sub StoreInLog(Direction As String, action As Settings.QueActions, email As String, requestID As String, url As String, jsonSent As String, jsonReceived As String, exchangeID As String, isSuccess As Boolean, errorTekst As String)
        ' Email, Direction, Action, Success and SysCreated are written for every row; the other
        ' columns only when their value is not blank.
        Dim insert = New InsertBuilder(ctx.Conn())
        insert.Table = "GarlaLixLog"
        If Not String.IsNullOrWhiteSpace(requestID) Then
            insert.AppendField("RequestID", requestID)
        End If
        insert.AppendField("Email", email)
        insert.AppendField("Direction", Direction)
        If Not String.IsNullOrWhiteSpace(url) Then
            insert.AppendField("Url", url)
        End If
        If Not String.IsNullOrWhiteSpace(jsonSent) Then
            insert.AppendField("Json", jsonSent)
        End If
        If Not String.IsNullOrWhiteSpace(jsonReceived) Then
            insert.AppendField("JsonResponse", jsonReceived)
        End If
        ' The action is stored as the integer value of the enum member.
        insert.AppendField("Action", CInt(action))
        If Not String.IsNullOrWhiteSpace(exchangeID) Then
            insert.AppendField("ExchangeID", exchangeID)
        End If
        ' IIf returns an Object holding 1 for success and 0 for failure.
        insert.AppendField("Success", IIf(isSuccess, 1, 0))
        If Not String.IsNullOrWhiteSpace(errorTekst) Then
            insert.AppendField("Error", errorTekst)
        End If

        ' SysCreated uses local time from Date.Now.
        insert.AppendField("SysCreated", Date.Now)
        ctx.Conn().Exec(insert)

    End Sub

    ''' <summary>
    ''' Writes one row to GarlaLixDebugLog. Direction is "I" for received and "O" for sent data.
    ''' </summary>
    Private Sub StoreInLogDebug(email As String, IsIncoming As Boolean, requestID As String, json As String, SynchStartDate As Date, itemID As String, seriesMasterId As String, StartDate As Date?, EndDate As Date?, Subject As String)
        ' Direction, Email, Json and SynchStartDate are written for every row; the ids, dates,
        ' subject and request id only when present.
        Dim insert As New InsertBuilder(ctx.Conn())
        insert.Table = "GarlaLixDebugLog"
        insert.AppendField("Email", email)
        insert.AppendField("Direction", If(IsIncoming, "I", "O"))
        If Not String.IsNullOrWhiteSpace(itemID) Then
            insert.AppendField("ExchangeID", itemID)
        End If
        If Not String.IsNullOrWhiteSpace(seriesMasterId) Then
            insert.AppendField("MasterExchangeID", seriesMasterId)
        End If
        ' Json is written even when empty, as the delete and decline calls pass an empty string.
        insert.AppendField("Json", json)
        If StartDate.HasValue Then
            insert.AppendField("StartDate", StartDate.Value)
        End If
        If EndDate.HasValue Then
            insert.AppendField("EndDate", EndDate.Value)
        End If
        If Not String.IsNullOrWhiteSpace(Subject) Then
            insert.AppendField("Subject", Subject)
        End If
        If Not String.IsNullOrWhiteSpace(requestID) Then
            insert.AppendField("FoundRequestID", requestID)
        End If
        ' SynchStartDate comes from the caller; the calendar methods pass the
        ' GarlaLixCalendarSince setting or, in GetCalendar, the date given to it.
        insert.AppendField("SynchStartDate", SynchStartDate)
        insert.AppendField("SysCreated", Date.Now)
        ctx.Conn().Exec(insert)

    End Sub

    ''' <summary>
    ''' Writes one row to GarlaLixDebugLogEmail. GetEmails passes Subject "ERROR" to mark a failed
    ''' Graph response.
    ''' </summary>
    Private Sub StoreInLogDebugEmail(email As String, requestID As String, documentID As String, json As String, itemID As String, ConversationId As String, ConversationIndex As String, internetMessageId As String, Subject As String, IsInbox As Boolean)
        ' GetEmails fills only email, json, subject and IsInbox, so the id and conversation
        ' columns of its rows keep their defaults.
        Dim insert As New InsertBuilder(ctx.Conn())
        insert.Table = "GarlaLixDebugLogEmail"
        insert.AppendField("Email", email)
        If Not String.IsNullOrWhiteSpace(itemID) Then
            insert.AppendField("ExchangeID", itemID)
        End If
        If Not String.IsNullOrWhiteSpace(ConversationId) Then
            insert.AppendField("ConversationId", ConversationId)
        End If
        If Not String.IsNullOrWhiteSpace(ConversationIndex) Then
            insert.AppendField("ConversationIndex", ConversationIndex)
        End If
        If Not String.IsNullOrWhiteSpace(internetMessageId) Then
            insert.AppendField("internetMessageId", internetMessageId)
        End If
        If Not String.IsNullOrWhiteSpace(Subject) Then
            insert.AppendField("Subject", Subject)
        End If
        insert.AppendField("Json", json)
        ' IsInbox is stored as 1 or 0.
        insert.AppendField("IsInbox", If(IsInbox, 1, 0))
        If Not String.IsNullOrWhiteSpace(requestID) Then
            insert.AppendField("FoundRequestID", requestID)
        End If
        If Not String.IsNullOrWhiteSpace(documentID) Then
            insert.AppendField("FoundDocumentID", documentID)
        End If
        insert.AppendField("SysCreated", Date.Now)
        ctx.Conn().Exec(insert)

    End Sub


    ''' <summary>
    ''' ErrorOccured is always True. If the body is not JSON, deserialises to Nothing or holds no
    ''' error detail, code and message stay empty.
    ''' </summary>
    Private Function CreateEventMessageResponseCalendar(action As String, user As String, RequestID As String, resultText As String) As Models.Calendar.Event.MessageResponse
        ' https://learn.microsoft.com/en-us/graph/errors?source=recommendations
        Dim fouteCode = ""
        ' Code and message stay empty unless the body holds a Graph error detail, so log lines
        ' built from them can read " - ".
        Dim fouteTekst = ""


        ' Parsing goes through LeesGraphFout, so a non-JSON body never throws here.
        Dim GraphFout = LeesGraphFout(resultText)
        If GraphFout IsNot Nothing AndAlso GraphFout.ErrorDetail IsNot Nothing Then
            fouteCode = GraphFout.ErrorDetail.Code
            fouteTekst = GraphFout.ErrorDetail.Message

            GraphFout.ToString()
        End If

        Dim Reported As New Models.Calendar.Event.MessageResponse With {.ErrorOccured = True, .ErrorCode = fouteCode, .ErrorMessage = fouteTekst, .RequestID = RequestID}

        Return Reported

    End Function

    ''' <summary>
    ''' Mail counterpart of the calendar builder: sets "Unknown error" when the body holds no Graph
    ''' error detail and also carries the folder name and document id.
    ''' </summary>
    Private Function CreateEventMessageResponseEmail(action As String, user As String, folderName As String, RequestID As String, DocumentID As String, resultText As String) As Models.Mail.Message.MessageResponse
        ' https://learn.microsoft.com/en-us/graph/errors?source=recommendations
        Dim fouteCode = ""
        Dim fouteTekst = ""

        Dim GraphFout = LeesGraphFout(resultText)
        ' Both the missing-response and missing-detail cases get the fallback text with an empty
        ' code.
        If GraphFout Is Nothing OrElse GraphFout.ErrorDetail Is Nothing Then
            fouteTekst = "Unknown error"
        Else
            fouteCode = GraphFout.ErrorDetail.Code
            fouteTekst = GraphFout.ErrorDetail.Message
            GraphFout.ToString()
        End If
        Dim Reported As New Models.Mail.Message.MessageResponse With {
                .ErrorOccured = True,
                .ErrorCode = fouteCode,
                .ErrorMessage = fouteTekst,
                .RequestID = RequestID,
                .DocumentID = DocumentID,
                .FolderName = folderName
                }

        Return Reported

    End Function


    ''' <summary>
    ''' Outcome of ProbeEventAsync: Result is the verdict, Item the event when it exists, and Status
    ''' a short text for logging.
    ''' </summary>
    Public Class ProbeUitkomst
        ''' <summary>
        ''' Starts at Unknown, so any path that never sets it reports an unconfirmed outcome.
        ''' </summary>
        Public Property Result As ProbeResult = ProbeResult.Unknown
        Public Property Item As Models.Calendar.Event.Event
        Public Property Status As String = ""
    End Class

    ''' <summary>
    ''' Unknown means existence could not be confirmed either way; NotFound is only used when
    ''' IsEchtNietGevonden says the item is really gone.
    ''' </summary>
    Public Enum ProbeResult
        Unknown = 0
        Exists = 1
        NotFound = 2
    End Enum


    ''' <summary>
    ''' Makes the user's master categories match the given list: categories missing by name
    ''' (case-insensitive) are created, and existing ones whose color differs are patched. Failures
    ''' are logged per category; ErrorInvalidUser stops the remaining work for this user.
    ''' </summary>
    Public Async Function InitCategoriesAsync(user As Models.User, categories As List(Of Models.Calendar.OutlookCategory)) As Task

        InitHttpClient()

        ' Null properties are left out of the JSON, so a PATCH only changes the fields that are
        ' set.
        Dim jsonSettings As New JsonSerializerSettings With {
            .NullValueHandling = NullValueHandling.Ignore
        }

        Dim url As String = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/outlook/masterCategories"
        Dim response = Await _httpClient.GetAsync(url)

        If response.IsSuccessStatusCode Then
            Dim result As String = Await response.Content.ReadAsStringAsync()
            Dim categorylist = JsonConvert.DeserializeObject(Of Models.Calendar.CategoryResponse)(result)

            Dim newcategories As New List(Of Models.Calendar.OutlookCategory)
            For Each category In categories
                ' SingleOrDefault throws when two existing categories share the display name
                ' case-insensitively.
                Dim FoundCategory = categorylist.Value.SingleOrDefault(Function(x) String.Compare(x.DisplayName, category.DisplayName, True) = 0)
                If FoundCategory Is Nothing Then
                    ' An empty Id marks the category for a POST below; the caller's object is
                    ' changed in place.
                    category.Id = ""
                    newcategories.Add(category)
                Else
                    ' An existing category is left alone when no color is wanted and it already
                    ' has preset0. Otherwise the colors are compared case-insensitively; example:
                    ' wanted color Nothing against preset3 differs, so a PATCH is sent whose body
                    ' leaves the color out.
                    If category.Color IsNot Nothing OrElse FoundCategory.Color <> "preset0" Then
                        If String.Compare(FoundCategory.Color, category.Color, True) <> 0 Then
                            category.Id = FoundCategory.Id
                            newcategories.Add(category)
                        End If
                    End If
                End If
            Next

            ' Creates and updates run one after another in the order of the given list.
            If newcategories.Count > 0 Then
                For Each newcategory In newcategories
                    Dim Fout As String
                    Dim kleur = JsonConvert.SerializeObject(newcategory, jsonSettings)
                    Dim content As New StringContent(kleur, Encoding.UTF8, "application/json")

                    ' An empty Id means create (POST); otherwise the existing category is patched
                    ' by Id.
                    If String.IsNullOrEmpty(newcategory.Id) Then
                        url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/outlook/masterCategories"
                        response = Await _httpClient.PostAsync(url, content)
                    Else
                        url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/outlook/masterCategories/{newcategory.Id}"
                        response = Await _httpClient.PatchAsync(url, content)
                    End If


                    If Not response.IsSuccessStatusCode Then
                        Fout = ""
                        If String.IsNullOrEmpty(newcategory.Id) Then
                            Fout = $"Error creating category '{newcategory.DisplayName}' for user {user.EMail}: "
                        Else
                            Fout = $"Error updating category '{newcategory.DisplayName}' for user {user.EMail}: "
                        End If
                        Dim resultText As String = Await response.Content.ReadAsStringAsync()

                        Dim GraphFout = LeesGraphFout(resultText)
                        ' Without a parseable error body only "Unknown error" is appended to the
                        ' log text.
                        If GraphFout Is Nothing Then
                            Fout += "Unknown error"
                        Else
                            Fout += GraphFout.ToString
                        End If
                        logger.LogError(Fout)
                        If GraphFout IsNot Nothing AndAlso GraphFout.ErrorDetail IsNot Nothing Then
                            ' With ErrorInvalidUser the remaining categories for this user are
                            ' skipped.
                            If GraphFout.ErrorDetail.Code = "ErrorInvalidUser" Then
                                ' Account bestaat niet meer
                                Exit For
                            End If
                        End If

                    End If

                Next

            End If
        Else
            ' When the master list cannot be read, nothing is created or patched; the error is
            ' only logged.
            Dim Fout As String
            Fout = $"Error reading Categories for user {user.EMail}: "
            Dim resultText As String = Await response.Content.ReadAsStringAsync()
            Dim GraphFout = LeesGraphFout(resultText)
            If GraphFout Is Nothing Then
                Fout += "Unknown error"
            Else
                Fout += GraphFout.ToString
            End If
            logger.LogError(Fout)

        End If

    End Function

    ''' <summary>
    ''' Reads one event by Id. Only id and subject are selected, so other properties of the returned
    ''' event stay unset. Returns Nothing after logging when the request fails.
    ''' </summary>
    Public Async Function GetCalendarItemAsync(user As Models.User, id As String) As Task(Of Models.Calendar.Event.Event)

        InitHttpClient(True)

        Dim url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/events/{id}?$select=id,subject"

        Dim EmailLogDebug = (ctx.Env.Setting(SettingType.User, "GarlaLixCalendarLogDebug") <> vbFalse)
        ' The GarlaLixCalendarSince setting, with today as default, only feeds the debug log row.
        Dim FirstSynchStartDate As Date = ctx.Env.Setting(SettingType.User, "GarlaLixCalendarSince", Date.Now.Date)

        Dim response = Await _httpClient.GetAsync(url)

        ' The body is deserialized without a status-based fallback; a success with an unexpected
        ' body can still yield Nothing.
        If response.IsSuccessStatusCode Then
            Dim result As String = Await response.Content.ReadAsStringAsync()
            Dim calendarEvent = JsonConvert.DeserializeObject(Of Models.Calendar.Event.Event)(result)

            If EmailLogDebug Then
                ' We bewaren elk ontvangen complete bericht
                StoreInLogDebug(user.EMail, True, "", result, FirstSynchStartDate, "", "", Nothing, Nothing, "")
            End If

            Return calendarEvent

        Else
            Dim resultText As String = Await response.Content.ReadAsStringAsync()

            Dim CalRepEvent = CreateEventMessageResponseCalendar("reading", user.EMail, "", resultText)

            logger.LogError($"Error reading calendar items for {user.EMail}: {CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}")

            ' Geen exception maar stoppen?
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Creates each event with a POST and then uploads its attachments to the new event. Returns
    ''' Nothing for a null or empty list, otherwise one MessageResponse per item in input order: on
    ''' success Value holds the created event and RequestID is carried over; on failure the parsed
    ''' error is returned. Every attempt is written to GarlaLixLog.
    ''' </summary>
    Public Async Function CreateCalendarEventsAsync(user As Models.User, calendarItems As List(Of Models.Calendar.Event.EventCreate)) As Task(Of List(Of Models.Calendar.Event.MessageResponse))

        Dim resp As HttpResponseMessage
        Dim result As String

        ' Callers get Nothing, not an empty list, when there is nothing to create.
        If calendarItems Is Nothing OrElse calendarItems.Count = 0 Then
            Return Nothing
        End If


        ' The client is initialised once for the whole batch, so one token serves all items.
        InitHttpClient(True)

        Dim CalendarRepons As New List(Of Models.Calendar.Event.MessageResponse)

        Dim EmailLogDebug = (ctx.Env.Setting(SettingType.User, "GarlaLixCalendarLogDebug") <> vbFalse)
        Dim FirstSynchStartDate As Date = ctx.Env.Setting(SettingType.User, "GarlaLixCalendarSince", Date.Now.Date)


        Dim jsonSettings As New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore
            }

        Dim attachments As List(Of Models.Mail.Message.MessageAttachment)
        Dim jsonChange As String
        Dim url As String
        For Each calendarItem In calendarItems
            ' Attachments are held aside and the event is posted without them; the caller's item
            ' keeps Attachments and HasAttachments as Nothing after the call.
            attachments = calendarItem.Attachments
            calendarItem.Attachments = Nothing
            calendarItem.HasAttachments = Nothing

            ' jsonChange holds the event JSON here; the debug log and failure log below rely on
            ' that.
            jsonChange = JsonConvert.SerializeObject(calendarItem, jsonSettings)

            Dim content As New StringContent(jsonChange, Encoding.UTF8, "application/json")

            url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendar/events"
            resp = Await _httpClient.PostAsync(url, content)

            If resp.IsSuccessStatusCode Then
                Dim respJson = Await resp.Content.ReadAsStringAsync()

                Dim AfspraakRespons As Models.Calendar.Event.Event = JsonConvert.DeserializeObject(Of Models.Calendar.Event.Event)(respJson)

                ' The returned event carries the caller's RequestID so results can be matched to
                ' requests.
                AfspraakRespons.RequestID = calendarItem.RequestID

                ' The success row stores the new event Id as ExchangeID.
                StoreInLogOutgoingCreate(user.EMail, calendarItem.RequestID, url, jsonChange, respJson, AfspraakRespons.Id, True, "")

                If EmailLogDebug Then
                    ' We bewaren elk wegesturde complete bericht
                    StoreInLogDebug(user.EMail, False, calendarItem.RequestID, jsonChange, FirstSynchStartDate, AfspraakRespons.Id, AfspraakRespons.SeriesMasterId, calendarItem.Start.AsDateTime, calendarItem.End.AsDateTime, calendarItem.Subject)
                End If

                If attachments IsNot Nothing AndAlso attachments.Count > 0 Then
                    ' Attachments toevoegen
                    Dim AttachmentUrl = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendar/events/{AfspraakRespons.Id}/attachments"
                    ' Each attachment is uploaded separately to the new event; a failed upload is
                    ' logged but the item's response still reports success.
                    For Each AttachmentToCreate In attachments

                        Dim newAttachment = New Models.Calendar.Event.EventAttachmentCreate With {
                            .Name = AttachmentToCreate.Name,
                            .ContentBytes = AttachmentToCreate.ContentBytes,
                            .ContentType = AttachmentToCreate.ContentType
                        }
                        jsonChange = JsonConvert.SerializeObject(newAttachment, jsonSettings)
                        content = New StringContent(jsonChange, Encoding.UTF8, "application/json")
                        resp = Await _httpClient.PostAsync(AttachmentUrl, content)
                        If resp.IsSuccessStatusCode Then
                            StoreInLogOutgoingCreate(user.EMail, calendarItem.RequestID, AttachmentUrl, jsonChange, "", AfspraakRespons.Id, True, "")
                        Else
                            result = Await resp.Content.ReadAsStringAsync()
                            Dim CalRepEvent = CreateEventMessageResponseCalendar("creating", user.EMail, calendarItem.RequestID, result)
                            logger.LogError($"Error uploading attachment {AttachmentToCreate.Name} for request {calendarItem.RequestID}: {CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}")

                            StoreInLogOutgoingCreate(user.EMail, calendarItem.RequestID, AttachmentUrl, jsonChange, result, AfspraakRespons.Id, False, $"{CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}")
                        End If
                    Next
                End If

                ' The success response wraps the created event in Value with the item's RequestID.
                Dim CalRepEvent2 = New Models.Calendar.Event.MessageResponse With {
                            .Value = New List(Of Models.Calendar.Event.Event) From {AfspraakRespons},
                            .RequestID = calendarItem.RequestID
                        }
                CalendarRepons.Add(CalRepEvent2)
            Else
                ' A failed POST means no attachment uploads for this item.
                result = Await resp.Content.ReadAsStringAsync()
                Dim CalRepEvent = CreateEventMessageResponseCalendar("creating", user.EMail, calendarItem.RequestID, result)

                CalendarRepons.Add(CalRepEvent)
                Dim Foutvermelding = $"{CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}"

                StoreInLogOutgoingCreate(user.EMail, calendarItem.RequestID, url, jsonChange, result, "", False, Foutvermelding)


                If EmailLogDebug Then
                    ' We bewaren elk wegesturde complete bericht
                    StoreInLogDebug(user.EMail, False, calendarItem.RequestID, jsonChange, FirstSynchStartDate, "", "", calendarItem.Start.AsDateTime, calendarItem.End.AsDateTime, calendarItem.Subject)
                End If

            End If

        Next

        Return CalendarRepons
    End Function
    ''' <summary>
    ''' Patches each event and then brings its attachments in line by name. Like the create method
    ''' it returns Nothing for empty input and otherwise one response per item in input order,
    ''' logging every request to GarlaLixLog.
    ''' </summary>
    Public Async Function UpdateCalendarEventsAsync(user As Models.User, calendarItems As List(Of Models.Calendar.Event.Event)) As Task(Of List(Of Models.Calendar.Event.MessageResponse))

        Dim resp As HttpResponseMessage
        Dim result As String
        Dim Afspraakrespons As Models.Calendar.Event.Event

        ' As with create, an empty or null list yields Nothing.
        If calendarItems Is Nothing OrElse calendarItems.Count = 0 Then
            Return Nothing
        End If


        InitHttpClient(True)

        Dim CalendarRepons As New List(Of Models.Calendar.Event.MessageResponse)

        Dim EmailLogDebug = (ctx.Env.Setting(SettingType.User, "GarlaLixCalendarLogDebug") <> vbFalse)
        Dim FirstSynchStartDate As Date = ctx.Env.Setting(SettingType.User, "GarlaLixCalendarSince", Date.Now.Date)

        Dim jsonSettings As New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore
            }

        Dim attachments As List(Of Models.Mail.Message.MessageAttachment)
        Dim jsonChange As String
        Dim url As String
        For Each calendarItem In calendarItems
            ' Attachments are taken off the item before serializing, so the PATCH never carries
            ' attachment data and the caller's item loses them.
            attachments = calendarItem.Attachments
            calendarItem.Attachments = Nothing
            calendarItem.HasAttachments = Nothing

            jsonChange = JsonConvert.SerializeObject(calendarItem, jsonSettings)


            Dim content As New StringContent(jsonChange, Encoding.UTF8, "application/json")

            ' The PATCH goes to the caller's event Id; the ids used for attachments later come
            ' from the response.
            url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendar/events/{calendarItem.Id}"
            resp = Await _httpClient.PatchAsync(url, content)

            If resp.IsSuccessStatusCode Then
                Dim respJson = Await resp.Content.ReadAsStringAsync()

                ' The response event decides whether existing attachments must be listed.
                Afspraakrespons = JsonConvert.DeserializeObject(Of Models.Calendar.Event.Event)(respJson)
                Afspraakrespons.RequestID = calendarItem.RequestID

                StoreInLogOutgoingUpdate(user.EMail, calendarItem.RequestID, url, jsonChange, respJson, calendarItem.Id, True, "")

                If EmailLogDebug Then
                    ' We bewaren elk wegesturde complete bericht
                    StoreInLogDebug(user.EMail, False, calendarItem.RequestID, jsonChange, FirstSynchStartDate, Afspraakrespons.Id, Afspraakrespons.SeriesMasterId, calendarItem.Start.AsDateTime, calendarItem.End.AsDateTime, calendarItem.Subject)
                End If

                Dim newAttachments As List(Of Models.Mail.Message.MessageAttachment) = Nothing
                ' Existing attachments are listed only when the patched event reports
                ' HasAttachments True; if listing fails, the list stays Nothing and is treated as
                ' empty, so every wanted attachment is uploaded and none is deleted.
                If Afspraakrespons.HasAttachments = True Then
                    ' Ophalen attachments
                    url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendar/events/{calendarItem.Id}/attachments?$select=id,name"
                    resp = Await _httpClient.GetAsync(url)

                    If resp.IsSuccessStatusCode Then
                        result = Await resp.Content.ReadAsStringAsync()
                        Dim AttachmentList = JsonConvert.DeserializeObject(Of Models.Mail.Message.MessageAttachmentResponse)(result)
                        ' Only id and name are selected, which is all the name comparison and the
                        ' deletes need.
                        newAttachments = AttachmentList.Value

                        StoreInLogOutgoingUpdate(user.EMail, calendarItem.RequestID, url, "", result, calendarItem.Id, True, "")
                    Else
                        result = Await resp.Content.ReadAsStringAsync()
                        Dim CalRepEvent = CreateEventMessageResponseCalendar("updating", user.EMail, calendarItem.RequestID, result)
                        Dim Foutvermelding = $"{CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}"
                        StoreInLogOutgoingUpdate(user.EMail, calendarItem.RequestID, url, "", result, calendarItem.Id, False, Foutvermelding)

                    End If
                End If

                ' Kijk wat er gewijzigd moet worden
                If newAttachments Is Nothing Then
                    ' Treats a missing list as no existing attachments.
                    newAttachments = New List(Of Models.Mail.Message.MessageAttachment)
                End If

                ' Attachments are compared by name only, case-insensitively; content of same-name
                ' attachments is not compared.
                Dim NewAttachmentsToAdd = New List(Of Models.Mail.Message.MessageAttachment)
                Dim AttachmentsToRemove = New List(Of Models.Mail.Message.MessageAttachment)

                ' Example: wanted [a.pdf, B.docx] and existing [A.PDF, c.txt] give B.docx to add
                ' and c.txt to remove.
                If attachments IsNot Nothing AndAlso attachments.Count > 0 Then
                    For Each Newattachment In attachments
                        If Not newAttachments.Any(Function(x)
                                                      Return String.Compare(x.Name, Newattachment.Name, True) = 0
                                                  End Function) Then
                            NewAttachmentsToAdd.Add(Newattachment)
                        End If
                    Next
                    For Each oldAttachmentName In newAttachments
                        If Not attachments.Any(Function(x)
                                                   Return String.Compare(x.Name, oldAttachmentName.Name, True) = 0
                                               End Function) Then
                            AttachmentsToRemove.Add(oldAttachmentName)
                        End If
                    Next
                ElseIf newAttachments.Count > 0 Then
                    ' When the caller passed no attachments, every existing attachment is removed.
                    AttachmentsToRemove.AddRange(newAttachments)
                End If


                ' Uploads go to the event Id returned by the PATCH.
                url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendar/events/{Afspraakrespons.Id}/attachments"

                ' A failed upload is logged and written to GarlaLixLog but does not turn the
                ' item's response into an error.
                If NewAttachmentsToAdd.Count > 0 Then
                    For Each AttachmentToCreate In NewAttachmentsToAdd

                        Dim newAttachment = New Models.Calendar.Event.EventAttachmentCreate With {
                            .Name = AttachmentToCreate.Name,
                            .ContentBytes = AttachmentToCreate.ContentBytes,
                            .ContentType = AttachmentToCreate.ContentType
                        }
                        jsonChange = JsonConvert.SerializeObject(newAttachment, jsonSettings)
                        content = New StringContent(jsonChange, Encoding.UTF8, "application/json")
                        resp = Await _httpClient.PostAsync(url, content)
                        If resp.IsSuccessStatusCode Then
                            StoreInLogOutgoingUpdate(user.EMail, calendarItem.RequestID, url, jsonChange, "", calendarItem.Id, True, "")
                        Else
                            result = Await resp.Content.ReadAsStringAsync()
                            Dim CalRepEvent = CreateEventMessageResponseCalendar("creating", user.EMail, calendarItem.RequestID, result)
                            Dim Foutvermelding = $"{CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}"
                            logger.LogError($"Error uploading attachment {AttachmentToCreate.Name} for request {calendarItem.RequestID}: {CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}")

                            StoreInLogOutgoingUpdate(user.EMail, calendarItem.RequestID, url, jsonChange, result, calendarItem.Id, False, Foutvermelding)

                        End If
                    Next
                End If

                If AttachmentsToRemove.Count > 0 Then
                    Dim AttachmentUrl As String
                    For Each AttachmentToRemove In AttachmentsToRemove

                        ' Entries without an Id cannot be addressed and are skipped without a
                        ' request.
                        If String.IsNullOrWhiteSpace(AttachmentToRemove.Id) Then
                            ' OOK OK
                        Else
                            ' Each delete addresses the attachment by its own Id below the patched
                            ' event.
                            AttachmentUrl = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendar/events/{Afspraakrespons.Id}/attachments/{AttachmentToRemove.Id}"
                            resp = Await _httpClient.DeleteAsync(AttachmentUrl)

                            If resp.IsSuccessStatusCode Then
                                StoreInLogOutgoingUpdate(user.EMail, calendarItem.RequestID, AttachmentUrl, jsonChange, "", calendarItem.Id, True, "")
                            Else
                                result = Await resp.Content.ReadAsStringAsync()
                                Dim CalRepEvent = CreateEventMessageResponseCalendar("creating", user.EMail, calendarItem.RequestID, result)
                                Dim Foutvermelding = $"{CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}"
                                logger.LogError($"Error deleting attachment {AttachmentToRemove.Name} for request {calendarItem.RequestID}: {CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}")

                                StoreInLogOutgoingUpdate(user.EMail, calendarItem.RequestID, AttachmentUrl, jsonChange, result, calendarItem.Id, False, Foutvermelding)

                            End If

                        End If
                    Next
                End If

                ' The success response wraps the patched event with the item's RequestID, whatever
                ' happened to the attachments.
                Dim CalRepEvent2 = New Models.Calendar.Event.MessageResponse With {
                            .Value = New List(Of Models.Calendar.Event.Event) From {Afspraakrespons},
                            .RequestID = calendarItem.RequestID
                        }
                CalendarRepons.Add(CalRepEvent2)


            Else
                ' A failed PATCH skips all attachment work for this item.
                result = Await resp.Content.ReadAsStringAsync()
                Dim CalRepEvent = CreateEventMessageResponseCalendar("updating", user.EMail, calendarItem.RequestID, result)
                CalendarRepons.Add(CalRepEvent)
                Dim Foutvermelding = $"{CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}"

                StoreInLogOutgoingUpdate(user.EMail, calendarItem.RequestID, url, jsonChange, result, calendarItem.Id, False, Foutvermelding)


                If EmailLogDebug Then
                    ' We bewaren elk wegesturde complete bericht
                    StoreInLogDebug(user.EMail, False, calendarItem.RequestID, jsonChange, FirstSynchStartDate, calendarItem.Id, "", calendarItem.Start.AsDateTime, calendarItem.End.AsDateTime, calendarItem.Subject)
                End If

            End If

        Next

        Return CalendarRepons

    End Function

    ''' <summary>
    ''' Deletes events by Id with retries on throttling and server errors. Items without an Id get a
    ''' plain response without error and no request. A 404 that IsEchtNietGevonden accepts counts as
    ''' success, since the event is already gone; other failures get an error code and message.
    ''' Returns Nothing for empty input, otherwise one response per item.
    ''' </summary>
    Public Async Function DeleteCalendarEventsAsync(user As Models.User, calendarItems As List(Of Models.Calendar.Event.EventDelete)) As Task(Of List(Of Models.Calendar.Event.MessageResponse))
        Dim resp As HttpResponseMessage

        ' As with the other batch methods, empty input yields Nothing.
        If calendarItems Is Nothing OrElse calendarItems.Count = 0 Then
            Return Nothing
        End If

        InitHttpClient(True)

        Dim CalendarRepons As New List(Of Models.Calendar.Event.MessageResponse)

        Dim EmailLogDebug = (ctx.Env.Setting(SettingType.User, "GarlaLixCalendarLogDebug") <> vbFalse)
        Dim FirstSynchStartDate As Date = ctx.Env.Setting(SettingType.User, "GarlaLixCalendarSince", Date.Now.Date)

        Dim jsonSettings As New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore
            }

        For Each calendarItem In calendarItems

            ' No request is sent for an item without an Id; the response only carries the
            ' RequestID.
            If String.IsNullOrWhiteSpace(calendarItem.Id) Then
                CalendarRepons.Add(New Models.Calendar.Event.MessageResponse With {.RequestID = calendarItem.RequestID})
            Else
                Dim url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendar/events/{calendarItem.Id}"
                ' A factory is passed because a request has to be rebuilt for each attempt; url is
                ' declared inside the loop, so each item's lambda sees its own address.
                resp = Await VerstuurMetRetryAsync(Function() _httpClient.DeleteAsync(url))

                Dim CalRepEvent = New Models.Calendar.Event.MessageResponse
                CalRepEvent.RequestID = calendarItem.RequestID

                ' Status here is the last attempt's status after any retries.
                If resp.IsSuccessStatusCode Then
                    StoreInLogDelete(user.EMail, calendarItem.RequestID, url, "", calendarItem.Id, True, "")
                Else
                    Dim respJson = Await resp.Content.ReadAsStringAsync()

                    ' The HTTP status and Graph code together decide whether a failure means the
                    ' event is already gone.
                    Dim httpCode As Integer = CInt(resp.StatusCode)
                    Dim graphCode As String = LeesGraphFoutCode(respJson)
                    ' Example: 404 with ErrorItemNotFound is logged as success with the note that
                    ' the item was already gone, and the response carries no error.
                    If IsEchtNietGevonden(httpCode, graphCode) Then
                        StoreInLogDelete(user.EMail, calendarItem.RequestID, url, respJson, calendarItem.Id, True, $"{graphCode} - item was already gone")
                    Else
                        CalRepEvent.ErrorOccured = True
                        ' Without a Graph code the error code becomes "HTTP" plus the status, for
                        ' example HTTP 503.
                        CalRepEvent.ErrorCode = If(String.IsNullOrWhiteSpace(graphCode), $"HTTP {httpCode}", graphCode)
                        ' Without Graph error text the HTTP reason phrase is used.
                        CalRepEvent.ErrorMessage = If(String.IsNullOrWhiteSpace(LeesGraphFoutTekst(respJson)), resp.ReasonPhrase, LeesGraphFoutTekst(respJson))
                        StoreInLogDelete(user.EMail, calendarItem.RequestID, url, respJson, calendarItem.Id, False, $"{CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}")
                    End If
                End If

                ' Every item with an Id gets exactly one response, success or failure.
                CalendarRepons.Add(CalRepEvent)

                ' The debug row holds no JSON because a DELETE sends no body.
                If EmailLogDebug Then
                    ' We bewaren elk ontvangen complete bericht
                    StoreInLogDebug(user.EMail, False, calendarItem.RequestID, "", FirstSynchStartDate, calendarItem.Id, "", Nothing, Nothing, "")
                End If
            End If
        Next

        Return CalendarRepons
    End Function


    ''' <summary>
    ''' Declines each event with a POST to its decline action, without retries. Returns Nothing for
    ''' empty input, otherwise one response per item in input order; failures carry the parsed Graph
    ''' error.
    ''' </summary>
    Public Async Function DeclineCalendarEventsAsync(user As Models.User, calendarItems As List(Of Models.Calendar.Event.EventDecline)) As Task(Of List(Of Models.Calendar.Event.MessageResponse))

        ' https://developer.microsoft.com/nl-nl/graph/docs/api-reference/v1.0/api/event_decline

        If calendarItems Is Nothing OrElse calendarItems.Count = 0 Then
            ' Empty input yields Nothing, as in the other batch methods.
            Return Nothing
        End If

        InitHttpClient(True)

        Dim CalendarRepons As New List(Of Models.Calendar.Event.MessageResponse)

        Dim EmailLogDebug = (ctx.Env.Setting(SettingType.User, "GarlaLixCalendarLogDebug") <> vbFalse)
        Dim FirstSynchStartDate As Date = ctx.Env.Setting(SettingType.User, "GarlaLixCalendarSince", Date.Now.Date)

        Dim jsonSettings As New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore
            }

        For Each calendarItem In calendarItems

            ' Unlike delete, items are not filtered on an empty Id before the request.
            Dim url = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendar/events/{calendarItem.Id}/decline"

            ' The body is an empty JSON object, so no comment is added and no response message
            ' option is set.
            Dim resp = Await _httpClient.PostAsync(url, New StringContent("{}", Encoding.UTF8, "application/json"))

            ' A success response holds only the RequestID.
            If resp.IsSuccessStatusCode Then
                Dim CalRepEvent = New Models.Calendar.Event.MessageResponse With {.RequestID = calendarItem.RequestID}
                CalendarRepons.Add(CalRepEvent)

                StoreInLogDecline(user.EMail, calendarItem.RequestID, url, "", calendarItem.Id, True, "")
            Else
                ' The body is parsed into the error code and message and also stored in
                ' GarlaLixLog.
                Dim respJson = Await resp.Content.ReadAsStringAsync()

                Dim CalRepEvent = CreateEventMessageResponseCalendar("declining", user.EMail, calendarItem.RequestID, respJson)
                CalendarRepons.Add(CalRepEvent)

                Dim Foutvermelding As String = $"{CalRepEvent.ErrorCode} - {CalRepEvent.ErrorMessage}"
                StoreInLogDecline(user.EMail, calendarItem.RequestID, url, respJson, calendarItem.Id, False, Foutvermelding)
            End If

            ' Runs for both outcomes and stores no JSON.
            If EmailLogDebug Then
                ' We bewaren elk ontvangen complete bericht
                StoreInLogDebug(user.EMail, False, calendarItem.RequestID, "", FirstSynchStartDate, calendarItem.Id, "", Nothing, Nothing, "")
            End If

        Next

        Return CalendarRepons
    End Function

    ''' <summary>
    ''' Sends a request up to three times, retrying only on HTTP 429 and 5xx and waiting
    ''' BepaalWachttijd seconds between attempts. The factory builds a fresh request per attempt,
    ''' since one HttpRequestMessage cannot be sent twice.
    ''' </summary>
    Private Async Function VerstuurMetRetryAsync(maakRequest As Func(Of Task(Of HttpResponseMessage))) As Task(Of HttpResponseMessage)

        ' Three attempts mean at most two waits of up to 30 seconds each.
        Const maxPogingen As Integer = 3
        Dim response As HttpResponseMessage = Nothing

        ' Example: 503, 503, 200 returns the 200 after two waits; 500 three times returns the
        ' third 500.
        For poging As Integer = 1 To maxPogingen

            response = Await maakRequest()
            Dim code As Integer = CInt(response.StatusCode)

            ' Any status below 500 other than 429, success or client error, is returned at once.
            If code <> 429 AndAlso code < 500 Then
                Return response
            End If

            ' No wait follows the last attempt.
            If poging < maxPogingen Then
                Dim wachttijd As Integer = BepaalWachttijd(response)
                Await Task.Delay(TimeSpan.FromSeconds(wachttijd))
            End If
        Next

        ' After three retryable failures the last response is returned for the caller to inspect.
        Return response
    End Function

    ''' <summary>
    ''' Checks whether an event exists without touching the client's default headers: each request
    ''' carries its own Authorization and Prefer headers. Results: Exists with the event and its
    ''' attachments, NotFound when IsEchtNietGevonden agrees, and Unknown for every other error, for
    ''' a failed attachment fetch and for any exception.
    ''' </summary>
    Public Async Function ProbeEventAsync(user As Models.User, id As String) As Task(Of ProbeUitkomst)

        Dim url As String = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/events/{id}"

        Dim uitkomst As New ProbeUitkomst()

        Try
            ' CreateHttpClient also clears the default headers, which is why it only runs when no
            ' client exists yet.
            If _httpClient Is Nothing Then
                CreateHttpClient()
            End If

            ' The token is fetched once and reused for every retry and for the attachment request.
            Dim token = ctx.GetValidToken()

            ' Both requests go through the retry helper, so throttling and server errors are
            ' retried before a verdict is reached.
            Dim response = Await VerstuurMetRetryAsync(
                Function()
                    Dim request = New HttpRequestMessage(HttpMethod.Get, url)
                    request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token.access_token)
                    request.Headers.TryAddWithoutValidation("Prefer", "outlook.timezone=""W. Europe Standard Time""")
                    Return _httpClient.SendAsync(request)
                End Function)
            ' The body is read before the status check so both branches can use it.
            Dim resultText = Await response.Content.ReadAsStringAsync()

            ' Success alone sets Exists; the attachment step can still downgrade the outcome.
            If response.IsSuccessStatusCode Then

                uitkomst.Result = ProbeResult.Exists
                uitkomst.Item = JsonConvert.DeserializeObject(Of Models.Calendar.Event.Event)(resultText)
                uitkomst.Status = "exists"


                'Attachments ophalen' layer 2
                If uitkomst.Item IsNot Nothing AndAlso
                    uitkomst.Item.HasAttachments IsNot Nothing AndAlso uitkomst.Item.HasAttachments Then

                    ' Attachments are fetched only when the event reports HasAttachments True.
                    Dim urlAttachments As String = $"{ctx.ConnectionInfo.ApiUrl}/users/{user.EMail}/calendar/events/{id}/attachments"
                    Dim attResp = Await VerstuurMetRetryAsync(
                        Function()
                            Dim attRequest = New HttpRequestMessage(HttpMethod.Get, urlAttachments)
                            attRequest.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token.access_token)
                            Return _httpClient.SendAsync(attRequest)
                        End Function)

                    If attResp.IsSuccessStatusCode Then

                        Dim attrespText = Await attResp.Content.ReadAsStringAsync()
                        Dim attrespDto = JsonConvert.DeserializeObject(Of Models.Mail.Message.MessageAttachmentResponse)(attrespText)
                        If attrespDto IsNot Nothing Then
                            uitkomst.Item.Attachments = attrespDto.Value
                        End If
                    Else
                        ' If the attachments cannot be read, the outcome becomes Unknown with no
                        ' Item, so callers never get an Exists result whose event lacks its
                        ' attachments.
                        uitkomst.Result = ProbeResult.Unknown
                        uitkomst.Item = Nothing

                        uitkomst.Status = $"attachments unavailable (HTTP {CInt(attResp.StatusCode)})"
                    End If
                End If


            Else

                ' The HTTP status and Graph code decide between NotFound and Unknown.
                Dim httpCode As Integer = CInt(response.StatusCode)
                Dim graphCode As String = LeesGraphFoutCode(resultText)

                ' Example: "HTTP 404 Not Found ErrorItemNotFound"; Trim drops the trailing space
                ' when the Graph code is empty.
                uitkomst.Status = $"HTTP {httpCode} {response.ReasonPhrase} {graphCode}".Trim()

                ' A 404 with an ErrorInvalidId code stays Unknown rather than NotFound.
                If IsEchtNietGevonden(httpCode, graphCode) Then
                    uitkomst.Result = ProbeResult.NotFound
                Else
                    uitkomst.Result = ProbeResult.Unknown
                End If

            End If

        Catch ex As Exception

            ' onbekend
            uitkomst.Result = ProbeResult.Unknown
            ' Exceptions from the token request, the network or deserializing become Unknown with
            ' the exception message.
            uitkomst.Status = "exception: " & ex.Message

        End Try

        Return uitkomst
    End Function

    ''' <summary>
    ''' Checks the connection by asking for one user id; returns True on success and otherwise
    ''' throws, so it never returns False.
    ''' </summary>
    Public Async Function TestConnectionAsync() As Task(Of Boolean)

        Dim resp As HttpResponseMessage
        Dim result As String

        InitHttpClient()


        Dim url As String

        ' get 1 user
        url = $"{ctx.ConnectionInfo.ApiUrl}/users?$top=1&$select=id"
        ' Selecting one id keeps the response minimal; only the status matters.
        resp = Await _httpClient.GetAsync(url)

        If resp.IsSuccessStatusCode Then
            ' Connection ok
            Return True
        Else
            ' Connection error

            result = Await resp.Content.ReadAsStringAsync()

            ' Unlike the other error paths this does not use LeesGraphFout, so a body that is not
            ' JSON makes DeserializeObject throw its own reader exception here.
            Dim GraphError = JsonConvert.DeserializeObject(Of GraphApiErrorResponse)(result)

            If GraphError Is Nothing Then
                Throw New Exception("Unknown error connecting with Office365")
            End If

            ' The exception text is the Graph error's ToString output.
            Throw New Exception(GraphError.ToString())
        End If

    End Function

End Class
End Namespace
