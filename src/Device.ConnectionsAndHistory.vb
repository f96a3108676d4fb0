' Part of the Device class that tracks phone connections, parses and dispatches text call
' commands, and keeps a local call-history and contact cache. SetActiveConnection scans the shared
' Connections collection under its SyncRoot lock to pick the ringing, held, connected and active
' ids, and GetConnectionValue and SetConnectionValue read and write per-connection values under
' the same lock. ConnectionCommand turns a command string into one of the telephony actions. When
' no m_DevUc is set, FirstLoad opens or creates the local database and loads contacts, and
' FirstWriteCall later inserts finished calls into it and posts a CONNECTIONCOMPLETE event. Most
' methods use the same error pattern: any runtime error is reported through Common.DealError and
' execution resumes at the next statement, so a failing step does not stop the method.
Imports UCClient.Interfaces
Imports UCClient
Imports System.IO
Imports System.Data.OleDb
Imports UCClientUI
Imports UCClientUI.Resources
Imports System.Web
Imports Newtonsoft.Json

Partial Public Class Device
    Implements UCClient.Interfaces.IDevice
    Implements IDeviceTelephony
    Implements IDeviceMessaging
    Implements IDevicePeers
    Implements IDeviceContacts

    ''' <summary>
    ''' Picks the ringing, held and connected ids, then the active id with priority ringing,
    ''' connected, the first connection in any other state, then held. For example, A HELD, B
    ''' CONNECTED and C RINGING give active C; with only A HELD, active is A. For CONNECTED and
    ''' RINGING the last match wins. Any HELDXFER replaces an earlier HELD, and a HELD after any
    ''' held id is skipped, so a HELDXFER id is always preferred.
    ''' </summary>
    Private Sub SetActiveConnection()

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  Device.SetActiveConnection")
        Resume Next
SkipError:

        Dim sHeld As String = ""
        Dim sRinging As String = ""
        Dim sConnected As String = ""
        Dim sAnyOtherId As String = ""

        SyncLock Connections.SyncRoot
            For Each cConn In Connections
                If cConn Is Nothing Then Continue For
                Select Case cConn.State
                    Case "CONNECTED"
                        sConnected = cConn.Id
                    Case "RINGING"
                        sRinging = cConn.Id
                    Case "HELDXFER"
                        sHeld = cConn.Id
                    Case "HELD"
                        If Len(sHeld) Then Continue For
                        sHeld = cConn.Id
                    Case Else
                        If Len(sAnyOtherId) = 0 Then
                            sAnyOtherId = cConn.Id
                        End If
                End Select
            Next 'cConn
        End SyncLock 'Connections.SyncRoot

        ' Ringing is applied after connected, so an incoming call outranks the current call as the
        ' active connection.
        If Len(sConnected) > 0 Then sAnyOtherId = sConnected
        If Len(sRinging) > 0 Then sAnyOtherId = sRinging

        m_RingingConnectionId = sRinging
        m_HeldConnectionId = sHeld
        m_ConnectedConnectionId = sConnected
        m_ActiveConnectionId = sAnyOtherId
        If Len(m_ActiveConnectionId) = 0 Then m_ActiveConnectionId = m_HeldConnectionId

    End Sub

    Protected Sub AppendLog(ByVal sText As String,
            Optional ByVal sName As String = "")

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  Device.AppendLog")
        Resume Next
SkipError:

        Dim oItem As New UCClient.dbPacket("Row")
        ' Time carries tenths of a second so entries logged within the same second can still be
        ' ordered.
        oItem.Value("Time") = Format(Now, "HH:mm:ss.f")
        oItem.Value("Data") = sText
        oItem.Value("Device") = sName
        Common.DiagnosticsOutput("Log: " & sText, "", "", "")
        m_Log.Append(oItem)

    End Sub

    ''' <summary>
    ''' Keeps dialable characters 0-9, * and #. With AllowSpace it also keeps . ( ) + ; when the
    ''' next non-space character is a digit, and turns spaces into single separators. For example,
    ''' "+1 (555) 123-4567" gives "+1 (555) 1234567" with AllowSpace and "15551234567" without it.
    ''' </summary>
    Protected Function DigitsOnly(ByVal Txt As String,
            Optional ByVal AllowSpace As Boolean = False) As String

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  Device.DigitsOnly")
        Resume Next
