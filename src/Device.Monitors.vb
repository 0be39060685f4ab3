' Turns server monitor events into the device's own events, keeps chat-thread monitoring in step
' with the threads the user belongs to, and answers peer-monitor and call-history requests.
' m_Session_AsyncMonitor is the single entry point for monitor callbacks: it splits the monitor id
' into a kind and an entity, filters out other devices, and branches per kind into
' PostConnectionEvent, PostEvent or PostPeerEvent. New chat threads are handed to AsyncThreadEvent
' on the thread pool, which fetches the thread, caches it in m_Threads and re-issues the UC-CHAT
' monitor. m_ThreadFilter is shared between both paths and is only changed inside SyncLock
' syncThreadFilter.
Imports UCClient.Interfaces
Imports UCClient

Partial Public Class Device
	Implements IDevice, IDeviceAll

	Private Sub m_Session_AsyncMonitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As dbPacket) Handles m_Session.AsyncMonitor
		On Error GoTo ErrorHandler
		Dim xTemp, xValues As dbPacket
		Dim sEntityId, sConnId, sState As String
		Dim iTotal As Integer

		' Takes the text after the first colon as the entity; appending ":" makes an id without a
		' colon yield an empty entity. Example: "UC-Conn:dev7" finds the colon at 8 and gives
		' "DEV7".
		sEntityId = UCase(Mid(sMonitorId, InStr(sMonitorId & ":", ":") + 1))
		' Peer monitors carry a peer's id rather than this device's, so only non-peer events are
		' checked against m_Device.
		If UCase(Left(sMonitorId, 4)) <> "PEER" Then
			If Not (m_Device Is Nothing) Then
				If Len(sEntityId) > 0 Then
					If sEntityId <> UCase(m_Device.Id) Then Exit Sub  ' check it is for the right device
				End If
			End If
		End If

		' The UC-MESSAGES branch marks its packets Processed, so a packet already marked is not
		' posted a second time.
		If IsTrue(xPacket.Value("Processed")) Then Exit Sub
		' Keeps only the part before the colon as the monitor kind, e.g. "UC-Conn:dev7" becomes
		' "UC-CONN".
		sMonitorId = UCase(Left(sMonitorId, InStr(sMonitorId & ":", ":") - 1))
		Select Case sMonitorId
			Case "UC-CONN"
