' Stand-in for SQL Server: listens on 127.0.0.1 and reads and writes TDS packets, one background
' thread and one TdsSession (with its own SQLite connection to the host database) per client.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class TdsServer
    ''' <summary>The packet size the stand-in writes and announces at login.</summary>
    Friend Const PacketSize As Integer = 4096

    Private ReadOnly listener As TcpListener
    Private ReadOnly clients As New List(Of TcpClient)
    Private stopped As Boolean

    Private Sub New(port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    ''' <summary>Listens on 127.0.0.1:port and serves each client on a background thread.</summary>
    Public Shared Function Start(port As Integer) As TdsServer
        Exact.Data.HostDatabase.EnsureCreated()
        Dim server As New TdsServer(port)
        server.listener.Start()
        Dim t As New Thread(AddressOf server.AcceptClients) With {.IsBackground = True, .Name = "SQL Server stand-in"}
        t.Start()
        Return server
    End Function

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub [Stop]()
        stopped = True
        listener.Stop()
        SyncLock clients
            For Each c In clients
                c.Close()
            Next
            clients.Clear()
        End SyncLock
    End Sub

    Private Sub AcceptClients()
        Do While Not stopped
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            SyncLock clients
                clients.Add(client)
            End SyncLock
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            client.NoDelay = True
            Dim stream = client.GetStream()
            Using session As New TdsSession()
                Dim packetId As Byte = 0
                Do
                    Dim type As Byte, status As Byte
                    Dim message = ReadMessage(stream, type, status)
                    If message Is Nothing Then Return
                    Dim reply = session.Answer(type, status, message)
                    WriteMessage(stream, reply, packetId)
                Loop
            End Using
        Catch ex As IOException
            ' The client went away.
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: " & ex.ToString())
        Finally
            client.Close()
            SyncLock clients
                clients.Remove(client)
            End SyncLock
        End Try
    End Sub

    ''' <summary>Reads the packets of one message up to the one marked end of message; Nothing at the end of the stream.</summary>
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header, 8) Then Return Nothing
            type = header(0)
            status = header(1)
            Dim length = header(2) * 256 + header(3)
            Dim data(length - 9) As Byte
            If Not ReadFully(stream, data, data.Length) Then Return Nothing
            message.Write(data, 0, data.Length)
        Loop Until (status And 1) = 1
        Return message.ToArray()
    End Function

    Private Shared Function ReadFully(stream As Stream, buffer As Byte(), count As Integer) As Boolean
        Dim done = 0
        Do While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n <= 0 Then Return False
            done += n
        Loop
        Return True
    End Function

    ''' <summary>Writes a reply as tabular-result packets of at most PacketSize bytes.</summary>
    Private Shared Sub WriteMessage(stream As Stream, body As Byte(), ByRef packetId As Byte)
        Dim offset = 0
        Do
            Dim count = Math.Min(PacketSize - 8, body.Length - offset)
            Dim last = offset + count >= body.Length
            Dim packet(count + 7) As Byte
            packet(0) = &H4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((count + 8) >> 8)
            packet(3) = CByte((count + 8) And &HFF)
            ' Bytes 4 and 5 (the SPID) and byte 7 stay zero in this stub, whereas SQL Server puts
            ' the session's process ID in bytes 4 and 5 of each packet it sends.
            packet(6) = packetId
            packetId = CByte((packetId + 1) And &HFF)
            Array.Copy(body, offset, packet, 8, count)
            stream.Write(packet, 0, packet.Length)
            offset += count
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

End Class
