Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports QuavaVan.General.Models
Imports Exact.Core

''' <summary>
''' Posts JSON to n8n webhooks and blocks the caller until the response arrives, fails or times
''' out.
''' </summary>
Public Module N8nHelper

    ''' <summary>
    ''' Sends a synchronous POST to an n8n webhook using:
    ''' - Connection's full url and path,
    ''' - Timeout from Settings.GetN8nTimeoutSeconds,
    ''' - Connection's Header name and encrypted header value
    ''' for authentication.
    ''' </summary>
    ''' <param name="env">Environment object used for reading the timeout setting</param>
    ''' <param name="connection">n8n connection to post to, from QuavaVanSettings</param>
    ''' <param name="path">The subpath (e.g. "webhook/69as3") of the specific path on the Connection's base url</param>
    ''' <param name="body">The json body from the Webhook node on n8n</param>
    Public Sub PostToN8n(ByRef env As Environment, connection As N8nConnection, path As String, body As String)

        If connection Is Nothing Then Throw New Exception("No n8n connection.")

        Dim url As String = CombineN8nUrl(connection.Url, path)
        Dim timeOutSeconds As Integer = Settings.GetN8nTimeoutSeconds(env)
        ' The header value is decrypted only when a header name is set; otherwise no auth
        ' header is sent.
        Dim headerName As String = connection.HeaderName ' empty header name means no authentication
        Dim headerValue As String = ""
        If Not String.IsNullOrWhiteSpace(headerName) Then
            headerValue = OrbisHelper.DecryptOrbisValue(connection.HeaderValue) ' Stored encrypted, decrypt before sending
        End If

        ' An empty body is sent as an empty JSON object rather than as no content.
        If String.IsNullOrWhiteSpace(body) Then body = "{}"
        ' Add TLS 1.2 to the channel security protocols (at the time of introducing
        ' this functionality, n8n cloud only used TLS 1.2)
        If (System.Net.ServicePointManager.SecurityProtocol And System.Net.SecurityProtocolType.Tls12) <> System.Net.SecurityProtocolType.Tls12 Then
            ' The flag is OR-ed in so protocols already enabled stay on. ServicePointManager
            ' is process-wide, so this affects every later connection in the application
            ' domain.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12
        End If

        ' The request runs on the thread pool, so its awaits do not resume on the ASP.NET
        ' request context, and the blocking wait below cannot deadlock on it.
        Dim postTask As Task(Of String) = Task.Run(Async Function()
                                                       Using client As New HttpClient()
                                                           ' HttpClient rejects a zero or negative timeout with
                                                           ' ArgumentOutOfRangeException. When the timeout
                                                           ' elapses, SendAsync fails with
                                                           ' TaskCanceledException.
                                                           client.Timeout = TimeSpan.FromSeconds(timeOutSeconds)

                                                           Using request As New HttpRequestMessage(HttpMethod.Post, url)
                                                               request.Content = New StringContent(body, Encoding.UTF8, "application/json")

                                                               ' Optional webhook authentication header (empty header name means that this is not needed)
                                                               If Not String.IsNullOrWhiteSpace(headerName) Then
                                                                   ' Added without validation so custom auth header
                                                                   ' names and values pass as configured. A header the
                                                                   ' collection refuses is silently left out.
                                                                   request.Headers.TryAddWithoutValidation(headerName, headerValue)
                                                               End If

                                                               Dim response As HttpResponseMessage = Await client.SendAsync(request)
                                                               Dim responseText As String = ""
                                                               ' For getting more detailed information when n8n returns an error (e.g. when authentication or URL was incorrect)
                                                               If response.Content IsNot Nothing Then
                                                                   responseText = Await response.Content.ReadAsStringAsync()
                                                               End If
                                                               If Not response.IsSuccessStatusCode Then
                                                                   Dim bodySnippet As String = responseText
                                                                   ' Only the first 500 characters of the error
                                                                   ' response go into the exception message.
                                                                   If bodySnippet.Length > 500 Then bodySnippet = bodySnippet.Substring(0, 500)
                                                                   Throw New Exception($"HTTP {CInt(response.StatusCode)} {response.ReasonPhrase}. {bodySnippet}")
                                                               End If
                                                               Return responseText
                                                           End Using
                                                       End Using
                                                   End Function)

        Try
            ' Synchronously wait so the Exact custom batch step blocks until n8n responds (or times out).
            postTask.GetAwaiter().GetResult()
        Catch ex As AggregateException
            If ex.InnerException IsNot Nothing Then
                Throw ex.InnerException
            End If
            Throw
        End Try
    End Sub

End Module
