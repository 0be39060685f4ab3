''' <summary>Pictures, the configure dialog and the contact card.</summary>
Public Class FormTests

    ''' <summary>The host's branding: it records the pictures asked for and has none of its own.</summary>
    Private Class Branding
        Implements Interfaces.IBranding
        ''' <summary>
        ''' Receives one entry per GetImage call, in call order, so the test can check both which
        ''' names the device asks the branding for and how many times it asks.
        ''' </summary>
        Public Asked As New List(Of String)
        ''' <summary>
        ''' Always hands back the caller's default, so every branded text falls back to the device's
        ''' own wording.
        ''' </summary>
        Public Function GetText(ByVal sName As String, ByVal sDefault As String) As String Implements Interfaces.IBranding.GetText
            Return sDefault
        End Function
        ''' <summary>
        ''' Records the name and then returns Nothing, so the device must fall back to its own
        ''' pictures. The NotNull checks below show that it does.
        ''' </summary>
        Public Function GetImage(ByVal sName As String, ByVal DefaultImage As Drawing.Image) As Drawing.Image Implements Interfaces.IBranding.GetImage
            Asked.Add(sName)
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Takes the newest open form whose type name is frmContact, so the card just opened is found
    ''' even if an older one is still open. Last throws when no card is open, which fails the test
    ''' at once.
    ''' </summary>
    Private Shared Function Card() As Form
        Return Application.OpenForms.Cast(Of Form).Last(Function(f) f.GetType.Name = "frmContact")
    End Function

    ''' <summary>
    ''' Controls.Find is called with its recursive flag set, so controls nested in tabs or panels
    ''' are found. The first match is used, and a missing name throws.
    ''' </summary>
    Private Shared Function TextOf(ByVal f As Form, ByVal sName As String) As String
        Return Harness.Find(Of Control)(f, sName).Text
    End Function

    <Fact>
    Public Sub PicturesComeFromBrandingOrResourcesAndPhotosAreCachedThumbnails()
        Using h As New Harness
            Dim b As New Branding
            ' Branding is set before any GetPicture call, so each lookup below goes through b and
            ' lands in Asked.
            h.Device.SetProperty("BRANDING", b)
            ' OTHER is not a known picture name, yet it still must yield an image.
            For Each sPicture As String In {"ICON", "ICON16", "ACTIONPICTURE", "OTHER"}
                Assert.NotNull(h.Device.GetPicture(sPicture))
            Next
            Assert.NotNull(h.Device.GetPicture("ICON", "CONTACT"))
            ' The five names line up one to one with the five GetPicture calls above, in order:
            ' ICON, ICON16, ACTIONPICTURE, OTHER, then ICON for CONTACT. Because the PHOTO reads
            ' come later, they add nothing to this list.
            Assert.Equal({"telephone_ico", "telephone16", "Contact16", "telephone32", "Contact16"}, b.Asked)

            ' Deleting the cached thumbnail first means the next read must fetch the photo and
            ' write this file again.
            Dim Thumb As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Img48\photo-anna.png"
            IO.File.Delete(Thumb)
            Dim Photo As Drawing.Image = h.Device.GetPicture("PHOTO.48", "photo-anna.png")
            ' The thumbnail comes out 48 by 36, not 48 by 48, so it is not forced into a square.
            Assert.Equal(New Drawing.Size(48, 36), Photo.Size)
            ' An unknown photo gives Nothing rather than an exception.
            Assert.Null(h.Device.GetPicture("PHOTO", "nosuch.png"))
            ' A second read comes from the cache, even with the server gone.
            Server.Load(Harness.DataFile)
            ' Reloading the data between the two reads means this same size can only come from the
            ' Img48 file written by the first read.
            Assert.Equal(New Drawing.Size(48, 36), h.Device.GetPicture("PHOTO.48", "photo-anna.png").Size)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigureReturnsTheEditedValuesOnOkAndDetectFillsTheServer()
        ' Filled by the dialog step, which runs from Drive's timer while Configure blocks on the
        ' modal dialog.
        Dim Shown As String = ""
        ' Drive must be armed before Configure, because the dialog is modal and its message loop
        ' is what fires the timer. The first step reads the starting values and edits the device
        ' field, and the second step clicks OK.
        Harness.Drive("frmConfig", Function(f)
                                       Shown = TextOf(f, "setServer") & "/" & TextOf(f, "setDeviceAddress")
                                       Harness.Find(Of TextBox)(f, "setDeviceAddress").Text = "201"
                                       Return True
                                   End Function, Harness.Click("OK"))
        Dim Result As dbResult = New devUC.Device().Configure(New dbPacket("Configuration", "Server=localhost,Device=200"))
        Assert.Equal("localhost/200", Shown)
        Assert.Equal("201", Result.Value("Device"))
        ' On OK the result adds a Caption of UC. On Cancel the Caption is empty and Device keeps
        ' the passed 200 despite the edit to 999.
        Assert.Equal("UC", Result.Value("Caption"))

        Harness.Drive("frmConfig", Function(f)
                                       Harness.Find(Of TextBox)(f, "setDeviceAddress").Text = "999"
                                       Return True
                                   End Function, Harness.Click("Cancel"))
        Result = New devUC.Device().Configure(New dbPacket("Configuration", "Server=localhost,Device=200"))
        Assert.Equal("200", Result.Value("Device"))
        Assert.Equal("", Result.Value("Caption"))

        ' Detect asks the configured address; the first answer's sender becomes the server.
        Using Listener As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 21059))
            Dim Request As String = ""
            ' Blocks on one datagram, decodes it as UTF-16, and answers its sender with a single
            ' byte. Request is set before the reply goes out, and OK is only clicked once the
            ' reply's sender shows, so the assert below sees it. The SocketException catch covers
            ' the listener being closed with nothing received.
            Dim Answer As New Threading.Thread(Sub()
                                                   Try
                                                       Dim From As Net.IPEndPoint = Nothing
                                                       Request = Text.Encoding.Unicode.GetString(Listener.Receive(From))
                                                       Listener.Send({1}, 1, From)
                                                   Catch ex As Net.Sockets.SocketException
                                                   End Try
                                               End Sub)
            Answer.Start()
            ' The middle step returns False until setServer shows the sender, so the timer retries
            ' it every 50 ms before OK is clicked.
            Harness.Drive("frmConfig", Harness.Click("setServerDetect"),
                          Function(f) TextOf(f, "setServer") = "127.0.0.1", Harness.Click("OK"))
            Result = New devUC.Device().Configure(New dbPacket("Configuration", "Server=,Device=200,DetectAddress=127.0.0.1"))
            Assert.Equal("<packet><command>FindServer</command></packet>", Request)
            Assert.Equal("127.0.0.1", Result.Value("Server"))
        End Using
    End Sub

    <Fact>
    Public Sub ContactCardShowsContactsCompaniesDevicesAndUsers()
        Using h As New Harness
            ' Each row holds an id to show, the control to read and its expected text. Both the
            ' device row and the user row expect 201 in txtPhone1.
            For Each Row As String() In {({"K1", "txtName", "Carl Weiss"}), ({"C1", "txtCompany", "Acme Tools"}), ({"D201", "txtPhone1", "201"}), ({"U2", "txtPhone1", "201"})}
                ' SHOWCONTACT returns with the card still open, so the card is modeless and can be
                ' read right after.
                Assert.True(h.Device.DoAction("SHOWCONTACT", Row(0)).Success)
                Assert.Equal(Row(2), TextOf(Card(), Row(1)))
                ' Each card is closed so cards do not pile up in Application.OpenForms.
                Card().Close()
            Next
            h.Device.DoAction("SHOWCONTACT", "K1")
            Assert.Equal("80331", TextOf(Card(), "txtZip"))
            Card().Close()
            h.Device.DoAction("SHOWCONTACT", "D201")
            ' On a device's card the save button reads Close.
            Assert.Equal("Close", TextOf(Card(), "btnSave"))
            Card().Close()
            ' An empty id is reported as an error code, not thrown.
            Assert.Equal("MISSINGPARAMETER", h.Device.DoAction("SHOWCONTACT", "").Value("ErrorCode"))
            ' Without the OtherHistory policy the card has no History tab, and a device's card
            ' opens without an error.
            Dim Errors As New IO.StringWriter, StdErr As IO.TextWriter = Console.Error
            ' Captures standard error while the Ben harness opens a device card. The check below
            ' fails if anything written mentions frmContact.
            Console.SetError(Errors)
            Using b As Harness = Harness.Ben()
                b.Device.DoAction("SHOWCONTACT", "D201")
                Assert.Equal(1, Harness.Find(Of TabControl)(Card(), "Tabs").TabCount)
                Card().Close()
            End Using
            ' Standard error is restored before the assert, so later output goes to the real
            ' stream.
            Console.SetError(StdErr)
            Assert.DoesNotContain("frmContact", Errors.ToString())
            Assert.Equal("COMMANDNOTSUPPORTED", h.Device.DoAction("EDIT", "K1").Value("ErrorCode"))
        End Using
    End Sub

    <Fact>
    Public Sub ContactCardCreatesSavesAndDeletes()
        Using h As New Harness
            ' Tel fills the first phone and Location\Area\Name fills the town. DisplayTel is
            ' passed but not checked.
            h.Device.DoAction("CREATECONTACT", "", New dbPacket("Values", "Tel=0897777,DisplayTel=+49 89 7777,Location\Area\Name=Munich"))
            Assert.Equal("0897777", TextOf(Card(), "txtPhone1"))
            Assert.Equal("Munich", TextOf(Card(), "txtTown"))
            Harness.Find(Of TextBox)(Card(), "txtName").Text = "Dora Klein"
            ' The save posts exactly one CONTACTUPDATE, which Single enforces.
            Harness.Find(Of Button)(Card(), "btnSave").PerformClick()
            Dim Created As dbPacket = h.Named("CONTACTUPDATE").Single()
            Assert.Equal("Dora Klein", Created.Value("Contact"))
            ' The DirectoryId is compared as a fixed value taken from the loaded data.
            Assert.Equal("10000000-1000-1000-1000-100000000c03", Created.Value("DirectoryId"))

            ' A card read through the CONTACT lookup is saved and deleted through COMPANY.
            h.Device.DoAction("SHOWCONTACT", "K1")
            Harness.Find(Of TextBox)(Card(), "txtNotes").Text = "Call after 10"
            Harness.Find(Of Button)(Card(), "btnSave").PerformClick()
            Assert.Equal("K1", h.Named("CONTACTUPDATE").Last().Id)
            h.Device.DoAction("SHOWCONTACT", "K1")
            ' Reopening the card reads the saved notes back, so the save reached the server.
            Assert.Equal("Call after 10", TextOf(Card(), "txtNotes"))
            ' The confirmation box is modal, so the step that answers it is armed before Delete is
            ' clicked. Ampersands are stripped because the button text may carry an accelerator
            ' mark.
            Harness.Drive("MessageBoxForm", Function(f)
                                                f.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick()
                                                Return True
                                            End Function)
            Harness.Find(Of Button)(Card(), "btnDelete").PerformClick()
            Assert.Equal("K1", h.Named("CONTACTREMOVE").Single().Id)
            h.Device.DoAction("SHOWCONTACT", "K1")
            ' A removed contact still opens, with #Deleted in its name field.
            Assert.Equal("#Deleted", TextOf(Card(), "txtName"))
            Card().Close()

            ' A save the server refuses shows its error and keeps the card open with the edits.
            h.Device.DoAction("SHOWCONTACT", "C1")
            Dim Edited As Form = Card()
            Harness.Find(Of TextBox)(Edited, "txtNotes").Text = "Closed Mondays"
            ' Reloading the data while this card is open makes the save below fail.
            Server.Load(Harness.DataFile)
            ' Clicks the first button of the error box that the failed save shows.
            Harness.Drive("MessageBoxForm", Function(m)
                                                m.Controls.OfType(Of Button).First().PerformClick()
                                                Return True
                                            End Function)
            Harness.Find(Of Button)(Edited, "btnSave").PerformClick()
            ' The card stays open and keeps the unsaved notes.
            Assert.True(Edited.Visible)
            Assert.Equal("Closed Mondays", TextOf(Edited, "txtNotes"))
            Edited.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ContactCardDialsOrConsultsItsNumbers()
        Using h As New Harness
            h.Device.DoAction("SHOWCONTACT", "K1")
            Harness.Find(Of Button)(Card(), "btnDial1").PerformClick()
            ' This is the connection made by the first card's dial button. It stays connected for
            ' the next dial.
            Dim First As dbPacket = h.Named("CONNECTIONUPDATE").Last()
            Assert.Equal("0891234568", First.Value("Call\CalledTel"))
            Card().Close()
            ' With a call connected, the card's number is dialled as a consult call.
            h.Device.DoAction("SHOWCONTACT", "C1")
            Harness.Find(Of Button)(Card(), "btnDial1").PerformClick()
            ' The earlier call is moved to HELDXFER, and the company's number is dialled as a new
            ' connection.
            Assert.Equal("HELDXFER", h.LastUpdate(First.Id).Value("State"))
            Assert.Equal("0891234567", h.Named("CONNECTIONUPDATE").Last().Value("Call\CalledTel"))
            Card().Close()
        End Using
    End Sub

    <Fact>
    Public Sub ContactCardListsTheCallsOfItsNumbers()
        Using h As New Harness
            ' Also without the host's translation.
            For Each Translate As Translation In {New Translation, Nothing}
                h.Device.SetProperty("TRANSLATION", Translate)
                h.Device.DoAction("SHOWCONTACT", "K1")
                Dim f As Form = Card()
                Dim Tabs As TabControl = Harness.Find(Of TabControl)(f, "Tabs")
                ' Switches to the second tab, which holds the call grid, before the grid is read.
                Tabs.SelectedIndex = 1
                Dim Grid As DataGridView = Harness.Find(Of DataGridView)(f, "grdCalls")
                Assert.Equal(2, Grid.Rows.Count)
                ' The second row's fourth cell holds the number of one of the contact's calls.
                Assert.Equal("0891234568", Grid.Rows(1).Cells(3).Value)
                f.Close()
            Next
        End Using
    End Sub
End Class
