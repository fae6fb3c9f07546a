Partial Class frmConfirmReplace
#Region "Windows Form Designer generated code "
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
	Friend WithEvents cmdYes As System.Windows.Forms.Button
	Friend WithEvents cmdNo As System.Windows.Forms.Button
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents lblMain As System.Windows.Forms.Label
	Friend WithEvents lblInfo As System.Windows.Forms.Label
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents cmdNotAll As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
    Friend WithEvents cmdYestoAll As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdYes = New System.Windows.Forms.Button()
        Me.cmdYestoAll = New System.Windows.Forms.Button()
        Me.cmdNo = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lblMain = New System.Windows.Forms.Label()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdNotAll = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdYes
        '
        Me.cmdYes.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdYes.Location = New System.Drawing.Point(11, 81)
        Me.cmdYes.Name = "cmdYes"
        Me.cmdYes.Size = New System.Drawing.Size(64, 24)
        Me.cmdYes.TabIndex = 0
        Me.cmdYes.Text = "&Yes"
        '
        'cmdYestoAll
        '
        Me.cmdYestoAll.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdYestoAll.Location = New System.Drawing.Point(81, 81)
        Me.cmdYestoAll.Name = "cmdYestoAll"
        Me.cmdYestoAll.Size = New System.Drawing.Size(64, 24)
        Me.cmdYestoAll.TabIndex = 1
        Me.cmdYestoAll.Text = "Yes to &All"
        '
        'cmdNo
        '
        Me.cmdNo.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdNo.Location = New System.Drawing.Point(151, 81)
        Me.cmdNo.Name = "cmdNo"
        Me.cmdNo.Size = New System.Drawing.Size(64, 24)
        Me.cmdNo.TabIndex = 2
        Me.cmdNo.Text = "&No"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdCancel.Location = New System.Drawing.Point(291, 81)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "&Cancel"
        '
        'lblMain
        '
        Me.lblMain.Location = New System.Drawing.Point(8, 8)
        Me.lblMain.Name = "lblMain"
        Me.lblMain.Size = New System.Drawing.Size(312, 16)
        Me.lblMain.TabIndex = 4
        Me.lblMain.Text = "The profile 'xxx' already exists."
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(8, 32)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(312, 40)
        Me.lblInfo.TabIndex = 5
        Me.lblInfo.Text = "Would you like to overwrite the existing profile 'xxx'?"
        '
        'cmdNotAll
        '
        Me.cmdNotAll.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdNotAll.Location = New System.Drawing.Point(221, 81)
        Me.cmdNotAll.Name = "cmdNotAll"
        Me.cmdNotAll.Size = New System.Drawing.Size(64, 24)
        Me.cmdNotAll.TabIndex = 6
        Me.cmdNotAll.Text = "No to A&ll"
        '
        'frmConfirmReplace
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(367, 107)
        Me.Controls.Add(Me.cmdNotAll)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.lblMain)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdNo)
        Me.Controls.Add(Me.cmdYestoAll)
        Me.Controls.Add(Me.cmdYes)
        Me.Name = "frmConfirmReplace"
        Me.Text = "Confirm Profile Replace"
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
