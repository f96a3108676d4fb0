' Stand-in for the host's library (UCClient): not the host's own code. See README.md.
Imports System.Security.Cryptography
Imports System.Windows.Forms

Namespace UCClient

    Public Module Common
        Public Const STATE_INITIALIZING As String = "INITIALIZING"
        Public Const STATE_ONLINE As String = "ONLINE"
        Public Const STATE_OFFLINE As String = "OFFLINE"
        Public Const STATE_UNKNOWN As String = "UNKNOWN"
        Public Const STATUS_SUCCESS As String = "SUCCESS"
        Public Const STATUS_FAILURE As String = "FAILURE"
        Public Const STATUS_PENDING As String = "PENDING"
        Public Const STATUS_CONNECTED As String = "CONNECTED"
        Public Const STATUS_CONNECTIONFAILED As String = "CONNECTIONFAILED"
        Public Const STATUS_DISCONNECTED As String = "DISCONNECTED"

        ''' <summary>The host program's display name.</summary>
        Public gAppDisplayName As String = "UC Client"

        ' The stand-in's own reversible encoding (stored passwords use it): XOR with this key, Base64.
        Private ReadOnly m_Key As Byte() = Encoding.UTF8.GetBytes("UCClientStandIn")

        ''' <summary>Errors and diagnostics go to Trace, so a host can show them.</summary>
        Public Sub DealError(sError As String)
            Trace.WriteLine("Error: " & sError)
        End Sub

        Public Sub DiagnosticsOutput(sText As String, Optional s2 As String = "", Optional s3 As String = "", Optional s4 As String = "")
            Trace.WriteLine(sText)
        End Sub

        Public Function IsTrue(oValue As Object) As Boolean
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return False
            If IsNumeric(oValue) Then Return Val(oValue) <> 0
            Select Case UCase(Trim(CStr(oValue)))
                Case "TRUE", "YES", "Y", "ON" : Return True
            End Select
            Return False
        End Function

        Public Function IsFalse(oValue As Object) As Boolean
            Return Not IsTrue(oValue)
        End Function

        Public Function GetGuid(Optional bBraces As Boolean = True) As String
            Return If(bBraces, Guid.NewGuid().ToString("B"), Guid.NewGuid().ToString("D"))
        End Function

        ''' <summary>The words of a text (letters and digits), joined by commas or by spaces.</summary>
        Public Function WordsOnly(sText As String, bCommas As Boolean) As String
            Dim sWords = Text.RegularExpressions.Regex.Matches(sText & "", "[\p{L}\p{N}]+").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Value)
            Return String.Join(If(bCommas, ",", " "), sWords)
        End Function

        ''' <summary>The text in proper case; without bKeepSpaces the spaces are dropped ("Make call" gives "MakeCall").</summary>
        Public Function Proper(sText As String, bKeepSpaces As Boolean) As String
            Dim sProper As String = StrConv(sText, VbStrConv.ProperCase)
            Return If(bKeepSpaces, sProper, Replace(sProper, " ", ""))
        End Function

        Public Function Exist(sPath As String) As Boolean
            Return Len(sPath) > 0 AndAlso (File.Exists(sPath) OrElse Directory.Exists(sPath))
        End Function

        ''' <summary>Selects the item whose text matches.</summary>
        Public Sub SetComboText(oCombo As ComboBox, sText As String)
            For i As Integer = 0 To oCombo.Items.Count - 1
                If String.Equals(oCombo.GetItemText(oCombo.Items(i)), sText, StringComparison.OrdinalIgnoreCase) Then oCombo.SelectedIndex = i : Exit Sub
            Next
        End Sub

        ''' <summary>Selects the item whose Id matches.</summary>
        Public Sub SetComboId(oCombo As ComboBox, sId As String)
            For i As Integer = 0 To oCombo.Items.Count - 1
                Dim oItem As Object = oCombo.Items(i)
                If CStr(oItem.Id) = sId Then oCombo.SelectedIndex = i : Exit Sub
            Next
        End Sub

        Public Function EncodeText(sText As String) As String
            Return Convert.ToBase64String(XorKey(Encoding.UTF8.GetBytes(sText & "")))
        End Function

        ''' <summary>The text that EncodeText encoded; text it did not make comes back as it is.</summary>
        Public Function DecodeText(sText As String) As String
            Try
                Return Encoding.UTF8.GetString(XorKey(Convert.FromBase64String(sText & "")))
            Catch ex As FormatException
                Return sText
            End Try
        End Function

        Private Function XorKey(bData As Byte()) As Byte()
            For i As Integer = 0 To bData.Length - 1
                bData(i) = bData(i) Xor m_Key(i Mod m_Key.Length)
            Next
            Return bData
        End Function

        ''' <summary>A SHA-256 hash as hex text: never empty, not even for "".</summary>
        Public Function EncodeHash(sText As String) As String
            Using oSha As SHA256 = SHA256.Create()
                Return String.Concat(oSha.ComputeHash(Encoding.UTF8.GetBytes(sText & "")).Select(Function(b) b.ToString("X2")))
            End Using
        End Function
    End Module

End Namespace
