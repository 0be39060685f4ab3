' Turns a connection state report from the host into a device event. PostConnectionEvent
' normalises the state and finds, reuses or grows a slot in Connections while holding
' syncConnections. It then merges the incoming values into that slot and takes the slot's Clone as
' the event packet. After the lock it calls SetActiveConnection and AddCallActions, which attaches
' an Actions list built from the state and m_Capabilities. It then numbers the event and hands it
' to RaiseDeviceEvent. Every method traps errors through DealError and resumes at the next
' statement.
Imports UCClient
Imports UCClient.Interfaces

Partial Public Class Device
  Implements IDevice, IDeviceAll

  Private Sub PostConnectionEvent(ByVal HostId As String, ByVal sState As String, Optional ByVal Vars As dbPacket = Nothing)
    On Error GoTo ErrorHandler

    Dim I As Integer
    Dim sPrevConnectionId As String
    Dim sTel As String
    Dim DoSearchCaller As Boolean
    Dim DoSearchCalled As Boolean

    ' An empty HostId produces no event and touches no slot.
    If Len(HostId) = 0 Then Exit Sub

    If Vars Is Nothing Then Vars = New dbPacket
    ' Upper-casing lets the comparisons below use upper-case literals; the Ringing/Queued test
    ' further down compares case-insensitively anyway.
    sState = UCase(sState)

    sPrevConnectionId = Vars.Value("PreviousConnection")

    ' CLEARED keeps its own name so the slot is reset to a new Connection near the end of the
    ' lock.
    If sState = "CLEARED" Then
      Vars.Value("Event") = "CONNECTIONREMOVE"
    ElseIf sState = "REFRESH" Then
      ' REFRESH replays the state already carried in Vars instead of a new one.
      sState = Vars.Value("State")
      DoSearchCaller = True
      DoSearchCalled = True
    ElseIf sState = "UPDATE" Then
      Vars.Value("Event") = "CONNECTIONUPDATE"
    Else
      ' A leading underscore marks a private state: it is stored under Private\State and sState is
      ' emptied, so the slot's State is left unchanged and copied into the event instead.
      If Left(sState, 1) = "_" Then
        Vars.Value("Event") = "Private"
        Vars.Value("Private\State") = sState
        sState = ""
      Else
        Vars.Value("Event") = "CONNECTIONUPDATE"
        Vars.Value("State") = sState
      End If
    End If

    sTel = Vars.Value("Number")
    If Len(sTel) > 0 Then
      ' Example: state RINGING with Number "123" sets Call\CallerTel to "123"; with state
      ' CONNECTED it sets Call\CalledTel. Number is then blanked so it is not merged into the
      ' slot.
      If InStr(",Ringing,Queued,", "," & sState & ",", CompareMethod.Text) > 0 Then
        Vars.Value("Call\CallerTel") = sTel
      Else
        Vars.Value("Call\CalledTel") = sTel
      End If
      Vars.Value("Number") = ""
    End If

    SyncLock syncConnections
      If Len(HostId) > 0 Then
        Dim EmptyConnectionNo As Integer = 0

        ' Slots are searched from index 1. The first slot with a blank HostId seen before a match
        ' is remembered for reuse.
        For I = 1 To UBound(Connections)
          If Connections(I).HostId = HostId Then
