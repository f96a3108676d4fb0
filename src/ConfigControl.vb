Imports UCClient
Imports UCClient.Interfaces
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Web.Services
Imports System.Threading
Imports devMELMEFEN.BroadworksReg
Imports System.Xml
Imports System.Data.OleDb

''' <summary>
''' Collects a location (country and area) and the licensing state for a device configuration form.
''' SetValues loads countries from a local Access database through InitLocation, restores saved
''' selections from a dbPacket, then calls SetValuesLic to read the stored serial from the current
''' user's registry; GetValues writes the chosen country and area back into that same packet.
''' Picking a country refills the area combo over the same open connection. Registration calls a web
''' service on a thread-pool thread and hands the reply back through BeginInvoke to
''' LicenseWebResult, which writes registry values and calls SetLicense to fix the parent form's
''' mode combo. Every method reports errors through DealError and resumes at the next statement.
''' </summary>
Public Class ConfigControl

    ''' <summary>
    ''' Must be assigned before SetValues, because the branding lookup, the licensing dialogs and
    ''' SetLicense all dereference it.
    ''' </summary>
    Public m_Device As Device = Nothing
    ''' <summary>
    ''' GetValues writes into this same object and returns it, so the packet passed to SetValues is
    ''' changed in place.
    ''' </summary>
    Private m_Config As New dbPacket
    Private gLocPath As String
    ''' <summary>
    ''' Replaced and opened by InitLocation and then kept open; the country change handler queries
    ''' through it, so InitLocation has to run before any country is selected.
    ''' </summary>
    Private gLocConn As New OleDb.OleDbConnection
    Private m_Equipment As IEquipment = Nothing

    ''' <summary>
    ''' Overwritten in SetValuesLic with twelve characters of a registry value; LicenseWeb sends it
    ''' and LicenseWebResult hashes it into the stored key.
    ''' </summary>
    Private m_SiteId As String = GetGuid(False)

    Public Function GetValues() As dbPacket
        On Error GoTo EH
        With m_Config
            ' Country fields are written only when a country is selected; otherwise the values
            ' already in the packet stay.
            If Not (locCountry.SelectedItem Is Nothing) Then
                m_Config.Value("LocationCountryId", True) = locCountry.SelectedItem.Id
                ' Keeps the text up to the first space, so "44 - United Kingdom" gives "44"; the
                ' appended space lets a text without spaces stay whole, e.g. "44" → InStr("44 ", "
                ' ") = 3 → first 2 characters.
                m_Config.Value("LocationCountry", True) = Mid(locCountry.Text, 1, InStr(locCountry.Text & " ", " ") - 1)
                m_Config.Value("InternationalAccess", True) = CType(locCountry.SelectedItem, clsLocation).InternationalAccess
                m_Config.Value("StdAccess", True) = CType(locCountry.SelectedItem, clsLocation).StdAccess
            End If
            If Not (locArea.SelectedItem Is Nothing) Then
                m_Config.Value("LocationAreaId", True) = locArea.SelectedItem.Id
                m_Config.Value("LocationArea", True) = Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)
            End If
            ' Written even with no area selected, so typed area text still counts; an empty area
            ' text gives "" because InStr(" ", " ") = 1.
            m_Config.Value("Location", True) = Mid(locArea.Text, 1, InStr(locArea.Text & " ", " ") - 1)
        End With
        Return m_Config
' Resume Next skips only the failing assignment, so the packet is still returned.
EH:
        DealError(Err.Description & " @ devEquipment.ConfigControl_GetValues")
