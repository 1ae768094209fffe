' Test helper: the replacement e-signing server on a free port of 127.0.0.1, and a signer who
' signs on its page as a browser would.
Imports System.Net
Imports System.Net.Http

Public Class ESignFixture
    Implements IDisposable

    Public ReadOnly Server As ESign.SignServer

    Public Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server = New ESign.SignServer(port, "7", "secret")
        Server.Start()
    End Sub

    Public Function Settings() As SelmeRo.Models.Settings
        Return New SelmeRo.Models.Settings With {.URL = Server.BaseUrl, .ClientID = 7, .ClientSecret = "secret"}
    End Function

    ''' <summary>Posts the signer's page of the given e-mail address with the given form fields; returns the page.</summary>
    Public Function Sign(email As String, ParamArray fields As String()) As String
        Dim signer = Server.SignRequests.SelectMany(Function(r) r.Signers).Last(Function(s) s.Email = email)
        Using http As New HttpClient(), form As New MultipartFormDataContent()
            form.Add(New StringContent("sign"), "action")
            For i = 0 To fields.Length - 1 Step 2
                form.Add(New StringContent(fields(i + 1)), fields(i))
            Next
            Return http.PostAsync(Server.BaseUrl & "sign/" & signer.Key, form).Result.Content.ReadAsStringAsync().Result
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class
