' Jobs 6, 7 and 9: the local and the cloud address book, and the contact window.
Imports CloudContacts

Public Class ContactTests

    ''' <summary>
    ''' Every contact made here shares the same company, town and email, so only the name and phone
    ''' vary. The town checks that fields beyond the name survive a save.
    ''' </summary>
    Private Shared Function NewContact(sName As String, sPhone As String) As dbPacket
        Return New dbPacket("Contact", "Contact=" & sName & "&Company=Acme&Telephone\Phone1=" & sPhone & "&Address\Main\Town=Leeds&Email=x@example.com")
    End Function

    <Fact>
    Public Sub The_local_address_book_saves_finds_and_deletes()
        Dim sId As String
        Using oHost As New HostedDevice(HostedDevice.Manchester, HostedDevice.Contacts)
            oHost.WaitForPeers()
            oHost.Device.Save("Contact", "", NewContact("Dora Ng", "0113 496 0001"))
            ' Save answers with the new Id, and a CONTACTUPDATE for that Id follows, carrying the
            ' name.
            sId = oHost.Device.Save("Contact", "", NewContact("Eve Ray", "01134960002")).Value("Id")
            Assert.Equal("Eve Ray", oHost.WaitFor("CONTACTUPDATE", "Id", sId).Value("Contact"))
            ' Only the Contact type can be saved this way; Message answers WRONGTYPE.
            Assert.Equal("WRONGTYPE", oHost.Device.Save("Message", "", NewContact("X", "1")).Value("ErrorCode"))

            oHost.Phone.RingIn("01134960002")
            oHost.WaitFor("CONNECTIONUPDATE", "State", "RINGING")
            ' Editing the contact behind a ringing call sends that call's update again with
            ' Refresh set to 1.
            Dim iSeen As Integer = oHost.EventCount()
            Dim xChanged As dbPacket = NewContact("Eve Ray-Smith", "01134960002")
            oHost.Device.Save("Contact", sId, xChanged)
            Assert.Equal("1", oHost.WaitFor("CONNECTIONUPDATE", "State", "RINGING", iSeen).Value("Refresh"))
            oHost.Device.Hangup("")
            oHost.WaitFor("STATEUPDATE", "State", "ONHOOK")
        End Using

        ' A second host, given no Contacts data, still reads the edited contact and its town, so
        ' the local book outlives the first host.
        Using oHost As New HostedDevice(HostedDevice.Manchester)
            Dim xContact As dbResult = oHost.Device.GetContactData("Contact", sId)
            Assert.Equal("Eve Ray-Smith", xContact.Value("Contact"))
            Assert.Equal("Leeds", xContact.Value("Address\Main\Town"))
            Assert.Equal("SUCCESS", oHost.Device.Delete("Contact", sId).Value("Result"))
            Assert.Equal(sId, oHost.WaitFor("CONTACTREMOVE").Value("Id"))
            ' Once deleted, the Id reads as NODATA.
            Assert.Equal("NODATA", oHost.Device.GetContactData("Contact", sId).Value("ErrorCode"))

            ' A contact file that cannot be written fails the change.
            Dim sFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Contacts.dat")
            ' Replacing Contacts.dat in the roaming application data folder with a directory of
            ' that name makes the file impossible to write. Save and Delete then answer
            ' NOTAVAILABLE and raise no events. The directory is removed afterwards.
            File.Delete(sFile)
            Directory.CreateDirectory(sFile)
            Dim iSeen As Integer = oHost.EventCount()
            Assert.Equal("NOTAVAILABLE", oHost.Device.Save("Contact", "", NewContact("Hal Roe", "1")).Value("ErrorCode"))
            Assert.Equal("NOTAVAILABLE", oHost.Device.Delete("Contact", sId).Value("ErrorCode"))
            Assert.Equal(iSeen, oHost.EventCount())
            Directory.Delete(sFile)
        End Using
    End Sub

    <Fact>
    Public Sub The_cloud_address_book_saves_reads_changes_and_deletes()
        ' The cloud server on port 5580 accepts user ann with password secret. The
        ' CloudContacts=partner option sends the address book to it.
        Dim oCloud As New CloudServer(5580, "ann", "secret")
        oCloud.Start()
        Try
            Using oHost As New HostedDevice("User=ann&Password=secret", Nothing, {"CloudContacts=partner"})
                Assert.Equal("SUCCESS", oHost.Device.Save("Contact", "", NewContact("Dora Ng", "0113 496 0001")).Value("Result"))
                Assert.Equal("SUCCESS", oHost.Device.Save("Contact", "", NewContact("Zoë Ray", "01134960002")).Value("Result"))
                ' Both saves reach the server, including a name with a non-ASCII letter.
                Assert.Equal(2, oCloud.Contacts.Count)

                ' The Id used from here on is the key under which the server stored the contact.
                Dim sId As String = oCloud.Contacts.First(Function(x) x.Value("name") = "Zoë Ray").Key
                Dim xContact As dbResult = oHost.Device.GetContactData("Contact", sId)
                Assert.Equal("Zoë Ray", xContact.Value("Contact"))
                Assert.Equal("01134960002", xContact.Value("Telephone\Phone1"))
                Assert.Equal("Leeds", xContact.Value("Address\Main\Town"))
                Assert.Equal("x@example.com", xContact.Value("Email"))

                ' Saving with an existing Id changes that record on the server instead of adding
                ' another.
                oHost.Device.Save("Contact", sId, NewContact("Eve Ray-Smith", "01134960002"))
                Assert.Equal("Eve Ray-Smith", oCloud.Contacts(sId)("name"))
                Assert.Equal("SUCCESS", oHost.Device.Delete("Contact", sId).Value("Result"))
                Assert.Equal("FAILURE", oHost.Device.GetContactData("Contact", sId).Value("Result"))
                ' After deletion, reading fails and a second delete answers NOROWS.
                Assert.Equal("NOROWS", oHost.Device.Delete("Contact", sId).Value("ErrorCode"))
            End Using

            ' With a wrong password the save fails, and the server's Unauthorized text comes back
            ' as the error. The server still holds only the one contact left from before.
            Using oHost As New HostedDevice("User=ann&Password=wrong", Nothing, {"CloudContacts=partner"})
                Dim xRefused As dbResult = oHost.Device.Save("Contact", "", NewContact("Fay", "1"))
                Assert.Equal("FAILURE", xRefused.Value("Result"))
                Assert.Equal("Unauthorized", xRefused.Value("Errors\Error"))
                Assert.Equal(1, oCloud.Contacts.Count)
            End Using
        Finally
            ' Stopping the server in Finally releases its port even when an assertion fails.
            oCloud.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Polls up to 50 times, 100 ms apart (about five seconds), and pumps the message loop each
    ''' time so the window can open. Throws if no window appears.
    ''' </summary>
    Private Shared Function OpenContactWindow() As frmContact
        For i As Integer = 1 To 50
            Application.DoEvents()
            Dim oForm As frmContact = Application.OpenForms.OfType(Of frmContact)().FirstOrDefault()
            If oForm IsNot Nothing Then Return oForm
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("No contact window")
    End Function

    <Fact>
    Public Sub The_contact_window_creates_and_shows_a_contact()
        Using oHost As New HostedDevice(HostedDevice.Manchester)
            ' The AREA: property looks up the location of a number. Attaching it as the Location
            ' sub-packet lets the new contact window fill in the town.
            Dim xCaller As dbPacket = CType(oHost.Device.GetProperty("AREA:01614960555"), dbPacket)
            Dim xValues As New dbPacket("Contact", "Tel=01614960555&DisplayTel=0161 4960555")
            xValues.SubPacket("Location") = xCaller
            Assert.Equal("SUCCESS", oHost.Device.DoAction("CreateContact", "", xValues).Value("Result"))
            Dim oForm As frmContact = OpenContactWindow()
            Assert.Equal("0161 4960555", oForm.Controls("txtPhone1").Text)
            Assert.Equal("Manchester", oForm.Controls("txtTown").Text)
            oForm.Controls("txtContact").Text = "Gus Hill"
            ' Clicking Save closes the window and raises CONTACTUPDATE with the new Id.
            oForm.Controls.OfType(Of Button)().First(Function(x) x.Text = "&Save").PerformClick()
            Dim sId As String = oHost.WaitFor("CONTACTUPDATE").Value("Id")
            Assert.Empty(Application.OpenForms.OfType(Of frmContact)())
            Assert.Equal("Gus Hill", oHost.Device.GetContactData("Contact", sId).Value("Contact"))

            Assert.Equal("SUCCESS", oHost.Device.DoAction("ShowContact", sId).Value("Result"))
            oForm = OpenContactWindow()
            Assert.Equal("Gus Hill", oForm.Controls("txtContact").Text)
            oForm.Close()
            ' ShowContact needs an Id and ShowPhone needs none; an unknown action answers
            ' COMMANDNOTSUPPORTED.
            Assert.Equal("MISSINGPARAMETER", oHost.Device.DoAction("ShowContact", "").Value("ErrorCode"))
            Assert.Equal("SUCCESS", oHost.Device.DoAction("ShowPhone", "").Value("Result"))
            Assert.Equal("COMMANDNOTSUPPORTED", oHost.Device.DoAction("Dance", "").Value("ErrorCode"))
        End Using
    End Sub
End Class
