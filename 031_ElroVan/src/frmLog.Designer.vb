<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtLog = New System.Windows.Forms.TextBox
        Me.chkRaw = New System.Windows.Forms.CheckBox
        Me.chkHeartBeat = New System.Windows.Forms.CheckBox
        Me.chkSend = New System.Windows.Forms.CheckBox
        Me.chkReceived = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'txtLog
        '
        Me.txtLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLog.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLog.Location = New System.Drawing.Point(12, 28)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(965, 313)
        Me.txtLog.TabIndex = 1
        Me.txtLog.WordWrap = False
        '
        'chkRaw
        '
        Me.chkRaw.AutoSize = True
        Me.chkRaw.Location = New System.Drawing.Point(14, 5)
        Me.chkRaw.Name = "chkRaw"
        Me.chkRaw.Size = New System.Drawing.Size(87, 17)
        Me.chkRaw.TabIndex = 2
        Me.chkRaw.Text = "Raw Fix Msg"
        Me.chkRaw.UseVisualStyleBackColor = True
        '
        'chkHeartBeat
        '
        Me.chkHeartBeat.AutoSize = True
        Me.chkHeartBeat.Checked = True
        Me.chkHeartBeat.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkHeartBeat.Location = New System.Drawing.Point(124, 5)
        Me.chkHeartBeat.Name = "chkHeartBeat"
        Me.chkHeartBeat.Size = New System.Drawing.Size(73, 17)
        Me.chkHeartBeat.TabIndex = 3
        Me.chkHeartBeat.Text = "Heartbeat"
        Me.chkHeartBeat.UseVisualStyleBackColor = True
        '
        'chkSend
        '
        Me.chkSend.AutoSize = True
        Me.chkSend.Checked = True
        Me.chkSend.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSend.Location = New System.Drawing.Point(231, 5)
        Me.chkSend.Name = "chkSend"
        Me.chkSend.Size = New System.Drawing.Size(56, 17)
        Me.chkSend.TabIndex = 4
        Me.chkSend.Text = "SEND"
        Me.chkSend.UseVisualStyleBackColor = True
        '
        'chkReceived
        '
        Me.chkReceived.AutoSize = True
        Me.chkReceived.Checked = True
        Me.chkReceived.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkReceived.Location = New System.Drawing.Point(317, 5)
        Me.chkReceived.Name = "chkReceived"
        Me.chkReceived.Size = New System.Drawing.Size(56, 17)
        Me.chkReceived.TabIndex = 5
        Me.chkReceived.Text = "RCVD"
        Me.chkReceived.UseVisualStyleBackColor = True
        '
        'frmLog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(983, 353)
        Me.Controls.Add(Me.chkReceived)
        Me.Controls.Add(Me.chkSend)
        Me.Controls.Add(Me.chkHeartBeat)
        Me.Controls.Add(Me.chkRaw)
        Me.Controls.Add(Me.txtLog)
        Me.Name = "frmLog"
        Me.Text = "frmLog"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents chkRaw As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeartBeat As System.Windows.Forms.CheckBox
    Friend WithEvents chkSend As System.Windows.Forms.CheckBox
    Friend WithEvents chkReceived As System.Windows.Forms.CheckBox
End Class
