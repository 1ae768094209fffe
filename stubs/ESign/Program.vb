' Starts the replacement e-signing service on 127.0.0.1 until the process is stopped:
'   ESign.exe --port N --client C --secret S (the one client that it gives tokens to)
Module Program
    Function Main(args As String()) As Integer
        Dim value = Function(name As String) As String
                        Dim i = Array.IndexOf(args, name)
                        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), Nothing)
                    End Function
        If value("--client") Is Nothing OrElse value("--secret") Is Nothing Then
            Console.Error.WriteLine("usage: ESign.exe --port N --client C --secret S")
            Return 2
        End If
        Dim server As New SignServer(CInt(If(value("--port"), "8131")), value("--client"), value("--secret"))
        server.Start()
        Console.WriteLine("Sign requests on " & server.BaseUrl & " (signers' inbox: " & server.BaseUrl & ")")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function
End Module
