' Connects the device to a cloud contacts service over HTTP and handles the device's load and
' unload lifecycle. CloudLoad exchanges the configured user and password for an access token kept
' in m_CloudKey, and CloudRequest sends it as a bearer header on later calls. CloudSearch,
' CloudSave, CloudDelete and CloudGetContactData translate between local contact paths such as
' Telephone\Phone1 and the service's flat field names. Every cloud caller treats only the status
' text "200" as success. Load reads dialing settings from config or from the location tables, then
' opens a TCP session to local port 5505.
Imports System.IO
Imports System.Net
Imports System.Web
Imports UCClient

Partial Public Class Device
    Implements Interfaces.IDevice
    Implements Interfaces.IDeviceTelephony
    Implements Interfaces.IDeviceMessaging
    Implements Interfaces.IDevicePeers
    Implements Interfaces.IDeviceContacts

    Public Sub CloudLoad()
        ' On Error sends any runtime error to HandleError, which logs it and resumes at the
        ' statement after the failing one; GoTo SkipError jumps past the handler on the normal
        ' path.
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  dev.CloudLoad")
        Resume Next
SkipError:

        Dim sResp As String = ""
        Dim sAuth As String
        Dim xConfig As dbPacket

        xConfig = New dbPacket
        xConfig.Value("username") = m_Config.Value("User")
        xConfig.Value("password") = m_Config.Value("Password")
        xConfig.Value("partner") = m_Branding2.GetText("CloudContacts", "")
        xConfig.Value("mode") = "group"
        ' The key is cleared first, so CloudRequest sends no Authorization header on the token
        ' call, and a failed login leaves the key empty.
        m_CloudKey = ""

        ' The credentials go as a JSON body, and sResp receives the status text that decides
        ' whether the token is kept.
        sAuth = CloudRequest("access_token", sResp, "POST", xConfig.ToJson(""))
        If sResp = "200" Then
            Dim xResp As dbPacket = dbPacket.FromJson(sAuth)
            m_CloudKey = xResp.Value("access_token")
        End If

    End Sub
    ''' <summary>
    ''' Appends sUrl to m_CloudUrl and sends the request through the system proxy with default
    ''' credentials. It returns the response body and reports the numeric status through sResp.
    ''' </summary>
    Public Function CloudRequest(ByVal sUrl As String, ByRef sResp As String, ByVal sMethod As String, ByVal sBody As String) As String
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  dev.CloudRequest")
        ' Any error in this method reports "400", so callers that test for "200" see a failure and
        ' don't use a partial reply.
        sResp = "400"
        Resume Next
