Imports Xunit

' The tests start their own ticket system on 127.0.0.1 at the port in the tests' App.config: it
' keeps every line it receives and answers with antwort, or drops the connection when that is Nothing.
Public Class cl_TapiTests
    ''' <summary>
    ''' Holds every line the test server reads, in arrival order; each test empties it and then
    ''' compares it with the exact messages expected.
    ''' </summary>
    Shared ReadOnly empfangen As New Concurrent.ConcurrentQueue(Of String)
    ''' <summary>
    ''' Nothing makes the server close the connection without replying.
    ''' </summary>
    Shared antwort As String = "empfangen"
    Const fehlertext As String = "TAPI konnte nicht verbunden werden bitte überprüfen Sie Ihre Einstellungen."

    ''' <summary>
    ''' Runs once for all tests; the background thread keeps the listener from holding the process
    ''' open.
    ''' </summary>
    Shared Sub New()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(Configuration.ConfigurationManager.AppSettings("ticketsystem_port")))
        listener.Start()
        Dim server As New Threading.Thread(
            Sub()
                Do
                    Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                        ' Only the first line of each connection is read, matching the single line
                        ' cl_tcp.send writes per connection.
                        empfangen.Enqueue(New IO.StreamReader(client.GetStream()).ReadLine())
                        If antwort IsNot Nothing Then
                            Dim writer As New IO.StreamWriter(client.GetStream())
                            writer.WriteLine(antwort)
                            writer.Flush()
                        End If
                    End Using
                Loop
            End Sub) With {.IsBackground = True}
        server.Start()
    End Sub

    Public Sub New()
        ' TAPI3Lib's Initialize reads its line names from this variable and throws when it is
        ' unset.
        Environment.SetEnvironmentVariable("TAPI_LINES", "Leitung 1;Leitung 2")
        Dim ignoriert As String = Nothing
        ' Drops messages left by earlier tests and restores the normal reply, so one test's
        ' changes do not leak into the next.
        Do While empfangen.TryDequeue(ignoriert)
        Loop
        antwort = "empfangen"
    End Sub

    ''' <summary>
    ''' SimulateCall raises its states on the line registered last, which is Leitung 2 here.
    ''' </summary>
    Private Function registriert() As cl_Tapi
        Dim tapi As New cl_Tapi
        Assert.Equal("ok", tapi.register_line("Leitung 2"))
        Return tapi
    End Function

    Private Function log() As String
        ' The log keeps growing across runs, so callers check only the text after a length saved
        ' beforehand.
        Dim pfad As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Tapi_log.txt")
        Return If(IO.File.Exists(pfad), IO.File.ReadAllText(pfad), "")
    End Function

    <Fact>
    Public Sub get_tapi_lines_lists_the_lines_in_order()
        Assert.Equal(New String() {"Leitung 1", "Leitung 2"}, New cl_Tapi().get_tapi_lines())
    End Sub

    <Fact>
    Public Sub register_line_refuses_an_empty_or_unknown_line()
        Dim tapi As New cl_Tapi
        Assert.Equal(fehlertext, tapi.register_line(""))
        Assert.Equal(fehlertext, tapi.register_line("Leitung 3"))
        Assert.Equal("ok", tapi.register_line("Leitung 1"))
    End Sub

    <Fact>
    Public Sub ringing_call_reaches_the_ticket_system_and_the_log()
        registriert()
        Dim vorher As Integer = log().Length
        TAPI3Lib.TAPI.SimulateCall("OFFERING;0301234567;100;Jörg Müller")
        ' An empty called-number field fails when read, and Keine Rufnummer is expected in its
        ' place, with no name field.
        TAPI3Lib.TAPI.SimulateCall("OFFERING;0301234567;")
        ' Umlauts in the caller name are expected spelled out as oe and ue for ringing calls.
        Assert.Equal(New String() {"tel:Klingelt;0301234567;100;Joerg Mueller", "tel:Klingelt;0301234567;Keine Rufnummer"}, empfangen.ToArray())
        Assert.Contains("Klingelt;0301234567;100;Joerg Mueller", log().Substring(vorher))
    End Sub

    <Fact>
    Public Sub connected_and_disconnected_calls_are_sent()
        registriert()
        TAPI3Lib.TAPI.SimulateCall("CONNECTED;0301234567;100;Jörg Müller")
        ' An ANONYMOUS caller is expected as Keine Rufnummer, and the IDLE state that follows is
        ' expected to send nothing.
        TAPI3Lib.TAPI.SimulateCall("DISCONNECTED;ANONYMOUS;100")
        TAPI3Lib.TAPI.SimulateCall("IDLE;0301234567;100")
        Assert.Equal(New String() {"tel:Verbunden;0301234567;100;Jörg Müller", "tel:Getrennt;Keine Rufnummer;100"}, empfangen.ToArray())
    End Sub

    <Fact>
    Public Sub reply_without_empfangen_or_a_dropped_connection_sends_once_more()
        registriert()
        antwort = "besetzt"
        TAPI3Lib.TAPI.SimulateCall("DISCONNECTED;0301234567;100")
        antwort = Nothing
        Dim vorher As Integer = log().Length
        TAPI3Lib.TAPI.SimulateCall("DISCONNECTED;0301234567;200")
        ' Each message appears twice: a reply other than empfangen, or no reply at all, makes
        ' cl_Tapi send the same line once more.
        Assert.Equal(New String() {"tel:Getrennt;0301234567;100", "tel:Getrennt;0301234567;100", "tel:Getrennt;0301234567;200", "tel:Getrennt;0301234567;200"}, empfangen.ToArray())
        Assert.Contains("Getrennt;0301234567;200", log().Substring(vorher))
    End Sub

    <Fact>
    Public Sub CallNummer_dials_on_the_registered_line()
        Dim tapi As cl_Tapi = registriert()
        Dim vorher As Integer = log().Length
        tapi.CallNummer("0301234567")
        ' Connect raises INPROGRESS and then CONNECTED on a call with no caller number, yet only
        ' one Verbunden message is expected.
        Assert.Equal(New String() {"tel:Verbunden;Keine Rufnummer;0301234567"}, empfangen.ToArray())
        Assert.Contains("CallNummer 0301234567", log().Substring(vorher))
    End Sub
End Class