SkipError:

        Dim sDo As String = ""

        Do While Len(Txt)
            If InStr("0123456789*#", Left(Txt, 1)) Then sDo &= Left(Txt, 1)
            ' Appending "x" makes Left return a non-digit when nothing follows, so trailing
            ' punctuation is dropped. Trim lets punctuation followed by spaces and then a digit
            ' survive, as with ")" before " 123".
            If (AllowSpace And InStr(".()+;", Left(Txt, 1))) And InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0 Then sDo &= Left(Txt, 1)
            ' Comparing against " " & sDo drops leading spaces and collapses runs of spaces to
            ' one.
            If AllowSpace And Left(Txt, 1) = " " And Right(" " & sDo, 1) <> " " Then sDo &= " "
            Txt = Mid(Txt, 2)
        Loop
        Return sDo

    End Function

    Public Function GetCalls(ByVal Filter As UCClient.dbPacket,
            ByVal iMaxRows As Integer,
            ByVal iPageNo As Integer) As UCClient.dbResult Implements IDeviceTelephony.GetCalls

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  GetCalls")
        Resume Next
SkipError:

        ' Delegates to m_DevUc when present. Otherwise the call history comes from the local
        ' database path.
        If m_DevUc Is Nothing Then
            Return FirstGetCalls(Filter, iMaxRows, iPageNo)
        Else
            Return m_DevUc.GetCalls(Filter, iMaxRows, iPageNo)
        End If
    End Function

    Public Function GetConnectionId(ByVal sState As String) As String Implements IDeviceTelephony.GetConnectionId

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  GetConnectionId")
        Resume Next
SkipError:

        ' An empty state returns "" without a lookup. A state with no matching connection also
        ' returns "".
        If Len(sState) = 0 Then
            Return ""
        End If

        Dim sConnectionId As String = ""
        Dim xConnection As Connection = GetConnection(sConnectionId, sState)
        If xConnection Is Nothing Then
            Return ""
        Else
            Return xConnection.Id
        End If
    End Function

    Friend Function QT(ByVal sText As String,
            Optional ByVal bAccelerator As Boolean = False,
            Optional ByVal sP1 As String = "",
            Optional ByVal sP2 As String = "") As String

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  basDevice.QT")
        Resume Next
SkipError:

        ' Without a translator the <1> and <2> placeholders are filled in directly and "Location:"
        ' is stripped. For example, "Call <1> from <2>" with "101" and "102" gives "Call 101 from
        ' 102". bAccelerator is then ignored.
        If m_Translate Is Nothing Then
            Return Replace(Replace(Replace(sText, "<1>", sP1), "<2>", sP2), "Location:", "")
        Else
            Return m_Translate.Translate(sText, bAccelerator, sP1, sP2)
        End If

    End Function

    Public Function GetHeldConnectionId(sConsultId As String) As String

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  devDalmetro.GetHeldConnectionId")
        Resume Next
SkipError:

        ' An empty id returns Nothing rather than "".
        If Len(sConsultId) = 0 Then Return Nothing

        Dim sConnectionId = ""
        Dim sState = "HeldXfer"
        Dim xConnection = GetConnection(sConnectionId, sState)
        If xConnection Is Nothing Then
            sState = "Held"
            ' Falls back to a plain held connection only when none is held for transfer.
            xConnection = GetConnection(sConnectionId, sState)
        End If
        If xConnection Is Nothing Then Return ""

        Return xConnection.Id
    End Function

    Public Function ConnectionCommand(sCommand As String, sDestination As String) As dbResult Implements IDeviceTelephony.ConnectionCommand

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  basDevice.ConnectionCommand")
        Resume Next