SkipError:

        Dim nReq As HttpWebRequest
        Dim sRet As String
        Dim nResp As HttpWebResponse
        Dim nStream As Stream
        Dim nEncoding As System.Text.Encoding
        Dim nReader As StreamReader

        nReq = HttpWebRequest.Create(m_CloudUrl & sUrl)
        nReq.Proxy = WebRequest.GetSystemWebProxy()
        nReq.Proxy.Credentials = CredentialCache.DefaultCredentials

        nReq.Method = sMethod
        If Len(m_CloudKey) > 0 Then
            nReq.Headers("Authorization") = "Bearer " & m_CloudKey
        End If

        ' A body is written only when it is non-empty, so an empty string sends a request with no
        ' content.
        If Len(sBody) > 0 Then
            Dim postBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(sBody)
            Dim reqstr As Stream = nReq.GetRequestStream
            If Not reqstr Is Nothing Then
                reqstr.Write(postBytes, 0, postBytes.Length)
                reqstr.Close()
            End If
        End If

        ' CloudGetResponse also hands back error responses, so statuses such as 404 reach sResp
        ' and their body is still read.
        nResp = CloudGetResponse(nReq)
        ' Nothing means no HTTP response arrived at all; sResp then keeps whatever the caller
        ' passed, and every caller here starts it at "", which counts as failure.
        If nResp Is Nothing Then
            Return ""
        End If

        nStream = nResp.GetResponseStream()
        ' The response is decoded as UTF-8, as the request body is sent.
        nEncoding = System.Text.Encoding.UTF8
        nReader = New StreamReader(nStream, nEncoding)
        If nReader Is Nothing Then
            Return ""
        End If
        sRet = nReader.ReadToEnd()
        ' The status enum converts to its numeric text, e.g. "200". Callers test only for "200",
        ' so 201 or 204 count as failure. It is read before the response is closed.
        sResp = nResp.StatusCode
        nReader.Close()
        nStream.Close()
        nResp.Close()

        Return sRet

    End Function

    ''' <summary>
    ''' HttpWebRequest throws WebException for non-success statuses. The response attached to that
    ''' exception is returned, so the caller can read its status and body. Other exceptions are not
    ''' caught here and reach the caller's own error handler.
    ''' </summary>
    Public Function CloudGetResponse(ByVal wReq As HttpWebRequest) As HttpWebResponse
        Dim nResp As HttpWebResponse = Nothing
        Try
            nResp = wReq.GetResponse()
        Catch nErr As WebException
            nResp = TryCast(nErr.Response, HttpWebResponse)
            If Not nResp Is Nothing Then
                Return nResp
            End If
        End Try
        Return nResp
    End Function
    Private Function CloudDelete(ByVal sType As String, ByVal sEntityId As String) As dbResult
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ dev.CloudDelete")
        Resume Next
SkipError:

        Dim sResp As String = ""

        ' Any status other than 200 becomes FAILURE with NOROWS, whatever the actual cause.
        CloudRequest("contacts/" & sEntityId, sResp, "DELETE", "")
        If sResp = "200" Then
            Return New dbResult("SUCCESS")
        Else
            Return New dbResult("FAILURE", "NOROWS")
        End If

    End Function
    Private Function CloudSave(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As dbPacket)
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ dev.CloudSave")
        Resume Next
SkipError:

        Dim xReq As dbPacket

        ' Maps local contact paths onto the service's field names, the reverse of the mapping in
        ' CloudSearch.
        xReq = New dbPacket("Entity")
        xReq.Value("name", True) = xValues.Value("Contact")
        xReq.Value("company", True) = xValues.Value("Company")
        xReq.Value("phone1", True) = xValues.Value("Telephone\Phone1")
        xReq.Value("phone2", True) = xValues.Value("Telephone\Phone2")
        xReq.Value("phone3", True) = xValues.Value("Telephone\Phone3")
        xReq.Value("address", True) = xValues.Value("Address\Main\Street")
        xReq.Value("town", True) = xValues.Value("Address\Main\Town")
        xReq.Value("postal_code", True) = xValues.Value("Address\Main\PostalCode")
        xReq.Value("email", True) = xValues.Value("Email")
        xReq.Value("website", True) = xValues.Value("Web")
        xReq.Value("notes", True) = xValues.Value("Notes")

        Dim sResp As String = ""
        ' With an empty id this posts to "contacts"; with id "42" it posts to "contacts/42".
        Dim sReply As String = CloudRequest("contacts" & IIf(Len(sEntityId) > 0, "/", "") & sEntityId, sResp, "POST", xReq.ToJson(""))
        Dim xResp As dbPacket = dbPacket.FromJson(sReply)

        If sResp = "200" Then
            Return New dbResult("SUCCESS")
        Else
            ' On failure, the first entry at Errors1\#1 in the reply is passed back as the error
            ' text.
            Return New dbResult("FAILURE", "NOROWS", xResp.Value("Errors1\#1"))
        End If

    End Function
    Private Function CloudGetContactData(ByVal sType As String, ByVal sContactId As String) As dbResult
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ dev.CloudGetContactData")
        Resume Next
SkipError:
        ' Looks up the contact through CloudSearch's id branch and returns its result code
        ' together with the first entity found.
        Dim xRes As dbResult = CloudSearch("Contact", New dbFilter("Id", sContactId))
        Return New dbResult(xRes.Value("Result"), xRes.FirstEntity)
    End Function
    Private Function CloudSearch(ByVal sType As String, ByVal Filter As dbPacket) As dbResult
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & "  @  dev.CloudSearch")
        Resume Next
SkipError:

        Dim sResp As String = ""
        Dim sReply As String
        Dim xReq As dbPacket

        xReq = New dbPacket
        ' The number of rows copied is capped at MaxRows, which is 50 when the filter gives none.
        Dim nMaxRows As Integer = Filter.Value("MaxRows", 50)

        Dim sId As String = Filter.Value("Id")
        ' Who, Where and What are joined with spaces and then trimmed. For example Who "" with
        ' Where "Leeds" and What "sales" gives "Leeds sales".
        Dim sName As String = Trim(Filter.Value("Who") & " " & Filter.Value("Where") & " " & Filter.Value("What"))
        Dim sNumber As String = Filter.Value("Telephone")

        Dim xRes As dbPacket
        xRes = New dbPacket

        ' The filter chooses one query: Id wins, then Telephone (digits only), then the free text.
        If Len(sId) > 0 Then
            sReply = CloudRequest("contacts/" & sId, sResp, "GET", xReq.ToJson(""))
        ElseIf Len(sNumber) > 0 Then
            sReply = CloudRequest("contacts?number=" & DigitsOnly(sNumber, False), sResp, "GET", xReq.ToJson(""))
        Else
            sReply = CloudRequest("contacts?who=" & HttpUtility.UrlEncode(sName), sResp, "GET", xReq.ToJson(""))
        End If

        ' A non-200 reply leaves xRes empty, so the loop finds no Data1 and the method returns
        ' NODATA.
        If sResp = "200" Then
            xRes = dbPacket.FromJson(sReply)
        End If

        Dim xReturn As New dbPacket("Result")
        Dim xCont As dbPacket
        Dim xPacket As dbPacket
        Dim xEnts As dbPacket = xReturn.SubPacket("Entities", True)
        ' Rows come back as Data1, Data2 and so on, and reading stops at the first one missing.
        ' With three rows and MaxRows 50, the loop exits at i=4.
        For i As Integer = 1 To nMaxRows
            xPacket = xRes.SubPacket("Data" & i, False)
            If Not xPacket.Valid Then Exit For
            xCont = New dbPacket("Entity")
            xCont.Value("Id") = xPacket.Value("Id")
            xCont.Value("Contact") = xPacket.Value("Name")
            xCont.Value("Company") = xPacket.Value("Company")
            xCont.Value("Telephone\Phone1") = xPacket.Value("Phone1")
            xCont.Value("Telephone\Phone2") = xPacket.Value("Phone2")
            xCont.Value("Telephone\Phone3") = xPacket.Value("Phone3")
            xCont.Value("Address\Main\Street") = xPacket.Value("Address")
            xCont.Value("Address\Main\Town") = xPacket.Value("Town")
            xCont.Value("Address\Main\PostalCode") = xPacket.Value("Postal_code")
            xCont.Value("Email") = xPacket.Value("Email")
            xCont.Value("Web") = xPacket.Value("Website")
            xCont.Value("Notes") = xPacket.Value("Notes")
            xEnts.Append(xCont)
        Next

        If xEnts.Count = 0 Then
            Return New dbResult("FAILURE", "NODATA")
        End If

        xEnts.Sort("DisplayName", True)
        Return New dbResult("SUCCESS", xReturn)

    End Function


    ''' <summary>
    ''' The action name is matched without regard to case. Errors store their text in m_Error and
    ''' are written to the device log.
    ''' </summary>
    Public Function DoCustomAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        m_Error = Err.Description
        AppendLog("Error: " & sAction & "-" & m_Error, "")
        Resume Next
SkipError:

        Select Case UCase(sAction)
            Case "SHOWPHONE"
                Dim hWnd As Int32
                ' Finds the first top-level window of this class. If none exists, the action still
                ' reports SUCCESS.
                hWnd = Win32.FindWindowClass("Qt5QWindowIcon", 0)
                If hWnd <> 0 Then
                    ' Shows the window in its normal state (command 1), flashes it and brings it
                    ' to the foreground.
                    Win32.ShowWindow(hWnd, 1)
                    Win32.FlashWindow(hWnd, True)
                    Win32.SetForegroundWindow(hWnd)
                End If
                Return New dbResult("SUCCESS")
            Case Else
                Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

    End Function
    ''' <summary>
    ''' Declared to satisfy the IDevicePeers event contract.
    ''' </summary>
    Public Event PeerEvent As Interfaces.IDevicePeers.PeerEventEventHandler Implements Interfaces.IDevicePeers.PeerEvent

    Public Function Initialize(Config As dbPacket) As dbResult Implements Interfaces.IDevice.Initialize
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ Initialize")
        Resume Next
