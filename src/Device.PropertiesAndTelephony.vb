' Answers property queries and carries out call-control commands for a device reached through a
' session. GetProperty works on the upper-cased text before the first colon of its argument. Some
' cases build fresh dbPacket containers, such as capabilities, live connections, or country and
' area lists read from the Areas.lib database through OleDb. Others hand back member state.
' SetProperty stores a few settings, and the call commands send HTTP-style GET lines through
' SessionSend using m_Session and m_SessionId. MakeCall first normalises the number with
' ExternalNo. Transfer and conference setup reuse Hold and MakeCall, while TransferCancel reuses
' Hangup and Unhold.
Imports UCClient
Imports UCClient.Common
Imports System.Threading
Imports System.Security.Cryptography
Imports Newtonsoft

Partial Public Class Device
    Implements Interfaces.IDevice, Interfaces.IDeviceTelephony, Interfaces.IDeviceMessaging, Interfaces.IDevicePeers, Interfaces.IDeviceContacts

    'Configuration


    'Sessions

    'Authorisation

    Public Function GetProperty(ByVal sProperty As String) As Object Implements Interfaces.IDevice.GetProperty
        ' Every method here has the same handler. The GoTo SkipError jumps over the handler body.
        ' On any runtime error, DealError receives the description tagged with the method name,
        ' and Resume Next carries on at the statement after the failing one, so the caller gets a
        ' result rather than an exception.
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ GetProperty")
        Resume Next
