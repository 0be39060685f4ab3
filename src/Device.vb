' Keeps one device's state strings, configuration and table of call connections, and raises device
' events for it. Connection lookups, by id, host id or 1-based position, scan the shared
' Connections array under syncConnections and return a clone with call actions added, not the
' stored object. Every Post* method stamps a rolling EventNo and a default AccountId before
' calling RaiseDeviceEvent, so events from all of them share one sequence. Errors go to DealError
' and execution resumes at the next statement.
Option Explicit On
Imports System.Xml.XPath
Imports System.Web
Partial Public Class Device
    Implements UCClient.Interfaces.IDevice
    Implements UCClient.Interfaces.IDeviceAll

	Private WithEvents m_DevUc As UCClient.Interfaces.IDeviceAll = Nothing

	Protected m_Error As String

	Protected m_Id As String = ""
	Public Event DeviceEvent As UCClient.Interfaces.IDevice.DeviceEventEventHandler Implements UCClient.Interfaces.IDevice.DeviceEvent
	Public Event PendingEvent As UCClient.Interfaces.IDevice.PendingEventEventHandler Implements UCClient.Interfaces.IDevice.PendingEvent

	Protected m_State As String = "INITIALIZING"
	Protected m_AgentState As String = "INITIALIZING"
	Protected m_UserState As String = "ONLINE"
	Protected m_Availability As String = "UNKNOWN"
	''' <summary>
	''' Assigning Nothing to a DateTime in VB gives DateTime.MinValue, so this starts at the minimum
	''' date, not at a null value.
	''' </summary>
	Protected m_AvailabilityUntil As DateTime = Nothing
	Protected Friend m_Config As UCClient.dbPacket = New UCClient.dbPacket("Configuration")
	Protected m_Ready As Boolean = False
	Protected m_ConfigChanged As Boolean = False
	Protected m_Log As UCClient.dbPacket = New UCClient.dbPacket("Log")
	Protected m_Capabilities As UCClient.dbPacket = New UCClient.dbPacket("Capabilities")
	Protected m_Location As UCClient.dbPacket = New UCClient.dbPacket("Location")
	Protected m_Intersite As String = ""

	''' <summary>
	''' Shared by every Post* method and by the removal events in PostStateEvent, so all outgoing
	''' events draw from one counter.
	''' </summary>
	Private EventNo As Integer = 0

	Private m_Disabled As Boolean = False
	Private m_MultiDev As Boolean = False
	Private m_ActiveConnectionId As String = ""
	Private m_RingingConnectionId As String = ""
	Private m_HeldConnectionId As String = ""
	Private m_ConnectedConnectionId As String = ""
	Private m_LastMeetingId As String = ""
	Private m_Meeting As New UCClient.dbPacket
	''' <summary>
	''' Starts with a single empty slot. An entry that is Nothing or has an empty Id counts as
	''' vacant in every count and lookup below.
	''' </summary>
	Private Connections(0) As Connection
	' Locks the connection table; ReDim replaces the array, so its own SyncRoot would change.
	Private syncConnections As Object = New Object
	Private m_MinSearchLen As Integer = 6

	Friend m_Branding As UCClient.Interfaces.IBranding = Nothing
	Friend m_Branding2 As UCClient.Interfaces.IBranding = Nothing
	Friend m_DevTelephony As UCClient.Interfaces.IDeviceTelephony = Nothing

	Private syncDeviceEvent As Object = New Object

	Private m_TempXfer As String = ""
	Private m_ExternalSession As Boolean = False
	Friend m_Translate As UCClient.Translation = Nothing
	Private m_License As String = ""
	Private m_Threads As New UCClient.dbPacket
	Private m_ThreadFilter As New UCClient.dbFilter
	Private syncThreadFilter As Object = New Object
	Private m_RingingExts As String = ""
	Private m_PbxSip As String = ""
	Private _isVersion3 As Boolean = False
	Private m_SupportsChat As Boolean = False

	Public Event PeerEvent As UCClient.Interfaces.IDevicePeers.PeerEventEventHandler Implements UCClient.Interfaces.IDevicePeers.PeerEvent
	Public Event VideoEvent As UCClient.Interfaces.IDeviceVideo.VideoEventEventHandler Implements UCClient.Interfaces.IDeviceVideo.VideoEvent

    Public Shared frmInvoke As System.Windows.Forms.Form = Nothing

	Public Property Id() As String Implements UCClient.Interfaces.IDeviceAll.Id
		Get
			Return m_Id
		End Get
		Set(ByVal value As String)
			m_Id = value
		End Set
	End Property

	Public Property Disabled() As Boolean Implements UCClient.Interfaces.IDeviceAll.Disabled
		Get
			Return m_Disabled
		End Get
		Set(ByVal value As Boolean)
			m_Disabled = value
		End Set
	End Property

	Public ReadOnly Property ActiveConnectionId() As String
		Get
			Return m_ActiveConnectionId
		End Get
	End Property
	Public ReadOnly Property RingingConnectionId() As String
		Get
			Return m_RingingConnectionId
		End Get
	End Property
	Public ReadOnly Property HeldConnectionId() As String
		Get
			Return m_HeldConnectionId
		End Get
	End Property
	Public ReadOnly Property ConnectedConnectionId() As String
		Get
			Return m_ConnectedConnectionId
		End Get
	End Property

	''' <summary>
	''' Passes an empty State, so when ConnectionId is empty or "*" the first occupied connection of
	''' any state is returned.
	''' </summary>
	Overloads Function GetConnection(ByVal ConnectionId As String) As Connection
		Dim State As String = ""
		Return GetConnection(ConnectionId, State)
	End Function
	''' <summary>
	''' Both arguments are ByRef: on a match, the caller's ConnectionId and State are overwritten
	''' with the found connection's id and state. Returns Nothing when nothing matches.
	''' </summary>
	Overloads Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection
		On Error GoTo LocalError

		' "*" is treated the same as an empty id, meaning "first connection whose state passes the
		' State filter".
		If ConnectionId = "*" Then ConnectionId = ""

		Dim ParsedGuid As System.Guid
		Dim Vars As UCClient.dbPacket

		' A 32-character id that parses as a GUID is rewritten in the hyphenated 36-character
		' form, so it can equal the stored ids.
		If Len(ConnectionId) = 32 Then
			If System.Guid.TryParse(ConnectionId, ParsedGuid) Then
				ConnectionId = ParsedGuid.ToString
			End If
		End If

		SyncLock syncConnections
			For Each vConnection As Connection In Connections
				If Not vConnection Is Nothing AndAlso Len(vConnection.Id) > 0 Then
					If vConnection.Id = ConnectionId Then
						ConnectionId = vConnection.Id
						State = CStr(vConnection.Value("State"))
						' The clone gets the call actions, so the stored connection is not changed
						' by AddCallActions or by the caller.
						Vars = vConnection.Clone
						AddCallActions(Vars)
						Return New Connection(Vars)
					ElseIf (Len(ConnectionId) = 0) Then
						' State may be a comma-separated list. Appending a comma to both sides
						' makes only whole entries match: with State "RINGING,HELD", "HELD," is
						' found, while a connection state of "RING" is not. The comparison ignores
						' case, and an empty State accepts any state.
						If InStr(State & ",", vConnection.Value("State") & ",", CompareMethod.Text) <> 0 Or Len(State) = 0 Then
							ConnectionId = vConnection.Id
							State = CStr(vConnection.Value("State"))

							Vars = vConnection.Clone
							AddCallActions(Vars)
							Return New Connection(Vars)
						End If
					End If
				End If
			Next vConnection
		End SyncLock

		Return Nothing
