' Edits the shared devCommon.ConfigTemp packet in a modal dialog. Loading fills ConfigControl1
' from it, OK writes the control's values back and closes with DialogResult.OK, and Cancel closes
' with DialogResult.Cancel without changing it.
Option Strict Off
Option Explicit On
Imports UCClient
Friend Class frmConfig

	Private Sub frmConfig_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
	    On Error GoTo ErrHandler
        ConfigControl1.SetValues(devCommon.ConfigTemp)
        Exit Sub
' Errors are reported with the method's location, and Resume Next then carries on with the
' statement after the failing one.
ErrHandler: 
        Common.DealError(Err.Description & " @ devUC.frmConfig.Form_Load")
        Resume Next
    End Sub
	
	Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click
		On Error GoTo ErrHandler
        devCommon.ConfigTemp = ConfigControl1.GetValues
        ' Caption is set after GetValues, so whatever the control returned for it is replaced by
        ' "UC" on every OK.
        devCommon.ConfigTemp.Value("Caption") = "UC"
        Me.DialogResult = Windows.Forms.DialogResult.OK
		Me.Close()
		Exit Sub
ErrHandler: 
        Common.DealError(Err.Description & " @ devUC.frmConfig.OK_Click")
        Resume Next
    End Sub

	Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
		On Error GoTo ErrHandler
		Me.DialogResult = Windows.Forms.DialogResult.Cancel
		Me.Close()
		Exit Sub
ErrHandler: 
        Common.DealError(Err.Description & " @ devUC.frmConfig.Cancel_Click")
        Resume Next
    End Sub
	
End Class
