' Jobs 10 to 13: the configuration dialog, properties and pictures, location and numbers, and
' the commands the device does not support.
Public Class PropertyTests

    ''' <summary>Waits for the open form of that type (other than the one given) and runs the steps on its thread.</summary>
    Private Shared Sub OnForm(Of T As Form)(oSteps As Action(Of T), Optional oNotThis As Form = Nothing)
        ' The search runs on a background thread so the caller can go on to open the form. The
        ' steps run through Invoke on the form's own thread, which needs the handle to exist
        ' first. After 100 tries, 100 ms apart, it gives up without error.
        Dim oThread As New Thread(Sub()
                                      For i As Integer = 1 To 100
                                          ' oNotThis lets a test pass over a form it opened itself
                                          ' and wait for a different window.
                                          Dim oForm As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x IsNot oNotThis)
                                          If oForm IsNot Nothing AndAlso oForm.IsHandleCreated Then oForm.Invoke(Sub() oSteps(oForm)) : Exit Sub
                                          Thread.Sleep(100)
                                      Next
                                  End Sub)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    ''' <summary>How many files this process holds open on Areas.lib.</summary>
    Private Shared Function OpenAreaFiles() As Integer
        ' Lists this process's file descriptors under /proc with ls -l and counts the link targets
        ' that name Areas.lib. Splitting on the name gives one piece more than there are matches:
        ' two matches give three pieces and a count of 2.
        Dim oList As New Diagnostics.ProcessStartInfo("ls", "-l /proc/" & Diagnostics.Process.GetCurrentProcess().Id & "/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Return Diagnostics.Process.Start(oList).StandardOutput.ReadToEnd().Split({"Areas.lib"}, StringSplitOptions.None).Length - 1
    End Function

    Private Shared Function Find(Of T As Control)(oForm As Form, sName As String) As T
        ' Searches nested containers too, and throws if no control has that name.
        Return CType(oForm.Controls.Find(sName, True).First(), T)
    End Function

    <Fact>
    Public Sub Configure_takes_the_chosen_location_and_Cancel_keeps_the_old()
        Using oHost As New HostedDevice(HostedDevice.Manchester)
            Dim xConfig As New dbPacket("Configuration", "LocationAreaId=2")
            Dim sShown As String = ""
            ' The form steps are queued before Configure is called, because Configure does not
            ' return until the dialog closes. The background thread reads the shown values, picks
            ' France and Paris, and presses OK.
            OnForm(Of frmConfig)(Sub(oForm)
                                     Dim oCountry As ComboBox = Find(Of ComboBox)(oForm, "locCountry")
                                     sShown = oCountry.Text & "|" & Find(Of ComboBox)(oForm, "locArea").Text & "|" & Find(Of Button)(oForm, "licSetRelease").Enabled
                                     SetComboText(oCountry, "33 - France")
                                     SetComboText(Find(Of ComboBox)(oForm, "locArea"), "01 - Paris")
                                     Find(Of Button)(oForm, "btnOK").PerformClick()
                                 End Sub)
            Dim xResult As dbPacket = oHost.Device.Configure(xConfig).Packet
            ' The dialog opens on the current United Kingdom and Manchester location, with the
            ' register button disabled.
            Assert.Equal("44 - United Kingdom|0161 - Manchester|False", sShown)
            Assert.Equal("33", xResult.Value("LocationCountry"))
            Assert.Equal("01", xResult.Value("LocationArea"))
            ' Choosing France and Paris gives country 33 and area 01, with access codes 00 and 0.
            Assert.Equal("00", xResult.Value("InternationalAccess"))
            Assert.Equal("0", xResult.Value("StdAccess"))
            ' LocationAreaId is the Id of the Paris entry in the AREAS list for the chosen
            ' country.
            Assert.Equal(CStr(CType(oHost.Device.GetProperty("AREAS:" & xResult.Value("LocationCountryId")), dbPacket).SubPackets().First(Function(x) x.Value("Name").EndsWith("Paris")).Id), xResult.Value("LocationAreaId"))

            Dim xKept As New dbPacket("Configuration", "LocationAreaId=2")
            OnForm(Of frmConfig)(Sub(oForm)
                                     SetComboText(Find(Of ComboBox)(oForm, "locCountry"), "33 - France")
                                     Find(Of Button)(oForm, "btnCancel").PerformClick()
                                 End Sub)
            ' After Cancel, the packet comes back exactly as it was passed in.
            Assert.Equal("<Configuration><LocationAreaId>2</LocationAreaId></Configuration>", oHost.Device.Configure(xKept).Packet.OuterXml)
        End Using
    End Sub

    <Fact>
    Public Sub Register_asks_the_licensing_service_and_is_refused()
        ' The server on port 5581 answers any request with this SOAP reply, which carries a
        ' refusal reason.
        Dim sRefusal As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><GetDetailsXmlResponse xmlns=""http://soap.licensing.example/broadsoftlicensing/""><GetDetailsXmlResult><Details xmlns=""""><Reason>Serial number not valid</Reason></Details></GetDetailsXmlResult></GetDetailsXmlResponse></soap:Body></soap:Envelope>"
        Using oServer As New RefusingWebServer(5581, sRefusal)
            Using oHost As New HostedDevice(HostedDevice.Manchester)
                ' CONFIGURATION1 returns a ConfigControl bound to this device. Hosting it in a
                ' plain form lets the test drive it without the full dialog.
                Dim oControl As ConfigControl = oHost.Device.GetProperty("CONFIGURATION1")
                Assert.Same(oHost.Device, oControl.m_Device)
                Dim oForm As New Form()
                oForm.Controls.Add(oControl)
                oForm.Show()
                oControl.SetValues(New dbPacket("Configuration"))
                Dim oRegister As Button = Find(Of Button)(oForm, "licSetRelease")
                ' Entering a serial number enables the register button.
                Find(Of TextBox)(oForm, "licSerial").Text = "K7QX-22MB"
                Assert.True(oRegister.Enabled)
                Dim bClosed As Boolean = False
                ' The refusal appears in another window. OnForm closes it, passing over the test's
                ' own form, and sets bClosed so that the loop below stops.
                OnForm(Of Form)(Sub(oBox)
                                    oBox.Close()
                                    bClosed = True
                                End Sub, oForm)
                oRegister.PerformClick()
                ' Pumping messages keeps this thread free to handle the server's answer and show
                ' that window.
                For i As Integer = 1 To 100
                    If bClosed Then Exit For
                    Application.DoEvents()
                    Thread.Sleep(100)
                Next
                Application.DoEvents()
                ' Exactly one request reaches the server. The button keeps its REGISTER tag, the
                ' serial stays editable, and no default value is found under the class key.
                Assert.Equal(1, oServer.Requests)
                Assert.Equal("REGISTER", oRegister.Tag)
                Assert.True(Find(Of TextBox)(oForm, "licSerial").Enabled)
                Assert.Equal("", CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.1", "", "")))
                oForm.Close()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Properties_give_the_locations_lists_and_names()
        Using oHost As New HostedDevice(HostedDevice.Manchester)
            ' Both lists close their database.
            Dim iOpen As Integer = OpenAreaFiles()
            Dim xCountries As dbPacket = oHost.Device.GetProperty("COUNTRIES")
            Dim xUk As dbPacket = xCountries.SubPackets().First(Function(x) x.Value("Name") = "44 - United Kingdom")
            Dim xAreas As dbPacket = oHost.Device.GetProperty("AREAS:" & xUk.Id)
            ' Area names join the country code to the area digits without their leading 0, so 44
            ' and 161 give "44161 - Manchester". Mobile ranges are left out of the list.
            Assert.Contains(xAreas.SubPackets(), Function(x) x.Value("Name") = "44161 - Manchester")
            Assert.Equal(iOpen, OpenAreaFiles())
            Assert.DoesNotContain(xAreas.SubPackets(), Function(x) x.Value("Name").EndsWith("Mobile"))
            Assert.Equal("London", CType(oHost.Device.GetProperty("AREA:02079460456"), dbPacket).Value("Area\Name"))
            Assert.Equal("0161", CType(oHost.Device.GetProperty("LOCATION"), dbPacket).Value("LocationArea"))
            Assert.Equal("Configuration1", CType(oHost.Device.GetProperty("CONFIGURATIONCONTROLS"), dbPacket).Value("Page1\Id"))
            Assert.Equal("Extension", CType(oHost.Device.GetProperty("PEERTYPES"), dbPacket).Value("PeerType1\Name"))
            Assert.Equal("devMELMEFEN.Device", oHost.Device.GetProperty("SHORTNAME"))
            Assert.Equal("MELMEFEN device", oHost.Device.GetProperty("NAME"))
            ' DATA reports the device's current State.
            Assert.Equal(oHost.Device.State, CType(oHost.Device.GetProperty("DATA"), dbPacket).Value("State"))
            Assert.Contains(CType(oHost.Device.GetProperty("LOG"), dbPacket).SubPackets(), Function(x) x.Value("Data") = "Loading areas")
            Assert.NotNull(oHost.Device.GetPicture("Icon"))
            Assert.NotNull(oHost.Device.GetPicture("Call"))
        End Using
    End Sub

    <Fact>
    Public Sub A_missing_second_branding_falls_back_to_the_first()
        Dim oDevice As New Device()
        ' With the second branding set to BRANDNONE, the registry key comes from the first
        ' branding's display name with its space removed: My Phone gives MyPhone.
        oDevice.SetProperty("BRANDING", New Branding("Default", "ApplicationDisplayName=My Phone"))
        oDevice.SetProperty("BRANDING2", New Branding("BRANDNONE"))
        Assert.Equal("HKEY_CURRENT_USER\Software\MyPhone", oDevice.RegistryKey())
    End Sub

    <Fact>
    Public Sub External_numbers_get_their_location_and_destinations_are_validated()
        Using oHost As New HostedDevice(HostedDevice.Manchester)
            ' FirstAddContact fills the caller and called contacts under Call from CallerTel and
            ' CalledTel. The French number is marked external, shown with +33 and named after its
            ' country. Extension 201 gets no location and is shown as dialled.
            Dim xCall As New dbPacket("Packet", "CallerTel=0033142685300&CalledTel=201")
            oHost.Device.FirstAddContact(xCall, "Caller")
            oHost.Device.FirstAddContact(xCall, "Called")
            Assert.Equal("1", xCall.Value("Call\CallerContact\External"))
            Assert.StartsWith("+33", xCall.Value("Call\CallerContact\DisplayTel"))
            Assert.Contains("France", xCall.Value("Call\CallerContact\Name"))
            Assert.False(xCall.HasSubPacket("Call\CalledContact\Location"))
            Assert.Equal("201", xCall.Value("Call\CalledContact\DisplayTel"))

            ' ValidateDestination returns a ValidationResult, cast here to Integer. An empty
            ' destination gives 0, an email address or a full national number gives 4, and an
            ' extension gives 6. An incomplete number is Ignored.
            Assert.Equal(0, CInt(oHost.Device.ValidateDestination("", False)))
            Assert.Equal(4, CInt(oHost.Device.ValidateDestination("ann@example.com", False)))
            Assert.Equal(6, CInt(oHost.Device.ValidateDestination("201", False)))
            Assert.Equal(4, CInt(oHost.Device.ValidateDestination("01614960123", False)))
            Assert.Equal(Interfaces.ValidationResult.Ignored, oHost.Device.ValidateDestination("0161 496", False))
        End Using
    End Sub

    <Fact>
    Public Sub Unsupported_commands_answer_COMMANDNOTSUPPORTED()
        Dim oDevice As New Device()
        ' A bare Device that was never loaded answers COMMANDNOTSUPPORTED to each of these agent,
        ' pickup, recording, voicemail, conference, message, peer and cache calls. Unload still
        ' succeeds afterwards.
        Dim xResults As dbResult() = {oDevice.AgentLogin("1", "2", "3"), oDevice.AgentLogout("1", "2"), oDevice.AgentChangeState("1", "READY"),
            oDevice.Pickup("201"), oDevice.Deflect("1", "202"), oDevice.RecordStart("1", "f"), oDevice.RecordStop("1"), oDevice.RecordSuspend("1"),
            oDevice.RecordResume("1"), oDevice.TransferVM("1", "2"), oDevice.ConferenceComplete("1", "2"), oDevice.GetMessages(Nothing, 10),
            oDevice.GetThreads(Nothing, 10), oDevice.SendMessage("201", Nothing), oDevice.SetRead("Message", "1", True), oDevice.UnmonitorPeer("201"),
            oDevice.AcceptPeer("201", True), oDevice.RequestPeer("201", ""), oDevice.CacheStart("Contact")}
        Assert.All(xResults, Sub(x) Assert.Equal("COMMANDNOTSUPPORTED", x.Value("ErrorCode")))
        Assert.Equal("SUCCESS", oDevice.Unload().Value("Result"))
    End Sub
End Class
