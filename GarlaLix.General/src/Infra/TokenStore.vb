' Caches a Microsoft Graph access token in shared module state and fetches a new one with the
' OAuth2 client-credentials grant when none is cached or the cached one has expired.
' GetValidTokenAsync is the entry point. It waits synchronously on RefreshTokenAsync, stores the
' result in CurrentToken, then saves it through a ConnectionQuery built from ExactEnvironment and
' ExactConnection. ConnectionInfo must be set before the first refresh, and both Exact properties
' must be set before the first save.
Imports System.Net.Http
Imports System.Threading
Imports GarlaLix.General.Models.Errors
Imports GarlaLix.General.Models.Settings
Imports GarlaLix.General.Queries
Imports Exact.Core
Imports Exact.Data
Imports Newtonsoft.Json

Namespace Infra
    Public Module TokenStore

        ''' <summary>
        ''' The current Exact Environment
        ''' </summary>
        Public Property ExactEnvironment As Exact.Core.Environment

        ''' <summary>
        ''' The current Exact Connection
        ''' </summary>
        Public Property ExactConnection As Exact.Data.EDLConnection

        Public Property ConnectionInfo As ConnectionInfo

        Public Property CurrentToken As AuthToken

        ''' <summary>
        ''' A count of one lets a single thread at a time run the refresh-and-save step.
        ''' </summary>
        Private ReadOnly _semaphore As New SemaphoreSlim(1, 1)

        ''' <summary>
        ''' Get Token from Cache if exists and valid or refreshes the Token from MS Graph API
        ''' </summary>
        Public Function GetValidTokenAsync(ByVal IsEmail As Boolean) As AuthToken

            ' This unlocked check lets callers holding an unexpired token skip the semaphore. A
            ' token counts as expired once Date.Now reaches its expiration date.
            If (CurrentToken Is Nothing OrElse CurrentToken.token_expiration_date <= Date.Now) Then
                _semaphore.Wait()
                Try
                    ' Check again in case another thread already refreshed the token
                    If CurrentToken Is Nothing OrElse CurrentToken.token_expiration_date <= Date.Now Then
                        ' Blocks the caller until the request finishes. If it throws, CurrentToken
                        ' keeps its old value, SaveToken is skipped and Finally still releases the
                        ' semaphore.
                        CurrentToken = RefreshTokenAsync().GetAwaiter().GetResult()
                        SaveToken(CurrentToken, IsEmail)
                    End If
                Finally
                    _semaphore.Release()
                End Try
            End If

            Return CurrentToken
        End Function

        Private Sub SaveToken(ByVal token As AuthToken, ByVal IsEmail As Boolean)
            Dim qu = New ConnectionQuery(ExactEnvironment, ExactConnection)
            qu.SaveAuthToken(token, IsEmail)
        End Sub

        ''' <summary>
        ''' Refresh Token From EntraId with error handling for a failed response
        ''' </summary>
        Private Async Function RefreshTokenAsync() As Task(Of AuthToken)
            ' The app authenticates with its own id and secret, and the .default scope asks for
            ' the Graph permissions already granted to it.
            Dim RefreshTokenBody As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
             {"client_id", ConnectionInfo.ClientId},
             {"scope", "https://graph.microsoft.com/.default"},
             {"client_secret", ConnectionInfo.ClientSecret},
             {"grant_type", "client_credentials"}
            }

            Dim content = New FormUrlEncodedContent(RefreshTokenBody)
            Using _httpClient As New HttpClient()
                ' The tenant id in the path selects which directory issues the token.
                Dim response = Await _httpClient.PostAsync($"https://login.microsoftonline.com/{ConnectionInfo.TenantId}/oauth2/v2.0/token", content)
                If response.IsSuccessStatusCode Then
                    Dim responseText As String = Await response.Content.ReadAsStringAsync()
                    Return JsonConvert.DeserializeObject(Of AuthToken)(responseText)
                Else
                    Dim stringResponse As String = Await response.Content.ReadAsStringAsync()
                    ' The error body's ToString becomes the exception message. A body that
                    ' deserializes to Nothing gets the generic message instead.
                    Dim context = JsonConvert.DeserializeObject(Of AccessTokenError)(stringResponse)
                    If context Is Nothing Then
                        Throw New Exception("Unknown error retrieving Access Token from Office365")
                    End If
                    Throw New Exception(context.ToString())

                End If
            End Using
        End Function

    End Module
End Namespace
