' Stand-in for the host's library (UCClient.Interfaces): not the host's own code. See README.md.
' The interfaces hold exactly the members that the plug-in's Device implements or calls.
Imports System.Drawing

Namespace UCClient.Interfaces

    Public Interface IDevice
        Property Id As String
        Property Disabled As Boolean
        Property State As String
        Event DeviceEvent(Vars As dbPacket)
        Event PendingEvent(Result As dbResult)
        Function Initialize(Config As dbPacket) As dbResult
        Function Load() As dbResult
        Function Unload() As dbResult
        Function Configure(Config As dbPacket) As dbResult
        Function GetProperty(sProperty As String) As Object
        Sub SetProperty(sProperty As String, value As Object)
        Function GetPicture(sPicture As String) As Image
        Function GetPicture(sPicture As String, sState As String) As Image
        Function DoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult
        Function GetContactData(sType As String, sContactId As String) As dbResult
    End Interface

    Public Interface IDeviceTelephony
        Function MakeCall(sNumber As String, Optional sCustom As String = "") As dbResult
        Function Answer(ConnectionId As String) As dbResult
        Function Hangup(ConnectionId As String) As dbResult
        Function Hold(ConnectionId As String) As dbResult
        Function Unhold(ConnectionId As String) As dbResult
        Function Deflect(ConnectionId As String, Number As String) As dbResult
        Function Pickup(sNumber As String) As dbResult
        Function TransferBlind(ConnectionId As String, sDest As String) As dbResult
        Function TransferVM(ConnectionId As String, Number As String) As dbResult
        Function SetupTransfer(ConnectionId As String, sDest As String) As dbResult
        Function SetupConference(ConnectionId As String, sDest As String) As dbResult
        Function TransferCancel(ConnectionId As String, ConsultId As String) As dbResult
        Function TransferComplete(ConnectionId As String, ConsultId As String) As dbResult
        Function ConferenceComplete(ConnectionId As String, ConsultId As String) As dbResult
        Function SendDTMF(ConnectionId As String, DTMF As String) As dbResult
        Function ConnectionCommand(sCommand As String, sDestination As String) As dbResult
        Function GetConnectionId(sState As String) As String
        Function GetCalls(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
        Function Feature(sCode As String, sState As String) As dbResult
        Function DoAction(sAction As String, sContactId As String) As dbResult
        Function AgentLogin(sAgent As String, sGroup As String, sPassword As String) As dbResult
        Function AgentLogout(sAgent As String, sGroup As String) As dbResult
        Function AgentChangeState(sAgent As String, sState As String) As dbResult
        Function RecordStart(ConnectionId As String, Filename As String) As dbResult
        Function RecordStop(ConnectionId As String) As dbResult
        Function RecordSuspend(ConnectionId As String) As dbResult
        Function RecordResume(ConnectionId As String) As dbResult
    End Interface

    Public Interface IDeviceMessaging
        Function GetMessages(Filter As dbPacket, iMaxRows As Integer) As dbResult
        Function GetThreads(Filter As dbPacket, iMaxRows As Integer) As dbResult
    End Interface

    Public Interface IDevicePeers
        Event PeerEvent(Vars As dbPacket)
        Function GetPeer(sId As String) As dbPacket
        Function GetPeers() As dbPacket
        Function GetPeers(Filter As dbPacket) As dbPacket
    End Interface

    Public Interface IDeviceContacts
        Function Save(sType As String, sEntityId As String, xValues As dbPacket) As dbResult
        Function Delete(sType As String, sEntityId As String) As dbResult
        Sub FirstAddContact(xPacket As dbPacket, sType As String)
    End Interface

    Public Interface IDeviceAll
        Inherits IDevice, IDeviceTelephony, IDeviceMessaging, IDevicePeers, IDeviceContacts
    End Interface

    Public Interface IBranding
        ReadOnly Property Id As String
        Function GetText(sKey As String, sDefault As String) As String
        Function GetInteger(sKey As String, iDefault As Integer) As Integer
    End Interface

    Public Interface IEquipment
    End Interface

    Public Enum ValidationResult
        Ignored = 1
    End Enum

End Namespace
