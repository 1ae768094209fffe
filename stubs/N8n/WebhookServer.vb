' Stand-in for n8n's webhooks (QuavaVan's n8n rules post JSON to <base URL>/<path>). An HTTP server
' on 127.0.0.1 that keeps each request that a webhook is sent (path, headers, body) and answers it:
' a POST gets 200 with {"received": <count on that path>, "body": <the JSON sent>}; a GET of a path
' lists the bodies received there. Started with a header (name and value), it refuses a POST
' without it (403), as a webhook with header authentication does.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

Public Class WebhookServer
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly headerName As String
    Private ReadOnly headerValue As String

    Public Class Request
        Public Property Path As String
        Public Property Headers As Dictionary(Of String, String)
        Public Property Body As String
    End Class

    ''' <summary>What the webhooks were sent, in order.</summary>
    Public ReadOnly Property Received As New List(Of Request)
    Public ReadOnly Property Port As Integer

    Private Sub New(port As Integer, headerName As String, headerValue As String)
        Me.Port = port
        Me.headerName = headerName
        Me.headerValue = headerValue
    End Sub

    ''' <summary>Starts the server on 127.0.0.1 (port 0: a free port).</summary>
    Public Shared Function Start(port As Integer, Optional headerName As String = Nothing, Optional headerValue As String = Nothing) As WebhookServer
        If port = 0 Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        Dim server As New WebhookServer(port, headerName, headerValue)
        server.listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        server.listener.Start()
        Threading.ThreadPool.QueueUserWorkItem(Sub() server.Listen())
        Return server
    End Function

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Listen()
        Do While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                Answer(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            Finally
                ctx.Response.Close()
            End Try
        Loop
    End Sub

    Private Sub Answer(ctx As HttpListenerContext)
        Dim path = ctx.Request.Url.AbsolutePath
        Dim json As New JavaScriptSerializer()
        Dim status = 200
        Dim result As Object
        ' Any method other than POST, including PUT, DELETE and HEAD, is answered here with the
        ' list of bodies, whereas n8n answers a method with no webhook registered on the path with
        ' 404.
        If ctx.Request.HttpMethod = "POST" Then
            Dim body As String
            Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim sent As New Request With {.Path = path, .Body = body, .Headers = ctx.Request.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) ctx.Request.Headers(k))}
            If headerName IsNot Nothing AndAlso ctx.Request.Headers(headerName) <> headerValue Then
                status = 403
                result = New Dictionary(Of String, Object) From {{"message", "Authorization data is wrong!"}}
            Else
                Try
                    Dim parsed = json.DeserializeObject(body)
                    SyncLock Received
                        Received.Add(sent)
                        ' With its default immediate response, n8n answers {"message": "Workflow
                        ' was started"}, not this echo of the count and body.
                        result = New Dictionary(Of String, Object) From {{"received", Received.Where(Function(r) r.Path = path).Count()}, {"body", parsed}}
                    End SyncLock
                Catch ex As ArgumentException
                    status = 422
                    result = New Dictionary(Of String, Object) From {{"message", "The body is no JSON."}}
                End Try
            End If
            Console.WriteLine(status & " POST " & path & " " & body)
        Else
            SyncLock Received
                result = Received.Where(Function(r) r.Path = path).Select(Function(r) json.DeserializeObject(r.Body)).ToList()
            End SyncLock
        End If
        Dim bytes = Encoding.UTF8.GetBytes(json.Serialize(result))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub
End Class

Module Program
    Function Main(args As String()) As Integer
        Dim port = 5678
        Dim i = Array.IndexOf(args, "--port")
        If i >= 0 AndAlso i + 1 < args.Length Then port = CInt(args(i + 1))
        Dim h = Array.IndexOf(args, "--header")
        Dim header = If(h >= 0 AndAlso h + 1 < args.Length, args(h + 1).Split({":"c}, 2), Nothing)
        Dim server = WebhookServer.Start(port, header?(0), header?(1))
        Console.WriteLine("n8n webhook stand-in on http://127.0.0.1:" & server.Port & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function
End Module
