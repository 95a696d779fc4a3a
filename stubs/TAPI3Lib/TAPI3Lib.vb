' Stand-in for Windows' TAPI 3 (TAPI3Lib, the COM interop of tapi3.dll). These machines have no
' TAPI and no COM, so this library plays the telephony host with only the members cl_Tapi uses:
' the lines are the names in the environment variable TAPI_LINES (separated by ';'; without it
' Initialize fails, as TAPI does without its service), and each line "STATE;caller number;called
' number[;caller name]" on standard input is a call state on the line registered last. An empty
' field is information the call doesn't have, and reading it fails, as in TAPI. The lines are
' phone lines: they dial phone numbers (address type 1) only.

Public Enum TAPI_EVENT
    TE_CALLNOTIFICATION = &H4
    TE_CALLSTATE = &H8
    TE_DIGITEVENT = &H8000
    TE_GENERATEEVENT = &H10000
    TE_PHONEEVENT = &H200000
    TE_GATHERDIGITS = &H800000
End Enum

Public Enum CALL_STATE
    CS_IDLE = 0
    CS_INPROGRESS = 1
    CS_CONNECTED = 2
    CS_DISCONNECTED = 3
    CS_OFFERING = 4
End Enum

Public Enum CALLINFO_STRING
    CIS_CALLERIDNAME = 0
    CIS_CALLERIDNUMBER = 1
    CIS_CALLEDIDNUMBER = 3
End Enum

Public Class TAPI
    Public Event [Event](ByVal TapiEvent As TAPI_EVENT, ByVal pEvent As Object)
    Public Property EventFilter As Integer
    Private ReadOnly addresses As New List(Of ITAddress)
    Private ReadOnly registered As New List(Of ITAddress)
    Private Shared lastRegistered As ITAddress
    Private Shared reader As Threading.Thread

    Public Sub Initialize()
        If Environment.GetEnvironmentVariable("TAPI_LINES") Is Nothing Then Throw New InvalidOperationException("The telephony service is not running (TAPI_LINES is not set).")
        For Each name In Environment.GetEnvironmentVariable("TAPI_LINES").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            addresses.Add(New ITAddress(Me, name))
        Next
    End Sub

    Public Function EnumerateAddresses() As IEnumAddress
        Return New IEnumAddress(addresses)
    End Function

    Public Function RegisterCallNotifications(ByVal pAddress As ITAddress, ByVal fMonitor As Boolean, ByVal fOwner As Boolean, ByVal lMediaTypes As Integer, ByVal lCallbackInstance As Integer) As Integer
        registered.Add(pAddress)
        lastRegistered = pAddress
        If reader Is Nothing Then
            reader = New Threading.Thread(AddressOf ReadCalls) With {.IsBackground = True}
            reader.Start()
        End If
        Return registered.Count
    End Function

    Private Shared Sub ReadCalls()
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            SimulateCall(line)
            line = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>
    ''' Raises one call state on the line registered last, from "STATE;caller number;called
    ''' number[;caller name]" with STATE one of IDLE, INPROGRESS, CONNECTED, DISCONNECTED, OFFERING.
    ''' The caller name is the rest of the line. A line that does not fit is skipped.
    ''' </summary>
    Public Shared Sub SimulateCall(ByVal line As String)
        Dim parts() As String = line.Split(New Char() {";"c}, 4)
        Dim state As CALL_STATE
        If lastRegistered Is Nothing OrElse parts.Length < 3 OrElse Not [Enum].TryParse("CS_" & parts(0), state) Then Return
        Dim callinfo As New ITCallInfo(lastRegistered, parts(1), parts(2), If(parts.Length = 4, parts(3), ""))
        callinfo.ChangeState(state)
    End Sub

    Friend Sub OnCallState(ByVal address As ITAddress, ByVal callinfo As ITCallInfo)
        If registered.Contains(address) AndAlso (EventFilter And TAPI_EVENT.TE_CALLSTATE) <> 0 Then
            RaiseEvent [Event](TAPI_EVENT.TE_CALLSTATE, New ITCallStateEvent(callinfo))
        End If
    End Sub
End Class

Public Class IEnumAddress
    Private ReadOnly rest As Queue(Of ITAddress)

    Friend Sub New(ByVal addresses As IEnumerable(Of ITAddress))
        rest = New Queue(Of ITAddress)(addresses)
    End Sub

    Public Sub [Next](ByVal celt As UInteger, ByRef ppElements As ITAddress, ByRef pceltFetched As UInteger)
        If rest.Count = 0 Then
            ppElements = Nothing
            pceltFetched = 0
        Else
            ppElements = rest.Dequeue()
            pceltFetched = 1
        End If
    End Sub
End Class

Public Class ITAddress
    Friend ReadOnly tapi As TAPI
    Public ReadOnly Property AddressName As String

    Friend Sub New(ByVal tapi As TAPI, ByVal name As String)
        Me.tapi = tapi
        AddressName = name
    End Sub

    Public Function CreateCall(ByVal pDestAddress As String, ByVal lAddressType As Integer, ByVal lMediaTypes As Integer) As ITBasicCallControl
        If lAddressType <> 1 Then Throw New ArgumentException("The line dials phone numbers only (address type 1), not address type " & lAddressType & ".")
        Return New ITCallInfo(Me, "", pDestAddress, "")
    End Function
End Class

Public Interface ITBasicCallControl
    Sub Connect(ByVal fSync As Boolean)
End Interface

Public Class ITCallInfo
    Implements ITBasicCallControl
    Private ReadOnly address As ITAddress
    Private ReadOnly info As New Dictionary(Of CALLINFO_STRING, String)
    Private state As CALL_STATE

    Friend Sub New(ByVal address As ITAddress, ByVal caller As String, ByVal called As String, ByVal name As String)
        Me.address = address
        info(CALLINFO_STRING.CIS_CALLERIDNUMBER) = caller
        info(CALLINFO_STRING.CIS_CALLEDIDNUMBER) = called
        info(CALLINFO_STRING.CIS_CALLERIDNAME) = name
    End Sub

    Public ReadOnly Property CallState As CALL_STATE
        Get
            Return state
        End Get
    End Property

    Public ReadOnly Property CallInfoString(ByVal CallInfoStringType As CALLINFO_STRING) As String
        Get
            If info(CallInfoStringType) = "" Then Throw New InvalidOperationException("The call has no " & CallInfoStringType.ToString() & ".")
            Return info(CallInfoStringType)
        End Get
    End Property

    Friend Sub ChangeState(ByVal newState As CALL_STATE)
        state = newState
        address.tapi.OnCallState(address, Me)
    End Sub

    Public Sub Connect(ByVal fSync As Boolean) Implements ITBasicCallControl.Connect
        ChangeState(CALL_STATE.CS_INPROGRESS)
        ChangeState(CALL_STATE.CS_CONNECTED)
    End Sub
End Class

Public Class ITCallStateEvent
    Public ReadOnly Property [Call] As ITCallInfo

    Friend Sub New(ByVal callinfo As ITCallInfo)
        [Call] = callinfo
    End Sub
End Class

Public Interface ITCallNotificationEvent
    ReadOnly Property [Call] As ITCallInfo
End Interface

Public Interface ITDigitDetectionEvent
End Interface

Public Interface ITDigitGenerationEvent
End Interface
