' Test helpers: a Device created and driven as the host does, the softphone's stand-in with a
' contacts file of the test's own, and listeners on this machine that refuse.
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Softphone

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class HostedDevice
    Implements IDisposable

    Public WithEvents Device As New Device()
    Public ReadOnly Events As New List(Of dbPacket)
    Public Phone As PhoneServer

    Public Const Manchester As String = "LocationAreaId=2&LocationCountry=44"
    Public Const LocalUser As String = "0;Sam Local;Sam;Local;sip:+441614960000@softphone.local;+441614960000;;;200;sam.local@example.com"
    Public Const Contacts As String = "1;Ann Lee;Ann;Lee;;+441614960123;07700900123;;201" & vbLf & "2;Bob Stone;Bob;Stone;;02079460456"

    ''' <summary>
    ''' The host's configuration file points the plug-in's web services at stand-ins on this machine
    ''' (see example/App.config); the test runner's application domain under Mono reads no such file,
    ''' so the same settings are given here.
    ''' </summary>
    Shared Sub New()
        Dim oSettings As Object = Type.GetType("devMELMEFEN.My.MySettings, devMELMEFEN").GetProperty("Default").GetValue(Nothing)
        oSettings("CloudUrl") = "http://127.0.0.1:5580/cloudcontacts/api/v1/"
        oSettings("MELMEFEN_BroadworksReg_LicensingService") = "http://127.0.0.1:5581/licensingservice.asmx"
    End Sub

    ''' <summary>The host's part: branding, configuration, Initialize and Load, with a softphone when contacts are given.</summary>
    Public Sub New(sConfig As String, Optional sContacts As String = Nothing, Optional sBranding As String() = Nothing)
        NoSerialRegistered()
        If sContacts IsNot Nothing Then
            Dim sFile As String = Path.GetTempFileName()
            File.WriteAllText(sFile, sContacts)
            Phone = New PhoneServer(sFile)
            Phone.Start()
        End If
        Device.SetProperty("BRANDING", New Branding("Default", If(sBranding, {})))
        Device.SetProperty("BRANDING2", Nothing)
        Device.Initialize(New dbPacket("Configuration", "Id=" & Guid.NewGuid().ToString("N") & "&" & sConfig))
        Device.Load()
    End Sub

    ''' <summary>
    ''' Mono's Registry.GetValue gives the default for a key that is missing, where Windows gives
    ''' Nothing: the key of the serial number is made empty, as on a machine where none is registered.
    ''' </summary>
    Public Shared Sub NoSerialRegistered()
        If Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Classes\h3file") Is Nothing Then Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\h3file", "", "")
    End Sub

    Private Sub Device_DeviceEvent(Vars As dbPacket) Handles Device.DeviceEvent
        SyncLock Events
            Events.Add(Vars.Clone(""))
        End SyncLock
    End Sub

    ''' <summary>The first event (after those already seen) of that kind whose value matches, waited for.</summary>
    Public Function WaitFor(sEvent As String, Optional sPath As String = "", Optional sValue As String = "", Optional iSkip As Integer = 0) As dbPacket
        For i As Integer = 1 To 150
            SyncLock Events
                Dim xFound = Events.Skip(iSkip).FirstOrDefault(Function(x) x.Value("Event") = sEvent AndAlso (sPath = "" OrElse x.Value(sPath) = sValue))
                If xFound IsNot Nothing Then Return xFound
            End SyncLock
            Application.DoEvents()
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("No " & sEvent & " " & sPath & "=" & sValue)
    End Function

    Public Function EventCount() As Integer
        SyncLock Events
            Return Events.Count
        End SyncLock
    End Function

    ''' <summary>Waits until the phone's contacts have reached the device.</summary>
    Public Sub WaitForPeers()
        For i As Integer = 1 To 100
            If Device.Search("", New dbFilter("Who", "Bob")).Entities.Count > 0 Then Exit Sub
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("No peers")
    End Sub

    Public Function Sent(sCommand As String) As String
        For i As Integer = 1 To 50
            SyncLock Phone.Commands
                Dim sFound As String = Phone.Commands.FirstOrDefault(Function(s) s.Contains("cmd=" & sCommand))
                If sFound IsNot Nothing Then Return sFound
            End SyncLock
            Thread.Sleep(100)
        Next
        Return ""
    End Function

    ''' <summary>Stops the device's reconnecting (a host would drop it) and the phone.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim eFlags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        GetType(Device).GetField("m_Startup", eFlags).SetValue(Device, -999)
        CType(GetType(Device).GetField("_m_Session", eFlags).GetValue(Device), ClientTcpSession)?.Close()
        If Phone IsNot Nothing Then Phone.Stop()
    End Sub
End Class

''' <summary>A listener on this machine that answers every HTTP request with a refusal.</summary>
Public Class RefusingWebServer
    Implements IDisposable

    Private ReadOnly m_Listener As New HttpListener()
    Public Requests As Integer

    Public Sub New(iPort As Integer, sAnswer As String, Optional iStatus As Integer = 200)
        m_Listener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
        m_Listener.Start()
        Dim oThread As New Thread(Sub()
                                      Try
                                          Do
                                              Dim oContext As HttpListenerContext = m_Listener.GetContext()
                                              Interlocked.Increment(Requests)
                                              Dim bAnswer As Byte() = Text.Encoding.UTF8.GetBytes(sAnswer)
                                              oContext.Response.StatusCode = iStatus
                                              oContext.Response.ContentType = "text/xml"
                                              oContext.Response.OutputStream.Write(bAnswer, 0, bAnswer.Length)
                                              oContext.Response.Close()
                                          Loop
                                      Catch ex As Exception
                                      End Try
                                  End Sub)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Close()
    End Sub
End Class
