Partial Class frmSessionEdit
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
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
	Public WithEvents cmdSave As System.Windows.Forms.Button
	Public WithEvents cboEndDay As System.Windows.Forms.ComboBox
	Public WithEvents cboStartDay As System.Windows.Forms.ComboBox
	Public WithEvents txtEndTime As System.Windows.Forms.TextBox
	Public WithEvents txtStartTime As System.Windows.Forms.TextBox
	Public WithEvents txtSessionName As System.Windows.Forms.TextBox
	Public WithEvents lblEndTime As System.Windows.Forms.Label
	Public WithEvents lblEndDay As System.Windows.Forms.Label
	Public WithEvents lblStartDay As System.Windows.Forms.Label
	Public WithEvents lblStartTime As System.Windows.Forms.Label
	Public WithEvents lblSessionName As System.Windows.Forms.Label
	Public WithEvents fraTradeSessions As System.Windows.Forms.GroupBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSessionEdit))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.fraTradeSessions = New System.Windows.Forms.GroupBox()
        Me.cboEndDay = New System.Windows.Forms.ComboBox()
        Me.cboStartDay = New System.Windows.Forms.ComboBox()
        Me.txtEndTime = New System.Windows.Forms.TextBox()
        Me.txtStartTime = New System.Windows.Forms.TextBox()
        Me.txtSessionName = New System.Windows.Forms.TextBox()
        Me.lblEndTime = New System.Windows.Forms.Label()
        Me.lblEndDay = New System.Windows.Forms.Label()
        Me.lblStartDay = New System.Windows.Forms.Label()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.lblSessionName = New System.Windows.Forms.Label()
        Me.fraTradeSessions.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(144, 168)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(76, 25)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdSave
        '
        Me.cmdSave.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSave.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSave.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSave.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSave.Location = New System.Drawing.Point(40, 168)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSave.Size = New System.Drawing.Size(76, 25)
        Me.cmdSave.TabIndex = 11
        Me.cmdSave.Text = "&Save"
        '
        'fraTradeSessions
        '
        Me.fraTradeSessions.BackColor = System.Drawing.SystemColors.Control
        Me.fraTradeSessions.Controls.Add(Me.cboEndDay)
        Me.fraTradeSessions.Controls.Add(Me.cboStartDay)
        Me.fraTradeSessions.Controls.Add(Me.txtEndTime)
        Me.fraTradeSessions.Controls.Add(Me.txtStartTime)
        Me.fraTradeSessions.Controls.Add(Me.txtSessionName)
        Me.fraTradeSessions.Controls.Add(Me.lblEndTime)
        Me.fraTradeSessions.Controls.Add(Me.lblEndDay)
        Me.fraTradeSessions.Controls.Add(Me.lblStartDay)
        Me.fraTradeSessions.Controls.Add(Me.lblStartTime)
        Me.fraTradeSessions.Controls.Add(Me.lblSessionName)
        Me.fraTradeSessions.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraTradeSessions.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraTradeSessions.Location = New System.Drawing.Point(8, 8)
        Me.fraTradeSessions.Name = "fraTradeSessions"
        Me.fraTradeSessions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraTradeSessions.Size = New System.Drawing.Size(225, 153)
        Me.fraTradeSessions.TabIndex = 0
        Me.fraTradeSessions.TabStop = False
        Me.fraTradeSessions.Text = "Trading Sessions"
        '
        'cboEndDay
        '
        Me.cboEndDay.BackColor = System.Drawing.SystemColors.Window
        Me.cboEndDay.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboEndDay.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboEndDay.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboEndDay.Items.AddRange(New Object() {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"})
        Me.cboEndDay.Location = New System.Drawing.Point(96, 96)
        Me.cboEndDay.Name = "cboEndDay"
        Me.cboEndDay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboEndDay.Size = New System.Drawing.Size(105, 22)
        Me.cboEndDay.TabIndex = 5
        '
        'cboStartDay
        '
        Me.cboStartDay.BackColor = System.Drawing.SystemColors.Window
        Me.cboStartDay.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboStartDay.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboStartDay.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboStartDay.Items.AddRange(New Object() {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"})
        Me.cboStartDay.Location = New System.Drawing.Point(96, 48)
        Me.cboStartDay.Name = "cboStartDay"
        Me.cboStartDay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboStartDay.Size = New System.Drawing.Size(105, 22)
        Me.cboStartDay.TabIndex = 4
        '
        'txtEndTime
        '
        Me.txtEndTime.AcceptsReturn = True
        Me.txtEndTime.AutoSize = False
        Me.txtEndTime.BackColor = System.Drawing.SystemColors.Window
        Me.txtEndTime.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtEndTime.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEndTime.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtEndTime.Location = New System.Drawing.Point(96, 120)
        Me.txtEndTime.MaxLength = 0
        Me.txtEndTime.Name = "txtEndTime"
        Me.txtEndTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtEndTime.Size = New System.Drawing.Size(105, 19)
        Me.txtEndTime.TabIndex = 3
        Me.txtEndTime.Text = ""
        '
        'txtStartTime
        '
        Me.txtStartTime.AcceptsReturn = True
        Me.txtStartTime.AutoSize = False
        Me.txtStartTime.BackColor = System.Drawing.SystemColors.Window
        Me.txtStartTime.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtStartTime.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStartTime.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtStartTime.Location = New System.Drawing.Point(96, 72)
        Me.txtStartTime.MaxLength = 0
        Me.txtStartTime.Name = "txtStartTime"
        Me.txtStartTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtStartTime.Size = New System.Drawing.Size(105, 19)
        Me.txtStartTime.TabIndex = 2
        Me.txtStartTime.Text = ""
        '
        'txtSessionName
        '
        Me.txtSessionName.AcceptsReturn = True
        Me.txtSessionName.AutoSize = False
        Me.txtSessionName.BackColor = System.Drawing.SystemColors.Window
        Me.txtSessionName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSessionName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSessionName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSessionName.Location = New System.Drawing.Point(96, 24)
        Me.txtSessionName.MaxLength = 0
        Me.txtSessionName.Name = "txtSessionName"
        Me.txtSessionName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSessionName.Size = New System.Drawing.Size(105, 19)
        Me.txtSessionName.TabIndex = 1
        Me.txtSessionName.Text = ""
        '
        'lblEndTime
        '
        Me.lblEndTime.BackColor = System.Drawing.SystemColors.Control
        Me.lblEndTime.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblEndTime.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEndTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEndTime.Location = New System.Drawing.Point(24, 120)
        Me.lblEndTime.Name = "lblEndTime"
        Me.lblEndTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEndTime.Size = New System.Drawing.Size(65, 17)
        Me.lblEndTime.TabIndex = 10
        Me.lblEndTime.Text = "End Time:"
        '
        'lblEndDay
        '
        Me.lblEndDay.BackColor = System.Drawing.SystemColors.Control
        Me.lblEndDay.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblEndDay.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEndDay.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEndDay.Location = New System.Drawing.Point(24, 96)
        Me.lblEndDay.Name = "lblEndDay"
        Me.lblEndDay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEndDay.Size = New System.Drawing.Size(57, 17)
        Me.lblEndDay.TabIndex = 9
        Me.lblEndDay.Text = "End Day:"
        '
        'lblStartDay
        '
        Me.lblStartDay.BackColor = System.Drawing.SystemColors.Control
        Me.lblStartDay.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblStartDay.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStartDay.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblStartDay.Location = New System.Drawing.Point(24, 48)
        Me.lblStartDay.Name = "lblStartDay"
        Me.lblStartDay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStartDay.Size = New System.Drawing.Size(65, 17)
        Me.lblStartDay.TabIndex = 8
        Me.lblStartDay.Text = "Start Day:"
        '
        'lblStartTime
        '
        Me.lblStartTime.BackColor = System.Drawing.SystemColors.Control
        Me.lblStartTime.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblStartTime.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStartTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblStartTime.Location = New System.Drawing.Point(24, 72)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStartTime.Size = New System.Drawing.Size(65, 17)
        Me.lblStartTime.TabIndex = 7
        Me.lblStartTime.Text = "Start Time:"
        '
        'lblSessionName
        '
        Me.lblSessionName.BackColor = System.Drawing.SystemColors.Control
        Me.lblSessionName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSessionName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSessionName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSessionName.Location = New System.Drawing.Point(24, 24)
        Me.lblSessionName.Name = "lblSessionName"
        Me.lblSessionName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblSessionName.Size = New System.Drawing.Size(65, 17)
        Me.lblSessionName.TabIndex = 6
        Me.lblSessionName.Text = "Name:"
        '
        'frmSessionEdit
        '
        Me.AcceptButton = Me.cmdSave
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(248, 200)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.fraTradeSessions)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSessionEdit"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Edit Trading Session"
        Me.fraTradeSessions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
