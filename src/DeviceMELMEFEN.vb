Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Xml
Imports UCClient
Imports UCClient.Events
Imports UCClient.Common
Imports UCClient.Interfaces
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports System.Media
Imports Microsoft.Win32
Imports System.Threading

Partial Public Class Device : Implements IDevice
    Implements IDeviceTelephony
    Implements IDeviceMessaging
    Implements IDevicePeers
    Implements IDeviceContacts

#Region "Member variables"

#End Region

    ''' <summary>
    ''' Handles each chunk of text from the event session. It splits the chunk into frames and turns
    ''' each JSON payload into a packet. It then acts on the notification's event name and finally
    ''' sends the next request of the startup sequence. A frame cut off at the end of a chunk is
    ''' kept and completed by the next call, so chunks must be passed in the order they arrive.
    ''' </summary>
    Private Sub m_EventsSession_AsyncText(sText As String)
        On Error GoTo lBlobError : Dim m As Integer, n As Integer
        ' A chunk that starts with an HTTP status line carries headers, so everything up to and
        ' including the first CRLF CRLF is dropped. With no blank line, the appended terminator is
        ' found past the text and the whole chunk becomes empty.
        If Left(sText, 9) = "HTTP/1.1 " Then
            sText = Mid(sText, InStr(sText & vbCrLf & vbCrLf, vbCrLf & vbCrLf) + 4)
        End If
        ' Holds the unfinished tail of the previous chunk between calls. It is emptied as soon as
        ' it has been prepended.
        Static StaticLocalText As String = ""
        Dim sJson As String, packet As New dbPacket, p As Integer
        sText = StaticLocalText & sText : StaticLocalText = ""
        Do While Len(sText) > 0
            ' Discards anything before the next frame marker, character 129. When no marker is
            ' left the text becomes empty and the loop ends.
            sText = Mid(sText, InStr(sText & ChrW(129), ChrW(129)))
            ' The second character gives the payload length, and the payload starts at position 3.
            ' A value of 126 means the length is in the next two characters, high one first, and
            ' the payload starts at 5. For example, 126 followed by 1 and 44 gives 1*256+44 = 300
            ' characters at positions 5 to 304.
            m = Asc(Mid(sText, 2, 1)) : n = 3
            If m = 126 Then
                m = AscW(Mid(sText, 3, 1)) * 256 + AscW(Mid(sText, 4, 1))
                n = 5
            End If
            p = InStr(n, sText, ChrW(129))
            ' If another marker is found at a position p below m, the payload is cut to m = p - n.
            ' For n = 3, m = 20 and p = 15, the payload is the 12 characters at positions 3 to 14.
            If p > 0 And p < m Then m = p - n
            ' When the whole payload is present it is taken and the text moves past it. Otherwise
            ' the rest is saved for the next call, and nothing further happens now, including the
            ' startup step below.
            If m + n - 1 <= Len(sText) Then
                sJson = Mid(sText, n, m)
                sText = Mid(sText, m + n)
            Else
                StaticLocalText = sText
                Return
            End If
            ' Empty or one-character payloads carry no notification and are skipped.
            If Len(sJson) <= 1 Then Continue Do
            packet = JsonToPacket(sJson)
            If packet Is Nothing Then Continue Do
            DiagnosticsOutput("Rcv: " & packet.DebugOutput())
            ' Paths are relative to the Packet root added in JsonToPacket. The event name is
            ' upper-cased, so matching ignores case.
            Select Case UCase(packet.Value("Notification\Event"))
                Case "REGISTRATION"
                    If IsTrue(packet.Value("notification\parameters\accepted")) Then
                        AppendLog("Registration successful")
                    Else
                        AppendLog("Registration unsuccessful")
                        PostEventError("Could not connect to the server")
                        ' A negative m_Startup makes the startup Select below send nothing more.
                        m_Startup = -9
                    End If
                Case "HEARTBEAT"
                    ' Each heartbeat is answered with a plain session request.
                    SessionSend(m_Session, "GET /api?session_id=" & m_SessionId & " HTTP/1.1", "")
                Case "SUBSCRIBEDEVENTS"
                    AppendLog("Subscription successful")
                Case "PRESENCE"
                    Continue Do 'presence status no longer used
                Case "CONTACTPROPERTIES"
                    Dim p1 As New dbPacket, body As dbPacket, key As String, value As String, id As String
                    ' Flattens the notification's property list into p1, one value per key; a
                    ' repeated key keeps its last value.
                    body = packet.SubPacket("notification\parameters")
                    For Each pProperties As dbPacket In body.SubPackets("properties")
                        For Each p2 As dbPacket In pProperties.SubPackets("property")
                            key = p2.Value("key")
                            value = p2.Value("value")
                            p1.Value(key) = value
                        Next
                    Next
                    id = packet.Value("notification\parameters\id")
                    ContactUpdate(id, p1)
                    If id = "0" Then 'Me perspective
                        ' The scheme is removed in any case, "_" becomes "+", everything from "@"
                        ' on is dropped, and a ten-digit number without "+" gets "+1". For
                        ' example, "sip:1234567890@host" becomes "+11234567890".
                        Dim sTel As String = Replace(Replace(p1.Value("Uri"), "Sip:", "", , , vbTextCompare), "_", "+")
                        sTel = Left(sTel, InStr(sTel & "@", "@") - 1)
                        If Len(sTel) = 10 AndAlso Left(sTel, 1) <> "+" Then sTel = "+1" & sTel
                        ' Determine location from phone number:
                        Dim pLocation As dbPacket = GetLocationFromTel(sTel)
                        ' The extension number is used as the local number when present, otherwise
                        ' sTel.
                        m_LocalTel = p1.Value("ExtensionNumber", sTel)
                        m_LocalData = p1
                        ' Location details are copied to members only when m_DeviceLocation is
                        ' set. The log lines after this block read pLocation either way.
                        If m_DeviceLocation Then
                            m_LocationId = pLocation.Value("Area\Id", 0)
                            AddLocation(m_LocationId)
                            Dim p3 As dbPacket = GetLocation(sTel, m_LocationId)
                            pLocation.Value("DisplayTel") = p3.Value("DisplayTel")
                            m_Location = pLocation
                            m_CountryCode = pLocation.Value("Country\Code")
                            m_AreaCode = pLocation.Value("LocationArea")
                            m_InternationalAccess = pLocation.Value("Country\InternationalAccess", "")
                            m_StdAccess = pLocation.Value("Country\StdAccess", "")
                            m_DialingRule = pLocation.Value("Area\DialingRule", "")
                            m_OverlayCode = pLocation.Value("Area\OverlayCode", "")
                            m_LocalAreas = pLocation.Value("Area\OverlayCode", "")
                            AppendLog(QT("Number:") & " " & pLocation.Value("DisplayTel"))
                        End If
                        AppendLog(QT("Country:") & " " & pLocation.Value("Country\Code") & " - " & QT("Location:" & pLocation.Value("Country\Name")))
                        If Len(pLocation.Value("LocationArea")) > 0 Then
                            AppendLog(QT("Area code:") & "  " & pLocation.Value("LocationArea") & " - " & QT("Location:" & pLocation.Value("Area\Name")))
                        End If
                        ' Without a BwUserId the session is closed before the licence check, so
                        ' READY is never posted.
                        If Len(p1.Value("BwUserId")) = 0 Then
                            PostStateEvent("MISSING")
                            m_Session.Close()
                            Return
                        End If
                        ' The licence is checked against BwUserID, falling back to the Uri. READY
                        ' is posted before the ONHOOK state. A failure sets m_Startup to -999, so
                        ' no further startup requests are sent.
                        Dim result As dbResult = LicenseCheck(p1.Value("BwUserID", p1.Value("Uri")))
                        If result IsNot Nothing AndAlso result.Success Then
                            If Len(result.Value("LicenseAllocated")) > 0 Then
                                AppendLog(QT("Licence:") & " " & result.Value("LicenseAllocated"))
                            End If
                            PostEvent("READY")
                            PostStateEvent("ONHOOK")
                        Else
                            PostEventError(QT(result.Value("Errors\Error")))
                            PostStateEvent("FAILED")
                            m_Startup = -999
                            m_Session.Close()
                        End If
                    End If
                Case "SESSIONCAPABILITIES"
                    Continue Do
                Case "NEWCALL" : Continue Do 'local event from CheckCallsLoop
                Case "CALLSTATE"
                    ProcessCall(packet)
                Case "CALLMUTESTATE" : Continue Do 'handled from basPhone
                Case "SIGNEDOUT" : Continue Do 'ignore for now
                Case Else : Continue Do
            End Select
        Loop
        ' After each fully handled chunk, one request is sent and m_Startup advances. Calls with
        ' 0, 1, 2 and 3 therefore send SubscribeEvents, RequestContactPresence, RequestContacts
        ' and RequestGroups in that order. From 4 on, or when the value is negative, nothing is
        ' sent and the counter stays.
        Select Case m_Startup
            Case 0 : SessionSend(m_Session, "GET /api?events=ContactChanges%2CPresenceChanges%2CCalls&session_id=" & _
                       m_SessionId & "&cmd=SubscribeEvents HTTP/1.1", "")
            Case 1 : SessionSend(m_Session, "GET /api?session_id=" & m_SessionId & "&cmd=RequestContactPresence HTTP/1.1", "")
            Case 2 : SessionSend(m_Session, "GET /api?session_id=" & m_SessionId & "&cmd=RequestContacts HTTP/1.1", "")
            Case 3 : SessionSend(m_Session, "GET /api?session_id=" & m_SessionId & "&cmd=RequestGroups HTTP/1.1", "")
            Case Else : Return
        End Select : m_Startup += 1
        Return
