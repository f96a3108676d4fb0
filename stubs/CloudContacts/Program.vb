' Stands in for the cloud contacts web API (a stand-in, not the real service).
' Usage: CloudContacts.exe [port] [user] [password]   (defaults 5580 user password)
Module Program
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 5580)
        Dim user As String = If(args.Length > 1, args(1), "user")
        Dim password As String = If(args.Length > 2, args(2), "password")
        Dim server As New CloudServer(port, user, password)
        server.Start()
        Console.WriteLine("Cloud contacts stand-in listening on http://127.0.0.1:" & port & "/cloudcontacts/api/v1/")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
