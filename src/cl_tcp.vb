Public Class cl_tcp
    ''' <summary>
    ''' Sends str as one UTF-8 line to the ticket system named in the settings and returns the line
    ''' it answers. On any failure the error's message is returned instead.
    ''' </summary>
    Public Function send(ByVal str As String) As String
        Try
            Dim server As String = Configuration.ConfigurationManager.AppSettings("ticketsystem_server")
            Dim port As Integer = Configuration.ConfigurationManager.AppSettings("ticketsystem_port")
            Using client As New Net.Sockets.TcpClient(server, port)
                Dim writer As New IO.StreamWriter(client.GetStream())
                writer.WriteLine(str)
                writer.Flush()
                Dim antwort As String = New IO.StreamReader(client.GetStream()).ReadLine()
                If antwort Is Nothing Then Throw New IO.EndOfStreamException("Die Verbindung zum Ticketsystem wurde ohne Antwort getrennt.")
                Return antwort
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
