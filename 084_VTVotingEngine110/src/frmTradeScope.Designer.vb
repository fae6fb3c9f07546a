<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTradeScope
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
        Me.components = New System.ComponentModel.Container
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblctlTradeScope = New System.Windows.Forms.Label
        Me.cmdSaveAs = New System.Windows.Forms.Button
        Me.cmdRun = New System.Windows.Forms.Button
        Me.fraDescription = New System.Windows.Forms.GroupBox
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.sbMainStatus = New System.Windows.Forms.StatusBar
        Me.Status = New System.Windows.Forms.StatusBarPanel
        Me.cmdStop = New System.Windows.Forms.Button
        Me.fraDescription.SuspendLayout()
        CType(Me.Status, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(229, 334)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(369, 334)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 7
        Me.cmdOK.Text = "&OK"
        '
        'lblctlTradeScope
        '
        Me.lblctlTradeScope.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or _
                    System.Windows.Forms.AnchorStyles.Bottom Or _
                    System.Windows.Forms.AnchorStyles.Left Or _
                    System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlTradeScope.Location = New System.Drawing.Point(2, 5)
        Me.lblctlTradeScope.Name = "lblctlTradeScope"
        Me.lblctlTradeScope.Size = New System.Drawing.Size(431, 276)
        Me.lblctlTradeScope.TabIndex = 58
        Me.lblctlTradeScope.Text = "lblctlTradeScope"
        Me.lblctlTradeScope.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlTradeScope.Visible = False
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSaveAs.Location = New System.Drawing.Point(299, 334)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.Size = New System.Drawing.Size(64, 24)
        Me.cmdSaveAs.TabIndex = 5
        Me.cmdSaveAs.Text = "&Save As"
        '
        'cmdRun
        '
        Me.cmdRun.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRun.Location = New System.Drawing.Point(5, 334)
        Me.cmdRun.Name = "cmdRun"
        Me.cmdRun.Size = New System.Drawing.Size(64, 24)
        Me.cmdRun.TabIndex = 9
        Me.cmdRun.Text = "&Run"
        '
        'fraDescription
        '
        Me.fraDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraDescription.Controls.Add(Me.txtDescription)
        Me.fraDescription.Location = New System.Drawing.Point(5, 284)
        Me.fraDescription.Name = "fraDescription"
        Me.fraDescription.Size = New System.Drawing.Size(428, 43)
        Me.fraDescription.TabIndex = 61
        Me.fraDescription.TabStop = False
        Me.fraDescription.Text = "Description"
        '
        'txtDescription
        '
        Me.txtDescription.AcceptsReturn = True
        Me.txtDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDescription.BackColor = System.Drawing.SystemColors.Window
        Me.txtDescription.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDescription.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtDescription.Location = New System.Drawing.Point(10, 17)
        Me.txtDescription.MaxLength = 200
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDescription.Size = New System.Drawing.Size(411, 20)
        Me.txtDescription.TabIndex = 8
        '
        'SaveFileDialog1
        '
        '
        'sbMainStatus
        '
        Me.sbMainStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sbMainStatus.Location = New System.Drawing.Point(0, 360)
        Me.sbMainStatus.Name = "sbMainStatus"
        Me.sbMainStatus.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.Status})
        Me.sbMainStatus.ShowPanels = True
        Me.sbMainStatus.Size = New System.Drawing.Size(438, 22)
        Me.sbMainStatus.TabIndex = 62
        '
        'Status
        '
        Me.Status.Name = "Status"
        Me.Status.Width = 500
        '
        'cmdStop
        '
        Me.cmdStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdStop.Location = New System.Drawing.Point(5, 334)
        Me.cmdStop.Name = "cmdStop"
        Me.cmdStop.Size = New System.Drawing.Size(64, 24)
        Me.cmdStop.TabIndex = 63
        Me.cmdStop.Text = "Stop"
        '
        'frmTradeScope
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(438, 382)
        Me.Controls.Add(Me.sbMainStatus)
        Me.Controls.Add(Me.lblctlTradeScope)
        Me.Controls.Add(Me.fraDescription)
        Me.Controls.Add(Me.cmdRun)
        Me.Controls.Add(Me.cmdSaveAs)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdStop)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(454, 420)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(454, 420)
        Me.Name = "frmTradeScope"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "TradeScope"
        Me.fraDescription.ResumeLayout(False)
        Me.fraDescription.PerformLayout()
        CType(Me.Status, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdSaveAs As System.Windows.Forms.Button
    Friend WithEvents lblctlTradeScope As System.Windows.Forms.Label
    Friend WithEvents fraDescription As System.Windows.Forms.GroupBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents sbMainStatus As System.Windows.Forms.StatusBar
    Friend WithEvents Status As System.Windows.Forms.StatusBarPanel
    Friend WithEvents cmdStop As System.Windows.Forms.Button
    Friend WithEvents cmdRun As System.Windows.Forms.Button
End Class
