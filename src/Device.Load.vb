' Loads and unloads the device this client is bound to, and supplies its pictures. Load works out
' which device to use from the user, the config, the command line or a dialog. It connects a
' session if none was supplied, resolves the device and its equipment, and registers monitors on
' the session. Unload ends those monitors and logs the device out. It closes the session only when
' Load opened it, so Load calls Unload before reloading. m_Ready, m_Error and m_ExternalSession
' are shared by both methods and decide what Load may skip and what Unload must clean up.
Imports UCClient
Imports UCClient.Interfaces

Partial Public Class Device
    Implements IDevice, IDeviceAll

    Public Overridable Function Load() As dbResult
        ' The jump to Final skips the handler on a normal run; after a runtime error the handler
        ' records and logs the message, and Resume Next continues at the statement after the
        ' failing one, so a failure part-way through leaves m_Error set and blocks the final ready
        ' step.
        On Error GoTo Err

        GoTo Final
Err:
        m_Error = Err.Description
        AppendLog("Error: " & m_Error, "")
        Resume Next

Final:
        Dim Result As New dbResult("SUCCESS")
        Dim Filter As dbFilter
        Dim Server As String = m_Config.Value("Server", Nothing)
        Dim Customer As String = ""

        ' Version 3 behaviour applies when the assembly's major version is 3 or the command line
        ' contains "-v3", compared case-insensitively.
        _isVersion3 = (My.Application.Info.Version.Major = 3) Or (InStr(Command, "-v3", vbTextCompare) > 0)
        ' A loaded device whose config has not changed is returned as is; otherwise the previous
        ' load is torn down before anything is rebuilt.
        If (m_ConfigChanged = False) And m_Ready Then Return New dbResult("SUCCESS")
        If m_Ready Then Unload()

        m_Error = ""
        m_ConfigChanged = False
        m_Log = New dbPacket("Log")

        Dim Device As String = ""

        ' The desk device of the logged-in user is used only for the config named MAINDEVICE, when
        ' a session with a user already exists and "-noad" is absent; only this path turns chat
        ' support on.
        If (m_Session Is Nothing = False) AndAlso (m_Session.User Is Nothing = False) AndAlso (InStr(Command, "-noad", vbTextCompare) = 0) Then
            If UCase(m_Config.Name) = "MAINDEVICE" Then
                Device = DigitsOnly(m_Session.User.Value("DeskDevice", ""), False)
                m_SupportsChat = True
            End If
        End If
        If Len(Device) = 0 Then
            Device = Trim(Replace(m_Config.Value("Device", Nothing), "+", ""))
        End If
        ' Both "-" and "\" separate a customer prefix from the device, e.g. "ab-201" gives
        ' Customer "AB" and Device "201".
        Device = Replace(Device, "-", "\")
        If InStr(Device, "\") > 0 Then
            Customer = UCase(Left(Device, InStr(Device, "\") - 1))
            Device = Mid(Device, InStr(Device, "\") + 1)
        End If

        ' "?" asks the user to pick the device in a dialog.
        If Device = "?" Then
            Dim NewDevice As New frmGetDevice
            m_Translate.TranslateComponent(NewDevice)
            Device = NewDevice.AttemptConfigure
        End If

        AppendLog("Loading: " & Device, "")
        Dim Devices As String = ""
        ' A comma list keeps the full text for multi-device monitoring and uses its first entry as
        ' the main device, e.g. "201, 202" gives Device "201" and Devices "201, 202".
        If InStr(Device, ",") > 0 Then
            Devices = Device
            Device = Trim(Left(Device, InStr(Device, ",") - 1))
        End If
        ' An empty name is replaced so the lookup filter is never built from an empty short name.
        If Len(Device) = 0 Then Device = "xxx"
        m_PbxSip = m_Config.Value("PbxSip", "")
        ' Without a supplied session one is opened here and marked as owned, so Unload will close
        ' it; a failed connect clears m_Session and leaves the failure in Result for the Else
        ' branch at the end.
        If m_Session Is Nothing Then
            m_ExternalSession = False
            m_Session = New Session
            Dim DeviceType As String

            ' The license type sent to the server defaults to "Client" and is replaced when the
            ' config names a customer.
            DeviceType = m_Config.Value("License", "Client")
            If Len(m_Config.Value("Customer", Nothing)) > 0 Then DeviceType = "Nfon"

            Result = m_Session.AutoConnect(Server, "UCDevice", m_Config.Value("User", Nothing), m_Config.Value("Password", Nothing), DeviceType)
            If Result.Success = True Then
                AppendLog("Connected to server: " & Server, "")
            Else
                m_Session = Nothing
            End If
        End If
        If Result.Success Then
            ' Several devices can share a short name on different equipment, so all matches are
            ' fetched with their equipment name.
            Dim Ext As dbResult = m_Session.dbGet("DEVICE", New dbFilter("ShortName", Device), New dbFields("Id,ShortName,Name,Equipment\Name"))

            If Len(Customer) = 0 Then
                ' With no customer prefix and more than one match, the dialog lets the user
                ' choose; its answer may again carry a "customer\device" prefix.
                If Ext.Entities.Count > 1 Then
                    Dim NewDevice As New frmGetDevice
                    m_Translate.TranslateComponent(NewDevice)
                    Device = NewDevice.AttemptConfigure(Device, Ext.Entities.Packet)
                    If InStr(Device, "\") > 0 Then
                        Customer = UCase(Left(Device, InStr(Device, "\") - 1))
                        Device = Mid(Device, InStr(Device, "\") + 1)
                    End If
                End If
            End If

            ' A customer prefix narrows the filter to the match whose equipment name equals it,
            ' ignoring case; if none matches, the short-name filter stays.
            Filter = New dbFilter("ShortName", Device)
            If Len(Customer) > 0 Then
                For Each Dev As dbPacket In Ext.Entities
                    If UCase(Dev.Value("Equipment\Name", Nothing)) = Customer Then
                        Filter = New dbFilter("Id", Dev.Id)
                        Exit For
                    End If
                Next
            End If

            m_Device = m_Session.dbGetEntity("DEVICE", Filter, New dbFields("All,State,Availability,AvailabilityUntil,ForwardState,DndState,EquipmentId"), True)
            ' If the full field list yields no device, the lookup is retried with fewer fields
            ' before giving up.
            If m_Device Is Nothing Then m_Device = m_Session.dbGetEntity("DEVICE", Filter, New dbFields("All,State,ForwardState,DndState"), True)
            If m_Device Is Nothing Then
                m_Ready = False
                AppendLog("No valid device found", "")
                Return New dbResult("FAILURE", "NOENTITY", "No valid device found")
            End If

            ' Equipment details are copied onto the device packet under "Equipment." keys, so
            ' later code can read them from m_Device alone.
            Ext = m_Session.dbGet("EQUIPMENT", New dbFilter("Id", m_Device.Value("EquipmentId", Nothing)), New dbFields("IP,PublicIP,Domain,PbxType,TrunkAccess,PickupCode,LocationAreaId"))
            m_Device.Value("Equipment.IP", Nothing) = Ext.FirstEntity.Value("IP", Nothing)
            m_Device.Value("Equipment.PublicIP", Nothing) = Ext.FirstEntity.Value("PublicIP", Nothing)
            m_Device.Value("Equipment.Domain", Nothing) = Ext.FirstEntity.Value("Domain", Nothing)
            m_Device.Value("Equipment.LocationId", Nothing) = Ext.FirstEntity.Value("LocationAreaId", Nothing)
            m_Device.Value("Equipment.TrunkAccess", Nothing) = Ext.FirstEntity.Value("TrunkAccess", Nothing)
            m_Device.Value("Equipment.PbxType", Nothing) = Ext.FirstEntity.Value("PbxType", Nothing)

            AppendLog("Valid device selected: " & m_Device.Value("ShortName", Nothing), "")

            Result = m_Session.dbGet("Equipment", New dbFilter("Id", m_Device.Value("EquipmentId", Nothing)), New dbFields("Intersite,Capabilities,LocationArea\All"))
            m_Intersite = Result.Value("\Entities\#1\Intersite", Nothing)
            m_Capabilities = Result.Packet.SubPacket("\Entities\#1\Capabilities", False)
            ' The device's own Capabilities text, "key=value" pairs separated by commas, overrides
            ' the equipment's values; pairs without "=" are skipped, e.g. "Answer=0" sets Answer
            ' to "0".
            For Each Cap In m_Device.Value("Capabilities", "").ToString.Split(",")
                If InStr(Cap, "=") = 0 Then Continue For
                Dim Split = Cap.Split("=")
                m_Capabilities.Value(Split(0), Nothing) = Split(1)
            Next
            m_Location = Result.Packet.SubPacket("\Entities\#1\LocationArea", False)
            ' Answering is offered only on non-analog devices whose Answer capability, default
            ' "1", is true; deflecting also needs the Pickup policy.
            m_Capabilities.Value("Answer", Nothing) = IIf(IsFalse(m_Device.Value("Analog", "0")) And IsTrue(m_Capabilities.Value("Answer", "1")), "Yes", "No")
            m_Capabilities.Value("Deflect", Nothing) = IsTrue(m_Session.HasPolicy("Pickup")) And IsTrue(m_Capabilities.Value("Deflect", Nothing))
            AppendLog("Capabilities: " & m_Capabilities.DebugOutput(""), "")

            ' The update handler is called directly so the freshly loaded state is handled as if
            ' it had arrived as an update.
            m_Device_Updated(m_Device.Id, m_Device, "All,State,Availability,ForwardState,DndState,AbsenceText")

            If m_ExternalSession Then Result = m_Session.dbMonitor("CONNECTIONHISTORY", "UC-COMPLETE:" & m_Device.Id, New dbFilter("DeviceId", m_Device.Id), Nothing, New dbFields("Start,Direction,DurationTotal,ContactTel,CallHistoryId,CallerContact\Id,CallerContact\Name,CallerContact\ForeignId,CalledContact\Id,CalledContact\Name,CalledContact\ForeignId,CallHistory\CallerTel,CallHistory\CalledTel,CallHistory\Missed,CallHistory\Recorded,CallHistory\Trunk,CallHistory\DurationTotal"), Nothing)

            ' In multi-device mode connections are monitored for every listed short name,
            ' otherwise for this device's id only.
            m_MultiDev = (Len(Devices) > 0)
            If m_MultiDev Then
                Filter = New dbFilter
                For Each Dev In Devices.ToString.Split(",")
                    Dev = Trim(Dev)
                    If Len(Dev) = 0 Then Continue For
                    Filter.Add("Device.ShortName", Dev)
                Next
            Else
                Filter = New dbFilter("DeviceId", m_Device.Id)
            End If
            Result = m_Session.dbMonitor("CONNECTION", "UC-CONN:" & m_Device.Id, Filter, Nothing, New dbFields("All,Call\All"), New dbOptions("InitialValues"))
            ' The ringing-device list is only queried when the configured text differs from
            ' m_RingingExts; an empty list ends the ringing monitor instead.
            If m_RingingExts <> m_Config.Value("RingingDevices", Nothing) Then
                If Len(m_Config.Value("RingingDevices", Nothing)) > 0 Then
                    Filter = New dbFilter
                    For Each Dev In m_Config.Value("RingingDevices", Nothing).ToString.Split(",")
                        Dev = Trim(Dev)
                        If Len(Dev) = 0 Then Continue For
                        Filter.Add("ShortName", Dev)
                    Next
                    If Filter.Count > 0 Then
                        Result = m_Session.dbGet("DEVICE", Filter, New dbFields("Id,ShortName"), Nothing, Nothing, "RINGINGDEVICES")
                    Else
                        m_Session.dbMonitorEnd("UC-RING:" & m_Device.Id)
                    End If
                Else
                    m_Session.dbMonitorEnd("UC-RING:" & m_Device.Id)
                End If
            End If

            If m_Session.User Is Nothing Then
                AppendLog("No user selected", "")
                Filter = New dbFilter("UserId=" & m_Device.Id)
            Else
                ' A failed device login is only logged and does not stop the load.
                Result = m_Session.dbCommand("USER", "DeviceLogin", New dbPacket("Packet", "Id=" & m_Session.User.Id & ",DeviceId=" & m_Device.Id))
                If Result.Success = False Then AppendLog("Device login failed", "")

                Filter = New dbFilter("UserId=" & m_Device.Id & ",UserId=" & m_Session.User.Id)
                If _isVersion3 Then
                    ' Chat threads are found through the user's membership rows of class MC or MD;
                    ' each thread id goes into m_ThreadFilter for the live chat monitor and into
                    ' Filter for fetching the threads now.
                    If m_SupportsChat Then
                        m_ThreadFilter = New dbFilter
                        m_Threads = New dbPacket("Threads")
                        Filter = New dbFilter("UserId", m_Session.User.Id)
                        Filter.Add("ClassType", "MC")
                        Filter.Add("ClassType", "MD")
                        Result = m_Session.dbMonitor("CHAT", "UC-THREADS", Filter, Nothing, New dbFields("ClassType,ThreadChatId,SyncTime"), New dbOptions("SendValues"))
                        If Result.Success Then
                            Filter = New dbFilter
                            For Each Chat As dbPacket In Result.Entities
                                m_ThreadFilter.Add("ThreadChatId", Chat.Value("ThreadChatId", Nothing))
                                Filter.Add("Id", Chat.Value("ThreadChatId", Nothing))
                            Next

                            If m_ThreadFilter.Count > 0 Then
                                Dim CFields As New dbFields("All,User\Name,User\Photo,OtherUser\Name,OtherUser\Photo")
                                ' UserSyncTime is the user's own last sync on each thread, taken
                                ' from a subquery; the user id has its quotes doubled to sit
                                ' inside the SQL literal. ThreadPhoto is the body of the newest MF
                                ' row.
                                CFields.Add("UserSyncTime", "(select top 1 SyncTime from Chat u where (ClassType='MC' or ClassType='MD') and UserId='" & Replace(m_Session.User.Id, "'", "''") & "' and ThreadChatId=Chat.Id)")
                                CFields.Add("ThreadPhoto", "(select top 1 Body from Chat p where (ClassType='MF' and ThreadChatId=Chat.Id) order by SyncTime desc)")
                                Result = m_Session.dbGet("CHAT", Filter, CFields)
                                m_Threads = Result.Entities.Packet

                                ' One packet is reused for every thread; its fields are
                                ' overwritten on each pass before it is posted.
                                Dim tpkt As New dbPacket("Chat")
                                For Each Chat As dbPacket In Result.Entities
                                    ' The other participant is OtherUser when the thread's UserId
                                    ' is the current user, and User otherwise; both are removed
                                    ' from the thread copy.
                                    If Chat.Value("UserId", Nothing) = m_Session.User.Id Then
                                        tpkt.SubPacket("User", False) = Chat.SubPacket("OtherUser", False).Clone("")
                                        tpkt.Value("UserId", Nothing) = Chat.Value("OtherUserId", Nothing)
                                    Else
                                        tpkt.SubPacket("User", False) = Chat.SubPacket("User", False).Clone("")
                                        tpkt.Value("UserId", Nothing) = Chat.Value("UserId", Nothing)
                                    End If
                                    Chat.Remove("User")
                                    Chat.Remove("OtherUser")

                                    ' A thread is resynced when its SyncTime is later than the
                                    ' user's, e.g. 10:00:00 against 10:00:05 gives 5 seconds; a
                                    ' missing user time counts as now and a missing thread time as
                                    ' the minimum date, so neither alone posts an event.
                                    If DateDiff(DateInterval.Second, CDate(Chat.Value("UserSyncTime", Now)), CDate(Chat.Value("SyncTime", Date.MinValue))) > 0 Then
                                        tpkt.Value("Cause", Nothing) = "RESYNC"
                                        tpkt.Value("ThreadChatId", Nothing) = Chat.Id
                                        tpkt.SubPacket("ThreadChat", True) = Chat.Clone("")
                                        PostEvent("CHATUPDATE", tpkt)
                                    End If
                                Next
                                Result = m_Session.dbMonitor("CHAT", "UC-CHAT", m_ThreadFilter, New dbEvents("All"), New dbFields("All,User.All"), Nothing)
                            End If
                        End If
                    End If
                Else
                    ' Outside version 3 the device-or-user filter is limited to unread messages,
                    ' and a failed message monitor marks the load as failed.
                    Filter.Value("Unread", Nothing) = "True"
                    If m_ExternalSession Then
                        Result = m_Session.dbMonitor("MESSAGE", "UC-MESSAGES:" & m_Device.Id, Filter, Nothing, New dbFields("All,Folder.All,CreateUser.ShortName,CreateUser.Name"), New dbOptions("InitialValues"))
                        If Result.Success = False Then
                            m_Ready = False
                            m_Error = "Message monitor failed"
                            AppendLog("Message monitor failed", "")
                        End If
                    End If
                End If
            End If

            ' The load counts as successful only if no error was recorded by now, including errors
            ' caught by the handler; READY is posted only on the change from not ready.
            If Len(m_Error) = 0 Then
                If m_Ready = False Then PostEvent("READY", Nothing)
                m_Ready = True
                AppendLog("Load successful", "")
            End If
        Else
            m_Ready = False
            AppendLog("Connection to server failed: " & m_Config.Value("Server", "_ucserver") & vbCrLf & Result.ErrorText, "")
        End If

        ' Result holds whatever call assigned it last, so on success it is the status of the final
        ' query or monitor.
        Return Result
    End Function

    Public Overridable Function Unload() As dbResult
        On Error GoTo Err

        GoTo Final
Err:
        m_Error = Err.Description
        AppendLog("Error: " & m_Error, "")
        Resume Next

Final:
        ' Marked not ready first, so a load that follows always rebuilds everything.
        m_Ready = False

        If m_Device Is Nothing = False Then
            ' The host's session stays open, so this device's monitors on it are ended here.
            If m_ExternalSession Then
                ' Monitor keys are rebuilt with the same prefixes and device id that Load used.
                For Each sMonitor As String In {"UC-CONN:", "UC-RING:", "UC-COMPLETE:", "UC-MESSAGES:"}
                    m_Session.dbMonitorEnd(sMonitor & m_Device.Id)
                Next
                If m_SupportsChat Then m_Session.dbMonitorEnd("UC-THREADS") : m_Session.dbMonitorEnd("UC-CHAT")
            End If
            ' The device is released before the session work below, which only needs the user.
            m_Device.Dispose()
            m_Device = Nothing
        End If
        If m_Session Is Nothing = False Then
            ' Logout runs for any session with a user, with "IGNORE" passed to the command; the
            ' session is closed and dropped only when Load opened it, so the next Load reconnects.
            If m_Session.User Is Nothing = False Then m_Session.dbCommand("USER", "DeviceLogout", New dbPacket("Packet", "Id=" & m_Session.User.Id), "IGNORE")
            If Not m_ExternalSession Then
                m_Session.Close()
                m_Session = Nothing
            End If
        End If
        m_Ready = False
        Return New dbResult("SUCCESS")
    End Function


    Public Overloads Function GetPicture(sPicture As String, sState As String) As Image Implements IDeviceAll.GetPicture
        On Error GoTo Err

        GoTo Final
Err:
        DealError(Err.Description & " @ GetPicture")
        Resume Next

Final:
        Dim Icon As String = ""

        ' The text before the first "." picks the picture kind; appending "." makes a name without
        ' a dot count as a whole, e.g. "Photo.48" gives PHOTO with size 48.
        Select Case UCase(Left(sPicture, InStr(sPicture & ".", ".") - 1))
            Case "ICON"
                If UCase(sState) = "CONTACT" Then
                    Icon = "Contact16"
                Else
                    Icon = "telephone_ico"
                End If
            Case "ICON16"
                Icon = "telephone16"
            Case "ACTIONPICTURE"
                Icon = "Contact16"
            Case "PHOTO"
                Dim Size As Integer = Val(Mid(sPicture, InStr(sPicture & ".", ".") + 1))
                ' A missing or zero size falls back to 80 pixels.
                If Size = 0 Then Size = 80
                ' Thumbnails are cached per size under the common application data folder, named
                ' by sState, which here is the file to download.
                Dim ThumbName As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Img" & Size & "\" & sState
                If Exist(ThumbName) Then Return Image.FromFile(ThumbName)

                ' Errors from creating the folder, for example when it already exists, are
                ' ignored.
                On Error Resume Next
                MkDir(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Img" & Size)
                On Error GoTo Err

                ' The full photo is downloaded to the cache path and later overwritten by its
                ' thumbnail.
                Dim Result = m_Session.DownloadFile(sState, ThumbName)
                Dim Photo As Image = Nothing
                If Exist(ThumbName) Then Photo = Image.FromFile(ThumbName)
                If Photo Is Nothing Then Return Nothing

                Dim Thumb As Image = Pictures.GetThumbnailImage(Photo, Size)
                ' The photo is disposed before saving because Image.FromFile keeps its file open,
                ' and the thumbnail is saved to that same path.
                Photo.Dispose()
                Thumb.Save(ThumbName)
                ' If the thumbnail was not written, the photo branch leaves Icon empty and the
                ' blank image is returned.
                If Exist(ThumbName) Then Return Thumb
            Case Else
                Icon = "telephone32"
        End Select
        Dim Picture = Nothing
        If Len(Icon) = 0 Then Return My.Resources.Blank1

        ' A branding image for the icon name takes precedence; otherwise the built-in resource is
        ' used, looked up with spaces removed.
        Dim Branding As IBranding = GetProperty("BRANDING")
        If Branding IsNot Nothing Then Picture = Branding.GetImage(Icon, Nothing)
        If Picture IsNot Nothing Then Return DirectCast(Picture, Bitmap)

        Picture = My.Resources.ResourceManager.GetObject(Replace(Icon, " ", ""))
        Return DirectCast(Picture, Bitmap)
    End Function
End Class
