' The Device class tracks the device's call connections and publishes its events. Connections live
' in the Connections array, and the lookups lock its SyncRoot while they scan it. Each lookup
' returns a new Connection built from a clone of the stored entry, with AddCallActions applied to
' it. Every Post method stamps a packet with the next EventNo and fills an empty AccountId with
' DeviceId before calling RaiseDeviceEvent. PostStateEvent also empties Connections when the
' device goes on-hook in single-device mode. InitializeBase sets DeviceId from the configuration.
Imports System.Data.OleDb
Imports System.Net.Security
Imports System.Runtime.Serialization.Json
Imports System.Threading
Imports System.Web
Imports UCClient
Imports UCClient.dbPacket
Imports Newtonsoft.Json
Imports UCClient.Interfaces
Imports ClientLib.Extensions

Partial Public Class Device
    Implements IDevice
    Implements IDeviceTelephony
    Implements IDeviceMessaging
    Implements IDevicePeers
    Implements IDeviceContacts

    Private WithEvents m_DevUc As IDeviceAll

    Protected m_Error As String

    Private m_PopDDI As Boolean

    Friend m_Branding As IBranding
    Friend m_Branding2 As IBranding
    Friend m_DevTelephony As IDeviceTelephony

    Public Event DeviceEvent As IDevice.DeviceEventEventHandler Implements IDevice.DeviceEvent
    Public Event PendingEvent As IDevice.PendingEventEventHandler Implements IDevice.PendingEvent
    Private gContactCache As OleDbConnection
    Private m_LocationId As Long
    Private m_Contacts As dbPacket

    Friend m_Translate As Translation

    Private m_OverlayCode As String


    Private WithEvents m_Session As ClientTcpSession
    Private WithEvents m_EventsSession As ClientTcpSession

    Private m_SysUser As String
    Private m_SysPassword As String
    Private WithEvents m_OciSession As ClientTcpSession
    Private xOciLicense As dbPacket

    Public Property Id As String Implements IDevice.Id
        Get
            Return DeviceId
        End Get
        Set(value As String)
            DeviceId = value
        End Set
    End Property

    Public Property Disabled As Boolean Implements IDevice.Disabled
        Get
            Return m_Disabled
        End Get
        Set(value As Boolean)
            m_Disabled = value
        End Set
    End Property

    Public ReadOnly Property ActiveConnectionId As String
        Get
            Return m_ActiveConnectionId
        End Get
    End Property

    Public ReadOnly Property RingingConnectionId As String
        Get
            Return m_RingingConnectionId
        End Get
    End Property

    Public ReadOnly Property HeldConnectionId As String
        Get
            Return m_HeldConnectionId
        End Get
    End Property

    Public ReadOnly Property ConnectedConnectionId As String
        Get
            Return m_ConnectedConnectionId
        End Get
    End Property

    ''' <summary>
    ''' Passes an empty State, so an empty or "*" id matches the first connection in any state.
    ''' </summary>
    Public Function GetConnection(ConnectionId As String) As Connection
        Dim sState As String = ""
        Return GetConnection(ConnectionId, sState)
    End Function

    ''' <summary>
    ''' Both arguments are ByRef: on a match they are overwritten with the matched connection's id
    ''' and state. The caller gets a new Connection built from oConn.Clone(""), not the stored
    ''' entry.
    ''' </summary>
    Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection
        ' Any runtime error is logged through Common.DealError with the method name, and Resume
        ' Next continues at the following statement, so the method does not throw.
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ GetConnection")
        Resume Next