' Resume Next continues with the statement after the failing one, so an error in one frame is
' logged and processing goes on.
lBlobError:
        DealError(Err.Description & "  @  basMELMEFEN.m_EventsSession_AsyncText")
        Resume Next
    End Sub

    ''' <summary>
    ''' Picks the checking method from the branding text "Licensing", defaulting to SERVICECHECK. An
    ''' unrecognised value counts as success.
    ''' </summary>
    Friend Function LicenseCheck(sUser As String) As dbResult
        On Error GoTo lBlobError
        Dim k As String = m_Branding2.GetText("Licensing", "SERVICECHECK")
        Select Case k
            Case "SERVICECHECK"
                If Len(sUser) = 0 Then Return New dbResult("FAILURE", "INVALIDUSER")
                m_Config.Value("User") = sUser
                m_Config.Value("Server") = ""
                ' LicenseRequired is set only when ClientLicenses names a single licence. The
                ' default "CLIENT,CRM" contains a comma and leaves it unset.
                Dim s As String = m_Branding2.GetText("ClientLicenses", "CLIENT,CRM")
                If InStr(s, ",") = 0 Then m_Config.Value("LicenseRequired") = s
                Return ServiceCheck()
            Case "SERVICEPACK"
                Dim s As String = GetOCILicense(sUser)
                Dim p As New dbPacket("Packet", "LicenseAllocated=" & s)
                Return New dbResult("SUCCESS", p)
            Case "WEBSERVICE"
                m_Config.Value("User") = sUser
                Return WebServiceCheck()
            Case "BROADCLOUD"
                ' A "-licove" switch on the command line, in any case, returns success without
                ' contacting the server.
                If InStr(Command, "-licove", vbTextCompare) > 0 Then
                    Return New dbResult("SUCCESS")
                End If
                Dim sServer As String = m_Config.Value("Ip")
                ' The status endpoint gets the user and decoded password both as credentials and
                ' as a Basic Authorization header built from "user:password" in UTF-8 and Base64.
                Dim request As HttpWebRequest = HttpWebRequest.Create(sServer & "/AppiaRest/resources/v2.0/crmconnect/status")
                request.Credentials = New NetworkCredential(sUser, DecodeText(m_Config.Value("Password")))
                request.Headers("Authorization") = "Basic " & System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(sUser + ":" + DecodeText(m_Config.Value("Password"))))

                request.Proxy = WebRequest.GetSystemWebProxy
                request.Proxy.Credentials = CredentialCache.DefaultCredentials
                Dim response As HttpWebResponse = request.GetResponse
                If response Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
                Dim objStream As Stream = response.GetResponseStream() 'Throws error if obsolescence:
                ' Code page 0 selects the system default encoding for reading the reply.
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(0)
                Dim objStreamReader As New System.IO.StreamReader(objStream, enc)
                If objStreamReader Is Nothing Then Return New dbResult("FAILURE", "NOPERMISSION")
                Dim sResponse As String = objStreamReader.ReadToEnd()
                objStreamReader.Close()
                objStream.Close()
                response.Close()
                ' Only the exact body "ENABLED" counts as licensed; any other reply gives
                ' INVALIDUSER.
                If sResponse = "ENABLED" Then
                    Return New dbResult("SUCCESS")
                Else
                    Return New dbResult("FAILURE", "INVALIDUSER")
                End If
            Case Else : Return New dbResult("SUCCESS")
        End Select
        ' Every branch returns, so this line is reached only when the error handler resumes past a
        ' branch's Return.
        Return New dbResult("FAILURE", "NOTAVAILABLE")
