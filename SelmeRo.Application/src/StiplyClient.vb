' Holds the client's construction, connection and authentication state and the helpers that
' ExecuteTask uses. The HttpClient is a Shared field created lazily by InitHttpClient and used by
' every instance. The bearer token is kept per instance and copied back into the Settings object
' given to the constructor. GenerateBearer runs before each request so that a current token
' exists, GetURL maps each URLs value to an address under Settings.URL, WaitIfNecessary_NeedRetry
' decides ExecuteTask's retries, and the form helpers build the multipart content that
' CreateDossier sends.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading.Tasks
Imports SelmeRo.Models
Imports SelmeRo.Models.Read
Imports SelmeRo.Models.Create

Partial Public Class StiplyClient
	Implements IDisposable

#Region "Members"

	''' <summary>
	''' Shared by all instances: Dispose on any instance sets it to Nothing, and the next
	''' InitHttpClient call creates a new one.
	''' </summary>
	Private Shared _httpClient As HttpClient = Nothing
	Private ReadOnly Settings As SelmeRo.Models.Settings
	Private ReadOnly ProxySettings As SelmeRo.Models.ProxySettings
	''' <summary>
	''' Stays Nothing until it is seeded from settings or fetched by GenerateBearer.
	''' </summary>
	Private Bearer As AuthToken = Nothing
#End Region

	Private Enum URLs
		CreateDossier
		GetDossier
		GetDossiers
		GetDossierProgress
		GetSigners
		GetSigner
		SendReminder
		ExtendTerm
		CancelDossier
		DeleteDossier
		GetDocuments
		GetDocument
		GetProofDocument
		GetZIP
		GetUploadedDocument
		GetSignerAttachments
	End Enum

	''' <summary>
	''' Settings is a reference type, so tokens that GenerateBearer writes back appear in the
	''' caller's object; seeding from a stored access_token lets a new instance reuse it until it
	''' nears expiry.
	''' </summary>
	Public Sub New(ByRef settings As SelmeRo.Models.Settings, ByRef proxy As SelmeRo.Models.ProxySettings)
		Me.Settings = settings
		Me.ProxySettings = proxy
		If Not String.IsNullOrWhiteSpace(settings.access_token) Then
			Me.Bearer = New AuthToken With { _
										.access_token = settings.access_token,
										.expires_in = settings.expires_in,
										.token_type = settings.token_type,
										.created_date = settings.created_date}
		End If
	End Sub

	Private Sub InitHttpClient()

		If _httpClient Is Nothing Then

			' Because the client is Shared, the proxy of whichever instance creates it applies to
			' every instance until Dispose clears it.
			If Not ProxySettings Is Nothing Then
				Dim proxy As New System.Net.WebProxy(ProxySettings.Address, False)
				If ProxySettings.CurrentUser Then
					proxy.UseDefaultCredentials = True
					proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
				Else
					proxy.UseDefaultCredentials = False
					proxy.Credentials = New System.Net.NetworkCredential(UserName:=ProxySettings.UserName, password:=ProxySettings.Password)
				End If

				Dim httpClientHandler As New System.Net.Http.HttpClientHandler()
				httpClientHandler.Proxy = proxy
				httpClientHandler.UseProxy = True
				' Passing True makes disposing the client also dispose the handler and its proxy
				' settings.
				_httpClient = New HttpClient(httpClientHandler, True)
			Else
				_httpClient = New HttpClient
			End If
		Else
			' An existing client is reused after pending requests are canceled and its default
			' headers are removed.
			_httpClient.CancelPendingRequests()
			_httpClient.DefaultRequestHeaders.Clear()
		End If

	End Sub

	Public Sub GenerateBearer(method As Net.Http.HttpMethod)

		If Not Bearer Is Nothing Then
			' The token is reused while its age plus 30 seconds is below expires_in. With
			' expires_in 3600, a token 3000 s old is kept (3030 < 3600) and one 3580 s old is
			' replaced (3610).
			If (DateTime.Now - Bearer.created_date).TotalSeconds + 30 < Bearer.expires_in Then
				If _httpClient Is Nothing Then InitHttpClient()
				Return
			End If
		End If

		InitHttpClient()

		' ServicePointManager.SecurityProtocol is process-wide, so this affects every connection
		' in the process.
		Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12

		Dim encoded = New MultipartFormDataContent From { _
															{New StringContent("client_credentials"), "grant_type"},
															{New StringContent(CType(Settings.ClientID, String)), "client_id"},
															{New StringContent(Settings.ClientSecret), "client_secret"}}

		' Fetches a client-credentials token synchronously; Settings.URL has to end with a slash
		' for the address to join correctly.
		Dim result = _httpClient.PostAsync(Settings.URL & "oauth/token", encoded).GetAwaiter().GetResult()

		If result.IsSuccessStatusCode Then
			Dim authToken = JSON.Deserialize(Of AuthToken)(result.Content.ReadAsStringAsync().Result)
			Bearer = authToken
			' Backdating by one second makes the age check err toward refreshing early.
			Bearer.created_date = DateTime.Now.AddSeconds(-1)

			' The new token is copied into Settings so the caller can store it and seed a later
			' instance.
			Settings.token_type = Bearer.token_type
			Settings.access_token = Bearer.access_token
			Settings.expires_in = Bearer.expires_in
			Settings.created_date = Bearer.created_date
		Else
			Dim responseContent = result.Content.ReadAsStringAsync().GetAwaiter().GetResult()
			Dim errMsg = result.ReasonPhrase
			' The message joins the status code, reason and body on separate lines, for example
			' 401, then Unauthorized, then the body.
			Dim errCode As String = CStr(CInt(result.StatusCode))
			If Not String.IsNullOrWhiteSpace(errMsg) Then errCode = errCode & vbCrLf & errMsg
			If Not String.IsNullOrWhiteSpace(responseContent) Then errCode = errCode & vbCrLf & responseContent
			Throw New Exception(errCode)
		End If
	End Sub

	Private Function WaitIfNecessary_NeedRetry(ByRef response As Net.Http.HttpResponseMessage) As Boolean
		' Returns True only for a 429 that carries Retry-After as a delta; a missing header or a
		' date form returns False and stops the retries.
		If response.StatusCode = 429 AndAlso Not response.Headers.RetryAfter Is Nothing AndAlso response.Headers.RetryAfter.Delta.HasValue() Then
			' Math.Min keeps CInt from overflowing on a very long delay; the wait blocks the
			' calling thread.
			Task.Delay(CInt(Math.Min(response.Headers.RetryAfter.Delta.Value.TotalMilliseconds, Integer.MaxValue))).GetAwaiter().GetResult()
			Return True
		End If
		Return False
	End Function

	Private Function GetURL(url As URLs, DossierID As Integer, SignerID As Integer, DocumentID As Integer) As String
		Dim u As String = ""
		Select Case url
			Case URLs.CreateDossier : u = ""
			Case URLs.GetDossier : u = $"{DossierID}"
			Case URLs.GetDossiers : u = ""
			Case URLs.GetDossierProgress : u = $"{DossierID}/progress"
			Case URLs.GetSigners : u = $"{DossierID}/signers"
			Case URLs.GetSigner : u = $"{DossierID}/signers/{SignerID}"
			Case URLs.SendReminder : u = $"{DossierID}/actions/send_reminder"
			Case URLs.ExtendTerm : u = $"{DossierID}/actions/extend_term"
			Case URLs.CancelDossier : u = $"{DossierID}/actions/cancel"
			Case URLs.DeleteDossier : u = $"{DossierID}"
			Case URLs.GetProofDocument : u = $"{DossierID}/actions/download_proof_document"
			Case URLs.GetZIP : u = $"{DossierID}/actions/download_files"
			Case URLs.GetDocuments : u = $"{DossierID}/documents"
			Case URLs.GetDocument : u = $"{DossierID}/documents/{DocumentID}/actions/download_file"
			Case URLs.GetUploadedDocument : u = $"{DossierID}/signer_attachments/{DocumentID}/actions/download_file"
			Case URLs.GetSignerAttachments : u = $"{DossierID}/signer_attachments"
			Case Else : Throw New System.NotImplementedException("URL: " & url.ToString)
		End Select
		' For dossier 42 and document 7, GetDocument yields Settings.URL followed by
		' v2/sign_requests/42/documents/7/actions/download_file.
		Return $"{Settings.URL}v2/sign_requests/{u}"
	End Function

	Private Sub AddFormDataParameter(formDataContent As Net.Http.MultipartFormDataContent, name As String, value As String)
		formDataContent.Add(New StringContent(value), name)
	End Sub

	Private Sub AddFileToFormData(formDataContent As Net.Http.MultipartFormDataContent, name As String, fileName As String, fileBody As Byte())
		Dim byteArrayContent As New System.Net.Http.ByteArrayContent(fileBody)
		' Content-Disposition is set explicitly so the part carries exactly the form key and file
		' name given.
		byteArrayContent.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue("form-data") With {.Name = name, .FileName = fileName}
		formDataContent.Add(byteArrayContent)
	End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Only the first call with disposing True releases the shared client; disposedValue makes
		' later calls do nothing.
		If Not Me.disposedValue Then
			If disposing Then
				If Not _httpClient Is Nothing Then
					_httpClient.CancelPendingRequests()
					_httpClient.Dispose()
					_httpClient = Nothing
				End If
			End If
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
