<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBlockClassicConfirmationProbe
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

    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblctlBlockConfirmationProbe1 As System.Windows.Forms.Label
    Private ctlBlockConfirmationProbe1 As New ctlBlockConfirmationProbe


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblctlBlockConfirmationProbe1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(408, 312)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 10
        Me.cmdOK.Text = "&OK"
        '
        'lblctlBlockConfirmationProbe1
        '
        Me.lblctlBlockConfirmationProbe1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlBlockConfirmationProbe1.Location = New System.Drawing.Point(0, 0)
        Me.lblctlBlockConfirmationProbe1.Name = "lblctlBlockConfirmationProbe1"
        Me.lblctlBlockConfirmationProbe1.Size = New System.Drawing.Size(480, 304)
        Me.lblctlBlockConfirmationProbe1.TabIndex = 12
        Me.lblctlBlockConfirmationProbe1.Text = "ctlBlockConfirmationProbe1"
        Me.lblctlBlockConfirmationProbe1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlBlockConfirmationProbe1.Visible = False
        '
        'frmBlockClassicConfirmationProbe
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(480, 342)
        Me.Controls.Add(Me.lblctlBlockConfirmationProbe1)
        Me.Controls.Add(Me.cmdOK)
        Me.MinimumSize = New System.Drawing.Size(488, 376)
        Me.Name = "frmBlockClassicConfirmationProbe"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Confirmation Vote Probe"
        Me.ResumeLayout(False)

    End Sub

End Class
