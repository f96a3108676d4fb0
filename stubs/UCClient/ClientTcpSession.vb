' Stand-in for the host's library (UCClient): not the host's own code. See README.md.
' A TCP client that reports through events what happens on its connection.
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Threading

Namespace UCClient

    Public Class TcpSession
        Public Enum ClientSessionType
            Message
            Events
            DataSession
            DataTlsSession
        End Enum
    End Class

    ''' <summary>
    ''' Connects on a thread of its own once a handler is attached (the caller assigns the new
    ''' session to a WithEvents field after the constructor has returned) and raises AsyncEvent with
    ''' CONNECTED, CONNECTIONFAILED (a packet with Description) and DISCONNECTED (also after Close).
    ''' What arrives comes as AsyncData bytes on an Events session and as AsyncText on the others.
    ''' </summary>
    Public Class ClientTcpSession
        Public Event AsyncEvent(sEventCategory As String, sEvent As String, xPacket As dbPacket)
        Public Event AsyncText(sText As String)
        Public Event AsyncData(Bytes As Byte())

        Private ReadOnly m_Host As String
        Private ReadOnly m_Port As Integer
        Private ReadOnly m_Type As TcpSession.ClientSessionType
        Private ReadOnly m_Lock As New Object
        Private m_Client As TcpClient
        Private m_Stream As Stream
        Private m_Connected As Boolean
        Private m_Closed As Boolean

        Public Sub New(sHost As String, iPort As Integer, sName As String, Optional eType As TcpSession.ClientSessionType = TcpSession.ClientSessionType.Message, Optional bReconnect As Boolean = False)
            m_Host = sHost
            m_Port = iPort
            m_Type = eType
            Dim oThread As New Thread(AddressOf Run)
            oThread.IsBackground = True
            oThread.Start()
        End Sub

        Private Sub Raise(sEvent As String, Optional xPacket As dbPacket = Nothing)
            Try
                RaiseEvent AsyncEvent("Session", sEvent, If(xPacket, New dbPacket("Packet")))
            Catch ex As Exception
                DealError(ex.Message & " @ ClientTcpSession." & sEvent)
            End Try
        End Sub

        Private Sub Run()
            For i As Integer = 1 To 200
                If AsyncEventEvent IsNot Nothing Then Exit For
                Thread.Sleep(10)
            Next
            Try
                m_Client = New TcpClient()
                m_Client.Connect(m_Host, m_Port)
                m_Stream = m_Client.GetStream()
                If m_Type = TcpSession.ClientSessionType.DataTlsSession Then
                    Dim oSsl As New SslStream(m_Stream)
                    oSsl.AuthenticateAsClient(m_Host)
                    m_Stream = oSsl
                End If
            Catch ex As Exception
                If m_Closed Then Exit Sub
                m_Closed = True
                ' A pause before the report, so that a caller that reconnects at once does not spin.
                Thread.Sleep(1000)
                Raise(STATUS_CONNECTIONFAILED, New dbPacket("Packet", "Description=" & ex.Message))
                Exit Sub
            End Try
            SyncLock m_Lock
                If m_Closed Then m_Client.Close() : Exit Sub
                m_Connected = True
            End SyncLock
            Raise(STATUS_CONNECTED)
            Dim bBuffer(65535) As Byte
            Dim oDecoder As Decoder = Encoding.UTF8.GetDecoder()
            Try
                Do
                    Dim n As Integer = m_Stream.Read(bBuffer, 0, bBuffer.Length)
                    If n <= 0 Then Exit Do
                    If m_Type = TcpSession.ClientSessionType.Events Then
                        Dim bData(n - 1) As Byte
                        Array.Copy(bBuffer, bData, n)
                        RaiseEvent AsyncData(bData)
                    Else
                        Dim cText(oDecoder.GetCharCount(bBuffer, 0, n) - 1) As Char
                        oDecoder.GetChars(bBuffer, 0, n, cText, 0)
                        RaiseEvent AsyncText(New String(cText))
                    End If
                Loop
            Catch ex As Exception
                If Not m_Closed AndAlso Not Environment.HasShutdownStarted Then DealError(ex.Message & " @ ClientTcpSession.Run")
            End Try
            Close()
        End Sub

        ''' <summary>Sends the text; with bLine, as one line (the OCI server reads one document a line).</summary>
        Public Sub Send(sText As String, Optional bLine As Boolean = False)
            Dim bData As Byte() = Encoding.UTF8.GetBytes(sText & If(bLine, vbLf, ""))
            SyncLock m_Lock
                If Not m_Connected Then Exit Sub
                m_Stream.Write(bData, 0, bData.Length)
            End SyncLock
        End Sub

        Public Sub Close()
            SyncLock m_Lock
                If m_Closed Then Exit Sub
                m_Closed = True
                If m_Client IsNot Nothing Then m_Client.Close()
                If Not m_Connected Then Exit Sub
                m_Connected = False
            End SyncLock
            Raise(STATUS_DISCONNECTED)
        End Sub
    End Class

End Namespace
