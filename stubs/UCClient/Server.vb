' Stand-in for the UC server: the in-process server behind the host's library UCClient's Session, written from devUC's calls.
Imports System.Net
Imports System.Net.NetworkInformation

Namespace UCClient

    ''' <summary>One monitor of a session: its table, filter, watched names and fields.</summary>
    Friend Class ServerMonitor
        Public Session As Session, Table As String, Id As String, Filter As dbPacket, Fields As dbPacket, Tag As Object
        Public Events As New List(Of String)
    End Class

    ''' <summary>An entity a session keeps current, with the fields it was read with.</summary>
    Friend Class KeptEntity
        Public Entity As Entity, Fields As dbPacket
    End Class

    ''' <summary>
    ''' The one UC server of the process: tables of rows loaded from an XML data file
    ''' (&lt;Server&gt;&lt;TABLE&gt;&lt;Entity&gt;...), a plain PBX on CONNECTION rows, and a folder for files.
    ''' </summary>
    Public NotInheritable Class Server
        Friend Shared ReadOnly Gate As New Object
        Friend Shared Data As dbPacket
        Friend Shared FileFolder As String = ""
        Friend Shared ReadOnly Sessions As New List(Of Session)
        Private Shared ReadOnly Answered As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly Touched As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Loads the data file (replacing all data) after dropping every open session, and sets up a
        ''' fresh file folder holding copies of the files in a "files" folder beside the data file.
        ''' </summary>
        Public Shared Sub Load(ByVal sDataFile As String)
            Dim Dropped As List(Of Session)
            SyncLock Gate
                Dropped = Sessions.ToList()
                Sessions.Clear()
                For Each s In Dropped : s.Drop() : Next
                Data = Nothing
            End SyncLock
            For Each s In Dropped
                s.FireEvent("SESSION", "DISCONNECTED", New dbPacket("Packet"))
            Next
            SyncLock Gate
                Dim Doc As New XmlDocument
                Doc.Load(sDataFile)
                For Each t In dbPacket.Children(Doc.DocumentElement)
                    For Each r In dbPacket.Children(t).Select(Function(e) New dbPacket(e))
                        If Len(r.Id) = 0 Then r.Id = GetGuid()
                    Next
                Next
                Answered.Clear()
                Touched.Clear()
                Try
                    If Len(FileFolder) > 0 Then IO.Directory.Delete(FileFolder, True)
                Catch
                End Try
                FileFolder = IO.Path.Combine(IO.Path.GetTempPath(), "UCServer-" & GetGuid())
                IO.Directory.CreateDirectory(FileFolder)
                Dim sFiles As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(sDataFile)), "files")
                If IO.Directory.Exists(sFiles) Then
                    For Each f In IO.Directory.GetFiles(sFiles)
                        IO.File.Copy(f, IO.Path.Combine(FileFolder, IO.Path.GetFileName(f)))
                    Next
                End If
                Data = New dbPacket(Doc.DocumentElement)
            End SyncLock
        End Sub

