' Stands in for the softphone's local API on 127.0.0.1:5505 (a stand-in, not the real phone).
' HTTP requests (POST /connect, GET /api, GET /channel) on keep-alive connections; events go out
' as unmasked websocket text frames on every open /channel connection.
Public Class PhoneServer
    Private Class PhoneCall
        Public Number As String, ContactId As String, Direction As String, State As String
    End Class

    ' Contact fields after the id, in file order; these are also the ContactProperties keys.
    Private Shared ReadOnly Keys() As String = {"DisplayName", "FirstName", "LastName", "Uri", "WorkPhone", "MobilePhone", "HomePhone", "ExtensionNumber", "BwUserId"}
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly contacts As New List(Of String())
    Private ReadOnly sessions As New HashSet(Of String)
    Private ReadOnly sockets As New List(Of Socket)
    Private ReadOnly channels As New List(Of Socket)
    Private ReadOnly calls As New List(Of PhoneCall)
    Private ReadOnly otherIds As New Dictionary(Of String, String)
    Private ReadOnly gate As New Object ' guards calls, channels, otherIds and the order of events
    Private listener As TcpListener
    Private stopped As Boolean

    Public Property Port As Integer = 5505
    ' Raw query string of every /api request with a known session, in order.
    Public ReadOnly Property Commands As New List(Of String)

    Public Sub New(contactsFile As String)
        If String.IsNullOrEmpty(contactsFile) Then Return
        For Each line As String In File.ReadAllLines(contactsFile)
            If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") Then Continue For
            Dim parts() As String = line.Split(";"c), f(9) As String
            For i As Integer = 0 To 9
                f(i) = If(i < parts.Length, parts(i).Trim(), "")
            Next
            contacts.Add(f)
        Next
    End Sub

    Public Sub Start()
        stopped = False
        listener = New TcpListener(IPAddress.Loopback, Port)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        Dim l As TcpListener = listener
        Run(Sub() AcceptLoop(l))
    End Sub

    Public Sub [Stop]()
        stopped = True
        If listener IsNot Nothing Then listener.Stop()
        Dim all() As Socket
        SyncLock sockets
            all = sockets.ToArray()
            sockets.Clear()
        End SyncLock
        For Each s As Socket In all
            CloseSocket(s)
        Next
        Console.WriteLine("stopped")
    End Sub

    ' An incoming call from the far side starts ringing.
    Public Sub RingIn(number As String)
        NewCall(number, "incoming")
    End Sub

    ' The far side hangs up the current call.
    Public Sub EndCall()
        Change("closed", "open", "ringing", "onhold")
    End Sub

    Private Shared Sub Run(work As ThreadStart)
        Dim t As New Thread(work) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub AcceptLoop(l As TcpListener)
        Try
            Do
                Dim s As Socket = l.AcceptSocket()
                SyncLock sockets
                    sockets.Add(s)
                End SyncLock
                If stopped Then CloseSocket(s) : Return
                Run(Sub() Serve(s))
            Loop
        Catch ex As Exception ' the listener was stopped
        End Try
    End Sub

    Private Shared Sub CloseSocket(s As Socket)
        Try
            s.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        s.Close()
    End Sub

    ' One thread per connection: buffers what arrives and handles it request by request.
    Private Sub Serve(sock As Socket)
        Dim buf As String = "", data(8191) As Byte, isChannel As Boolean = False
        Try
            Do
                Dim n As Integer = sock.Receive(data)
                If n <= 0 Then Return
                If isChannel Then Continue Do ' nothing the client sends on the channel matters
                buf &= Latin1.GetString(data, 0, n)
                Dim head As List(Of String) = Nothing, body As String = Nothing
                Do While TakeRequest(buf, head, body)
                    Dim r As Integer = Handle(sock, head, body)
                    If r = 2 Then Return
                    If r = 1 Then isChannel = True : Exit Do
                Loop
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is SocketException AndAlso Not TypeOf ex Is ObjectDisposedException AndAlso Not TypeOf ex Is ThreadAbortException Then Console.WriteLine("   error: " & ex.Message)
        Finally
            SyncLock gate
                channels.Remove(sock)
            End SyncLock
            SyncLock sockets
                sockets.Remove(sock)
            End SyncLock
            CloseSocket(sock)
            Console.WriteLine("connection closed" & If(isChannel, " (events channel)", ""))
        End Try
    End Sub

    ' Takes one complete request (lines up to an empty line, then Content-Length bytes) off buf.
    Private Shared Function TakeRequest(ByRef buf As String, ByRef head As List(Of String), ByRef body As String) As Boolean
        buf = buf.TrimStart(ChrW(13), ChrW(10))
        head = New List(Of String)
        Dim pos As Integer = 0, length As Integer = 0
        Do
            Dim i As Integer = buf.IndexOf(ChrW(10), pos)
            If i < 0 Then Return False
            Dim line As String = buf.Substring(pos, i - pos).TrimEnd(ChrW(13))
            pos = i + 1
            If line = "" Then Exit Do
            head.Add(line)
            If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(Val(line.Substring(15)))
        Loop
        If buf.Length - pos < length Then Return False
        body = buf.Substring(pos, length)
        buf = buf.Substring(pos + length)
        Return True
    End Function

    ' Returns 0 to keep the connection, 1 when it became an events channel, 2 to close it.
    Private Function Handle(sock As Socket, head As List(Of String), body As String) As Integer
        Console.WriteLine("<< " & head(0))
        Dim parts() As String = head(0).Split(" "c)
        Dim target As String = If(parts.Length > 1, parts(1), "")
        Dim path As String = target.Split("?"c)(0)
        Dim query As String = If(target.Contains("?"), target.Substring(target.IndexOf("?"c) + 1), "")
        Dim q As New Dictionary(Of String, String)
        For Each pair As String In query.Split("&"c)
            Dim kv() As String = pair.Split({"="c}, 2)
            If kv(0) <> "" Then q(kv(0)) = Uri.UnescapeDataString(If(kv.Length > 1, kv(1), ""))
        Next
        Dim known As Boolean
        SyncLock sessions
            known = sessions.Contains(Arg(q, "session_id"))
        End SyncLock

        If parts(0) = "POST" AndAlso path = "/connect" Then
            Dim id As String = Guid.NewGuid().ToString()
            SyncLock sessions
                sessions.Add(id)
            End SyncLock
            Dim chunk As String = "{""session_id"":""" & id & """}"
            Reply(sock, "201 Created", "Content-Type: application/json" & vbCrLf & "Transfer-Encoding: chunked" & vbCrLf & vbCrLf &
                  Hex(chunk.Length) & vbCrLf & chunk & vbCrLf & "0" & vbCrLf & vbCrLf)
            Return 0
        ElseIf path = "/api" Then
            If Not known Then Reply(sock, "401 Unauthorized") : Return 0
            SyncLock Commands
                Commands.Add(query)
            End SyncLock
            Reply(sock, "200 OK")
            Act(q)
            Return 0
        ElseIf path = "/channel" Then
            Dim key As String = ""
            For Each h As String In head
                If h.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase) Then key = h.Substring(18).Trim()
            Next
            If Not known OrElse key = "" Then Reply(sock, "404 Not Found") : Return 2
            Dim hash() As Byte = Security.Cryptography.SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(key & "258EAFA5-E914-47DA-95CA-C5AB0DC11B14"))
            Reply(sock, "101 Switching Protocols", "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf &
                  "Sec-WebSocket-Accept: " & Convert.ToBase64String(hash) & vbCrLf & vbCrLf)
            Thread.Sleep(100)
            SyncLock gate
                Emit(sock, Ev("Registration", P("accepted", "true")))
                channels.Add(sock)
            End SyncLock
            Return 1
        End If
        Reply(sock, "404 Not Found")
        Return 0
    End Function

    ' Acts on a /api command of a known session.
    Private Sub Act(q As Dictionary(Of String, String))
        Dim evs As New List(Of String)
        Select Case Arg(q, "cmd")
            Case "SubscribeEvents"
                Emit(Nothing, Ev("SubscribedEvents", P("events", Arg(q, "events"))))
            Case "RequestContactPresence"
                For Each c As String() In contacts
                    evs.Add(Ev("Presence", P("id", c(0), "state", "available")))
                Next
                If evs.Count = 0 Then evs.Add(Ev("Presence", P("id", "", "state", "available")))
                Emit(Nothing, evs.ToArray())
            Case "RequestContacts"
                For Each c As String() In contacts
                    Dim props As New List(Of String)
                    For i As Integer = 1 To 9
                        If c(i) <> "" Then props.Add("{" & P("key", Keys(i - 1), "value", c(i)) & "}")
                    Next
                    evs.Add(Ev("ContactProperties", P("id", c(0)) & ",""properties"":{""property"":[" & String.Join(",", props) & "]}"))
                Next
                If evs.Count = 0 Then evs.Add(Ev("Groups", P("groups", "")))
                Emit(Nothing, evs.ToArray())
            Case "RequestGroups"
                Emit(Nothing, Ev("Groups", P("groups", "")))
            Case "StartCommunication"
                Dim c As PhoneCall = NewCall(Arg(q, "addr"), "outgoing")
                Run(Sub()
                        Thread.Sleep(1000) ' the far side answers
                        SyncLock gate
                            If calls.Contains(c) AndAlso c.State = "ringing" Then c.State = "open" : Emit(Nothing, CallEvent(c))
                        End SyncLock
                    End Sub)
            Case "CallAnswer"
                Change("open", "ringing/incoming")
            Case "CallHangup"
                Change("closed", "open", "ringing", "onhold")
            Case "CallHold"
                If Arg(q, "hold") = "0" Then Change("open", "onhold") Else Change("onhold", "open")
            Case "CallSendDtmf"
                Console.WriteLine("   DTMF " & Arg(q, "dtmf"))
        End Select
    End Sub

    Private Function NewCall(number As String, direction As String) As PhoneCall
        SyncLock gate
            number = If(number, "")
            Dim c As New PhoneCall With {.Number = number, .Direction = direction, .State = "ringing", .ContactId = ContactIdFor(number)}
            calls.Add(c)
            Emit(Nothing, CallEvent(c))
            Return c
        End SyncLock
    End Function

    ' Moves the first call found in one of the given states ("state" or "state/direction",
    ' tried in order) to newState; a closed call is removed.
    Private Sub Change(newState As String, ParamArray fromStates() As String)
        SyncLock gate
            Dim c As PhoneCall = Nothing
            For Each s As String In fromStates
                c = calls.FirstOrDefault(Function(x) x.State = s OrElse x.State & "/" & x.Direction = s)
                If c IsNot Nothing Then Exit For
            Next
            If c Is Nothing Then Console.WriteLine("   no call to make " & newState) : Return
            c.State = newState
            If newState = "closed" Then calls.Remove(c)
            Emit(Nothing, CallEvent(c))
        End SyncLock
    End Sub

    ' The contact with a number of the same digits, else a made-up id c1, c2, ... per number.
    Private Function ContactIdFor(number As String) As String
        Dim d As String = Digits(number)
        If d = "" Then d = number
        For Each c As String() In contacts
            Dim uriUser As String = If(c(4).StartsWith("sip:", StringComparison.OrdinalIgnoreCase), c(4).Substring(4), c(4)).Split("@"c)(0)
            For Each tel As String In {c(5), c(6), c(7), c(8), uriUser}
                If Digits(tel) <> "" AndAlso Digits(tel) = d Then Return c(0)
            Next
        Next
        If Not otherIds.ContainsKey(d) Then otherIds(d) = "c" & (otherIds.Count + 1)
        Return otherIds(d)
    End Function

    Private Shared Function Digits(s As String) As String
        Return New String(s.Where(Function(ch) ch >= "0"c AndAlso ch <= "9"c).ToArray())
    End Function

    Private Shared Function Arg(q As Dictionary(Of String, String), key As String) As String
        Return If(q.ContainsKey(key), q(key), "")
    End Function

    Private Shared Sub Reply(sock As Socket, status As String, Optional rest As String = "Content-Length: 0" & vbCrLf & vbCrLf)
        Console.WriteLine("   -> " & status)
        sock.Send(Latin1.GetBytes("HTTP/1.1 " & status & vbCrLf & rest))
    End Sub

    Private Shared Function CallEvent(c As PhoneCall) As String
        Return Ev("CallState", P("state", c.State, "direction", c.Direction, "contact_id", c.ContactId, "address", "sip:" & c.Number & "@softphone.local"))
    End Function

    Private Shared Function Ev(name As String, parameters As String) As String
        Return "{""notification"":{""event"":""" & name & """,""parameters"":{" & parameters & "}}}"
    End Function

    ' "k1":"v1","k2":"v2",... from alternating keys and values.
    Private Shared Function P(ParamArray kv() As String) As String
        Dim items As New List(Of String)
        For i As Integer = 0 To kv.Length - 2 Step 2
            items.Add("""" & kv(i) & """:""" & kv(i + 1).Replace("\", "\\").Replace("""", "\""") & """")
        Next
        Return String.Join(",", items)
    End Function

    ' Sends each event as its own frame and write, ~30 ms apart, to one socket or every channel.
    Private Sub Emit(only As Socket, ParamArray evs() As String)
        SyncLock gate
            For Each e As String In evs
                Console.WriteLine(">> " & e)
                Dim payload() As Byte = Latin1.GetBytes(e)
                Dim frame As New List(Of Byte) From {&H81}
                If payload.Length < 126 Then
                    frame.Add(CByte(payload.Length))
                Else
                    frame.AddRange({CByte(126), CByte(payload.Length >> 8), CByte(payload.Length And 255)})
                End If
                frame.AddRange(payload)
                For Each ch As Socket In If(only Is Nothing, channels.ToArray(), {only})
                    Try
                        ch.Send(frame.ToArray())
                    Catch ex As Exception
                        channels.Remove(ch)
                    End Try
                Next
                Thread.Sleep(30)
            Next
        End SyncLock
    End Sub
End Class
