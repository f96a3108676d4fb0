' Stand-in for the host's library (UCClient): not the host's own code. See README.md.
' Translation and Branding are plain stand-ins for what the host hands a plug-in.
Imports System.Windows.Forms
Imports UCClient.Interfaces

Namespace UCClient

    Public Class Translation
        ''' <summary>Fills the &lt;1&gt; and &lt;2&gt; placeholders and drops a "Location:" context prefix.</summary>
        Public Function Translate(sText As String, Optional bAccelerator As Boolean = False, Optional sP1 As String = "", Optional sP2 As String = "") As String
            If Left(sText, 9) = "Location:" Then sText = Mid(sText, 10)
            Return Replace(Replace(sText, "<1>", sP1), "<2>", sP2)
        End Function

        Public Sub TranslateComponent(oControl As Control)
            oControl.Text = Translate(oControl.Text)
            For Each oChild As Control In oControl.Controls
                TranslateComponent(oChild)
            Next
        End Sub
    End Class

    ''' <summary>The branding keys and values that the host gives a plug-in.</summary>
    Public Class Branding
        Implements IBranding

        Private ReadOnly m_Id As String
        Private ReadOnly m_Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>New Branding("Default", "CloudContacts=partner", …): values as key=value.</summary>
        Public Sub New(sId As String, ParamArray sValues As String())
            m_Id = sId
            For Each sPair As String In sValues
                m_Values(Left(sPair, InStr(sPair & "=", "=") - 1)) = Mid(sPair, InStr(sPair & "=", "=") + 1)
            Next
        End Sub

        Public ReadOnly Property Id As String Implements IBranding.Id
            Get
                Return m_Id
            End Get
        End Property

        Public Function GetText(sKey As String, sDefault As String) As String Implements IBranding.GetText
            Return If(m_Values.ContainsKey(sKey), m_Values(sKey), sDefault)
        End Function

        Public Function GetInteger(sKey As String, iDefault As Integer) As Integer Implements IBranding.GetInteger
            Return If(m_Values.ContainsKey(sKey), CInt(Val(m_Values(sKey))), iDefault)
        End Function
    End Class

End Namespace
