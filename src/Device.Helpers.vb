' Helper members of the device that publish peer and pending events, work out which call
' connection is active, keep a diagnostic log, and tidy dialled numbers and contact names. The two
' event posters fill a packet with standard fields, default its AccountId to m_Id, and raise the
' event while holding syncDeviceEvent, so those raises never overlap. SetActiveConnection and the
' connection value accessors walk Connections only while holding syncConnections, skipping Nothing
' entries. Every member sends errors to Common.DealError, tagged with its own name, and then
' resumes at the next statement.
Imports UCClient

Partial Public Class Device
  Implements Interfaces.IDevice, Interfaces.IDeviceAll

  Protected WithEvents m_Device As Entity
  Protected Friend WithEvents m_Session As Session

  '------------------------------------------------------------------------------------------------------
  Private Sub PostPeerEvent(sId As String, sShortName As String, sName As String, sState As String, Optional Vars As dbPacket = Nothing)
    On Error GoTo eh
    If Vars Is Nothing Then Vars = New dbPacket("Packet")

    ' EventNo wraps to 1 after reaching 100000, so numbers run from 1 to 100000: 41 becomes 42,
    ' and 100000 becomes 1.
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    Vars.Value("Event") = "PEERUPDATE"
    ' Plus signs become underscores, so "+4412" is sent as "_4412".
    Vars.Value("Id") = Replace(sId, "+", "_")
    Vars.Value("ShortName") = sShortName
    Vars.Value("Name") = sName
    Vars.Value("State") = UCase$(sState)
    ' An AccountId the caller already set is kept; only an empty one falls back to this device's
    ' m_Id.
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

    SyncLock syncDeviceEvent
      RaiseEvent PeerEvent(Vars)
    End SyncLock

    Exit Sub
eh:
    Common.DealError(Err.Description & " @ PostPeerEvent")
    Resume Next
  End Sub

  '------------------------------------------------------------------------------------------------------
  Private Sub PostPendingEvent(sPendingId As String, Optional Result As dbResult = Nothing)
    On Error GoTo eh
    If Result Is Nothing Then Result = New dbResult

    Result.Packet.Value("PendingId") = sPendingId
    ' RequestId is cleared on every call, even if the caller's result already carried one.
    Result.Packet.Value("RequestId") = ""
    If Len(Result.Packet.Value("AccountId")) = 0 Then Result.Packet.Value("AccountId") = m_Id

    SyncLock syncDeviceEvent
      RaiseEvent PendingEvent(Result)
    End SyncLock

    Exit Sub
eh:
    Common.DealError(Err.Description & " @ PostPendingEvent")
    Resume Next
  End Sub

  '------------------------------------------------------------------------------------------------------
  Private Sub SetActiveConnection()
    On Error GoTo eh

    Dim oConn As Connection

    Dim sHeld As String = ""
    Dim sRinging As String = ""
    Dim sShouldBeActive As String = ""
    Dim sConnected As String = ""
    ' The scan keeps the last CONNECTED, RINGING and HELDXFER ids, but the first HELD id and the
    ' first id in any other state. A HELDXFER id always beats a HELD one, because HELD only fills
    ' an empty slot.
    SyncLock syncConnections
      For Each oConn In Connections
        If oConn Is Nothing Then Continue For
        Select Case oConn.State
          Case "CONNECTED"
            sConnected = oConn.Id
          Case "RINGING"
            sRinging = oConn.Id
          Case "HELDXFER"
            sHeld = oConn.Id
          Case "HELD"
            If Len(sHeld) = 0 Then sHeld = oConn.Id
          Case Else
            If Len(sShouldBeActive) = 0 Then sShouldBeActive = oConn.Id
        End Select
      Next
    End SyncLock

    ' The active id is chosen in this order: ringing, then connected, then the first connection in
    ' another state, then the held one below. With CONNECTED "A" and RINGING "B", B is active;
    ' with only HELD "C", C is active.
    If Len(sConnected) > 0 Then sShouldBeActive = sConnected
    If Len(sRinging) > 0 Then sShouldBeActive = sRinging
    m_RingingConnectionId = sRinging
    m_HeldConnectionId = sHeld
    m_ConnectedConnectionId = sConnected
    m_ActiveConnectionId = sShouldBeActive

    If Len(m_ActiveConnectionId) = 0 Then m_ActiveConnectionId = m_HeldConnectionId
    Exit Sub
eh:
    Common.DealError(Err.Description & "  @  Device.SetActiveConnection")
    Resume Next
  End Sub

  '------------------------------------------------------------------------------------------------------
  Protected Sub AppendLog(sText As String, Optional ByVal sName As String = "")
    On Error GoTo eh

    Dim oRow As New dbPacket("Row")
    ' Time is kept to tenths of a second, e.g. 14:03:07.4.
    oRow.Value("Time") = Format(Now(), "HH:mm:ss.f")
    oRow.Value("Data") = sText
    oRow.Value("Device") = sName

    ' The text is echoed to diagnostics before the row is appended to m_Log.
    Common.DiagnosticsOutput("Log: " & sText, "", "", "")

    m_Log.Append(oRow)
    Exit Sub
