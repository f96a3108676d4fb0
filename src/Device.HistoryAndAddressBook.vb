' Implements call history and the local address book for the device. Call history comes either
' from the PBX through the CallHistory feature, when branding enables it, or from the local Calls
' table, one page at a time. Each call's parties get names from the directory and then from
' SearchContacts. Contacts live in m_Contacts, and every save or delete rewrites m_ContactFile.
' When m_Cloud is set, the contact methods hand off to the Cloud* methods instead. Every method
' logs errors through DealError and then, because of Resume Next, carries on with the statement
' after the one that failed.
Imports System.Web.HttpUtility
Imports System.Web
Imports System.Text.Encoding
Imports System.Math
Imports UCClient

Partial Public Class Device
	Implements UCClient.Interfaces.IDevice
	Implements UCClient.Interfaces.IDeviceTelephony
	Implements UCClient.Interfaces.IDeviceMessaging
	Implements UCClient.Interfaces.IDevicePeers
	Implements UCClient.Interfaces.IDeviceContacts

	''' <summary>
	''' Returns one page of call history with both parties named. iMaxRows is the page size and
	''' iPageNo is 1-based. The PBX branch returns whatever the CallHistory feature sends, after
	''' naming its entries. The local branch reads the Calls table newest first and builds
	''' ConnectionHistory packets under an Entities packet.
	''' </summary>
	Private Function FirstGetCalls(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult
		On Error GoTo [Catch]

[Try]: ' ************************************************************************************************
		Dim xCall As dbPacket
		Dim xEntity As dbPacket

		' The PBX path is used only when branding exists and PbxCallHistory counts as true. A
		' value of 2 also sets Enhanced to "1" in the request.
		If m_Branding2 IsNot Nothing AndAlso IsTrue(m_Branding2.GetInteger("PbxCallHistory", 0)) Then
			' Paging values and the location's country and dialling settings are added to the
			' caller's filter, or to a new one if none was given, so the feature can format and
			' page the numbers.
			If Filter Is Nothing Then Filter = New dbPacket("Filter")
			Filter.Value("Rows", vbNullString) = iMaxRows
			Filter.Value("Page", vbNullString) = iPageNo
			Filter.Value("Enhanced", vbNullString) = IIf(m_Branding2.GetInteger("PbxCallHistory", 0) = 2, "1", "0")
			Filter.Value("CountryCallingCode", vbNullString) = m_Location.Value("Country\Code", vbNullString)
			Filter.Value("CountryCode", vbNullString) = m_Location.Value("Country\CountryCode", vbNullString)
			Filter.Value("LanguageCode", vbNullString) = m_Location.Value("Country\LanguageCode", vbNullString)
			Filter.Value("InternationalAccess", vbNullString) = m_Location.Value("Country\InternationalAccess", vbNullString)
			Filter.Value("StdAccess", vbNullString) = m_Location.Value("Country\StdAccess", vbNullString)
			Dim xResult As dbResult = Feature("CallHistory", Filter.OuterXml)

			' Each PBX entry is marked noshow. The party on this device's side is set to m_Device,
			' and the other party is named.
			For Each xCall In xResult.Entities

				xCall.Value("noshow", vbNullString) = "1"

				Select Case xCall.Value("Direction", vbNullString)
					Case Is = "IN"

						xCall.Value("CallHistory\CalledTel", vbNullString) = m_Device

						' Directory entries are keyed "Dev" plus the number with "+" replaced by
						' "_", so "+4412" looks up "Dev_4412".
						xEntity = m_Directory.SubPacket("Dev" & Replace(xCall.Value("CallHistory\CallerTel", vbNullString), "+", "_"))
						If xEntity.Valid Then xCall.Value("CallerContact\Name", vbNullString) = xEntity.Value("Name", vbNullString)

						' This runs after the directory lookup, so a matching address-book contact
						' overrides the directory name and adds its ForeignId.
						Dim xSearch As dbResult = SearchContacts("Contact", New dbFilter("Telephone", xCall.Value("CallHistory\CallerTel", vbNullString)))
						If xSearch.Success Then
							xCall.Value("CallerContact\Name", vbNullString) = xSearch.FirstEntity.Value("DisplayName", vbNullString)
							xCall.Value("CallerContact\ForeignId", vbNullString) = xSearch.FirstEntity.Id
						End If
					Case Is = "OUT"
						xCall.Value("CallHistory\CallerTel", vbNullString) = m_Device

						xEntity = m_Directory.SubPacket("Dev" & Replace(xCall.Value("CallHistory\CalledTel", vbNullString), "+", "_"))
						If xEntity.Valid Then xCall.Value("CalledContact\Name", vbNullString) = xEntity.Value("Name", vbNullString)

						Dim xSearch As dbResult = SearchContacts("Contact", New dbFilter("Telephone", xCall.Value("CallHistory\CalledTel", vbNullString)))
						If xSearch.Success Then
							xCall.Value("CalledContact\Name", vbNullString) = xSearch.FirstEntity.Value("DisplayName", vbNullString)
							xCall.Value("CalledContact\ForeignId", vbNullString) = xSearch.FirstEntity.Id
						End If
				End Select

			Next

			Return xResult
		End If

		Dim iEntity As Integer = 0

		' The local path needs the gContactCache database connection. Without it the method
		' returns FAILURE/NOSESSION.
		If gContactCache Is Nothing Then Return New dbResult("FAILURE", "NOSESSION")

		Dim xPacket As New dbPacket("Packet")
		Dim xEntities As dbPacket = xPacket.SubPacket("Entities", True)

		Dim oleCommand As New System.Data.OleDb.OleDbCommand("select * from [Calls] order by start desc", gContactCache)
		Dim oleReader As System.Data.OleDb.OleDbDataReader
		oleReader = oleCommand.ExecuteReader()
		If oleReader Is Nothing Then
			oleCommand.Dispose()
			Return New dbResult("FAILURE", "NOROWS")
		End If
		' A page size of zero or less falls back to 50 rows.
		If iMaxRows <= 0 Then iMaxRows = 50
		' Converts the page number into rows to skip, counting iMaxRows rows per page; with 50
		' rows, page 3 skips 100 rows, and page 1 or lower skips none.
		iPageNo = (iPageNo - 1) * iMaxRows
		' While iPageNo is still positive, each row read is skipped and the count drops by one.
		' After that, iMaxRows counts down the rows still to be returned.
		While oleReader.Read
			If iPageNo > 0 Then
				iPageNo -= 1
				GoTo NextRow
			End If
			iEntity = iEntity + 1
			xCall = New dbPacket("ConnectionHistory")

			xCall.Value("NoShow", vbNullString) = "1"
			xCall.Value("Start", vbNullString) = oleReader.Item("Start")
			xCall.Value("DurationTotal", vbNullString) = oleReader.Item("Duration")
			xCall.Value("Direction", vbNullString) = oleReader.Item("Direction")
			xCall.Value("CallHistory\CallerTel", vbNullString) = oleReader.Item("CallerTel")
			' Concatenating with "" turns the field into a string before the "+" replacement
			' builds the directory key.
			xEntity = m_Directory.SubPacket("Dev" & Replace(oleReader.Item("CallerTel") & "", "+", "_"))
			' Unlike the PBX path, the directory name is written even when no entry exists. Any
			' contact match below then overrides it.
			xCall.Value("CallerContact\Name", vbNullString) = xEntity.Value("Name", vbNullString)

			Dim xSearch As dbResult = SearchContacts("Contact", New dbFilter("Telephone", oleReader.Item("CallerTel")))
			If xSearch.Success Then
				xCall.Value("CallerContact\Name", vbNullString) = xSearch.FirstEntity.Value("DisplayName", vbNullString)
				xCall.Value("CallerContact\ForeignId", vbNullString) = xSearch.FirstEntity.Id
			End If

			xCall.Value("CallHistory\CalledTel", vbNullString) = oleReader.Item("CalledTel")
			xEntity = m_Directory.SubPacket("Dev" & Replace(oleReader.Item("CalledTel") & "", "+", "_"))
			xCall.Value("CalledContact\Name", vbNullString) = xEntity.Value("Name", vbNullString)

			Dim xSearch2 As dbResult = SearchContacts("Contact", New dbFilter("Telephone", oleReader.Item("CalledTel")))
			If xSearch2.Success Then
				xCall.Value("CalledContact\Name", vbNullString) = xSearch2.FirstEntity.Value("DisplayName", vbNullString)
				xCall.Value("CalledContact\ForeignId", vbNullString) = xSearch2.FirstEntity.Id
			End If

			xCall.Value("CallHistory\Missed", vbNullString) = oleReader.Item("Missed")
			xCall.Value("CallHistory\Recorded", vbNullString) = oleReader.Item("Recorded")

			xEntities.Append(xCall)

			iMaxRows -= 1
			' Reading stops once the page is full, so later rows are never read.
			If iMaxRows <= 0 Then Exit While
NextRow:
		End While

		oleReader.Close()
		oleCommand.Dispose()
		Return New dbResult("SUCCESS", xPacket)

[Catch]: ' ************************************************************************************************

		DealError(Err.Description & "  @  FirstGetCalls")
		Resume Next

	End Function
	''' <summary>
	''' Opens a contact form, either to show an existing contact or to create a new one. The form is
	''' prefilled from xValues, and its translator comes from this device. Any other action returns
	''' FAILURE/COMMANDNOTSUPPORTED.
	''' </summary>
	Public Function FirstDoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult
		On Error GoTo [Catch]

[Try]: ' ************************************************************************************************
		Dim xForm As New frmContact
		xForm.m_Translate = m_Translate

		Select Case UCase(sAction)
			Case Is = "SHOWCONTACT"
				If Len(sContactId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
				xForm.m_device = Me
				xForm.Id = sContactId
				xForm.Packet = xValues
			Case Is = "CREATECONTACT"
				xForm.Packet = xValues
				If xValues IsNot Nothing Then
					' The phone number is taken from DisplayTel and falls back to Tel. The town is
					' taken from the area name and falls back to Town, and it is skipped when the
					' area is non-geographic.
					xForm.Packet.Value("Telephone\Phone1", vbNullString) = xValues.Value("DisplayTel", xValues.Value("Tel", vbNullString))
					If IsFalse(xValues.Value("Location\Area\NonGeographic", vbNullString)) Then xForm.Packet.Value("Address\Main\Town", vbNullString) = xValues.Value("Location\Area\Name", xValues.Value("Town", vbNullString))
				End If
				xForm.m_device = Me
			Case Else
				Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
		End Select

		xForm.Show()
		' Setting TopMost on and then off again raises the new window above others without keeping
		' it pinned on top.
		xForm.TopMost = True
		xForm.TopMost = False
		xForm.BringToFront()
		Return New dbResult("SUCCESS")

[Catch]: ' ************************************************************************************************

		DealError(Err.Description & "  @  FirstDoAction")
		Resume Next
	End Function

#Region "Addressbook"

	''' <summary>
	''' Finds contacts locally, or in the cloud when m_Cloud is set. An Id filter returns that one
	''' contact directly. Otherwise every stored contact is tested against the Who, Where and What
	''' words and the Telephone number. The matches are cloned, given display fields and sorted by
	''' DisplayName.
	''' </summary>
	Private Function SearchContacts(ByVal sType As String, ByVal Filter As dbPacket) As dbResult
		On Error GoTo [Catch]

[Try]: ' ************************************************************************************************
		If m_Cloud Then Return CloudSearch(sType, Filter)

		Dim iMaxRows As Integer = Filter.Value("MaxRows", 0)
		Dim sId As String = Filter.Value("Id", vbNullString)
		' The three word filters are joined with commas, so an empty Who, Where or What becomes an
		' empty word. InStr returns a match for an empty search string, so an empty filter places
		' no restriction.
		Dim sName As String = Filter.Value("Who", vbNullString) & "," & Filter.Value("Where", vbNullString) & "," & Filter.Value("What", vbNullString)
		Dim sSearchText As String = Filter.Value("Telephone", vbNullString)

		Dim xResult As dbPacket
		Dim xContact As dbPacket = Nothing
		Dim xEntities As dbPacket
		xResult = New dbPacket("Result")
		xEntities = xResult.SubPacket("Entities", True)

		If Len(sId) > 0 Then
			' Everything up to and including the first colon is removed, so "Contact:42" becomes
			' "42".
			If InStr(sId, ":") > 0 Then sId = Mid(sId, InStr(sId & ":", ":") + 1)
			' Lookup by Id ignores the word and telephone filters and MaxRows.
			xEntities.Append(m_Contacts.SubPacket("Id" & sId, False).Clone(""))
			Return New dbResult("SUCCESS", xResult)
		End If

		Dim bAdd As Boolean
		For Each xContact In m_Contacts.SubPackets
			bAdd = True
			For Each sWord In sName.Split(",")
				' Every word must appear, ignoring case, somewhere in the contact's WordSearch or
				' TelSearch text. A single missing word rejects the contact.
				If InStr(xContact.Value("WordSearch", vbNullString) & "," & xContact.Value("TelSearch", vbNullString), sWord, CompareMethod.Text) = 0 Then
					bAdd = False
					Exit For
				End If
			Next sWord
			If Not bAdd Then Continue For
			If Len(sSearchText) > 0 Then
				' The number is wrapped in commas so that only a whole entry in TelSearch matches.
				' With ",0123,4567,", a search for "4567" matches but "456" does not.
				If InStr(xContact.Value("TelSearch", vbNullString), "," & sSearchText & ",", CompareMethod.Text) = 0 Then Continue For
			End If
			' The contact is cloned so that ShowText and DisplayName are added to the copy, not to
			' the stored contact.
			xContact = xContact.Clone("")
			xContact.Value("ShowText", vbNullString) = QT("Show contact", False, "", "")
			xContact.Value("DisplayName", vbNullString) = GetDisplayName(xContact)
			xEntities.Append(xContact)
			' A MaxRows of 0 means no limit. Because the scan stops before sorting, the result
			' holds the first matches in storage order, sorted afterwards.
			If iMaxRows > 0 AndAlso xEntities.Count() = iMaxRows Then Exit For
		Next
		If xEntities.Count() = 0 Then Return New dbResult("FAILURE", "NODATA")

		xEntities.Sort("DisplayName", True)

		Return New dbResult("SUCCESS", xResult)

[Catch]: ' ************************************************************************************************

		DealError(Err.Description & "  @  SearchContacts")
		Resume Next

	End Function

	''' <summary>
	''' Removes a contact locally by blanking its "Id" entry in m_Contacts. The whole collection is
	''' then rewritten to m_ContactFile, and CONTACTREMOVE is posted only after the write succeeds.
	''' </summary>
	Private Function DeleteContact(ByVal sType As String, ByVal sEntityId As String) As dbResult
		On Error GoTo [Catch]

[Try]: ' ************************************************************************************************
		If m_Cloud Then Return CloudDelete(sType, sEntityId)

		m_Contacts.Value("Id" & sEntityId, vbNullString) = ""
		' For the file write only, errors are caught inline so that a failed write returns
		' FAILURE/NOTAVAILABLE instead of continuing. The [Catch] handler is restored afterwards.
		On Error Resume Next
		My.Computer.FileSystem.WriteAllText(m_ContactFile, m_Contacts.OuterXml, False)
		If Err.Number <> 0 Then DealError(Err.Description & " @ DeleteContact") : Return New dbResult("FAILURE", "NOTAVAILABLE")
		On Error GoTo [Catch]

		PostEvent("CONTACTREMOVE", New dbPacket("Packet", "Id=" & sEntityId))

		Return New dbResult("SUCCESS")

[Catch]: ' ************************************************************************************************

		DealError(Err.Description & " @ DeleteContact")
		Resume Next

	End Function

	''' <summary>
	''' Works like FirstDoAction, with three differences. The create form starts from an empty
	''' packet rather than the caller's. The number shown is chosen differently. Unknown actions go
	''' to DoCustomAction.
	''' </summary>
	Private Function DoContactAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult
		On Error GoTo [Catch]

[Try]: ' ************************************************************************************************
		Dim sTel As String
		Dim xForm As New frmContact
		xForm.m_Translate = m_Translate

		Select Case UCase(sAction)
			Case Is = "SHOWCONTACT"
				If Len(sContactId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
				xForm.m_device = Me
				xForm.Id = sContactId
				xForm.Packet = xValues
			Case Is = "CREATECONTACT"

				xForm.m_device = Me
				xForm.Packet = New dbPacket()
				If xValues IsNot Nothing Then
					sTel = Trim(xValues.Value("DisplayTel", vbNullString))
					' A blank DisplayTel, or one containing "+", gives way to Tel. For example, a
					' DisplayTel of "+44 20 1234" is replaced by the Tel value.
					If InStr(sTel, "+") > 0 Or Len(sTel) = 0 Then sTel = xValues.Value("Tel", vbNullString)
					xForm.Packet.Value("Telephone\Phone1", vbNullString) = sTel
					If IsFalse(xValues.Value("Location\Area\NonGeographic", vbNullString)) Then xForm.Packet.Value("Address\Main\Town", vbNullString) = xValues.Value("Location\Area\Name", vbNullString)
				End If
			Case Else
				' Actions other than show and create are passed to DoCustomAction.
				Return DoCustomAction(sAction, sContactId, xValues)
		End Select

		xForm.Show()
		xForm.TopMost = True
		xForm.TopMost = False
		xForm.BringToFront()
		Return New dbResult("SUCCESS")

[Catch]: ' ************************************************************************************************

		DealError(Err.Description & " @ DoContactAction")
		Resume Next

	End Function

	''' <summary>
	''' Saves a Contact-type entity locally, or in the cloud when m_Cloud is set. Other types return
	''' FAILURE/WRONGTYPE. Before storing, it builds the TelSearch and WordSearch strings that
	''' SearchContacts matches against. It then stores a clone, writes the file, and notifies
	''' listeners and open connections.
	''' </summary>
	Private Function SaveContact(ByVal sType As String, ByVal sEntityId As String, ByVal xValues As dbPacket) As Object
		On Error GoTo [Catch]

[Try]: ' ************************************************************************************************

		Dim xEntity As dbPacket
		If UCase(sType) <> "CONTACT" Then Return New dbResult("FAILURE", "WRONGTYPE")
		If m_Cloud Then Return CloudSave(sType, sEntityId, xValues)

		' Each number is enclosed in commas, e.g. ",0123,4567,", so SearchContacts can match whole
		' numbers with ",number,".
		Dim sNumbers As String = ","
		' Each child of Telephone contributes its digits. With two numbers, the result looks like
		' ",0123,4567,".
		For Each xEntity In xValues.SubPacket("Telephone", False).SubPackets
			sNumbers = sNumbers & DigitsOnly(xEntity.InnerText, False) & ","
		Next
		xValues.Value("TelSearch", vbNullString) = sNumbers

		' WordSearch is built from the name, company, main address, postcode and notes, and is the
		' text that the Who, Where and What filters search.
		xValues.Value("WordSearch", vbNullString) = WordsOnly(xValues.Value("Contact", vbNullString) & "," & xValues.Value("Company", vbNullString) & "," & xValues.Value("Address\Main\Street", vbNullString) & "," & xValues.Value("Address\Main\Town", vbNullString) & "," & xValues.Value("Address\Main\PostalCode", vbNullString) & "," & xValues.Value("Notes", vbNullString), True)
		' An empty id means a new contact, so a fresh GUID becomes its key.
		If Len(sEntityId) = 0 Then sEntityId = GetGuid(False)
		xValues.Value("Id", vbNullString) = sEntityId
		' A clone is stored, so later changes to xValues, such as the posted event packet, do not
		' alter the stored contact.
		m_Contacts.SubPacket("Id" & sEntityId, True) = xValues.Clone("")
		On Error Resume Next
		My.Computer.FileSystem.WriteAllText(m_ContactFile, m_Contacts.OuterXml, False)
		If Err.Number <> 0 Then DealError(Err.Description & " @ SaveContact") : Return New dbResult("FAILURE", "NOTAVAILABLE")
		On Error GoTo [Catch]

		xValues.Value("Id", vbNullString) = sEntityId
		PostEvent("CONTACTUPDATE", xValues)

		' Every connection is sent a Refresh=1 event with its current state, so names shown for
		' live calls can pick up the change. Connections is locked while it is iterated.
		SyncLock Connections.SyncRoot
			For Each xConnection As Connection In Connections
				If xConnection IsNot Nothing Then PostConnectionEvent(xConnection.Id, xConnection.Value("State", vbNullString), New dbPacket("", "Refresh=1"))
			Next
		End SyncLock

		Return New dbResult("SUCCESS", xValues)

[Catch]: ' ************************************************************************************************

		DealError(Err.Description & " @ SaveContact")
		Resume Next

	End Function

	''' <summary>
	''' Returns a clone of the stored contact. A missing or empty entry gives FAILURE/NODATA.
	''' </summary>
	Private Function GetContact(ByVal sType As String, ByVal sContactId As String) As dbResult
		On Error GoTo [Catch]

[Try]: ' ************************************************************************************************
		Dim xResult As dbResult
		If m_Cloud Then Return CloudGetContactData(sType, sContactId)

		Dim xPacket As dbPacket = m_Contacts.SubPacket("Id" & sContactId, False).Clone("")

		If xPacket Is Nothing OrElse xPacket.Count = 0 Then
			xResult = New dbResult("FAILURE", "NODATA")
		Else
			xResult = New dbResult("SUCCESS", xPacket)
		End If
		Return xResult

[Catch]: ' ************************************************************************************************

		DealError(Err.Description & " @ GetContact")
		Resume Next

	End Function

	''' <summary>
	''' Fills in the Call\&lt;sType&gt;Contact sub-packet of a call packet, where sType is a party
	''' prefix such as Caller. The number and name are read from &lt;sType&gt;Tel and
	''' &lt;sType&gt;Name, falling back to the existing contact's Tel and Name. Nothing is done when
	''' there is no number.
	''' </summary>
	Private Sub AddContact(ByVal xPacket As dbPacket, ByVal sType As String)
		On Error GoTo [Catch]

[Try]: ' ************************************************************************************************
		Dim sTel As String = xPacket.Value(sType & "Tel", vbNullString)
		Dim sName As String = xPacket.Value(sType & "Name", vbNullString)
		If Len(sTel) = 0 Then sTel = xPacket.Value("Call\" & sType & "Contact\Tel", vbNullString)
		If Len(sName) = 0 Then sName = xPacket.Value("Call\" & sType & "Contact\Name", vbNullString)
		If Len(sTel) = 0 Then Exit Sub

		Dim xContact As dbPacket = xPacket.SubPacket("Call\" & sType & "Contact", True)

		' A number longer than m_MaxExtLength is treated as external and given a location. When no
		' name is known, the location's display name in brackets is used.
		If Len(sTel) > m_MaxExtLength Then
			xContact.Value("External", vbNullString) = "1"
			xContact.SubPacket("Location", True) = GetLocation(sTel, m_LocationId, True)
			If Len(sName) = 0 Then sName = "(" & xContact.Value("Location\DisplayName", vbNullString) & ")"
		End If
		xContact.Value("Tel", vbNullString) = sTel
		xContact.Value("Name", vbNullString) = sName
		' DisplayTel comes from the location when there is one, and otherwise is the raw number.
		xContact.Value("DisplayTel", vbNullString) = xContact.Value("Location\DisplayTel", sTel)
		If Len(sName) > 0 Then xContact.Value("DisplayName", vbNullString) = sName Else xContact.Value("DisplayName", vbNullString) = xContact.Value("Location\DisplayName", vbNullString)
		Exit Sub

[Catch]: ' ************************************************************************************************

		DealError(Err.Description & " @ AddContact")
		Resume Next

	End Sub
	''' <summary>
	''' Like AddContact, but the directory name and department win, names seen earlier are
	''' reused, and only digits count toward the extension length.
	''' </summary>
	Public Sub FirstAddContact(ByVal xPacket As dbPacket, ByVal sType As String) Implements UCClient.Interfaces.IDeviceContacts.FirstAddContact
		On Error GoTo [Catch]

[Try]: ' ************************************************************************************************
		Dim sTel As String = xPacket.Value(sType & "Tel", vbNullString)
		Dim sName As String = xPacket.Value(sType & "Name", vbNullString)
		Dim sDept As String = ""
		If Len(sTel) = 0 Then sTel = xPacket.Value("Call\" & sType & "Contact\Tel", vbNullString)
		If Len(sName) = 0 Then sName = xPacket.Value("Call\" & sType & "Contact\Name", vbNullString)
		If Len(sTel) = 0 Then Exit Sub

		Dim sVoipName As String = Replace(sTel, "+", "_")

		Dim xContact As dbPacket = xPacket.SubPacket("Call\" & sType & "Contact", True)

		' A name from the directory wins and also brings its department. Otherwise a name seen now
		' is remembered under a "Tmp" key, or a name remembered earlier is reused when none was
		' supplied.
		If Len(m_Directory.Value("Dev" & sVoipName & "\Name", vbNullString)) > 0 Then
			sName = m_Directory.Value("Dev" & sVoipName & "\Name", vbNullString)
			sDept = m_Directory.Value("Dev" & sVoipName & "\Department", vbNullString)
		Else
			If Len(sName) > 0 Then
				m_Directory.Value("Tmp" & sVoipName, vbNullString) = sName
			Else
				sName = m_Directory.Value("Tmp" & sVoipName, vbNullString)
			End If
		End If

		If Len(DigitsOnly(sTel, False)) > m_MaxExtLength Then
			' Codes that start with "*" or "#", and addresses containing "@", are never treated as
			' external numbers, whatever their length.
			If InStr("*#", Left(sTel, 1)) = 0 And InStr(sTel, "@") = 0 Then
				xContact.Value("External", vbNullString) = "1"
				xContact.SubPacket("Location", True) = GetLocation(sTel, m_LocationId, True)
				If Len(sName) = 0 Then sName = "(" & xContact.Value("Location\DisplayName", vbNullString) & ")"
				' If the location has no display name, the name would be just "()". In that case
				' the translated "Unknown" is used instead.
				If sName = "()" Then sName = "(" & QT("Unknown", False, "", "") & ")"
			End If
		End If

		xContact.Value("Tel", vbNullString) = sTel
		xContact.Value("Name", vbNullString) = sName
		xContact.Value("Department", vbNullString) = sDept
		xContact.Value("DisplayTel", vbNullString) = xContact.Value("Location\DisplayTel", sTel)
		If Len(sName) > 0 Then xContact.Value("DisplayName", vbNullString) = sName Else xContact.Value("DisplayName", vbNullString) = xContact.Value("Location\DisplayName", vbNullString)
		Exit Sub

[Catch]: ' ************************************************************************************************

		DealError(Err.Description & "  @  dev.FirstAddContact")
		Resume Next

	End Sub

#End Region

End Class
