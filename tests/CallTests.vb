' Jobs 3, 4 and 5: calls seen by the phone, call control, and the call history.
Public Class CallTests

    <Fact>
    Public Sub An_outgoing_call_rings_connects_holds_and_clears()
        ' Each test builds its own HostedDevice in a Using block, so the device and its phone side
        ' are disposed even when an assertion throws. WaitForPeers comes before any call is made.
        Using oHost As New HostedDevice(HostedDevice.Manchester, HostedDevice.Contacts)
            oHost.WaitForPeers()
            ' The number is dialled with spaces and the 0044 prefix, yet the StartCommunication
            ' request carries 01614960999. The Manchester location turns a UK international number
            ' into its national form. The trailing & in the expected text shows that the address
            ' ends there.
            Assert.Equal("SUCCESS", oHost.Device.MakeCall("0044 161 496 0999").Value("Result"))
            Assert.Contains("addr=01614960999&", oHost.Sent("StartCommunication"))

            ' WaitFor matches an event by its name and one field value. The id taken from the
            ' ringback update is used by every later call-control step and assertion in this test.
            Dim xRinging As dbPacket = oHost.WaitFor("CONNECTIONUPDATE", "State", "RINGBACK")
            Dim sId As String = xRinging.Value("ConnectionId")
            Assert.Equal("01614960999", xRinging.Value("Call\CalledContact\Tel"))
            Assert.Equal("Manchester", xRinging.Value("Call\CalledContact\Location\DisplayName"))
            ' Tel keeps the digits unbroken, while DisplayTel sets the 0161 area code apart from
            ' the local number.
            Assert.Equal("0161 4960999", xRinging.Value("Call\CalledContact\DisplayTel"))
            Dim xConnected As dbPacket = oHost.WaitFor("CONNECTIONUPDATE", "State", "CONNECTED")
            ' The CONNECTED update offers its actions as command strings. Hold must name this
            ' call, e.g. "Hold(,ConnectionId=1)" when the id is 1.
            Assert.Contains(xConnected.SubPacket("Actions").SubPackets("Action"), Function(x) x.Value("Action") = "Hold(,ConnectionId=" & sId & ")")
            oHost.WaitFor("STATEUPDATE", "State", "OFFHOOK")

            ' Connections are counted from 1: ConnectionIndex gives 1 for the only call, and
            ' GetConnection(1) returns that same call. GetConnectionId answers an empty string for
            ' a state that no call is in.
            Assert.Equal(1, oHost.Device.ConnectionsCount)
            Assert.Equal(1, oHost.Device.ConnectionIndex(sId))
            Assert.Equal(sId, oHost.Device.GetConnectionId("CONNECTED"))
            Assert.Equal("", oHost.Device.GetConnectionId("DISCONNECTED"))
            Assert.Equal("CONNECTED", oHost.Device.GetConnection(sId).State)
            Assert.Equal(sId, oHost.Device.GetConnection(1).Id)
            Assert.Equal(1, CType(oHost.Device.GetProperty("CONNECTIONS"), dbPacket).Count)

            ' EventCount marks how many events have arrived so far. Passing that mark to WaitFor
            ' keeps the waits below from matching the earlier CONNECTED and state updates.
            Dim iSeen As Integer = oHost.EventCount()
            oHost.Device.Hold(sId)
            oHost.WaitFor("STATEUPDATE", "State", "HELD", iSeen)
            ' While the call is held, the first action offered is Unhold.
            Assert.Equal("Unhold", oHost.WaitFor("CONNECTIONUPDATE", "State", "HELD", iSeen).Value("Actions\#1\Text"))
            iSeen = oHost.EventCount()
            oHost.Device.Unhold(sId)
            oHost.WaitFor("CONNECTIONUPDATE", "State", "CONNECTED", iSeen)
            ' DTMF answers PENDING rather than SUCCESS. The digits, including #, travel in the
            ' CallSendDtmf request.
            Assert.Equal("PENDING", oHost.Device.SendDTMF(sId, "12#").Value("Result"))
            Assert.Contains("dtmf=12#", oHost.Sent("CallSendDtmf"))
            ' Hanging up removes the connection, then the phone goes on hook and the connection
            ' count falls to zero.
            oHost.Device.Hangup(sId)
            oHost.WaitFor("CONNECTIONREMOVE", "ConnectionId", sId)
            oHost.WaitFor("STATEUPDATE", "State", "ONHOOK")
            Assert.Equal(0, oHost.Device.ConnectionsCount)
        End Using
    End Sub

    <Fact>
    Public Sub An_incoming_call_rings_and_is_answered_from_its_menu()
        Using oHost As New HostedDevice(HostedDevice.Manchester, HostedDevice.Contacts)
            oHost.WaitForPeers()
            ' The caller arrives in +44 form but is still matched to a contact from the Contacts
            ' data given to the host.
            oHost.Phone.RingIn("+441614960123")
            Dim xRinging As dbPacket = oHost.WaitFor("CONNECTIONUPDATE", "State", "RINGING")
            oHost.WaitFor("STATEUPDATE", "State", "RINGING")
            Assert.Equal("Ann Lee", xRinging.Value("Call\CallerContact\Name"))
            Assert.Equal("I", xRinging.Value("Direction"))
            ' The Answer command is taken from the ringing update's action menu rather than built
            ' by hand. The test therefore follows whatever command text the device offers.
            Dim sAnswer As String = xRinging.SubPacket("Actions").SubPackets("Action").First(Function(x) x.Value("Text") = "Answer").Value("Action")

            Assert.Equal("PENDING", oHost.Device.ConnectionCommand(sAnswer, "").Value("Result"))
            oHost.WaitFor("CONNECTIONUPDATE", "State", "CONNECTED")
            ' A command string can name connection 1 directly; an empty command is refused with
            ' FAILURE.
            oHost.Device.ConnectionCommand("Hangup(,ConnectionId=1)", "")
            oHost.WaitFor("STATEUPDATE", "State", "ONHOOK")
            Assert.Equal("FAILURE", oHost.Device.ConnectionCommand("", "").Value("Result"))
        End Using
    End Sub

    <Fact>
    Public Sub A_transfer_holds_the_call_dials_and_cancels_back()
        Using oHost As New HostedDevice(HostedDevice.Manchester, HostedDevice.Contacts)
            oHost.WaitForPeers()
            oHost.Phone.RingIn("02079460456")
            oHost.WaitFor("CONNECTIONUPDATE", "State", "RINGING")
            ' The asserts in this test rely on the incoming call being connection 2 and the
            ' consultation call it dials being connection 1.
            oHost.Device.Answer("2")
            oHost.WaitFor("CONNECTIONUPDATE", "State", "CONNECTED")
            ' SetupTransfer holds call 2 and dials 201. As an extension, 201 is sent without any
            ' prefix.
            oHost.Device.SetupTransfer("2", "201")
            oHost.WaitFor("CONNECTIONUPDATE", "State", "HELD")
            Assert.Contains("addr=201&", oHost.Sent("StartCommunication"))
            oHost.WaitFor("CONNECTIONUPDATE", "ConnectionId", "1")
            ' Cancelling removes consultation call 1, and call 2 returns to CONNECTED.
            oHost.Device.TransferCancel("2", "1")
            oHost.WaitFor("CONNECTIONREMOVE", "ConnectionId", "1")
            ' Starting the search three events back limits it to the updates that followed the
            ' cancel.
            Assert.Equal("CONNECTED", oHost.WaitFor("CONNECTIONUPDATE", "State", "CONNECTED", oHost.EventCount() - 3).Value("State"))

            Dim iSeen As Integer = oHost.EventCount()
            oHost.Phone.RingIn("01134960002")
            Dim sNext As String = oHost.WaitFor("CONNECTIONUPDATE", "State", "RINGING", iSeen).Value("ConnectionId")
            ' The 1.2-second pause falls between ringing and answering. DurationTotal must already
            ' be at least 1 on connecting, so it counts from ringing; the upper bound of 60 allows
            ' for slow runs.
            Thread.Sleep(1200)
            oHost.Device.Answer(sNext)
            Assert.InRange(CInt(oHost.WaitFor("CONNECTIONUPDATE", "State", "CONNECTED", iSeen).Value("Call\DurationTotal")), 1, 60)
            oHost.Device.Hangup(sNext)
            ' Both remaining calls must be cleared before the phone reports ONHOOK.
            oHost.Device.Hangup("2")
            oHost.WaitFor("STATEUPDATE", "State", "ONHOOK")
        End Using
    End Sub

    <Fact>
    Public Sub A_call_longer_than_two_seconds_is_written_to_the_history()
        Using oHost As New HostedDevice(HostedDevice.Manchester, HostedDevice.Contacts)
            oHost.WaitForPeers()
            ' The contact is saved first so that the history row written later can carry its name.
            Dim xContact As New dbPacket("Contact", "Contact=Bob Stone&Telephone\Phone1=02079460456")
            oHost.Device.Save("Contact", "", xContact)
            oHost.Phone.RingIn("02079460456")
            oHost.WaitFor("CONNECTIONUPDATE", "State", "RINGING")
            ' A call that ends while still ringing produces no CONNECTIONCOMPLETE, so nothing is
            ' written to the history.
            oHost.Phone.EndCall()
            oHost.WaitFor("CONNECTIONREMOVE")
            Assert.DoesNotContain(oHost.Events, Function(x) x.Value("Event") = "CONNECTIONCOMPLETE")

            Dim iSeen As Integer = oHost.EventCount()
            oHost.Phone.RingIn("02079460456")
            oHost.WaitFor("CONNECTIONUPDATE", "State", "RINGING", iSeen)
            oHost.Device.Answer("")
            ' About 3.2 seconds of talk is more than the two seconds in the test name, so this
            ' call is recorded.
            Thread.Sleep(3200)
            oHost.Device.Hangup("")
            Dim xComplete As dbPacket = oHost.WaitFor("CONNECTIONCOMPLETE")
            Assert.Equal("02079460456", xComplete.Value("CallHistory\CallerTel"))

            ' GetCalls takes a filter, the rows per page and the page number. Fifty-row pages put
            ' the single call on page 1 and leave page 2 empty.
            Dim xCalls As dbResult = oHost.Device.GetCalls(Nothing, 50, 1)
            Assert.Equal("SUCCESS", xCalls.Value("Result"))
            Assert.Single(xCalls.Entities)
            Assert.Equal("Bob Stone", xCalls.FirstEntity.Value("CallerContact\Name"))
            Assert.Equal("I", xCalls.FirstEntity.Value("Direction"))
            Assert.Empty(oHost.Device.GetCalls(Nothing, 50, 2).Entities)

            ' Pages hold as many rows as asked for: with the newest first, page 2 of one-row pages
            ' is the first call.
            iSeen = oHost.EventCount()
            oHost.Phone.RingIn("01134960002")
            oHost.WaitFor("CONNECTIONUPDATE", "State", "RINGING", iSeen)
            oHost.Device.Answer("")
            Thread.Sleep(3200)
            oHost.Device.Hangup("")
            ' An empty field and value let the wait match any CONNECTIONCOMPLETE after the mark.
            oHost.WaitFor("CONNECTIONCOMPLETE", "", "", iSeen)
            Assert.Equal("02079460456", oHost.Device.GetCalls(Nothing, 1, 2).FirstEntity.Value("CallHistory\CallerTel"))
        End Using
    End Sub

    <Fact>
    Public Sub Call_history_needs_its_database()
        ' A Device made without a host has no database session, so the call history answers
        ' NOSESSION.
        Dim oDevice As New Device()
        Assert.Equal("NOSESSION", oDevice.GetCalls(Nothing, 50, 1).Value("ErrorCode"))
    End Sub

    <Fact>
    Public Sub Numbers_are_dialled_by_the_location_rules()
        ' TrunkAccess=9 puts a 9 in front of each external number. 00441614960999 drops the UK
        ' code to 01614960999, giving 901614960999, while 001614960999 keeps its 00. In +33 (0)1
        ' 42 68 53 00 the spaces, brackets and (0) are dropped, giving 0033142685300, then the 9
        ' is added. The extension 201 and the code *21# pass through unchanged.
        Using oHost As New HostedDevice(HostedDevice.Manchester & "&TrunkAccess=9")
            Assert.Equal("901614960999", oHost.Device.ExternalNo("00441614960999"))
            Assert.Equal("9001614960999", oHost.Device.ExternalNo("001614960999"))
            Assert.Equal("90033142685300", oHost.Device.ExternalNo("+33 (0)1 42 68 53 00"))
            Assert.Equal("201", oHost.Device.ExternalNo("201"))
            Assert.Equal("*21#", oHost.Device.ExternalNo("*21#"))
            ' An empty number cannot be dialled and answers NODESTINATION.
            Assert.Equal("NODESTINATION", oHost.Device.MakeCall("").Value("ErrorCode"))
        End Using
    End Sub
End Class
