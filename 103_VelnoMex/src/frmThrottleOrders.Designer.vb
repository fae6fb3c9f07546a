<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmThrottleOrders
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblctlThrottleOrders1 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblctlThrottleOrders1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblctlThrottleOrders1
        '
        Me.lblctlThrottleOrders1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlThrottleOrders1.Location = New System.Drawing.Point(4, 4)
        Me.lblctlThrottleOrders1.Name = "lblctlThrottleOrders1"
        Me.lblctlThrottleOrders1.Size = New System.Drawing.Size(453, 262)
        Me.lblctlThrottleOrders1.TabIndex = 2
        Me.lblctlThrottleOrders1.Text = "ctlThrottleOrders1"
        Me.lblctlThrottleOrders1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblctlThrottleOrders1.Visible = False
        '
        'frmThrottleOrders
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(461, 265)
        Me.Controls.Add(Me.lblctlThrottleOrders1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmThrottleOrders"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "PrivoTra Trades"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

End Class
