''' <summary>Placing and controlling calls through devUC.Device on the server stand-in's PBX.</summary>
Public Class CallTests

    ''' <summary>
    ''' A call with a destination comes back as Pending at once, and its outcome arrives later as a
    ''' separate result carrying the same PendingId.
    ''' </summary>
    <Fact>
    Public Sub MakeCallGivesItsIdAPendingEventAndAnUpdateWithActions()
        Using h As New Harness
            Dim Result As dbResult = h.Device.MakeCall("201", "")
            Assert.True(Result.Pending)
            Dim Id As String = Result.Value("NewConnectionId")
            ' Single also asserts that exactly one pending outcome has arrived by this point.
            Dim Pending As dbResult = h.Pendings.Single()
            Assert.Equal(Result.Value("PendingId"), Pending.Value("PendingId"))
            Assert.True(Pending.Success)
            Dim Update As dbPacket = h.LastUpdate(Id)
            Assert.Equal("RINGBACK", Update.Value("State"))
            Assert.Equal("O", Update.Value("Direction"))
            Assert.Equal("201", Update.Value("Call\CalledTel"))
            Assert.Equal("Hangup", Harness.Actions(Update))
            ' An empty destination fails at once with an error code instead of a Pending result.
            Assert.Equal("NODESTINATION", h.Device.MakeCall("", "").Value("ErrorCode"))
        End Using
    End Sub

    <Fact>
    Public Sub IncomingCallRingsIsAnsweredOrDeflected()
        ' The second harness dials from 201, the CallerTel that h sees, so each of its Dial calls
        ' rings on h's device 200.
        Using h As New Harness, b As Harness = Harness.Ben()
            b.Dial("200")
            Dim Ringing As dbPacket = h.Named("CONNECTIONUPDATE").Last()
            Assert.Equal("RINGING", Ringing.Value("State"))
            Assert.Equal("201", Ringing.Value("Call\CallerTel"))
            Assert.Equal("Answer;Deflect", Harness.Actions(Ringing))
            Assert.True(h.Device.Answer(Ringing.Id).Pending)
            Assert.Equal("CONNECTED", h.LastUpdate(Ringing.Id).Value("State"))
            Assert.Equal("CONNECTED", b.Named("CONNECTIONUPDATE").Last().Value("State"))

            b.Dial("200")
            ' The newest update on h is taken as the second incoming call, because nothing else
            ' changes on h between the dial and this read.
            Dim Second As String = h.Named("CONNECTIONUPDATE").Last().Id
            h.Device.Deflect(Second, "202")
            Assert.Contains(h.Named("CONNECTIONREMOVE"), Function(e) e.Id = Second)
            ' A call in the slot of the deflected call gets its own start and counts as missed.
            b.Dial("200")
            Dim Third As dbPacket = h.Named("CONNECTIONUPDATE").Last()
            ' A missing value reads as empty text, so this fails both when Start is absent and
            ' when it is empty.
            Assert.NotEqual("", Third.Value("Start"))
            Assert.Equal("1", Third.Value("Missed"))
            ' An unknown id gives NOENTITY. An empty target for Deflect gives MISSINGPARAMETER,
            ' where MakeCall uses NODESTINATION.
            Assert.Equal("NOENTITY", h.Device.Answer("nosuch").Value("ErrorCode"))
            Assert.Equal("MISSINGPARAMETER", h.Device.Deflect("", "202").Value("ErrorCode"))
        End Using
    End Sub

    <Fact>
    Public Sub RingingDevicesShowAnotherDevicesCallWhoseAnswerDeflectsItHere()
        ' RingingDevices=202 makes calls to 202 appear on h too, marked Additional=1. Answering
        ' such a call removes that copy and brings up a plain ringing connection with a new id.
        Using h As New Harness("Server=localhost,User=anna,Password=secret,Device=200,RingingDevices=202"), b As Harness = Harness.Ben()
            b.Dial("202")
            Dim Other As dbPacket = h.Named("CONNECTIONUPDATE").Last()
            Assert.Equal("RINGING", Other.Value("State"))
            Assert.Equal("1", Other.Value("Additional"))
            h.Device.Answer(Other.Id)
            Assert.Contains(h.Named("CONNECTIONREMOVE"), Function(e) e.Id = Other.Id)
            Dim Here As dbPacket = h.Named("CONNECTIONUPDATE").Last()
            Assert.NotEqual(Other.Id, Here.Id)
            Assert.Equal("RINGING", Here.Value("State"))
            ' Equal to "" passes whether Additional is missing or empty, since a missing value
            ' reads as empty.
            Assert.Equal("", Here.Value("Additional"))
        End Using
    End Sub

    <Fact>
    Public Sub CallControlRunsDirectAndThroughActionStrings()
        Using h As New Harness
            ' Dial returns the new connection id, and the call is already CONNECTED by then.
            Dim Id As String = h.Dial("0891234567")
            Assert.Equal("CONNECTED", h.LastUpdate(Id).Value("State"))
            ' Harness.Action takes the action string offered for Hold in the latest update.
            ' Running it through ConnectionCommand has to put the call on hold just as a direct
            ' Hold would.
            h.Device.ConnectionCommand(Harness.Action(h.LastUpdate(Id), "Hold"), "")
            Assert.Equal("HELD", h.LastUpdate(Id).Value("State"))
            Assert.Equal("NOENTITY", h.Device.Hold("other").Value("ErrorCode"))
            h.Device.Unhold(Id)
            Assert.Equal("CONNECTED", h.LastUpdate(Id).Value("State"))
            ' Counting pendings before and after shows that sending digits through the action
            ' string yields exactly one pending outcome.
            Dim iSent As Integer = h.Pendings.Count
            h.Device.ConnectionCommand(Harness.Action(h.LastUpdate(Id), "Send digits"), "12#")
            Assert.Equal(iSent + 1, h.Pendings.Count)
            For Each Result As dbResult In {h.Device.RecordSuspend(Id), h.Device.RecordResume(Id)}
                Assert.True(Result.Pending)
            Next
            ' Every pending outcome so far, including those of the two record commands, must have
            ' succeeded.
            Assert.True(h.Pendings.All(Function(p) p.Success))
            ' RecordStart is rejected as unsupported, even though suspend and resume are accepted.
            Assert.Equal("COMMANDNOTSUPPORTED", h.Device.RecordStart(Id, "x.wav").Value("ErrorCode"))
            Assert.Equal("MISSINGPARAMETER", h.Device.SendDTMF(Id, "").Value("ErrorCode"))
            h.Device.ConnectionCommand("Hangup(ConnectionId=" & Id & ")", "")
            Assert.Contains(h.Named("CONNECTIONREMOVE"), Function(e) e.Id = Id)
            ' First picks this call's removal event, and a hangup has to mark it with Reset=1.
            Assert.Equal("1", h.Named("CONNECTIONREMOVE").First(Function(e) e.Id = Id).Value("Reset"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsultThenCompleteOrCancel()
        Using h As New Harness, b As Harness = Harness.Ben()
            Dim Id As String = h.Dial("0891234567")
            ' The second argument of ConnectionCommand carries the consult destination. The first
            ' call goes to HELDXFER rather than HELD.
            h.Device.ConnectionCommand("Consult(ConnectionId=" & Id & ")", "201")
            Assert.Equal("HELDXFER", h.LastUpdate(Id).Value("State"))
            ' With one held call, GetHeldConnectionId returns its id even when given an id it does
            ' not know.
            Assert.Equal(Id, h.Device.GetHeldConnectionId("x"))
            ' Last with a predicate skips updates of the held call and finds the consult call's
            ' newest one.
            Dim Consult As dbPacket = h.Named("CONNECTIONUPDATE").Last(Function(e) e.Id <> Id)
            Assert.Equal("Complete;Cancel", Harness.Actions(Consult))
            ' Cancel drops the consult call and takes the held one back.
            h.Device.ConnectionCommand(Harness.Action(Consult, "Cancel"), "")
            Assert.Contains(h.Named("CONNECTIONREMOVE"), Function(e) e.Id = Consult.Id)
            Assert.Equal("CONNECTED", h.LastUpdate(Id).Value("State"))

            h.Device.SetupTransfer(Id, "201")
            Dim Second As String = h.Named("CONNECTIONUPDATE").Last(Function(e) e.Id <> Id).Id
            b.Device.Answer(b.Named("CONNECTIONUPDATE").Last().Id)
            ' Once the second harness answers, the consult call also offers Conference and Send
            ' digits; while it was unanswered, it offered only Complete and Cancel.
            Assert.Equal("Complete;Conference;Cancel;Send digits", Harness.Actions(h.LastUpdate(Second)))
            h.Device.ConnectionCommand(Harness.Action(h.LastUpdate(Second), "Complete"), "")
            ' Completing the transfer leaves h with no connections, while the called side stays
            ' connected.
            Assert.Equal(0, h.Device.ConnectionsCount)
            Assert.Equal("CONNECTED", b.Named("CONNECTIONUPDATE").Last().Value("State"))
            Assert.Equal("MISSINGPARAMETER", h.Device.TransferComplete(Id, "").Value("ErrorCode"))
        End Using
    End Sub

    <Fact>
    Public Sub BlindVoicemailAndConferenceMoveOrJoinTheCall()
        Using h As New Harness, b As Harness = Harness.Ben()
            Dim Id As String = h.Dial("0891234567")
            h.Device.TransferBlind(Id, "201")
            ' A blind transfer releases h's call before the target answers, and the target is left
            ' ringing.
            Assert.Equal(0, h.Device.ConnectionsCount)
            Assert.Equal("RINGING", b.Named("CONNECTIONUPDATE").Last().Value("State"))

            Id = h.Dial("0891234568")
            h.Device.TransferVM(Id, "7-99")
            Assert.Equal(0, h.Device.ConnectionsCount)

            Id = h.Dial("0891234569")
            h.Device.SetupConference(Id, "0891234560")
            Dim Consult As String = h.Named("CONNECTIONUPDATE").Last(Function(e) e.Id <> Id).Id
            ' GetHeldConnectionId maps the consult call of a conference setup back to the call it
            ' holds.
            Assert.Equal(Id, h.Device.GetHeldConnectionId(Consult))
            h.Device.ConnectionCommand(Harness.Action(h.LastUpdate(Consult), "Conference"), "")
            ' Joining as a conference puts both the held call and the consult call into
            ' CONFERENCED.
            Assert.Equal("CONFERENCED", h.LastUpdate(Id).Value("State"))
            Assert.Equal("CONFERENCED", h.LastUpdate(Consult).Value("State"))
            Assert.Equal("NODESTINATION", h.Device.TransferVM(Id, "").Value("ErrorCode"))
        End Using
    End Sub

    <Fact>
    Public Sub PickupBringsAnotherDevicesCallAndFeatureIsSent()
        Using h As New Harness, b As Harness = Harness.Ben()
            b.Dial("202")
            ' The second harness dials 202, and h picks that call up by naming 202; both ends then
            ' report CONNECTED.
            h.Device.Pickup("202")
            Assert.Equal("CONNECTED", h.Named("CONNECTIONUPDATE").Last().Value("State"))
            Assert.Equal("CONNECTED", b.Named("CONNECTIONUPDATE").Last().Value("State"))
            Assert.Equal("NODESTINATION", h.Device.Pickup("").Value("ErrorCode"))
            ' A feature code is accepted as pending and its outcome must succeed; an empty code
            ' fails as NODESTINATION.
            Assert.True(h.Device.Feature("*21", "On").Pending)
            Assert.True(h.Pendings.Last().Success)
            Assert.Equal("NODESTINATION", h.Device.Feature("", "On").Value("ErrorCode"))
        End Using
    End Sub

    <Fact>
    Public Sub AgentLoginStateAndLogoutReachTheDevice()
        Using h As New Harness
            h.Device.AgentLogin("a1", "g1", "1234")
            ' Login and logout show in the AgentState property, while the state change is checked
            ' through the latest Update event.
            Assert.Equal("LoggedIn", h.Device.GetProperty("AgentState"))
            h.Device.AgentChangeState("a1", "Break")
            Assert.Equal("Break", h.Named("Update").Last().Value("AgentState"))
            h.Device.AgentLogout("a1", "g1")
            Assert.Equal("LoggedOut", h.Device.GetProperty("AgentState"))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionLookupsFindCallsByIdStateAndIndex()
        Using h As New Harness
            Dim First As String = h.Dial("0891234567")
            h.Device.Hold(First)
            Dim Second As String = h.Dial("0891234568")
            Dim d As devUC.Device = h.Device
            Assert.Equal(2, d.ConnectionsCount)
            ' Connection indexes are 1-based in creation order, and an unknown id gives 0.
            ' GetConnection by index gives Nothing outside 1 to ConnectionsCount, here 0 and 3.
            Assert.Equal(2, d.ConnectionIndex(Second))
            Assert.Equal(0, d.ConnectionIndex("nosuch"))
            Assert.Equal(Second, d.GetConnection(2).Id)
            Assert.Null(d.GetConnection(0))
            Assert.Null(d.GetConnection(3))
            Assert.Equal("HELD", d.GetConnection(First).State)
            ' A held call offers only Unhold and Make call.
            Assert.Equal("Unhold;Make call", Harness.Actions(d.GetConnection(First)))
            Assert.Null(d.GetConnection("nosuch"))
            ' An undashed GUID finds the connection stored with dashes.
            Assert.Equal(Second, d.GetConnection(Second.Replace("-", "")).Id)
            ' With no id, a state list finds the first connection in one of its states.
            Dim AnyId As String = "*", States As String = "ringing,held"
            ' AnyId and States are passed by reference and come back rewritten to the found id and
            ' its state. The held first call matches "held" and comes back as HELD, so states
            ' compare without case.
            Assert.Equal(First, d.GetConnection(AnyId, States).Id)
            Assert.Equal(First, AnyId)
            Assert.Equal("HELD", States)
            ' A single state finds the connected second call, and an empty state gives empty text.
            Assert.Equal(Second, d.GetConnectionId("CONNECTED"))
            Assert.Equal("", d.GetConnectionId(""))
            Assert.Equal("HELD", d.GetConnectionValue(First, "State"))
            ' SetConnectionValue stores a value under any name, and it reads back through the
            ' connection's packet.
            d.SetConnectionValue(First, "Notes", "VIP")
            Assert.Equal("VIP", d.GetConnection(First).Value("Notes"))
            ' Unlike GetConnection, which gives Nothing, this read for an unknown id gives Nothing
            ' as a value rather than an empty text.
            Assert.Null(d.GetConnectionValue("nosuch", "State"))
            ' The CONNECTIONS property holds one sub-packet per connection, and #1 is the first,
            ' held call.
            Dim All As dbPacket = d.GetProperty("CONNECTIONS")
            Assert.Equal(2, All.Count)
            Assert.Equal("Unhold;Make call", Harness.Actions(All.SubPacket("#1")))
        End Using
    End Sub

    <Fact>
    Public Sub SaveWritesConnectionValuesToTheServer()
        Using h As New Harness
            Dim Id As String = h.Dial("0891234567")
            ' A saved value shows in the connection's next update. Only CONNECTION is accepted
            ' here; CALL gives COMMANDNOTSUPPORTED.
            Assert.True(h.Device.Save("CONNECTION", Id, New dbValues("Notes=Callback")).Success)
            Assert.Equal("Callback", h.LastUpdate(Id).Value("Notes"))
            Assert.Equal("COMMANDNOTSUPPORTED", h.Device.Save("CALL", Id, New dbValues("Notes=x")).Value("ErrorCode"))
        End Using
    End Sub
End Class
