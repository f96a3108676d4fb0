' Stands in for the softphone's local API on 127.0.0.1:5505 (a stand-in, not the real phone).
' Console front end: ring <number> | end | quit. At end of standard input it keeps serving.
Module Program
    Sub Main(args As String())
        Dim server As New PhoneServer(If(args.Length > 0, args(0), ""))
        server.Start()
        Console.WriteLine("Softphone stand-in listening on 127.0.0.1:" & server.Port)
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Thread.Sleep(Timeout.Infinite)
            line = line.Trim()
            If line = "quit" Then
                Exit Do
            ElseIf line = "end" Then
                server.EndCall()
            ElseIf line.StartsWith("ring ") Then
                server.RingIn(line.Substring(5).Trim())
            ElseIf line <> "" Then
                Console.WriteLine("commands: ring <number> | end | quit")
            End If
        Loop
        server.Stop()
    End Sub
End Module
