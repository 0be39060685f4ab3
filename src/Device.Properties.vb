' Exposes a telephone device's properties through string keys for the IDevice interface, and looks
' up contacts (peers) through the session's database calls. GetProperty reads fields such as
' m_Config, m_Device and m_Session that are set elsewhere. SetProperty fills those fields and
' writes availability and absence text back to the session user's record. GetPeers returns ids in
' the form "Device:17" or "User:17", which GetPeer splits back into table and id. Each method
' sends errors to DealError and then resumes at the next statement, so a failed step leaves a
' default result instead of raising.
Imports System.Reflection
Imports UCClient
Imports System.Web
Imports System.Windows.Forms

Partial Public Class Device
	Implements UCClient.Interfaces.IDevice

#Region "IDevice"
	Public Overridable Function GetProperty(sProperty As String) As Object Implements UCClient.Interfaces.IDevice.GetProperty
		On Error GoTo ErrorHandler
		' Only the text before the first colon is matched. For "Config:abc", InStr("Config:abc:",
		' ":") is 7, so Left takes 6 characters and gives "CONFIG". A key with no colon is matched
		' whole, because of the appended ":".
		Select Case UCase(Left(sProperty, InStr(sProperty & ":", ":") - 1))
			Case "ICON16"
				Return My.Resources.telephone16
			Case "ICON32"
				Return My.Resources.telephone32
			Case "ACTIONPICTURE"
				Return "Contact16"
			Case "CONFIGURATION"
				' With no configuration loaded, an empty packet is returned. Otherwise the current
				' device Id is written into m_Config before that same object is returned.
				If m_Config Is Nothing Then Return New UCClient.dbPacket("Configuration")
				m_Config.Value("Id", Nothing) = m_Id
				Return m_Config
			Case "CONFIGURATIONCONTROLS"
				Dim res As UCClient.dbPacket = New UCClient.dbPacket("ConfigurationControls")
				' Page1's Id "Configuration1" is the key that the CONFIGURATION1 case answers with
				' a ConfigControl bound to this device.
				res.Value("Page1\Id", Nothing) = "Configuration1"

				res.Value("Page1\Name", Nothing) = "Configuration"
				Return res
			Case "CONFIGURATION1"
				Return New ConfigControl With {.m_Device = Me}
			Case "CONFIGURATIONCONTROL"
				Return New ConfigControl With {.m_Device = Me}
			Case "SETTINGS"
				Dim res As UCClient.dbPacket = New UCClient.dbPacket("Settings")
				' If m_Config is Nothing, this statement fails as a whole, and Resume Next returns
				' the Settings packet without the Input entry.
				res.Append(New UCClient.dbPacket("Input", "L=30||40||-70||20,Label=Number:,Name=Device,Value=" & m_Config.Value("Device", Nothing)))
				Return res
			Case "LOCALINFORMATION"
				Dim res As UCClient.dbPacket = New UCClient.dbPacket("LocalInformation")

				Return res
			Case "LOCKEDSTATES"
				Return "Away,Break,Unavailable,Idle"
			Case 	"DEVICE"
				If m_Device Is Nothing Then Return ""

				Return m_Device.Value("ShortName", Nothing)
			Case	"FEATURES"
				Dim res As UCClient.dbPacket = New UCClient.dbPacket("Features")
				Return res
			Case	"LOCATION"
				Return m_Location.Clone("Location")

			Case	"CAPABILITIES"
				' The result starts from m_Capabilities and sets nine capability flags to "Yes".
				Dim res As UCClient.dbPacket = m_Capabilities.Clone("Capabilities")
				res.Value("Configuration", Nothing) = "Yes"

				res.Value("LocalInfo", Nothing) = "Yes"

				res.Value("Extensions", Nothing) = "Yes"

				res.Value("Agents", Nothing) = "Yes"

				res.Value("Recording", Nothing) = "Yes"

				res.Value("Time", Nothing) = "Yes"

				res.Value("History", Nothing) = "Yes"

				res.Value("HistoryFilter", Nothing) = "Yes"

				res.Value("Messages", Nothing) = "Yes"

				Return res
			Case	"PEERTYPES"
				Dim res As UCClient.dbPacket = New UCClient.dbPacket("PeerTypes")

				res.Value("PeerType1\ShortName", Nothing) = "Extension"

				res.Value("PeerType1\Name", Nothing) = "Extension"

				res.Value("PeerType2\ShortName", Nothing) = "Device"

				res.Value("PeerType2\Name", Nothing) = "All Devices"

				res.Value("PeerType3\ShortName", Nothing) = "User"

				res.Value("PeerType3\Name", Nothing) = "User"

				Return res
			Case	"SESSION"
				Return m_Session
			Case	"LOG"
				Return m_Log
			Case "CONNECTIONS"
				Dim res As UCClient.dbPacket = New UCClient.dbPacket("Connections")
				' Connections are read under syncConnections while they are cloned.
				SyncLock Me.syncConnections
					Dim p As UCClient.dbPacket
					For Each c As Connection In Me.Connections
						' Null entries and entries with an empty Id are skipped. Every other
						' connection is cloned and passed through AddCallActions before it is
						' appended.
						If c Is Nothing Then
						ElseIf Len(c.Id) <= 0 Then
						Else
							p = c.Clone("")
							AddCallActions(p)
							res.Append(p)
						End If
					Next
				End SyncLock
				Return res
			Case	"AVAILABILITY"
				If m_Session IsNot Nothing Then
					If m_Session.User IsNot Nothing Then
						' A user record without Availability gives "UNKNOWN". With no session or
						' no user, the result is "".
						Return m_Session.User.Value("Availability", "UNKNOWN")
					End If
				End If

				Return ""
			Case	"SHORTNAME"
				Return "devUC.Device"
			Case	"TYPE"
				Return "Device"
			Case	"NAME"
				Return "Telephone System device"
			Case	"ABNAME"
				Return "Shared Address Book"
			Case	"CONFIGNAME"
				Return UCase(m_Config.Name)
			Case	"DISPLAYNAME"
				If m_Device Is Nothing Then Return "Undefined"

				Return m_Device.Value("ShortName", "Unknown") & " " & m_Device.Value("Name", "Unknown")
			Case	"ERROR"
				Return m_Error
			Case	"DATA"
				Return m_Device
			Case	"USER"
				If m_Session Is Nothing Then Return Nothing

				If m_Session.User Is Nothing Then Return Nothing

				Return m_Session.User
			Case	"EQUIPMENT.DOMAIN"
				' Falls back from Domain to PublicIP to IP, and gives Nothing if none of them is
				' set.
				Return m_Device.Value("Equipment.Domain", m_Device.Value("Equipment.PublicIP", m_Device.Value("Equipment.IP", Nothing)))


			Case "EQUIPMENT.IP", "EQUIPMENT.TRUNKACCESS", "EQUIPMENT.LOCATIONID"
				' The lookup uses the key exactly as the caller wrote it, including its case and
				' any colon suffix.
				Return m_Device.Value(sProperty, Nothing)
			Case "EQUIPMENT.PUBLICIP"
				Return m_Device.Value("Equipment.PublicIP", m_Device.Value("Equipment.IP", Nothing))
			Case "ABSENCETEXT"
				If m_Session IsNot Nothing Then
					If m_Session.User IsNot Nothing Then
						Return m_Session.User.Value("AbsenceText", Nothing)
					End If
				End If
				Return ""
			Case "BRANDING"
				Return m_Branding
			Case "AREA"
				Return Nothing
			Case "LICENSE"
				Return m_Session.GetProperty("License")

			Case	"CALLCENTERS", "OUTGOINGS", "OUTGOINGAS", "OUTGOINGSCONFIGURATION", "DISPOSITIONS", "REASONS"
				Return New UCClient.dbPacket
			Case Else
				' Unknown keys are looked up on the device record under the full key. If m_Device
				' is Nothing, control reaches Exit Function and Nothing is returned.
				If m_Device IsNot Nothing Then
					Return m_Device.Value(sProperty, Nothing)
				End If
		End Select
		' Keeps the normal path out of the error handler. A case that only falls through returns
		' Nothing.
		Exit Function

