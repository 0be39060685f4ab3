' Implements the data and call-control side of a device: message and thread queries, company
' search, deletes, read flags, connection saves, destination checks, peer requests and a contact
' form. Most methods build dbFilter, dbFields, dbSorts and dbOptions packets and pass them to the
' shared m_Session (dbGet, dbSet, dbDelete, dbMonitor), scoped to m_Device and the session user.
' Call commands arrive as text, are parsed into connection ids and are passed to the call methods,
' which answer PENDING at once. Async replies come back through m_Session_AsyncResponse, which
' posts pending results or starts or ends a ring monitor. Errors go to DealError or HandleError,
' and Resume Next then continues with the statement after the one that failed.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports UCClient
Imports UCClient.Interfaces
Partial Public Class Device
	Implements IDevice
	Implements IDeviceAll


  ''' <summary>
  ''' Threads are read as MESSAGE rows made unique on ThreadMessageId, so each thread appears once;
  ''' the sign of iMaxRows picks the sort flag and its absolute value the row limit.
  ''' </summary>
  Public Function GetThreads(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
    'Get a collection of threads for this device, based on the specified filter

    On Error GoTo HandleErr
    Dim xFields As dbFields = Nothing
    Dim oSorts As dbSorts = New dbSorts("Start", True)
    Dim oOptions As dbOptions = New dbOptions("MaxRows=" & Abs(iMaxRows) & ",PageNo=" & iPageNo)

    ' A missing filter becomes an empty one, and any "All" entry is dropped, so the query is
    ' limited only by the user ids added below.
    If Filter Is Nothing Then Filter = New dbFilter
    Filter.Remove("All")

    With Filter
      ' Voice and fax types are refused before any query is made.
      Select Case UCase(.Value("Type"))
        Case "VOICE" : Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        Case "FAX" : Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
      End Select
    End With

    Dim sType As String = "MESSAGE"

    xFields = New dbFields("All,CreateUser\ShortName,CreateUser\Name")
    ' Replaces the default Start sort; iMaxRows = -20 gives MaxRows=20 and dbSorts("Sent", True),
    ' while 20 gives dbSorts("Sent", False).
    oSorts = New dbSorts("Sent", iMaxRows < 0)

    If m_Device IsNot Nothing Then
      ' Both the device id and the session user id go in as UserId values, so messages for either
      ' are matched.
      Filter.Value("UserId") = m_Device.Id
    End If

    If m_Session IsNot Nothing Then
      If m_Session.User IsNot Nothing Then
        Filter.AppendValues("UserId=" & m_Session.User.Id)
      End If
    End If
    ' With neither a device nor a user the filter stays empty, and the query is refused rather
    ' than run unfiltered.
    If Filter.Count = 0 Then Return New UCClient.dbResult("FAILURE", "NOENTITY")

    oOptions.Add("Unique\ThreadMessageId", "1")

    Return m_Session.dbGet(sType, New dbFilter(Filter), xFields, oSorts, oOptions)

HandleErr:
    DealError(Err.Description & "  @  GetThreads")
    Resume Next
  End Function
  ''' <summary>
  ''' Same MESSAGE query as GetThreads but without the Type check or the unique-thread option, and
  ''' it requires m_Device.
  ''' </summary>
  Public Function GetMessages(Filter As dbPacket, iMaxRows As Integer, iPageNo As Integer) As dbResult
    'Get a collection of messages for this device, based on the specified filter

    On Error GoTo HandleErr
    Dim xFields As dbFields = Nothing
    Dim oSorts As dbSorts = New dbSorts("Start", True)
    Dim oOptions As dbOptions = New dbOptions("MaxRows=" & Abs(iMaxRows) & ",PageNo=" & iPageNo)

    If Filter Is Nothing Then Filter = New dbFilter

    Filter.Remove("All")

    Dim sType As String = "MESSAGE"

    xFields = New dbFields("All,CreateUser\ShortName,CreateUser\Name")
    oSorts = New dbSorts("Sent", iMaxRows < 0)

    If m_Device Is Nothing Then Return New dbResult("FAILURE", "NOSESSION")
    Filter.Value("UserId") = m_Device.Id
    If m_Session.User IsNot Nothing Then
      Filter.AppendValues("UserId=" & m_Session.User.Id)
    End If

    Return m_Session.dbGet(sType, New dbFilter(Filter), xFields, oSorts, oOptions)

HandleErr:
    DealError(Err.Description & "  @  GetMessages")
    Resume Next
  End Function

  ''' <summary>
  ''' Only CONTACT and COMPANY searches are supported; CONTACT is mapped to COMPANY.
  ''' </summary>
  Public Function Search(sType As String, Filter As dbPacket) As dbResult
    On Error GoTo HandleErr

    Dim oFilter As New dbFilter
    Dim oOptions As New dbOptions("Timeout=15000")
    Dim xValuePacket As dbPacket


    If m_Session Is Nothing Then Return New dbResult("FAILURE", "UNDERLYING")
    If m_Session.Connected = False Then Return New dbResult("FAILURE", "UNDERLYING")

    If Filter Is Nothing Then Filter = New dbFilter

    ' MaxRows (default 50) moves from the filter into the options so it is not sent as a search
    ' criterion.
    oOptions.Add("MaxRows", Filter.Value("MaxRows", 50))
    Filter.Remove("MaxRows")
    Filter.Remove("All")

    If UCase(sType) = "CONTACT" Then sType = "COMPANY"
    If UCase(sType) = "COMPANY" Then
      ' The new filter gets a CompanyWord sub-packet that collects copies of the caller's Who,
      ' What and Where sub-packets; Telephone is copied via Clone("Who"), and all other
      ' sub-packets are dropped.
      xValuePacket = oFilter.SubPacket("CompanyWord")
      For Each oSubPacket As dbPacket In Filter.SubPackets
        Select Case UCase(oSubPacket.Name)
          Case "TELEPHONE" : xValuePacket.Append(oSubPacket.Clone("Who"))
          Case "WHO", "WHAT", "WHERE"
            xValuePacket.Append(oSubPacket.Clone())
          Case Else
            'Ignore
        End Select
      Next

      Return m_Session.dbGet(sType, oFilter, Nothing, New dbSorts("DisplayName"), oOptions)
    Else
      Return New dbResult("FAILURE", "WRONGTYPE")
    End If

    Exit Function

HandleErr:
    DealError(Err.Description & "  @  Search")
    Resume Next
  End Function
  ''' <summary>
  ''' Request ids prefixed "PENDING:" carry their pending id after the prefix, e.g. "PENDING:42"
  ''' posts "42".
  ''' </summary>
  Private Sub m_Session_AsyncResponse(sRequestId As String, Result As dbResult) Handles m_Session.AsyncResponse

    On Error GoTo HandleErr

    If Left(sRequestId, 8) = "PENDING:" Then
      PostPendingEvent(Mid(sRequestId, 9), Result)
    ElseIf sRequestId = "RINGINGDEVICES" Then
      ' Each ringing device adds a DeviceId value; the monitor id "UC-RING:" plus the device id is
      ' the same for start and end, so an empty list stops the monitor started earlier.
      Dim xFilter As New dbFilter
      For Each oDev As dbPacket In Result.Entities
        xFilter.Add("DeviceId", oDev.Id)
      Next

      If xFilter.Count > 0 Then
        m_Session.dbMonitor("CONNECTION", "UC-RING:" & m_Device.Id, xFilter, Nothing, New dbFields("All,Call\All"), New dbOptions("InitialValues"))
      Else
        m_Session.dbMonitorEnd("UC-RING:" & m_Device.Id)
      End If
    End If

    Exit Sub

HandleErr:
    HandleError("m_Session_AsyncResponse", Err)
    Resume Next
  End Sub
  Public Function Delete(sType As String, sEntityId As String) As dbResult

    On Error GoTo HandleErr

    Dim oFilter As dbFilter

    ' An empty id is refused before the type is checked.
    If Len(sEntityId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

    ' A thread is deleted as every message with that ThreadMessageId, limited to the session user
    ' and this device. Any other sType is not supported.
    If UCase(sType) = "THREAD" Then
      oFilter = New dbFilter()
      oFilter.Add("ThreadMessageId", sEntityId)
      oFilter.Add("UserId", m_Session.User.Id)
      oFilter.Add("UserId", m_Device.Id)

      Delete = m_Session.dbDelete("MESSAGE", oFilter)
    ElseIf UCase(sType) = "MESSAGE" Then
      ' A single message is deleted by its own Id, without the user or device limits used for
      ' threads.
      Delete = m_Session.dbDelete("MESSAGE", New dbFilter("Id", sEntityId))
    Else
      Delete = New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End If

    Exit Function

HandleErr:
    DealError(Err.Description & " @ DeleteMessage")
    Resume Next
  End Function
  Public Function Save(sType As String, sEntityId As String, xValues As UCClient.dbPacket) As dbResult
    On Error GoTo HandleErr

    If UCase(sType) = "CONNECTION" Then
      ' The id may come from the values instead; it is then blanked in xValues so it travels only
      ' in the filter, not as a value to set.
      If Len(sEntityId) = 0 Then sEntityId = xValues.Value("Id")
      xValues.Value("Id") = ""
      If Len(sEntityId) > 0 Then
        m_Session.dbSet("CONNECTION", New dbFilter("Id", sEntityId), xValues, Nothing, "IGNORE")
      Else
        Return New dbResult("FAILURE", "MISSINGPARAMETER")
      End If
    Else
      Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

    End If

    ' SUCCESS is returned for CONNECTION once the change is sent; the dbSet result is not checked.
    Return New dbResult("SUCCESS")

HandleErr:
    DealError(Err.Description & " @ Save")
    Resume Next
  End Function
  Public Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As dbResult
    On Error GoTo HandleErr

    If Len(sMessageId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

    sEntityType = UCase(sEntityType)

    If sEntityType = "MESSAGE" Then
      ' Unread is the inverse of bRead: bRead = True writes "Unread=False".
      Return m_Session.dbSet("MESSAGE", New dbFilter("Id", sMessageId), New dbValues("Unread=" & IIf(bRead, False, True)))

    ElseIf sEntityType = "THREAD" Then
      ' For a thread every message sharing the ThreadMessageId is updated.
      Return m_Session.dbSet("MESSAGE", New dbFilter("ThreadMessageId", sMessageId), New dbValues("Unread=" & IIf(bRead, False, True)))

    Else
      Return New dbResult("FAILURE", "NOENTITY")

    End If
    Exit Function

HandleErr:
    DealError(Err.Description & " @ SetRead")
    Resume Next
  End Function
  Public Function GetActions(oEntity As dbPacket, sEntityType As String) As dbPacket
    On Error GoTo HandleErr
    Exit Function
HandleErr:
    DealError(Err.Description & "  @  basDevice.GetActions")
    Resume Next
  End Function
  Public Overridable Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As ValidationResult _
     Implements IDeviceAll.ValidateDestination
    On Error GoTo HandleErr

    ' Style-only checks never query the session: empty is Allowed, any "@" is Invalid, a result
    ' equal to the input from DigitsOnly with 3 to 5 characters is a ShortNumber ("999" gives
    ' ShortNumber, "123456" gives Number), and anything else is a Number.
    If bStyleOnly Then
      If Len(sDestination) = 0 Then Return ValidationResult.Allowed
      If InStr(sDestination, "@") > 0 Then Return ValidationResult.Invalid

      If DigitsOnly(sDestination, False) = sDestination Then
        If Len(sDestination) > 2 And Len(sDestination) < 6 Then
          Return ValidationResult.ShortNumber
        Else
          Return ValidationResult.Number
        End If
      Else
        Return ValidationResult.Number
      End If
    Else
      If InStr(sDestination, "@") > 0 Then Return ValidationResult.Invalid

      Dim oResult As dbResult
      Dim xFilter As New dbFilter
      ' The destination is matched case-insensitively by upper-casing it against either ShortName
      ' or Name.
      xFilter.Value("Condition.Or\ShortName") = UCase(sDestination)
      xFilter.Value("Condition.Or\Name") = UCase(sDestination)

      If Len(sDestination) = 0 Then Return ValidationResult.Allowed

      'All Users are OK
      oResult = m_Session.dbGet("USER", xFilter, New dbFields("Id"))
      If oResult.Success Then
        If oResult.Entities.Count > 0 Then Return ValidationResult.isValid
      End If

      ' A destination that is not a user is tried against devices of these class types; the name
      ' conditions stay in the same filter.
      xFilter.Add("ClassType", "DE") 'Phone
      xFilter.Add("ClassType", "DV") 'Voice
      xFilter.Add("ClassType", "DP") 'Photo
      xFilter.Add("ClassType", "DS") 'Survey
      xFilter.Add("ClassType", "DA") 'Ambient
      oResult = m_Session.dbGet("DEVICE", xFilter, New dbFields("Id"))
      If oResult.Success Then
        If oResult.Entities.Count > 0 Then Return ValidationResult.isValid
      End If

      ' Failed queries and no matches both end as Allowed, not Invalid.
      Return ValidationResult.Allowed
    End If

    Exit Function

HandleErr:
    DealError(Err.Description & "  @  basDevice.ValidateDestination")
    Resume Next
  End Function
  Public Function GetConnectionId(sState As String) As String

    'called with sState, return the connectionId for the first Connection with this state

    On Error GoTo HandleErr

    Dim oConnection As Connection
    Dim sConnectionId As String = ""

    ' An empty state returns "" without any lookup; otherwise GetConnection is given an empty id
    ' with the state, and "" is also returned when nothing matches.
    If Len(sState) = 0 Then Return ""

    oConnection = GetConnection(sConnectionId, sState)

    If oConnection Is Nothing Then Return ""

    Return oConnection.Id

HandleErr:
    DealError(Err.Description & "  @  GetConnectionId")
    Resume Next
  End Function
  ''' <summary>
  ''' The cache calls, like GetContactData below, only report COMMANDNOTSUPPORTED.
  ''' </summary>
  Public Function CacheRecord() As dbResult Implements IDevice.CacheRecord
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function CacheStart(sType As String) As dbResult Implements IDevice.CacheStart
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function CacheStop() As dbResult Implements IDevice.CacheStop
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function DoAction(sAction As String, sContactId As String, xValues As dbPacket) As dbResult Implements IDevice.DoAction
    On Error GoTo HandleErr

    Dim oContactForm As frmContact
    Dim sTelNo As String
    Select Case UCase(sAction)
      Case "SHOWCONTACT"
        ' SHOWCONTACT needs an id; AddTel is blanked in the supplied values, which become the form
        ' packet and may be Nothing.
        If Len(sContactId) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")
        oContactForm = New frmContact
        oContactForm.m_devUC = Me
        oContactForm.Id = sContactId
        If xValues IsNot Nothing Then xValues.Value("AddTel") = ""
        oContactForm.Packet = xValues
      Case "CREATECONTACT"
        oContactForm = New frmContact
        oContactForm.m_devUC = Me
        oContactForm.Packet = New dbPacket

        If xValues IsNot Nothing Then
          ' DisplayTel is used unless it is empty or contains "+", in which case the Tel value is
          ' used; e.g. DisplayTel "+44 20 1234" falls back to Tel.
          sTelNo = Trim(xValues.Value("DisplayTel"))
          If InStr(sTelNo, "+") > 0 Or Len(sTelNo) = 0 Then
            sTelNo = xValues.Value("Tel")
          End If
          xValues.Value("AddTel") = sTelNo

          ' Town is filled from the area name only when the area is neither non-geographic nor
          ' mobile.
          If IsFalse(xValues.Value("Location\Area\NonGeographic")) _
            And IsFalse(xValues.Value("Location\Area\Mobile")) Then
            xValues.Value("Town") = xValues.Value("Location\Area\Name")
          End If

          ' The form works on a copy, so the caller's packet is not tied to later form edits.
          oContactForm.Packet = xValues.Clone
        End If
      Case Else
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Select

    oContactForm.Show()
    ' Setting TopMost on and then off raises the form above other windows without leaving it
    ' always on top.
    oContactForm.TopMost = True
    oContactForm.TopMost = False
    oContactForm.BringToFront()

    Return New dbResult("SUCCESS")

HandleErr:
    DealError(Err.Description & "  @  basDevice.DoAction")
    Resume Next
  End Function
  Public Function GetContactData(sType As String, sContactId As String) As dbResult _
     Implements IDevice.GetContactData

    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

  End Function
  ''' <summary>
  ''' Commands look like "Transfer(ConnectionId=12,HeldConnectionId=7)"; ConnectionId must come
  ''' before HeldConnectionId, because the first search also matches inside "HeldConnectionId=".
  ''' </summary>
  Public Function ConnectionCommand(sCommand As String, sDestination As String) As dbResult Implements IDeviceAll.ConnectionCommand
    On Error GoTo HandleErr
    Dim sConnectionId As String
    Dim sHeldConnectionId As String

    If Len(sCommand) = 0 Then Return New dbResult("FAILURE", "MISSINGPARAMETER")

    ' Appending the key makes InStr always find a match; when the key is missing the match lands
    ' past the end, and Mid returns "". From the example this gives "12,HeldConnectionId=7)".
    sConnectionId = Mid(sCommand, InStr(sCommand & "ConnectionId=", "ConnectionId=", CompareMethod.Text) + 13)
    ' Cuts at the closing bracket, giving "12,HeldConnectionId=7".
    sConnectionId = Left(sConnectionId, InStr(sConnectionId & ")", ")") - 1)

    ' Keeps only the name before "(", here "Transfer"; a command with no brackets stays whole.
    sCommand = Left(sCommand, InStr(sCommand & "(", "(") - 1)
    ' Gives "7" for the example, or "" when there is no held id.
    sHeldConnectionId = Mid(sConnectionId, InStr(sConnectionId & "HeldConnectionId=", "HeldConnectionId=", CompareMethod.Text) + 17)
    ' Leaves only the active id, "12".
    sConnectionId = Left(sConnectionId, InStr(sConnectionId & ",", ",") - 1)

    Select Case UCase(sCommand)
      ' Destinations are trimmed for every command except the DTMF digits, which pass as given.
      Case "MAKECALL" : MakeCall(Trim(sDestination), "")
      Case "CONSULT" : SetupTransfer(sConnectionId, Trim(sDestination))
      Case "DEFLECT" : Deflect(sConnectionId, Trim(sDestination))
      Case "TRANSFER" : TransferBlind(sConnectionId, Trim(sDestination))
      Case "PICKUP" : Pickup(Trim(sDestination))
      Case "ANSWER" : Answer(sConnectionId)
      Case "HANGUP" : Hangup(sConnectionId)
      Case "HOLD" : Hold(sConnectionId)
      Case "UNHOLD" : Unhold(sConnectionId)
      Case "COMPLETE" : TransferComplete(sHeldConnectionId, sConnectionId)
      Case "CANCEL" : TransferCancel(sHeldConnectionId, sConnectionId)
      Case "CONFERENCE" : ConferenceComplete(sHeldConnectionId, sConnectionId)
      Case "SENDDTMF", "SENDDIGITS" : SendDTMF(sConnectionId, sDestination)
      Case "RECORDSUSPEND" : RecordSuspend(sConnectionId)
      Case "RECORDRESUME" : RecordResume(sConnectionId)
    End Select

    ' PENDING is returned for every command, including unknown ones, and the call methods' results
    ' are not checked.
    Return New dbResult("PENDING")

HandleErr:
    DealError(Err.Description & "  @  basDevice.ConnectionCommand")
    Resume Next
  End Function
  ''' <summary>
  ''' Returns the text unchanged when no translator is set; otherwise the accelerator flag and the
  ''' two parameters are passed through.
  ''' </summary>
  Friend Function QT(sText As String, Optional bAccelerator As Boolean = False, Optional sP1 As String = "",
                     Optional sP2 As String = "") As String
    On Error GoTo HandleErr
    If m_Translate Is Nothing Then
      Return sText
    Else
      Return m_Translate.Translate(sText, bAccelerator, sP1, sP2)
    End If
    Exit Function
HandleErr:
    DealError(Err.Description & "  @  basDevice.QT")
    Resume Next
  End Function
  Public Function AcceptPeer(sShortName As String, bAccept As Boolean) As dbResult Implements IDeviceAll.AcceptPeer
    On Error GoTo HandleErr

    If Len(sShortName) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")

    ' Accepting sends a message of ClassType MA and rejecting one of MJ, addressed to the peer's
    ' short name.
    Return SendCommand("CreateAndSend", "", _
                            "Values\Destination", sShortName, _
                            "Values\ClassType", IIf(bAccept, "MA", "MJ"), _
                            "", Nothing, "", Nothing)

HandleErr:
    DealError(Err.Description & " @ AcceptPeer")
    Resume Next
  End Function
  Public Function RequestPeer(sShortName As String, sMessage As String) As dbResult Implements IDeviceAll.RequestPeer
    On Error GoTo HandleErr

    If Len(sShortName) = 0 Then Return New dbResult("FAILURE", "NODESTINATION")

    ' A peer request is sent as a message of ClassType MR carrying the given text as its body.
    Return SendCommand("CreateAndSend", "", _
                            "Values\Destination", sShortName, "Values\ClassType", "MR", _
                            "Values\Body", sMessage, "", Nothing)

HandleErr:
    DealError(Err.Description & " @ RequestPeer")
    Resume Next
  End Function


  ''' <summary>
  ''' Video is not supported; both calls only report COMMANDNOTSUPPORTED.
  ''' </summary>
  Public Function BeginVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.BeginVideo
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function EndVideo(ConnectionId As String) As dbResult Implements IDeviceVideo.EndVideo
    Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function
	Public Function DoAction(sAction As String, sContactId As String) As dbResult _
		Implements IDevice.DoAction

		' Without values, SHOWCONTACT opens with a Nothing packet and CREATECONTACT keeps its
		' empty packet.
		Return DoAction(sAction, sContactId, Nothing)

	End Function
	Public Function GetMessages(Filter As UCClient.dbPacket, iMaxRows As Integer) As UCClient.dbResult _
		Implements UCClient.Interfaces.IDeviceAll.GetMessages

		' The two-argument interface versions of GetMessages and GetThreads always ask for page 1.
		Return GetMessages(Filter, iMaxRows, 1)

	End Function
	Public Function GetThreads(Filter As UCClient.dbPacket, iMaxRows As Integer) As UCClient.dbResult _
		Implements UCClient.Interfaces.IDeviceAll.GetThreads

		Return GetThreads(Filter, iMaxRows, 1)

  End Function
  Public Function GetPeers() As dbPacket Implements IDeviceAll.GetPeers
    ' Passes Nothing as the argument to the one-argument GetPeers overload.
    Return GetPeers(Nothing)
  End Function
  Public Overloads Function GetPicture(sPicture As String) As Drawing.Image Implements IDevice.GetPicture

    ' Passes an empty second argument to the two-argument GetPicture overload.
    Return GetPicture(sPicture, "")

  End Function
End Class
