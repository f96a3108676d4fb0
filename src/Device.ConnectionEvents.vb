' Turns raw connection state changes into device events and keeps the shared Connections table up
' to date. PostConnectionEvent maps the incoming state to an event type, then, under the
' Connections.SyncRoot lock, finds or allocates the connection's slot, merges the new values into
' it and works out the overall device state. After the lock it calls SetActiveConnection and
' AddCallActions, which attaches the softkey list, then raises the event through RaiseDeviceEvent
' and posts the device state. RaiseDeviceEvent and PostPendingEvent raise their events while
' holding syncDeviceEvent, so handlers for the two events never run at the same time. Each method
' reports errors through DealError and resumes at the next statement.
Imports System.Windows.Forms
Imports System.Xml.XPath
Imports System.Web.HttpUtility
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports UCClient.Common
Imports Newtonsoft.Json
Imports UCClient
Imports UCClient.Interfaces


Partial Public Class Device
    Implements IDevice
    Implements IDeviceTelephony
    Implements IDeviceMessaging
    Implements IDevicePeers
    Implements IDeviceContacts

    '--- Update status information about a subscribed or connected contact
    Private Sub PostConnectionEvent(ByVal ConnId As String, ByVal sState As String, Optional ByVal Vars As dbPacket = Nothing)
        ' Because of Resume Next, a failing step is only reported and the later steps still run,
        ' possibly on a packet that was only partly updated.
        On Error GoTo EH
        Dim i As Integer
        Dim oC As Connection
        Dim iConnId As Integer
        Dim sNumber As String
        Dim sDeviceState As String
        Dim sCallerTel As String, sCalledTel As String

        sDeviceState = "ONHOOK"
        ' An empty connection id posts nothing at all, not even a device state.
        If Len(ConnId) = 0 Then
            Exit Sub
        End If

        If Vars Is Nothing Then
            Vars = New dbPacket()
        End If

        sState = UCase(sState)

        ' CLEARED keeps sState and marks a removal. REFRESH takes its state from the packet.
        ' UPDATE leaves sState as "UPDATE" so the stored state is used later. A leading underscore
        ' marks a private state and empties sState so the stored State stays unchanged.
        If sState = "CLEARED" Then
            Vars.Value("Event") = "CONNECTIONREMOVE"
        ElseIf sState = "REFRESH" Then
            sState = Vars.Value("State")
        ElseIf sState = "UPDATE" Then
            Vars.Value("Event") = "CONNECTIONUPDATE"

        ElseIf Left(sState, 1) = "_" Then
            Vars.Value("Event") = "Private"
            Vars.Value("Private\State") = sState
            sState = ""
        Else
            Vars.Value("Event") = "CONNECTIONUPDATE"
            Vars.Value("State") = sState
        End If

        ' The compare ignores case, so state "RINGING" finds ",Ringing," and the number becomes
        ' CallerTel, while "DIALING" makes it CalledTel. Number is then blanked so the merge
        ' doesn't keep it as a top-level value.
        sNumber = Vars.Value("Number")
        If Len(sNumber) > 0 Then
            If InStr(",Ringing,Queued,", "," & sState & ",", CompareMethod.Text) > 0 Then
                Vars.Value("Call\CallerTel") = sNumber '--- incoming
            Else
                Vars.Value("Call\CalledTel") = sNumber '--- outgoing
            End If
            Vars.Value("Number") = ""
        End If

        SyncLock Connections.SyncRoot
            If Len(ConnId) > 0 Then
                ' iConnId remembers the first slot with an empty Id that the loop passes, so it
                ' can be reused. Slot 0 is never searched or used.
                iConnId = 0
                For i = 1 To UBound(Connections)
                    If Connections(i).Id = ConnId Then

                        If sState = "UPDATE" Then
                            sState = Connections(i).State
                        End If

                        ' DurationTotal is the seconds from the stored Start (UTC) to now. A
                        ' connection with no Start gets 0.
                        Connections(i).Value("Call\DurationTotal") = DateDiff(DateInterval.Second, CDate(Connections(i).Value("Start", Date.Now.ToUniversalTime)), Date.Now.ToUniversalTime)

                        Exit For
                    End If
                    If iConnId = 0 Then
                        If Len(Connections(i).Id) = 0 Then
                            iConnId = i
                        End If
                    End If
                Next

                ' An UPDATE for an id that is not in the table still reads "UPDATE" here, so it is
                ' dropped without taking a slot or raising any event.
                If sState = "UPDATE" Then
                    Exit Sub
                End If

                ' When no slot matched, the For loop leaves i at UBound+1. A free slot is reused
                ' if one exists; otherwise the array grows by one. For example, UBound 3 with no
                ' free slot gives i = 4 and Connections(0 To 4).
                If i > UBound(Connections) Then
                    If iConnId > 0 Then
                        i = iConnId
                    Else
                        ReDim Preserve Connections(0 To i)
                        Connections(i) = New Connection()
                    End If
                    ' This UTC Start is what DurationTotal is measured from on later events.
                    Connections(i).Value("Start") = Date.Now.ToUniversalTime

                    Connections(i).Value("Id") = ConnId

                    '--- avoid problems with the Syslog running in another timezone
                    Connections(i).Value("_LocalStart") = Now

                    ' Direction is only inferred from the first state seen. Other starting states
                    ' leave it unset, and AddCallActions repeats the same inference on the
                    ' outgoing packet.
                    If Connections(i).HasValue("Direction") = False Then
                        Select Case sState
                            Case "DIALTONE", "DIALING", "RINGBACK"
                                Connections(i).Value("Direction") = "O" '--- outgoing call 
                            Case "RINGING"
                                Connections(i).Value("Direction") = "I" '--- incoming call 
                        End Select
                    End If
                End If

            End If

            If Vars.Value("Event") = "CONNECTIONUPDATE" Then

                ' A stored contact is replaced when the incoming Tel is non-empty and the Tel,
                ' ForeignId or Name differs, or when Refresh is set. The "#" default makes a first
                ' contact always count as different. An absent ForeignId on both sides compares as
                ' "@@@" = "@@@", and an absent incoming Name defaults to the stored one, so
                ' neither counts as a change.
                If Vars.HasSubPacket("Call\CallerContact") Then
                    sCallerTel = Vars.Value("Call\CallerContact\Tel")
                    If (Len(sCallerTel) > 0 AndAlso (Connections(i).Value("Call\CallerContact\Tel", "#") <> sCallerTel OrElse
                           Vars.Value("Call\CallerContact\ForeignId", "@@@") <> Connections(i).Value("Call\CallerContact\ForeignId", "@@@") OrElse
                           Vars.Value("Call\CallerContact\Name", Connections(i).Value("Call\CallerContact\Name", "@@@")) <> Connections(i).Value("Call\CallerContact\Name", "@@@") OrElse
                           IsTrue(Vars.Value("Refresh")))) Then
                        ' The old contact is removed before the merge so that fields from a
                        ' previous contact don't survive next to the new ones.
                        Connections(i).SubPacket("Call", False).Remove("CallerContact")
                        Select Case Vars.Value("Call\CallerContact\ClassType")
                            Case "CI", "CU"
                                If m_MinSearchLen > 0 Then
                                End If
                        End Select
                    End If
                End If

                If Vars.HasSubPacket("Call\CalledContact") Then
                    sCalledTel = Vars.Value("Call\CalledContact\Tel")
                    If (Len(sCalledTel) > 0) Then
                        If (Connections(i).Value("Call\CalledContact\Tel", "#") <> sCalledTel OrElse
                           Vars.Value("Call\CalledContact\ForeignId", "@@@") <> Connections(i).Value("Call\CalledContact\ForeignId", "@@@") OrElse
                           Vars.Value("Call\CalledContact\Name", Connections(i).Value("Call\CalledContact\Name", "@@@")) <> Connections(i).Value("Call\CalledContact\Name", "@@@") OrElse
                           IsTrue(Vars.Value("Refresh"))) Then
                            ' The callee contact follows the same replacement rule as the caller.
                            Connections(i).SubPacket("Call", False).Remove("CalledContact")
                            Select Case Vars.Value("Call\CalledContact\ClassType")
                                Case "CI", "CU"
                                    If m_MinSearchLen > 0 Then
                                    End If
                            End Select
                        End If
                    End If
                End If
            End If

            If Connections(i).HasValue("Call\CallerContact\Icon") Then
                Vars.Value("Call\CallerContact\DisplayName") = ""
            End If
            If Connections(i).HasValue("Call\CalledContact\Icon") Then
                Vars.Value("Call\CalledContact\DisplayName") = ""
            End If

            ' When the packet has no DisplayTel, it falls back to the raw Tel.
            If Vars.HasValue("Call\CallerContact\DisplayTel") = False Then
                Vars.Value("Call\CallerContact\DisplayTel") = Vars.Value("Call\CallerContact\Tel")
            End If
            If Vars.HasValue("Call\CalledContact\DisplayTel") = False Then
                Vars.Value("Call\CalledContact\DisplayTel") = Vars.Value("Call\CalledContact\Tel")
            End If

            ' The merge goes into the stored record, and the clone then goes out. The event
            ' therefore carries the whole accumulated connection, not just the fields that
            ' changed.
            Connections(i).Merge(Vars, False)

            Vars = Connections(i).Clone("")
            ' Len is used as a Boolean here. A private state, whose sState was emptied, reports
            ' the stored State instead of changing it.
            If Len(sState) Then
                Connections(i).Value("State") = sState
            Else
                Vars.Value("State") = Connections(i).Value("State")
            End If

            Vars.Value("ConnectionId") = ConnId

            ' The finished call goes to FirstWriteCall before its slot is replaced by a new
            ' Connection. The array never shrinks.
            If UCase(sState) = "CLEARED" Then
                FirstWriteCall(Vars)
                Connections(i) = New Connection()
            End If

            ' OFFLINE wins. Otherwise the first RINGING slot stops the scan, HELD or HELDXFER
            ' gives HELD but keeps scanning, and any other state seen before a held slot gives
            ' OFFHOOK and stops. For example, [CONNECTED, RINGING] gives OFFHOOK, [HELD, RINGING]
            ' gives RINGING, and no active connection leaves ONHOOK. This loop reuses i, so
            ' nothing after it reads Connections(i).
            If m_State = "OFFLINE" Then
                sDeviceState = m_State
            Else
                For i = 1 To UBound(Connections)
                    oC = Connections(i)
                    If Not oC Is Nothing Then
                        If Len(oC.Id) Then

                            Select Case oC.State
                                Case "RINGING"
                                    sDeviceState = "RINGING"
                                    Exit For
                                Case "HELD", "HELDXFER"
                                    sDeviceState = "HELD"
                                Case Else
                                    If sDeviceState <> "HELD" Then
                                        sDeviceState = "OFFHOOK"
                                        Exit For
                                    End If
                            End Select
                        End If
                    End If
                Next i
            End If
        End SyncLock

        ' SetActiveConnection runs before AddCallActions and before the Reset check, both of which
        ' read the m_*ConnectionId fields.
        SetActiveConnection()

        AddCallActions(Vars)

        ' Reset is flagged only when a clear leaves no active connection id.
        If sState = "CLEARED" And Len(m_ActiveConnectionId) = 0 Then
            Vars.Value("Reset") = "1"
        End If

        ' The counter wraps, so after 100000 the next event number is 1.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        If Len(Vars.Value("AccountId")) = 0 Then
            Vars.Value("AccountId") = DeviceId
        End If

        RaiseDeviceEvent(Vars)

        PostStateEvent(sDeviceState, "")

        Exit Sub