SkipError:

        Dim oContainer As UCClient.dbPacket

        ' Appending ":" makes InStr always find a colon. "Area:North" gives the key "AREA", while
        ' "Type" (no colon) makes InStr return its length plus one, so Left takes the whole string
        ' and the key is "TYPE".
        Select Case UCase$(Left$(sProperty, InStr(sProperty & ":", ":") - 1))
            Case "ACTIONPICTURE"
                Return "Contact16"
            Case "CONFIGURATION"
                If m_Config Is Nothing Then
                    Return New dbPacket("Configuration")
                Else
                    ' The stored packet itself is returned, stamped with the current DeviceId
                    ' first. A new empty "Configuration" packet is returned only while m_Config is
                    ' unset.
                    m_Config.Value("Id") = DeviceId
                    Return m_Config
                End If
            Case "CONFIGURATIONCONTROLS"
                oContainer = New dbPacket("ConfigurationControls")
                oContainer.Value("Page1\Id") = "Configuration1"
                oContainer.Value("Page1\Name") = "Configuration"
                Return oContainer
            Case "CONFIGURATION1"
                ' "CONFIGURATION1" matches the Page1\Id value listed under CONFIGURATIONCONTROLS,
                ' so a host can request that page by its id. This case and CONFIGURATIONCONTROL
                ' both return a new control bound to this device.
                Return New ConfigControl With {.m_Device = Me}
            Case "CONFIGURATIONCONTROL"
                Return New ConfigControl With {.m_Device = Me}
            Case "SETTINGS"
                Return New UCClient.dbPacket("Settings")
            Case "LOCALINFORMATION"
                Return New UCClient.dbPacket("LocalInformation")
            Case "AREA"
                ' This is the text after the first colon. With no colon, Mid starts past the end
                ' and yields an empty string, which is then passed to Areas.GetLocation together
                ' with m_LocationId.
                Dim sLocation As String = Mid$(sProperty, InStr(sProperty & ":", ":") + 1)
                Return Areas.GetLocation(sLocation, m_LocationId, False)
            Case "FEATURES"
                Return New UCClient.dbPacket("Features")
            Case "CAPABILITIES"
                ' The flags written below go onto the packet returned by Clone. Whatever
                ' m_Capabilities held for these keys, the caller sees these fixed Yes/No values,
                ' and they match what the methods further down support.
                Dim oCapabilities As UCClient.dbPacket = m_Capabilities.Clone("Capabilities")

                oCapabilities.Value("BlindTransfer") = "No"
                oCapabilities.Value("Consult") = "No"
                oCapabilities.Value("Deflect") = "No"
                oCapabilities.Value("Pickup") = "No"
                oCapabilities.Value("Configuration") = "Yes"
                oCapabilities.Value("LocalInfo") = "Yes"
                oCapabilities.Value("FirstParty") = "Yes"
                oCapabilities.Value("Extensions") = "Yes"
                oCapabilities.Value("Agents") = "No"
                oCapabilities.Value("Recording") = "Yes"
                oCapabilities.Value("Time") = "No"
                oCapabilities.Value("History") = "No"
                oCapabilities.Value("Forward") = "No"
                oCapabilities.Value("Availability") = "No"
                oCapabilities.Value("Messages") = "No"
                oCapabilities.Value("Presence") = "No"
                oCapabilities.Value("CallFeature") = "No"
                oCapabilities.Value("Conference") = "No"
                oCapabilities.Value("CreateContact") = "No"
                oCapabilities.Value("Dtmf") = "No"

                Return oCapabilities
            Case "PEERTYPES"
                Dim oPeerTypes As New UCClient.dbPacket("PeerTypes")

                oPeerTypes.Value("PeerType1\ShortName") = "Extension"
                oPeerTypes.Value("PeerType1\Name") = "Extension"

                Return oPeerTypes
            Case "SESSION"
                Return Nothing
            Case "LOG"
                Return m_Log
            Case "CONNECTIONS"
                Dim oConnection As UCClient.dbPacket
                Dim oConnections = New UCClient.dbPacket("Connections")
                ' The loop holds Connections.SyncRoot, so any other code locking the same object
                ' cannot change the collection mid-enumeration. Null entries and entries with an
                ' empty Id are left out, and each kept entry is cloned before AddCallActions adds
                ' its actions.
                SyncLock Connections.SyncRoot
                    For Each c As Connection In Connections
                        If Not c Is Nothing AndAlso Len(c.Id) > 0 Then
                            oConnection = c.Clone("")
                            AddCallActions(oConnection)
                            oConnections.Append(oConnection)
                        End If
                    Next
                End SyncLock
                Return oConnections
            Case "SHORTNAME"
                Return "devMELMEFEN.Device"
            Case "TYPE"
                Return "Device"
            Case "NAME"
                Return "MELMEFEN device"
            Case "ABNAME"
                Return "Contacts"
            ' This case has no statements and Select does not fall through, so the function
            ' reaches End Function without a Return and its result is Nothing.
            Case "DISPLAYNAME"
            Case "ERROR"
                Return m_Error
            Case "DATA"
                ' m_State is copied into the local data packet on each request, so the returned
                ' packet carries the state current at that moment.
                m_LocalData.Value("State") = m_State
                Return m_LocalData
            Case "COUNTRIES"
                Dim oCountries As New dbPacket("Countries")
                Dim DbPath As String = My.Application.Info.DirectoryPath + "\"
                Dim Connection As New OleDb.OleDbConnection
                ' The OLE DB provider is chosen by process bitness: ACE 12.0 for 64-bit processes,
                ' because Jet 4.0 only loads in 32-bit ones. Both read Areas.lib from the
                ' application folder.
                If Environment.Is64BitProcess = True Then
                    Connection.ConnectionString = "Provider=Microsoft.Ace.Oledb.12.0;Data source=" & DbPath & "Areas.lib"
                Else
                    Connection.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & DbPath & "Areas.lib"
                End If
                Dim Command As OleDb.OleDbCommand
                Dim Record As OleDb.OleDbDataReader
                Connection.Open()
                Command = New OleDb.OleDbCommand("SELECT * FROM Country order by name", Connection)

                Record = Command.ExecuteReader
                ' When the reader is Nothing, the empty Countries container is still returned
                ' after the log entry.
                If Not Record Is Nothing Then
                    While Record.Read
                        oContainer = New dbPacket
                        oContainer.Value("Id") = Record.Item("Id")
                        ' Each row becomes an unnamed entry whose Name joins the Code and Name
                        ' columns with " - ".
                        oContainer.Value("Name") = Record.Item("Code") & " - " & Record.Item("Name")
                        oCountries.Append(oContainer)
                    End While
                Else
                    AppendLog("Areas.lib not available", "")
                End If
                Connection.Close()
                Return oCountries
            Case "AREAS"
                Dim oAreas As New dbPacket("Areas")
                Dim DbPath As String = My.Application.Info.DirectoryPath & "\"
                Dim Connection As New OleDb.OleDbConnection
                Dim Command As OleDb.OleDbCommand
                Dim Record As OleDb.OleDbDataReader
                Dim nCountry As Integer

                ' Val reads leading digits of the text after the colon. "Areas:12x" gives 12, and
                ' a missing or non-numeric suffix gives 0, which is what is placed into the query
                ' text.
                nCountry = Val(Mid$(sProperty, InStr(sProperty & ":", ":") + 1))
                If Environment.Is64BitProcess = True Then
                    Connection.ConnectionString = "Provider=Microsoft.Ace.Oledb.12.0;Data source=" & DbPath & "Areas.lib"
                Else
                    Connection.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & DbPath & "Areas.lib"
                End If
                Connection.Open()
                ' The join and filter keep only areas of the chosen country whose NonGeographic
                ' flag is false, sorted by area name.
                Command = New OleDb.OleDbCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & nCountry & " and not NonGeographic order by Area.Name", Connection)

                Record = Command.ExecuteReader
                If Not Record Is Nothing Then
                    While Record.Read
                        oContainer = New dbPacket
                        oContainer.Value("Id") = Record.Item("Id")
                        oContainer.Value("Name") = Record.Item("Code") & " - " & Record.Item("Name")
                        oAreas.Append(oContainer)
                    End While
                Else
                    AppendLog("Areas.lib not available", "")
                End If
                Connection.Close()
                Return oAreas
            Case "LOCATION"
                ' The Location packet is cloned under the name "Location" before it is handed out.
                Return m_Location.Clone("Location")
            Case Else
                ' Any other name is looked up in m_LocalData using the full original string,
                ' including any colon suffix. An empty string comes back when no local data
                ' exists.
                If m_LocalData IsNot Nothing Then
                    Return m_LocalData.Value(sProperty)
                Else
                    Return ""
                End If
        End Select

    End Function

    Public Sub SetProperty(sProperty As String, value As Object) Implements Interfaces.IDevice.SetProperty
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ SetProperty")
        Resume Next