' Target of the GoTo in the UC-RING branch, so ring events reuse the connection handling below.
ParseEvent:
				sConnId = xPacket.Value("Id")
				Select Case UCase(sEventName)
					Case "ADD", "INITIAL", "UPDATE"
						xValues = xPacket.SubPacket("Values")
						sState = UCase(xValues.Value("State"))
						' Connections flagged Completed are not posted; completion is reported
						' through the UC-COMPLETE monitor instead.
						If xValues.Value("Completed", False) <> True Then
							' Total is the sum of the four phase durations, each defaulting to 0.
							' Example: connected 30, ringing 5, held 10, other 0 gives 45.
							iTotal = xValues.Value("Call\DurationConnected", 0) + xValues.Value("Call\DurationRinging", 0)
							iTotal += xValues.Value("Call\DurationHeld", 0) + xValues.Value("Call\DurationOther", 0)
							xValues.Value("Call\DurationTotal") = iTotal
							'syncronise the xfer connection first
							If sConnId = m_TempXfer Then
								' While the connection in m_TempXfer is held it is reported as
								' HELDXFER; any state other than HELD or HELDXFER clears the
								' marker, ending the transfer view.
								If sState = "HELD" Then
									sState = "HELDXFER"
								ElseIf sState = "HELDXFER" Then
								Else
									m_TempXfer = ""
								End If
							End If
							PostConnectionEvent(sConnId, sState, xValues)
						End If

					Case "REMOVE"
						xValues = xPacket.SubPacket("Values")
						PostConnectionEvent(sConnId, "CLEARED", Nothing)

				End Select

			Case "UC-RING"
				' A ringing entry is flagged Additional=1 and handled under its own event name;
				' any other state is turned into REMOVE, so the connection is posted as CLEARED.
				Select Case UCase(xPacket.Value("Values\State")).ToString
					Case "RINGING"
						xPacket.Value("Values\Additional") = "1"
					Case Else
						sEventName = "REMOVE"
				End Select
				GoTo ParseEvent

			Case "UC-COMPLETE"
				If UCase(sEventName) = "ADD" Then
					PostEvent("CONNECTIONCOMPLETE", xPacket.SubPacket("Values"))
				End If


			Case "UC-THREADS"
				If Not m_SupportsChat Then Exit Sub
				If Len(xPacket.Value("Values\ThreadChatId")) = 0 Then Exit Sub
				' Thread lookup and re-monitoring run on a pool thread, off this callback; the
				' values packet is passed as the one element of the state array.
				System.Threading.ThreadPool.QueueUserWorkItem(AddressOf AsyncThreadEvent, New Object() {xPacket.SubPacket("Values")})

			Case "UC-CHAT"
				If Not m_SupportsChat Then Exit Sub
				Dim bNew As Boolean = False
				' REMOVE rows are ignored; bNew records an ADD so that admin and member causes
				' fire only for newly added rows.
				Select Case UCase(xPacket.Value("Event").ToString)
					Case "REMOVE"
						Exit Sub
					Case "ADD"
						bNew = True
					Case "UPDATE"
				 End Select

				Dim xChat As dbPacket = xPacket.SubPacket("Values")
				If Not xChat Is Nothing AndAlso xChat.Valid Then
					Dim sChatId As String = xChat.Value("ThreadChatId")
					' Cached threads in m_Threads are keyed by "!" followed by the thread chat id.
					Dim xThread As dbPacket = m_Threads.SubPacket("!" & sChatId)
					Select Case UCase(xChat.Value("ClassType").ToString)
						Case "MA", "MB"
							' Title change
							Dim sChanges As String = xPacket.Value("Values\Changes")
							' Title rows are posted only when Changes mentions Body
							' (case-insensitive); the old subject is kept in OldSubject and the
							' cached thread takes the new body.
							If InStr( sChanges, "Body", CompareMethod.Text ) > 0 Then
								xChat.Value("Cause") = "NEWSUBJECT"
								xChat.Value("OldSubject") = xThread.Value("Body")
								xThread.Value("Body") = xPacket.Value("Values\Body")
								If xPacket.HasValue("Values\BodyRTF") Then xThread.Value("BodyRTF") = xPacket.Value("Values\BodyRTF")
							Else
								Exit Sub
							End If
						Case "MC"
							' Add admin
							If Not bNew Then Exit Sub
							xChat.Value("Cause") = "NEWADMIN"

						Case "MD"
							' Add user
							If Not bNew Then Exit Sub
							xChat.Value("Cause") = "NEWMEMBER"

						Case "ME"
							' remove user
							xChat.Value("Cause") = "PREVIOUSMEMBER"
							' When the current user is the one removed, the thread leaves the
							' filter and UC-CHAT is re-issued over the remaining threads, or ended
							' when none remain.
							If xChat.Value("UserId") = m_Session.User.Id Then
								SyncLock syncThreadFilter
								For Each xTemp In m_ThreadFilter.SubPackets
									If xTemp.ToString = sChatId Then
										m_ThreadFilter.Remove(xTemp)
										Exit For
									End If
								Next
								If m_ThreadFilter.Count > 0 Then
									m_Session.dbMonitor("CHAT", "UC-CHAT", m_ThreadFilter, New dbEvents("All"), New dbFields("All,User.All"), Nothing)
								Else
									m_Session.dbMonitorEnd("UC-CHAT")
								End If
								End SyncLock
							End If

						Case "MF"
							' photo change
							xChat.Value("Cause") = "NEWPHOTO"
							xThread.Value("ThreadPhoto") = xChat.Value("Body")

						Case "MN"
							' name change
							xChat.Value("Cause") = "NEWINFO"

						Case "MM"
							' Send message
							xChat.Value("Cause") = "NEWMESSAGE"

						Case "MO"
							xChat.Value("Cause") = "NEWFILE"

						Case "MP"
							xChat.Value("Cause") = "NEWPICTURE"

					End Select
					' The cached thread is attached to the chat row so listeners get thread
					' details with every CHATUPDATE.
					xChat.SubPacket("ThreadChat", True) = xThread
					PostEvent("CHATUPDATE", xChat)
				End If

			Case "UC-MESSAGES"
				If UCase(sEventName) = "REMOVE" Then
					PostEvent("MESSAGEREMOVE", xPacket)
				Else
				' Message class types select the posted event: MR is a peer request with its Body
				' copied to Message, MA an accept, MJ a reject, anything else a plain message
				' update.
				Select Case UCase(xPacket.Value("Values\ClassType").ToString)
					Case "MR"	 ' Message Request (Peer Request)
						xPacket.Value("Values\Message") = xPacket.Value("Values\Body")
						PostEvent("PEERREQUEST", xPacket.SubPacket("Values"))
					Case "MA"
						PostEvent("PEERACCEPT", xPacket.SubPacket("Values"))
					Case "MJ"
						PostEvent("PEERREJECT", xPacket.SubPacket("Values"))
					Case Else
						PostEvent("MESSAGEUPDATE", xPacket.SubPacket("Values"))
				End Select
				xPacket.Value("Processed") = "1"
				End If

			Case "PEER-DEVICE"
				' Peer events are identified as "Device:" or "User:" plus the peer id, the same
				' Type:Id form MonitorPeer accepts.
				PostPeerEvent("Device:" & xPacket.Value("Values\Id"), xPacket.Value("Values\ShortName"), xPacket.Value("Values\Name"), xPacket.Value("Values\State"), xPacket.SubPacket("Values"))

			Case "PEER-USER"
				PostPeerEvent("User:" & xPacket.Value("Values\Id"), xPacket.Value("Values\ShortName"), xPacket.Value("Values\Name"), xPacket.Value("Values\State"), xPacket.SubPacket("Values"))

		End Select
		Exit Sub

