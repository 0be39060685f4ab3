' Shows one address-book entry in a form, lets the user edit it, and saves or deletes it as a
' "COMPANY" record through m_devUC.m_Session, posting CONTACTUPDATE or CONTACTREMOVE afterwards.
' The caller sets Id, Packet and m_devUC before Load. Load fetches the record by Id and fills the
' text boxes. It also picks the entry type in inpType, whose change handler shows or hides the
' panels and switches Device and User entries to a close-only layout. The dial, web, e-mail and
' map buttons act on the current text boxes. Selecting the second tab queries call history for the
' entered numbers, and RedrawGrid fills grdCalls with rows grouped by day.
Imports Microsoft.VisualBasic.Strings
Imports System.Reflection
Imports UCClient

Public Class frmContact

    ''' <summary>
    ''' An empty Id means a new entry: nothing is fetched, Delete stays disabled and Save creates a
    ''' record. A non-empty Id makes Load fetch the record, and Save then updates it.
    ''' </summary>
    Public Id As String = ""
    ''' <summary>
    ''' A caller can preset this packet. Its "AddTel" value is moved into the first empty phone box
    ''' during Load. After Load it holds the displayed record under the name "Values", and
    ''' btnSave_Click builds the saved values from it.
    ''' </summary>
    Public Packet As dbPacket = Nothing
    ''' <summary>
    ''' Must be set before the form loads; every handler reads it without checking for Nothing.
    ''' </summary>
    Public m_devUC As Device
    Private m_Branding As Interfaces.IBranding = Nothing
    ''' <summary>
    ''' Set by RedrawGrid to the local date of the first history entry.
    ''' </summary>
    Private m_TopDate As Date = #1/1/1999#

    ''' <summary>
    ''' Each handler in this form sends its errors to DealError and then resumes at the statement
    ''' after the one that failed. A failing step therefore does not stop the rest of the handler.
    ''' </summary>
    Private Sub frmContact_Load(sender As Object, e As EventArgs) Handles Me.Load
        On Error GoTo Hell
        Dim sAddTel As String = ""
        m_Branding = m_devUC.GetProperty("BRANDING")

        Dim UseLocalImages As Boolean = True
        If UseLocalImages Then
            Icon = Icon.FromHandle(My.Resources.Contact3.GetHicon())
            btnDial1.Image = My.Resources.MakeCall3
            btnDial2.Image = My.Resources.MakeCall3
            btnDial3.Image = My.Resources.MakeCall3
            btnZip.Image = My.Resources.Locate3
            btnEmail.Image = My.Resources.Email3
            btnWeb.Image = My.Resources.Web3
            btnDelete.Image = My.Resources.Delete3

        Else

            Dim img As Bitmap = GetBrandingImage("Contact16")
            If Not img Is Nothing Then Icon = Icon.FromHandle(img.GetHicon)

            btnDial1.Image = GetBrandingImage("MakeCall16")
            btnDial2.Image = GetBrandingImage("MakeCall16")
            btnDial3.Image = GetBrandingImage("MakeCall16")
            btnEmail.Image = GetBrandingImage("Email16")
            btnSave.Image = GetBrandingImage("Save16")
            btnDelete.Image = GetBrandingImage("Delete16")
            btnCancel.Image = GetBrandingImage("Cancel16")
            btnWeb.Image = GetBrandingImage("Web16")
            btnZip.Image = GetBrandingImage("Locate16")

        End If

        Tabs.TabIndex = 0

        ' Removes tab 1 when the device's module file is DEVNFON.DLL, compared without regard to
        ' case, or when the session lacks the OtherHistory policy.
        If UCase(m_devUC.GetType.Module.Name) = "DEVNFON.DLL" Or Not m_devUC.m_Session.HasPolicy("OtherHistory") Then
            Tabs.TabPages.RemoveAt(1)
        End If

        inpType.Items.Clear()
        If Not m_devUC.m_Translate Is Nothing Then
            ' Translate the form
            m_devUC.m_Translate.TranslateComponent(Me)
            DataGridViewTextBoxColumn1.HeaderText = m_devUC.m_Translate.Translate("Date") & "/" & m_devUC.m_Translate.Translate("Time")
        End If
        ' Each type is a dbPacket keyed by "Id" and displayed through its "Name" value. SetComboId
        ' can then match on the untranslated Id while the combo shows the translated name.
        For Each sName As String In "Company,Contact,Individual".Split(",")
            Dim item As New dbPacket
            item.Value("Id") = sName
            item.ToStringName = "Name"
            If Not m_devUC.m_Translate Is Nothing Then
                item.Value("Name") = m_devUC.m_Translate.Translate(sName)
            Else
                item.Value("Name") = sName
            End If
            inpType.Items.Add(item)
        Next

        If Not Packet Is Nothing Then sAddTel = Packet.Value("AddTel")

        If Len(Me.Id) > 0 Then
            Packet = GetContactData(Me.Id)

        End If


        ' A valid packet enables Delete only for an existing Id. An Id whose fetch gave no valid
        ' record becomes a placeholder whose name is "#" plus the translated "Deleted". With no
        ' Id, a missing packet becomes an empty one, and a preset packet is kept as it is.
        If Not Packet Is Nothing AndAlso Packet.Valid Then
            btnDelete.Enabled = Len(Me.Id) > 0
        Else
            If Len(Me.Id) > 0 Then
                Packet = New dbPacket("Values")
                Packet.Value("Id") = Me.Id
                Packet.Value("Contact") = "#" & m_devUC.QT("Deleted", False, "", "")
            Else
                If Packet Is Nothing Then
                    Packet = New dbPacket
                End If
            End If
        End If
        ' Renaming gives every path the same element name before btnSave_Click reads
        ' Packet.XmlElement.
        Packet.Rename("Values")
        Packet.Value("AddTel") = ""

        ' Type defaults to "Contact". Device and User are not among the three combo items, so the
        ' list is replaced by that single item. Setting SelectedIndex fires
        ' inpType_SelectedIndexChanged, which applies the close-only layout.
        Dim sType As String = Packet.Value("Type", "Contact")
        SetComboId(inpType, sType)
        If sType = "Device" Or sType = "User" Then

            Dim item As New dbPacket
            item.Value("Id") = sType
            item.ToStringName = "Name"
            item.Value("Name") = m_devUC.QT(sType, False, "", "")
            inpType.Items.Clear()
            inpType.Items.Add(item)
            inpType.SelectedIndex = 0
        End If
        txtName.Text = Packet.Value("Contact")
        txtCompany.Text = Packet.Value("Company")
        txtPhone1.Text = Packet.Value("Telephone\Phone1")
        txtPhone2.Text = Packet.Value("Telephone\Phone2")
        txtPhone3.Text = Packet.Value("Telephone\Phone3")
        ' The added number goes into the first empty box. For example, Phone1 "123", Phone2 empty
        ' and AddTel "456" give Phone2 "456". When all three boxes are filled, a message is shown
        ' and the number is dropped.
        If Len(sAddTel) > 0 Then
            If Len(txtPhone1.Text) = 0 Then
                txtPhone1.Text = sAddTel
            ElseIf Len(txtPhone2.Text) = 0 Then
                txtPhone2.Text = sAddTel
            ElseIf Len(txtPhone3.Text) = 0 Then
                txtPhone3.Text = sAddTel
            Else
                MsgBox(m_devUC.QT("Could not add number", False, "", ""))
            End If
        End If
        txtAddress.Text = Packet.Value("Address\Main\Street")
        ' Falls back to a top-level "Town" value when the nested address has no town.
        txtTown.Text = Packet.Value("Address\Main\Town", Packet.Value("Town"))
        txtZip.Text = Packet.Value("Address\Main\Postalcode")
        txtWeb.Text = Packet.Value("Web")
        txtEmail.Text = Packet.Value("Email")
        txtNotes.Text = Packet.Value("Notes")

        If Not m_devUC.m_Session.HasPolicy("EditAB") Then
            btnDelete.Enabled = False
            btnSave.Enabled = False
        End If

        Exit Sub
Hell:
        DealError(Err.Description & "  @  frmContact.Load")
        Resume Next
    End Sub

    Private Function GetBrandingImage(ByVal sName As String) As Image
        On Error GoTo Hell

        Dim img As Object = Nothing
        If Len(sName) = 0 Then Return My.Resources.Blank1
        If Not m_Branding Is Nothing Then img = m_Branding.GetImage(sName, Nothing)
        If Not img Is Nothing Then Return img

        img = My.Resources.ResourceManager.GetObject(Replace(sName, " ", ""))

        Return img
Hell:
        DealError(Err.Description & "  @  Contact.GetBrandingImage")
        Resume Next

    End Function

    ''' <summary>
    ''' Looks up CONTACT first. If that query fails, or the entity's DirectoryId equals the fixed
    ''' value that btnSave_Click gives new entries, the CONTACT entity is returned as it is.
    ''' Otherwise it tries COMPANY, then DEVICE, then USER. Device and User records are mapped onto
    ''' contact field names and tagged with Type, which Load uses to choose the close-only layout.
    ''' </summary>
    Private Function GetContactData(ByVal sId As String) As dbPacket
        On Error GoTo Hell
        Dim result As dbResult = m_devUC.m_Session.dbGet("CONTACT",
           New dbFilter("Id", sId))

        Dim Packet As dbPacket

        If result.FirstEntity.Value("DirectoryId") = "10000000-1000-1000-1000-100000000c03" Or Not result.Success Then
            Packet = result.FirstEntity
        Else
            result = m_devUC.m_Session.dbGet("COMPANY",
               New dbFilter("Id", Me.Id))

            If result.FirstEntity.Valid Then
                Packet = result.FirstEntity
            Else
                result = m_devUC.m_Session.dbGet("DEVICE",
                   New dbFilter("Id", Me.Id))

                If result.FirstEntity.Valid Then
                    Packet = result.FirstEntity
                    ' The device's Name, Department and ShortName take the places of the contact
                    ' name, company and first phone, and notes are cleared.
                    Packet.Value("Type") = "Device"
                    Packet.Value("Contact") = Packet.Value("Name")
                    Packet.Value("Company") = Packet.Value("Department")
                    Packet.Value("Telephone\Phone1") = Packet.Value("ShortName")
                    Packet.Value("Notes") = ""
                Else
                    result = m_devUC.m_Session.dbGet("USER",
                       New dbFilter("Id", Me.Id))

                    Packet = result.FirstEntity
                    Packet.Value("Type") = "User"
                    Packet.Value("Contact") = Packet.Value("Name")
                    Packet.Value("Company") = Packet.Value("Department")
                    Packet.Value("Telephone\Phone1") = Packet.Value("CurrentTel")
                    Packet.Value("Email") = Packet.Value("Email")
                    Packet.Value("Notes") = ""
                End If
            End If
        End If
        Return Packet
Hell:
        DealError(Err.Description & "  @  frmContact.GetContactData")
        Resume Next

    End Function

    ''' <summary>
    ''' One handler serves the three dial buttons and picks the phone box from the sender's name,
    ''' compared in upper case. An empty box does nothing.
    ''' </summary>
    Private Sub btnDial_Click(sender As Object, e As EventArgs) Handles btnDial1.Click, btnDial2.Click, btnDial3.Click
        On Error GoTo Hell

        Dim Dial As String = ""
        Select Case UCase(sender.name)
            Case "BTNDIAL1"
                Dial = txtPhone1.Text
            Case "BTNDIAL2"
                Dial = txtPhone2.Text
            Case "BTNDIAL3"
                Dial = txtPhone3.Text
        End Select
        If Len(Dial) = 0 Then Exit Sub

        ' Starts from the device state. An existing CONNECTED connection forces OFFHOOK, and an
        ' existing HELDXFER connection then overrides that with HELD. So a connected call alone
        ' turns the click into a transfer setup, while a held transfer makes it a new call.
        Dim State As String = m_devUC.State
        If Len(m_devUC.GetConnectionId("CONNECTED")) > 0 Then
            State = "OFFHOOK"
        End If
        If Len(m_devUC.GetConnectionId("HELDXFER")) > 0 Then
            State = "HELD"
        End If
        ' Uses the separate telephony object when one is present, and otherwise the device itself.
        Dim dev As Interfaces.IDeviceTelephony = m_devUC
        If Not m_devUC.m_DevTelephony Is Nothing Then
            dev = m_devUC.m_DevTelephony
        End If
        If State = "OFFHOOK" Then
            dev.SetupTransfer("*", Dial)
        Else
            dev.MakeCall(Dial, "")
        End If

        Exit Sub
Hell:
        DealError(Err.Description & "  @  frmContact.btnDial1_Click")
        Resume Next

    End Sub


    Private Sub inpType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles inpType.SelectedIndexChanged
        On Error GoTo Hell
        Select Case UCase(CType(inpType.SelectedItem, dbPacket).Id)

            ' Device and User entries become view-only. The height is locked at 250 by making the
            ' minimum and maximum sizes equal, and Cancel and Delete are hidden. Save becomes
            ' Close, and its "Close" tag makes btnSave_Click skip saving. Disabling the combo
            ' keeps the user from choosing another type afterwards.
            Case "DEVICE", "USER"

                pnlName.Visible = True
                pnlCompany.Visible = True
                Label4.Text = m_devUC.QT("Department", True, "", "")

                pnlWeb.Visible = False

                inpType.Enabled = False
                pnlPhone2.Visible = False
                pnlPhone3.Visible = False
                MinimumSize = New Size(MinimumSize.Width, 250)
                Height = 250
                MaximumSize = MinimumSize
                btnCancel.Visible = False
                btnDelete.Visible = False
                btnSave.Text = m_devUC.QT("Close", True, "", "")
                btnSave.Tag = "Close"
                ' Load has already removed the History tab without the OtherHistory policy.
                If Tabs.TabPages.Count > 1 Then Tabs.TabPages.RemoveAt(1)

            ' Companies hide the person name and e-mail panels, while Individual entries hide the
            ' company and web panels.
            Case "COMPANY"

                pnlName.Visible = False
                pnlCompany.Visible = True
                pnlWeb.Visible = True
                pnEmail.Visible = False

            Case "CONTACT"

                pnlName.Visible = True
                pnlCompany.Visible = True
                pnlWeb.Visible = True
                pnEmail.Visible = True

            Case "INDIVIDUAL"

                pnlName.Visible = True
                pnlCompany.Visible = False
                pnEmail.Visible = True
                pnlWeb.Visible = False
        End Select
        Exit Sub
Hell:
        DealError(Err.Description & "  @  frmContact.inpType_SelectedIndexChanged")
        Resume Next
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        On Error GoTo Hell
        Me.Close()
        Exit Sub
Hell:
        DealError(Err.Description & "  @  frmContact.btnCancel_Click")
        Resume Next

    End Sub

    ''' <summary>
    ''' Starts from the loaded packet, so any values the form does not show are sent back with the
    ''' edits.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        On Error GoTo Hell
        If btnSave.Tag = "Close" Then
            Me.Close()
            Exit Sub
        End If
        Dim Values As dbValues = Packet.XmlElement("")
        ' Id is blanked in the body because the record is addressed by the filter or created new.
        ' DisplayName is blanked as well.
        Values.Value("Id") = ""
        Values.Value("Type", True) = inpType.SelectedItem.Id
        Values.Value("Contact", True) = txtName.Text
        Values.Value("Company", True) = txtCompany.Text
        Values.Value("Telephone\Phone1", True) = txtPhone1.Text
        Values.Value("Telephone\Phone2", True) = txtPhone2.Text
        Values.Value("Telephone\Phone3", True) = txtPhone3.Text
        Values.Value("Address\Main\Street", True) = txtAddress.Text
        Values.Value("Address\Main\Town", True) = txtTown.Text
        Values.Value("Address\Main\PostalCode", True) = txtZip.Text
        Values.Value("Web", True) = txtWeb.Text
        Values.Value("Email", True) = txtEmail.Text
        Values.Value("Notes", True) = txtNotes.Text
        Values.Value("DisplayName") = ""
        Values.Rename("Values")
        ' New entries get the fixed DirectoryId that GetContactData checks for, and the Id
        ' returned by the create call is put into the event packet.
        If Len(Me.Id) = 0 Then
            Values.Value("DirectoryId") = "10000000-1000-1000-1000-100000000c03"
            Dim result As dbResult = m_devUC.m_Session.dbCreate("COMPANY", Values)
            If result.Success Then
                Values.Value("Id") = result.Packet.Id
                m_devUC.PostEvent("CONTACTUPDATE", Values)
            Else
                MsgBox(result.ErrorText)
                Exit Sub
            End If
        Else
            ' An existing Id is written with the CanCreate option, filtered on Me.Id.
            Dim result As dbResult = m_devUC.m_Session.dbSet("COMPANY",
               New dbFilter("Id", Me.Id),
               Values, New dbOptions("CanCreate"))

            ' CONTACTUPDATE is posted only when a row really changed. A failed save shows its
            ' error and keeps the form open with the edits.
            If result.Success And result.Value("RowsAffected", 0) > 0 Then
                Values.Value("Id") = Me.Id
                m_devUC.PostEvent("CONTACTUPDATE", Values)
            ElseIf Not result.Success Then
                MsgBox(result.ErrorText)
                Exit Sub
            End If
        End If

        Me.Close()

        Exit Sub