SkipError:
        ' "*" is treated like an empty id, which sends the search to the state-filter branch
        ' below.
        If ConnectionId = "*" Then
            ConnectionId = ""
        End If
        Dim xConn As dbPacket
        ' A 32-character id is parsed as a GUID written without hyphens and rewritten in the
        ' hyphenated 8-4-4-4-12 form that Guid.ToString gives. This lets it equal ids stored in
        ' that form.
        If Len(ConnectionId) = 32 Then
            Dim gId As Guid = Nothing
            If Guid.TryParse(ConnectionId, gId) Then
                ConnectionId = gId.ToString()
            End If
        End If
        ' The lock is held for the whole scan, so PostStateEvent's ReDim cannot resize the array
        ' mid-loop. A Return inside the block still releases the lock.
        SyncLock Connections.SyncRoot
            For Each oConn As Connection In Connections
                ' Nothing slots and entries with an empty Id are skipped, so they never match.
                If oConn IsNot Nothing AndAlso Len(oConn.Id) > 0 Then
                    If oConn.Id = ConnectionId Then
                        ConnectionId = oConn.Id
                        State = oConn.Value("State")
                        xConn = oConn.Clone("")
                        AddCallActions(xConn)
                        Return New Connection(xConn)
                    End If
                    ' With no id given, this returns the first connection whose state appears in
                    ' the comma-separated State list, or any connection when State is empty. Both
                    ' sides are enclosed in commas so that "CONN" does not match "CONNECTED" and
                    ' "CONNECTED" does not match "DISCONNECTED".
                    If Len(ConnectionId) = 0 AndAlso (InStr("," & State & ",", "," & oConn.Value("State") & ",", CompareMethod.Text) Or Len(State) = 0) Then
                        ConnectionId = oConn.Id
                        State = oConn.Value("State")
                        xConn = oConn.Clone("")
                        AddCallActions(xConn)
                        Return New Connection(xConn)
                    End If
                End If
            Next
        End SyncLock
        ' Reached when no entry matches or the array holds no usable entries.
        Return Nothing
    End Function

    Public Property State As String Implements IDevice.State
        Get
            Return m_State
        End Get
        Set(value As String)
            m_State = value
        End Set
    End Property

    ''' <summary>
    ''' An identical configuration returns SUCCESS early, leaving m_ConfigChanged untouched. Any
    ''' other value is stored and flagged as changed. A Nothing or invalid configuration is swapped
    ''' for an empty "Configuration" packet.
    ''' </summary>
    Friend Function InitializeBase(Config As dbPacket) As dbResult
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ InitializeBase")
        Resume Next
SkipError:
        If m_Config IsNot Nothing AndAlso m_Config.Equals(Config) Then
            Return New dbResult("SUCCESS")
        End If
        m_Config = Config
        m_ConfigChanged = True
        If m_Config Is Nothing OrElse Not m_Config.Valid() Then
            m_Config = New dbPacket("Configuration")
        End If
        ' Common.GetGuid(False) is passed as the second argument of Value when "Id" is read.
        DeviceId = m_Config.Value("Id", Common.GetGuid(False))
        AppendLog("Initializing", "")
        Return New dbResult("SUCCESS")
    End Function

    ''' <summary>
    ''' Positions are 1-based and count only non-Nothing entries with a non-empty Id. An index of 0
    ''' or one past the count returns Nothing. iIndex is never changed, despite being ByRef.
    ''' </summary>
    Public Function GetConnection(ByRef iIndex As Integer) As Connection
        Dim iCount As Integer
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ GetConnection (Index)")
        Resume Next
SkipError:
        Dim xConn As dbPacket
        For Each oConn As Connection In Connections
            If oConn IsNot Nothing AndAlso Len(oConn.Id) > 0 Then
                iCount = iCount + 1
                If iCount = iIndex Then
                    xConn = oConn.Clone("")
                    AddCallActions(xConn)
                    Return New Connection(xConn)
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts the same entries that GetConnection(Index) numbers, so valid indexes run from 1 to
    ''' ConnectionsCount.
    ''' </summary>
    Public ReadOnly Property ConnectionsCount As Integer
        Get
            On Error GoTo HandleError
            GoTo SkipError
HandleError:
            Common.DealError(Err.Description & " @ ConnectionsCount")
            Resume Next
SkipError:
            Dim iCount As Integer = 0
            SyncLock Connections.SyncRoot
                For Each oConn As Connection In Connections
                    If oConn IsNot Nothing AndAlso Len(oConn.Id) > 0 Then
                        iCount = iCount + 1
                    End If
                Next
            End SyncLock
            Return iCount
        End Get
    End Property

    ''' <summary>
    ''' Default property: device(sId) gives the 1-based position that GetConnection(Index) uses, or
    ''' 0 if no entry has that id. For entries [Nothing, A, B], "B" gives 2.
    ''' </summary>
    Default Public ReadOnly Property ConnectionIndex(sId As String) As Integer
        Get
            On Error GoTo HandleError
            GoTo SkipError
HandleError:
            Common.DealError(Err.Description & " @ ConnectionIndex")
            Resume Next
SkipError:
            Dim iCount As Integer = 0
            SyncLock Connections.SyncRoot
                For Each oConn As Connection In Connections
                    If oConn IsNot Nothing AndAlso Len(oConn.Id) > 0 Then
                        iCount = iCount + 1
                        If oConn.Id = sId Then
                            Return iCount
                        End If
                    End If
                Next
            End SyncLock
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The caller's Vars packet is changed in place. Its Event becomes "Private", and the real
    ''' event name goes under "Private\Event".
    ''' </summary>
    Private Sub PostPrivateEvent(sEvent As String, Optional Vars As dbPacket = Nothing)
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ PostPrivateEvent")
        Resume Next
SkipError:
        If Vars Is Nothing Then
            Vars = New dbPacket("Packet")
        End If
        ' EventNo is shared by every Post method, so events are numbered in posting order. It
        ' counts up to 100000 and then wraps to 1, as in 99999, 100000, 1.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = "Private"
        Vars.Value("Private\Event") = sEvent
        ' DeviceId fills AccountId only when the caller has not set one.
        If Len(Vars.Value("AccountId")) = 0 Then
            Vars.Value("AccountId") = DeviceId
        End If
        RaiseDeviceEvent(Vars)
    End Sub

    ''' <summary>
    ''' Same numbering and AccountId rule as PostPrivateEvent, but sEvent is written straight into
    ''' Event.
    ''' </summary>
    Friend Sub PostEvent(sEvent As String, Optional Vars As dbPacket = Nothing)
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ PostEvent")
        Resume Next
SkipError:
        If Vars Is Nothing Then
            Vars = New dbPacket()
        End If
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = sEvent
        If Len(Vars.Value("AccountId")) = 0 Then
            Vars.Value("AccountId") = DeviceId
        End If
        RaiseDeviceEvent(Vars)
    End Sub

    Friend Sub PostEventError(sError As String)
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ PostEventError")
        Resume Next
SkipError:
        Dim xEvent As New dbPacket()
        ' The text is passed through QT once, so the log line and the ERROR event carry the same
        ' string.
        sError = QT(sError, False, ApplicationName(), "")
        AppendLog(QT("Error:", False, "", "") & " " & sError, "")
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        xEvent.Value("EventNo") = EventNo
        xEvent.Value("Event") = "ERROR"
        xEvent.Value("Text") = sError
        If Len(xEvent.Value("AccountId")) = 0 Then
            xEvent.Value("AccountId") = DeviceId
        End If
        RaiseDeviceEvent(xEvent)
    End Sub

    ''' <summary>
    ''' Logs and raises an INFO event. Unlike PostEventError, sInfo itself is not passed through QT.
    ''' </summary>
    Friend Sub PostEventInfo(sInfo As String)
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ PostEventInfo")
        Resume Next
