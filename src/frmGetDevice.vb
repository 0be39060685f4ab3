''' <summary>
''' Asks the user for a device in a modal dialog, in one of two modes. The parameterless
''' AttemptConfigure shows a text box prefilled from the current user's registry value UC\Device,
''' and OK saves the typed text back there. The other overload fills a combo box from the
''' sub-packets of xOptions and returns the chosen entry's Equipment\Name and ShortName joined by a
''' backslash. Both overloads block in ShowDlg until the dialog closes, then read the control.
''' </summary>
Public Class frmGetDevice
    Public Delegate Sub Delegate_ShowDlg()

    Public Function AttemptConfigure() As String
      On Error GoTo ErrHandler
        setDeviceAddress.Text = CStr(My.Computer.Registry.CurrentUser.GetValue("UC\Device", ""))
        setDeviceAddress.Visible = True
        ShowDlg()
        Return setDeviceAddress.Text
ErrHandler: 
        Common.DealError(Err.Description & " @ frmGetDevice.AttemptConfigure")
      Resume Next
    End Function

    Public Function AttemptConfigure(ByVal sDevice As String, ByVal xOptions As UCClient.dbPacket) As String
      On Error GoTo ErrHandler
        cmbDeviceAddress.Items.Clear()
        cmbDeviceAddress.Visible = True

        For Each xDevice As UCClient.dbPacket In xOptions.SubPackets
            xDevice.Value("DisplayName") = xDevice.Value("ShortName") & ": " & xDevice.Value("Name") & " (" & xDevice.Value("Equipment\Name") & ")"
            xDevice.Value("NewShortName") = xDevice.Value("Equipment\Name") & "\" & xDevice.Value("ShortName")
            xDevice.ToStringName = "DisplayName"
            cmbDeviceAddress.Items.Add(xDevice)
        Next

        ' With 3 items Min(2, 0) gives 0, so the first entry is preselected; with none Min(-1, 0)
        ' gives -1, which the check after the dialog turns into an empty return.
        cmbDeviceAddress.SelectedIndex = Math.Min(cmbDeviceAddress.Items.Count - 1, 0)
        ShowDlg()

        If cmbDeviceAddress.SelectedIndex = -1 Then Return ""

        Return CStr(cmbDeviceAddress.SelectedItem("NewShortName"))
ErrHandler: 
        Common.DealError(Err.Description & " @ frmGetDevice.AttemptConfigure2")
      Resume Next
    End Function

    Private Sub OK_Button_Click(sender As Object, e As System.EventArgs) Handles OK_Button.Click
      On Error GoTo ErrHandler
        ' Only the typed extension is saved; the device list leaves the saved one as it is.
        If setDeviceAddress.Visible Then My.Computer.Registry.CurrentUser.SetValue("UC\Device", setDeviceAddress.Text)
        Close()
        Exit Sub
ErrHandler: 
        Common.DealError(Err.Description & " @ frmGetDevice.OK_Click")
      Resume Next
    End Sub

    Public Sub ShowDlg()
      On Error GoTo ErrHandler
        If Device.frmInvoke IsNot Nothing Then
            ' Off the thread that owns Device.frmInvoke, the call is rerun on that thread through
            ' Invoke, which waits for it, so the caller still blocks until the dialog closes.
            If Device.frmInvoke.InvokeRequired Then
                Device.frmInvoke.Invoke(New Delegate_ShowDlg(AddressOf ShowDlg))
                Exit Sub
            End If
        End If
        ShowDialog()
        Exit Sub
ErrHandler: 
        Common.DealError(Err.Description & " @ frmGetDevice.ShowDlg")
      Resume Next
    End Sub

End Class
