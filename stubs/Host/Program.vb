' Stand-in for the host ERP's program. "serve --port N" serves out/web on 127.0.0.1 through
' System.Web's own hosting, and a SQL Server stand-in on 127.0.0.1 ("--sql-port N", default 1433);
' "job Namespace.Class" runs one scheduled job as the host's scheduler would. The database
' App_Data/host.db is made at the first start from App_Data/sql.
Imports System.IO
Imports System.Net
Imports System.Web.Hosting

Module Program

    Function Main(args As String()) As Integer
        Dim root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
        If args.Length >= 1 AndAlso args(0) = "serve" Then
            Dim port = 8080
            Dim i = Array.IndexOf(args, "--port")
            If i >= 0 AndAlso i + 1 < args.Length Then port = CInt(args(i + 1))
            Dim sqlPort = 1433
            Dim j = Array.IndexOf(args, "--sql-port")
            If j >= 0 AndAlso j + 1 < args.Length Then sqlPort = CInt(args(j + 1))
            Exact.Data.HostDatabase.EnsureCreated()
            Try
                SqlServer.TdsServer.Start(sqlPort)
                Console.WriteLine("SQL Server stand-in on 127.0.0.1," & sqlPort)
            Catch ex As Net.Sockets.SocketException
                Console.Error.WriteLine("SQL Server stand-in not started on 127.0.0.1," & sqlPort & ": " & ex.Message)
            End Try
            Serve(root, port)
            Return 0
        ElseIf args.Length >= 2 AndAlso args(0) = "job" Then
            Return RunJob(args(1))
        End If
        Console.Error.WriteLine("usage: Host.exe serve [--port N] [--sql-port N] | Host.exe job <Namespace.Class>")
        Return 2
    End Function

    Private webRoot As String
    Private app As WebHost

    ''' <summary>ASP.NET unloads its application domain when bin changes; a new one is then made.</summary>
    Private Function NewWebHost() As WebHost
        app = CType(ApplicationHost.CreateApplicationHost(GetType(WebHost), "/", webRoot), WebHost)
        Return app
    End Function

    Private Sub Serve(root As String, port As Integer)
        webRoot = root
        NewWebHost()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Serving " & root & " on http://127.0.0.1:" & port & "/")
        Do
            Dim ctx = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(ctx))
        Loop
    End Sub

    Private Sub Answer(ctx As HttpListenerContext)
        Try
            Dim body As Byte()
            Using ms As New MemoryStream()
                ctx.Request.InputStream.CopyTo(ms)
                body = ms.ToArray()
            End Using
            Dim headers = ctx.Request.Headers.AllKeys.Select(Function(k) {k, ctx.Request.Headers(k)}).ToArray()
            Dim q = ctx.Request.Url.Query
            Dim result As HostResponse
            Try
                result = app.Process(ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath, If(q.StartsWith("?"), q.Substring(1), q), headers, body)
            Catch ex As AppDomainUnloadedException
                result = NewWebHost().Process(ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath, If(q.StartsWith("?"), q.Substring(1), q), headers, body)
            End Try
            ctx.Response.StatusCode = result.Status
            For Each h In result.Headers
                If h(0).Equals("Content-Length", StringComparison.OrdinalIgnoreCase) OrElse h(0).Equals("Transfer-Encoding", StringComparison.OrdinalIgnoreCase) Then Continue For
                ctx.Response.AppendHeader(h(0), h(1))
            Next
            ctx.Response.ContentLength64 = result.Body.Length
            ctx.Response.OutputStream.Write(result.Body, 0, result.Body.Length)
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            Try : ctx.Response.StatusCode = 500 : Catch : End Try
        Finally
            ctx.Response.Close()
        End Try
    End Sub

    ''' <summary>Runs the OnStartProcess of a ProcessBase class found in the assemblies of bin.</summary>
    Private Function RunJob(className As String) As Integer
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        For Each dll In Directory.GetFiles(bin, "*.dll")
            Dim asm As Reflection.Assembly
            Try
                asm = Reflection.Assembly.LoadFrom(dll)
            Catch
                Continue For
            End Try
            Dim t = asm.GetType(className, False, True)
            If t IsNot Nothing Then
                ' A job without a parameterless constructor is made with the environment.
                Dim env As New Exact.Core.Environment()
                Dim job = CType(If(t.GetConstructor(Type.EmptyTypes) IsNot Nothing, Activator.CreateInstance(t), Activator.CreateInstance(t, env)), Exact.Core.ProcessBase)
                job.Start(env)
                Console.WriteLine("Job " & className & " done.")
                Return 0
            End If
        Next
        Console.Error.WriteLine("No job class " & className)
        Return 1
    End Function

End Module

<Serializable>
Public Class HostResponse
    Public Status As Integer = 200
    Public Headers As New List(Of String())
    Public Body As Byte() = {}
