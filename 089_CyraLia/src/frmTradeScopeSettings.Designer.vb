<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTradeScopeSettings
    Inherits ZenveLor.frmBase
    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblctlTradeScopeSettings As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lblctlTradeScopeSettings = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(322, 272)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 5
        Me.cmdOK.Text = "&OK"
        '
        'lblctlTradeScopeSettings
        '
        Me.lblctlTradeScopeSettings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlTradeScopeSettings.Location = New System.Drawing.Point(2, 4)
        Me.lblctlTradeScopeSettings.Name = "lblctlTradeScopeSettings"
        Me.lblctlTradeScopeSettings.Size = New System.Drawing.Size(385, 265)
        Me.lblctlTradeScopeSettings.TabIndex = 60
        Me.lblctlTradeScopeSettings.Text = "lblctlTradeScopeSettings"
        Me.lblctlTradeScopeSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlTradeScopeSettings.Visible = False
        '
        'frmTradeScopeSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(394, 302)
        Me.Controls.Add(Me.lblctlTradeScopeSettings)
        Me.Controls.Add(Me.cmdOK)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(410, 340)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(410, 340)
        Me.Name = "frmTradeScopeSettings"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "TradeScope Settings"
        Me.ResumeLayout(False)

    End Sub
End Class