SkipError:

        ' The match is case-insensitive. SESSION, STATE, USERSTATE and ABSENCETEXT are accepted
        ' but change nothing, because Visual Basic Select cases do not fall through.
        Select Case UCase(sProperty)
            Case "SESSION"
            Case "STATE"
            Case "USERSTATE"
            Case "ABSENCETEXT"
            Case "TRANSLATION"
                ' The translation object is stored both on this instance and in devMELMEFENGlobal,
                ' so code reading either place sees the same value.
                m_Translate = value
                devMELMEFENGlobal.m_Translate = value
            Case "LICENSE"
                m_LicenseRequired = value
            Case "BRANDING"
                m_Branding = value
            Case "BRANDING2"
                ' IIf evaluates both of its arguments. When value is Nothing, m_Branding2 takes
                ' m_Branding. A branding whose Id is "BRANDNONE", in any letter case, also falls
                ' back to m_Branding.
                m_Branding2 = IIf(value Is Nothing, m_Branding, value)

                If UCase(m_Branding2.Id) = "BRANDNONE" Then
                    m_Branding2 = m_Branding
                End If
        End Select
    End Sub

    Public Function GetPeer(sId As String) As UCClient.dbPacket Implements Interfaces.IDevicePeers.GetPeer
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ GetPeer")
        Resume Next
SkipError:

        Dim oPeer As UCClient.dbPacket

        ' The peer is built from the id alone, without any lookup. For id "204", the Id,
        ' CurrentTel and ShortName are "204" and the Name is "Extension 204".
        oPeer = New UCClient.dbPacket("Peer")
        oPeer.Value("Id") = sId
        oPeer.Value("CurrentTel") = sId
        oPeer.Value("ShortName") = sId
        oPeer.Value("Name") = "Extension " & sId
        Return oPeer
    End Function

    Public Function GetPeers(Filter As UCClient.dbPacket) As UCClient.dbPacket Implements Interfaces.IDevicePeers.GetPeers
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ GetPeers")
        Resume Next
SkipError:

        Dim oPeers As UCClient.dbPacket

        ' An empty "Peers" container is returned whatever the filter holds.
        oPeers = New UCClient.dbPacket("Peers")

        Return oPeers
    End Function

    Public Function MakeCall(sNumber As String, Optional sCustom As String = "") As UCClient.dbResult Implements Interfaces.IDeviceTelephony.MakeCall
        Dim sError As String = ""

        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        sError = Err.Description
        DealError(sError + " @ devMELMEFEN.MakeCall(" & sNumber & ")")
        Resume Next
SkipError:

        ' ExternalNo gives either a "+" international form or a trunk-prefixed dialable string.
        ' Each "+" is then replaced with the international access code, so "+4420..." becomes
        ' "004420..." when that code is "00".
        sNumber = ExternalNo(sNumber)
        sNumber = Replace(sNumber, "+", m_InternationalAccess)

        ' An empty number fails here, before anything is sent on the session.
        If Len(sNumber) = 0 Then
            Return New UCClient.dbResult("FAILURE", "NODESTINATION")
        End If
        ' The number goes into the addr query parameter as it stands. SUCCESS is returned once the
        ' line has been handed to SessionSend; no reply is checked here.
        SessionSend(m_Session, "GET /api?addr=" & sNumber & "&type=VoIPCall&session_id=" & m_SessionId & "&cmd=StartCommunication HTTP/1.1", "")
        Return New UCClient.dbResult("SUCCESS")
    End Function

    Public Function ExternalNo(ByVal sDest As String) As String
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + "  @  ExternalNo")
        Resume Next
