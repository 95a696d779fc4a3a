' Watches telephone lines through TAPI 3 and reports their call states to another program over
' cl_tcp. get_tapi_lines initializes a new TAPI object into oTAPI and fills ia with the system's
' addresses. register_line then calls it and registers on the ia entry at the index where the
' requested name matched, so the two share ia and must run in that order. After registration,
' oTAPI_Event turns call-state events into semicolon-separated messages sent through tcp_senden,
' and log_schreiben writes each event's status to a log file under the user's application data
' folder. CallNummer dials out on the address saved in oAddress.
Option Explicit On

Imports TAPI3Lib

Public Class cl_Tapi

    Event neuerstatus()
    ''' <summary>
    ''' Each member is a single bit, so members can be OR-combined into a mask. For example, &amp;H4
    ''' Or &amp;H8 Or &amp;H40 gives &amp;H4C, the filter that register_line sets.
    ''' </summary>
    Enum TAPI_EVENT
        TE_TAPIOBJECT = &H1                      '  TAPI Object
        TE_ADDRESS = &H2                         '  Adressen-Ereignisse
        TE_CALLNOTIFICATION = &H4                '  Anrufbenachrichtigung
        TE_CALLSTATE = &H8                       '  Anrufstatus
        TE_CALLMEDIA = &H10                      '  Anruf-Media-Ereignisse
        TE_CALLHUB = &H20                        '  ENDE
        TE_CALLINFOCHANGE = &H40                 '  Anruf-Info-Ereignis
        TE_PRIVATE = &H80                        '  Interne Benutzung
        TE_REQUEST = &H100                       '  Anrufanforderung
        TE_AGENT = &H200                         '  Agent Event
        TE_AGENTSESSION = &H400                  '  Agent Session Event
        TE_QOSEVENT = &H800                      '  QoS Event
        TE_AGENTHANDLER = &H1000                 '  Agent-Handler Event
        TE_ACDGROUP = &H2000                     '  Acd-Group Event
        TE_QUEUE = &H4000                        '  Queue Event
        TE_DIGITEVENT = &H8000                   '  ITDigitEvent
        TE_GENERATEEVENT = &H10000               '  ITGenerateEvent
        TE_ASRTERMINAL = &H20000                 '  Anrufstatus nicht unterstützt
        TE_TTSTERMINAL = &H40000                 '  Anrufstatus nicht unterst.
        TE_FILETERMINAL = &H80000                '  Anrufstart nicht unterstützt
        TE_TONETERMINAL = &H100000               '  Anrufstatus nicht unterst.
        TE_PHONEEVENT = &H200000                 '  ITPhoneEvent
        TE_TONEEVENT = &H400000                  '  ITPhoneEvent
        TE_GATHERDIGITS = &H800000               '  Anrufstatus nicht unterst.
        TE_ADDRESSDEVSPECIFIC = &H1000000        '  Adressen-DevSpecific-Ereignis
        TE_PHONEDEVSPECIFIC = &H2000000
    End Enum
    ''' <summary>
    ''' Because this is WithEvents, oTAPI_Event stays attached to whatever object is assigned here.
    ''' Assigning a new object in get_tapi_lines moves event delivery to that object.
    ''' </summary>
    Public WithEvents oTAPI As TAPI3Lib.TAPI
    Dim oAddress As ITAddress
    Dim RegCookie As Integer
    ''' <summary>
    ''' Holds slots 0 to 100, filled by get_tapi_lines and read by register_line through the index
    ''' of a matching name.
    ''' </summary>
    Dim ia(100) As ITAddress
    Dim tcp As cl_tcp = New cl_tcp

    ''' <summary>
    ''' Holds the last message built from a call state, in the form state;caller;called, with the
    ''' caller name sometimes added.
    ''' </summary>
    Public info_bergeben As String = ""
    Public callinfo As String = ""

    ''' <summary>
    ''' The function has no declared return type, so it returns Object. On success that is a String
    ''' array. If an exception occurs, a message box is shown and the function ends without a
    ''' Return, so it gives back Nothing.
    ''' </summary>
    Public Function get_tapi_lines()
        Try
            Dim TAPI1 As New TAPI()
            TAPI1.Initialize()
            oTAPI = TAPI1
            TAPI1 = Nothing

            Dim liste_string As New List(Of String)
            Dim eA As IEnumAddress
            eA = oTAPI.EnumerateAddresses
            Dim ITEnumAdress_fetched As UInteger = 0
            Dim add As ITAddress
            ' Asks the enumerator for one address at a time, up to 101 times. A failing Next is
            ' swallowed so that the remaining slots are still tried.
            For i = 0 To 100
                Try
                    eA.Next(1, add, ITEnumAdress_fetched)
                    ia(i) = add
                    ' Only non-Nothing addresses add a name, so the returned list holds no empty
                    ' entries.
                    If Not add Is Nothing Then
                        liste_string.Add(ia(i).AddressName)
                    End If
                Catch ex As Exception

                End Try
            Next
            Dim str() As String = liste_string.ToArray
            Return str
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Function
    Public Function register_line(ByVal line As String) As String
        Dim toReturn As Boolean = False
        ' "False" matches a case with no statements, so the function returns without setting a
        ' result, which is Nothing. Only "" gets the failure text.
        Select Case line
            Case "False"
            Case ""
                register_line = "TAPI konnte nicht verbunden werden bitte überprüfen Sie Ihre Einstellungen."
            Case Else
                ' This initializes a new TAPI object and replaces oTAPI, so the registration and
                ' the event handler belong to that new object.
                ' Without lines, as when initializing failed, the generic text below is returned.
                Dim list() As String = If(get_tapi_lines(), New String() {})
                ' Every name is compared. If the same name appears twice, each match registers
                ' again and the last one decides oAddress.
                For i = 0 To list.Length - 1
                    If list(i) = line Then
                        Try
                            ' The arguments are monitor rights without ownership, media type 8 and
                            ' callback instance 1. The program therefore observes calls on the
                            ' line rather than owning them.
                            RegCookie = oTAPI.RegisterCallNotifications(ia(i), True, False, 8, 1)
                            ' Only events in this mask are delivered to oTAPI_Event. The handler's
                            ' other cases fire only if the mask is widened.
                            oTAPI.EventFilter = TAPI_EVENT.TE_CALLNOTIFICATION Or TAPI_EVENT.TE_CALLSTATE Or TAPI_EVENT.TE_CALLINFOCHANGE
                            oAddress = ia(i)
                            toReturn = True
                            register_line = "ok"
                        Catch ex As Exception
                            ' After the loop this text is overwritten by the generic failure text
                            ' or by "ok". The caller never sees the exception message.
                            register_line = ex.Message
                        End Try
                    End If
                Next
                ' toReturn is True once any match registered without error, even if a later
                ' duplicate failed.
                If toReturn = False Then
                    register_line = "TAPI konnte nicht verbunden werden bitte überprüfen Sie Ihre Einstellungen."
                Else
                    register_line = "ok"
                End If
        End Select
    End Function
    ''' <summary>
    ''' statusinfo starts as "Fehler?" and is logged at the end whether or not an exception
    ''' occurred.
    ''' </summary>
    Private Sub oTAPI_Event(ByVal te As TAPI3Lib.TAPI_EVENT, ByVal eobj As Object) Handles oTAPI.Event
        Dim statusinfo As String = "Fehler?"
        Try
            Select Case te


                Case TAPI3Lib.TAPI_EVENT.TE_CALLNOTIFICATION
                    statusinfo = "call notification event has occured"
                    Try
                        Dim tapicallev As ITCallNotificationEvent = CType(eobj, ITCallNotificationEvent)
                        Dim Callerid As String
                        Callerid = tapicallev.Call.CallInfoString(CALLINFO_STRING.CIS_CALLERIDNUMBER)
                        statusinfo = "Anruf von: " & Callerid
                        ' This overwrites the caller line, so only the called number reaches the
                        ' log for this event.
                        Callerid = tapicallev.Call.CallInfoString(CALLINFO_STRING.CIS_CALLEDIDNUMBER)
                        statusinfo = "Anruf an: " & Callerid
                    Catch ex As Exception

                    End Try

                Case TAPI3Lib.TAPI_EVENT.TE_DIGITEVENT

                    Dim digitev As ITDigitDetectionEvent = CType(eobj, ITDigitDetectionEvent)
                    statusinfo = "Dialed digit" & digitev.ToString

                Case TAPI3Lib.TAPI_EVENT.TE_GENERATEEVENT

                    Dim geneev As ITDigitGenerationEvent = CType(eobj, ITDigitGenerationEvent)
                    MessageBox.Show("digit dialed!")
                    statusinfo = "Dialed digit" & geneev.ToString

                Case TAPI3Lib.TAPI_EVENT.TE_PHONEEVENT
                    statusinfo = "A phone event!"

                Case TAPI3Lib.TAPI_EVENT.TE_GATHERDIGITS
                    statusinfo = "Gather digit event!"

                Case TAPI3Lib.TAPI_EVENT.TE_CALLSTATE
                    Dim CSevent As ITCallStateEvent = CType(eobj, ITCallStateEvent) 'Schnittstelle TAPI3Lib nutzen
                    Dim Call1 As ITCallInfo = CSevent.Call 'Anrufinformation Callerid bekommen
                    ' Stays "Keine Rufnummer" if reading the caller ID throws.
                    Dim CSnumber As String = "Keine Rufnummer"
                    Try
                        CSnumber = CSevent.Call.CallInfoString(CALLINFO_STRING.CIS_CALLERIDNUMBER)
                    Catch ex As Exception

                    End Try
                    If CSnumber = "unknown" Then CSnumber = "Keine Rufnummer"
                    ' A value with no digit character is treated as no number. "anonymous" and an
                    ' empty string both become "Keine Rufnummer", because the empty string makes
                    ' the loop run zero times. "+49 30" keeps its text.
                    Dim hat_ziffer As Boolean = False
                    For i = 0 To CSnumber.Length - 1
                        If IsNumeric(CSnumber(i)) Then
                            hat_ziffer = True
                            Exit For
                        End If
                    Next
                    If Not hat_ziffer Then
                        CSnumber = "Keine Rufnummer"
                    End If

                    statusinfo = "Anruf von: " & CSnumber 'Anruf von number
                    Dim callername As String = ""

                    Try
                        callername = CSevent.Call.CallInfoString(CALLINFO_STRING.CIS_CALLERIDNAME)
                    Catch ex As Exception
                    End Try

                    Dim callednumber As String = "Keine Rufnummer"
                    Try
                        callednumber = CSevent.Call.CallInfoString(CALLINFO_STRING.CIS_CALLEDIDNUMBER) 'angerufene Nummer
                    Catch ex As Exception
                    End Try

                    statusinfo = "Anruf an: " & callednumber

                    ' A file named "debug" in the program folder turns on a message box for every
                    ' call-state event.
                    If IO.File.Exists(IO.Path.Combine(Application.StartupPath, "debug")) Then
                        MsgBox(Call1.CallState.ToString & " " & CSnumber)
                    End If

                    ' Only connected, disconnected and offering states send messages. For example,
                    ' an offering call from 0301234 to 0305678 with caller name "Bäckerei" sends
                    ' "tel:Klingelt;0301234;0305678;Baeckerei".
                    Select Case Call1.CallState
                        Case TAPI3Lib.CALL_STATE.CS_INPROGRESS 'Wählen
                            statusinfo = "Wahl"
                        Case TAPI3Lib.CALL_STATE.CS_CONNECTED 'Hörer Aufgenommen
                            statusinfo = "Verbunden"
                            info_bergeben = "Verbunden;" & CSnumber & ";" & callednumber
                            If callername = "" Then
                                tcp_senden(info_bergeben)
                            Else
                                ' Semicolons are removed from the name so it cannot add extra
                                ' fields to the message.
                                tcp_senden(info_bergeben & ";" & callername.Replace(";", ""))
                            End If

                        Case TAPI3Lib.CALL_STATE.CS_DISCONNECTED 'Hörer Aufgelegt
                            statusinfo = "Getrennt"
                            info_bergeben = "Getrennt" & ";" & CSnumber & ";" & callednumber
                            tcp_senden(info_bergeben)

                        Case TAPI3Lib.CALL_STATE.CS_OFFERING 'Es klingelt
                            statusinfo = "Klingelt"
                            ' The name is read again here, and only this state replaces umlauts.
                            ' The connected state strips only semicolons.
                            callername = ""
                            Try
                                callername = CSevent.Call.CallInfoString(CALLINFO_STRING.CIS_CALLERIDNAME)
                            Catch ex As Exception

                            End Try
                            info_bergeben = "Klingelt" & ";" & CSnumber & ";" & callednumber
                            If Not callername = "" Then
                                callername = callername.Replace("ä", "ae").Replace("ö", "oe").Replace("ü", "ue").Replace(";", "")
                                info_bergeben &= ";" & callername
                            End If
                            tcp_senden(info_bergeben)

                        ' The idle state updates info_bergeben but sends nothing.
                        Case TAPI3Lib.CALL_STATE.CS_IDLE 'Leerlauf
                            statusinfo = "Wahl"
                            info_bergeben = "Wahl" & ";" & CSnumber & ";" & callednumber
                        Case Else
                    End Select
                Case Else
            End Select
        Catch ex As Exception
            ' The same message is written to both the normal log and the error log.
            log_schreiben(ex.Message)
            log_schreiben(ex.Message, True)
        End Try
        log_schreiben(statusinfo)
    End Sub
    ''' <summary>
    ''' Chooses Tapi_log.txt, or Tapi_error_log.txt when fehler is True, and adds one line stamped
    ''' with the short time. The extra vbNewLine leaves a blank line between entries. Any failure is
    ''' swallowed, so logging never throws to its callers.
    ''' </summary>
    Public Sub log_schreiben(ByVal info As String, Optional ByVal fehler As Boolean = False)
        Try
            Dim pfad As String
            If fehler = False Then
                pfad = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Tapi_log.txt")
            Else
                pfad = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Tapi_error_log.txt")
            End If
            Dim fs As IO.FileStream
            If IO.File.Exists(pfad) Then
                fs = New IO.FileStream(pfad, IO.FileMode.Append)
            Else
                fs = New IO.FileStream(pfad, IO.FileMode.OpenOrCreate)
            End If
            Dim str As New IO.StreamWriter(fs)
            str.WriteLine(Date.Now.ToShortTimeString & " " & info & vbNewLine)
            str.Close()
            fs.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Prefixes the message with "tel:". If the reply does not contain "empfangen", it waits 100 ms
    ''' and sends once more without checking the second reply. The log records the message without
    ''' the prefix.
    ''' </summary>
    Private Sub tcp_senden(ByVal str As String)
        Dim gesendet As String = tcp.send("tel:" & str)
        If Not gesendet.Contains("empfangen") Then
            System.Threading.Thread.Sleep(100)
            tcp.send("tel:" & str)
        End If
        log_schreiben(str)
    End Sub
    ''' <summary>
    ''' nummer has no declared type, so it is passed on as Object. The attempt is logged whether or
    ''' not dialing succeeded.
    ''' </summary>
    Sub CallNummer(ByVal nummer)
        Try
            ' This uses the line chosen in register_line. Before a successful registration oAddress is
            ' Nothing, and the resulting error is shown in a message box.
            ' Address type 1 is a phone number, media type 8 is audio.
            Dim cc As ITBasicCallControl = oAddress.CreateCall(nummer, 1, 8)
            ' False makes Connect return without waiting for the call to be set up.
            cc.Connect(False)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Try
            log_schreiben("CallNummer " & nummer)
        Catch ex As Exception

        End Try
    End Sub
End Class
