' Stand-in for the host's library UCClient: the session to the UC server (in-process stand-in).
Namespace UCClient

    Public Class Session
        Public Event AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As dbPacket)
        Public Event AsyncMonitor(ByVal sMonitorId As String, ByVal sEventName As String, ByVal xPacket As dbPacket)
        Public Event AsyncResponse(ByVal sRequestId As String, ByVal Result As dbResult)

        Private m_User As Entity
        Private m_Id As String = ""
        Private m_Connected As Boolean
        Friend ReadOnly Monitors As New List(Of ServerMonitor)
        Friend ReadOnly Kept As New List(Of KeptEntity)

        Public ReadOnly Property User() As Entity
            Get
                Return m_User
            End Get
        End Property
        Public ReadOnly Property Id() As String
            Get
                Return m_Id
            End Get
        End Property
        Public ReadOnly Property Connected() As Boolean
            Get
                Return m_Connected
            End Get
        End Property

        Friend Sub Drop()
            m_Connected = False
            Monitors.Clear()
            Kept.Clear()
        End Sub

        Friend Sub FireEvent(ByVal sCategory As String, ByVal sName As String, ByVal p As dbPacket)
            RaiseEvent AsyncEvent(sCategory, sName, p)
        End Sub

        Friend Sub FireMonitor(ByVal m As ServerMonitor, ByVal sEvent As String, ByVal p As dbPacket)
            If m_Connected AndAlso Monitors.Contains(m) Then RaiseEvent AsyncMonitor(m.Id, sEvent, p)
        End Sub

        Friend Sub FireResponse(ByVal sRequestId As String, ByVal r As dbResult)
            RaiseEvent AsyncResponse(sRequestId, r)
        End Sub

        ''' <summary>Runs one call under the server lock, then raises the events it queued, in order.</summary>
        Private Function Run(ByVal Work As Func(Of List(Of Action), dbResult)) As dbResult
            Dim ev As New List(Of Action), r As dbResult
            SyncLock Server.Gate
                If Not m_Connected Then Return Server.Fail("NOTCONNECTED", "Not connected to the server")
                r = Work(ev)
                Server.Settle(ev)
            End SyncLock
            For Each a In ev : a() : Next
            Return r
        End Function

        Public Function AutoConnect(ByVal sServer As String, ByVal sApplication As String, ByVal sUser As String, ByVal sPassword As String, ByVal sType As String) As dbResult
            Dim bLocal As Boolean = Server.IsLocal(sServer)
            SyncLock Server.Gate
                If Server.Data Is Nothing Then Return Server.Fail("NOSERVER", "No server data loaded")
                If Not bLocal Then Return Server.Fail("NOSERVER", "Server not found: " & sServer)
                Dim Row As dbPacket = Nothing
                If Len(sUser) > 0 Then
                    Row = Server.Rows("USER").FirstOrDefault(Function(r) Server.Eq(r.Value("ShortName"), sUser) AndAlso CStr(r.Value("Password")) = If(sPassword, ""))
                    If Row Is Nothing Then Return Server.Fail("INVALIDUSER", "Invalid user name or password")
                End If
                Drop()
                m_User = If(Row Is Nothing, Nothing, New Entity("USER", Row))
                m_Id = GetGuid()
                m_Connected = True
                If Not Server.Sessions.Contains(Me) Then Server.Sessions.Add(Me)
            End SyncLock
            Dim Result As New dbResult("SUCCESS")
            Result.Packet.Id = m_Id
            Return Result
        End Function

        Public Sub Close()
            SyncLock Server.Gate
                Drop()
                Server.Sessions.Remove(Me)
            End SyncLock
        End Sub

        ''' <summary>No property is granted: "License" (and any other name) gives "".</summary>
        Public Function GetProperty(ByVal sName As String) As Object
            Return ""
        End Function

        Public Function HasPolicy(ByVal sPolicy As String) As Boolean
            If m_User Is Nothing Then Return False
            Return CStr(m_User.Value("Policies")).Split(","c).Any(Function(s) Server.Eq(Trim(s), sPolicy))
        End Function

        Public Function dbGet(ByVal sTable As String, ByVal Filter As dbPacket, Optional ByVal Fields As dbPacket = Nothing, Optional ByVal Sorts As dbPacket = Nothing, Optional ByVal Options As dbPacket = Nothing, Optional ByVal sRequestId As String = "") As dbResult
            Return Run(Function(ev)
                           Dim r As dbResult = Server.Query(sTable, Filter, Fields, Sorts, Options)
                           If Len(sRequestId) = 0 OrElse Server.Eq(sRequestId, "IGNORE") Then Return r
                           ev.Add(Sub() FireResponse(sRequestId, r))
                           Return New dbResult("PENDING")
                       End Function)
        End Function

        Public Function dbGetEntity(ByVal sTable As String, ByVal Filter As dbPacket, Optional ByVal Fields As dbPacket = Nothing, Optional ByVal bKeepCurrent As Boolean = False) As Entity
            SyncLock Server.Gate
                If Not m_Connected Then Return Nothing
                Dim Row As dbPacket = Server.Match(sTable, Filter).FirstOrDefault()
                If Row Is Nothing Then Return Nothing
                Dim f As dbPacket = Server.NormFields(Fields)
                Dim e As New Entity(sTable, Server.Pick(Row, f))
                If bKeepCurrent Then Kept.Add(New KeptEntity With {.Entity = e, .Fields = f})
                Return e
            End SyncLock
        End Function

        Public Function dbSet(ByVal sTable As String, ByVal Filter As dbPacket, ByVal Values As dbPacket, Optional ByVal Options As dbPacket = Nothing, Optional ByVal sRequestId As String = "") As dbResult
            Return Run(Function(ev)
                           Dim Rows As List(Of dbPacket) = Server.Match(sTable, Filter)
                           If Rows.Count = 0 AndAlso Options IsNot Nothing AndAlso IsTrue(Options.Value("CanCreate")) Then
                               Dim v As dbPacket = If(Values Is Nothing, New dbPacket("Values"), Values.Clone("Values"))
                               If Filter IsNot Nothing Then
                                   For Each t In Filter.SubPackets
                                       If t.Count = 0 AndAlso Len(t.Attribute("Operator")) = 0 AndAlso InStr(t.Name, ".") = 0 AndAlso Len(v.Value(t.Name)) = 0 Then v.Value(t.Name) = t.InnerText
                                   Next
                               End If
                               Rows.Add(Server.CreateRow(sTable, v, ev))
                           Else
                               For Each Row In Rows
                                   Server.UpdateRow(sTable, Row, If(Values, New dbPacket("Values")), ev)
                               Next
                           End If
                           Dim r As New dbResult("SUCCESS")
                           r.Packet.Value("RowsAffected") = Rows.Count
                           If Rows.Count > 0 Then r.Packet.Id = Rows(0).Id
                           Return r
                       End Function)
        End Function

        Public Function dbCreate(ByVal sTable As String, ByVal Values As dbPacket) As dbResult
            Return Run(Function(ev)
                           Dim r As New dbResult("SUCCESS")
                           r.Packet.Id = Server.CreateRow(sTable, Values, ev).Id
                           r.Packet.Value("RowsAffected") = 1
                           Return r
                       End Function)
        End Function

        Public Function dbDelete(ByVal sTable As String, ByVal Filter As dbPacket) As dbResult
            Return Run(Function(ev)
                           Dim Rows As List(Of dbPacket) = Server.Match(sTable, Filter)
                           For Each Row In Rows
                               Server.DeleteRow(sTable, Row, ev)
                           Next
                           Dim r As New dbResult("SUCCESS")
                           r.Packet.Value("RowsAffected") = Rows.Count
                           Return r
                       End Function)
        End Function

        ''' <summary>Copies a row under a new Id; a CHAT MA/MB thread brings copies of its MC/MD members.</summary>
        Public Function dbDuplicate(ByVal sTable As String, ByVal sId As String) As dbResult
            Return Run(Function(ev)
                           Dim Row As dbPacket = Server.FindRow(sTable, sId)
                           If Row Is Nothing Then Return Server.Fail("NOENTITY")
                           Dim bChat As Boolean = Server.Eq(sTable, "CHAT")
                           Dim Members As New List(Of dbPacket)
                           If bChat AndAlso InStr(",MA,MB,", "," & UCase(Row.Value("ClassType")) & ",") > 0 Then
                               Members = Server.Rows("CHAT").Where(Function(m) Server.Eq(m.Value("ThreadChatId"), Row.Id) AndAlso InStr(",MC,MD,", "," & UCase(m.Value("ClassType")) & ",") > 0).ToList()
                           End If
                           Dim Copy As dbPacket = Row.Clone("Values")
                           Copy.Id = ""
                           If bChat Then Copy.Remove("SyncTime")
                           Dim NewRow As dbPacket = Server.CreateRow(sTable, Copy, ev)
                           For Each m In Members
                               Copy = m.Clone("Values")
                               Copy.Id = ""
                               Copy.Remove("SyncTime")
                               Copy.Value("ThreadChatId") = NewRow.Id
                               Server.CreateRow("CHAT", Copy, ev)
                           Next
                           Dim r As New dbResult("SUCCESS")
                           r.Packet.Id = NewRow.Id
                           Return r
                       End Function)
        End Function

        ''' <summary>USER DeviceLogin / DeviceLogout record the DeviceId; other commands answer SUCCESS.</summary>
        Public Function dbCommand(ByVal sTable As String, ByVal sCommand As String, ByVal Packet As dbPacket, Optional ByVal sRequestId As String = "") As dbResult
            Return Run(Function(ev)
                           If Server.Eq(sTable, "USER") AndAlso (Server.Eq(sCommand, "DeviceLogin") OrElse Server.Eq(sCommand, "DeviceLogout")) Then
                               Dim Row As dbPacket = Server.FindRow("USER", Packet.Id)
                               If Row Is Nothing Then Return Server.Fail("NOENTITY")
                               Server.UpdateRow("USER", Row, Server.Vals("DeviceId", If(Server.Eq(sCommand, "DeviceLogin"), Packet.Value("DeviceId"), "")), ev)
                           End If
                           Return New dbResult("SUCCESS")
                       End Function)
        End Function

        Public Function dbMonitor(ByVal sTable As String, ByVal sMonitorId As String, ByVal Filter As dbPacket, ByVal Events As dbPacket, ByVal Fields As dbPacket, ByVal Options As dbPacket, Optional ByVal sRequestId As String = "", Optional ByVal Tag As Object = Nothing) As dbResult
            Return Run(Function(ev)
                           Dim m As New ServerMonitor With {.Session = Me, .Table = sTable, .Id = sMonitorId, .Filter = If(Filter Is Nothing, Nothing, Filter.Clone()),
                                                            .Fields = Server.NormFields(Fields), .Tag = Tag}
                           If Events IsNot Nothing Then m.Events = Events.SubPackets.Select(Function(e) e.Name).ToList()
                           Dim i As Integer = Monitors.FindIndex(Function(x) Server.Eq(x.Id, sMonitorId))
                           Dim Replaced As ServerMonitor = If(i >= 0, Monitors(i), Nothing)
                           If i >= 0 Then Monitors(i) = m Else Monitors.Add(m)
                           Dim r As New dbResult("SUCCESS")
                           Dim Rows As List(Of dbPacket) = Server.Match(sTable, m.Filter)
                           If Options IsNot Nothing AndAlso IsTrue(Options.Value("InitialValues")) Then
                               ' A re-issued monitor gives only the rows the one it replaces did not cover.
                               For Each Row In Rows.Where(Function(x) Replaced Is Nothing OrElse Not Server.Eq(Replaced.Table, sTable) OrElse Not Server.Test(x, Replaced.Filter))
                                   Server.Post(ev, Me, m, "INITIAL", Server.MonitorPacket(Row, m, "INITIAL", ""))
                               Next
                           End If
                           If Options IsNot Nothing AndAlso IsTrue(Options.Value("SendValues")) Then
                               Dim Entities As dbPacket = r.Packet.SubPacket("Entities")
                               For Each Row In Rows
                                   Entities.Append(Server.Pick(Row, m.Fields))
                               Next
                           End If
                           Return r
                       End Function)
        End Function

        Public Function dbMonitorEnd(ByVal sMonitorId As String) As dbResult
            Return Run(Function(ev)
                           Monitors.RemoveAll(Function(x) Server.Eq(x.Id, sMonitorId))
                           Return New dbResult("SUCCESS")
                       End Function)
        End Function

        ''' <summary>Performs the command, then raises AsyncResponse(RequestId, result).</summary>
        Public Function Send(ByVal Packet As dbPacket) As dbResult
            Return Run(Function(ev)
                           Dim r As dbResult = Server.Command(Me, Packet, ev)
                           Server.Settle(ev)
                           Dim sRequestId As String = CStr(Packet.Value("RequestId"))
                           ev.Add(Sub() FireResponse(sRequestId, r))
                           Return r
                       End Function)
        End Function

        ''' <summary>Stores a copy of the file under a new GUID name, given back as Filename.</summary>
        Public Function UploadFile(ByVal sPath As String) As dbResult
            Return Run(Function(ev)
                           If Not IO.File.Exists(sPath) Then Return Server.Fail("NOENTITY", "File not found: " & sPath)
                           Dim sName As String = GetGuid()
                           IO.File.Copy(sPath, IO.Path.Combine(Server.FileFolder, sName))
                           Dim r As New dbResult("SUCCESS")
                           r.Packet.Value("Filename") = sName
                           Return r
                       End Function)
        End Function

        Public Function DownloadFile(ByVal sFileId As String, ByVal sPath As String) As dbResult
            Return Run(Function(ev)
                           If Len(sFileId) = 0 OrElse sFileId.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse sFileId.StartsWith(".") Then Return Server.Fail("NOENTITY")
                           Dim sSource As String = IO.Path.Combine(Server.FileFolder, sFileId)
                           If Not IO.File.Exists(sSource) Then Return Server.Fail("NOENTITY", "No such file: " & sFileId)
                           Try
                               IO.File.Copy(sSource, sPath, True)
                           Catch ex As Exception
                               Return Server.Fail("DATAERROR", ex.Message)
                           End Try
                           Return New dbResult("SUCCESS")
                       End Function)
        End Function
    End Class
End Namespace