ErrorHandler:

		Call DealError(Err.Description & " @ GetProperty")
		' Resume Next continues after the failing statement. A failing Return therefore falls
		' through and yields Nothing.
		Resume Next
	End Function
	Public Overridable Sub SetProperty(sProperty As String, value As Object) Implements UCClient.Interfaces.IDevice.SetProperty
		On Error GoTo ErrorHandler

		' Unlike GetProperty, the whole key is upper-cased here and no colon suffix is stripped.
		Select Case UCase(sProperty)
			Case "SESSION"
				If m_Session Is Nothing = False Then
					' A session with a different Id triggers Unload before it replaces the current
					' one. The first session set, or one with the same Id, skips Unload.
					If m_Session.Id <> value.Id Then Unload()
				End If
				m_Session = value
				m_ExternalSession = True
			Case "TELEPHONYDEVICE"
				m_DevTelephony = DirectCast(value, UCClient.Interfaces.IDeviceTelephony)

			' STATE is accepted and ignored.
			Case "STATE"
			Case "TRANSLATION"
				m_Translate = DirectCast(value, UCClient.Translation)
			Case "AVAILABILITY"
				' The value is kept upper-cased locally. It is then saved to the user record
				' chosen by the session user's Id, under the key as the caller spelled it. Without
				' a session or user, only the local field changes.
				m_Availability = UCase(value.ToString)

				Dim vals As UCClient.dbValues = New UCClient.dbValues
				vals.Value(sProperty, Nothing) = m_Availability

				If m_Session Is Nothing Then Exit Sub

				If m_Session.User Is Nothing Then Exit Sub

				m_Session.dbSet("USER", New UCClient.dbFilter("Id", m_Session.User.Id), vals, Nothing, "IGNORE")
			Case "AVAILABILITYUNTIL"
				' A value that CDate cannot convert raises an error. The handler then resumes at
				' the next statement, so the record is still written.
				m_AvailabilityUntil = CDate(value)


				Dim vals As UCClient.dbValues = New UCClient.dbValues
				vals.Value(sProperty, Nothing) = m_AvailabilityUntil

				If m_Session Is Nothing Then Exit Sub

				If m_Session.User Is Nothing Then Exit Sub

				m_Session.dbSet("USER", New UCClient.dbFilter("Id", m_Session.User.Id), vals, Nothing, "IGNORE")
			Case "ABSENCETEXT"
				Dim vals As UCClient.dbValues = New UCClient.dbValues
				vals.Value(sProperty, True) = value.ToString

				If m_Session Is Nothing Then Exit Sub

				If m_Session.User Is Nothing Then Exit Sub

				m_Session.dbSet("USER", New UCClient.dbFilter("Id", m_Session.User.Id), vals, Nothing, "IGNORE")

			Case "BRANDING"
				m_Branding = DirectCast(value, UCClient.Interfaces.IBranding)
			Case "INVOKEFORM"
				frmInvoke = value
		End Select
		Exit Sub