SkipError:

        If Len(sCommand) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

        ' For "Complete(ConnectionId=12,HeldConnectionId=7)", "ConnectionId=" is found at position
        ' 10, so Mid from 23 gives "12,HeldConnectionId=7)". Appending the marker to the search
        ' text means a missing key yields "". ConnectionId must precede HeldConnectionId, or the
        ' first match falls inside the HeldConnectionId key.
        Dim sId As String = Mid(sCommand, InStr(sCommand & "ConnectionId=", "ConnectionId=", vbTextCompare) + 13)
        ' Cuts at the closing parenthesis, giving "12,HeldConnectionId=7" in the example.
        sId = Left(sId, InStr(sId & ")", ")") - 1)

        ' The command name is the text before "(", such as "Complete", or the whole string when
        ' there is no parenthesis.
        sCommand = Left(sCommand, InStr(sCommand & "(", "(") - 1)

        ' In the example "HeldConnectionId=" starts at 4, and 4 + 17 gives "7". Without that key,
        ' the appended marker makes sHeldId "".
        Dim sHeldId As String = Mid(sId, InStr(sId & "HeldConnectionId=", "HeldConnectionId=", vbTextCompare) + 17)
        ' The primary id is the text before the first comma, "12" in the example.
        sId = Left(sId, InStr(sId & ",", ",") - 1)
        ' Unknown commands match no case and still return PENDING. The actions report their
        ' outcomes separately, so the result only acknowledges the request.
        Select Case UCase(sCommand)
            Case "MAKECALL"
                MakeCall(Trim(sDestination), "")
            Case "CONSULT"
                SetupTransfer(sId, Trim(sDestination))
            Case "DEFLECT"
                Deflect(sId, Trim(sDestination))
            Case "TRANSFER"
                TransferBlind(sId, Trim(sDestination))
            Case "PICKUP"
                Pickup(Trim(sDestination))
            Case "ANSWER"
                Answer(sId)
            Case "HANGUP"
                Hangup(sId)
            Case "HOLD"
                Hold(sId)
            Case "UNHOLD"
                Unhold(sId)
            Case "COMPLETE"
                TransferComplete(sHeldId, sId)
            Case "CANCEL"
                TransferCancel(sHeldId, sId)
        End Select
        Return New dbResult("PENDING")

    End Function

    Friend Function ApplicationName() As String

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ Device.ApplicationName")
        Resume Next
SkipError:

        ' A branding entry for ApplicationDisplayName overrides the default display name.
        Dim sAn As String = Common.gAppDisplayName
        If Not (m_Branding2 Is Nothing) Then
            sAn = m_Branding2.GetText("ApplicationDisplayName", sAn)
        End If
        Return sAn

    End Function

    Private Function GetDisplayName(ByVal Contact As UCClient.dbPacket) As String

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  Device.GetDisplayName")
        Resume Next
SkipError:

        ' The name falls back from ContactName to Contact to Name, and the company from
        ' CompanyName to Company. A contact with both shows as "name, company".
        Dim sName As String = Contact.Value("ContactName", Contact.Value("Contact", Contact.Value("Name")))
        Dim sComp As String = Contact.Value("CompanyName", Contact.Value("Company"))

        If Len(sName) > 0 And Len(sComp) > 0 Then
            Return sName & ", " & sComp
        ElseIf Len(sName) > 0 Then
            'Person
            Return sName
        Else
            'Company
            Return sComp
        End If

    End Function

    Public Function GetConnectionValue(ConnId As String, sValueName As String) As String

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ GetConnectionValue")
        Resume Next
SkipError:

        ' Only the first connection with a matching Id is used. With no match the function ends
        ' without a value, which VB returns as Nothing. Returning inside SyncLock still releases
        ' the lock.
        SyncLock Connections.SyncRoot
            For Each cConn In Connections
                If cConn Is Nothing Then Continue For
                If cConn.Id = ConnId Then
                    Return cConn.Value(sValueName)
                End If
            Next 'cConn
        End SyncLock 'Connections.SyncRoot

    End Function

    Public Sub SetConnectionValue(ConnId As String, sValueName As String, sValue As String)

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ SetConnectionValue")
        Resume Next
