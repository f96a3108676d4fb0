' Runs the OCI login and licence check over m_OciSession. Incoming text is buffered until a chunk
' ends in a line feed, then parsed into a packet and dispatched on its command type. An
' authentication response triggers a login request signed by GetPassword. The login response
' triggers the service assignment request, and that list sets sOciLicense. mrWaitLicense is set on
' authentication failure or once the list is scanned. SendOciCommand wraps each command in the XML
' envelope with sOCISessionId and fills the {USER} and {APPID} placeholders.
Partial Public Class Device
Implements UCClient.Interfaces.IDevice
Implements UCClient.Interfaces.IDeviceTelephony
Implements UCClient.Interfaces.IDeviceMessaging
Implements UCClient.Interfaces.IDevicePeers
Implements UCClient.Interfaces.IDeviceContacts

#Region "m_OciSession_AsyncText"
    Private Sub m_OciSession_AsyncText(sText As String) Handles m_OciSession.AsyncText

        On Error GoTo EH

        ' The Static buffer keeps unfinished text between events, so a message split across
        ' several AsyncText calls is rebuilt before parsing.
        Static sData As String = ""
        sText = sData & sText

        ' Only text ending in character code 10 counts as complete. For example, "<a" arrives
        ' first and is stored; then "b>" plus a line feed arrives and "<ab>" plus the line feed is
        ' parsed.
        If AscW(Right(sText, 1)) <> 10 Then
            sData = sText
            Exit Sub
        End If
        sData = ""

        Dim dbp As UCClient.dbPacket = UCClient.UCDatabase.StringToPacket(sText)
        Dim xc As UCClient.dbPacket = dbp.SubPacket("Command")
        Dim userType As String = xc.SubPacket("commandData\user").Attribute("userType")
        ' The type is upper-cased, so the Case labels match regardless of case; the error type is
        ' compared with its "C:" prefix included.
        Dim sResponse As String = UCase(xc.Attribute("xsi:type"))

        Select Case sResponse
            Case "C:ERRORRESPONSE"
                AppendLog("Authentication failed: " & xc.Value("Summary"))
                ' The wait handle is set even on failure, so a waiter is released with sOciLicense
                ' left as it was.
                mrWaitLicense.Set()


            Case "AUTHENTICATIONRESPONSE"
                If xc.HasSubPacket("commandData\User\Failure") = True Then
                    AppendLog("Authentication failed: " & xc.SubPacket("commandData\User\Failure").Attribute("failureCause"))
                    mrWaitLicense.Set()
                    Exit Sub
                End If
                ' The nonce from this response is hashed into the signed password; {USER} is
                ' replaced with m_SysUser in SendOciCommand.
                SendOciCommand("LoginRequest14sp4", "LOGIN:OCI", "<userId>{USER}</userId>" &
                                        "<signedPassword>" & GetPassword(m_SysPassword, xc.Value("nonce")) & "</signedPassword>")


            Case "LOGINRESPONSE14SP4"
                ' Requesting packages from the server
                SendOciCommand("UserServiceGetAssignmentListRequest", "LICENSE:OCI", "<userId>{USER}</userId>")
                Exit Sub

            Case "USERSERVICEGETASSIGNMENTLISTRESPONSE"
                For Each a In xc.SubPacket("userServicesAssignmentTable").SubPackets("row")

                Next

                ' In each row, #1 is the service pack name, compared upper-cased, and #2 tells
                ' whether it is assigned. A later match overwrites an earlier one. With
                ' m_LicenseRequired = "CLIENT" and assigned rows for the presence pack and then
                ' the client pack, sOciLicense becomes "PRESENCE", then "CLIENT", and the loop
                ' stops.
                For Each a In xc.SubPacket("servicePacksAssignmentTable").SubPackets("row")
                    If UCase(a("#1")) = m_FirstPartyLicense1 Then
                        If IsTrue(a("#2")) Then
                            AppendLog("Service pack found: " & m_FirstPartyLicense1)
                            sOciLicense = "CLIENT"
                        End If

                    ElseIf UCase(a("#1")) = m_FirstPartyLicense2 Then
                        If IsTrue(a("#2")) Then
                            AppendLog("Service pack found: " & m_FirstPartyLicense2)
                            sOciLicense = "CRM"
                            ' A CRM match ends the scan whatever m_LicenseRequired is.
                            Exit For
                        End If

                    ElseIf UCase(a("#1")) = m_FirstPartyLicenseP Then
                        If IsTrue(a("#2")) Then
                            AppendLog("Service pack found: " & m_FirstPartyLicenseP)
                            sOciLicense = "PRESENCE"
                        End If
                    End If

                    If sOciLicense = m_LicenseRequired Then Exit For

                Next

                mrWaitLicense.Set()
                Exit Sub

            Case Else
                Exit Sub
        End Select

        Exit Sub

