<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmGetDevice
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGetDevice))
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.setDeviceAddress = New System.Windows.Forms.TextBox()
        Me.ELabel = New System.Windows.Forms.Label()
        Me.cmbDeviceAddress = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(111, 54)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(103, 27)
        Me.OK_Button.TabIndex = 2
        Me.OK_Button.Text = "OK"
        '
        'setDeviceAddress
        '
        Me.setDeviceAddress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.setDeviceAddress.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.setDeviceAddress.Location = New System.Drawing.Point(111, 17)
        Me.setDeviceAddress.Name = "setDeviceAddress"
        Me.setDeviceAddress.Size = New System.Drawing.Size(229, 23)
        Me.setDeviceAddress.TabIndex = 1
        Me.setDeviceAddress.Visible = False
        '
        'ELabel
        '
        Me.ELabel.AutoSize = True
        Me.ELabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ELabel.Location = New System.Drawing.Point(12, 20)
        Me.ELabel.Name = "ELabel"
        Me.ELabel.Size = New System.Drawing.Size(60, 15)
        Me.ELabel.TabIndex = 0
        Me.ELabel.Text = "E&xtension:"
        '
        'cmbDeviceAddress
        '
        Me.cmbDeviceAddress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbDeviceAddress.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDeviceAddress.FormattingEnabled = True
        Me.cmbDeviceAddress.Location = New System.Drawing.Point(111, 18)
        Me.cmbDeviceAddress.Name = "cmbDeviceAddress"
        Me.cmbDeviceAddress.Size = New System.Drawing.Size(229, 21)
        Me.cmbDeviceAddress.TabIndex = 1
        Me.cmbDeviceAddress.Visible = False
        '
        'frmGetDevice
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(352, 93)
        Me.Controls.Add(Me.cmbDeviceAddress)
        Me.Controls.Add(Me.setDeviceAddress)
        Me.Controls.Add(Me.ELabel)
        Me.Controls.Add(Me.OK_Button)
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGetDevice"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuration"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout

End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents setDeviceAddress As System.Windows.Forms.TextBox
    Friend WithEvents ELabel As System.Windows.Forms.Label
    Friend WithEvents cmbDeviceAddress As System.Windows.Forms.ComboBox
End Class