ErrorHandler:

		Call DealError(Err.Description & " @ SetProperty")
		Resume Next
	End Sub
#End Region

#Region "Contacts"
	Public Function GetPeer(sId As String) As UCClient.dbPacket
		On Error GoTo ErrorHandler

		Dim sIdType As String
		Dim res As UCClient.dbResult
		' For "User:42", the type becomes "USER" and sId becomes "42". For "42" with no colon, the
		' type is "42" and sId is empty, so Nothing is returned below.
		sIdType = UCase(Left(sId, InStr(sId & ":", ":") - 1))
		sId = Mid(sId, InStr(sId & ":", ":") + 1)

		If Len(sId) = 0 Then Return Nothing

		Select Case sIdType
			Case "DEVICE"
				Dim fields As UCClient.dbFields = New UCClient.dbFields("Id,ShortName,Name,Department,State,UserState,Availability,DirectionState,MessageState,ContactState,CurrentTel,Hide")
				fields.Add("sp_Device_Photo", "''")
				fields.Add("sp_Device_AbsenceText", "''")
				fields.Add("sp_Device_Email", "''")
				res = m_Session.dbGet("DEVICE", New UCClient.dbFilter("Id", sId), fields)
			Case "USER"
				Dim fields As UCClient.dbFields = New UCClient.dbFields("Id,ShortName,Name,Department,State,UserState,Availability,AvailabilityUntil,DirectionState,MessageState,ContactState,CurrentTel,Hide")
				fields.Add("sp_User_Photo", "''")
				fields.Add("sp_User_AbsenceText", "''")
				fields.Add("sp_User_Mobile", "''")
				fields.Add("sp_User_Email", "''")
				res = m_Session.dbGet("USER", New UCClient.dbFilter("Id", sId), fields)
			Case Else
				Return Nothing
		End Select

		' A failed query gives Nothing rather than an empty peer.
		If Not res.Success Then Return Nothing

		' Only the first Entities\Entity is used. It is renamed Peer and tagged "devUC." plus the
		' type passed through Common.Proper.
		Dim packet As UCClient.dbPacket = res.Packet.SubPacket("Entities\Entity", False)

		packet.Rename("Peer")
		packet.Value("Type", Nothing) = "devUC." & Common.Proper(sIdType, False)

		Return packet