SkipError:

        Dim sTrunk As String

        ' Only numbers longer than m_MaxExtLength that do not start with "*" are rewritten.
        ' Shorter numbers are treated as extensions, and "*" codes come back unchanged.
        If Len(sDest) > m_MaxExtLength AndAlso Left$(sDest, 1) <> "*" Then
            ' A leading international access code is turned into "+". With access "00",
            ' "0049301234567" becomes "+49301234567".
            If Len(m_InternationalAccess) > 0 AndAlso Left$(sDest, Len(m_InternationalAccess)) = m_InternationalAccess Then
                sDest = "+" & Mid$(sDest, Len(m_InternationalAccess) + 1)
            End If

            If Left$(sDest, 1) = "+" Then sDest = Areas.FixInternational_Deprecated(sDest)

            ' A number that still starts with "+" after Areas.FixInternational_Deprecated is
            ' returned as is, and the trunk logic below is skipped.
            If Left$(sDest, 1) = "+" Then
                Return sDest
            End If

            sDest = DigitsOnly(sDest, False)

            ' When the digits begin with the international access code followed by the own country
            ' code, both are removed and the national prefix is ensured. With access "00", country
            ' "44" and national access "0", "00442071234567" becomes "02071234567".
            If Left$(sDest, Len(m_InternationalAccess & m_CountryCode)) = m_InternationalAccess & m_CountryCode Then
                sDest = Mid$(sDest, Len(m_InternationalAccess & m_CountryCode) + 1)
                If Left$(sDest, Len(m_StdAccess)) <> m_StdAccess Then
                    sDest = m_StdAccess & sDest
                End If
            End If

            ' sTrunk is the national access code, or the international access code when the number
            ' begins with it. It decides which of the two prefixing paths below runs.
            sTrunk = m_StdAccess
            If Left$(sDest, Len(m_InternationalAccess)) = m_InternationalAccess Then sTrunk = m_InternationalAccess
            If Len(sTrunk) = 0 Then
                ' For country code 1, an existing trunk prefix is removed, and a 10-digit number
                ' gains a leading "1" ("2125550100" becomes "12125550100") before the trunk prefix
                ' is put back on below.
                If m_CountryCode = "1" Then
                    If Len(m_TrunkAccess) > 0 AndAlso Left$(sDest, Len(m_TrunkAccess)) = m_TrunkAccess Then
                        sDest = Mid$(sDest, Len(m_TrunkAccess) + 1)
                    End If
                    If Len(sDest) = 10 Then
                        sDest = "1" & sDest
                    End If
                End If
                sDest = m_TrunkAccess & sDest
            Else
                ' If the trunk code is itself a prefix of sTrunk, it is added unless the number
                ' already starts with trunk plus international access. Otherwise it is added only
                ' when missing. With trunk "9" and national "0", "02071234567" becomes
                ' "902071234567".
                If m_TrunkAccess = Left$(sTrunk, Len(m_TrunkAccess)) And Len(m_TrunkAccess) > 0 Then
                    If Left$(sDest, Len(m_TrunkAccess & m_InternationalAccess)) <> m_TrunkAccess & m_InternationalAccess Then
                        sDest = m_TrunkAccess & sDest
                    End If
                ElseIf Left$(sDest, Len(m_TrunkAccess)) <> m_TrunkAccess Then
                    sDest = m_TrunkAccess & sDest
                ElseIf m_TrunkAccess = "0" And m_CountryCode = "39" Then
                    'ISDN, Italia
                    sDest = m_TrunkAccess & sDest
                End If
            End If
        End If

        Return sDest
    End Function

    Public Function Feature(ByVal sCode As String, sState As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.Feature
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ Feature(" & sCode & ")")
        Resume Next
SkipError:

        ' Only the digits of the code are kept. A code with no digits fails, and any other code
        ' reports PENDING without sending a command.
        sCode = DigitsOnly(sCode, False)

        If Len(sCode) = 0 Then
            Return New UCClient.dbResult("FAILURE", "NODESTINATION")
        End If

        Return New UCClient.dbResult("PENDING")
    End Function

    Public Function AgentLogin(sAgent As String, sGroup As String, sPassword As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.AgentLogin
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ AgentLogin(" & sAgent & ")")
        Resume Next
SkipError:

        ' Agent login, state change and logout all report COMMANDNOTSUPPORTED, matching the Agents
        ' capability "No".
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    Public Function AgentChangeState(sAgent As String, ByVal sState As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.AgentChangeState
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ AgentLogout(" & sAgent & ")")
        Resume Next
SkipError:

        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    Public Function AgentLogout(sAgent As String, sGroup As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.AgentLogout
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ AgentLogout(" & sAgent & ")")
        Resume Next
SkipError:

        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    Public Function Pickup(ByVal sNumber As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.Pickup
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ Pickup(" & sNumber & ")")
        Resume Next
SkipError:

        ' Reported as unsupported, matching the Pickup capability "No".
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    Public Function Answer(ConnectionId As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.Answer
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ Answer")
        Resume Next
SkipError:

        ' Answer reports SUCCESS as soon as the command is handed to SessionSend. Hangup, Hold and
        ' Unhold send their commands in the same way but report PENDING.
        SessionSend(m_Session, "GET /api?session_id=" & m_SessionId & "&cmd=CallAnswer HTTP/1.1", "")
        Return New UCClient.dbResult("SUCCESS")
    End Function
    Public Function Hangup(ByVal ConnectionId As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.Hangup
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ Hangup")
        Resume Next
SkipError:

        SessionSend(m_Session, "GET /api?session_id=" & m_SessionId & "&cmd=CallHangup HTTP/1.1", "")
        Return New UCClient.dbResult("PENDING")
    End Function
    Public Function Hold(ConnectionId As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.Hold
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ Hold")
        Resume Next
SkipError:

        ' Hold and Unhold send the same CallHold command and differ only in the hold parameter: 1
        ' to hold, 0 to resume.
        SessionSend(m_Session, "GET /api?hold=1&session_id=" & m_SessionId & "&cmd=CallHold HTTP/1.1", "")
        Return New UCClient.dbResult("PENDING")
    End Function
    Public Function Unhold(ConnectionId As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.Unhold
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ Unhold")
        Resume Next
SkipError:

        SessionSend(m_Session, "GET /api?hold=0&session_id=" & m_SessionId & "&cmd=CallHold HTTP/1.1", "")
        Return New UCClient.dbResult("PENDING")
    End Function
    Public Function TransferBlind(ConnectionId As String, ByVal sDest As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.TransferBlind
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ TransferBlind(" & sDest & ")")
        Resume Next
SkipError:

        Return New UCClient.dbResult("PENDING")
    End Function
    Public Function Deflect(ConnectionId As String, Number As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.Deflect
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ Deflect(" & Number & ")")
        Resume Next
SkipError:

        ' Reported as unsupported, matching the Deflect capability "No".
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    Public Function SetupTransfer(ConnectionId As String, ByVal sDest As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.SetupTransfer
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ SetupTransfer(" & sDest & ")")
        Resume Next
SkipError:

        ' The original call is put on hold first. The one-second pause blocks the calling thread
        ' before the consultation call is dialled. The Hold result is discarded, and the caller
        ' gets MakeCall's result.
        Hold(ConnectionId)
        Thread.Sleep(1000)

        Return MakeCall(sDest, "")
    End Function
    Public Function SetupConference(ConnectionId As String, ByVal sDest As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.SetupConference
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ SetupConference(" & sDest & ")")
        Resume Next
SkipError:

        ' This is the same sequence as SetupTransfer, but MakeCall follows the hold request
        ' without any pause.
        Hold(ConnectionId)

        Return MakeCall(sDest, "")
    End Function
    Public Function TransferCancel(ConnectionId As String, ConsultId As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.TransferCancel
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ TransferCancel")
        Resume Next
SkipError:

        ' The consultation call is hung up before the original is resumed. The result returned is
        ' Unhold's; Hangup's is discarded.
        Hangup(ConsultId)
        Return Unhold(ConnectionId)
    End Function

    Public Function TransferComplete(ConnectionId As String, ConsultId As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.TransferComplete
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ TransferComplete")
        Resume Next
SkipError:

        Return New UCClient.dbResult("PENDING")
    End Function
    Public Function ConferenceComplete(ConnectionId As String, ConsultId As String) As UCClient.dbResult Implements Interfaces.IDeviceTelephony.ConferenceComplete
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        DealError(Err.Description + " @ ConferenceComplete")
        Resume Next
SkipError:

        ' Reported as unsupported, matching the Conference capability "No".
        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
End Class