Resume Next
    End Function

    Public Sub SetValues(_Config As dbPacket)
        On Error GoTo EH
        ' Translation runs first so the texts set further down are not overwritten by it.
        If Not (m_Translate Is Nothing) Then m_Translate.TranslateComponent(Me)
        ' Placing the picture inside the serial textbox makes (90, 2) relative to that box.
        picSerialValid.Parent = licSerial
        picSerialValid.Location = New Point(90, 2)
        m_Config = _Config
        ' A Nothing packet becomes an empty one so the reads below return their defaults.
        If m_Config Is Nothing Then m_Config = New dbPacket

        ' Session-only mode shrinks the control to 205 pixels and skips the location lists, but
        ' licensing is still set up below.
        If IsTrue(m_Config.Value("SessionOnly", Nothing)) Then
            Me.Height = 205
        Else
            InitLocation()

            '---------------------------------------------------

            Dim ss As String
            ' A branded country overrides the saved one and locks the combo.
            If Len(m_Device.m_Branding2.GetText("Country", "")) > 0 Then
                SetComboText(locCountry, m_Device.m_Branding2.GetText("Country", ""))
                locCountry.Enabled = False
            Else
                ss = m_Config.Value("LocationCountryId", Nothing)
                If Len(ss) > 0 Then SetComboId(locCountry, ss)
                ' Falls back to this entry when no id was saved or the saved id matched no item.
                If locCountry.SelectedIndex = -1 Then SetComboText(locCountry, "44 - United Kingdom")
            End If

            ' Restored after the country so the area is chosen against the selected country's area
            ' list.
            ss = m_Config.Value("LocationAreaId", Nothing)
            If Len(ss) > 0 Then SetComboId(locArea, ss)
        End If

        SetValuesLic()
        Exit Sub
EH:
        DealError(Err.Description & " @ devEquipment.ConfigControl_SetValues")
Resume Next
    End Sub

    Private Sub locCountry_SelectedValueChanged(sender As Object, e As EventArgs) Handles locCountry.SelectedValueChanged

        On Error GoTo EH

        Dim dCmd As OleDbCommand
        Dim rLoc As OleDbDataReader
        Dim l As clsLocation
        Dim n As clsLocation

        n = locCountry.SelectedItem

        ' Joins Area to Country on the selected country's integer Id, drops non-geographic areas
        ' and sorts by name.
        dCmd = New OleDbCommand("SELECT Area.* FROM Area inner join Country on Area.CountryId=Country.Id where Country.Id=" & n.Id & " and not NonGeographic order by Area.Name", gLocConn)
        rLoc = dCmd.ExecuteReader
        If rLoc Is Nothing Then Exit Sub
        ' Both combos stay disabled while loading because DoEvents below lets other UI events run
        ' mid-fill.
        locArea.Enabled = False
        locCountry.Enabled = False
        ' The current area text is kept in s and put back after the reload, so the user's area
        ' survives as text.
        Dim s As String = locArea.Text
        locArea.Text = "..."
        locArea.Text = StripLocationPrefix("Please wait", False, "", "") & "..."
        locArea.Items.Clear()

        Dim i As Integer
        While rLoc.Read
            l = New clsLocation
            l.Id = rLoc("Id")
            ' Swaps the country-code start of the area code for the country's trunk prefix: Code
            ' "44", Prefix "0", area code "44161" → Mid from position 3 = "161" → "0161".
            l.Code = n.Prefix & Mid(rLoc("Code"), (Len(n.Code) + 1))
            l.Name = rLoc("Name")
            locArea.Items.Add(l)
            i = i + 1
            ' Every 10th row lets the UI repaint during long area lists.
            If i Mod 10 = 0 Then Application.DoEvents()
        End While
        rLoc.Close()
        locArea.Enabled = True
        locCountry.Enabled = True
        locArea.Text = s
        Exit Sub
EH:
        DealError(Err.Description & "  @  locCountry_SelectedValueChanged")
Resume Next
    End Sub

    Public Sub InitLocation()
        On Error GoTo EH

        Dim dCmd As OleDbCommand
        Dim rLoc As OleDbDataReader

        ' Areas.lib is expected beside the executable.
        gLocPath = My.Application.Info.DirectoryPath & "\"

        gLocConn = New OleDbConnection
        ' Jet 4.0 has only a 32-bit provider, so 64-bit processes need the ACE provider.
        If Environment.Is64BitProcess Then gLocConn.ConnectionString = "Provider=Microsoft.Ace.Oledb.12.0;Data source=" & gLocPath & "Areas.lib" Else gLocConn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & gLocPath & "Areas.lib"
        gLocConn.Open()

        dCmd = New OleDbCommand("SELECT * FROM Country order by name", gLocConn)
        rLoc = dCmd.ExecuteReader
        If rLoc Is Nothing Then Exit Sub

        Dim l As clsLocation

        While rLoc.Read
            l = New clsLocation
            l.Id = rLoc("Id")
            ' Appending "" turns DBNull fields into empty strings.
            l.Name = rLoc("Name") & ""
            l.Code = rLoc("Code") & ""
            ' StdAccess "1" gives an empty prefix; any other value, e.g. "0", becomes the prefix
            ' used when building area codes.
            l.Prefix = IIf(rLoc("StdAccess") & "" <> "1", rLoc("StdAccess") & "", "")
            l.InternationalAccess = rLoc("InternationalAccess") & ""
            l.StdAccess = rLoc("StdAccess") & ""
            locCountry.Items.Add(l)
        End While
        rLoc.Close()

        Exit Sub