ContinueConnection:
            If sState = "UPDATE" Then
              sState = Connections(I).State
            End If

            ' DurationTotal is in seconds since _LocalStart; a slot without _LocalStart defaults
            ' to Now and gets 0.
            Connections(I).Value("Call\DurationTotal") = _
                DateDiff(DateInterval.Second, CDate(Connections(I).Value("_LocalStart", Now)), Now)
            Exit For
          Else
            If Len(sPrevConnectionId) > 0 Then
              ' When the host renames a call, the slot holding PreviousConnection takes the new
              ' HostId and is then treated as the match.
              If Connections(I).HostId = sPrevConnectionId Then
                Connections(I).HostId = HostId
                GoTo ContinueConnection
              End If
            End If
          End If

          If EmptyConnectionNo = 0 Then
            If Len(Connections(I).HostId) = 0 Then EmptyConnectionNo = I
          End If
        Next

        If sState = "UPDATE" Then
          Exit Sub
        Else
          If I > UBound(Connections) Then
            If EmptyConnectionNo > 0 Then
              I = EmptyConnectionNo
            Else
              ReDim Preserve Connections(I)
              Connections(I) = New Connection
            End If
            Connections(I).Value("Start") = Now.ToUniversalTime
            ' A new call counts as missed until it reaches CONNECTED.
            Connections(I).Value("Missed") = "1"
            If Len(Connections(I).Value("Id")) = 0 Then
              Connections(I).Value("Id") = GetGuid(False)
            End If
            Connections(I).HostId = HostId
            Connections(I).Value("_LocalStart") = Now

            If Not Connections(I).HasValue("Direction") Then
              Select Case sState
                Case "DIALTONE", "DIALING", "RINGBACK"
                  Connections(I).Value("Direction") = "O"
                Case "RINGING"
                  Connections(I).Value("Direction") = "I"
              End Select
            End If
          End If
        End If
      End If

      If Vars.Value("Event") = "CONNECTIONUPDATE" Then
        If Vars.HasSubPacket("Call\CallerContact") Then
          sTel = Vars.Value("Call\CallerContact\Tel")
          ' The sentinels decide what counts as a change. A stored Tel absent ("#") differs from
          ' any non-empty new Tel. Two absent ForeignIds ("@@@") are equal. A Name absent from
          ' Vars defaults to the stored one and never counts. On change the old contact is removed
          ' so the merge replaces it rather than mixing fields.
          If (Len(sTel) > 0 AndAlso Connections(I).Value("Call\CallerContact\Tel", "#") <> sTel) _
              OrElse Vars.Value("Call\CallerContact\ForeignId", "@@@") <> Connections(I).Value("Call\CallerContact\ForeignId", "@@@") _
              OrElse Vars.Value("Call\CallerContact\Name", Connections(I).Value("Call\CallerContact\Name", "@@@")) <> Connections(I).Value("Call\CallerContact\Name", "@@@") _
              OrElse IsTrue(Vars.Value("Refresh")) Then
            Connections(I).SubPacket("Call").Remove("CallerContact")
            Select Case Vars.Value("Call\CallerContact\ClassType").ToString
              Case "CU", "CI"
                ' CU and CI contacts only request a search when m_MinSearchLen is below 6.
                DoSearchCaller = m_MinSearchLen < 6
              Case Else
                DoSearchCaller = True
            End Select
          End If
        End If

        If Vars.HasSubPacket("Call\CalledContact") Then
          sTel = Vars.Value("Call\CalledContact\Tel")
          ' Unlike the caller side, the called contact is only re-checked when the incoming Tel is
          ' non-empty.
          If Len(sTel) > 0 Then
            If Connections(I).Value("Call\CalledContact\Tel", "#") <> sTel _
                OrElse Vars.Value("Call\CalledContact\ForeignId", "@@@") <> Connections(I).Value("Call\CalledContact\ForeignId", "@@@") _
                OrElse Vars.Value("Call\CalledContact\Name", Connections(I).Value("Call\CalledContact\Name", "@@@")) <> Connections(I).Value("Call\CalledContact\Name", "@@@") _
                OrElse IsTrue(Vars.Value("Refresh")) Then
              Connections(I).SubPacket("Call").Remove("CalledContact")
              Select Case Vars.Value("Call\CalledContact\ClassType").ToString
                Case "CU", "CI"
                  DoSearchCalled = m_MinSearchLen < 6
                Case Else
                  DoSearchCalled = True
              End Select
            End If
          End If
        End If
      End If

      ' A stored Icon blanks the incoming DisplayName for that side.
      If Connections(I).HasValue("Call\CallerContact\Icon") Then
        Vars.Value("Call\CallerContact\DisplayName") = ""
      End If
      If Connections(I).HasValue("Call\CalledContact\Icon") Then
        Vars.Value("Call\CalledContact\DisplayName") = ""
      End If

      ' DisplayTel defaults to Tel when not supplied.
      If Not Vars.HasValue("Call\CallerContact\DisplayTel") Then
        Vars.Value("Call\CallerContact\DisplayTel") = Vars.Value("Call\CallerContact\Tel")
      End If
      If Not Vars.HasValue("Call\CalledContact\DisplayTel") Then
        Vars.Value("Call\CalledContact\DisplayTel") = Vars.Value("Call\CalledContact\Tel")
      End If

      Connections(I).Merge(Vars)
      ' From here the event carries the slot's accumulated values, not only the incoming ones.
      Vars = Connections(I).Clone()

      ' Len used as a Boolean: any non-empty state is stored.
      If Len(sState) Then
        Connections(I).Value("State") = sState

        If sState = "CONNECTED" Then
          Connections(I).Value("Missed") = "0"
          Connections(I).Value("Call\Missed") = "0"
          Vars.Value("Missed") = "0"
          Vars.Value("Call\Missed") = "0"
        End If
      Else
        Vars.Value("State") = Connections(I).Value("State")
      End If

      Vars.Value("ConnectionId") = HostId

      ' The reset slot has a blank HostId, so a later new call can reuse it.
      If UCase(sState) = "CLEARED" Then
        Connections(I) = New Connection
      End If
    End SyncLock

    SetActiveConnection()
    AddCallActions(Vars)
    ' Reset is flagged when a clear leaves no active connection id after SetActiveConnection.
    If sState = "CLEARED" And Len(m_ActiveConnectionId) = 0 Then
      Vars.Value("Reset") = "1"
    End If

    ' EventNo cycles 1 to 100000: 99999 becomes 100000, then 1.
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo

    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    RaiseDeviceEvent(Vars)

    Exit Sub
