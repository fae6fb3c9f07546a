Partial Class frmMain
    Inherits System.Windows.Forms.Form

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
	Public WithEvents cmdDupes As System.Windows.Forms.Button
	Public WithEvents cmdView As System.Windows.Forms.Button
	Public WithEvents cmdSend As System.Windows.Forms.Button
	Public WithEvents cmdUpdateINI As System.Windows.Forms.Button
	Public WithEvents lblFileCount As System.Windows.Forms.Label
	Public WithEvents cmdClose As System.Windows.Forms.Button
	Public WithEvents lblstatus0 As System.Windows.Forms.Label
	Public WithEvents lblstatus1 As System.Windows.Forms.Label
	Public WithEvents ttMain As System.Windows.Forms.ToolTip

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdDupes = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.cmdView = New System.Windows.Forms.Button
        Me.cmdSend = New System.Windows.Forms.Button
        Me.cmdUpdateINI = New System.Windows.Forms.Button
        Me.lblFileCount = New System.Windows.Forms.Label
        Me.lblstatus0 = New System.Windows.Forms.Label
        Me.lblstatus1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'cmdDupes
        '
        Me.cmdDupes.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDupes.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDupes.Enabled = False
        Me.cmdDupes.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDupes.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDupes.Location = New System.Drawing.Point(112, 135)
        Me.cmdDupes.Name = "cmdDupes"
        Me.cmdDupes.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDupes.Size = New System.Drawing.Size(121, 24)
        Me.cmdDupes.TabIndex = 13
        Me.cmdDupes.Text = "&Duplicate Files"
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(408, 135)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(75, 24)
        Me.cmdClose.TabIndex = 9
        Me.cmdClose.Text = "&Close"
        '
        'cmdView
        '
        Me.cmdView.BackColor = System.Drawing.SystemColors.Control
        Me.cmdView.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdView.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdView.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdView.Location = New System.Drawing.Point(328, 135)
        Me.cmdView.Name = "cmdView"
        Me.cmdView.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdView.Size = New System.Drawing.Size(75, 24)
        Me.cmdView.TabIndex = 8
        Me.cmdView.Text = "&View Log"
        '
        'cmdSend
        '
        Me.cmdSend.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSend.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSend.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdSend.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSend.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSend.Location = New System.Drawing.Point(248, 135)
        Me.cmdSend.Name = "cmdSend"
        Me.cmdSend.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSend.Size = New System.Drawing.Size(75, 24)
        Me.cmdSend.TabIndex = 7
        Me.cmdSend.Text = "&Send Log"
        '
        'cmdUpdateINI
        '
        Me.cmdUpdateINI.BackColor = System.Drawing.SystemColors.Control
        Me.cmdUpdateINI.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdUpdateINI.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdateINI.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdUpdateINI.Location = New System.Drawing.Point(208, 192)
        Me.cmdUpdateINI.Name = "cmdUpdateINI"
        Me.cmdUpdateINI.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdUpdateINI.Size = New System.Drawing.Size(75, 27)
        Me.cmdUpdateINI.TabIndex = 0
        Me.cmdUpdateINI.Text = "&UpdateINI"
        Me.cmdUpdateINI.Visible = False
        '
        'lblFileCount
        '
        Me.lblFileCount.BackColor = System.Drawing.Color.Transparent
        Me.lblFileCount.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFileCount.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileCount.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.lblFileCount.Location = New System.Drawing.Point(1, 128)
        Me.lblFileCount.Name = "lblFileCount"
        Me.lblFileCount.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFileCount.Size = New System.Drawing.Size(107, 33)
        Me.lblFileCount.TabIndex = 3
        Me.lblFileCount.Text = "File Count:"
        '
        'lblstatus0
        '
        Me.lblstatus0.BackColor = System.Drawing.SystemColors.Info
        Me.lblstatus0.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblstatus0.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblstatus0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblstatus0.Location = New System.Drawing.Point(0, 0)
        Me.lblstatus0.Name = "lblstatus0"
        Me.lblstatus0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblstatus0.Size = New System.Drawing.Size(489, 16)
        Me.lblstatus0.TabIndex = 1
        Me.lblstatus0.Text = "Status"
        '
        'lblstatus1
        '
        Me.lblstatus1.BackColor = System.Drawing.Color.Transparent
        Me.lblstatus1.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblstatus1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblstatus1.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.lblstatus1.Location = New System.Drawing.Point(1, 16)
        Me.lblstatus1.Name = "lblstatus1"
        Me.lblstatus1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblstatus1.Size = New System.Drawing.Size(481, 89)
        Me.lblstatus1.TabIndex = 2
        Me.lblstatus1.Text = "Status"
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.CancelButton = Me.cmdSend
        Me.ClientSize = New System.Drawing.Size(490, 168)
        Me.Controls.Add(Me.cmdDupes)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdView)
        Me.Controls.Add(Me.cmdSend)
        Me.Controls.Add(Me.cmdUpdateINI)
        Me.Controls.Add(Me.lblFileCount)
        Me.Controls.Add(Me.lblstatus0)
        Me.Controls.Add(Me.lblstatus1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(112, 137)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Dalriza Version Checker"
        Me.ResumeLayout(False)

    End Sub

End Class
