<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBlockClassicOTVoting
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

    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblctlBlockVoting1 As System.Windows.Forms.Label
    Friend WithEvents lblctlAdvisorFiltering1 As System.Windows.Forms.Label
    Friend ctlBlockVoting1 As New ctlBlockVoting
    Friend ctlAdvisorFiltering1 As New ctlAdvisorFiltering

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblctlBlockVoting1 = New System.Windows.Forms.Label()
        Me.lblctlAdvisorFiltering1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(251, 496)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(323, 496)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "&OK"
        '
        'lblctlBlockVoting1
        '
        Me.lblctlBlockVoting1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblctlBlockVoting1.Location = New System.Drawing.Point(4, 4)
        Me.lblctlBlockVoting1.Name = "lblctlBlockVoting1"
        Me.lblctlBlockVoting1.Size = New System.Drawing.Size(384, 340)
        Me.lblctlBlockVoting1.TabIndex = 4
        Me.lblctlBlockVoting1.Text = "ctlBlockVoting1"
        Me.lblctlBlockVoting1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockVoting1.Visible = False
        '
        'lblctlAdvisorFiltering1
        '
        Me.lblctlAdvisorFiltering1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblctlAdvisorFiltering1.Location = New System.Drawing.Point(4, 344)
        Me.lblctlAdvisorFiltering1.Name = "lblctlAdvisorFiltering1"
        Me.lblctlAdvisorFiltering1.Size = New System.Drawing.Size(384, 144)
        Me.lblctlAdvisorFiltering1.TabIndex = 6
        Me.lblctlAdvisorFiltering1.Text = "ctlAdvisorFiltering1"
        Me.lblctlAdvisorFiltering1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlAdvisorFiltering1.Visible = False
        '
        'frmBlockClassicOTVoting
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(391, 525)
        Me.Controls.Add(Me.lblctlAdvisorFiltering1)
        Me.Controls.Add(Me.lblctlBlockVoting1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBlockClassicOTVoting"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Classic OT Voting"
        Me.ResumeLayout(False)

    End Sub

End Class