SkipError:

        ' Writes to the first connection whose Id matches. An unknown id changes nothing.
        SyncLock Connections.SyncRoot
            For Each cConn In Connections
                If cConn Is Nothing Then Continue For
                If cConn.Id = ConnId Then
                    cConn.Value(sValueName) = sValue
                    Return
                End If
            Next 'cConn
        End SyncLock 'Connections.SyncRoot

    End Sub

    Private Sub FirstLoad()

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  DeviceFirst.FirstLoad")
        Resume Next
SkipError:

        ' A non-empty CloudContacts branding entry switches to cloud mode. CloudLoad then replaces
        ' all local cache and contact loading.
        If m_Branding2 IsNot Nothing Then
            If Len(m_Branding2.GetText("CloudContacts", "")) > 0 Then m_Cloud = True
        End If

        If m_Cloud = True Then
            CloudLoad()
            Return
        End If

        Dim sCacheFolderName = "Device-" & Me.Id

        ' The cache path comes from the registry value, or else from the command-line text after
        ' "-callhistory=". If the marker is absent, the appended copy is found at the end and the
        ' result is "".
        Dim sCacheFileName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\UC", "CallHistory", "")
        If Len(sCacheFileName) = 0 Then sCacheFileName = Trim(Mid(Command(), InStr(Command() & "-callhistory=", "-callhistory=") + 13))
        sCacheFileName = Environment.ExpandEnvironmentVariables(sCacheFileName)
        If Len(sCacheFileName) > 0 Then
            ' A quoted path is taken up to its closing quote, so it may contain spaces. An
            ' unquoted path ends at the first space, which drops any later arguments.
            If Left(sCacheFileName, 1) = """" Then
                sCacheFileName = Mid(sCacheFileName, 2, InStr(2, sCacheFileName & """", """") - 2)
            Else
                sCacheFileName = Left(sCacheFileName, InStr(sCacheFileName & " ", " ") - 1)
            End If
        End If

        ' When no path was given, the default is DeviceData.mdb under a per-device "Device-" & Id
        ' folder in the roaming application data.
        If Len(sCacheFileName) = 0 _
            Then sCacheFileName = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sCacheFolderName & "\DeviceData.mdb"

        m_Config.Value("FirstParty") = "1"

        ' The Jet 4.0 provider is available only to 32-bit processes, so 64-bit processes use the
        ' ACE provider instead.
        If File.Exists(sCacheFileName) = True Then
            'If file exists then connect
            If Environment.Is64BitProcess = True Then
                gContactCache = New OleDbConnection("Provider=Microsoft.Ace.Oledb.12.0;Data source=" & sCacheFileName)
                gContactCache.Open()
            Else
                gContactCache = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & sCacheFileName)
                gContactCache.Open()
            End If
        ElseIf File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & sCacheFolderName & "\DeviceData.mdb") = True Then

            ' An existing copy in the local application data folder is copied to the resolved path
            ' before opening.
            MkDir(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sCacheFolderName)


            FileCopy(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & sCacheFolderName & "\DeviceData.mdb", sCacheFileName)
            'copy file if found to the users application folder
            If Environment.Is64BitProcess = True Then
                gContactCache = New OleDbConnection("Provider=Microsoft.Ace.Oledb.12.0;Data source=" & sCacheFileName)
                gContactCache.Open()
            Else
                gContactCache = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & sCacheFileName)
                gContactCache.Open()
            End If
        Else
            ' With no database anywhere, an empty one is written from the embedded ContactCache
            ' resource.
            Dim bContacts() As Byte = UCClientUI.Resources.GetFile("ContactCache")
            Dim lStream As FileStream

            ' MkDir fails if the folder already exists. That error is ignored here, and normal
            ' error reporting is restored before the file is written.
            On Error Resume Next
            MkDir(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & sCacheFolderName)


            On Error GoTo HandleError
            lStream = New FileStream(sCacheFileName, FileMode.Create)
            lStream.Write(bContacts, 0, bContacts.Length)
            lStream.Close()
            If Environment.Is64BitProcess Then
                gContactCache = New OleDbConnection("Provider=Microsoft.Ace.Oledb.12.0;Data source=" & sCacheFileName)
                gContactCache.Open()
            Else
                gContactCache = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & sCacheFileName)
                gContactCache.Open()
            End If
        End If

        ' If the database did not open, contacts are not loaded and m_Contacts keeps its earlier
        ' value.
        If gContactCache.State = ConnectionState.Closed Then Return

        If Common.Exist(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Contacts.dat") Then
            m_Contacts = UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Contacts.dat"))
        End If

        ' m_ContactFile is read after Contacts.dat, so it wins when both exist. An unreadable or
        ' invalid result is replaced by an empty Contacts packet.
        If Common.Exist(m_ContactFile) Then
            m_Contacts = UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(m_ContactFile))
        End If

        If m_Contacts Is Nothing OrElse m_Contacts.Valid = False Then
            m_Contacts = New dbPacket("Contacts")
        End If

    End Sub

    Private Sub FirstWriteCall(ByVal xCall As UCClient.dbPacket)

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  DeviceFirst.FirstWriteCall")
        Resume Next
SkipError:

        ' A missing _LocalStart defaults to Now, giving 0 seconds. Calls of 2 seconds or less are
        ' neither stored nor posted.
        Dim iDuration As Long = DateDiff(DateInterval.Second, CDate(xCall.Value("_LocalStart", Now)), Now)

        If gContactCache Is Nothing Then Return
        If iDuration <= 2 Then Return

        ' Start is stored in UTC, while the duration is measured against local time.
        Dim dStart As Date = CDate(xCall.Value("_LocalStart", Now)).ToUniversalTime

        ' OLE DB parameters bind by position, not by name, so the AddWithValue calls must stay in
        ' the same order as the values list.
        Dim cmd As New OleDbCommand("insert into [Calls] ([Start], [Duration], [CallerTel], [CalledTel], [Direction], [Missed],[Recorded])" &
        " values (@Start, @Duration, @CallerTel, @CalledTel, @Direction, @Missed, @Recorded)", gContactCache)

        cmd.Parameters.AddWithValue("@Start", dStart)
        cmd.Parameters.AddWithValue("@Duration", iDuration)
        ' Numbers are cut to 25 characters and the direction to its first character before
        ' insertion.
        cmd.Parameters.AddWithValue("@CallerTel", Left(xCall.Value("Call\CallerContact\Tel"), 25))
        cmd.Parameters.AddWithValue("@CalledTel", Left(xCall.Value("Call\CalledContact\Tel"), 25))
        cmd.Parameters.AddWithValue("@Direction", Left(xCall.Value("Direction"), 1))
        cmd.Parameters.AddWithValue("@Missed", xCall.Value("Missed", "1"))
        cmd.Parameters.AddWithValue("@Recorded", xCall.Value("Recorded", "0"))

        cmd.ExecuteNonQuery()

        Dim xConnection As New UCClient.dbPacket("ConnectionHistory")
        xConnection.Value("NoShow") = "1"
        xConnection.Value("Start") = dStart
        ' The duration is measured again here, so it can be one second more than the stored value.
        xConnection.Value("DurationTotal") = DateDiff(DateInterval.Second, CDate(xCall.Value("_LocalStart", Now)), Now)
        xConnection.Value("Direction") = Left(xCall.Value("Direction"), 1)
        xConnection.Value("CallHistory\CallerTel") = xCall.Value("Call\CallerContact\Tel")
        xConnection.SubPacket("CallerContact") = xCall.SubPacket("Call\CallerContact")
        xConnection.Value("CallHistory\CalledTel") = xCall.Value("Call\CalledContact\Tel")
        xConnection.SubPacket("CalledContact") = xCall.SubPacket("Call\CalledContact")

        xConnection.Value("CallHistory\Missed") = xCall.Value("Missed", "1")
        xConnection.Value("CallHistory\Recorded") = xCall.Value("Recorded", "0")

        ' NoShow is set to "1" on this event, and Missed defaults to "1" and Recorded to "0",
        ' matching the database row.
        PostEvent("CONNECTIONCOMPLETE", xConnection)

    End Sub

End Class