SkipError:

        ' Initialization is passed entirely to InitializeBase.
        Return InitializeBase(Config)

    End Function


    Public Function Load() As dbResult Implements Interfaces.IDevice.Load
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        m_Error = Err.Description
        AppendLog("Error: " & m_Error, "")
        Resume Next
SkipError:

        ' Returns at once if the device is already loaded and its config is unchanged. A changed
        ' config on a loaded device unloads it first and then reloads.
        If Not m_ConfigChanged And m_Ready Then
            Return New dbResult("SUCCESS")
        ElseIf m_Ready Then
            Unload()
        End If

        m_Error = ""
        m_ConfigChanged = False
        m_Log = New dbPacket("Log")

        FirstLoad()

        ' These dialing values come from config and stay in use only when device location is on.
        ' Otherwise the block below replaces them.
        m_TrunkAccess = m_Config.Value("TrunkAccess")
        m_CountryCode = m_Config.Value("LocationCountry")
        m_InternationalAccess = m_Config.Value("InternationalAccess")
        m_StdAccess = m_Config.Value("StdAccess")
        ' The current m_MaxExtLength is the default when config has no MaxExtLength.
        m_MaxExtLength = m_Config.Value("MaxExtLength", m_MaxExtLength)

        AppendLog("Loading", "")

        ' Device location is on only when branding enables it and the command line lacks
        ' -configurelocation, which is matched without regard to case.
        m_DeviceLocation = Common.IsTrue(m_Branding2.GetText("DeviceLocation", "0")) And (InStr(Command(), "-configurelocation", CompareMethod.Text) = 0)
        If Not m_DeviceLocation Then
            ' LocationAreaId falls back to Area, and Val turns non-numeric text into 0.
            m_LocationId = Val(m_Config.Value("LocationAreaId", m_Config.Value("Area")))

            AppendLog("Loading areas", "")
            Areas.AddLocation(m_LocationId)

            m_TrunkAccess = m_Config.Value("TrunkAccess")
            m_CountryCode = m_Config.Value("LocationCountry")
            m_AreaCode = m_Config.Value("LocationArea")
            ' The location packet is keyed "Loc" plus the id; for example id 12 reads Loc12.
            Dim xLoc As dbPacket = Areas.gLocations.SubPacket("Loc" & m_LocationId, False)
            m_Location = xLoc.Clone("Location")
            m_InternationalAccess = xLoc.Value("Country\InternationalAccess", "")
            m_StdAccess = xLoc.Value("Country\StdAccess", "")
            m_DialingRule = xLoc.Value("Area\DialingRule", "")
            m_OverlayCode = xLoc.Value("Area\OverlayCode", "")
            m_LocalAreas = xLoc.Value("Area\OverlayCode", "")
        End If

        'Load connections
        m_Session = New ClientTcpSession("127.0.0.1", 5505, "")

        ' SUCCESS is returned whether or not the location and session steps above completed.
        Return New dbResult("SUCCESS")

    End Function

    Public Function RegistryKey() As String
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ devEquipment.RegistryKey")
        Resume Next
