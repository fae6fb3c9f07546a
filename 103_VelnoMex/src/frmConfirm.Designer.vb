<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfirm
#Region "Windows Form Designer generated code "
	Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents txtMessage As System.Windows.Forms.TextBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
    Friend WithEvents chkOption As System.Windows.Forms.CheckBox
    Friend WithEvents grpOption As System.Windows.Forms.GroupBox
    Friend WithEvents chkNoShowAgain As System.Windows.Forms.CheckBox
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfirm))
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.txtMessage = New System.Windows.Forms.TextBox
        Me.chkOption = New System.Windows.Forms.CheckBox
        Me.grpOption = New System.Windows.Forms.GroupBox
        Me.chkNoShowAgain = New System.Windows.Forms.CheckBox
        Me.grpOption.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(112, 265)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(65, 25)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(32, 265)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(57, 25)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'txtMessage
        '
        Me.txtMessage.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMessage.BackColor = System.Drawing.SystemColors.Control
        Me.txtMessage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMessage.ForeColor = System.Drawing.SystemColors.ControlText
        Me.txtMessage.Location = New System.Drawing.Point(8, 8)
        Me.txtMessage.Multiline = True
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.ReadOnly = True
        Me.txtMessage.Size = New System.Drawing.Size(200, 144)
        Me.txtMessage.TabIndex = 3
        Me.txtMessage.Text = resources.GetString("txtMessage.Text")
        '
        'chkOption
        '
        Me.chkOption.AutoSize = True
        Me.chkOption.Enabled = False
        Me.chkOption.Location = New System.Drawing.Point(7, 19)
        Me.chkOption.Name = "chkOption"
        Me.chkOption.Size = New System.Drawing.Size(170, 17)
        Me.chkOption.TabIndex = 4
        Me.chkOption.Text = "Check this to not see this again"
        Me.chkOption.UseVisualStyleBackColor = True
        '
        'grpOption
        '
        Me.grpOption.Controls.Add(Me.chkOption)
        Me.grpOption.Enabled = False
        Me.grpOption.Location = New System.Drawing.Point(8, 160)
        Me.grpOption.Name = "grpOption"
        Me.grpOption.Size = New System.Drawing.Size(200, 39)
        Me.grpOption.TabIndex = 5
        Me.grpOption.TabStop = False
        '
        'chkNoShowAgain
        '
        Me.chkNoShowAgain.AutoSize = True
        Me.chkNoShowAgain.Enabled = False
        Me.chkNoShowAgain.Location = New System.Drawing.Point(16, 217)
        Me.chkNoShowAgain.Name = "chkNoShowAgain"
        Me.chkNoShowAgain.Size = New System.Drawing.Size(170, 17)
        Me.chkNoShowAgain.TabIndex = 6
        Me.chkNoShowAgain.Text = "Check this to not see this again"
        Me.chkNoShowAgain.UseVisualStyleBackColor = True
        '
        'frmConfirm
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(5.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(226, 311)
        Me.Controls.Add(Me.chkNoShowAgain)
        Me.Controls.Add(Me.grpOption)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txtMessage)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Location = New System.Drawing.Point(4, 4)
        Me.Name = "frmConfirm"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VCWIN Confirmation"
        Me.grpOption.ResumeLayout(False)
        Me.grpOption.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