EH:
        DealError(Err.Description & "  @  m_OciSession_AsyncText")
        Resume Next

    End Sub

#End Region

    Public Sub SendOciCommand(sCommand As String, sId As String, sData As String)

        On Error GoTo EH

        Dim sb As Text.StringBuilder = New Text.StringBuilder

        ' {APPID} is matched case-insensitively and gets a new GUID on each call; the {USER}
        ' replacement below is case-sensitive.
        sData = Replace(sData, "{APPID}", "<applicationId>UC:" & GetGuid(False) & "</applicationId>", , , CompareMethod.Text)
        sb.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
        sb.Append("<BroadsoftDocument protocol=""OCI"" xmlns=""C"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")
        sb.Append("<sessionId xmlns="""">" & sOCISessionId & "</sessionId>")
        sb.Append("<command xsi:type=""" & sCommand & """ xmlns="""" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")
        sb.Append(Replace(sData, "{USER}", Me.m_SysUser))
        sb.Append("</command></BroadsoftDocument>")

        ' Locking on mrSend stops two threads from interleaving their commands on the session.
        SyncLock mrSend
            m_OciSession.Send(sb.ToString, True)
        End SyncLock

        Exit Sub

EH:
        DealError(Err.Description & "  @  SendCommand")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns lowercase hex MD5 of the nonce, a colon, and the lowercase hex SHA-1 of the ASCII
    ''' password. For nonce "123" the MD5 input is "123:" followed by 40 hex digits.
    ''' </summary>
    Public Function GetPassword(sPassword As String, sNonce As String)

        On Error GoTo EH

        Dim b() As Byte
        Dim d As Text.Encoder = Text.Encoding.ASCII.GetEncoder
        Dim md5 As Security.Cryptography.MD5CryptoServiceProvider = New Security.Cryptography.MD5CryptoServiceProvider
        Dim sha1 As Security.Cryptography.SHA1CryptoServiceProvider = New Security.Cryptography.SHA1CryptoServiceProvider

        ' ASCII gives one byte per character, so the array length equals the string length.
        ReDim b(sPassword.Length - 1)
        d.GetBytes(sPassword.ToCharArray, 0, sPassword.Length, b, 0, True)
        Dim h() As Byte = sha1.ComputeHash(b)
        Dim sb As Text.StringBuilder = New Text.StringBuilder

        For i As Integer = 0 To h.Length - 1
            sb.Append(h(i).ToString("x2"))
        Next

        ' LCase also lower-cases any letters in the nonce before hashing.
        sPassword = LCase(sNonce & ":" & sb.ToString)

        ReDim b(sPassword.Length - 1)
        d.GetBytes(sPassword.ToCharArray, 0, sPassword.Length, b, 0, True)
        h = md5.ComputeHash(b)
        sb = New Text.StringBuilder

        For i As Integer = 0 To h.Length - 1
            sb.Append(h(i).ToString("x2"))
        Next

        Return LCase(sb.ToString)

EH:
        DealError(Err.Description & " @ GetPassword")
        Resume Next
    End Function


End Class