ErrorHandler:
		DealError(Err.Description & " @ m_Session_AsyncMonitor")
		' Errors are logged and execution continues with the next statement, so one bad field does
		' not stop the rest of the event.
		Resume Next
	End Sub

	Private Sub AsyncThreadEvent(ByVal state As Object)

		On Error GoTo ErrorHandler
		' state is the one-element array queued by the UC-THREADS branch.
		Dim xThreadDef As dbPacket = state(0)
		Dim sThreadChatId As String = xThreadDef.Value("ThreadChatId")
		If Len(sThreadChatId) = 0 Then
		Else
			SyncLock syncThreadFilter
			' A thread already in the filter is already monitored, so nothing more is done.
			For Each xThread As dbPacket In m_ThreadFilter.SubPackets
				If xThread.InnerText = sThreadChatId Then
					Exit Sub
				End If
			Next
			m_ThreadFilter.Add("ThreadChatId", sThreadChatId)
			End SyncLock
			Dim xFields As New dbFields("All,User\Name,User\Photo,OtherUser\Name,OtherUser\Photo")
			' Computed fields are supplied as subqueries: the user's sync time from their MB/MC
			' rows, and the newest MF body as the thread photo.
			xFields.Add("UserSyncTime", "(select top 1 SyncTime from Chat where (ClassType='MB' or ClassType='MC') and UserId='" & m_Session.User.Id & "')")
			xFields.Add("ThreadPhoto", "(select top 1 Body from Chat p where (ClassType='MF' and ThreadChatId=Chat.Id) order by SyncTime desc)")
			Dim xResult As dbResult = m_Session.dbGet("CHAT", New dbFilter("Id", sThreadChatId), xFields)
			If xResult.Success Then
				Dim xNewThread As dbPacket = New dbPacket("Chat")
				Dim xTemp As dbPacket = xResult.FirstEntity
				' The User subpacket always describes the other party: when the thread's UserId is
				' the current user, OtherUser is used instead.
				If xTemp.Value("UserId") = m_Session.User.Id Then
					xNewThread.SubPacket("User") = xTemp.SubPacket("OtherUser").Clone
					xNewThread.Value("User\Id") = xTemp.Value("OtherUserId")
				Else
					xNewThread.SubPacket("User") = xTemp.SubPacket("User").Clone
					xNewThread.Value("User\Id") = xTemp.Value("UserId")
				End If
				xTemp.Remove("User")
				xTemp.Remove("OtherUser")
				' An MB thread is a one-to-one thread; otherwise the cause follows the triggering
				' row, MC meaning admin and anything else membership.
				If xTemp.Value("ClassType") = "MB" Then
					xNewThread.Value("Cause") = "NEWUSERTHREAD"
				Else
					If xThreadDef.Value("ClassType") = "MC" Then
						xNewThread.Value("Cause") = "NEWADMIN"
					Else
						xNewThread.Value("Cause") = "NEWMEMBER"
					End If
				End If
				xNewThread.SubPacket("ThreadChat", True) = xTemp
				' A clone is cached so later chat rows can attach and update it without touching
				' the posted packet.
				m_Threads.Append(xTemp.Clone)
				xNewThread.Value("ThreadChatId") = sThreadChatId
				PostEvent("CHATNEW", xNewThread)
			End If

			SyncLock syncThreadFilter
			' The monitor is re-issued with the enlarged filter and InitialValues, so rows already
			' in the new thread are delivered as well.
			m_Session.dbMonitor("CHAT", "UC-CHAT", m_ThreadFilter, New dbEvents("All"), New dbFields("All,User.All"), New dbOptions("InitialValues"))
			End SyncLock
		End If