' Resume Next continues after the failing statement, so the later steps still run.
ErrorHandler:
    Dim sError As String

    sError = Err.Description & " @ PostConnectionEvent"
    DealError(sError)
    Resume Next
  End Sub

  Public Sub RaiseDeviceEvent(Vars As dbPacket) _
      Implements IDeviceAll.RaiseDeviceEvent
    On Error GoTo ErrorHandler

    ' The lock makes event handlers run one at a time across threads.
    SyncLock syncDeviceEvent
      RaiseEvent DeviceEvent(Vars)
    End SyncLock
    Exit Sub
ErrorHandler:
    Dim sError As String

    sError = Err.Description & " @ RaiseDeviceEvent"
    DealError(sError)
    Resume Next
  End Sub

  Private Sub AddCallActions(ByRef xPacket As dbPacket)
    On Error GoTo ErrorHandler

    Dim ActionList As New dbPacket("Actions")
    Dim Actions As dbPacket
    Dim sActions As String
    Dim sAction As String
    Dim sFnc As String
    Dim sCallId As String
    Dim sCmd As String
    Dim sdBState As String
    Dim HeldDisplay As String

    sCallId = xPacket.Id
    sdBState = UCase(xPacket.Value("State"))
    HeldDisplay = ""

    If Not xPacket.HasValue("Direction") Then
      Select Case sdBState
        Case "DIALTONE", "DIALING", "RINGBACK"
          xPacket.Value("Direction") = "O"
        Case "RINGING"
          xPacket.Value("Direction") = "I"
      End Select
    End If

    ' Each entry is separated by ";" and is either a plain label or "Label,Function(args)".
    Select Case sdBState
      Case "DIALBACK"
        sCmd = "Answer;Hangup;"
      Case "TRANSFERING"
        sCmd = "Cancel"
      Case "COMPLETED"
        sCmd = "Edit call"
      Case "CONFERENCED", "CONNECTED"
        sCmd = "Hangup;Hold;Consult,MakeCall(Consult);Transfer,MakeCall(Transfer);Conference,MakeCall(Conference);Feature,MakeCall(Feature);Send digits,SendDigits()"
      Case "DIALTONE"
        sCmd = "Make call;Hangup;"
      Case "DISCONNECTED"
        sCmd = "Hangup;"
      Case "HELD"
        sCmd = "Unhold;Make call;"
      Case "RINGING"
        sCmd = "Answer;Deflect,MakeCall(Deflect);"
      Case "HELDXFER"
        sCmd = "Make call;Cancel;"
      Case Else
        sCmd = "Hangup;"
    End Select

    ' With a held call, a connected consult leg offers Complete/Conference/Cancel. This does not
    ' apply to an incoming leg when GetConnection finds no HELDXFER connection. Dialing or
    ' ringback legs offer Complete/Cancel.
    If Len(m_HeldConnectionId) > 0 Then
      If sdBState = "CONNECTED" Then
        If xPacket.Value("Direction") <> "I" OrElse GetConnection("", "HELDXFER") IsNot Nothing Then
          sCmd = "Complete;Conference;Cancel;Send digits,SendDigits()"
        End If
      ElseIf sdBState = "DIALING" OrElse sdBState = "RINGBACK" Then
        sCmd = "Complete;Cancel;"
      End If
      HeldDisplay = ",HeldConnectionId=" & m_HeldConnectionId
    End If

    ' A missing capability defaults to the second argument. Removing Answer also marks the packet
    ' NoAnswer.
    If IsFalse(m_Capabilities.Value("Answer", "Yes")) Or IsTrue(xPacket.Value("NoAnswer")) Then
      sCmd = Replace(sCmd, "Answer;", "")
      xPacket.Value("NoAnswer") = "1"
    End If
    If sdBState = "DIALBACK" AndAlso IsFalse(m_Capabilities.Value("AnswerDialback", "No")) Then
      sCmd = Replace(sCmd, "Answer;", "")
    End If
    If IsFalse(m_Capabilities.Value("CallFeature", "No")) Then
      sCmd = Replace(sCmd, "Feature,MakeCall(Feature);", "")
    End If
    If IsFalse(m_Capabilities.Value("BlindTransfer", "Yes")) Then
      sCmd = Replace(sCmd, "Transfer,MakeCall(Transfer);", "")
    End If
    If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
      sCmd = Replace(sCmd, "Consult,MakeCall(Consult);", "")
    End If
    ' With Consult off, Complete and Make call disappear and Cancel becomes Hangup.
    If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
      sCmd = Replace(sCmd, "Complete;", "")
    End If
    If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
      sCmd = Replace(sCmd, "Cancel;", "Hangup;")
    End If
    If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
      sCmd = Replace(sCmd, "Make call;", "")
    End If

    ' Video is only offered when the command line contains -videobeta.
    If InStr(Command(), "-videobeta", CompareMethod.Text) > 0 And IsTrue(m_Capabilities.Value("Video", "Yes")) And _
            sdBState = "CONNECTED" Then
      sCmd = Replace(sCmd, "Hangup;", "Hangup;Video;")
    End If

    If IsFalse(m_Capabilities.Value("Conference", "Yes")) Then
      sCmd = Replace(sCmd, "Conference,MakeCall(Conference);", "")
      sCmd = Replace(sCmd, "Conference;", "")
    End If
    ' With Hangup off, DIALBACK keeps Hangup unless HangupDialback is also false.
    If IsFalse(m_Capabilities.Value("Hangup", "Yes")) Then
      If sdBState = "DIALBACK" Then
        If IsFalse(m_Capabilities.Value("HangupDialback", "Yes")) Then
          sCmd = Replace(sCmd, "Hangup;", "")
        End If
      Else
        sCmd = Replace(sCmd, "Hangup;", "")
      End If
      sCmd = Replace(sCmd, "Conference;", "")
    End If
    If IsFalse(m_Capabilities.Value("DTMF", "Yes")) Then
      sCmd = Replace(sCmd, "Send digits,SendDigits()", "")
    End If
    If IsFalse(m_Capabilities.Value("Deflect", "Yes")) Then
      sCmd = Replace(sCmd, "Deflect,MakeCall(Deflect);", "")
    End If
    If IsFalse(m_Capabilities.Value("Hold", "Yes")) Then
      sCmd = Replace(Replace(sCmd, "Hold;", ""), "Unhold;", "")
    End If

    sActions = sCmd & ""
    For Each sAction In sActions.Split(";")
      If Len(sAction) = 0 Then Continue For

      Actions = New dbPacket("Action")

      ' Example with id c1 and no held call: "Consult,MakeCall(Consult)" gives Action
      ' "MakeCall(Consult,ConnectionId=c1)"; "Make call" gives "Makecall(,ConnectionId=c1)".
      If InStr(sAction, ",") > 0 Then
        sFnc = Mid(sAction, InStr(sAction, ",") + 1)
        sAction = Left(sAction, InStr(sAction, ",") - 1)
        sFnc = Replace(sFnc, ")", ",ConnectionId=" & sCallId & HeldDisplay & ")")
      Else
        sFnc = Replace(sAction, " ", "") & "(,ConnectionId=" & sCallId & HeldDisplay & ")"
      End If

      Actions.Value("Text") = sAction
      ' Picture is Proper's result for the label with "16" appended.
      Actions.Value("Picture") = Proper(sAction, False) & "16"
      Actions.Value("Action") = sFnc

      ActionList.Append(Actions)
    Next

    ' Hangup targets the connected call if any. Otherwise it targets the active call unless that
    ' call is the ringing one, in which case it is blank.
    ActionList.Value("HangupConnectionId") =
        IIf(Len(m_ConnectedConnectionId) > 0, m_ConnectedConnectionId, _
            IIf(m_RingingConnectionId <> m_ActiveConnectionId, m_ActiveConnectionId, ""))
    ActionList.Value("HoldConnectionId") = m_ConnectedConnectionId
    ActionList.Value("UnholdConnectionId") = m_HeldConnectionId
    ActionList.Value("AnswerConnectionId") = m_RingingConnectionId
    xPacket.SubPacket("Actions") = ActionList

    Exit Sub
ErrorHandler:
    Dim sError As String

    sError = Err.Description & " @ Device.AddCallActions"
    DealError(sError)
    Resume Next
  End Sub
End Class
