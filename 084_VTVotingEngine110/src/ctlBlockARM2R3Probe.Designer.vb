<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlBlockARM2R3Probe
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents fraArm2R3 As System.Windows.Forms.GroupBox
    Friend WithEvents picARM2R3 As System.Windows.Forms.PictureBox
    Friend WithEvents lblArm2R3 As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraArm2R3 = New System.Windows.Forms.GroupBox
        Me.picARM2R3 = New System.Windows.Forms.PictureBox
        Me.lblArm2R3 = New System.Windows.Forms.Label
        Me.fraArm2R3.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraArm2R3
        '
        Me.fraArm2R3.Controls.Add(Me.picARM2R3)
        Me.fraArm2R3.Controls.Add(Me.lblArm2R3)
        Me.fraArm2R3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fraArm2R3.Location = New System.Drawing.Point(0, 0)
        Me.fraArm2R3.Name = "fraArm2R3"
        Me.fraArm2R3.Size = New System.Drawing.Size(304, 104)
        Me.fraArm2R3.TabIndex = 1
        Me.fraArm2R3.TabStop = False
        Me.fraArm2R3.Text = "Arm2 R3"
        '
        'picARM2R3
        '
        Me.picARM2R3.Location = New System.Drawing.Point(16, 32)
        Me.picARM2R3.Name = "picARM2R3"
        Me.picARM2R3.Size = New System.Drawing.Size(16, 16)
        Me.picARM2R3.TabIndex = 18
        Me.picARM2R3.TabStop = False
        '
        'lblArm2R3
        '
        Me.lblArm2R3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblArm2R3.Location = New System.Drawing.Point(40, 24)
        Me.lblArm2R3.Name = "lblArm2R3"
        Me.lblArm2R3.Size = New System.Drawing.Size(248, 72)
        Me.lblArm2R3.TabIndex = 0
        Me.lblArm2R3.Text = "Text about ARM2R3 goes here."
        '
        'ctlBlockARM2R3Probe
        '
        Me.Controls.Add(Me.fraArm2R3)
        Me.Name = "ctlBlockARM2R3Probe"
        Me.Size = New System.Drawing.Size(304, 104)
        Me.fraArm2R3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
