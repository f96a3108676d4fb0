' Stand-in for the host's library (UCClient): not the host's own code. See README.md.
Namespace UCClient

    ''' <summary>
    ''' The outcome of a call: a status, an error code and text, and a packet. Value("Result") is
    ''' the status, Value("ErrorCode") the code and Value("Errors\Error") the text (or the code where
    ''' no text is given); other paths read the packet.
    ''' </summary>
    Public Class dbResult
        Private m_Status As String
        Private m_Code As String = ""
        Private m_Text As String = ""
        Public Property Packet As dbPacket

        Public Sub New()
            Me.New(STATUS_SUCCESS)
        End Sub

        Public Sub New(sStatus As String)
            m_Status = sStatus
            Packet = New dbPacket("Result")
        End Sub

        Public Sub New(sStatus As String, sCode As String, Optional sText As String = "")
            Me.New(sStatus)
            m_Code = sCode
            m_Text = If(Len(sText) > 0, sText, sCode)
        End Sub

        Public Sub New(sStatus As String, xPacket As dbPacket)
            m_Status = sStatus
            Packet = If(xPacket IsNot Nothing AndAlso xPacket.Valid, xPacket, New dbPacket("Result"))
        End Sub

        Public ReadOnly Property Success As Boolean
            Get
                Return m_Status = STATUS_SUCCESS
            End Get
        End Property

        Default Public ReadOnly Property Value(sPath As String) As String
            Get
                Select Case UCase(sPath)
                    Case "RESULT" : Return m_Status
                    Case "ERRORCODE" : If Len(m_Code) > 0 Then Return m_Code
                    Case "ERRORS\ERROR" : If Len(m_Text) > 0 Then Return m_Text
                End Select
                Return Packet.Value(sPath)
            End Get
        End Property

        Public ReadOnly Property Entities As List(Of dbPacket)
            Get
                Return Packet.SubPacket("Entities", False).SubPackets()
            End Get
        End Property

        Public ReadOnly Property FirstEntity As dbPacket
            Get
                Return Entities.FirstOrDefault()
            End Get
        End Property
    End Class

    Public Class dbFilter
        Inherits dbPacket

        Public Sub New(sName As String, oValue As Object)
            MyBase.New("Filter")
            Value(sName) = oValue
        End Sub
    End Class

    Public Class dbValues
        Inherits dbPacket

        Public Sub New()
            MyBase.New("Values")
        End Sub
    End Class

    ''' <summary>A call as the host holds it.</summary>
    Public Class Connection
        Inherits dbPacket

        Public Sub New()
            MyBase.New("Connection")
        End Sub

        Public Sub New(xPacket As dbPacket)
            MyBase.New(xPacket.Element)
        End Sub

        Public ReadOnly Property State As String
            Get
                Return Value("State")
            End Get
        End Property
    End Class

    Public Class UCDatabase
        ''' <summary>Reads an XML text; text that is not XML gives a packet that is not Valid.</summary>
        Public Shared Function StringToPacket(sXml As String) As dbPacket
            Dim xDoc As New XmlDocument
            Try
                xDoc.LoadXml(sXml)
            Catch ex As XmlException
                Return New dbPacket(CType(Nothing, XmlElement))
            End Try
            Return New dbPacket(xDoc.DocumentElement)
        End Function
    End Class

End Namespace
