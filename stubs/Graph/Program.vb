' The replacement for Microsoft Graph as a program:
'   Graph.exe --port N --tenant T --client C --secret S --user mail [--user mail ...]
' It serves the token endpoint at /{tenant}/oauth2/v2.0/token and Graph at /v1.0 on 127.0.0.1.
Module Program
    Function Main(args As String()) As Integer
        Dim value = Function(name As String) As String
                        Dim i = Array.IndexOf(args, name)
                        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), Nothing)
                    End Function
        Dim users = args.Select(Function(a, i) If(a = "--user" AndAlso i + 1 < args.Length, args(i + 1), Nothing)).Where(Function(u) u IsNot Nothing).ToList()
        If value("--port") Is Nothing OrElse value("--tenant") Is Nothing OrElse value("--client") Is Nothing OrElse value("--secret") Is Nothing OrElse users.Count = 0 Then
            Console.Error.WriteLine("usage: Graph.exe --port N --tenant T --client C --secret S --user mail [--user mail ...]")
            Return 2
        End If
        Dim server As New GraphServer(CInt(value("--port")), value("--tenant"), value("--client"), value("--secret"), users)
        server.Start()
        Console.WriteLine("Graph replacement on " & server.BaseUrl & "/ for " & String.Join(", ", users))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function
End Module