eh:
    Common.DealError(Err.Description & "  @  Device.AppendLog")
    Resume Next
  End Sub

  '------------------------------------------------------------------------------------------------------
  Protected Function DigitsOnly(Txt As String, Optional ByVal AllowSpace As Boolean = False) As String
    'Return only the dialable characters from Txt
    On Error GoTo eh
    Dim ret As String = ""
    ' Digits, * and # are always kept. With AllowSpace, each of . ( ) + ; is kept only when the
    ' first non-blank character among the next ten is a digit. A space is kept only if the output
    ' so far is non-empty and doesn't already end in a space. "+1 (555) 123" stays as it is with
    ' AllowSpace and becomes "1555123" without it.
    While Len(Txt) <> 0
      If InStr("0123456789*#", Left$(Txt, 1)) Then ret = ret & Left$(Txt, 1)
      If AllowSpace And InStr(".()+;", Left$(Txt, 1)) And InStr("0123456789", Left$(Trim(Mid$(Txt, 2, 10)) & "x", 1)) > 0 Then
        ret = ret & Left$(Txt, 1)
      End If
      If AllowSpace And Left$(Txt, 1) = " " And Right$(" " & ret, 1) <> " " Then ret = ret & " "
      Txt = Mid$(Txt, 2)
    End While
    Return ret

    Exit Function
eh:
    Common.DealError(Err.Description & "  @  Device.DigitsOnly")
    Resume Next
  End Function

  '------------------------------------------------------------------------------------------------------
  Friend Function ApplicationName() As String
    On Error GoTo eh

    Dim ret As String = Common.gAppDisplayName
    ' When m_Branding2 is set, its ApplicationDisplayName text is used, with the default name
    ' passed as GetText's second argument.
    If m_Branding2 IsNot Nothing Then ret = m_Branding2.GetText("ApplicationDisplayName", ret)
    Return ret

    Exit Function
eh:
    Common.DealError(Err.Description & " @ Device.ApplicationName")
    Resume Next
  End Function

  '------------------------------------------------------------------------------------------------------
  Private Function GetDisplayName(Contact As dbPacket) As String
    On Error GoTo eh

    ' The nested Value calls pass Contact, then Name, as the second argument behind ContactName,
    ' and Company behind CompanyName. The result is "name, company" when both are present, e.g.
    ' "Reception, Head Office", otherwise whichever one is non-empty.
    Dim sName As String = CStr(Contact.Value("ContactName", (Contact.Value("Contact", (Contact.Value("Name"))))))
    Dim sCompany As String = CStr(Contact.Value("CompanyName", (Contact.Value("Company"))))
    If Len(sName) > 0 And Len(sCompany) > 0 Then
      Return sName & ", " & sCompany
    Else
      If Len(sName) > 0 Then Return sName
      Return sCompany
    End If

    Exit Function
eh:
    Common.DealError(Err.Description & "  @  Device.GetDisplayName")
    Resume Next
  End Function

  ''' <summary>
  ''' Returns the named value of the first connection whose Id matches. If no Id matches, the
  ''' function ends without a Return and gives Nothing.
  ''' </summary>
  Public Function GetConnectionValue(ConnId As String, sValueName As String) As String
    On Error GoTo eh

    SyncLock syncConnections
      For Each oConn As Connection In Connections
        If oConn IsNot Nothing AndAlso oConn.Id = ConnId Then
          Return CStr(oConn.Value(sValueName))
        End If
      Next
    End SyncLock

    Exit Function
eh:
    Common.DealError(Err.Description & " @ GetConnectionValue")
    Resume Next
  End Function

  ''' <summary>
  ''' Only the first connection with a matching Id is written, and an unknown id changes nothing.
  ''' Exit Sub inside the SyncLock still releases syncConnections.
  ''' </summary>
  Public Sub SetConnectionValue(ConnId As String, sValueName As String, sValue As String)
    On Error GoTo eh

    SyncLock syncConnections
      For Each oConn As Connection In Connections
        If oConn IsNot Nothing AndAlso oConn.Id = ConnId Then
          oConn.Value(sValueName) = sValue
          Exit Sub
        End If
      Next
    End SyncLock

    Exit Sub
eh:
    Common.DealError(Err.Description & " @ SetConnectionValue")
    Resume Next
  End Sub

  ''' <summary>
  ''' Implements IDeviceAll.Initialize by passing the result of InitializeBase back to the caller.
  ''' </summary>
  Public Function Initialize(Config As dbPacket) As dbResult Implements Interfaces.IDeviceAll.Initialize
    On Error GoTo eh

    Return InitializeBase(Config)
    Exit Function
eh:
    Common.DealError(Err.Description & " @ Initialize")
    Resume Next
  End Function

End Class