#Region "Helpers"
        Friend Shared Function Eq(ByVal a As String, ByVal b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function Fail(ByVal sCode As String, Optional ByVal sText As String = "") As dbResult
            Return New dbResult("FAILURE", sCode, sText)
        End Function

        ''' <summary>A values packet from name, value pairs (names may be paths).</summary>
        Friend Shared Function Vals(ByVal ParamArray kv() As Object) As dbPacket
            Dim p As New dbPacket("Values")
            For i As Integer = 0 To kv.Length - 2 Step 2
                p.Value(CStr(kv(i))) = kv(i + 1)
            Next
            Return p
        End Function

        ''' <summary>True where the server name resolves to this machine.</summary>
        Friend Shared Function IsLocal(ByVal sServer As String) As Boolean
            If Len(sServer) = 0 Then Return False
            Try
                Dim Mine As New List(Of IPAddress)
                For Each ni In NetworkInterface.GetAllNetworkInterfaces()
                    Mine.AddRange(ni.GetIPProperties().UnicastAddresses.Select(Function(u) u.Address))
                Next
                Return Dns.GetHostAddresses(sServer).Any(Function(a) IPAddress.IsLoopback(a) OrElse Mine.Contains(a))
            Catch
                Return False
            End Try
        End Function

        Private Shared Function AsDate(ByVal s As String, ByRef d As Date) As Boolean
            Return Not IsNumeric(s) AndAlso Date.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)
        End Function

        ''' <summary>Compares as dates where both are dates, else numbers, else text (no case).</summary>
        Friend Shared Function CompareText(ByVal a As String, ByVal b As String) As Integer
            Dim da, db As Date
            If AsDate(a, da) AndAlso AsDate(b, db) Then Return da.CompareTo(db)
            If IsNumeric(a) AndAlso IsNumeric(b) Then Return Val(a).CompareTo(Val(b))
            Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
        End Function
#End Region

#Region "Tables and rows"
        Friend Shared Function Table(ByVal sTable As String, Optional ByVal bCreate As Boolean = False) As dbPacket
            If Data Is Nothing OrElse Len(sTable) = 0 Then Return Nothing
            ' CONTACT is the server's lookup over the COMPANY rows.
            If Eq(sTable, "CONTACT") Then sTable = "COMPANY"
            Dim t As dbPacket = Data.SubPacket(sTable, False)
            If t.Valid Then Return t
            If bCreate Then Return Data.SubPacket(UCase(sTable), True)
            Return Nothing
        End Function

        Friend Shared Function Rows(ByVal sTable As String) As List(Of dbPacket)
            Dim t As dbPacket = Table(sTable)
            If t Is Nothing Then Return New List(Of dbPacket)
            Return t.SubPackets
        End Function

        Friend Shared Function FindRow(ByVal sTable As String, ByVal sId As String) As dbPacket
            If Len(sId) = 0 Then Return Nothing
            Return Rows(sTable).FirstOrDefault(Function(r) Eq(r.Id, sId))
        End Function

        Private Shared Function DeviceByName(ByVal sName As String) As dbPacket
            If Len(sName) = 0 Then Return Nothing
            Return Rows("DEVICE").FirstOrDefault(Function(r) Eq(r.Value("ShortName"), sName))
        End Function

        ''' <summary>The row that Row's (Name)Id points at, in the table named by the longest suffix of Name.</summary>
        Private Shared Function Related(ByVal Row As dbPacket, ByVal sName As String) As dbPacket
            Dim sId As String = CStr(Row.Value(sName & "Id"))
            If Len(sId) = 0 Then Return Nothing
            For i As Integer = 0 To sName.Length - 1
                If Table(sName.Substring(i)) IsNot Nothing Then Return FindRow(sName.Substring(i), sId)
            Next
            Return Nothing
        End Function

        ''' <summary>Reads A\B or A.B: a nested value of the row, or a value of the row AId points at.</summary>
        Friend Shared Function Resolve(ByVal Row As dbPacket, ByVal sPath As String, ByRef sValue As String) As Boolean
            Dim Steps() As String = sPath.Split({"\"c, "."c}, StringSplitOptions.RemoveEmptyEntries)
            For i As Integer = 0 To Steps.Length - 1
                If Row.HasSubPacket(Steps(i)) Then
                    If i = Steps.Length - 1 Then
                        If Not Row.HasValue(Steps(i)) Then Return False
                        sValue = CStr(Row.Value(Steps(i)))
                        Return True
                    End If
                    Row = Row.SubPacket(Steps(i), False)
                ElseIf i < Steps.Length - 1 Then
                    Row = Related(Row, Steps(i))
                    If Row Is Nothing Then Return False
                Else
                    Return False
                End If
            Next
            Return False
        End Function

        Private Shared Function ValueOf(ByVal Row As dbPacket, ByVal sPath As String) As String
            Dim s As String = ""
            Resolve(Row, sPath, s)
            Return s
        End Function
#End Region

#Region "Filters and fields"
        ''' <summary>Different names AND, repeated names OR, Condition.Or ORs, empty values are ignored.</summary>
        Friend Shared Function Test(ByVal Row As dbPacket, ByVal Filter As dbPacket) As Boolean
            If Filter Is Nothing Then Return True
            Dim Groups As New Dictionary(Of String, List(Of XmlElement))(StringComparer.OrdinalIgnoreCase)
            If Not Collect(Row, Filter.Element, "", Groups) Then Return False
            Return Groups.All(Function(g) g.Value.Any(Function(t) TestTerm(Row, g.Key, t)))
        End Function

        Private Shared Function Collect(ByVal Row As dbPacket, ByVal e As XmlElement, ByVal sPrefix As String, ByVal Groups As Dictionary(Of String, List(Of XmlElement))) As Boolean
            For Each c In dbPacket.Children(e)
                Dim sName As String = XmlConvert.DecodeName(c.LocalName)
                If Eq(sName, "Condition.Or") Then
                    Dim Terms = dbPacket.Children(c).Where(Function(t) Len(t.InnerText) > 0).ToList()
                    If Terms.Count > 0 AndAlso Not Terms.Any(Function(t) TestTerm(Row, sPrefix & XmlConvert.DecodeName(t.LocalName), t)) Then Return False
                ElseIf Eq(sName, "CompanyWord") Then
                    Dim Texts = Row.Element.GetElementsByTagName("*").OfType(Of XmlElement)().Where(Function(x) dbPacket.IsLeaf(x)).Select(Function(x) x.InnerText).ToList()
                    For Each t In dbPacket.Children(c)
                        If Len(t.InnerText) > 0 AndAlso Not Texts.Any(Function(v) v.IndexOf(t.InnerText, StringComparison.OrdinalIgnoreCase) >= 0) Then Return False
                    Next
                ElseIf Not dbPacket.IsLeaf(c) Then
                    If Not Collect(Row, c, sPrefix & sName & "\", Groups) Then Return False
                ElseIf Len(c.InnerText) > 0 Then
                    If Not Groups.ContainsKey(sPrefix & sName) Then Groups(sPrefix & sName) = New List(Of XmlElement)
                    Groups(sPrefix & sName).Add(c)
                End If
            Next
            Return True
        End Function

        Private Shared Function TestTerm(ByVal Row As dbPacket, ByVal sPath As String, ByVal Term As XmlElement) As Boolean
            Dim sValue As String = ""
            If Not Resolve(Row, sPath, sValue) Then Return False
            Select Case UCase(Term.GetAttribute("Operator"))
                Case "LT" : Return CompareText(sValue, Term.InnerText) < 0
                Case "GT" : Return CompareText(sValue, Term.InnerText) > 0
                Case Else : Return Eq(sValue, Term.InnerText)
            End Select
        End Function

        Friend Shared Function Match(ByVal sTable As String, ByVal Filter As dbPacket) As List(Of dbPacket)
            Return Rows(sTable).Where(Function(r) Test(r, Filter)).ToList()
        End Function

        ''' <summary>Fields as nested terms ("A.B" becomes A\B); Nothing means the whole row.</summary>
        Friend Shared Function NormFields(ByVal Fields As dbPacket) As dbPacket
            If Fields Is Nothing OrElse Fields.Count = 0 Then Return Nothing
            Dim f As New dbPacket("Fields")
            AddFields(f, Fields.Element, "")
            Return f
        End Function

        Private Shared Sub AddFields(ByVal f As dbPacket, ByVal e As XmlElement, ByVal sPrefix As String)
            For Each c In dbPacket.Children(e)
                Dim sPath As String = sPrefix & XmlConvert.DecodeName(c.LocalName).Replace(".", "\")
                If dbPacket.IsLeaf(c) Then f.Add(sPath, c.InnerText) Else AddFields(f, c, sPath & "\")
            Next
        End Sub

        ''' <summary>The row with normalized fields applied: All, named values (Id always), A\B related rows, SQL fields empty.</summary>
        Friend Shared Function Pick(ByVal Row As dbPacket, ByVal Fields As dbPacket) As dbPacket
            If Fields Is Nothing Then Return Row.Clone("Entity")
            Dim Out As dbPacket = If(Fields.HasValue("All"), Row.Clone("Entity"), New dbPacket("Entity"))
            If Row.HasValue("Id") AndAlso Not Out.HasValue("Id") Then Out.Id = Row.Id
            For Each t In Fields.SubPackets
                Dim n As String = t.Name
                If Eq(n, "All") Then Continue For
                If t.Count = 0 Then
                    If Len(t.InnerText) > 0 Then
                        Out.Value(n) = ""
                    ElseIf Row.HasSubPacket(n) AndAlso Not Out.HasSubPacket(n) Then
                        Out.SubPacket(n) = Row.SubPacket(n, False)
                    End If
                ElseIf Row.HasSubPacket(n) Then
                    If Not Out.HasSubPacket(n) Then Out.SubPacket(n) = Pick(Row.SubPacket(n, False), t)
                Else
                    Dim Rel As dbPacket = Related(Row, n)
                    If Rel IsNot Nothing Then Out.SubPacket(n) = Pick(Rel, t)
                End If
            Next
            Return Out
        End Function
#End Region

#Region "Queries and changes"
        ''' <summary>dbGet: matches sorted, made unique, paged, with fields applied.</summary>
        Friend Shared Function Query(ByVal sTable As String, ByVal Filter As dbPacket, ByVal Fields As dbPacket, ByVal Sorts As dbPacket, ByVal Options As dbPacket) As dbResult
            Dim List As List(Of dbPacket) = Match(sTable, Filter)
            If Sorts IsNot Nothing AndAlso Sorts.Count > 0 Then
                Dim Terms = Sorts.SubPackets
                List = List.OrderBy(Function(r) r, Comparer(Of dbPacket).Create(
                    Function(a, b)
                        For Each t In Terms
                            Dim i As Integer = CompareText(ValueOf(a, t.Name), ValueOf(b, t.Name))
                            If i <> 0 Then Return If(IsTrue(t.InnerText), -i, i)
                        Next
                        Return 0
                    End Function)).ToList()
            End If
            If Options IsNot Nothing Then
                For Each u In Options.SubPacket("Unique", False).SubPackets
                    Dim n As String = u.Name
                    Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    List = List.Where(Function(r) Len(ValueOf(r, n)) = 0 OrElse Seen.Add(ValueOf(r, n))).ToList()
                Next
                Dim iMax As Integer = Options.Value("MaxRows", 0), iPage As Integer = Options.Value("PageNo", 1)
                If iMax > 0 Then List = List.Skip((Math.Max(iPage, 1) - 1) * iMax).Take(iMax).ToList()
            End If
            Dim Result As New dbResult("SUCCESS")
            Dim Entities As dbPacket = Result.Packet.SubPacket("Entities")
            Dim f As dbPacket = NormFields(Fields)
            For Each Row In List
                Entities.Append(Pick(Row, f))
            Next
            Return Result
        End Function

        Friend Shared Function CreateRow(ByVal sTable As String, ByVal Values As dbPacket, ByVal ev As List(Of Action)) As dbPacket
            Dim Row As dbPacket = Table(sTable, True).Append(If(Values, New dbPacket("Values")))
            Row.Rename("Entity")
            If Len(Row.Id) = 0 Then
                Row.Remove("Id")
                Row.Element.PrependChild(Row.Element.OwnerDocument.CreateElement("Id")).InnerText = GetGuid()
            End If
            If Eq(sTable, "CHAT") Then
                If InStr(",MA,MB,", "," & UCase(Row.Value("ClassType")) & ",") > 0 Then Row.Value("ThreadChatId") = Row.Id
                If Len(Row.Value("SyncTime")) = 0 Then Row.Value("SyncTime") = Now
            ElseIf Eq(sTable, "MESSAGE") AndAlso Len(Row.Value("Sent")) = 0 Then
                Row.Value("Sent") = Now
            End If
            Changed(sTable, Nothing, Row, "", ev)
            Return Row
        End Function

        ''' <summary>Writes the values (never Id) into the row; gives the comma list of changed names.</summary>
        Friend Shared Function UpdateRow(ByVal sTable As String, ByVal Row As dbPacket, ByVal Values As dbPacket, ByVal ev As List(Of Action)) As String
            Dim Before As dbPacket = Row.Clone()
            Dim Changes As New List(Of String)
            For Each v In Values.SubPackets
                Dim n As String = v.Name
                If Eq(n, "Id") Then Continue For
                Dim sOld As String = Canon(Row.XmlElement(n))
                If v.Count = 0 Then Row.Value(n) = v.InnerText Else Row.SubPacket(n).Merge(v)
                If Canon(Row.XmlElement(n)) <> sOld Then Changes.Add(n)
            Next
            If Changes.Count > 0 AndAlso Eq(sTable, "CHAT") AndAlso Not Values.HasSubPacket("SyncTime") Then
                Row.Value("SyncTime") = Now
                Changes.Add("SyncTime")
            End If
            Dim sChanges As String = String.Join(",", Changes)
            If Changes.Count > 0 Then Changed(sTable, Before, Row, sChanges, ev)
            Return sChanges
        End Function

        Private Shared Function Canon(ByVal e As XmlElement) As String
            If e Is Nothing Then Return vbNullChar
            If dbPacket.IsLeaf(e) Then Return e.InnerText
            Return "<" & String.Join("|", dbPacket.Children(e).Select(Function(c) c.LocalName & "=" & Canon(c))) & ">"
        End Function

        Friend Shared Sub DeleteRow(ByVal sTable As String, ByVal Row As dbPacket, ByVal ev As List(Of Action))
            Row.Element.ParentNode.RemoveChild(Row.Element)
            Changed(sTable, Row, Nothing, "", ev)
        End Sub

        Friend Shared Function MonitorPacket(ByVal Row As dbPacket, ByVal m As ServerMonitor, ByVal sEvent As String, ByVal sChanges As String) As dbPacket
            Dim p As New dbPacket("Packet")
            p.Value("Id") = Row.Id
            p.Value("Event") = sEvent
            p.SubPacket("Values") = Pick(Row, m.Fields)
            If Len(sChanges) > 0 Then p.Value("Values\Changes") = sChanges
            Return p
        End Function

        Friend Shared Sub Post(ByVal ev As List(Of Action), ByVal s As Session, ByVal m As ServerMonitor, ByVal sEvent As String, ByVal p As dbPacket)
            ev.Add(Sub() s.FireMonitor(m, sEvent, p))
        End Sub

        Private Shared Sub PostUpdated(ByVal ev As List(Of Action), ByVal e As Entity, ByVal sChanges As String)
            ev.Add(Sub() If Not e.Disposed Then e.RaiseUpdated(sChanges))
        End Sub

        Private Shared Sub PostUser(ByVal ev As List(Of Action), ByVal s As Session, ByVal p As dbPacket)
            ev.Add(Sub() s.FireEvent("SESSION", "USERCHANGE", p))
        End Sub

        Private Shared Function MergeNames(ByVal Target As dbPacket, ByVal Source As dbPacket, ByVal sNames As String) As String
            Dim Done As New List(Of String)
            For Each n In sNames.Split(","c)
                If Source.HasSubPacket(n) Then
                    Target.SubPacket(n) = Source.SubPacket(n, False)
                    Done.Add(n)
                End If
            Next
            Return String.Join(",", Done)
        End Function

        ''' <summary>Queues the monitor events, entity updates and user changes of one row change.</summary>
        Private Shared Sub Changed(ByVal sTable As String, ByVal Before As dbPacket, ByVal After As dbPacket, ByVal sChanges As String, ByVal ev As List(Of Action))
            If Eq(sTable, "CONNECTION") Then
                If Before IsNot Nothing Then Touched.Add(CStr(Before.Value("DeviceId")))
                If After IsNot Nothing Then Touched.Add(CStr(After.Value("DeviceId")))
            End If
            Dim Names() As String = sChanges.Split(","c)
            For Each s In Sessions.ToList()
                For Each m In s.Monitors.Where(Function(x) Eq(x.Table, sTable)).ToList()
                    Dim bWas As Boolean = Before IsNot Nothing AndAlso Test(Before, m.Filter)
                    Dim bIs As Boolean = After IsNot Nothing AndAlso Test(After, m.Filter)
                    If bIs AndAlso Not bWas Then
                        Post(ev, s, m, "ADD", MonitorPacket(After, m, "ADD", ""))
                    ElseIf bWas AndAlso Not bIs Then
                        Post(ev, s, m, "REMOVE", MonitorPacket(Before, m, "REMOVE", ""))
                    ElseIf bIs AndAlso Len(sChanges) > 0 AndAlso (m.Events.Count = 0 OrElse m.Events.Any(Function(n) Eq(n, "All") OrElse Names.Any(Function(c) Eq(c, n)))) Then
                        Post(ev, s, m, "UPDATE", MonitorPacket(After, m, "UPDATE", sChanges))
                    End If
                Next
                If After Is Nothing OrElse Len(sChanges) = 0 Then Continue For
                s.Kept.RemoveAll(Function(k) k.Entity.Disposed)
                For Each k In s.Kept.Where(Function(x) Eq(x.Entity.Table, sTable) AndAlso Eq(x.Entity.Id, After.Id)).ToList()
                    Dim sDone As String = MergeNames(k.Entity, Pick(After, k.Fields), sChanges)
                    If Len(sDone) > 0 Then PostUpdated(ev, k.Entity, sDone)
                Next
                If s.User IsNot Nothing AndAlso Eq(sTable, "USER") AndAlso Eq(s.User.Id, After.Id) Then
                    MergeNames(s.User, After, sChanges)
                    PostUser(ev, s, s.User.Clone())
                End If
            Next
        End Sub

        ''' <summary>After PBX changes: a device is OFFHOOK while it has a connection, else ONHOOK.</summary>
        Friend Shared Sub Settle(ByVal ev As List(Of Action))
            Dim Ids = Touched.ToList()
            Touched.Clear()
            For Each sId In Ids
                Dim Dev As dbPacket = FindRow("DEVICE", sId)
                If Dev Is Nothing Then Continue For
                Dim sState As String = If(Rows("CONNECTION").Any(Function(c) Eq(c.Value("DeviceId"), sId)), "OFFHOOK", "ONHOOK")
                If Not Eq(Dev.Value("State"), sState) Then UpdateRow("DEVICE", Dev, Vals("State", sState), ev)
            Next
        End Sub
#End Region

#Region "PBX"
        Private Shared Function CallConns(ByVal sCallId As String) As List(Of dbPacket)
            Return Rows("CONNECTION").Where(Function(c) Eq(c.Value("CallId"), sCallId)).ToList()
        End Function

        Private Shared Function DeviceName(ByVal sDeviceId As String) As String
            Dim Dev As dbPacket = FindRow("DEVICE", sDeviceId)
            Return If(Dev Is Nothing, "", CStr(Dev.Value("ShortName")))
        End Function

        Private Shared Sub NewConn(ByVal sDeviceId As String, ByVal sCallId As String, ByVal sState As String, ByVal sDirection As String, ByVal sNumber As String, ByVal sCallerTel As String, ByVal sCalledTel As String, ByVal sId As String, ByVal ev As List(Of Action))
            CreateRow("CONNECTION", Vals("Id", sId, "DeviceId", sDeviceId, "CallId", sCallId, "State", sState, "Direction", sDirection, "Number", sNumber,
                                        "StartTime", Now, "Call\CallerTel", sCallerTel, "Call\CalledTel", sCalledTel), ev)
        End Sub

        ''' <summary>A call from a device: rings a DEVICE with that ShortName, else connects at once.</summary>
        Private Shared Sub Dial(ByVal sDeviceId As String, ByVal sFrom As String, ByVal sDest As String, ByVal sConnId As String, ByVal ev As List(Of Action))
            Dim sCall As String = GetGuid(), Target As dbPacket = DeviceByName(sDest)
            NewConn(sDeviceId, sCall, If(Target Is Nothing, "Connected", "Ringback"), "O", sDest, sFrom, sDest, sConnId, ev)
            If Target Is Nothing Then Answered.Add(sCall) Else NewConn(Target.Id, sCall, "Ringing", "I", sFrom, sFrom, sDest, GetGuid(), ev)
        End Sub

        Private Shared Sub SetState(ByVal Conn As dbPacket, ByVal sState As String, ByVal ev As List(Of Action))
            If sState = "Connected" OrElse sState = "Conferenced" Then Answered.Add(CStr(Conn.Value("CallId")))
            UpdateRow("CONNECTION", Conn, Vals("State", sState), ev)
        End Sub

        ''' <summary>Removes every connection of the call, adding a CONNECTIONHISTORY row per side.</summary>
        Private Shared Sub EndCall(ByVal sCallId As String, ByVal ev As List(Of Action))
            Dim iMissed As Integer = If(Answered.Contains(sCallId), 0, 1)
            For Each c In CallConns(sCallId)
                DeleteRow("CONNECTION", c, ev)
                Dim dStart As Date
                If Not AsDate(CStr(c.Value("StartTime")), dStart) Then dStart = Now
                Dim iDuration As Long = CLng(Math.Max(0, (Now - dStart).TotalSeconds))
                CreateRow("CONNECTIONHISTORY", Vals("DeviceId", c.Value("DeviceId"), "Start", c.Value("StartTime"), "Direction", c.Value("Direction"),
                          "DurationTotal", iDuration, "ContactTel", c.Value("Number"), "CallHistoryId", sCallId,
                          "CallHistory\CallerTel", c.Value("Call\CallerTel"), "CallHistory\CalledTel", c.Value("Call\CalledTel"),
                          "CallHistory\Missed", iMissed, "CallHistory\DurationTotal", iDuration), ev)
            Next
            Answered.Remove(sCallId)
        End Sub

        ''' <summary>Takes a connection off this device; the far party now calls (or is connected to) the destination.</summary>
        Private Shared Sub MoveAway(ByVal Conn As dbPacket, ByVal sDest As String, ByVal bRing As Boolean, ByVal ev As List(Of Action))
            Dim sCall As String = CStr(Conn.Value("CallId")), Target As dbPacket = If(bRing, DeviceByName(sDest), Nothing)
            DeleteRow("CONNECTION", Conn, ev)
            For Each f In CallConns(sCall)
                UpdateRow("CONNECTION", f, Vals("State", If(Target Is Nothing, "Connected", "Ringback"), "Number", sDest), ev)
            Next
            If Target Is Nothing Then
                Answered.Add(sCall)
            Else
                NewConn(Target.Id, sCall, "Ringing", "I", Conn.Value("Number"), Conn.Value("Number"), sDest, GetGuid(), ev)
            End If
        End Sub

        ''' <summary>Performs one Send packet's command on the rows.</summary>
        Friend Shared Function Command(ByVal Sess As Session, ByVal P As dbPacket, ByVal ev As List(Of Action)) As dbResult
            Dim sCmd As String = UCase(P.Value("Command")), sDest As String = CStr(P.Value("Destination"))
            Dim sNewId As String = CStr(P.Value("NewConnectionId"))
            If Len(sNewId) = 0 Then sNewId = GetGuid()
            Dim r As New dbResult("SUCCESS")
            Select Case sCmd
                Case "MAKECALL", "PICKUP", "AGENTLOGIN", "AGENTSTATE", "AGENTLOGOUT"
                    Dim Dev As dbPacket = FindRow("DEVICE", P.Id)
                    If Dev Is Nothing Then Return Fail("NOENTITY")
                    Select Case sCmd
                        Case "MAKECALL"
                            If Len(sDest) = 0 Then Return Fail("NODESTINATION")
                            Dial(Dev.Id, CStr(Dev.Value("ShortName")), sDest, sNewId, ev)
                            r.Packet.Id = sNewId
                        Case "PICKUP"
                            Dim Target As dbPacket = DeviceByName(sDest)
                            Dim c As dbPacket = If(Target Is Nothing, Nothing, Rows("CONNECTION").FirstOrDefault(Function(x) Eq(x.Value("DeviceId"), Target.Id) AndAlso Eq(x.Value("State"), "Ringing")))
                            If c Is Nothing Then Return Fail("NOENTITY")
                            UpdateRow("CONNECTION", c, Vals("DeviceId", Dev.Id), ev)
                            For Each f In CallConns(CStr(c.Value("CallId")))
                                If Not Eq(f.Id, c.Id) Then UpdateRow("CONNECTION", f, Vals("Number", Dev.Value("ShortName")), ev)
                                SetState(f, "Connected", ev)
                            Next
                        Case "AGENTLOGIN" : UpdateRow("DEVICE", Dev, Vals("AgentState", "LoggedIn"), ev)
                        Case "AGENTLOGOUT" : UpdateRow("DEVICE", Dev, Vals("AgentState", "LoggedOut"), ev)
                        Case Else : UpdateRow("DEVICE", Dev, Vals("AgentState", P.Value("AgentState")), ev)
                    End Select

                Case "CREATEANDSEND"
                    Dim V As dbPacket = P.SubPacket("Values", False)
                    Dim sTo As String = CStr(V.Value("Destination"))
                    Dim Rcpt As dbPacket = If(Len(sTo) = 0, Nothing, If(Rows("USER").FirstOrDefault(Function(x) Eq(x.Value("ShortName"), sTo)), DeviceByName(sTo)))
                    If Rcpt Is Nothing Then Return Fail("NOENTITY", "Unknown destination " & sTo)
                    Dim sId As String = GetGuid(), sThread As String = CStr(V.Value("ThreadMessageId")), sClass As String = CStr(V.Value("ClassType"))
                    Dim M As dbPacket = Vals("Id", sId, "UserId", Rcpt.Id, "CreateUserId", If(Sess.User Is Nothing, "", Sess.User.Id), "ClassType", If(Len(sClass) = 0, "MM", sClass),
                                             "Body", V.Value("Body"), "ThreadMessageId", If(Len(sThread) = 0, sId, sThread), "Unread", True, "Sent", Now)
                    If Len(V.Value("ReplyAddress")) > 0 Then M.Value("ReplyAddress") = V.Value("ReplyAddress")
                    CreateRow("MESSAGE", M, ev)
                    r.Packet.Id = sId

                Case "ANSWER", "HANGUP", "HOLD", "UNHOLD", "SETUPTRANSFER", "SETUPCONFERENCE", "TRANSFERCOMPLETE", "TRANSFERBLIND", "TRANSFERVM", "DEFLECT", "TRANSFERCANCEL", "CONFERENCECOMPLETE"
                    Dim c As dbPacket = FindRow("CONNECTION", P.Id), Consult As dbPacket = Nothing
                    If c Is Nothing Then Return Fail("NOENTITY")
                    Dim sCall As String = CStr(c.Value("CallId"))
                    If sCmd = "TRANSFERCOMPLETE" OrElse sCmd = "TRANSFERCANCEL" OrElse sCmd = "CONFERENCECOMPLETE" Then
                        Consult = FindRow("CONNECTION", P.Value("ConsultId"))
                        If Consult Is Nothing Then Return Fail("NOENTITY")
                    ElseIf sCmd.StartsWith("SETUP") OrElse sCmd.StartsWith("TRANSFER") OrElse sCmd = "DEFLECT" Then
                        If Len(sDest) = 0 Then Return Fail("NODESTINATION")
                    End If
                    Select Case sCmd
                        Case "ANSWER"
                            For Each f In CallConns(sCall) : SetState(f, "Connected", ev) : Next
                        Case "HANGUP" : EndCall(sCall, ev)
                        Case "HOLD" : SetState(c, "Held", ev)
                        Case "UNHOLD" : SetState(c, "Connected", ev)
                        Case "SETUPTRANSFER", "SETUPCONFERENCE"
                            SetState(c, "Held", ev)
                            Dial(CStr(c.Value("DeviceId")), DeviceName(c.Value("DeviceId")), sDest, sNewId, ev)
                            r.Packet.Id = sNewId
                        Case "TRANSFERCOMPLETE"
                            Dim Far1 = CallConns(sCall).Where(Function(x) Not Eq(x.Id, c.Id)).ToList()
                            Dim Far2 = CallConns(CStr(Consult.Value("CallId"))).Where(Function(x) Not Eq(x.Id, Consult.Id)).ToList()
                            Dim s1 As String = If(Far1.Count > 0, DeviceName(Far1(0).Value("DeviceId")), CStr(c.Value("Number")))
                            Dim s2 As String = If(Far2.Count > 0, DeviceName(Far2(0).Value("DeviceId")), CStr(Consult.Value("Number")))
                            DeleteRow("CONNECTION", c, ev)
                            DeleteRow("CONNECTION", Consult, ev)
                            For Each f In Far1 : UpdateRow("CONNECTION", f, Vals("State", "Connected", "Number", s2), ev) : Next
                            For Each f In Far2 : UpdateRow("CONNECTION", f, Vals("State", "Connected", "Number", s1, "CallId", sCall), ev) : Next
                            Answered.Add(sCall)
                        Case "TRANSFERBLIND", "DEFLECT" : MoveAway(c, sDest, True, ev)
                        Case "TRANSFERVM" : MoveAway(c, sDest, False, ev)
                        Case "TRANSFERCANCEL"
                            EndCall(CStr(Consult.Value("CallId")), ev)
                            If c.Element.ParentNode IsNot Nothing Then SetState(c, "Connected", ev)
                        Case "CONFERENCECOMPLETE"
                            For Each f In CallConns(sCall).Concat(CallConns(CStr(Consult.Value("CallId")))).ToList()
                                SetState(f, "Conferenced", ev)
                            Next
                    End Select
            End Select
            Return r
        End Function
#End Region
    End Class
End Namespace
