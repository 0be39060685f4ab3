''' <summary>Loading the device, choosing it, its state and its properties.</summary>
Public Class LoadTests

    <Fact>
    Public Sub LoadOnItsOwnSessionPostsReadyWithCapabilitiesAndUnloads()
        Using h As New Harness
            Assert.True(h.LoadResult.Success)
            ' A successful load posts exactly one READY.
            Assert.Single(h.Named("READY"))
            ' The display name is the device address followed by the device's name.
            Assert.Equal("200 Anna Desk", h.Device.GetProperty("DISPLAYNAME"))
            Dim Caps As dbPacket = h.Device.GetProperty("CAPABILITIES")
            Assert.Equal("Yes", Caps.Value("Answer"))
            Assert.Equal("Yes", Caps.Value("Configuration"))
            ' The Deflect capability needs the user's Pickup policy as well.
            Assert.True(IsTrue(Caps.Value("Deflect")))
            ' Unload drops the device's own session. Dispose then calls Unload a second time, so a
            ' repeat unload must be harmless.
            h.Device.Unload()
            Assert.Null(h.Device.GetProperty("SESSION"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownServerOrDeviceLeavesTheDeviceNotReady()
        ' A host that does not resolve makes Load fail, posts no READY, and leaves DISPLAYNAME at
        ' Undefined.
        Using h As New Harness("Server=nosuch.invalid,User=anna,Password=secret,Device=200")
            Assert.False(h.LoadResult.Success)
            Assert.Empty(h.Named("READY"))
            Assert.Equal("Undefined", h.Device.GetProperty("DISPLAYNAME"))
        End Using
        Using h As New Harness("Server=localhost,User=anna,Password=wrong,Device=200")
            Assert.False(h.LoadResult.Success)
        End Using
        Using h As New Harness("Server=localhost,User=anna,Password=secret,Device=999")
            Assert.Equal("NOENTITY", h.LoadResult.Value("ErrorCode"))
            Assert.Empty(h.Named("READY"))
            ' A device whose load failed also refuses calls with the same NOENTITY code.
            Assert.Equal("NOENTITY", h.Device.MakeCall("201").Value("ErrorCode"))
        End Using
    End Sub

    <Fact>
    Public Sub MainDeviceOnTheHostSessionTakesTheUsersDeskDevice()
        ' MAINDEVICE on the host session ignores the configured 201 and takes the user's own
        ' device, 200.
        Using h As New Harness("Device=201", "MAINDEVICE", "anna")
            Assert.Single(h.Named("READY"))
            Assert.Equal("200", h.Device.GetProperty("DEVICE"))
            ' Same checks that this is the very session object the host passed in, not a new
            ' connection.
            Assert.Same(h.HostSession, h.Device.GetProperty("SESSION"))
            h.Device.Unload()
            ' Unload leaves the host's session open.
            Assert.True(h.HostSession.Connected)
        End Using
    End Sub

    <Fact>
    Public Sub QuestionMarkAsksForTheDeviceInADialog()
        ' The data is loaded here because the harness below is built with bLoadData False.
        Server.Load(Harness.DataFile)
        ' Armed before the harness, because Device=? makes Load open frmGetDevice modally inside
        ' the constructor.
        Harness.Drive("frmGetDevice", Function(f)
                                          Harness.Find(Of TextBox)(f, "setDeviceAddress").Text = "201"
                                          Return True
                                      End Function, Harness.Click("OK_Button"))
        Using h As New Harness("Server=localhost,User=ben,Password=secret,Device=?", bLoadData:=False)
            Assert.Equal("201", h.Device.GetProperty("DEVICE"))
        End Using
    End Sub

    <Fact>
    Public Sub SeveralDevicesWithOneShortNameOfferAChoiceAndAPrefixPicksOne()
        Server.Load(Harness.DataFile)
        ' Stores an extension in the registry beforehand, so the check after the dialog can show a
        ' list choice leaves it unchanged.
        My.Computer.Registry.CurrentUser.SetValue("UC\Device", "201")
        Dim Choices As Integer = 0
        Harness.Drive("frmGetDevice", Function(f)
                                          Dim Choice As ComboBox = Harness.Find(Of ComboBox)(f, "cmbDeviceAddress")
                                          Choices = Choice.Items.Count
                                          ' Two devices share the short name 205. Index 1 picks
                                          ' the second one, which is D905.
                                          Choice.SelectedIndex = 1
                                          Return True
                                      End Function, Harness.Click("OK_Button"))
        Using h As New Harness("Server=localhost,User=ben,Password=secret,Device=205", bLoadData:=False)
            Assert.Equal("D905", CType(h.Device.GetProperty("DATA"), dbPacket).Id)
            Assert.Equal(2, Choices)
        End Using
        ' A choice from the list leaves the extension saved from the text box.
        Assert.Equal("201", My.Computer.Registry.CurrentUser.GetValue("UC\Device"))
        ' No dialog is driven for this harness, so the abc- prefix must pick D205 on its own.
        Using h As New Harness("Server=localhost,User=ben,Password=secret,Device=abc-205")
            Assert.Equal("D205", CType(h.Device.GetProperty("DATA"), dbPacket).Id)
        End Using
    End Sub

    <Fact>
    Public Sub DeviceAndSessionChangesReachTheHost()
        Using h As New Harness("Device=200", "Configuration", "anna")
            Dim Other As Session = Harness.Connect("ben")
            ' The change is made from another session, and its events have arrived by the time
            ' dbSet returns. It shows up both as STATEUPDATE and as Update.
            Other.dbSet("DEVICE", New dbFilter("Id", "D200"), New dbValues("State=DND"))
            Assert.Equal("DND", h.Named("STATEUPDATE").Last().Value("State"))
            Assert.Equal("DND", h.Named("Update").Last().Value("State"))

            Other.dbSet("USER", New dbFilter("Id", "U1"), New dbValues("AbsenceText=Out"))
            Assert.Equal("Out", h.Named("USERCHANGE").Last().Value("AbsenceText"))

            ' Going on-hook clears the calls the device still shows.
            Dim Id As String = h.Dial("0891234567")
            ' Putting the device on-hook from outside removes the open call, which posts
            ' CONNECTIONREMOVE and brings the count to zero.
            Other.dbSet("DEVICE", New dbFilter("Id", "D200"), New dbValues("State=OnHook"))
            Assert.Contains(h.Named("CONNECTIONREMOVE"), Function(e) e.Id = Id)
            Assert.Equal(0, h.Device.ConnectionsCount)

            ' Reloading the data under a loaded device posts exactly one NOTREADY.
            Server.Load(Harness.DataFile)
            Assert.Single(h.Named("NOTREADY"))
        End Using
    End Sub

    <Fact>
    Public Sub PropertiesReadTheDeviceEquipmentAndUser()
        Using h As New Harness
            Dim d As devUC.Device = h.Device
            Assert.Equal(d.Id, CType(d.GetProperty("CONFIGURATION"), dbPacket).Id)
            Assert.Equal("200", CType(d.GetProperty("SETTINGS"), dbPacket).Value("Input\Value"))
            Assert.Equal(3, CType(d.GetProperty("PEERTYPES"), dbPacket).Count)
            Assert.Equal("de", CType(d.GetProperty("LOCATION"), dbPacket).Value("Country\CountryCode"))
            Assert.Equal("127.0.0.1", d.GetProperty("EQUIPMENT.IP"))
            Assert.Equal("pbx.abc.test", d.GetProperty("EQUIPMENT.DOMAIN"))
            Assert.Equal("127.0.0.1", d.GetProperty("EQUIPMENT.PUBLICIP"))
            Assert.Equal("AVAILABLE", d.GetProperty("AVAILABILITY"))
            Assert.Equal("", d.GetProperty("LICENSE"))

            ' These SetProperty calls write to the user record. A separate session reads them
            ' back, with busy stored upper-cased.
            d.SetProperty("AVAILABILITY", "busy")
            d.SetProperty("AVAILABILITYUNTIL", #12/24/2026 5:00:00 PM#)
            d.SetProperty("ABSENCETEXT", "At lunch")
            Dim User As dbPacket = Harness.Connect("ben").dbGet("USER", New dbFilter("Id", "U1"), New dbFields("All")).FirstEntity
            Assert.Equal("BUSY", User.Value("Availability"))
            Assert.Equal(#12/24/2026 5:00:00 PM#, User.Value("AvailabilityUntil", Date.MinValue))
            Assert.Equal("At lunch", d.GetProperty("ABSENCETEXT"))
        End Using
        ' An equipment with only an IP gives it for the domain and the public IP.
        Using h As New Harness("Server=localhost,User=anna,Password=secret,Device=xyz-205", bLoadData:=False)
            ' With no domain or public IP of its own, the equipment falls back to its IP for both.
            Assert.Equal("127.0.0.2", h.Device.GetProperty("EQUIPMENT.DOMAIN"))
            Assert.Equal("127.0.0.2", h.Device.GetProperty("EQUIPMENT.PUBLICIP"))
        End Using
    End Sub

    <Fact>
    Public Sub TelephonyDeviceTakesMakeCallOver()
        Using h As New Harness, Other As Harness = Harness.Ben()
            ' Once TELEPHONYDEVICE is set, h's MakeCall runs on the other device. The connection
            ' is reported by Other under the same id, and h keeps none.
            h.Device.SetProperty("TELEPHONYDEVICE", Other.Device)
            Dim Id As String = h.Dial("0891234567")
            Assert.Equal("CONNECTED", Other.LastUpdate(Id).Value("State"))
            Assert.Equal(0, h.Device.ConnectionsCount)
        End Using
    End Sub
End Class