SkipError:
        Dim xEvent As New dbPacket()
        AppendLog(QT("Information:", False, "", "") & " " & sInfo, "")
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        xEvent.Value("EventNo") = EventNo
        xEvent.Value("Event") = "INFO"
        xEvent.Value("Text") = sInfo
        If Len(xEvent.Value("AccountId")) = 0 Then
            xEvent.Value("AccountId") = DeviceId
        End If
        RaiseDeviceEvent(xEvent)
    End Sub

    ''' <summary>
    ''' m_State is kept in upper case, so an unchanged state is caught whatever the argument's case.
    ''' For example, "onhook" while m_State is "ONHOOK" exits without any event.
    ''' </summary>
    Protected Sub PostStateEvent(sDeviceState As String, Optional sAvailability As String = "")
        On Error GoTo HandleError
        GoTo SkipError
HandleError:
        Common.DealError(Err.Description & " @ PostStateEvent")
        Resume Next
SkipError:
        If m_State = UCase(sDeviceState) Then
            Exit Sub
        End If
        Dim xEvent As New dbPacket("Packet")
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        xEvent.Value("EventNo") = EventNo
        xEvent.Value("Event") = "STATEUPDATE"
        ' m_State is updated before the connection cleanup and the raise, so the new state is
        ' already visible while the CONNECTIONREMOVE events go out.
        m_State = UCase(sDeviceState)
        xEvent.Value("State") = m_State
        ' Availability changes only when one is given. Otherwise m_Availability is kept and the
        ' event has no Availability value.
        If Len(sAvailability) > 0 Then
            m_Availability = UCase(sAvailability)
            xEvent.Value("Availability") = m_Availability
        End If
        If Len(xEvent.Value("AccountId")) = 0 Then
            xEvent.Value("AccountId") = DeviceId
        End If
        ' This checks the raw argument, so only exactly "ONHOOK" clears connections. It also
        ' requires single-device mode and an array with more than slot 0.
        If sDeviceState = "ONHOOK" AndAlso Not m_MultiDev AndAlso UBound(Connections) > 0 Then
            SyncLock Connections.SyncRoot
                For Each oConn As Connection In Connections
                    If oConn IsNot Nothing AndAlso oConn.Valid() Then
                        ' Each valid connection is announced as CONNECTIONREMOVE with its own
                        ' EventNo. These are raised before the STATEUPDATE event.
                        Dim xRemove As dbPacket = oConn.Clone("")
                        xRemove.Value("AccountId") = DeviceId
                        xRemove.Value("Event") = "CONNECTIONREMOVE"
                        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
                        xRemove.Value("EventNo") = EventNo
                        RaiseDeviceEvent(xRemove)
                    End If
                Next
                ' The array shrinks to its single slot 0. ReDim Preserve keeps whatever that slot
                ' already held.
                ReDim Preserve Connections(0)
            End SyncLock
        End If
        ' The state update is raised last, after every removal event for this change.
        RaiseDeviceEvent(xEvent)
    End Sub
End Class
