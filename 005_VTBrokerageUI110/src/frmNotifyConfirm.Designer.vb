Partial Class frmNotifyConfirm
    Inherits ZenveLor.frmBase

#Region " Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents lblctlNotificationConfirmation As System.Windows.Forms.Label
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.lblctlNotificationConfirmation = New System.Windows.Forms.Label
        Me.cmdClose = New System.Windows.Forms.Button
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'lblctlNotificationConfirmation
        '
        Me.lblctlNotificationConfirmation.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblctlNotificationConfirmation.Location = New System.Drawing.Point(4, 4)
        Me.lblctlNotificationConfirmation.Name = "lblctlNotificationConfirmation"
        Me.lblctlNotificationConfirmation.Size = New System.Drawing.Size(715, 268)
        Me.lblctlNotificationConfirmation.TabIndex = 0
        Me.lblctlNotificationConfirmation.Text = "lblctlNotificationConfirmation"
        Me.lblctlNotificationConfirmation.Visible = False
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(654, 276)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 24)
        Me.cmdClose.TabIndex = 4
        Me.cmdClose.Text = "Close"
        '
        'frmNotifyConfirm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(722, 304)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.lblctlNotificationConfirmation)
        Me.MinimumSize = New System.Drawing.Size(730, 338)
        Me.Name = "frmNotifyConfirm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Current Order Confirmations"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
