' The start: a short program that does the host's part and no more. It creates Device, hands it
' the host's default branding and the configuration, calls Initialize and Load, prints every
' DeviceEvent and PendingEvent, and calls the Device's public methods from typed commands on the
' thread of its Windows Forms message loop, where the host's screens would call them.
'   Example.exe [configuration file] [Key=Value …] [Branding.Key=Value …] [-trace]
' A command is a method name and its arguments, separated by spaces ("quoted" where they hold
' spaces); a packet argument is written Key=Value;Key=Value, e.g.
'   GetProperty COUNTRIES      Save Contact dora "Contact=Dora Ng;Telephone\Phone1=01134960001"
Imports System.Reflection
Imports devMELMEFEN

Module Program
    Private WithEvents m_Device As Device
    Private m_Ui As Control

    <STAThread>
    Sub Main(args As String())
        Dim xConfig As New dbPacket("Configuration")
        Dim sBranding As New List(Of String)
        Dim sSettings As New List(Of String)
        If args.Length > 0 AndAlso File.Exists(args(0)) Then sSettings.AddRange(File.ReadAllLines(args(0)))
        sSettings.AddRange(args.Skip(If(args.Length > 0 AndAlso File.Exists(args(0)), 1, 0)))
        For Each sLine As String In sSettings
            If sLine = "-trace" Then Trace.Listeners.Add(New ConsoleTraceListener()) : Continue For
            If InStr(sLine, "=") = 0 OrElse Left(sLine, 1) = "#" Then Continue For
            If Left(sLine, 9) = "Branding." Then sBranding.Add(Mid(sLine, 10)) Else xConfig.Value(Left(sLine, InStr(sLine, "=") - 1)) = Mid(sLine, InStr(sLine, "=") + 1)
        Next

        ' Mono's Registry.GetValue gives the default for a missing key, where Windows gives Nothing:
        ' as on a machine where no serial number is registered, its key is there and empty.
        If Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Classes\h3file") Is Nothing Then Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\h3file", "", "")
        m_Ui = New Control()
        m_Ui.CreateControl()
        m_Device = New Device()
        m_Device.SetProperty("TRANSLATION", New Translation())
        m_Device.SetProperty("BRANDING", New Branding("Default", sBranding.ToArray()))
        m_Device.SetProperty("BRANDING2", Nothing)
        Print("Initialize", m_Device.Initialize(xConfig))
        Print("Load", m_Device.Load())

        Dim oConsole As New Threading.Thread(AddressOf ReadCommands)
        oConsole.IsBackground = True
        oConsole.Start()
        Application.Run()
    End Sub

    Private Sub ReadCommands()
        Do
            Dim sLine As String = Console.ReadLine()
            If sLine Is Nothing OrElse sLine = "quit" Then Exit Do
            If Len(Trim(sLine)) > 0 Then m_Ui.Invoke(Sub() RunCommand(sLine))
        Loop
        m_Ui.Invoke(Sub()
                        Print("Unload", m_Device.Unload())
                        Application.Exit()
                    End Sub)
    End Sub

    ''' <summary>Calls the Device's public method of that name with the typed arguments.</summary>
    Private Sub RunCommand(sLine As String)
        Dim sWords As List(Of String) = Text.RegularExpressions.Regex.Matches(sLine, """([^""]*)""|(\S+)").Cast(Of Text.RegularExpressions.Match).Select(Function(m) If(m.Groups(1).Success, m.Groups(1).Value, m.Value)).ToList()
        Dim oMethod As MethodInfo = GetType(Device).GetMethods().FirstOrDefault(Function(m) String.Equals(m.Name, sWords(0), StringComparison.OrdinalIgnoreCase) AndAlso m.GetParameters().Length >= sWords.Count - 1 AndAlso m.GetParameters().Count(Function(p) Not p.IsOptional) <= sWords.Count - 1)
        If oMethod Is Nothing Then Console.WriteLine("No such command: " & sWords(0)) : Exit Sub
        Dim oArgs As New List(Of Object)
        For Each oParameter As ParameterInfo In oMethod.GetParameters()
            If oArgs.Count + 1 >= sWords.Count Then oArgs.Add(oParameter.DefaultValue) : Continue For
            Dim sArg As String = sWords(oArgs.Count + 1)
            If oParameter.ParameterType.IsAssignableFrom(GetType(dbPacket)) Then
                Dim xPacket As dbPacket = Nothing
                If Len(sArg) > 0 Then xPacket = New dbPacket("Packet", Replace(sArg, ";", "&"))
                oArgs.Add(xPacket)
            Else
                oArgs.Add(Convert.ChangeType(sArg, If(oParameter.ParameterType.IsByRef, oParameter.ParameterType.GetElementType(), oParameter.ParameterType)))
            End If
        Next
        Print(oMethod.Name, oMethod.Invoke(m_Device, oArgs.ToArray()))
    End Sub

    Private Sub Print(sWhat As String, oValue As Object)
        If TypeOf oValue Is dbResult Then
            Dim xResult As dbResult = oValue
            Console.WriteLine(sWhat & ": " & xResult.Value("Result") & " " & xResult.Value("ErrorCode") & " " & xResult.Packet.OuterXml)
        ElseIf TypeOf oValue Is dbPacket Then
            Console.WriteLine(sWhat & ": " & CType(oValue, dbPacket).OuterXml)
        Else
            Console.WriteLine(sWhat & ": " & If(oValue, "(nothing)").ToString())
        End If
    End Sub

    Private Sub m_Device_DeviceEvent(Vars As dbPacket) Handles m_Device.DeviceEvent
        Console.WriteLine("DeviceEvent " & Vars.Value("Event") & ": " & Vars.OuterXml)
    End Sub

    Private Sub m_Device_PendingEvent(Result As dbResult) Handles m_Device.PendingEvent
        Print("PendingEvent", Result)
    End Sub
End Module