End Class

''' <summary>Lives in the ASP.NET application domain and runs one request there.</summary>
Public Class WebHost
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Process(verb As String, path As String, query As String, headers As String()(), body As Byte()) As HostResponse
        Dim worker As New Worker(verb, path.TrimStart("/"c), query, headers, body)
        System.Web.HttpRuntime.ProcessRequest(worker)
        worker.Done.WaitOne(TimeSpan.FromMinutes(5))
        worker.Result.Body = worker.Output.ToArray()
        Return worker.Result
    End Function
End Class

Public Class Worker
    Inherits SimpleWorkerRequest

    Private ReadOnly verb As String
    Private ReadOnly page As String
    Private ReadOnly query As String
    Private ReadOnly headers As Dictionary(Of String, String)
    Private ReadOnly body As Byte()
    Public ReadOnly Output As New MemoryStream()
    Public ReadOnly Result As New HostResponse()
    Public ReadOnly Done As New Threading.ManualResetEvent(False)

    Public Sub New(verb As String, page As String, query As String, headers As String()(), body As Byte())
        MyBase.New(page, query, New StringWriter())
        Me.verb = verb
        Me.page = page
        Me.query = query
        Me.body = body
        Me.headers = headers.ToDictionary(Function(h) h(0), Function(h) h(1), StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' SimpleWorkerRequest answers GET for every request, but this worker passes on the verb that
    ''' the listener received, so posted forms reach the pages as POST.
    ''' </summary>
    Public Overrides Function GetHttpVerbName() As String
        Return verb
    End Function

    Public Overrides Function GetUriPath() As String
        Return "/" & page
    End Function

    Public Overrides Function GetFilePath() As String
        Return "/" & page
    End Function

    Public Overrides Function GetPathInfo() As String
        Return ""
    End Function

    Public Overrides Function GetFilePathTranslated() As String
        Return Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, page)
    End Function

    Public Overrides Function GetRawUrl() As String
        Return "/" & page & If(String.IsNullOrEmpty(query), "", "?" & query)
    End Function

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        Dim v As String = Nothing
        headers.TryGetValue(GetKnownRequestHeaderName(index), v)
        Return v
    End Function

    Public Overrides Function GetUnknownRequestHeader(name As String) As String
        Dim v As String = Nothing
        headers.TryGetValue(name, v)
        Return v
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return headers.Where(Function(h) GetKnownRequestHeaderIndex(h.Key) < 0).Select(Function(h) {h.Key, h.Value}).ToArray()
    End Function

    ''' <summary>The port that the request came to, as its Host header names it (a page's own URL carries it).</summary>
    Public Overrides Function GetLocalPort() As Integer
        Dim host As String = Nothing
        Dim port As Integer
        If headers.TryGetValue("Host", host) AndAlso Integer.TryParse(host.Substring(host.LastIndexOf(":"c) + 1), port) Then Return port
        ' The base SimpleWorkerRequest gives 80. That is also the result when there is no Host
        ' header, or when the header has no port: for "localhost", LastIndexOf gives -1, the whole
        ' name is parsed, and the parse fails.
        Return MyBase.GetLocalPort()
    End Function

    ''' <summary>
    ''' HttpWorkerRequest by default preloads no body. Here the whole body that Answer read is
    ''' handed over at once, so ASP.NET never has to read more.
    ''' </summary>
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Function GetRemoteAddress() As String
        Return "127.0.0.1"
    End Function

    ''' <summary>
    ''' SimpleWorkerRequest drops the status and the response headers. This worker keeps them in
    ''' Result, which Answer then copies onto the listener's response.
    ''' </summary>
    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
        Result.Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        Result.Headers.Add({GetKnownResponseHeaderName(index), value})
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        Result.Headers.Add({name, value})
    End Sub

    ''' <summary>
    ''' SimpleWorkerRequest writes the output as text into its TextWriter, whereas here the raw
    ''' bytes are collected in Output, which Process turns into the body.
    ''' </summary>
    Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
        Output.Write(data, 0, length)
    End Sub

    Public Overrides Sub SendResponseFromMemory(data As IntPtr, length As Integer)
        Dim buffer(length - 1) As Byte
        Runtime.InteropServices.Marshal.Copy(data, buffer, 0, length)
        Output.Write(buffer, 0, length)
    End Sub

    Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
        Using f = File.OpenRead(filename)
            f.Seek(offset, SeekOrigin.Begin)
            Dim buffer(CInt(If(length < 0, f.Length - offset, length)) - 1) As Byte
            f.Read(buffer, 0, buffer.Length)
            Output.Write(buffer, 0, buffer.Length)
        End Using
    End Sub

    ''' <summary>
    ''' SimpleWorkerRequest does nothing here. Setting Done releases Process, which waits for it for
    ''' at most five minutes.
    ''' </summary>
    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class
