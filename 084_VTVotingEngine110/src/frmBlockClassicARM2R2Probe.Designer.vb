<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBlockClassicARM2R2Probe
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If (Not (components) Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button

    Friend WithEvents lblctlBlockVotingProbe1 As System.Windows.Forms.Label
    Friend WithEvents lblctlBlockARM2R2Probe1 As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private components As System.ComponentModel.IContainer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lblctlBlockVotingProbe1 = New System.Windows.Forms.Label
        Me.lblctlBlockARM2R2Probe1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(372, 440)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 12
        Me.cmdOK.Text = "&OK"
        '
        'lblctlBlockVotingProbe1
        '
        Me.lblctlBlockVotingProbe1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlBlockVotingProbe1.Location = New System.Drawing.Point(0, 0)
        Me.lblctlBlockVotingProbe1.Name = "lblctlBlockVotingProbe1"
        Me.lblctlBlockVotingProbe1.Size = New System.Drawing.Size(440, 294)
        Me.lblctlBlockVotingProbe1.TabIndex = 17
        Me.lblctlBlockVotingProbe1.Text = "ctlBlockVotingProbe1"
        Me.lblctlBlockVotingProbe1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockVotingProbe1.Visible = False
        '
        'lblctlBlockARM2R2Probe1
        '
        Me.lblctlBlockARM2R2Probe1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlBlockARM2R2Probe1.Location = New System.Drawing.Point(0, 294)
        Me.lblctlBlockARM2R2Probe1.Name = "lblctlBlockARM2R2Probe1"
        Me.lblctlBlockARM2R2Probe1.Size = New System.Drawing.Size(440, 136)
        Me.lblctlBlockARM2R2Probe1.TabIndex = 18
        Me.lblctlBlockARM2R2Probe1.Text = "ctlBlockARM2R2Probe1"
        Me.lblctlBlockARM2R2Probe1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockARM2R2Probe1.Visible = False
        '
        'frmBlockClassicARM2R2Probe
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(440, 466)
        Me.Controls.Add(Me.lblctlBlockARM2R2Probe1)
        Me.Controls.Add(Me.lblctlBlockVotingProbe1)
        Me.Controls.Add(Me.cmdOK)
        Me.MinimumSize = New System.Drawing.Size(448, 500)
        Me.Name = "frmBlockClassicARM2R2Probe"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Arm2 R2 Vote Probe"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents ctlBlockVotingProbe1 As New VTVotingEngine110.ctlBlockVotingProbe
    Private WithEvents ctlBlockARM2R2Probe1 As New VTVotingEngine110.ctlBlockARM2R2Probe
End Class