SkipError:
        Dim sAppName As String = Common.gAppDisplayName
        If m_Branding2 IsNot Nothing Then
            sAppName = m_Branding2.GetText("ApplicationDisplayName", sAppName)
        End If
        ' The branding display name overrides the global one and spaces are removed, so "My Phone"
        ' gives HKEY_CURRENT_USER\Software\MyPhone.
        Return "HKEY_CURRENT_USER\Software\" & Replace(sAppName, " ", "")
    End Function
    Public Function Unload() As dbResult Implements Interfaces.IDevice.Unload
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        m_Error = Err.Description
        AppendLog("Error: " & m_Error, "")
        Resume Next
SkipError:

        ' Unloading only writes log entries; Load relies on it before reloading a changed config.
        AppendLog("Unloading", "")

        AppendLog("Unloaded", "")

        Return New dbResult("SUCCESS")

    End Function


    Public Function GetPicture(sPicture As String, sState As String) As Image Implements Interfaces.IDevice.GetPicture
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ GetPicture")
        Resume Next
SkipError:

        ' "ICON" in any case returns the icon resource as a bitmap; every other name gets the
        ' telephone1 image.
        Select Case UCase(sPicture)
            Case "ICON"
                Return My.Resources.telephone.ToBitmap
            Case Else
                Return My.Resources.telephone1
        End Select
        Return Nothing
    End Function

End Class