LocalError:
		DealError(Err.Description & " @ GetConnection")
		Resume Next
	End Function

	''' <summary>
	''' Looks for the first occupied connection whose "HostId" value equals HostId. Unlike
	''' GetConnection, it returns an empty Connection instead of Nothing when none matches.
	''' </summary>
	Function GetConnectionFromHostId(ByVal HostId As String) As Connection
		On Error GoTo LocalError

		SyncLock syncConnections
			For Each vConnection As Connection In Connections
				If Not vConnection Is Nothing AndAlso Len(vConnection.Id) > 0 Then
					If vConnection.Value("HostId") = HostId Then
						HostId = vConnection.Id
						Dim Vars As UCClient.dbPacket = vConnection.Clone
						AddCallActions(Vars)
						Return New Connection(Vars)
					End If
				End If
			Next vConnection
		End SyncLock
		Return New Connection(New UCClient.dbPacket)
LocalError:
		DealError(Err.Description & " @ GetConnectionFromHostId")
		Resume Next
	End Function

	Public Property State() As String Implements UCClient.Interfaces.IDeviceAll.State
		Get
			Return m_State
		End Get
		Set(ByVal value As String)
			m_State = value
		End Set
	End Property


	''' <summary>
	''' If the given config equals the current one, it returns SUCCESS without setting
	''' m_ConfigChanged. Otherwise the config is stored and flagged as changed, replaced by an empty
	''' "Configuration" packet if it is Nothing or not Valid, and the device Id is read from its
	''' "Id" value, with Common.GetGuid as the fallback.
	''' </summary>
	Friend Function InitializeBase(ByVal Config As UCClient.dbPacket) As UCClient.dbResult
		On Error GoTo LocalError

		If Not m_Config Is Nothing AndAlso m_Config.Equals(Config) Then Return New UCClient.dbResult("SUCCESS")

		m_Config = Config
		m_ConfigChanged = True

		If m_Config Is Nothing OrElse Not m_Config.Valid Then m_Config = New UCClient.dbPacket("Configuration")

		m_Id = CStr(m_Config.Value("Id", Common.GetGuid))

		AppendLog("Initializing", "")

		Return New UCClient.dbResult("SUCCESS")