lBlobError:
        DealError(Err.Description & "  @  basMELMEFEN.LicenseCheck")
        Resume Next
    End Function

    ''' <summary>
    ''' Posts the user, licence, partner, server, location, serial and version to the licensing
    ''' service and returns the parsed reply. The reply is cached in the registry, so a later call
    ''' that gets no reply can return the cached packet instead.
    ''' </summary>
    Friend Function ServiceCheck() As dbResult
        Dim msg As String = ""
        ' Server support expected to become obsolete apart from invalid users.
        ' Licence to be checked locally in future
        On Error GoTo lBlobError
        Dim client As New Net.WebClient
        Dim collection As New Specialized.NameValueCollection
        If Len(m_Config.Value("User")) > 0 Then _
         collection.Add("UserId", m_Config.Value("User"))
        ' The License field is sent when a user or a required licence is set, with NONE when no
        ' licence is named.
        If Len(m_Config.Value("User")) > 0 Or Len(m_Config.Value("LicenseRequired")) > 0 Then _
         collection.Add("License", m_Config.Value("LicenseRequired", "NONE"))
        collection.Add("PartnerId", m_Branding2.GetText("PartnerId", ""))
        collection.Add("Server", m_Config.Value("Ip"))
        collection.Add("LocationCountry", m_Config.Value("LocationCountry"))
        collection.Add("LocationArea", m_Config.Value("LocationArea"))
        collection.Add("Serial", My.Computer.Registry.GetValue(RegistryKey, "Serial", ""))
        collection.Add("Version", My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)
        collection.Add("Revision", My.Application.Info.Version.Revision)
        ' If the upload fails, the error handler sets msg and Resume Next continues with data
        ' still Nothing, which leads to the cached path below.
        Dim data() As Byte = client.UploadValues("https://licensing.example/servicecheck.ws", collection)
        Dim sHklmGuid As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Reader", "", "")
        Dim sResult As String, result As dbPacket
        If data Is Nothing Then
            sResult = My.Computer.Registry.GetValue(RegistryKey, "Data", "")
            ' The cached data is used only if its hash matches the one stored under the second
            ' registry key. Otherwise the call fails with TIMEOUT and the message set by the error
            ' handler.
            If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", "", "") <> _
             EncodeHash(sResult) Then Return New dbResult("FAILURE", "TIMEOUT", msg)
            sResult = DecodeText(sResult)
            ' Keeps the text before the ":#:" separator, dropping the GUID that was appended when
            ' the cache was written.
            sResult = Left(sResult, InStr(sResult, ":#:") - 1)
            result = UCDatabase.StringToPacket(sResult)
            Return New dbResult("SUCCESS", result)
        Else
            result = UCDatabase.StringToPacket(System.Text.Encoding.ASCII.GetString(data))
        End If
        ' The GUID is created once and reused afterwards, so an unchanged reply encodes to the
        ' same stored value.
        If Len(sHklmGuid) = 0 Then
            sHklmGuid = GetGuid()
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\OLEViewer TypeLib Reader", "", sHklmGuid)
        End If
        sResult = EncodeText(result.OuterXml & ":#:" & sHklmGuid)
        ' The registry value and its hash are rewritten only when the encoded reply differs from
        ' what is stored.
        If sResult <> My.Computer.Registry.GetValue(RegistryKey, "Data", "") Then
            My.Computer.Registry.SetValue(RegistryKey, "Data", sResult)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\DigitalPersona\Applications\Sim", "", EncodeHash(sResult))
        End If
        ' An error reported by the service becomes a FAILURE with code NOPERMISSION and the
        ' service's text as its description.
        If Len(result.Value("Errors\Error")) > 0 Then
            result.Value("ErrorCode") = "NOPERMISSION"
            result.Value("Description") = result.Value("Errors\Error")
            Return New dbResult("FAILURE", result)
        End If
        Return New dbResult("SUCCESS", result)
lBlobError:
        ' The listed socket error codes get a user-facing message. Any other error is logged, and
        ' its description becomes the message.
        If Err.LastDllError.ToString = "10060" Then
            msg = "<1> can't connect to the server. Please check your internet connection. If your connection is fine, please contact your maintainer."
        ElseIf Err.LastDllError.ToString = "11004" Then
            msg = "<1> has no internet access. Please check your internet connection."
        ElseIf Err.LastDllError.ToString = "11001" Then
            msg = "<1> has no internet access. Please check your internet connection."
        Else
            msg = Err.Description
            DealError(msg & "  @  ServiceCheck")
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' Asks the licensing URL for the CRM licence first and, if that is refused, for the CLIENT
    ''' licence, recording whichever is granted in LicenseRequired.
    ''' </summary>
    Function WebServiceCheck() As dbResult
        On Error GoTo lBlobError
        If Len(m_Config.Value("User", "")) = 0 Then Return New dbResult("FAILURE", "INVALIDUSER")
        Dim s As String = m_Config.Value("Ip")
        If Left(UCase(s), 4) <> "HTTP" Then s = "http://" & s
        s = m_Branding2.GetText(IIf(IsTrue(m_Config.Value("Lab")), "Lab-", "") & "LicensingUrl", s & "/request.php?q=<License>&s=<User>")
        Dim request As HttpWebRequest = HttpWebRequest.Create(Replace(Replace(s, "<License>", "CRM"), "<User>", m_Config.Value("User", "")))
        If request Is Nothing Then Return New dbResult("FAILURE", "NOTAVAILABLE")
        request.Proxy = WebRequest.GetSystemWebProxy
        request.Proxy.Credentials = CredentialCache.DefaultCredentials
        Dim response As HttpWebResponse, sResponse As String
        response = request.GetResponse
        If response Is Nothing Then GoTo lNotAvailable
        Dim objStream As Stream = response.GetResponseStream() 'Throws error if obsolescence:
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(0)
        Dim objStreamReader As New System.IO.StreamReader(objStream, enc)
        If objStreamReader Is Nothing Then GoTo lNotAvailable
        sResponse = objStreamReader.ReadToEnd()
        objStreamReader.Close()
        objStream.Close()
        response.Close()
        ' Only the exact body "OK" grants a licence.
        If sResponse = "OK" Then
            AppendLog("License: CRM")
            m_Config.Value("LicenseRequired") = "CRM"
            Return New dbResult("SUCCESS")
        Else
            AppendLog("License fail: " & sResponse)
        End If
        ' Same template with CLIENT; a reply other than "OK" returns NOPERMISSION.
        request = HttpWebRequest.Create(Replace(Replace(s, "<License>", "CLIENT"), "<User>", m_Config.Value("User", "")))
        request.Proxy = WebRequest.GetSystemWebProxy
        request.Proxy.Credentials = CredentialCache.DefaultCredentials
        response = request.GetResponse
        If response Is Nothing Then GoTo lNotAvailable
        objStream = response.GetResponseStream() 'Throws error if obsolescence:
        enc = System.Text.Encoding.GetEncoding(0)
        objStreamReader = New System.IO.StreamReader(objStream, enc)
        If objStreamReader Is Nothing Then GoTo lNotAvailable
        sResponse = objStreamReader.ReadToEnd()
        objStreamReader.Close()
        objStream.Close()
        response.Close()
        If sResponse = "OK" Then
            m_Config.Value("LicenseRequired") = "CLIENT"
            Return New dbResult("SUCCESS")
        Else
            Return New dbResult("FAILURE", "NOPERMISSION")
        End If
' Target of the GoTo statements when no response or reader was obtained.
lNotAvailable:
        Return New dbResult("FAILURE", "NOTAVAILABLE")
lBlobError:
        DealError(Err.Description & "  @  ServiceCheck")
        Resume Next
    End Function


    Function JsonToPacket(sJson As String) As dbPacket
        On Error GoTo JsonToPacketError

        ' The root name "Packet" lets JSON with several top-level properties form one XML
        ' document. It is the root under which the event handler reads paths such as
        ' "Notification\Event".
        Dim xmlDoc As XmlDocument = JsonConvert.DeserializeXmlNode(sJson, "Packet") ' Create xml document using Json.NET
        Return New dbPacket(xmlDoc.DocumentElement) ' convert xmldocument to packet
JsonToPacketError:
        DealError(Err.Description & "  @  FromJson")
        Resume Next
    End Function

End Class
