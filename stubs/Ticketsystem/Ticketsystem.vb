' Stand-in for the ticket system server that cl_tcp sends its tel: messages to. It listens on
' 127.0.0.1 at the port given as the first argument (4711 when none), prints each line it
' receives and answers "empfangen".
Module Ticketsystem
    Sub Main(ByVal args() As String)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 4711))
        listener.Start()
        Do
            Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                Console.WriteLine(New IO.StreamReader(client.GetStream()).ReadLine())
                Dim writer As New IO.StreamWriter(client.GetStream())
                writer.WriteLine("empfangen")
                writer.Flush()
            End Using
        Loop
    End Sub
End Module