LocalError:
		DealError(Err.Description & " @ InitializeBase")
		Resume Next
	End Function
	''' <summary>
	''' Positions are 1-based and count only occupied slots, matching ConnectionIndex. For example,
	''' with slots [Nothing, A, empty-id, B], index 2 returns a clone of B. Returns Nothing when the
	''' index is out of range.
	''' </summary>
	Public Overloads Function GetConnection(ByRef iIndex As Integer) As Connection
		Dim iTry As Integer
		On Error GoTo LocalError

		Dim Vars As UCClient.dbPacket

		For Each vConnection As Connection In Connections
			If Not vConnection Is Nothing AndAlso Len(vConnection.Id) > 0 Then
				iTry += 1
				If iTry = iIndex Then
					Vars = vConnection.Clone
					AddCallActions(Vars)
					Return New Connection(Vars)
				End If
			End If
		Next vConnection
		Return Nothing
LocalError:
		DealError(Err.Description & " @ GetConnection (Index)")
		Resume Next
	End Function
	''' <summary>
	''' Counts occupied slots only, so the initial single empty slot gives 0.
	''' </summary>
	Public ReadOnly Property ConnectionsCount() As Integer
		Get
			On Error GoTo LocalError
			Dim iCount As Integer = 0

			SyncLock syncConnections
				For Each vConnection As Connection In Connections
					If Not vConnection Is Nothing AndAlso Len(vConnection.Id) > 0 Then
						iCount = iCount + 1
					End If
				Next vConnection
			End SyncLock

			Return iCount
LocalError:
			DealError(Err.Description & " @ ConnectionsCount")
			Resume Next
		End Get
	End Property
	''' <summary>
	''' The default property returns the 1-based position of the connection with id sId, counted the
	''' same way as GetConnection(index), or 0 if it is absent.
	''' </summary>
	Default Public ReadOnly Property ConnectionIndex(ByVal sId As String) As Integer
		Get
			On Error GoTo LocalError
			Dim iCount As Integer = 0

			SyncLock syncConnections
				For Each vConnection As Connection In Connections
					If vConnection Is Nothing Then Continue For
					If Len(vConnection.Id) > 0 Then
						iCount = iCount + 1
						If vConnection.Id = sId Then Return iCount
					End If
				Next vConnection
			End SyncLock

			Return 0