Hell:
        DealError(Err.Description & "  @  frmContact.btnSave_Click")
        Resume Next
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        On Error GoTo Hell
        ' DefaultButton2 makes No the default answer. After Yes the form closes whether or not the
        ' delete succeeded.
        If MsgBox(m_devUC.QT("Are you sure you want to delete?", False, "", ""), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, gAppDisplayName) = MsgBoxResult.Yes Then
            Dim result As dbResult = m_devUC.m_Session.dbDelete("COMPANY",
               New dbFilter("Id", Me.Id))
            ' CONTACTREMOVE is posted only when the delete succeeded.
            If result.Success Then m_devUC.PostEvent("CONTACTREMOVE", New dbPacket("Packet", "Id=" & Me.Id))
            Me.Close()
        End If
        Exit Sub
Hell:
        DealError(Err.Description & "  @  frmContact.btnDelete_Click")
        Resume Next

    End Sub

    ''' <summary>
    ''' One handler serves the web, e-mail and map buttons. Each builds a URL or mailto address and
    ''' opens it with Process.Start, which hands it to the shell's default handler. Empty input
    ''' opens nothing.
    ''' </summary>
    Private Sub btnWeb_Click(sender As Object, e As EventArgs) Handles btnWeb.Click, btnEmail.Click, btnZip.Click
        On Error GoTo Hell
        Dim sAddr As String = ""
        Select Case UCase(sender.name)
            Case "BTNWEB"
                sAddr = txtWeb.Text
                If Len(sAddr) > 0 And UCase(Mid(sAddr, 1, 7)) <> "HTTP://" And UCase(Mid(sAddr, 1, 8)) <> "HTTPS://" Then
                    sAddr = "HTTP://" & sAddr
                End If
            Case "BTNEMAIL"
                sAddr = txtEmail.Text
                If Len(sAddr) > 0 Then sAddr = "mailto:" & sAddr
            Case "BTNZIP"
                If Len(txtZip.Text) > 0 Then
                    Dim Location As dbPacket = m_devUC.GetProperty("Location")
                    ' Without a Location property the map host ends in "com". A Location without a
                    ' country code counts as "uk", which gives "co.uk".
                    sAddr = "com"
                    If Not Location Is Nothing Then
                        sAddr = LCase(Location.Value("Country\CountryCode", "uk"))
                        ' "us" maps to "com". Listed codes get a "co." or "com." prefix, so "nz"
                        ' gives "co.nz" and "au" gives "com.au". Any other code is used as it is,
                        ' so "de" gives maps.google.de.
                        Select Case sAddr

                            Case "us"
                                sAddr = "com"

                            Case "bw", "ck", "cr", "id", "il", "in", "jp", "ke", "kr", "ls", "ma", "nz", "th",
                                    "ug", "uk", "uz",
                                    "ve", "vi",
                                    "za", "zm", "zw"
                                sAddr = "co." & sAddr

                            Case "af", "ag", "ai", "ar", "au", "bd", "bh", "bn", "bo", "br", "bz", "co", "cu", "do", "ec", "eg", "et", "fj", "gh", "gi", "gt", "gy", "hk", "jm", "ly", "mx", "my", "na", "nf", "ng", "ni", "np", "om", "pa", "pe", "ph", "pk", "pr", "py", "qa", "sa", "sb", "sg", "sv", "tj", "uy", "vc", "vn"
                                sAddr = "com." & sAddr
                        End Select
                    End If
                    sAddr = "http://maps.google." & sAddr
                    ' The postal code is URL-encoded into the q parameter. For example, "AB1 2CD"
                    ' becomes q=AB1+2CD.
                    sAddr = sAddr & "/maps?q=" & Web.HttpUtility.UrlEncode(txtZip.Text)
                End If
        End Select

        If Len(sAddr) > 0 Then
            Process.Start(sAddr)
        End If

        Exit Sub
Hell:
        DealError(Err.Description & "  @  frmContact.btnWeb_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' The query runs each time tab 1 is selected, so the list reflects the current phone boxes,
    ''' saved or not.
    ''' </summary>
    Private Sub Tabs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Tabs.SelectedIndexChanged
        On Error GoTo Hell
        If Tabs.SelectedIndex = 1 Then
            Dim fields As New dbFields("Start,Direction,ContactTel,CallHistoryId,CallerContact\Id,CallerContact\Name,CalledContact\Id,CalledContact\Name,CallHistory\DurationTotal,CallHistory\CallerTel,CallHistory\CalledTel,CallHistory\Missed,CallHistory\Recorded")
            Dim Filter As New dbFilter

            ' Each non-empty number adds two conditions, one on the caller side and one on the
            ' called side, using only its digits. One filled box gives two conditions and three
            ' give six.
            If Len(txtPhone1.Text) > 0 Then
                Filter.Add("CallHistory.CallerTel", DigitsOnly(txtPhone1.Text, False))
                Filter.Add("CallHistory.CalledTel", DigitsOnly(txtPhone1.Text, False))
            End If
            If Len(txtPhone2.Text) > 0 Then
                Filter.Add("CallHistory.CallerTel", DigitsOnly(txtPhone2.Text, False))
                Filter.Add("CallHistory.CalledTel", DigitsOnly(txtPhone2.Text, False))
            End If
            If Len(txtPhone3.Text) > 0 Then
                Filter.Add("CallHistory.CallerTel", DigitsOnly(txtPhone3.Text, False))
                Filter.Add("CallHistory.CalledTel", DigitsOnly(txtPhone3.Text, False))
            End If
            ' With no numbers there is nothing to search for, so the grid is emptied and no query
            ' is sent.
            If Filter.Count = 0 Then
                Me.grdCalls.Rows.Clear()
                Exit Sub
            End If
            Dim OrFilter As New dbFilter
            ' Renaming the list to Condition.Or and wrapping it in an outer filter makes a call
            ' match when any single condition holds.
            Filter.Rename("Condition.Or")
            OrFilter.Append(Filter)
            Dim res As dbResult = m_devUC.m_Session.dbGet("CONNECTIONHISTORY",
                OrFilter, fields, New dbSorts("Start", True), Nothing)

            RedrawGrid(res.Packet.SubPacket("Entities", False))
        End If

        Exit Sub
Hell:
        DealError(Err.Description & "  @  frmContact.Tabs_SelectedIndexChanged")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds grdCalls from history entities in the order given. A bold heading row is inserted
    ''' whenever the local date changes, and one detail row is added per call. Consecutive entities
    ''' with the same CallHistoryId are merged into the previous row. Heading rows are tagged
    ''' "Open=Y" and detail rows are tagged with their entity.
    ''' </summary>
    Private Sub RedrawGrid(ByVal Packet As dbPacket)
        On Error GoTo Hell
        Dim rowHeightCall As Integer = 28
        Dim rowHeightDetail As Integer = 22
        Dim topDate As Date = #1/1/1999#
        ' Without the host's translation, the texts, dates and durations are shown untranslated.
        Dim Translator As Translation = If(m_devUC.m_Translate, New Translation)

        Dim styleHeading As New DataGridViewCellStyle(Me.grdCalls.DefaultCellStyle)

        styleHeading.Font = New Font(styleHeading.Font, FontStyle.Bold)
        styleHeading.SelectionBackColor = Color.White
        styleHeading.SelectionForeColor = Color.Black
        styleHeading.Alignment = DataGridViewContentAlignment.BottomLeft
        Me.grdCalls.Rows.Clear()
        ' Reads the first entity's start time before the empty check below. When that value is
        ' missing, it falls back to "00:00:00".
        m_TopDate = CDate(Packet.Value("#1\Start", "00:00:00")).ToLocalTime.Date

        ' With no entities the grid stays empty because it was cleared above.
        If Packet.Count = 0 Then GoTo Done
        Dim lastId As String = "#"
        Dim sDirection, sDirectionType, sDirectionColumn, sActivity, sFilterPrefix As String
        Dim bMissed As Boolean
        Dim bHasRec As Boolean
        Dim bHasRecordings As Boolean = False
        Dim index As Integer
        Dim lastIndex As Integer
        Dim img As Bitmap
        For Each entity As dbPacket In Packet.SubPackets
            Dim dStart = CType(entity.Value("Start", "00:00:00"), Date)
            Dim dLocalStart = dStart.ToLocalTime

            ' topDate starts at 1999-01-01, so the first entity gets a heading unless it falls on
            ' that date.
            If topDate <> dLocalStart.Date Then
                Dim sDate As String = Translator.TranslateDateTime(dLocalStart, True)
                index = Me.grdCalls.Rows.Add(My.Resources.TreeOpen, My.Resources.Blank1, sDate)
                Me.grdCalls.Rows(index).Height = rowHeightCall
                Me.grdCalls.Rows(index).DefaultCellStyle = styleHeading
                Me.grdCalls.Rows(index).Tag = New dbValues("Open=Y")
                topDate = dLocalStart.Date
                ' Resetting lastId means a call that continues onto a new day starts a fresh row
                ' instead of being merged across the heading.
                lastId = "#"
            End If

            bMissed = IsTrue(entity.Value("CallHistory\Missed"))
            sFilterPrefix = ""
            sDirectionType = ""
            bHasRec = IsTrue(entity.Value("CallHistory\Recorded")) And bHasRecordings
            If bHasRec And Not Me.grdCalls.Columns(1).Visible Then
                Me.grdCalls.Columns(1).Visible = True
            End If
            Select Case UCase(Mid(entity.Value("Direction"), 1, 1))
                Case "I"
                    sDirection = IIf(bMissed, "Missed", "In")
                    sDirectionType = "Caller"
                    sFilterPrefix = "Called"
                Case "O"
                    sDirection = IIf(bMissed, "No ans", "Out")
                    sDirectionType = "Called"
                    sFilterPrefix = "Caller"
                Case Else
                    sDirection = IIf(bMissed, "No ans", "Int")
            End Select
            index = 0
            sDirectionColumn = Translator.Translate(sDirection)
            Dim duration As Integer = Val(entity.Value("DurationTotal"))
            Dim totalduration As Integer = Val(entity.Value("CallHistory\DurationTotal"))
            If totalduration > 0 AndAlso totalduration <> duration Then
                sActivity = Translator.TranslateDuration(duration, 1, True) & " (" & Translator.TranslateDuration(totalduration, 1, True) & ")"
            Else
                sActivity = (Translator.TranslateDuration(duration, 2, True))
            End If

            ' DialTel, DialName and DialClassType are copied from the other party's side. For
            ' internal calls sDirectionType is empty, so the keys read are "CallHistory\Tel" and
            ' "Contact\Name", and the class type defaults to "CK".
            entity.Value("DialTel") = entity.Value("CallHistory\" & sDirectionType & "Tel")
            entity.Value("DialName") = entity.Value(sDirectionType & "Contact\Name")
            entity.Value("DialClassType") = entity.Value(sDirectionType & "Contact\ClassType", "CK")

            ' The icon resource name is "Direction" plus the label without spaces. For example,
            ' "No ans" looks up "DirectionNoans".
            img = My.Resources.ResourceManager.GetObject("Direction" & Replace(sDirection, " ", ""))

            ' A repeat of the previous CallHistoryId appends its ContactTel to column 3 of the
            ' last detail row instead of adding a new row.
            If lastId = entity.Value("CallHistoryId") Then

                Me.grdCalls.Rows(lastIndex).Cells(3).Value &= ", " & entity.Value("ContactTel")

            Else
                ' The duration column prefers CallHistory\DurationTotal and falls back to the
                ' entity's own DurationTotal.
                index = Me.grdCalls.Rows.Add(img,
            IIf(bHasRec, My.Resources.Recording, My.Resources.Blank1),
                                             NiceDateTime(dLocalStart.TimeOfDay, False),
                                             entity.Value("ContactTel"),
                                             entity.Value("CallHistory\CallerTel") & "  " & entity.Value("CallerContact\Name"),
                                             entity.Value("CallHistory\CalledTel") & "  " & entity.Value("CalledContact\Name"),
                                             sDirectionColumn,
 Translator.TranslateDuration(Val(entity.Value("CallHistory\DurationTotal",
                                                        entity.Value("DurationTotal"))), 2, True))
            End If
            lastId = entity.Value("CallHistoryId")

            If index = 0 Then Continue For
            lastIndex = index

            ' The entity is given CallId and ContactId values and then stored as the row's Tag, so
            ' the row carries the call and the other party's contact.
            entity.Value("CallId") = entity.Value("CallHistoryId")
            entity.Value("ContactId") = entity.Value(sDirectionType & "Contact\Id")

            Me.grdCalls.Rows(index).Height = rowHeightDetail
            Me.grdCalls.Rows(index).Tag = entity

        Next
Done:
        Exit Sub
Hell:
        DealError(Err.Description & "  @  frmContact.Redraw")
        Resume Next

    End Sub
End Class