ErrorHandler:
		Call DealError(Err.Description & " @ GetPeer")
		Resume Next
	End Function
	Public Function GetPeers(Filter As dbPacket) As dbPacket
		On Error GoTo ErrorHandler

		Dim res As UCClient.dbResult = Nothing
		Dim ents As UCClient.dbPacket = New UCClient.dbPacket("Peers")
		Dim filt As UCClient.dbFilter = New UCClient.dbFilter
		If Filter Is Nothing Then Filter = New UCClient.dbPacket("Filter")
		' An empty PeerType runs pass 1 (devices) and pass 3 (users). "DEVICE" runs only pass 1,
		' "EXTENSION" only pass 2 and "USER" only pass 3. Any other type returns an empty Peers
		' packet.
		Dim sType As String = UCase(Filter.Value("PeerType", Nothing))
		For i As Integer = 1 To 3
			res = Nothing

			Select Case i
				Case 1
					If Len(sType) = 0 Or sType = "DEVICE" Then
						filt = New UCClient.dbFilter(Filter.Clone(""))
						' PeerType is blanked on the filter built for the query, while the
						' caller's Filter value is read only through sType.
						filt.Value("PeerType", Nothing) = ""

						res = m_Session.dbGet("DEVICE", filt, New UCClient.dbFields("Id,ShortName,Name,Department,State,Hide"), Nothing, New dbOptions("Complex"))
					End If
				Case 2
					If sType = "EXTENSION" Then
						filt = New UCClient.dbFilter(Filter.Clone(""))
						' The extension pass is the device query with ClassType "DE" added.
						filt.Value("ClassType", Nothing) = "DE"

						filt.Value("PeerType", Nothing) = ""

						Dim fields As UCClient.dbFields = New UCClient.dbFields("Id,ShortName,Name,Department,State,Hide")
						fields.Add("sp_Device_Photo", "''")

						res = m_Session.dbGet("DEVICE", filt, fields, Nothing, New dbOptions("Complex"))
					End If
				Case 3
					If Len(sType) = 0 Or sType = "USER" Then
						filt = New UCClient.dbFilter(Filter.Clone(""))

						filt.Value("PeerType", Nothing) = ""

						Dim fields As UCClient.dbFields = New UCClient.dbFields("Id,CurrentTel,ShortName,Name,Department,State,Hide")
						fields.Add("sp_User_Photo", "''")
						fields.Add("sp_User_Disabled", "''")

						res = m_Session.dbGet("USER", filt, fields, Nothing, New dbOptions("Complex"))
					End If
			End Select

			If res Is Nothing Then Continue For
			If Not res.Success Then Continue For

			For Each ent As UCClient.dbRow In res.Rows("Entities")
				' Rows flagged Hide or Disabled are left out of the result.
				If Common.IsTrue(ent.Value("Hide", Nothing)) Or Common.IsTrue(ent.Value("Disabled", Nothing)) Then
				Else
					If i = 3 Then
						ent.Value("Type", Nothing) = "User"

						ent.Value("Id", Nothing) = "User:" & ent.Value("Id", Nothing)
					Else
						ent.Value("Type", Nothing) = "Device"
						' Device rows show their ShortName as CurrentTel. Id 17 becomes
						' "Device:17", which GetPeer splits back into DEVICE and "17".
						ent.Value("CurrentTel", Nothing) = ent.Value("ShortName", Nothing)

						ent.Value("Id", Nothing) = "Device:" & ent.Value("Id", Nothing)
					End If

					ents.Append(ent)
				End If
			Next
		Next

		Return ents

ErrorHandler:

		Call DealError(Err.Description & " @ GetPeers")
		Resume Next

	End Function

	Public Function GetHeldConnectionId(sConsultId As String) As String
		On Error GoTo ErrorHandler

		' An empty consult id gives Nothing. Otherwise the result is "" when no held connection is
		' found.
		If Len(sConsultId) = 0 Then Return Nothing

		Dim oConn As Connection
		Dim sConnectionId As String = ""
		Dim sState As String = "HeldXfer"
		' Both lookups pass an empty connection id. The state falls back from "HeldXfer" to
		' "Held". sConsultId is only checked for being empty.
		oConn = GetConnection(sConnectionId, sState)
		If oConn Is Nothing Then
			sConnectionId = ""
			sState = "Held"
			oConn = GetConnection(sConnectionId, sState)
		End If
		' Reached only when both the "HeldXfer" lookup and the "Held" lookup return Nothing.
		If oConn Is Nothing Then Return ""
		Return oConn.Id

ErrorHandler:
		Call DealError(Err.Description & "  @  devUC.GetHeldConnectionId")
		Resume Next
	End Function
#End Region


End Class
