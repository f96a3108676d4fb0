' Stands in for the softphone's local API on 127.0.0.1:5505 (a stand-in, not the real phone).
' Usage: Softphone.exe [contacts file]; it serves until it is stopped.
Module Program
    Sub Main(args As String())
        Dim server As New PhoneServer(If(args.Length > 0, args(0), ""))
        server.Start()
        Console.WriteLine("Softphone stand-in listening on 127.0.0.1:" & server.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
