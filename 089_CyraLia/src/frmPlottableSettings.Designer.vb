Partial Class frmPlottableSettings
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdDefaultValues As System.Windows.Forms.Button
    Friend WithEvents cmdSaveSettings As System.Windows.Forms.Button
    Friend WithEvents lblctlPlottableSettings As System.Windows.Forms.Label
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdDefaultValues = New System.Windows.Forms.Button
        Me.lblctlPlottableSettings = New System.Windows.Forms.Label
        Me.cmdSaveSettings = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(286, 430)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(68, 24)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(206, 430)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(72, 24)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdDefaultValues
        '
        Me.cmdDefaultValues.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDefaultValues.Location = New System.Drawing.Point(6, 430)
        Me.cmdDefaultValues.Name = "cmdDefaultValues"
        Me.cmdDefaultValues.Size = New System.Drawing.Size(100, 24)
        Me.cmdDefaultValues.TabIndex = 3
        Me.cmdDefaultValues.Text = "Restore &Defaults"
        '
        'lblctlPlottableSettings
        '
        Me.lblctlPlottableSettings.Location = New System.Drawing.Point(4, 0)
        Me.lblctlPlottableSettings.Name = "lblctlPlottableSettings"
        Me.lblctlPlottableSettings.Size = New System.Drawing.Size(352, 196)
        Me.lblctlPlottableSettings.TabIndex = 4
        Me.lblctlPlottableSettings.Text = "ctlPlottableSettings"
        Me.lblctlPlottableSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlPlottableSettings.Visible = False
        '
        'cmdSaveSettings
        '
        Me.cmdSaveSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSaveSettings.Location = New System.Drawing.Point(111, 430)
        Me.cmdSaveSettings.Name = "cmdSaveSettings"
        Me.cmdSaveSettings.Size = New System.Drawing.Size(90, 24)
        Me.cmdSaveSettings.TabIndex = 5
        Me.cmdSaveSettings.Text = "&Save Settings"
        '
        'frmPlottableSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(358, 457)
        Me.Controls.Add(Me.cmdSaveSettings)
        Me.Controls.Add(Me.lblctlPlottableSettings)
        Me.Controls.Add(Me.cmdDefaultValues)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPlottableSettings"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmPlottableSettings"
        Me.ResumeLayout(False)

    End Sub
End Class
