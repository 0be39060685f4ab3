''' <summary>History, peers, messages, chats, search and destinations through devUC.Device.</summary>
Public Class MessageTests

    ''' <summary>
    ''' Builds two harnesses on the host sessions of two users. The second passes bLoadData False
    ''' because a data reload would post NOTREADY to the first. The caller disposes both.
    ''' </summary>
    Private Shared Function Pair(ByVal sName As String) As Harness()
        Dim a As New Harness("Device=200", sName, "anna")
        Return {a, New Harness("Device=201", sName, "ben", False)}
    End Function

    <Fact>
    Public Sub CompletedCallPostsConnectionCompleteAndJoinsTheHistory()
        Using h As New Harness("Device=200", "Configuration", "anna")
            Dim Id As String = h.Dial("0891234567")
            ' Hangup posts CONNECTIONCOMPLETE carrying the dialled number as ContactTel.
            h.Device.Hangup(Id)
            Assert.Equal("0891234567", h.Named("CONNECTIONCOMPLETE").Single().Value("ContactTel"))
            Dim Calls As dbResult = h.Device.GetCalls(Nothing, 10, 1)
            ' The new call joins the data's calls and is listed first.
            Assert.Equal(3, Calls.Entities.Count)
            Assert.Equal("0891234567", Calls.FirstEntity.Value("ContactTel"))
            ' Outside the version 3 trait, H1 has no caller user name.
            Assert.Equal("", Calls.Entities.Item("H1").Value("CallerContact\User\Name"))
            ' A device that was never loaded has no session, and GetCalls reports NOSESSION.
            Assert.Equal("NOSESSION", New devUC.Device().GetCalls(Nothing, 10, 1).Value("ErrorCode"))
        End Using
    End Sub

    <Fact, Trait("Version", "3")>
    Public Sub CallHistoryUnderV3CarriesTheUsersNames()
        Using h As New Harness
            ' A later call from a user whose id holds U2 comes first.
            Harness.Connect("ben").dbCreate("CONNECTIONHISTORY", New dbValues("DeviceId=D200,Start=2026-12-14T10:00:00,Direction=I,CallerContact\ClassType=CU,CallerContact\ForeignId=U21"))
            Dim Calls As dbResult = h.Device.GetCalls(New dbFilter("Direction", "I"), 10, 1)
            ' Under version 3, H1's caller contact carries the user's name.
            Assert.Equal("Ben Kurz", Calls.Entities.Item("H1").Value("CallerContact\User\Name"))
        End Using
    End Sub

    <Fact>
    Public Sub PeersAreListedReadAndMonitored()
        Using h As New Harness
            Dim Users As dbPacket = h.Device.GetPeers(New dbPacket("Filter", "PeerType=User"))
            ' Peer ids take the form Type:Id.
            Assert.Equal({"User:U1", "User:U2"}, Users.SubPackets.Select(Function(p) p.Id))
            Assert.Equal(7, h.Device.GetPeers().Count)
            ' The key #1\CurrentTel reads a field of the first matching peer.
            Assert.Equal("201", h.Device.GetPeers(New dbPacket("Filter", "PeerType=Extension,Name=Ben Desk")).Value("#1\CurrentTel"))
            Dim Peer As dbPacket = h.Device.GetPeer("Device:D201")
            Assert.Equal("Ben Desk", Peer.Value("Name"))
            Assert.Equal("devUC.Device", Peer.Value("Type"))
            ' A bare id without its type prefix finds nothing.
            Assert.Null(h.Device.GetPeer("D201"))

            ' Monitoring posts the peer's current state right away, so exactly one PeerEvent
            ' exists before any change.
            Assert.True(h.Device.MonitorPeer("Device:D201").Success)
            Assert.Equal("ONHOOK", h.Peers.Single().Value("State"))
            Dim Other As Session = Harness.Connect("ben")
            Other.dbSet("DEVICE", New dbFilter("Id", "D201"), New dbValues("State=dnd"))
            ' The lower-case dnd set from outside arrives as DND.
            Assert.Equal("DND", h.Peers.Last().Value("State"))
            Assert.Equal("Device:D201", h.Peers.Last().Id)
            h.Device.UnmonitorPeer("Device:D201")
            Other.dbSet("DEVICE", New dbFilter("Id", "D201"), New dbValues("State=ONHOOK"))
            ' After UnmonitorPeer the later change adds no event, so the count stays at 2.
            Assert.Equal(2, h.Peers.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PeerRequestsReachTheOtherDevice()
        Dim h() As Harness = Pair("Configuration")
        Using a As Harness = h(0), b As Harness = h(1)
            ' Peers are addressed by user name. The request reaches the other device as
            ' PEERREQUEST with its text.
            a.Device.RequestPeer("ben", "Add me")
            Assert.Equal("Add me", b.Named("PEERREQUEST").Single().Value("Message"))
            b.Device.AcceptPeer("anna", True)
            Assert.Single(a.Named("PEERACCEPT"))
            b.Device.AcceptPeer("anna", False)
            Assert.Single(a.Named("PEERREJECT"))
            ' Accepting or rejecting posts its own event and no message.
            Assert.Empty(a.Named("MESSAGEUPDATE"))
            Assert.Equal("NODESTINATION", a.Device.RequestPeer("", "x").Value("ErrorCode"))
        End Using
    End Sub

    <Fact>
    Public Sub MessagesAreSentListedReadAndDeleted()
        Dim h() As Harness = Pair("Configuration")
        Using a As Harness = h(0), b As Harness = h(1)
            a.Device.SendMessage("ben", New dbPacket("Packet", "Text=Hello"))
            Dim Msg As dbPacket = b.Named("MESSAGEUPDATE").Single()
            Assert.Equal("Hello", Msg.Value("Body"))
            ' Passing the first message's ThreadMessageId puts this one in the same thread, so
            ' GetThreads finds a single thread.
            a.Device.SendMessage("ben", New dbPacket("Packet", "Text=Again,ThreadMessageId=" & Msg.Value("ThreadMessageId")))
            Dim Msgs As dbResult = b.Device.GetMessages(Nothing, 10)
            ' Messages come back in the order they were sent.
            Assert.Equal({"Hello", "Again"}, Msgs.Entities.Select(Function(m) CStr(m.Value("Body"))))
            Assert.Equal("Anna Berg", Msgs.FirstEntity.Value("CreateUser\Name"))
            Assert.Equal(1, b.Device.GetThreads(Nothing, 10).Entities.Count)

            ' Marking a message read posts MESSAGEREMOVE for it. Deleting its thread then removes
            ' both messages.
            b.Device.SetRead("MESSAGE", Msg.Id, True)
            Assert.Equal(Msg.Id, b.Named("MESSAGEREMOVE").Single().Id)
            b.Device.Delete("THREAD", Msg.Value("ThreadMessageId"))
            Assert.Equal(0, b.Device.GetMessages(Nothing, 10).Entities.Count)

            Assert.Equal("NODESTINATION", a.Device.SendMessage("", New dbPacket("Packet", "Text=x")).Value("ErrorCode"))
            Assert.Equal("MISSINGPARAMETER", a.Device.SendMessage("ben", New dbPacket).Value("ErrorCode"))
            Assert.Equal("NOENTITY", a.Device.SetRead("CALL", "1", True).Value("ErrorCode"))
            ' GetThreads rejects a Type=Voice filter.
            Assert.Equal("COMMANDNOTSUPPORTED", a.Device.GetThreads(New dbPacket("Filter", "Type=Voice"), 10).Value("ErrorCode"))
        End Using
    End Sub

    <Fact, Trait("Version", "3")>
    Public Sub ChatThreadsTellTheirMembersOfEachChange()
        Dim h() As Harness = Pair("MAINDEVICE")
        Using a As Harness = h(0), b As Harness = h(1)
            Dim T As String = a.Device.CreateThread3("Launch", "").Value("ThreadChatId")
            a.Device.InviteThread3(T, "User:U1", True)
            a.Device.InviteThread3(T, "User:U2", False)
            ' Chat events come from the thread pool, so each one is waited for before it is
            ' checked.
            Harness.WaitFor(Function() b.Named("CHATNEW").Any())
            Assert.Equal("NEWMEMBER", b.Named("CHATNEW").Single().Value("Cause"))
            Harness.WaitFor(Function() a.Named("CHATNEW").Any())

            a.Device.SendMessage3(T, "Hi all", "")
            Harness.WaitFor(Function() b.Named("CHATUPDATE").Any(Function(e) e.Value("Cause") = "NEWMESSAGE"))
            Assert.Equal("Hi all", b.Device.GetMessages3(T, Nothing, 10).FirstEntity.Value("Body"))
            Assert.True(b.Device.SetRead3(T, Now).Success)

            ' Renaming with a photo file posts two updates: NEWSUBJECT, which carries the old
            ' subject, and NEWPHOTO.
            a.Device.RenameThread3(T, "Go live", "", IO.Path.Combine(IO.Path.GetDirectoryName(Harness.DataFile), "files", "photo-anna.png"))
            Dim Subject As dbPacket = b.Named("CHATUPDATE").Last(Function(e) e.Value("Cause") = "NEWSUBJECT")
            Assert.Equal("Launch", Subject.Value("OldSubject"))
            Assert.Contains(b.Named("CHATUPDATE"), Function(e) e.Value("Cause") = "NEWPHOTO")

            Dim Thread As dbResult = a.Device.GetThread3(T)
            Assert.Equal("Go live", Thread.Value("Body"))
            Assert.Equal(2, Thread.Packet.SubPacket("Participants").Count)
            Assert.Equal("Go live", b.Device.GetThreads3("", 10, 1).FirstEntity.Value("ThreadChat\Body"))

            ' A new thread joins the chat monitor without the old rows arriving again.
            Dim U As String = a.Device.CreateUserThread3("ben", "").Value("ThreadChatId")
            ' Waiting for CHATNEW on the new thread confirms b monitors it before the message is
            ' sent.
            Harness.WaitFor(Function() b.Named("CHATNEW").Any(Function(e) e.Value("ThreadChatId") = U))
            a.Device.SendMessage3(U, "Hello ben", "")
            Harness.WaitFor(Function() b.Named("CHATUPDATE").Any(Function(e) e.Value("Body") = "Hello ben"))
            ' The short sleep gives any repeated old rows time to arrive, so the single Hi all
            ' update below is meaningful.
            Threading.Thread.Sleep(100)
            Assert.Single(b.Named("CHATUPDATE").Where(Function(e) e.Value("Body") = "Hi all"))

            a.Device.RemoveThread3(T, "User:U2")
            ' Removing a member posts PREVIOUSMEMBER.
            Assert.Contains(b.Named("CHATUPDATE"), Function(e) e.Value("Cause") = "PREVIOUSMEMBER")
        End Using
    End Sub

    <Fact, Trait("Version", "3")>
    Public Sub ChatsResyncAtLoadAndUserThreadsAreFoundAgain()
        ' The data is loaded before the harness, which passes bLoadData False, so the rows created
        ' next survive.
        Server.Load(Harness.DataFile)
        Dim s As Session = Harness.Connect("ben")
        Dim Old As String = s.dbCreate("CHAT", New dbValues("ClassType=MA,Body=Old topic,UserId=U2")).Value("Id")
        s.dbCreate("CHAT", New dbValues("ClassType=MC,UserId=U1,ThreadChatId=" & Old))
        ' A SyncTime an hour ahead makes Load report this thread as RESYNC.
        s.dbSet("CHAT", New dbFilter("Id", Old), New dbValues("SyncTime=" & Now.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ss")))
        Using a As New Harness("Device=200", "MAINDEVICE", "anna", False)
            Assert.Equal(Old, a.Named("CHATUPDATE").Single(Function(e) e.Value("Cause") = "RESYNC").Value("ThreadChatId"))
            Dim UserId As String = ""
            ' UserId is filled through the call with the other user's id.
            Dim T As String = a.Device.CreateUserThread3("ben", UserId).Value("ThreadChatId")
            Assert.Equal("U2", UserId)
            Harness.WaitFor(Function() a.Named("CHATNEW").Any(Function(e) e.Value("Cause") = "NEWUSERTHREAD"))
            Assert.Equal(2, a.Device.GetThread3(T).Packet.SubPacket("Participants").Count)
            ' Called again with that id and no name, it returns the same thread rather than a new
            ' one.
            Assert.Equal(T, a.Device.CreateUserThread3("", UserId).Value("ThreadChatId"))
            ' The copy gets its own id and the new subject.
            Dim Copy As String = a.Device.CreateThreadFromAnother3("Copy", "", Old).Value("ThreadChatId")
            Assert.NotEqual(Old, Copy)
            Assert.Equal("Copy", a.Device.GetThread3(Copy).Value("Body"))
            Assert.Equal("NOENTITY", a.Device.CreateUserThread3("nobody", "").Value("ErrorCode"))
        End Using
    End Sub

    <Fact>
    Public Sub SearchFindsCompaniesByWordOrTelephone()
        Using h As New Harness
            ' The word acme matches regardless of case.
            Assert.Equal("C1", h.Device.Search("CONTACT", New dbPacket("Filter", "Who=acme")).FirstEntity.Id)
            Assert.Equal("Acme Tools", h.Device.Search("COMPANY", New dbPacket("Filter", "Telephone=0891234567")).FirstEntity.Value("Company"))
            Assert.Equal(0, h.Device.Search("COMPANY", New dbPacket("Filter", "Where=Berlin")).Entities.Count)
            ' Searching for USER is refused with WRONGTYPE.
            Assert.Equal("WRONGTYPE", h.Device.Search("USER", Nothing).Value("ErrorCode"))
        End Using
    End Sub

    <Fact>
    Public Sub DestinationsAreCheckedAgainstUsersAndDevices()
        Using h As New Harness
            ' User names and device names are valid. A plain number is Allowed, and x@y is
            ' Invalid.
            Assert.Equal(ValidationResult.IsValid, h.Device.ValidateDestination("anna", False))
            Assert.Equal(ValidationResult.IsValid, h.Device.ValidateDestination("Ben Desk", False))
            Assert.Equal(ValidationResult.Allowed, h.Device.ValidateDestination("0891234567", False))
            Assert.Equal(ValidationResult.Invalid, h.Device.ValidateDestination("x@y", False))
        End Using
    End Sub
End Class
