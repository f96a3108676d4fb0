' Stand-in for the host's UCClient.Areas: countries and telephone areas read from Areas.lib (which
' lies beside the plug-in and this library) through OleDb, and the location of a telephone number
' worked out from them by the longest matching prefix.
Imports System.Data.OleDb

Namespace UCClient

    Public Module Areas

        ''' <summary>The locations read so far: one packet "Loc&lt;area id&gt;" each (see AddLocation).</summary>
        Public gLocations As New dbPacket("Locations")

        Private ReadOnly m_Lock As New Object
        Private m_InternationalAccess As String = ""
        Private ReadOnly m_CountryColumns() As String = {"Code", "Name", "InternationalAccess", "StdAccess", "CountryCode", "LanguageCode"}
        Private ReadOnly m_AreaColumns() As String = {"CountryId", "Code", "Name", "NonGeographic", "DialingRule", "OverlayCode"}

        Private Function LibraryPath() As String
            Return Path.Combine(Path.GetDirectoryName(GetType(Areas).Assembly.Location), "Areas.lib")
        End Function

        ''' <summary>
        ''' Runs the query with the values as @p0, @p1, … and gives the named columns of each row;
        ''' no rows when Areas.lib cannot be read.
        ''' </summary>
        Private Function Query(sSql As String, sColumns() As String, ParamArray oValues() As Object) As List(Of Object())
            Dim xRows As New List(Of Object())
            Try
                Using xConnection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & LibraryPath())
                    xConnection.Open()
                    Using xCommand As New OleDbCommand(sSql, xConnection)
                        For i As Integer = 0 To oValues.Length - 1
                            xCommand.Parameters.AddWithValue("@p" & i, oValues(i))
                        Next
                        Dim xReader As OleDbDataReader = xCommand.ExecuteReader()
                        While xReader.Read()
                            Dim oRow(sColumns.Length - 1) As Object
                            For i As Integer = 0 To sColumns.Length - 1
                                oRow(i) = xReader(sColumns(i))
                            Next
                            xRows.Add(oRow)
                        End While
                        xReader.Close()
                    End Using
                End Using
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine("Areas: " & ex.Message)
                xRows.Clear()
            End Try
            Return xRows
        End Function

        Private Function DigitsOf(sText As String) As String
            Return New String((sText & "").Where(Function(c) c >= "0"c AndAlso c <= "9"c).ToArray())
        End Function

        ''' <summary>The national prefix as dialled before an area code: none where StdAccess is "1" (NANP).</summary>
        Private Function NationalPrefix(xLoc As dbPacket) As String
            Dim sStd As String = xLoc.Value("Country\StdAccess")
            Return If(sStd = "1", "", sStd)
        End Function

        ''' <summary>Fills Country\… of the packet; False when there is no such country.</summary>
        Private Function FillCountry(xLoc As dbPacket, lCountryId As Long) As Boolean
            Dim xRows = Query("SELECT Code, Name, InternationalAccess, StdAccess, CountryCode, LanguageCode FROM Country WHERE Id = @p0", m_CountryColumns, lCountryId)
            If xRows.Count = 0 Then Return False
            For i As Integer = 0 To m_CountryColumns.Length - 1
                xLoc.Value("Country\" & m_CountryColumns(i)) = xRows(0)(i) & ""
            Next
            Return True
        End Function

        ''' <summary>The packet "Loc&lt;id&gt;" of an area, Nothing when there is no such area.</summary>
        Private Function ReadLocation(lAreaId As Long) As dbPacket
            Dim xRows = Query("SELECT CountryId, Code, Name, NonGeographic, DialingRule, OverlayCode FROM Area WHERE Id = @p0", m_AreaColumns, lAreaId)
            If xRows.Count = 0 Then Return Nothing
            Dim oRow() As Object = xRows(0)
            Dim xLoc As New dbPacket("Loc" & lAreaId)
            If IsDBNull(oRow(0)) OrElse Not FillCountry(xLoc, CLng(oRow(0))) Then Return Nothing
            xLoc.Value("Area\Id") = CStr(lAreaId)
            xLoc.Value("Area\Code") = oRow(1) & ""
            xLoc.Value("Area\Name") = oRow(2) & ""
            xLoc.Value("Area\NonGeographic") = If(Not IsDBNull(oRow(3)) AndAlso CBool(oRow(3)), "1", "0")
            xLoc.Value("Area\DialingRule") = oRow(4) & ""
            xLoc.Value("Area\OverlayCode") = oRow(5) & ""
            ' The area code in national form, e.g. "0161" for 44161.
            xLoc.Value("LocationArea") = NationalPrefix(xLoc) & Mid(xLoc.Value("Area\Code"), Len(xLoc.Value("Country\Code")) + 1)
            Return xLoc
        End Function

        ''' <summary>
        ''' Puts the area's location under gLocations as "Loc&lt;id&gt;" (Country\…, Area\…,
        ''' LocationArea), once; an unknown id adds nothing.
        ''' </summary>
        Public Sub AddLocation(lId As Long)
            If lId <= 0 Then Exit Sub
            SyncLock m_Lock
                If Not gLocations.HasSubPacket("Loc" & lId) Then
                    Dim xLoc As dbPacket = ReadLocation(lId)
                    If xLoc IsNot Nothing Then gLocations.Append(xLoc)
                End If
                If gLocations.HasSubPacket("Loc" & lId) Then m_InternationalAccess = gLocations.Value("Loc" & lId & "\Country\InternationalAccess")
            End SyncLock
        End Sub

        ''' <summary>A copy, named "Location", of the area's location; Nothing for an unknown id.</summary>
        Private Function CachedLocation(lId As Long) As dbPacket
            AddLocation(lId)
            SyncLock m_Lock
                Dim xLoc As dbPacket = gLocations.SubPacket("Loc" & lId, False)
                If Not xLoc.Valid Then Return Nothing
                Return xLoc.Clone("Location")
            End SyncLock
        End Function

        ''' <summary>The id of the row of Area or Country whose Code is the longest start of the digits; 0 for none.</summary>
        Private Function LongestPrefix(sTable As String, sDigits As String) As Long
            If Len(sDigits) = 0 Then Return 0
            Dim iCount As Integer = Math.Min(Len(sDigits), 12)
            Dim oPrefixes(iCount - 1) As Object
            Dim sNames(iCount - 1) As String
            For i As Integer = 0 To iCount - 1
                oPrefixes(i) = Left(sDigits, i + 1)
                sNames(i) = "@p" & i
            Next
            Dim lId As Long = 0
            Dim iBest As Integer = 0
            For Each oRow In Query("SELECT Id, Code FROM " & sTable & " WHERE Code IN (" & Join(sNames, ", ") & ") ORDER BY Id", {"Id", "Code"}, oPrefixes)
                If Len(oRow(1) & "") > iBest Then
                    iBest = Len(oRow(1) & "")
                    lId = CLng(oRow(0))
                End If
            Next
            Return lId
        End Function

        ''' <summary>
        ''' The packet "Location" for a number in full international digits: Country\…, Area\… and
        ''' LocationArea of what matches (none where nothing does), DisplayTel as dialled from
        ''' xFrom (international where xFrom is Nothing or in another country) and DisplayName.
        ''' </summary>
        Private Function Describe(sNumber As String, sDigits As String, xFrom As dbPacket) As dbPacket
            Dim xLoc As dbPacket = Nothing
            Dim lArea As Long = LongestPrefix("Area", sDigits)
            If lArea > 0 Then xLoc = CachedLocation(lArea)
            If xLoc Is Nothing Then
                Dim lCountry As Long = LongestPrefix("Country", sDigits)
                If lCountry > 0 Then
                    xLoc = New dbPacket("Location")
                    If Not FillCountry(xLoc, lCountry) Then xLoc = Nothing
                End If
            End If
            If xLoc Is Nothing Then
                xLoc = New dbPacket("Location")
                xLoc.Value("DisplayTel") = sNumber
                xLoc.Value("DisplayName") = ""
                Return xLoc
            End If

            Dim sCountryCode As String = xLoc.Value("Country\Code")
            Dim bHome As Boolean = xFrom IsNot Nothing AndAlso xFrom.Value("Country\Code") = sCountryCode
            Dim sNational As String = Mid(sDigits, Len(sCountryCode) + 1)
            Dim sArea As String = ""
            Dim sRest As String = sNational
            If xLoc.HasValue("Area\Id") Then
                sArea = Mid(xLoc.Value("Area\Code"), Len(sCountryCode) + 1)
                sRest = Mid(sNational, Len(sArea) + 1)
            End If
            ' A space between area code and the rest, but not within a mobile or other non-geographic number.
            Dim sSpace As String = If(Len(sArea) > 0 AndAlso Len(sRest) > 0 AndAlso xLoc.Value("Area\NonGeographic") <> "1", " ", "")
            If bHome Then
                xLoc.Value("DisplayTel") = NationalPrefix(xLoc) & sArea & sSpace & sRest
            Else
                xLoc.Value("DisplayTel") = Trim("+" & sCountryCode & " " & sArea & sSpace & sRest)
            End If

            If xLoc.HasValue("Area\Id") Then
                Dim bAbroad As Boolean = xFrom IsNot Nothing AndAlso xFrom.Value("Country\Name") <> xLoc.Value("Country\Name")
                xLoc.Value("DisplayName") = xLoc.Value("Area\Name") & If(bAbroad, ", " & xLoc.Value("Country\Name"), "")
            Else
                xLoc.Value("DisplayName") = xLoc.Value("Country\Name")
            End If
            Return xLoc
        End Function

        ''' <summary>
        ''' Where a number is, seen from the location (an area id): "+…" is international; the
        ''' location's international access code starts an international number; its national
        ''' prefix a national one (NANP: 10 digits, or 11 starting with 1); any other number is in
        ''' the location's own area when bExternal is set, else national digits.
        ''' </summary>
        Public Function GetLocation(sNumber As String, lLocationId As Long, Optional bExternal As Boolean = False) As dbPacket
            Dim sText As String = Trim(sNumber & "")
            Dim xFrom As dbPacket = CachedLocation(lLocationId)
            Dim sDigits As String = DigitsOf(sText)
            Dim sFull As String
            If Left(sText, 1) = "+" Then
                sFull = Mid(CleanInternational(sText), 2)
            ElseIf xFrom Is Nothing OrElse Len(sDigits) = 0 Then
                sFull = sDigits
            Else
                Dim sCountryCode As String = xFrom.Value("Country\Code")
                Dim sIntl As String = xFrom.Value("Country\InternationalAccess")
                Dim sStd As String = xFrom.Value("Country\StdAccess")
                Dim sArea As String = Mid(xFrom.Value("Area\Code"), Len(sCountryCode) + 1)
                If Len(sIntl) > 0 AndAlso sDigits.StartsWith(sIntl) Then
                    sFull = Mid(sDigits, Len(sIntl) + 1)
                ElseIf sStd = "1" AndAlso Len(sDigits) = 11 AndAlso Left(sDigits, 1) = "1" Then
                    sFull = sCountryCode & Mid(sDigits, 2)
                ElseIf sStd = "1" AndAlso Len(sDigits) = 10 Then
                    sFull = sCountryCode & sDigits
                ElseIf sStd <> "1" AndAlso Len(sStd) > 0 AndAlso sDigits.StartsWith(sStd) Then
                    sFull = sCountryCode & Mid(sDigits, Len(sStd) + 1)
                ElseIf bExternal AndAlso Len(sStd) > 0 Then
                    ' A local number; where there is no national prefix every number is national.
                    sFull = sCountryCode & sArea & sDigits
                Else
                    sFull = sCountryCode & sDigits
                End If
            End If
            Return Describe(sNumber, sFull, xFrom)
        End Function

        ''' <summary>Where a number is, without a location: "+…", or without "+" international digits.</summary>
        Public Function GetLocationFromTel(sNumber As String) As dbPacket
            Dim sText As String = Trim(sNumber & "")
            Dim sFull As String = If(Left(sText, 1) = "+", Mid(CleanInternational(sText), 2), DigitsOf(sText))
            Return Describe(sNumber, sFull, Nothing)
        End Function

        ''' <summary>
        ''' A "+" number in clean form, "+" and the digits, a "(0)" after the country code
        ''' dropped: "+44 (0)161 496-0123" gives "+441614960123". Other numbers come back as they are.
        ''' </summary>
        Private Function CleanInternational(sNumber As String) As String
            Dim sText As String = Trim(sNumber & "")
            If Left(sText, 1) <> "+" Then Return sNumber
            Dim sDigits As String = DigitsOf(Replace(sText, "(0)", ""))
            If Len(sDigits) = 0 Then Return sNumber
            Return "+" & sDigits
        End Function

        ''' <summary>
        ''' A "+" number as it is dialled from the location last added: in clean form, with the
        ''' international access code of its country in place of "+" ("+44 (0)161 496-0123" gives
        ''' "00441614960123"). Without such a location it stays in "+" form.
        ''' </summary>
        Public Function FixInternational_Deprecated(sNumber As String) As String
            Dim sClean As String = CleanInternational(sNumber)
            If Left(sClean, 1) <> "+" OrElse Len(m_InternationalAccess) = 0 Then Return sClean
            Return m_InternationalAccess & Mid(sClean, 2)
        End Function

    End Module

End Namespace
