' Starts the replacement e-signing service on 127.0.0.1 until the process is stopped.
Module Program
    Function Main(args As String()) As Integer
        Dim port = 8131
        Dim i = Array.IndexOf(args, "--port")
        If i >= 0 AndAlso i + 1 < args.Length Then port = CInt(args(i + 1))
        Dim server As New SignServer(port)
        server.Start()
        Console.WriteLine("Sign requests on " & server.BaseUrl & " (signers' inbox: " & server.BaseUrl & ")")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function
End Module