Finished:
		Exit Sub

ErrorHandler:
		DealError(Err.Description & " @ AsyncThreadEvent")
		Resume Next
	End Sub

	Private Sub m_Device_Updated(ByVal sEntityId As String, ByVal Packet As UCClient.dbPacket, ByVal sChanges As String) Handles m_Device.Updated

		On Error GoTo ErrorHandler

		' InStr returns a position, and any non-zero position counts as True; a state event is
		' posted only when State changed, while Update is always posted.
		If InStr(sChanges, "State", CompareMethod.Text) Then
			PostStateEvent(m_Device.Value("State"), "")
		End If
		PostEvent("Update", m_Device)

Finished:
		Exit Sub

ErrorHandler:
		DealError(Err.Description & " @ m_Device_Updated")
		Resume Next

	End Sub

	Public Function MonitorPeer(ByVal sId As String) As UCClient.dbResult Implements IDevice.MonitorPeer
		On Error GoTo ErrorHandler
		Dim sField, sPeerType As String

		' "User:42" gives peer type "User" and id "42"; an id without a colon is treated as a
		' Device. The monitor id becomes "Peer-User:42", which the callback upper-cases to
		' PEER-USER.
		If InStr(sId, ":") > 0 Then
			sPeerType = Left(sId, InStr(sId, ":") - 1)
			sId = Mid(sId, InStr(sId, ":") + 1)
			sField = "Id,ShortName,Name,Department,State,Availability,UserState,AgentState,DirectionState,MessageState,ContactState,DndState,ForwardState,DDI,CurrentTel,Location,AbsenceText,Hide,Privacy,Email"
		Else
			sPeerType = "Device"
			sField = "Id,ShortName,Name,Department,State,Availability,UserState,AgentState,DirectionState,MessageState,ContactState,DndState,ForwardState,DDI,CurrentTel,Location,AbsenceText,Hide,Privacy,Email"
		End If

		Dim xResult As dbResult = m_Session.dbMonitor(sPeerType, "Peer-" & sPeerType & ":" & sId, New dbFilter("Id", sId), New dbEvents(sField), Nothing, New dbOptions("InitialValues"), "Ignore", Nothing)
		' A PENDING result is reported to the caller as SUCCESS.
		If xResult.ToString = "PENDING" Then
			Return New dbResult("SUCCESS")
		Else
			Return xResult
		End If

ErrorHandler:
		DealError(Err.Description & "  @  MonitorPeer")
		Resume Next

	End Function

	Public Function UnmonitorPeer(ByVal sId As String) As UCClient.dbResult Implements IDevice.UnmonitorPeer
		On Error GoTo ErrorHandler

		If m_Session Is Nothing Then Return New dbResult("FAILURE", "NOSESSION")
		' Ends the monitor named "Peer-" plus sId, so sId must match the Type:Id part MonitorPeer
		' built, e.g. "Device:42" for a peer monitored as "42".
		m_Session.dbMonitorEnd("Peer-" & sId)
		Return New dbResult("SUCCESS")

