''' <summary>The rules the jobs rest on, through devUC.Device.</summary>
Public Class RuleTests

    ''' <summary>Exposes the device's own DigitsOnly.</summary>
    Private Class DigitsDevice
        Inherits devUC.Device
        ''' <summary>
        ''' Wraps the inherited DigitsOnly so the test can reach it from outside the device class.
        ''' </summary>
        Public Function Digits(ByVal sText As String, ByVal bAllowSpace As Boolean) As String
            Return DigitsOnly(sText, bAllowSpace)
        End Function
    End Class

    <Fact>
    Public Sub ValidateDestinationStyleOnlyTellsShortNumbersInvalidAndEmpty()
        Dim Device As New devUC.Device
        ' Only the four-digit string is ShortNumber here: two and six digits, and a number with a
        ' plus and a space, all count as Number, and an empty destination is Allowed rather than
        ' Invalid.
        Assert.Equal(ValidationResult.ShortNumber, Device.ValidateDestination("1234", True))
        Assert.Equal(ValidationResult.Invalid, Device.ValidateDestination("a@b", True))
        Assert.Equal(ValidationResult.Allowed, Device.ValidateDestination("", True))
        Assert.Equal(ValidationResult.Number, Device.ValidateDestination("12", True))
        Assert.Equal(ValidationResult.Number, Device.ValidateDestination("123456", True))
        Assert.Equal(ValidationResult.Number, Device.ValidateDestination("+49 89", True))
    End Sub

    <Fact>
    Public Sub DigitsOnlyKeepsDialableCharactersAndSpacesOnlyWhenAllowed()
        Dim Device As New DigitsDevice
        ' With spaces off, parentheses, the space and the hyphen are all stripped.
        Assert.Equal("5551234567", Device.Digits("(555) 123-4567", False))
        ' With spaces on, the parentheses and the space survive but the hyphen is still dropped,
        ' so the flag affects more than spaces.
        Assert.Equal("(555) 1234567", Device.Digits("(555) 123-4567", True))
        Assert.Equal("*21#", Device.Digits("*21# ", False))
        ' Leading spaces go and the inner run collapses to one space.
        Assert.Equal("12 34", Device.Digits("  12   34", True))
    End Sub
    <Fact>
    Public Sub CallActionsFollowTheDevicesCapabilities()
        Using h As New Harness("Server=localhost,User=ben,Password=secret,Device=202"), a As New Harness(bLoadData:=False)
            ' Device 202 has Hold=No; its user lacks the Pickup policy Deflect needs; it is analog.
            Dim Id As String = h.Dial("0891234567")
            ' The expected actions are compared as one string, so their order is checked as well.
            Assert.Equal("Hangup;Consult;Transfer;Conference;Feature;Send digits", Harness.Actions(h.LastUpdate(Id)))
            a.Dial("202")
            ' After a dials 202, the last update seen by h is the incoming ringing call.
            Dim Ringing As dbPacket = h.Named("CONNECTIONUPDATE").Last()
            Assert.Equal("", Harness.Actions(Ringing))
            ' The ringing call lists no actions but carries NoAnswer. Its hang-up target is the
            ' existing outgoing call, and its answer target is the ringing call itself.
            Assert.Equal("1", Ringing.Value("NoAnswer"))
            Assert.Equal(Id, Ringing.Value("Actions\HangupConnectionId"))
            Assert.Equal(Ringing.Id, Ringing.Value("Actions\AnswerConnectionId"))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionNumberIsTheCallersWhileRingingAndTheCalledOtherwise()
        Using h As New Harness, b As Harness = Harness.Ben()
            Dim Out As String = h.Dial("0891234567")
            h.Device.Save("CONNECTION", Out, New dbValues("Number=555"))
            ' On an outgoing call, a saved Number shows up as Call\CalledTel while the update's
            ' own Number stays empty.
            Assert.Equal("555", h.LastUpdate(Out).Value("Call\CalledTel"))
            Assert.Equal("", h.LastUpdate(Out).Value("Number"))
            b.Dial("200")
            Dim Ringing As String = h.Named("CONNECTIONUPDATE").Last().Id
            h.Device.Save("CONNECTION", Ringing, New dbValues("Number=556"))
            Assert.Equal("556", h.LastUpdate(Ringing).Value("Call\CallerTel"))
        End Using
    End Sub

    <Fact>
    Public Sub EventNumbersRiseByOneAndWrapAfter100000()
        Using h As New Harness
            ' Events without EventNo default to 0 and are filtered out, so only the numbered ones
            ' must run 1, 2, 3… with no gap.
            Dim Numbers = h.Events.Select(Function(e) CInt(e.Value("EventNo", 0))).Where(Function(n) n > 0).ToList()
            Assert.Equal(Enumerable.Range(1, Numbers.Count), Numbers)
            ' Sets the private counter so the next two events cross the wrap.
            GetType(devUC.Device).GetField("EventNo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(h.Device, 99999)
            Harness.Connect("ben").dbSet("DEVICE", New dbFilter("Id", "D200"), New dbValues("State=DND"))
            ' The state change must yield at least two events. They are numbered 100000 then 1, so
            ' 100000 is still used before the count restarts.
            Assert.Equal({100000, 1}, h.Events.Skip(h.Events.Count - 2).Select(Function(e) CInt(e.Value("EventNo", 0))))
        End Using
    End Sub
End Class
