Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Mail
Imports System.Threading.Thread
Imports UCClient
Imports UCClient.Interfaces
Imports System.Configuration
Imports System.Web.Security.AntiXss
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class Device
    Implements UCClient.Interfaces.IDevice, IDeviceTelephony, IDeviceMessaging, IDevicePeers, IDeviceContacts

    Protected DeviceId As String = ""
    ''' <summary>
    ''' Connection state starts as initializing and is separate from m_UserState, the presence the
    ''' user has chosen.
    ''' </summary>
    Protected m_State As String = STATE_INITIALIZING
    Protected m_UserState As String = STATE_ONLINE
    Protected m_Availability As String = STATE_UNKNOWN
    Protected m_AvailabilityUntil As DateTime

    ''' <summary>
    ''' Protected Friend, so other code in the assembly can read and edit the configuration packet
    ''' directly.
    ''' </summary>
    Protected Friend m_Config As New dbPacket("Configuration")
    Protected m_Ready As Boolean = False
    Protected m_ConfigChanged As Boolean = False
    Protected m_Log As New dbPacket("Log")
    Protected m_Capabilities As New dbPacket("Capabilities")
    Protected m_Location As New dbPacket("Location")
    Protected m_Intersite As String = ""
    Dim EventNo As Integer = 0

    Dim m_Disabled As Boolean = False ' Disable Source and Device
    Dim m_MultiDev As Boolean = False 'Multi-line
    Private m_ActiveConnectionId As String = ""
    Private m_RingingConnectionId As String = ""
    Private m_HeldConnectionId As String = ""
    Private m_ConnectedConnectionId As String = ""
    Private m_LastMeetingId As String = ""
    Private m_Meeting As New dbPacket
    ''' <summary>
    ''' Declared with upper bound 0, so the array starts with one empty slot rather than being
    ''' Nothing.
    ''' </summary>
    Private Connections(0) As Connection
    Private m_MinSearchLen As Integer = 6
    ''' <summary>
    ''' Lock object kept apart from the data it guards; Search locks on m_Peers itself instead.
    ''' </summary>
    Private syncDeviceEvent As Object = New Object


    ''' <summary>
    ''' Contacts.dat is placed in the current user's roaming application data folder, so each
    ''' Windows user gets a separate file.
    ''' </summary>
    Private m_ContactFile As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Contacts.dat"

    Dim m_Device As String = ""

    Dim m_Cloud As Boolean = False
    Dim m_CloudKey As String = ""
    Dim m_CloudUrl As String = My.Settings.CloudUrl


    Private m_LocalTel As String = ""

    Dim m_LocalData As New dbPacket
    ''' <summary>
    ''' Peer directory scanned by Search; each child packet carries comma-delimited "Search" and
    ''' "TelSearch" strings that the matching relies on.
    ''' </summary>
    Private m_Peers As New dbPacket
    Private m_MaxExtLength As Integer = 5
    ''' <summary>
    ''' Default dialing prefixes and codes, used as long as configuration does not replace them.
    ''' </summary>
    Private m_InternationalAccess As String = "00"
    Private m_StdAccess As String = "0"
    Private m_CountryCode As String = "44"
    Private m_AreaCode As String = ""
    Private m_MyNumber As String = ""
    Private m_LocalAreas As String = ""
    Private m_DialingRule As String = ""
    Private m_TrunkAccess As String = ""
    Private m_Directory As New dbPacket

    Friend m_DeviceLocation As Boolean = False

    ''' <summary>
    ''' Empty until the /connect reply is parsed, and it must be set before any API or channel
    ''' request is sent.
    ''' </summary>
    Dim m_SessionId As String = ""
    ''' <summary>
    ''' Reset to 0 on each new connection; the value -999 stops the disconnect handler from creating
    ''' a new session.
    ''' </summary>
    Dim m_Startup As Integer = 0
    Dim m_EWS As String = ""
    Dim m_UseSsl As Boolean = False

    Dim m_FirstPartyLicense1 As String = "XXX"
    Dim m_FirstPartyLicense2 As String = "XXX"
    Dim m_FirstPartyLicenseP As String = "XXX"
    Dim m_LicenseRequired As String = "CLIENT,CRM"
    ''' <summary>
    ''' Built once per Device instance, so every use within that instance shares the same
    ''' identifier.
    ''' </summary>
    Dim sOCISessionId As String = "Connect:" & GetGuid(False)
    ''' <summary>
    ''' Starts unsignalled, so anything waiting on it blocks until some code calls Set.
    ''' </summary>
    Dim mrWaitLicense As New System.Threading.ManualResetEvent(False)
    Dim sOciLicense As String = "NONE"

    Private mrSend As Object = New Object

    ''' <summary>
    ''' Each handler here logs through DealError and then uses Resume Next, continuing with the
    ''' statement after the one that failed instead of leaving the method.
    ''' </summary>
    Function SendMessage(Destination As String, Packet As dbPacket) As dbResult
        On Error GoTo EH
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")
EH:     DealError(Err.Description & " @ SendMessage")
        Resume Next

    End Function

    Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult Implements IDeviceTelephony.SendDTMF
        On Error GoTo EH
        ' ConnectionId is ignored, because the service identifies the call through the session.
        ' The digits go into the query string as given, and the reply is not awaited, so the
        ' result is only pending.
        SessionSend(m_Session, "GET /api?dtmf=" & DTMF & "&session_id=" & m_SessionId & "&cmd=CallSendDtmf HTTP/1.1", "")
        Return New dbResult(STATUS_PENDING)
EH:     DealError(Err.Description & " @ SendDTMF")
        Resume Next
    End Function

    Function RecordStart(ConnectionId As String, Filename As String) As dbResult Implements IDeviceTelephony.RecordStart
        'C to S: 
        '- LISTEN PORT(Port to which Recorder should respond) IPADDR(IP of host To which data should be sent)
        '- START
        'S to C: 
        '- PORTBOUND(Port in Recorder to which Client wants to send) FORMAT(Audio format)
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")
    End Function

    Function RecordStop(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordStop
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")
    End Function

    Function Configure(Config As dbPacket) As dbResult Implements UCClient.Interfaces.IDevice.Configure
        On Error GoTo EH
        Dim FormConfig As New frmConfig
        ' ConfigTemp is the handoff to the modal form, and whatever it holds once ShowDialog
        ' returns becomes the result.
        ConfigTemp = Config
        FormConfig.ConfigControl1.m_Device = Me
        FormConfig.ShowDialog()

        Return New dbResult(STATUS_SUCCESS, ConfigTemp)
EH:     DealError(Err.Description & " @ Configure")
        Resume Next

    End Function

    Public Function MonitorPeer(sId As String) As dbResult
        On Error GoTo EH

        ' Reports pending without sending any request.
        Return New dbResult(STATUS_PENDING)
EH:     DealError(Err.Description & "  @  MonitorPeer")
        Resume Next

    End Function

    Public Function UnmonitorPeer(sId As String) As dbResult
        On Error GoTo EH

        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")
EH:     DealError(Err.Description & "  @  UnmonitorPeer")
        Resume Next

    End Function

    Function GetThreads(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
        On Error GoTo EH

        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")
EH:     DealError(Err.Description & "  @  GetThreads")
        Resume Next

    End Function

    Function GetMessages(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult

        On Error GoTo EH

        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")
EH:     DealError(Err.Description & "  @  GetMessages")
        Resume Next

    End Function


    Function Search(sType As String, Filter As dbPacket) As dbResult

        On Error GoTo EH

        Dim aWho() As String, sWho As String
        ' Only the digits of the telephone filter are kept, and that value is what is matched
        ' against each peer's TelSearch list.
        Dim sTel As String = DigitsOnly(Filter.Value("Telephone"), False)
        Dim bNoSearch As Boolean = True
        Dim bFound As Boolean = True
        ' Several name words may be given, separated by commas; bNoSearch stays True only when
        ' every word is empty, and then the search falls back to telephone matching.
        aWho = WordsOnly(Filter.Value("Who"), True).Split(",")
        For Each sWho In aWho
            If Len(sWho) > 0 Then bNoSearch = False
        Next sWho

        ' With no name word and no digits there is nothing to match, so the call is refused
        ' instead of returning every peer.
        If Len(aWho(0) & sTel) = 0 Then
            Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")
        End If

        Dim xResult As New dbPacket("Result")
        Dim xEntities As dbPacket = xResult.SubPacket("Entities")
        ' Held for the whole scan so that other threads cannot change m_Peers while it is being
        ' enumerated.
        SyncLock m_Peers

            For Each xItem As dbPacket In m_Peers.SubPackets
                If bNoSearch Then ' Tel only
                    ' A match needs the whole number delimited by commas, or else the seven digits
                    ' that start at the second character. For example, 01234567890 is tried as
                    ' ",01234567890," and then as ",1234567,".
                    If InStr(xItem.Value("TelSearch"), "," & sTel & ",") Then
                    ElseIf InStr(xItem.Value("TelSearch"), "," & Mid(sTel, 2, 7) & ",") Then
                    Else
                        Continue For
                    End If
                Else
                    bFound = True
                    For Each sWho In aWho
                        ' Each word must appear right after a comma in the peer's Search text,
                        ' ignoring case, so it matches the start of a term. Given "jo,sm", a peer
                        ' is kept only if both ",jo" and ",sm" occur.
                        If InStr(xItem.Value("Search"), "," & sWho, CompareMethod.Text) = 0 Then
                            bFound = False
                            Exit For
                        End If
                    Next sWho
                    If Not bFound Then Continue For
                End If

                ' Clones are returned so that callers cannot change the shared peer list.
                xEntities.Append(xItem.Clone)
            Next
        End SyncLock

        Return New dbResult(STATUS_SUCCESS, xResult)

EH:     DealError(Err.Description & "  @  Search")
        Resume Next
    End Function

    Function Delete(sType As String, sEntityId As String) As dbResult Implements IDeviceContacts.Delete

        On Error GoTo EH
        Return DeleteContact(sType, sEntityId)
EH:     DealError(Err.Description & " @ DeleteMessage")
        Resume Next
    End Function

    Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult Implements IDeviceContacts.Save

        On Error GoTo EH
        Return SaveContact(sType, sEntityId, xValues)
EH:     DealError(Err.Description & " @ Save")
        Resume Next
    End Function

    Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult

        On Error GoTo EH
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")
EH:     DealError(Err.Description & " @ SetRead")
        Resume Next

    End Function

    Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket
        On Error GoTo EH

        Return New dbPacket
EH:     DealError(Err.Description & "  @  basDevice.GetActions")
        Resume Next
    End Function

    Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As ValidationResult

        Dim bOK As Boolean = True

        On Error GoTo EH

        ' bOK is never cleared above, so this branch always runs.
        If bOK Or bStyleOnly Then
            ' Checks run in this order, and the first that applies decides: empty gives 0, any "@"
            ' gives 4, text that DigitsOnly leaves unchanged gives 6 when it is 3 to 5 characters
            ' long and 4 otherwise, and anything else is Ignored. For example, "2345" gives 6 and
            ' "01234567890" gives 4.
            If Len(sDestination) = 0 Then ValidateDestination = 0 : Exit Function

            If InStr(sDestination, "@") > 0 Then
                ValidateDestination = 4 : Exit Function
            End If
            If DigitsOnly(sDestination, False) = sDestination Then
                If Len(sDestination) > 2 And Len(sDestination) < 6 Then
                    ValidateDestination = 6
                    Exit Function
                End If
                ValidateDestination = 4 : Exit Function
            End If
            ValidateDestination = UCClient.Interfaces.ValidationResult.Ignored : Exit Function

        End If
        Exit Function

EH:     DealError(Err.Description & "  @  basDevice.ValidateDestination")
        Resume Next

    End Function
    Function CacheRecord() As dbResult
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")

    End Function

    Function CacheStart(sType As String) As dbResult
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")

    End Function

    Function CacheStop() As dbResult
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")

    End Function

    Function DoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult Implements IDevice.DoAction
        Return DoContactAction(sAction, sContactId, xValues)
    End Function

    Function GetContactData(sType As String, sContactId As String) As dbResult Implements Interfaces.IDevice.GetContactData
        Return GetContact(sType, sContactId)
    End Function

    Function DoAction(sAction As String, sContactId As String) As dbResult Implements IDeviceTelephony.DoAction
        ' Passes Nothing for the values, so the three-argument DoAction must accept a missing
        ' packet.
        Return DoAction(sAction, sContactId, Nothing)
    End Function
    Function GetMessages(Filter As dbPacket, iMaxRows As Integer) As dbResult Implements IDeviceMessaging.GetMessages
        ' Overloads that serve the interfaces always ask for the first page, or pass an empty or
        ' Nothing argument.
        Return GetMessages(Filter, iMaxRows, 1)
    End Function
    Function GetThreads(Filter As dbPacket, iMaxRows As Integer) As dbResult Implements IDeviceMessaging.GetThreads
        Return GetThreads(Filter, iMaxRows, 1)
    End Function
    Function GetPeers() As dbPacket Implements IDevicePeers.GetPeers
        Return GetPeers(Nothing)
    End Function
    Function GetPicture(sPicture As String) As Image Implements IDevice.GetPicture
        Return GetPicture(sPicture, "")
    End Function
    Function AcceptPeer(sShortName As String, bAccept As Boolean) As dbResult
        On Error GoTo EH
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")
EH:     DealError(Err.Description & "  @  basMELMEFEN.AcceptPeer")
        Resume Next
    End Function

    Function RequestPeer(sShortName As String, sMessage As String) As dbResult
        On Error GoTo EH
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")
EH:     DealError(Err.Description & "  @  basMELMEFEN.RequestPeer")
        Resume Next
    End Function

#Region " Client "
#End Region

    Sub New()

    End Sub
#Region " Properties "

    Function RecordResume(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordResume
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")

    End Function

    Function RecordSuspend(ConnectionId As String) As dbResult Implements IDeviceTelephony.RecordSuspend
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")

    End Function

    Function TransferVM(ConnectionId As String, Number As String) As dbResult Implements IDeviceTelephony.TransferVM
        Return New dbResult(STATUS_FAILURE, "COMMANDNOTSUPPORTED")

    End Function

    Private Sub m_Session_AsyncEvent(sEventCategory As String, sEvent As String, xPacket As dbPacket) Handles m_Session.AsyncEvent
        On Error GoTo EH
        Select Case sEvent
            Case STATUS_CONNECTED
                ' Registration body for /connect, carrying the application's display name as its
                ' name and description.
                Dim sSession As String = "{""uuid"":""00000000-0000-0000-0000-000000000000"",""version"":""0.1"",""localized_strings"":{""en"":{""name"":""" & gAppDisplayName & """,""description"":""" & gAppDisplayName & """,""vendor"":""Galnotec""}}}"
                m_Startup = 0
                ' Content-Length is Len(sSession), a count of characters, which matches the byte
                ' count only when the body is single-byte text.
                SessionSend(m_Session, "POST /connect HTTP/1.1", "Host: localhost:5505", "Connection: keep-alive", "Content-Length: " & Len(sSession), "", sSession)

            Case STATUS_DISCONNECTED, STATUS_CONNECTIONFAILED
                m_Session.Close()
                ' Uses the null-conditional call because the events socket exists only after a
                ' session id has been received.
                m_EventsSession?.Close()
                PostStateEvent(STATE_OFFLINE, "")
                m_Ready = False
                ' -999 means no reconnect is wanted, so the method stops here after going offline.
                If m_Startup = -999 Then Exit Sub
                ' Assigning a new object to a WithEvents field rewires its Handles methods, so the
                ' new socket raises AsyncEvent again and repeats the connect handshake.
                m_Session = New ClientTcpSession("127.0.0.1", 5505, "", TcpSession.ClientSessionType.Message)
        End Select
        Exit Sub

EH:     DealError(Err.Description & "  @  basMELMEFEN.m_Session_AsyncEvent")
        Resume Next
    End Sub

    Private Sub m_Session_AsyncText(sText As String) Handles m_Session.AsyncText
        On Error GoTo EH

        If Not m_Ready Then
            ' Until the session id is known, only a 201 response is read; any other text that
            ' arrives before it is dropped.
            If Left(sText, 12) <> "HTTP/1.1 201" Then Exit Sub
            ' Skips the headers up to the first blank line. The body is read as a hex length line
            ' followed by that many characters, as in HTTP chunked encoding. For example, "1a"
            ' gives 26, the next 26 characters are taken as JSON, and Mid skips those plus the
            ' closing CRLF.
            sText = Mid(sText, InStr(sText & vbCrLf & vbCrLf, vbCrLf & vbCrLf) + 4)
            Dim sLen As String = Left(sText, InStr(sText & vbCrLf, vbCrLf) - 1)
            Dim iLen As Integer = Val("&h" & sLen)
            sText = Mid(sText, InStr(sText & vbCrLf, vbCrLf) + 2)
            Dim sMsg As String = Left(sText, iLen)
            sText = Mid(sText, iLen + 3)
            Dim xMsg As dbPacket = JsonToPacket(sMsg)
            m_SessionId = xMsg.Value("session_id")
            ' Readiness depends only on receiving a non-empty session_id; an empty one reports an
            ' error and leaves m_Ready False.
            m_Ready = Len(m_SessionId) > 0
            If m_Ready Then
                ' The events channel is opened only after the id exists, because its upgrade
                ' request puts the id in the URL.
                m_EventsSession = New ClientTcpSession("127.0.0.1", 5505, "", TcpSession.ClientSessionType.Events)
            Else
                PostEventError("Could not get session id")
            End If
            Exit Sub
        End If
        Exit Sub

EH:     DealError(Err.Description & "  @  basMELMEFEN.m_Session_AsyncText")
        Resume Next
    End Sub

    Private Sub m_EventsSession_AsyncEvent(sEventCategory As String, sEvent As String, xPacket As dbPacket) Handles m_EventsSession.AsyncEvent
        On Error GoTo EH
        Select Case sEvent
            Case STATUS_CONNECTED

                ' Sends a browser-style WebSocket upgrade request for /channel on the second
                ' socket, with the session id, a fixed key and a fixed set of headers.
                SessionSend(m_EventsSession, "GET /channel?session_id=" & m_SessionId & " HTTP/1.1", "Upgrade: websocket", "Connection: Upgrade", "Host: 127.0.0.1:5505", "Origin: null", "Pragma: no-cache", "Cache-Control: no-cache", "Sec-WebSocket-Key: WVOb+Ah2K6O193Ffuy/6lQ==", "Sec-WebSocket-Version: 13", "Sec-WebSocket-Extensions: permessage-deflate; client_max_window_bits, x-webkit-deflate-frame", "User-Agent: Mozilla/5.0 (Windows NT 6.2; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/36.0.1985.125 Safari/537.36", "")

            Case STATUS_DISCONNECTED, STATUS_CONNECTIONFAILED
                ' Losing the events channel closes the command socket too; offline state and
                ' reconnection are left to m_Session's own disconnect handling.
                m_Session.Close()
                m_EventsSession.Close()
        End Select
        Exit Sub

EH:     DealError(Err.Description & "  @  basMELMEFEN.m_EventsSession_AsyncEvent")
        Resume Next
    End Sub

    Private Sub m_EventsSession_AsyncData(Bytes() As Byte) Handles m_EventsSession.AsyncData
        On Error GoTo EH
        Dim sText As New Text.StringBuilder
        ' Each byte becomes the character with that code, so the text is not UTF-8 decoded and a
        ' multi-byte character turns into several characters.
        For Each bb As Byte In Bytes
            sText.Append(ChrW(bb))
        Next
        m_EventsSession_AsyncText(sText.ToString)
        Exit Sub

EH:     DealError(Err.Description & "  @  basMELMEFEN.m_EventsSession_AsyncData")
        Resume Next
    End Sub

#End Region

End Class