LocalError:
			DealError(Err.Description & " @ ConnectionIndex")
			Resume Next
		End Get
	End Property

	''' <summary>
	''' Private events travel as Event "Private", with the actual name stored under the
	''' "Private\Event" path. A new "Packet" is created when Vars is Nothing.
	''' </summary>
	Private Sub PostPrivateEvent(ByVal sEvent As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
		On Error GoTo LocalError

		If Vars Is Nothing Then
			Vars = New UCClient.dbPacket("Packet")
		End If

		' The counter wraps after 100000 back to 1, so event numbers cycle from 1 to 100000 and
		' never reach 0 again.
		EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
		Vars.Value("EventNo") = EventNo
		Vars.Value("Event") = "Private"
		Vars.Value("Private\Event") = sEvent

		' AccountId defaults to this device's Id only when the caller left it empty, so a
		' caller-supplied account is kept.
		If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

		RaiseDeviceEvent(Vars)
		Exit Sub
LocalError:
		DealError(Err.Description & " @ PostPrivateEvent")
		Resume Next
	End Sub

	Friend Sub PostEvent(ByVal sEvent As String, Optional ByVal Vars As UCClient.dbPacket = Nothing)
		On Error GoTo LocalError

		If Vars Is Nothing Then
			Vars = New UCClient.dbPacket
		End If

		EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
		Vars.Value("EventNo") = EventNo
		Vars.Value("Event") = sEvent
		If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

		RaiseDeviceEvent(Vars)
		Exit Sub
LocalError:
		DealError(Err.Description & " @ PostEvent")
		Resume Next
	End Sub

	''' <summary>
	''' The message is passed through QT first, so the log line and the ERROR event's Text carry the
	''' same processed text.
	''' </summary>
	Friend Sub PostEventError(ByVal sError As String)
		On Error GoTo LocalError

		Dim Vars As New UCClient.dbPacket

		sError = QT(sError, False, ApplicationName)

		AppendLog(QT("Error:") & " " & sError, "")

		EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
		Vars.Value("EventNo") = EventNo
		Vars.Value("Event") = "ERROR"
		Vars.Value("Text") = sError
		If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

		RaiseDeviceEvent(Vars)
		Exit Sub
LocalError:
		DealError(Err.Description & " @ PostEventError")
		Resume Next
	End Sub

	''' <summary>
	''' Logs the text and raises it as an INFO event. Unlike errors, the text is not passed through
	''' QT before it goes out.
	''' </summary>
	Friend Sub PostEventInfo(ByVal sInfo As String)
		On Error GoTo LocalError

		Dim Vars As New UCClient.dbPacket

		AppendLog(QT("Information:") & " " & sInfo, "")

		EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
		Vars.Value("EventNo") = EventNo
		Vars.Value("Event") = "INFO"
		Vars.Value("Text") = sInfo
		If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

		RaiseDeviceEvent(Vars)
		Exit Sub
LocalError:
		DealError(Err.Description & " @ PostEventInfo")
		Resume Next
	End Sub

	''' <summary>
	''' Does nothing when the upper-cased new state equals m_State, so a repeated state raises no
	''' event. Availability is updated and sent only when a non-empty value is given.
	''' </summary>
	Protected Sub PostStateEvent(ByVal sDeviceState As String, Optional ByVal sAvailability As String = "")
		On Error GoTo LocalError

		If m_State = UCase(sDeviceState) Then Exit Sub

		Dim Vars As New UCClient.dbPacket("Packet")
		Dim vConn As UCClient.dbPacket

		EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
		Vars.Value("EventNo") = EventNo
		Vars.Value("Event") = "STATEUPDATE"
		m_State = UCase(sDeviceState)
		Vars.Value("State") = m_State
		If Len(sAvailability) > 0 Then
			m_Availability = UCase(sAvailability)
			Vars.Value("Availability") = m_Availability
		End If

		If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id

		' Going ONHOOK on a device that is not multi-device, with more than one slot in the table,
		' first raises CONNECTIONREMOVE for each valid connection. Each of these is a clone with
		' its own EventNo. The table is then shrunk back to a single slot, and only after that is
		' STATEUPDATE raised. A single-slot table is left as it is.
		If m_State = "ONHOOK" AndAlso Not m_MultiDev AndAlso UBound(Connections) > 0 Then
			SyncLock syncConnections
				For Each vConnection As Connection In Connections
					If vConnection Is Nothing OrElse Not vConnection.Valid Then Continue For

					vConn = vConnection.Clone
					vConn.Value("AccountId") = m_Id
					vConn.Value("Event") = "CONNECTIONREMOVE"
					EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
					vConn.Value("EventNo") = EventNo
					RaiseDeviceEvent(vConn)
				Next vConnection
				ReDim Preserve Connections(0)
			End SyncLock
		End If

		RaiseDeviceEvent(Vars)
		Exit Sub
LocalError:
		DealError(Err.Description & " @ PostStateEvent")
		Resume Next
	End Sub
	''' <summary>
	''' Works like PostStateEvent, but for the agent state: it is upper-cased, skipped when
	''' unchanged, sent as AGENTSTATEUPDATE, and it never touches the connection table.
	''' </summary>
	Protected Sub PostAgentStateEvent(ByVal sAgentState As String)
		On Error GoTo LocalError

		If m_AgentState = UCase(sAgentState) Then Exit Sub

		Dim Vars As New UCClient.dbPacket("Packet")

		EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
		Vars.Value("EventNo") = EventNo
		Vars.Value("Event") = "AGENTSTATEUPDATE"
		m_AgentState = UCase(sAgentState)
		Vars.Value("AgentState") = m_AgentState

		If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
		RaiseDeviceEvent(Vars)
		Exit Sub
LocalError:
		DealError(Err.Description & " @ PostStateEvent")
		Resume Next
	End Sub

End Class