EH:
        DealError(Err.Description & " @ PostConnectionEvent")
        Resume Next
    End Sub

    '--- Signal a system-level event, mobile and desktop WhiteLabel applications can handle.
    Public Sub RaiseDeviceEvent(ByVal Vars As dbPacket)
        On Error GoTo EH

        ' Holding syncDeviceEvent keeps DeviceEvent handlers from overlapping each other or
        ' PendingEvent handlers.
        SyncLock syncDeviceEvent
            RaiseEvent DeviceEvent(Vars)
        End SyncLock
        Exit Sub
EH:
        DealError(Err.Description & " @ RaiseDeviceEvent")
        Resume Next
    End Sub

    '--- Add actions to the Softkeys to add to the ContactMenu
    Private Sub AddCallActions(ByRef xPacket As dbPacket)
        On Error GoTo EH

        Dim sAvailableActions As String
        Dim sAction As String
        Dim sParams As String
        Dim sState As String
        Dim sConnectionId As String
        Dim sHeldConnectionId As String
        Dim p As New dbPacket("Actions")
        Dim q As dbPacket


        ' The packet is the cloned connection, so its Id is the connection id that gets embedded
        ' in every action.
        sConnectionId = xPacket.Id
        sState = UCase(xPacket.Value("State"))
        sHeldConnectionId = ""

        If (xPacket.HasValue("Direction") = False) Then
            Select Case sState
                Case "DIALTONE", "DIALING", "RINGBACK"
                    xPacket.Value("Direction") = "O" '--- outgoing call
                Case "RINGING"
                    xPacket.Value("Direction") = "I" '--- incoming call
            End Select
        End If

        ' Entries are separated by ";". An entry is either plain text, whose action is built from
        ' the text, or "Text,Action(...)".
        Select Case sState
            Case "DIALBACK"
                sAvailableActions = "Answer;Hangup;"
            Case "TRANSFERING"
                sAvailableActions = "Cancel"
            Case "COMPLETED"
                sAvailableActions = "Edit call"
            Case "CONFERENCED", "CONNECTED"
                sAvailableActions = "Hangup;Hold;Consult,MakeCall(Consult);Transfer,MakeCall(Transfer);Conference,MakeCall(Conference);Feature,MakeCall(Feature);Send digits,SendDigits()"
            Case "DIALTONE"
                sAvailableActions = "Make call;Hangup;"
            Case "DISCONNECTED"
                sAvailableActions = "Hangup"
            Case "HELD"
                sAvailableActions = "Unhold;Make call;"
            Case "RINGING"
                sAvailableActions = "Answer;Deflect,MakeCall(Deflect);"
            Case "HELDXFER"
                sAvailableActions = "Make call;Cancel;"
            Case Else
                sAvailableActions = "Hangup"
        End Select

        ' While a connection is held, a dialing, ringback or connected call becomes a consult leg.
        ' An incoming connected call gets the consult list only when a HELDXFER connection exists.
        ' Every action then also carries HeldConnectionId.
        If Len(m_HeldConnectionId) > 0 Then
            If sState = "CONNECTED" Then
                If xPacket.Value("Direction") = "I" Then
                    If GetConnection("", "HELDXFER") IsNot Nothing Then
                        sAvailableActions = "Complete;Conference;Cancel;Send digits,SendDigits()"
                    End If
                Else
                    sAvailableActions = "Complete;Conference;Cancel;Send digits,SendDigits()"
                End If
            ElseIf sState = "DIALING" OrElse sState = "RINGBACK" Then
                sAvailableActions = "Complete;Cancel;"
            End If
            sHeldConnectionId = ",HeldConnectionId=" & m_HeldConnectionId
        End If

        ' Every capability filter below removes an exact substring that includes its trailing ";".
        ' A last entry written without one, such as the lone "Hangup" for DISCONNECTED or "Hangup"
        ' in "Cancel;Hangup", is not matched by the "Hangup;" patterns.
        If (IsFalse(m_Capabilities.Value("Answer", "Yes")) Or IsTrue(xPacket.Value("NoAnswer"))) Then '--- avoid double answer label on the EH-7810 screen
            sAvailableActions = Replace(sAvailableActions, "Answer;", "")
            xPacket.Value("NoAnswer") = "1"
        End If

        ' Unlike the others, CallFeature defaults to "No", so Feature is only offered when the
        ' capability is set.
        If (IsFalse(m_Capabilities.Value("CallFeature", "No"))) Then
            sAvailableActions = Replace(sAvailableActions, "Feature,MakeCall(Feature);", "")
        End If

        If (IsFalse(m_Capabilities.Value("BlindTransfer", "Yes"))) Then
            sAvailableActions = Replace(sAvailableActions, "Transfer,MakeCall(Transfer);", "")
        End If

        If (IsFalse(m_Capabilities.Value("Consult", "Yes"))) Then
            sAvailableActions = Replace(sAvailableActions, "Consult,MakeCall(Consult);", "")
        End If

        ' Turning Consult off also removes Complete and Make call, and turns Cancel into Hangup.
        If (IsFalse(m_Capabilities.Value("Consult", "Yes"))) Then
            sAvailableActions = Replace(sAvailableActions, "Complete;", "")
        End If

        If (IsFalse(m_Capabilities.Value("Consult", "Yes"))) Then
            sAvailableActions = Replace(sAvailableActions, "Cancel;", "Hangup;")
        End If

        If (IsFalse(m_Capabilities.Value("Consult", "Yes"))) Then
            sAvailableActions = Replace(sAvailableActions, "Make call;", "")
        End If

        ' Video is offered only for CONNECTED calls when the command line contains "-beta" in any
        ' case and the Video capability holds.
        If (InStr(Command(), "-beta", CompareMethod.Text) > 0 And IsTrue(m_Capabilities.Value("Video", "Yes")) And sState = "CONNECTED") Then
            sAvailableActions = Replace(sAvailableActions, "Hangup;", "Hangup;Video;")
        End If

        If (IsFalse(m_Capabilities.Value("Conference", "Yes"))) Then
            sAvailableActions = Replace(sAvailableActions, "Conference,MakeCall(Conference);", "")
            sAvailableActions = Replace(sAvailableActions, "Conference;", "")
        End If

        ' With Hangup off, DIALBACK calls keep Hangup unless HangupDialback is also off.
        ' Conference is removed either way.
        If (IsFalse(m_Capabilities.Value("Hangup", "Yes"))) Then
            If (sState <> "DIALBACK") Then
                sAvailableActions = Replace(sAvailableActions, "Hangup;", "")
            ElseIf (IsFalse(m_Capabilities.Value("HangupDialback", "Yes"))) Then
                sAvailableActions = Replace(sAvailableActions, "Hangup;", "")
            End If
            sAvailableActions = Replace(sAvailableActions, "Conference;", "")
        End If

        If (IsFalse(m_Capabilities.Value("DTMF", "Yes"))) Then
            sAvailableActions = Replace(sAvailableActions, "Send digits,SendDigits()", "")
        End If

        If (IsFalse(m_Capabilities.Value("Deflect", "Yes"))) Then
            sAvailableActions = Replace(sAvailableActions, "Deflect,MakeCall(Deflect);", "")
        End If

        If (IsFalse(m_Capabilities.Value("Hold", "Yes"))) Then
            sAvailableActions = Replace(Replace(sAvailableActions, "Hold;", ""), "Unhold;", "")
        End If

        ' This keeps Split from failing when the list is Nothing.
        sAvailableActions = If(sAvailableActions, "")

        ' With ConnectionId 7 and nothing held, "Transfer,MakeCall(Transfer)" gives Text
        ' "Transfer" and Action "MakeCall(Transfer,ConnectionId=7)". "Make call" gives
        ' "Makecall(,ConnectionId=7)", because spaces are removed.
        For Each sAction In sAvailableActions.Split(";"c)
            If Len(sAction) = 0 Then Continue For
            q = New dbPacket("Action")

            If InStr(sAction, ",") > 0 Then
                sParams = Mid(sAction, InStr(sAction, ",") + 1)
                sAction = Left(sAction, InStr(sAction, ",") - 1)
                sParams = Replace(sParams, ")", ",ConnectionId=" & sConnectionId & sHeldConnectionId & ")")
            Else
                sParams = Replace(sAction, " ", "") & "(,ConnectionId=" & sConnectionId & sHeldConnectionId & ")"
            End If

            q.Value("Text") = sAction
            q.Value("Picture") = Proper(sAction, False) & "16"
            q.Value("Action") = sParams
            p.Append(q)
        Next
        ' Hangup targets the connected call. Without one, it targets the active call unless that
        ' call is the one still ringing, in which case it is left empty.
        p.Value("HangupConnectionId") = IIf(Len(m_ConnectedConnectionId) > 0, m_ConnectedConnectionId, IIf(m_RingingConnectionId <> m_ActiveConnectionId, m_ActiveConnectionId, ""))
        p.Value("HoldConnectionId") = m_ConnectedConnectionId
        p.Value("UnholdConnectionId") = m_HeldConnectionId
        p.Value("AnswerConnectionId") = m_RingingConnectionId

        ' xPacket is ByRef and receives the new Actions sub-packet, replacing any earlier one.
        xPacket.SubPacket("Actions", False) = p

        Exit Sub
EH:
        DealError(Err.Description & " @ Device.AddCallActions")
        Resume Next
    End Sub

    '--- Inform the UC-Client of a pending or accepted request
    Private Sub PostPendingEvent(ByVal sPendingId As String, Optional ByVal Result As dbResult = Nothing)
        On Error GoTo EH

        ' A missing result becomes an empty one. The PendingId is set and RequestId is cleared,
        ' and AccountId defaults to DeviceId, just as for device events.
        If Result Is Nothing Then
            Result = New dbResult()
        End If
        Result.Packet.Value("PendingId") = sPendingId
        Result.Packet.Value("RequestId") = ""
        If Len(Result.Packet.Value("AccountId")) = 0 Then
            Result.Packet.Value("AccountId") = DeviceId
        End If
        SyncLock syncDeviceEvent
            RaiseEvent PendingEvent(Result)
        End SyncLock
        Exit Sub
EH:
        DealError(Err.Description & " @ PostPendingEvent")
        Resume Next
    End Sub
End Class
