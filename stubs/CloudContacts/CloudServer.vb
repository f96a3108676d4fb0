' Stands in for the cloud contacts web API (a stand-in, not the real service).
' Serves access_token and contacts over HTTP from an in-memory store.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class CloudServer
    Public Shared ReadOnly Fields As String() = {"name", "company", "phone1", "phone2", "phone3", "address", "town", "postal_code", "email", "website", "notes"}
    Private Const Prefix As String = "/cloudcontacts/api/v1/"

    Private ReadOnly m_Port As Integer, m_User As String, m_Password As String
    Private ReadOnly m_Tokens As New HashSet(Of String)
    Private ReadOnly m_Lock As New Object
    Private m_NextId As Integer = 1
    Private m_Listener As HttpListener
    Private m_Thread As Thread

    Public Sub New(port As Integer, user As String, password As String)
        m_Port = port : m_User = user : m_Password = password
    End Sub

    ''' <summary>Contacts by id; each contact maps "id", "name", ... "notes" to strings (keys case-insensitive).</summary>
    Public ReadOnly Property Contacts As New Dictionary(Of String, Dictionary(Of String, String))

    Public Sub Start()
        m_Listener = New HttpListener()
        m_Listener.Prefixes.Add("http://127.0.0.1:" & m_Port & "/")
        m_Listener.Start()
        m_Thread = New Thread(AddressOf Serve) With {.IsBackground = True}
        m_Thread.Start()
    End Sub

    Public Sub [Stop]()
        If m_Listener Is Nothing Then Return
        Try
            m_Listener.Stop() : m_Listener.Close()
        Catch
        End Try
        m_Listener = Nothing
    End Sub

    Private Sub Serve()
        Dim listener As HttpListener = m_Listener, ctx As HttpListenerContext
        Do While listener IsNot Nothing AndAlso listener.IsListening
            Try
                ctx = listener.GetContext()
            Catch
                Exit Do
            End Try
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                Try
                    Reply(ctx, 500, ErrorBody("Internal error"))
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req As HttpListenerRequest = ctx.Request
        Dim body As String
        Using reader As New StreamReader(req.InputStream, Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        Dim path As String = req.Url.AbsolutePath
        If path.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) Then path = path.Substring(Prefix.Length) Else path = path.TrimStart("/"c)
        path = path.TrimEnd("/"c)
        Dim method As String = req.HttpMethod.ToUpperInvariant()
        Console.WriteLine(method & " " & req.Url.PathAndQuery)

        Dim status As Integer, answer As JObject = Nothing
        SyncLock m_Lock
            If path.Equals("access_token", StringComparison.OrdinalIgnoreCase) AndAlso method = "POST" Then
                Dim o As JObject = ParseBody(body)
                If o IsNot Nothing AndAlso Field(o, "username") = m_User AndAlso Field(o, "password") = m_Password Then
                    Dim token As String = Guid.NewGuid().ToString("N")
                    m_Tokens.Add(token)
                    status = 200 : answer = New JObject(New JProperty("access_token", token), New JProperty("token_type", "bearer"))
                Else
                    status = 401 : answer = ErrorBody("Invalid username or password")
                End If
            ElseIf Not Authorized(req.Headers("Authorization")) Then
                status = 401 : answer = ErrorBody("Unauthorized")
            Else
                status = HandleContacts(method, path, Query(req.Url.Query), body, answer)
            End If
        End SyncLock
        Reply(ctx, status, answer)
    End Sub

    Private Function Authorized(header As String) As Boolean
        If header Is Nothing OrElse Not header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then Return False
        Return m_Tokens.Contains(header.Substring(7).Trim())
    End Function

    ' Handles the contacts resource; returns the status and sets answer.
    Private Function HandleContacts(method As String, path As String, query As Dictionary(Of String, String), body As String, ByRef answer As JObject) As Integer
        Dim parts As String() = path.Split("/"c)
        If Not parts(0).Equals("contacts", StringComparison.OrdinalIgnoreCase) OrElse parts.Length > 2 Then
            answer = ErrorBody("Not found") : Return 404
        End If
        Dim id As String = If(parts.Length = 2, Uri.UnescapeDataString(parts(1)), Nothing)
        Dim contact As Dictionary(Of String, String) = Nothing
        If id IsNot Nothing AndAlso Not Contacts.TryGetValue(id, contact) Then
            answer = ErrorBody("Contact not found") : Return 404
        End If

        Select Case method
            Case "GET"
                If contact IsNot Nothing Then answer = DataBody(contact) : Return 200
                Dim found As New List(Of Dictionary(Of String, String))
                For Each c In Ordered()
                    If query.ContainsKey("number") Then
                        If MatchNumber(c, Digits(query("number"))) Then found.Add(c)
                    ElseIf MatchWords(c, If(query.ContainsKey("who"), query("who"), "")) Then
                        found.Add(c)
                    End If
                Next
                answer = DataBody(found.ToArray()) : Return 200
            Case "POST"
                Dim o As JObject = ParseBody(body)
                If o Is Nothing Then answer = ErrorBody("Invalid JSON body") : Return 400
                If contact Is Nothing Then
                    contact = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    contact("id") = CStr(m_NextId)
                    m_NextId += 1
                    For Each f In Fields
                        contact(f) = ""
                    Next
                    Contacts(contact("id")) = contact
                End If
                For Each f In Fields
                    Dim v As String = Field(o, f)
                    If v IsNot Nothing Then contact(f) = v
                Next
                Dump()
                answer = DataBody(contact) : Return 200
            Case "DELETE"
                If contact Is Nothing Then answer = ErrorBody("Not found") : Return 404
                Contacts.Remove(id)
                Dump()
                answer = DataBody() : Return 200
        End Select
        answer = ErrorBody("Method not allowed") : Return 405
    End Function

    Private Function Ordered() As List(Of Dictionary(Of String, String))
        Return Contacts.Values.OrderBy(Function(c) Val(c("id"))).ToList()
    End Function

    Private Shared Function MatchNumber(c As Dictionary(Of String, String), digits As String) As Boolean
        If digits = "" Then Return False
        For Each f In {"phone1", "phone2", "phone3"}
            If CloudServer.Digits(c(f)).Contains(digits) Then Return True
        Next
        Return False
    End Function

    Private Shared Function MatchWords(c As Dictionary(Of String, String), who As String) As Boolean
        For Each w In who.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If c("name").IndexOf(w, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               c("company").IndexOf(w, StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        Next
        Return True
    End Function

    Private Shared Function Digits(s As String) As String
        Return New String((If(s, "")).Where(Function(ch) ch >= "0"c AndAlso ch <= "9"c).ToArray())
    End Function

    ' Parses a JSON object body; a body that only wraps one object (e.g. {"Entity":{...}}) is unwrapped.
    Private Shared Function ParseBody(body As String) As JObject
        Try
            Dim o As JObject = JObject.Parse(body)
            If o.Count = 1 AndAlso TypeOf o.Properties().First().Value Is JObject Then o = o.Properties().First().Value
            Return o
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function Field(o As JObject, name As String) As String
        Dim t As JToken = o.GetValue(name, StringComparison.OrdinalIgnoreCase)
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
        If TypeOf t Is JValue Then Return t.ToObject(Of String)()
        Return t.ToString(Formatting.None)
    End Function

    Private Shared Function Query(q As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair In q.TrimStart("?"c).Split("&"c)
            If pair = "" Then Continue For
            Dim kv As String() = pair.Split(New Char() {"="c}, 2)
            result(Unescape(kv(0))) = If(kv.Length > 1, Unescape(kv(1)), "")
        Next
        Return result
    End Function

    Private Shared Function Unescape(s As String) As String
        Return Uri.UnescapeDataString(s.Replace("+", " "))
    End Function

    Private Shared Function ToJson(c As Dictionary(Of String, String)) As JObject
        Dim o As New JObject(New JProperty("id", c("id")))
        For Each f In Fields
            o.Add(f, c(f))
        Next
        Return o
    End Function

    Private Shared Function DataBody(ParamArray items As Dictionary(Of String, String)()) As JObject
        Return New JObject(New JProperty("data", New JArray(items.Select(Function(c) ToJson(c)))))
    End Function

    Private Shared Function ErrorBody(message As String) As JObject
        Return New JObject(New JProperty("errors", New JArray(New JObject(New JProperty("message", message)))))
    End Function

    Private Shared Sub Reply(ctx As HttpListenerContext, status As Integer, answer As JObject)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(answer, Formatting.None))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
        Console.WriteLine("  -> " & status)
    End Sub

    Private Sub Dump()
        Dim all = Ordered()
        Console.WriteLine("Contacts held: " & all.Count)
        For Each c In all
            Console.WriteLine("  " & ToJson(c).ToString(Formatting.None))
        Next
    End Sub
End Class
