' Parses JSON-like event text into slash-separated paths in a dbPacket, turns call notifications
' into connection events, keeps a peer directory with a phone-number index, and opens the OCI
' license session. ProcessCall reads the "parent\key" paths that ParseJson produces and looks up
' the remote party in m_Peers. ContactUpdate fills m_Peers with "i"+id entries and "t"+number
' entries. GetTel strips SIP prefixes and domains for both of them. GetOCILicense opens the
' session and blocks on mrWaitLicense, which m_OciSession_AsyncEvent releases when the connection
' fails. Each routine logs errors through Common.DealError and resumes at the statement after the
' one that failed.
Imports Newtonsoft
Imports Newtonsoft.Json

Imports System.Text
Imports System.Web
Imports System.Threading
Imports Microsoft.Win32

Imports UCClient
Imports UCClient.Interfaces
Partial Public Class Device
    Implements IDevice
    Implements IDeviceMessaging
    Implements IDeviceTelephony
    Implements IDeviceContacts
    Implements IDevicePeers



    ''' <summary>
    ''' Walks the text member by member and stores each scalar at sParent\key in xEvent, recursing
    ''' into objects and arrays. The text must use " : " between key and value and ", " between
    ''' members. The first character of each member is skipped, which drops a leading quote, comma
    ''' or brace.
    ''' </summary>
    Public Sub ParseJson(sText As String, sParent As String, xEvent As dbPacket)
        On Error GoTo errProc

        If xEvent Is Nothing Then xEvent = New dbPacket

        Do While Len(sText)
            ' The key is everything before the first " : ", minus its first character, with quotes
            ' removed and spaces trimmed. For "state" : "OPEN", " : " is found at position 8, so
            ' Mid returns state" and the key becomes state.
            Dim sLeft As String = Trim(Replace(Mid(sText, 2, InStr(sText & " : ", " : ") - 2), """", ""))
            sText = Mid(sText, InStr(sText & " : ", " : ") + 3)
            Dim sValue As String
            Dim nn As Integer
            ' The brace depth counter copies exactly one balanced object, outer braces included,
            ' into sValue, so nested objects travel together into the recursive call.
            If Left(sText, 1) = "{" Then
                sValue = ""
                nn = 0
                Do While Len(sText)
                    If Left(sText, 1) = "{" Then
                        nn += 1
                    ElseIf Left(sText, 1) = "}" Then
                        nn -= 1
                    End If
                    sValue &= Left(sText, 1)
                    sText = Mid(sText, 2)
                    If nn = 0 Then Exit Do
                Loop

                ' Drops a trailing " }, " left after the object so that the next key is read
                ' cleanly.
                If Left(sText, 4) = " }, " Then sText = Mid(sText, 5)
                nn = 1
                Dim sLeft0 As String = sLeft
                ' A repeated object key gets numeric suffixes 2 through 11, as in item, item2,
                ' item3. From there on, later repeats reuse the last suffix and overwrite it.
                Do While nn <= 10 ' isolerer identiske sLeft-verdier i adskilte bolker
                    If Not xEvent.HasSubPacket(sParent & "\" & sLeft) Then Exit Do
                    nn += 1
                    sLeft = sLeft0 & nn
                Loop

                ' Creates the sub-packet first, so HasSubPacket sees it when the next sibling with
                ' the same key arrives.
                xEvent.SubPacket(sParent & "\" & sLeft) = New dbPacket

                ParseJson(sValue, sParent & "\" & sLeft, xEvent)

            ElseIf Left(sText, 1) = "[" Then
                sValue = ""
                nn = 0
                Do While Len(sText)
                    If Left(sText, 1) = "[" Then
                        nn += 1
                    ElseIf Left(sText, 1) = "]" Then
                        nn -= 1
                    End If
                    sValue &= Left(sText, 1)
                    sText = Mid(sText, 2)
                    If nn = 0 Then Exit Do
                Loop

                ' Strips the outer brackets, so the array's contents are parsed as members stored
                ' under the array's key.
                sValue = Trim(Mid(sValue, 2, Len(sValue) - 2))

                xEvent.SubPacket(sParent & "\" & sLeft) = New dbPacket
                ParseJson(sValue, sParent & "\" & sLeft, xEvent)

            Else
                ' A scalar ends at whichever comes first, ", " or " }". The sentinels appended to
                ' sText make a value at the very end still terminate. For "1" }, both are found at
                ' position 4, so the value is "1", which becomes 1.
                nn = Math.Min(InStr(sText & ", ", ", "), InStr(sText & " }", " }"))  ' Finn punktumet

                sValue = Trim(Replace(Left(sText, nn - 1), """", ""))

                ' Advances past the next ", ". When none remains, Mid runs beyond the text's end
                ' and returns "", which ends the loop.
                sText = Mid(sText, InStr(sText & ", ", ", ") + 2)
                xEvent.Value(sParent & "\" & sLeft) = sValue
            End If
        Loop

        Exit Sub
errProc:
        Common.DealError(Err.Description & "  @  basMELMEFEN.ParseJson")
        Resume Next
    End Sub

    ''' <summary>
    ''' Puts each argument on its own line through AppendLine and sends them as one string.
    ''' </summary>
    Private Sub SessionSend(_Sess As ClientTcpSession, ParamArray sText() As String)
        On Error GoTo errProc

        Dim oSb As New Text.StringBuilder

        For Each element In sText
            oSb.AppendLine(element)
        Next
        _Sess.Send(oSb.ToString)

        Exit Sub
errProc:
        Common.DealError(Err.Description & "  @  basMELMEFEN.SessionSend")
        Resume Next
    End Sub

    ''' <summary>
    ''' Maps the notification state to RINGING, RINGBACK, CONNECTED, HELD or CLEARED and posts a
    ''' call event keyed by contact_id. Any other state returns without posting.
    ''' </summary>
    Public Sub ProcessCall(xEvent As dbPacket)
        On Error GoTo errProc
        Dim sState As String
        Dim xNewEvent As New dbPacket

        Select Case UCase(xEvent.Value("notification\parameters\state"))
            Case "RINGING"
                sState = "RINGING"
                Select Case UCase(xEvent.Value("notification\parameters\direction"))
                    Case "OUTGOING"
                        sState = "RINGBACK"
                    Case Else
                        ' On incoming ringing, hides windows of these two Qt window classes. A
                        ' ShowWindow value of 0 hides a window.
                        Dim hWnd As Integer = Win32.FindWindowClass("Qt5QWindowToolSaveBits", 0)
                        If hWnd Then Win32.ShowWindow(hWnd, 0)
                        hWnd = Win32.FindWindowClass("Qt5QWindowOwnDCIcon", 0)
                        If hWnd Then Win32.ShowWindow(hWnd, 0)
                End Select
            Case "OPEN"
                sState = "CONNECTED"
            Case "ONHOLD"
                sState = "HELD"
            Case "CLOSED"
                sState = "CLEARED"
            Case Else
                Exit Sub
        End Select

        Dim sCid As String = xEvent.Value("notification\parameters\contact_id")
        ' The plus sign is kept here, so sTel is not in the "_" form that ContactUpdate uses for
        ' m_Peers keys.
        Dim sTel As String = GetTel(xEvent.Value("notification\parameters\address"), False)

        If UCase(sTel) = "ANONYMOUS" Then
            sTel = ""
        End If
        ' Reads the contact that ContactUpdate stored under "i"+id. Its DisplayName names the
        ' remote party.
        Dim xProps = m_Peers.SubPacket("i" & sCid, False)

        ' Outgoing calls put the remote party on the called side and the local user on the caller
        ' side; any other direction reverses them.
        Select Case UCase(xEvent.Value("notification\parameters\direction"))
            Case "OUTGOING"
                xNewEvent.Value("Call\CalledContact\Tel") = sTel
                xNewEvent.Value("Call\CalledContact\Name") = xProps.Value("DisplayName")
                xNewEvent.Value("Call\CallerContact\Tel") = m_LocalTel
                xNewEvent.Value("Call\CallerContact\Name") = m_LocalData.Value("DisplayName")
            Case Else
                xNewEvent.Value("Call\CallerContact\Tel") = sTel
                xNewEvent.Value("Call\CallerContact\Name") = xProps.Value("DisplayName")
                xNewEvent.Value("Call\CalledContact\Tel") = m_LocalTel
                xNewEvent.Value("Call\CalledContact\Name") = m_LocalData.Value("DisplayName")
        End Select

        FirstAddContact(xNewEvent, "Caller")
        FirstAddContact(xNewEvent, "Called")

        xNewEvent.Value("Call\CallerContact\ClassType") = "CI"
        xNewEvent.Value("Call\CalledContact\ClassType") = "CI"
        xNewEvent.Value("Call\External") = "1"

        PostConnectionEvent(sCid, sState, xNewEvent)

        Exit Sub
errProc:
        Common.DealError(Err.Description & "  @  basMELMEFEN.ProcessCall")
        Resume Next
    End Sub
    ''' <summary>
    ''' Normalizes a contact, and only when its display name is real stores it and indexes its
    ''' numbers. Name falls back to "FirstName LastName" when DisplayName is absent, and is
    ''' HTML-decoded.
    ''' </summary>
    Public Sub ContactUpdate(sId As String, xProps As dbPacket)
        On Error GoTo errProc
        xProps.Value("Name") = HttpUtility.HtmlDecode(xProps.Value("DisplayName", Trim(xProps.Value("FirstName") & " " & xProps.Value("LastName"))))
        xProps.Value("DisplayName") = xProps.Value("Name")
        xProps.Value("Uri") = GetTel(xProps.Value("Uri"), True)
        xProps.Value("WorkPhone") = GetTel(xProps.Value("WorkPhone"), True)
        ' Entries whose name is just the number, the number with a leading 1, "Unavailable" or
        ' empty are neither stored nor indexed.
        If xProps.Value("DisplayName") = xProps.Value("WorkPhone") Then Exit Sub
        If xProps.Value("DisplayName") = "1" & xProps.Value("WorkPhone") Then Exit Sub
        If xProps.Value("DisplayName") = "Unavailable" Then Exit Sub
        If Len(xProps.Value("DisplayName")) = 0 Then Exit Sub

        ' Commas bracket every word and every number, so a lookup for ",word," only matches whole
        ' entries.
        xProps.Value("Search") = "," & Replace(xProps.Value("DisplayName"), " ", ",") & ","
        xProps.Value("TelSearch") = Replace(("," & xProps.Value("ExtensionNumber") & "," & xProps.Value("WorkPhone") & "," & xProps.Value("MobilePhone") & "," & xProps.Value("HomePhone") & ","), "_", "+")

        ' GetTel turned "+" into "_" for keys, so "_" is turned back into "+" for the stored phone
        ' fields.
        xProps.Value("Telephone\Extension") = Replace(xProps.Value("ExtensionNumber"), "_", "+")
        xProps.Value("Telephone\Work") = Replace(xProps.Value("WorkPhone"), "_", "+")
        xProps.Value("Telephone\Mobile") = Replace(xProps.Value("MobilePhone"), "_", "+")
        xProps.Value("Telephone\Home") = Replace(xProps.Value("HomePhone"), "_", "+")

        m_Peers.SubPacket("i" & sId) = xProps


        Dim sTel As String
        sTel = xProps.Value("Uri")
        ' Maps "t"+number to the contact id, so a number can be resolved to its contact entry.
        If Len(sTel) > 0 Then m_Peers.Value("t" & sTel) = sId
        sTel = xProps.Value("WorkPhone")
        If Len(sTel) > 0 Then m_Peers.Value("t" & sTel) = sId

        ' Id "0" is the local user's own entry, which is logged.
        If sId = "0" Then
            AppendLog("Local Contact: " & xProps.Value("BwUserID", xProps.Value("Uri")), "")
            AppendLog("URI: " & Replace(xProps.Value("Uri"), "_", "+"), "")
        End If

        Exit Sub
errProc:
        Common.DealError(Err.Description & "  @  basMELMEFEN.ContactUpdate")
        Resume Next
    End Sub

    ''' <summary>
    ''' Drops a case-insensitive "sip:" prefix and everything from "@" on, and optionally turns "+"
    ''' into "_". For example, sip:+4712345@host with bRemovePlus set gives _4712345.
    ''' </summary>
    Public Function GetTel(sTel As String, bRemovePlus As Boolean) As String
        On Error GoTo errProc
        If UCase(Left(sTel, 4)) = "SIP:" Then sTel = Mid(sTel, 5)
        If bRemovePlus Then sTel = Replace(sTel, "+", "_")
        Return Left(sTel, InStr(sTel & "@", "@") - 1)
errProc:
        Common.DealError(Err.Description & "  @  basMELMEFEN.GetTel")
        Resume Next
    End Function
    ''' <summary>
    ''' Loads the server address, the user, the decoded password and the branding license names. It
    ''' then opens the OCI session, on port 2209 over TLS or 2208 without TLS.
    ''' </summary>
    Public Function GetOCILicense(sUser As String) As String
        On Error GoTo errProc
        m_EWS = m_Config.Value("Ip")
        m_SysUser = sUser
        m_SysPassword = Common.DecodeText(m_Config.Value("Password", ""))

        m_FirstPartyLicense1 = UCase(m_Branding2.GetText("PbxLicenseClient", ""))
        m_FirstPartyLicense2 = UCase(m_Branding2.GetText("PbxLicenseCRM", ""))
        m_FirstPartyLicenseP = UCase(m_Branding2.GetText("PbxLicensePresence", ""))
        m_LicenseRequired = m_Config.Value("LicenseRequired", m_LicenseRequired)

        m_OciSession = New ClientTcpSession(m_EWS, IIf(m_UseSsl, 2209, 2208), "Connect", IIf(m_UseSsl, TcpSession.ClientSessionType.DataTlsSession, TcpSession.ClientSessionType.DataSession), False)
        ' Blocks for up to 100 seconds until mrWaitLicense is signalled, then returns sOciLicense
        ' as it stands.
        mrWaitLicense.WaitOne(100000, False)
        Return sOciLicense
errProc:
        Common.DealError(Err.Description & " @ GetOCILicense")
        Resume Next
    End Function
    ''' <summary>
    ''' On connect, sends the authentication request with a {USER} placeholder. On connection
    ''' failure, logs the reason and releases the wait in GetOCILicense.
    ''' </summary>
    Private Sub m_OciSession_AsyncEvent(sEventCategory As String, sEvent As String, xPacket As dbPacket) Handles m_OciSession.AsyncEvent
        On Error GoTo errProc

        Select Case sEvent
            Case "CONNECTED"
                SendOciCommand("AuthenticationRequest", "AUTH:OCI", "<userId>{USER}</userId>")
            Case "CONNECTIONFAILED"
                AppendLog("License failed: " & xPacket.Value("Description"), "")
                mrWaitLicense.Set()
        End Select


        Exit Sub
errProc:
        Common.DealError(Err.Description & " @ m_OciSession_AsyncEvent")
        Resume Next
    End Sub



End Class
