' Jobs 1, 2 and 8: load and connect, the licence check, and the peers.
Imports System.Net.Sockets

Public Class ConnectionTests

    <Fact>
    Public Sub Load_connects_subscribes_and_fills_the_peers()
        ' Loading sends SubscribeEvents for contact, presence and call events, URL-encoded so that
        ' the commas appear as %2C. It then sends a RequestContacts request.
        Using oHost As New HostedDevice(HostedDevice.Manchester, HostedDevice.Contacts)
            oHost.WaitForPeers()
            Assert.Contains("events=ContactChanges%2CPresenceChanges%2CCalls", oHost.Sent("SubscribeEvents"))
            Assert.NotEqual("", oHost.Sent("RequestContacts"))

            ' The Who filter matches names without regard to case, and Telephone matches a number
            ' stored as the mobile. A name that matches nobody gives an empty entity list rather
            ' than a failure.
            Dim xByName As dbResult = oHost.Device.Search("", New dbFilter("Who", "ann lee"))
            Assert.Equal("Ann Lee", xByName.FirstEntity.Value("DisplayName"))
            Assert.Equal("07700900123", oHost.Device.Search("", New dbFilter("Telephone", "07700900123")).FirstEntity.Value("Telephone\Mobile"))
            Assert.Empty(oHost.Device.Search("", New dbFilter("Who", "Ann Stone")).Entities)

            ' A frame that arrives in two reads, the first holding fewer characters than its
            ' header and payload, is kept until the rest arrives.
            Dim sJson As String = "{""notification"":{""event"":""ContactProperties"",""parameters"":{""properties"":{""property"":[{""key"":""DisplayName"",""value"":""Cy Frame""},{""key"":""WorkPhone"",""value"":""207""}]},""id"":""7""}}}"
            ' The frame is built by hand: two fixed header characters, then the payload length as
            ' a high and a low character, then the payload. A 300-character payload, for example,
            ' gives 1 and 44.
            Dim sFrame As String = ChrW(129) & ChrW(126) & ChrW(Len(sJson) \ 256) & ChrW(Len(sJson) Mod 256) & sJson
            ' The receive handler is private, so reflection reaches it and feeds the frame
            ' straight in, without a socket.
            Dim oReceive As Reflection.MethodInfo = GetType(Device).GetMethod("m_EventsSession_AsyncText", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' The first read holds Len(sJson) characters, which is four short of the whole frame.
            ' The second read holds the last four.
            oReceive.Invoke(oHost.Device, {Left(sFrame, Len(sJson))})
            oReceive.Invoke(oHost.Device, {Mid(sFrame, Len(sJson) + 1)})
            ' After the two pieces are joined, the frame's properties become a searchable contact.
            ' An empty Who filter is refused with FAILURE.
            Assert.Equal("Cy Frame", oHost.Device.Search("", New dbFilter("Who", "Cy")).FirstEntity.Value("DisplayName"))
            Assert.Equal("FAILURE", oHost.Device.Search("", New dbFilter("Who", "")).Value("Result"))

            ' GetPeer answers for extension 201 on its own, while the list from GetPeers stays
            ' empty.
            Assert.Equal("Extension 201", oHost.Device.GetPeer("201").Value("Name"))
            Assert.Equal(0, oHost.Device.GetPeers().Count)
            Assert.Equal("Yes", CType(oHost.Device.GetProperty("CAPABILITIES"), dbPacket).Value("Configuration"))
            ' The CONFIGURATION property echoes the device's own Id.
            Assert.Equal(oHost.Device.Id, CType(oHost.Device.GetProperty("CONFIGURATION"), dbPacket).Value("Id"))
        End Using
    End Sub

    <Fact>
    Public Sub Stopping_the_phone_gives_offline()
        ' No location is needed here: stopping the phone side alone turns the device OFFLINE.
        Using oHost As New HostedDevice("", HostedDevice.Contacts)
            oHost.WaitForPeers()
            oHost.Phone.Stop()
            oHost.WaitFor("STATEUPDATE", "State", "OFFLINE")
        End Using
    End Sub

    <Fact>
    Public Sub The_licence_check_refuses_and_the_session_closes()
        ' Putting LocalUser before the contacts, on its own line, makes the licence check refuse.
        ' The device reports an ERROR with text, goes FAILED then OFFLINE and never READY, while
        ' the configured user is still reported.
        Using oHost As New HostedDevice("", HostedDevice.LocalUser & vbLf & HostedDevice.Contacts)
            Assert.NotEqual("", oHost.WaitFor("ERROR").Value("Text"))
            oHost.WaitFor("STATEUPDATE", "State", "FAILED")
            oHost.WaitFor("STATEUPDATE", "State", "OFFLINE")
            Assert.DoesNotContain(oHost.Events, Function(x) x.Value("Event") = "READY")
            Assert.Equal("sam.local@example.com", CType(oHost.Device.GetProperty("CONFIGURATION"), dbPacket).Value("User"))
        End Using
    End Sub

    <Fact>
    Public Sub A_local_user_without_a_service_user_is_missing()
        ' With the service user part cut from LocalUser, the device goes MISSING and raises no
        ' ERROR event.
        Using oHost As New HostedDevice("", Replace(HostedDevice.LocalUser, ";sam.local@example.com", "") & vbLf & HostedDevice.Contacts)
            oHost.WaitFor("STATEUPDATE", "State", "MISSING")
            Assert.DoesNotContain(oHost.Events, Function(x) x.Value("Event") = "ERROR")
        End Using
    End Sub

    <Fact>
    Public Sub The_web_service_licence_refuses()
        ' Under WEBSERVICE licensing, the server on port 5582 answers NO, and the device reports
        ' NOPERMISSION and then FAILED.
        Using oServer As New RefusingWebServer(5582, "NO")
            Using oHost As New HostedDevice("Ip=127.0.0.1:5582", HostedDevice.LocalUser, {"Licensing=WEBSERVICE"})
                Assert.Equal("NOPERMISSION", oHost.WaitFor("ERROR").Value("Text"))
                oHost.WaitFor("STATEUPDATE", "State", "FAILED")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub The_cloud_licence_refuses_a_disabled_user()
        Using oServer As New RefusingWebServer(5582, "DISABLED")
            ' The password is encoded before it goes into the settings text. Under cloud
            ' licensing, a DISABLED answer is reported as INVALIDUSER.
            Using oHost As New HostedDevice("Ip=http://127.0.0.1:5582&Password=" & EncodeText("secret"), HostedDevice.LocalUser, {"Licensing=BROADCLOUD"})
                Assert.Equal("INVALIDUSER", oHost.WaitFor("ERROR").Value("Text"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub A_service_pack_refused_over_OCI_allocates_no_licence()
        ' A listener on loopback port 2208 plays the OCI server. It reads one request line,
        ' answers with an ErrorResponse whose summary is "refused", and then closes the client.
        Dim oListener As New TcpListener(Net.IPAddress.Loopback, 2208)
        oListener.Start()
        Dim oServer As New Thread(Sub()
                                      Using oClient As TcpClient = oListener.AcceptTcpClient()
                                          Dim oReader As New StreamReader(oClient.GetStream())
                                          Dim sRequest As String = oReader.ReadLine()
                                          Dim bAnswer As Byte() = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0""?><BroadsoftDocument protocol=""OCI"" xmlns=""C"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""><command xsi:type=""c:ErrorResponse"" xmlns=""""><summary>refused</summary></command></BroadsoftDocument>" & vbLf)
                                          oClient.GetStream().Write(bAnswer, 0, bAnswer.Length)
                                      End Using
                                  End Sub)
        ' As a background thread, the server cannot keep the test process alive if no client ever
        ' connects.
        oServer.IsBackground = True
        oServer.Start()
        Try
            ' A refused service pack does not stop loading: the device still reaches READY and
            ' ONHOOK. The log records both the failure text and that no licence was allocated.
            Using oHost As New HostedDevice("Ip=127.0.0.1", HostedDevice.LocalUser, {"Licensing=SERVICEPACK"})
                oHost.WaitFor("READY")
                oHost.WaitFor("STATEUPDATE", "State", "ONHOOK")
                Dim xLog As dbPacket = oHost.Device.GetProperty("LOG")
                Assert.Contains(xLog.SubPackets(), Function(x) x.Value("Data") = "Authentication failed: refused")
                Assert.Contains(xLog.SubPackets(), Function(x) x.Value("Data") = "Licence: NONE")
            End Using
        Finally
            ' Stopping the listener in Finally frees port 2208 even when an assertion fails.
            oListener.Stop()
        End Try
    End Sub
End Class