EH:
        DealError(Err.Description & "  @  InitLocation")
Resume Next
    End Sub
    ''' <summary>
    ''' List item for both combos; ToString yields "Code - Name", the text GetValues cuts at the
    ''' first space to get the code back.
    ''' </summary>
    Public Class clsLocation
        Public Id As Integer
        Public Code As String
        Public Name As String
        Public Prefix As String
        Public InternationalAccess As String
        Public StdAccess As String
        Public Overrides Function ToString() As String
            Return Code & " - " & Name
        End Function
    End Class

#Region "Licensing"
    '============================================================================================================================================================================================
    ' startup
    '============================================================================================================================================================================================
    Public Sub SetValuesLic()
        On Error GoTo EH

        My.Computer.Registry.ClassesRoot.OpenSubKey("GnvHelper")
        ' Reads the default value of the GnvHelper key, with a fresh GUID as the default when it
        ' is missing.
        m_SiteId = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\GnvHelper", "", GetGuid(False))
        ' Keeps twelve characters from fixed positions; ValidateLicense repeats exactly this
        ' selection, so both work with the same site id.
        m_SiteId = Mid(m_SiteId, 2, 1) & Mid(m_SiteId, 4, 1) & Mid(m_SiteId, 6, 1) & Mid(m_SiteId, 8, 1) & Mid(m_SiteId, 10, 1) & Mid(m_SiteId, 12, 1) & Mid(m_SiteId, 15, 1) & Mid(m_SiteId, 16, 1) & Mid(m_SiteId, 18, 1) & Mid(m_SiteId, 20, 1) & Mid(m_SiteId, 22, 1) & Mid(m_SiteId, 25, 1)

        Dim ss As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\h3file", "", GetGuid(False))
        ' Positions 2,4,6,8,10,12,15,16,18,20 are where LicenseWebResult places the ten serial
        ' characters, so this recovers the serial; an empty stored value yields "".
        licSerial.Text = Mid(ss, 2, 1) & Mid(ss, 4, 1) & Mid(ss, 6, 1) & Mid(ss, 8, 1) & Mid(ss, 10, 1) & Mid(ss, 12, 1) & Mid(ss, 15, 1) & Mid(ss, 16, 1) & Mid(ss, 18, 1) & Mid(ss, 20, 1)
        ' Ten characters means a serial is already stored, so the button offers release; anything
        ' else offers registration.
        If Len(licSerial.Text) = 10 Then licSetRelease.Tag = "RELEASE" Else licSetRelease.Tag = "REGISTER"
        lic_TextChanged(Nothing, Nothing)
        SetLicense()
        Exit Sub
EH:
        DealError(Err.Description & "  @  SetValuesLic")