ErrorHandler:
		DealError(Err.Description & "  @  UnmonitorPeer")
		Resume Next

	End Function

	Public Function GetCalls(ByVal Filter As UCClient.dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As UCClient.dbResult Implements IDeviceAll.GetCalls
		On Error GoTo ErrorHandler
		Dim sTable, sUser, sOtherUser As String
		Dim xFields As dbFields = Nothing
		Dim xSorts As dbSorts = New dbSorts("Start", True)
		' Paging is left to the server through MaxRows and PageNo; rows are sorted by Start using
		' the True flag given to dbSorts.
		Dim xOptions As dbOptions = New dbOptions("MaxRows=" & iMaxRows & ",PageNo=" & iPageNo)
		Dim xCalls, xUserResult As dbResult
		Dim xOtherEntity, xEntity As dbPacket

		If m_Device Is Nothing Then Return New dbResult("FAILURE", "NOSESSION")
		If Filter Is Nothing Then Filter = New dbFilter
		' An All entry is removed and DeviceId is set below, so results are always limited to this
		' device's history.
		Filter.Remove("All")
		sTable = "CONNECTIONHISTORY"
	 xFields = New dbFields("Start,Direction,DurationTotal,ContactTel,CallHistoryId,CallerContact\Id,CallerContact\Name,CallerContact\ClassType,CallerContact\ForeignId,CalledContact\Id,CalledContact\Name,CalledContact\ClassType,CalledContact\ForeignId,CallHistory\CallerTel,CallHistory\CalledTel,CallHistory\Missed,CallHistory\Recorded,CallHistory\Trunk,CallHistory\DurationTotal")
		Filter.Value("DeviceId") = m_Device.Id
		xOptions.Value("Timeout") = "15000"
		xCalls = m_Session.dbGet(sTable, New dbFilter(Filter), xFields, xSorts, xOptions)
		' Only when _isVersion3 is set are user details filled in for contacts of class CU, whose
		' ForeignId is a user id.
		If _isVersion3 Then
			' need to populate user names for connected users
			Dim xUsers As New dbFilter
			For Each xEntity In xCalls.Entities
				If xEntity.Value("CallerContact\ClassType") = "CU" Then
					sUser = xEntity.Value("CallerContact\ForeignId")
				Else
					sUser = ""
				End If
				If xEntity.Value("CalledContact\ClassType") = "CU" Then
					sOtherUser = xEntity.Value("CalledContact\ForeignId")
				Else
					sOtherUser = ""
				End If
				If Len(sUser) > 0 Then
					' Each user id is added to the lookup filter once, matched as a whole value, so
					' all users are fetched in a single query below.
					If InStr(xUsers.OuterXml, ">" & sUser & "<") = 0 Then xUsers.Add("Id", sUser)
				End If
				If Len(sOtherUser) > 0 Then
					If InStr(xUsers.OuterXml, ">" & sOtherUser & "<") = 0 Then xUsers.Add("Id", sOtherUser)
				End If
			Next
			' Every user found is fetched in a single USER query rather than one query per call.
			If xUsers.Count > 0 Then
				xFields = New dbFields("Id,ShortName,Name,CurrentTel,Photo")
				xUserResult = m_Session.dbGet("USER", New dbFilter(xUsers), xFields)
				For Each xEntity In xCalls.Entities
					If xEntity.Value("CallerContact\ClassType") = "CU" Then
						' The "x" default gives a missing id a key that matches no entity; ?.Clone
						' then stores Nothing instead of raising an error.
						sUser = xEntity.Value("CallerContact\ForeignId", "x")
						xOtherEntity = xUserResult.Entities.Item(sUser)
						xEntity.SubPacket("CallerContact\User", True) = xOtherEntity?.Clone("User")
					End If
					If xEntity.Value("CalledContact\ClassType") = "CU" Then
						sOtherUser = xEntity.Value("CalledContact\ForeignId", "x")
						xOtherEntity = xUserResult.Entities.Item(sOtherUser)
						xEntity.SubPacket("CalledContact\User", True) = xOtherEntity?.Clone("User")
					End If
				Next
			End If
		End If
		Return xCalls

ErrorHandler:
		DealError(Err.Description & "  @  GetCalls")
		Resume Next

	End Function
End Class
