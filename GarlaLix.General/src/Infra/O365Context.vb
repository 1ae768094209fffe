Imports Exact.Core
Imports GarlaLix.General.Models.Errors
Imports GarlaLix.General.Models.Settings
Imports Exact.Data
Imports System.Collections.Generic
Imports System.Net.Http
Imports System.Threading.Tasks
Imports GarlaLix.General.Queries
Imports Newtonsoft.Json

Namespace Infra
''' <summary>
''' Holds the shared, per-invocation runtime state for an Office365 synchronisation.
'''
''' The Environment, the EDLConnection, the connection settings and the OAuth token
''' are acquired once and passed around explicitly.
'''
''' Token refresh is thread-safe: the token can be shared across concurrent REST calls.
'''
''' Token persistence (writing the refreshed token back to the database) is opt-in
''' through the persistToken flag.
''' </summary>
''' 
Public Class O365Context

    Private ReadOnly _env As Environment
    Private ReadOnly _conn As EDLConnection
    Private ReadOnly _info As ConnectionInfo
    Private ReadOnly _isEmail As Boolean
    Private ReadOnly _persistToken As Boolean

    Private _token As AuthToken
    Private ReadOnly _loginUrl As String
    Private ReadOnly _tokenLock As Object = New Object()

    ''' <summary>
    ''' Private constructor: use Create or CreateForTest.
    ''' </summary>
    Private Sub New(ByRef env As Environment, ByRef conn As EDLConnection, info As ConnectionInfo, isEmail As Boolean, token As AuthToken, persistToken As Boolean)
        _env = env
        _conn = conn
        _info = info
        _isEmail = isEmail
        _token = token
        _persistToken = persistToken
        ' The host settings GarlaLixGraphUrl and GarlaLixLoginUrl point the calls elsewhere.
        If info IsNot Nothing Then info.GraphUrl = env.Setting(SettingType.System, "GarlaLixGraphUrl", info.GraphUrl)
        _loginUrl = env.Setting(SettingType.System, "GarlaLixLoginUrl", "https://login.microsoftonline.com")
    End Sub

    ''' <summary>
    ''' Build a context for production use. The connection info and the stored token
    ''' are loaded up-front and chosen by the isEmail flag. The refreshed token is
    ''' persisted back to the database whenever it is refreshed.
    ''' </summary>
    Public Shared Function Create(ByRef env As Environment, ByRef conn As EDLConnection, isEmail As Boolean) As O365Context
        Dim q = New ConnectionQuery(env, conn)
        Dim info = If(isEmail, q.GetConnectionInfoEmail(), q.GetConnectionInfoCalendar())
        Dim token = If(isEmail, q.GetAuthTokenEmail(), q.GetAuthTokenCalendar())
        Return New O365Context(env, conn, info, isEmail, token, True)
    End Function

    ''' <summary>
    ''' Build a context for tests. Nothing is loaded up-front; the connection info is
    ''' passed in explicitly and the refreshed token is NOT persisted back.
    ''' </summary>
    Public Shared Function CreateForTest(ByRef env As Environment, ByRef conn As EDLConnection, info As ConnectionInfo, isEmail As Boolean) As O365Context
        Return New O365Context(env, conn, info, isEmail, Nothing, False)
    End Function

    Public ReadOnly Property Env As Environment
        Get
            Return _env
        End Get
    End Property

    Public ReadOnly Property Conn As EDLConnection
        Get
            Return _conn
        End Get
    End Property

    Public ReadOnly Property ConnectionInfo As ConnectionInfo
        Get
            Return _info
        End Get
    End Property

    Public ReadOnly Property IsEmail As Boolean
        Get
            Return _isEmail
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether a complete set of connection settings is available.
    ''' </summary>
    Public ReadOnly Property HasConnectionInfo As Boolean
        Get
            ' All three values are needed to request a token, so a blank value counts as missing
            ' settings.
            Return _info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_info.ClientId) AndAlso Not String.IsNullOrWhiteSpace(_info.ClientSecret) AndAlso Not String.IsNullOrWhiteSpace(_info.TenantId)
        End Get
    End Property

    ''' <summary>
    ''' Gets a non-expired, shared AuthToken, refreshing it once when the stored token
    ''' is missing or has expired. Thread-safe: only one refresh is performed even
    ''' when called concurrently.
    ''' </summary>
    Public Function GetValidToken() As AuthToken
        ' The check, the refresh and the save all run under one lock. Concurrent callers wait for
        ' the single refresh and then get the new token. A failed refresh throws and leaves the
        ' old token in place, so the next call tries again.
        SyncLock _tokenLock
            ' Expiry is compared with local time, so token_expiration_date must be in local time.
            ' A token that expires exactly now counts as expired.
            If _token Is Nothing OrElse _token.token_expiration_date <= Date.Now Then
                _token = RefreshTokenAsync().GetAwaiter().GetResult()
                ' Test contexts keep the refreshed token in memory only.
                If _persistToken Then
                    Dim q = New ConnectionQuery(_env, _conn)
                    q.SaveAuthToken(_token, _isEmail)
                End If
            End If
            Return _token
        End SyncLock
    End Function

    ''' <summary>
    ''' Calls Office365 and gets a new AuthToken.
    ''' </summary>
    Private Async Function RefreshTokenAsync() As Task(Of AuthToken)
        Dim formContent As FormUrlEncodedContent
        ' Client credentials grant: the .default scope requests the application permissions
        ' already granted to the app registration.
        Dim values = New Dictionary(Of String, String) From {
            {"client_id", _info.ClientId},
            {"scope", "https://graph.microsoft.com/.default"},
            {"client_secret", _info.ClientSecret},
            {"grant_type", "client_credentials"}
        }
        formContent = New FormUrlEncodedContent(values)
        Using client As New HttpClient()
            Dim response = Await client.PostAsync($"{_loginUrl}/{_info.TenantId}/oauth2/v2.0/token", formContent)

            Dim responseString = Await response.Content.ReadAsStringAsync()
            ' Only a success status is read as an AuthToken. Any other body is read as an
            ' AccessTokenError and thrown.
            If response.IsSuccessStatusCode Then
                Dim newAuthToken As AuthToken = JsonConvert.DeserializeObject(Of AuthToken)(responseString)
                Return newAuthToken
            End If

            Dim errors As AccessTokenError = JsonConvert.DeserializeObject(Of AccessTokenError)(responseString)
            ' An empty response body deserialises to Nothing, which gives this generic message.
            If errors Is Nothing Then Throw New Exception("Unknown error retrieving Access Token from Office365")
            Throw New Exception(errors.ToString)
        End Using
    End Function
End Class
End Namespace