Resume Next
    End Sub
    Private Sub lic_TextChanged(sender As Object, e As EventArgs) Handles licSerial.TextChanged
        On Error GoTo EH
        ' Weighted sum of each character's 1-based index in the 35-symbol alphabet (odd positions
        ' ×1, positions 2, 4, 6 ×3; unknown characters add 0), reduced to 1–35: "11111111" gives
        ' 4×1 + 3×3 = 13 → 14.
        If Len(Trim(licSerial.Text)) = 8 Then
            Dim n As Integer = InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 1, 1), vbTextCompare)
            n += InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 2, 1), vbTextCompare) * 3
            n += InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 3, 1), vbTextCompare)
            n += InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 4, 1), vbTextCompare) * 3
            n += InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 5, 1), vbTextCompare)
            n += InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 6, 1), vbTextCompare) * 3
            n += InStr("123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(licSerial.Text, 7, 1), vbTextCompare)
            n = (n Mod 35) + 1

        Else
            ' Any length other than 8 clears the validity image.
            picSerialValid.Image = Nothing
        End If

        ' In register mode the button is enabled only when some serial text is present.
        If licSetRelease.Tag = "REGISTER" Then
            licSerial.Enabled = True
            licSetRelease.Enabled = Len(licSerial.Text) > 0
        Else
            ' In release mode the serial box is locked and the validity picture hidden.
            licSetRelease.Text = "&Release"
            licSetRelease.Image = My.Resources.Unlicense16
            picSerialValid.Visible = False
            licSerial.Enabled = False
        End If
        Exit Sub
EH:
        DealError(Err.Description & "  @  btnLic_Click")
Resume Next
    End Sub
    Private Sub licSetRelease_Click(sender As Object, e As EventArgs) Handles licSetRelease.Click
        On Error GoTo EH
        Select Case UCase(licSetRelease.Tag)
            Case "RELEASE"
                ' Any answer other than OK leaves everything unchanged.
                If MsgBox(m_Device.QT("Are you sure that you want to release this serial number? This action cannot be reversed.", False, "", ""), vbQuestion + vbOKCancel + vbDefaultButton2 + vbCritical, m_Device.QT("Registration", False, "", "")) <> vbOK Then Exit Sub
                Dim v As New dbValues
                ' The release code is six hex digits from Rnd, left-padded with zeros: Hex "A3F" →
                ' "000000A3F" → "000A3F".
                MsgBox(m_Device.QT("Your serial number is:", False, "", "") & " " & licSerial.Text & ControlChars.NewLine & m_Device.QT("Your release code is:", False, "", "") & " " & Microsoft.VisualBasic.Right("000000" & Hex(Rnd() * 16777215), 6) & ControlChars.NewLine & ControlChars.NewLine & m_Device.QT("You must make a note of these two values if you want to register this serial number again.", False, "", ""), MsgBoxStyle.OkOnly, m_Device.QT("Registration", False, "", ""))
                licSetRelease.Tag = "REGISTER"
                licSetRelease.Text = m_Device.QT("&Register", True, "", "")
                licSerial.Text = ""
                licSerial.Enabled = True
                ' Clearing both values means SetValuesLic later reads an empty serial (register
                ' mode) and SetLicense finds no mode letter.
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\h3file", "", "")
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.1", "", "")
                SetLicense()
            Case "REGISTER"
                Dim v As New dbValues
                ' Trimmed and stripped of dashes before sending, so "ABCDE-FGHIJ" becomes
                ' "ABCDEFGHIJ".
                licSerial.Text = Replace(Trim(licSerial.Text), "-", "")
                v.Value("Serial", Nothing) = licSerial.Text
                ' Stays disabled until LicenseWebResult resets the state and calls
                ' lic_TextChanged.
                licSetRelease.Enabled = False
                licSetRelease.Text = m_Device.QT("Please wait", False, "", "") & "..."
                ' The web call runs on the thread pool so the form stays responsive; the dbValues
                ' travels as the work item's state.
                Threading.ThreadPool.QueueUserWorkItem(AddressOf LicenseWeb, v)
        End Select
        Exit Sub
EH:
        DealError(Err.Description & "  @  licRelease_Click")
Resume Next
    End Sub
    ''' <summary>
    ''' Runs on a worker thread, so it touches no controls and passes its result back through
    ''' BeginInvoke.
    ''' </summary>
    Public Sub LicenseWeb(state As Object)
        On Error GoTo EH
        Dim wsXml As New devMELMEFEN.BroadworksReg.LicensingService()
        Dim xVals As dbValues = state
        Dim xmlResponse As XmlElement = wsXml.GetDetailsXml(xVals.Value("Serial", Nothing), m_SiteId)
        ' Merging the reply into the same values makes its Reason field available for the
        ' classification below.
        xVals.Merge(New dbPacket(xmlResponse), False)
        If xmlResponse Is Nothing Then
            xVals.Value("Result", Nothing) = "NORESPONSE"
        Else
            If Len(xVals.Value("Reason", Nothing)) > 0 Then
                xVals.Value("Result", Nothing) = "FAILURE"
            Else
                xVals.Value("Result", Nothing) = "SUCCESS"
            End If
        End If

        ' Queues LicenseWebResult on the control's UI thread with the classified values.
        BeginInvoke(New Delegate_LicenseWebResult(AddressOf LicenseWebResult), xVals)
        Exit Sub
' If the service call throws, execution resumes with xmlResponse still Nothing, so the result
' becomes NORESPONSE and the user is offered a manual code.
EH:
        DealError(Err.Description & "  @  LicenseWeb")
Resume Next
    End Sub
    ''' <summary>
    ''' Runs on the UI thread through the delegate declared below.
    ''' </summary>
    Public Sub LicenseWebResult(xValues As dbValues)
        On Error GoTo EH
        If xValues.Value("Result", Nothing) = "SUCCESS" Then

            licSetRelease.Text = m_Device.QT("&Release", True, "", "")
            licSetRelease.Tag = "RELEASE"

            Dim unlcode As String = licSerial.Text
            ' Interleaves fixed characters with the serial so that serial characters land at the
            ' positions SetValuesLic reads back.
            unlcode = "6" & Mid(unlcode, 1, 1) & "f" & Mid(unlcode, 2, 1) & "8" & Mid(unlcode, 3, 1) & "0" & Mid(unlcode, 4, 1) & "7" & Mid(unlcode, 5, 1) & "4" & Mid(unlcode, 6, 1) & "91" & Mid(unlcode, 7, 2) & "a" & Mid(unlcode, 9, 1) & "5" & Mid(unlcode, 10, 1)

            ' Registry write failures must not jump to EH; the read-back comparison below detects
            ' them and tells the user.
            On Error Resume Next
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\h3file", "", unlcode)
            ' Stores a lowercase hash of site id plus stored value, tying the key to this site.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.1", "", LCase(EncodeHash(m_SiteId & unlcode)))
            If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.1", "", "") <> LCase(EncodeHash(m_SiteId & unlcode)) Then MsgBox(m_Device.QT("Could not store license key.", False, "", "") & " " & m_Device.QT("You must be an 'Administrator' to do this.", False, "", ""), vbExclamation, m_Device.QT("Registration", False, "", ""))
            On Error GoTo EH  ' do not move. Need error handler for setsense
            ' SetLicense reads the just-written value to pick and lock the mode.
            SetLicense()
            licSerial.Enabled = False

        ElseIf xValues.Value("Result", Nothing) = "FAILURE" Then

            licSetRelease.Text = m_Device.QT("&Register", True, "", "")
            licSetRelease.Tag = "REGISTER"
            licSerial.Enabled = True
            MsgBox(xValues.Value("reason", Nothing), vbExclamation, m_Device.QT("Registration", False, "", ""))
        Else
            ' With no server response the user may enter a manual code; the button is reset to
            ' register whatever is entered.
            Dim s As String = InputBox(m_Device.QT("There was a problem contacting the licensing server." & ControlChars.NewLine & "If you have a 'manual unlock code' you can enter it instead.", False, "", ""), m_Device.QT("Licensing", False, "", ""), "", -1, -1)
            licSetRelease.Text = m_Device.QT("&Register", True, "", "")
            licSetRelease.Tag = "REGISTER"
            licSerial.Enabled = True

            If Len(s) > 0 Then

                ' Accepted when it equals EncodeHash of the serial, ignoring case and surrounding
                ' spaces.
                If UCase(EncodeHash(licSerial.Text)) = UCase(Trim(s)) Then
                    Dim unlcode As String = licSerial.Text
                    unlcode = "6" & Mid(unlcode, 1, 1) & "f" & Mid(unlcode, 2, 1) & "8" & Mid(unlcode, 3, 1) & "0" & Mid(unlcode, 4, 1) & "7" & Mid(unlcode, 5, 1) & "4" & Mid(unlcode, 6, 1) & "91" & Mid(unlcode, 7, 2) & "a" & Mid(unlcode, 9, 1) & "5" & Mid(unlcode, 10, 1)
                    ' manual unlock
                    On Error Resume Next
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\h3file", "", unlcode)
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.1", "", LCase(EncodeHash(m_SiteId & unlcode)))
                    If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.1", "", "") <> LCase(EncodeHash(m_SiteId & unlcode)) Then MsgBox(m_Device.QT("Could not store license key.", False, "", "") & " " & m_Device.QT("You must be an 'Administrator' to do this.", False, "", ""), vbExclamation, m_Device.QT("Registration", False, "", ""))
                    On Error GoTo EH  ' do not move. Need error handler for setsense
                    SetLicense()
                    licSerial.Enabled = False
                ElseIf UCase(EncodeHash(licSerial.Text)) = "" Then
                    Dim unlcode As String = licSerial.Text
                    unlcode = "6" & Mid(unlcode, 1, 1) & "f" & Mid(unlcode, 2, 1) & "8" & Mid(unlcode, 3, 1) & "0" & Mid(unlcode, 4, 1) & "7" & Mid(unlcode, 5, 1) & "4" & Mid(unlcode, 6, 1) & "91" & Mid(unlcode, 7, 2) & "a" & Mid(unlcode, 9, 1) & "5" & Mid(unlcode, 10, 1)
                    ' manual unlock
                    On Error Resume Next
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\h3file", "", unlcode)
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.1", "", LCase(EncodeHash(m_SiteId & unlcode)))
                    If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\SetupSensor.1", "", "") <> LCase(EncodeHash(m_SiteId & unlcode)) Then MsgBox(m_Device.QT("Could not store license key.", False, "", "") & " " & m_Device.QT("You must be an 'Administrator' to do this.", False, "", ""), vbExclamation, m_Device.QT("Registration", False, "", ""))
                    On Error GoTo EH  ' do not move. Need error handler for setsense
                    SetLicense()
                    licSerial.Enabled = False
                Else
                    ' A non-matching code clears the serial, leaving the button disabled after
                    ' lic_TextChanged.
                    licSerial.Text = ""
                End If

            End If

        End If
        ' Refreshes button and serial box state for every outcome.
        lic_TextChanged(Nothing, Nothing)
        Exit Sub
EH:
        DealError(Err.Description & "  @  LicenseWebResult")
Resume Next
    End Sub
    ''' <summary>
    ''' Signature matches LicenseWebResult so LicenseWeb can marshal it with BeginInvoke.
    ''' </summary>
    Public Delegate Sub Delegate_LicenseWebResult(xValues As dbValues)
    Public Sub SetLicense()
        On Error GoTo EH
        ' Position 4 of the stored value holds the second serial character, which selects the
        ' mode: B, L or S; anything else means no mode.
        Dim sMode As String = Mid(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\h3file", "", GetGuid(False)), 4, 1)
        Select Case sMode
            Case "B" : sMode = "CRM"
            Case "L" : sMode = "CLIENT"
            Case "S" : sMode = "PRESENCE"
            Case Else : sMode = ""
        End Select
        Dim ss As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Mode", "")
        ' A non-empty Mode value under the Evtavan key overrides the mode taken from the serial.
        If Len(ss) > 0 Then sMode = ss
        Dim cMode As ComboBox = Nothing

        On Error Resume Next
        ' Late-bound lookup of the parent form's cmbmode; Resume Next leaves cMode as Nothing when
        ' there is no parent form or no such member.
        cMode = CObj(Me.ParentForm).cmbmode
        On Error GoTo EH
        If Not cMode Is Nothing Then
            If Len(sMode) > 0 Then
                SetComboId(cMode, sMode)
                ' A mode missing from the list is added as a dbPacket named from branding
                ' (default: the mode id) and then selected.
                If cMode.SelectedIndex = -1 Then
                    Dim xVal As New dbPacket
                    xVal.Value("Name", Nothing) = m_Device.m_Branding2.GetText("License-" & sMode, sMode)
                    xVal.Value("Id", Nothing) = sMode
                    cMode.Items.Add(xVal)
                    SetComboId(cMode, sMode)
                End If
                ' A licensed mode locks the combo; with no mode the user may choose freely.
                cMode.Enabled = False
            Else
                cMode.Enabled = True
            End If
        End If
        Exit Sub
EH:
        DealError(Err.Description & "  @  SetLicense")
Resume Next
    End Sub

    ''' <summary>
    ''' Returns True only when the decoded record starts with UCL or CRM; any other product code
    ''' returns False.
    ''' </summary>
    Public Function ValidateLicense(sSerial As String, sUnlock As String) As Boolean
        On Error GoTo EH

        Dim s As String
        Dim i As Integer
        Dim d As Date = Nothing
        Dim xVal As New dbValues

        Dim bySalt(0 To 7) As Byte
        Dim byKey(0 To 7) As Byte
        Dim byIV(0 To 7) As Byte

        With RC2.Create()
            Dim xSiteId As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\GnvHelper", "", GetGuid(False))
            ' Same twelve-character selection as SetValuesLic, so the site id matches the one used
            ' at registration.
            xSiteId = Mid(xSiteId, 2, 1) & Mid(xSiteId, 4, 1) & Mid(xSiteId, 6, 1) & Mid(xSiteId, 8, 1) & Mid(xSiteId, 10, 1) & Mid(xSiteId, 12, 1) & Mid(xSiteId, 15, 1) & Mid(xSiteId, 16, 1) & Mid(xSiteId, 18, 1) & Mid(xSiteId, 20, 1) & Mid(xSiteId, 22, 1) & Mid(xSiteId, 25, 1)

            If sUnlock = "0101010101010101" Then
                'CLIENT UNLIMITED
                i = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 3 ' three extra days for mobile
                ' Builds an 8-character record: product, version, then the day count since 1 Jan
                ' 2000 split into two characters, e.g. 9000 → ChrW(35) & ChrW(40).
                s = "UCL001" & ChrW(Int(i / 256)) & ChrW(i Mod 256)
            ElseIf sUnlock = "0303030303030303" Then
                'CRM UNLIMITED
                i = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 3 ' three extra days for mobile
                s = "CRM001" & ChrW(Int(i / 256)) & ChrW(i Mod 256)
            ElseIf UCase(Mid(sUnlock, 1, 10)) = "FIELDTRIAL" Then
                'Trial License
                i = DateDiff(DateInterval.Day, #1/1/2000#, Now) + 7 ' seven days for fieldtrial
                ' Product and version come from characters 11–16, e.g. "FIELDTRIALUCL001" gives
                ' "UCL001", with 7 extra days.
                s = Mid(sUnlock, 11, 3) & Mid(sUnlock, 14, 3) & ChrW(Int(i / 256)) & ChrW(i Mod 256)
            ElseIf sUnlock = "TAPTEPTIPTOPTUP0" Then
                'Top Up
                s = "TAP032" & ChrW(0) & ChrW(0)
            Else
                ' One 8-byte block is decrypted, so no padding; the key is 8 serial characters
                ' (zero-padded) plus site id characters 3–10, and the IV is all zeros.
                .KeySize = 128
                .Padding = PaddingMode.None

                .Key = System.Text.ASCIIEncoding.ASCII.GetBytes(Mid(sSerial & "0000", 1, 8) & Mid(xSiteId, 3, 8))
                .IV = bySalt

                Dim ict As ICryptoTransform = .CreateDecryptor()

                For i = 0 To 7
                    ' The unlock code is read as 16 hex digits into 8 bytes; non-hex input raises
                    ' an error into EH.
                    byIV(i) = Byte.Parse(Mid(sUnlock, (i * 2) + 1, 2), System.Globalization.NumberStyles.HexNumber)
                Next

                Dim msUnlock As New MemoryStream(byIV)
                Dim csUnlock As New CryptoStream(msUnlock, ict, CryptoStreamMode.Read)

                csUnlock.Read(byKey, 0, 8)
                csUnlock.FlushFinalBlock()
                ' Decoded with the system's default ANSI code page.
                s = System.Text.Encoding.Default.GetString(byKey)

            End If

            Dim sVers As String = Mid(s, 4, 3)
            ' Rebuilds the day count as char7 × 256 + char8, e.g. 35 and 40 → 9000; the top-up
            ' record gives 0, so no date is set.
            i = (AscW(Mid(s, 7, 1) & ChrW(0)) * 256) + AscW(Mid(s, 8, 1) & ChrW(5))

            Select Case Mid(s, 1, 3)
                Case "UCL" : s = "CLIENT"
                Case "CRM" : s = Mid(s, 1, 3)
                Case Else
                    Return False
            End Select

            ' Converts the day count into a date counted from 1 Jan 2000.
            If i <> 0 Then d = DateAdd(DateInterval.Day, i, #1/1/2000#) 'Convert days after 01/01/2000 to a date

            xVal.Value("Serial", Nothing) = Trim(sSerial)

            If d <> Nothing Then
                s = Format(d, "yyMMdd")
            End If
        End With
        Return True
EH:
        DealError(Err.Description & "  @  ValidateLicense")
Resume Next
    End Function

#End Region
End Class
