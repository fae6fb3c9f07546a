<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdateRelease
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblReleaseInfo = New System.Windows.Forms.Label
        Me.cmdUpdate = New System.Windows.Forms.Button
        Me.cmdRemindMeLater = New System.Windows.Forms.Button
        Me.cmbRemindMeLater = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'lblReleaseInfo
        '
        Me.lblReleaseInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblReleaseInfo.Location = New System.Drawing.Point(5, 3)
        Me.lblReleaseInfo.Name = "lblReleaseInfo"
        Me.lblReleaseInfo.Size = New System.Drawing.Size(366, 33)
        Me.lblReleaseInfo.TabIndex = 0
        Me.lblReleaseInfo.Text = "A new release is available. Would you like to run the updater to get 'OT2002 Pre" & _
            "-Release 4G'?"
        '
        'cmdUpdate
        '
        Me.cmdUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdUpdate.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdUpdate.Location = New System.Drawing.Point(8, 51)
        Me.cmdUpdate.Name = "cmdUpdate"
        Me.cmdUpdate.Size = New System.Drawing.Size(91, 26)
        Me.cmdUpdate.TabIndex = 1
        Me.cmdUpdate.Text = "Update Now"
        Me.cmdUpdate.UseVisualStyleBackColor = True
        '
        'cmdRemindMeLater
        '
        Me.cmdRemindMeLater.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemindMeLater.Location = New System.Drawing.Point(167, 51)
        Me.cmdRemindMeLater.Name = "cmdRemindMeLater"
        Me.cmdRemindMeLater.Size = New System.Drawing.Size(113, 26)
        Me.cmdRemindMeLater.TabIndex = 2
        Me.cmdRemindMeLater.Text = "Remind me again"
        Me.cmdRemindMeLater.UseVisualStyleBackColor = True
        '
        'cmbRemindMeLater
        '
        Me.cmbRemindMeLater.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbRemindMeLater.FormattingEnabled = True
        Me.cmbRemindMeLater.Items.AddRange(New Object() {"next time", "in 1 week", "in 2 weeks", "in 1 month"})
        Me.cmbRemindMeLater.Location = New System.Drawing.Point(286, 55)
        Me.cmbRemindMeLater.Name = "cmbRemindMeLater"
        Me.cmbRemindMeLater.Size = New System.Drawing.Size(85, 21)
        Me.cmbRemindMeLater.TabIndex = 3
        '
        'frmUpdateRelease
        '
        Me.AcceptButton = Me.cmdUpdate
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdRemindMeLater
        Me.ClientSize = New System.Drawing.Size(374, 85)
        Me.Controls.Add(Me.cmbRemindMeLater)
        Me.Controls.Add(Me.cmdRemindMeLater)
        Me.Controls.Add(Me.cmdUpdate)
        Me.Controls.Add(Me.lblReleaseInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdateRelease"
        Me.Text = "frmUpdateRelease"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblReleaseInfo As System.Windows.Forms.Label
    Friend WithEvents cmdUpdate As System.Windows.Forms.Button
    Friend WithEvents cmdRemindMeLater As System.Windows.Forms.Button
    Friend WithEvents cmbRemindMeLater As System.Windows.Forms.ComboBox
End Class
