<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmThrottleAutoTradeSettings
    Inherits ZenveLor.frmBase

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
        Me.txtNumMinutesBefore = New System.Windows.Forms.TextBox()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblbefore = New System.Windows.Forms.Label()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.optAfterMarketClose = New System.Windows.Forms.RadioButton()
        Me.optBeforeMarketOpen = New System.Windows.Forms.RadioButton()
        Me.lblAfter = New System.Windows.Forms.Label()
        Me.txtNumMinutesAfter = New System.Windows.Forms.TextBox()
        Me.lblWarning = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cmbDefaultOrderTIF = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbDefaultOrderTypes = New System.Windows.Forms.ComboBox()
        Me.lblDefaultOrderType = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dtEndTime = New System.Windows.Forms.DateTimePicker()
        Me.dtStartTime = New System.Windows.Forms.DateTimePicker()
        Me.chkCloseRTTrades = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtNumMinutesBefore
        '
        Me.txtNumMinutesBefore.Location = New System.Drawing.Point(39, 59)
        Me.txtNumMinutesBefore.MaxLength = 4
        Me.txtNumMinutesBefore.Name = "txtNumMinutesBefore"
        Me.txtNumMinutesBefore.Size = New System.Drawing.Size(55, 20)
        Me.txtNumMinutesBefore.TabIndex = 0
        '
        'lblCaption
        '
        Me.lblCaption.AutoSize = True
        Me.lblCaption.Location = New System.Drawing.Point(16, 16)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(78, 13)
        Me.lblCaption.TabIndex = 1
        Me.lblCaption.Text = "Submit Trades:"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(209, 284)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(65, 23)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'lblbefore
        '
        Me.lblbefore.AutoSize = True
        Me.lblbefore.Location = New System.Drawing.Point(115, 62)
        Me.lblbefore.Name = "lblbefore"
        Me.lblbefore.Size = New System.Drawing.Size(141, 13)
        Me.lblbefore.TabIndex = 3
        Me.lblbefore.Text = "minutes before market open."
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(138, 284)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(65, 23)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'optAfterMarketClose
        '
        Me.optAfterMarketClose.AutoSize = True
        Me.optAfterMarketClose.Location = New System.Drawing.Point(19, 35)
        Me.optAfterMarketClose.Name = "optAfterMarketClose"
        Me.optAfterMarketClose.Size = New System.Drawing.Size(14, 13)
        Me.optAfterMarketClose.TabIndex = 5
        Me.optAfterMarketClose.TabStop = True
        Me.optAfterMarketClose.UseVisualStyleBackColor = True
        '
        'optBeforeMarketOpen
        '
        Me.optBeforeMarketOpen.AutoSize = True
        Me.optBeforeMarketOpen.Location = New System.Drawing.Point(19, 62)
        Me.optBeforeMarketOpen.Name = "optBeforeMarketOpen"
        Me.optBeforeMarketOpen.Size = New System.Drawing.Size(14, 13)
        Me.optBeforeMarketOpen.TabIndex = 6
        Me.optBeforeMarketOpen.TabStop = True
        Me.optBeforeMarketOpen.UseVisualStyleBackColor = True
        '
        'lblAfter
        '
        Me.lblAfter.AutoSize = True
        Me.lblAfter.Location = New System.Drawing.Point(115, 35)
        Me.lblAfter.Name = "lblAfter"
        Me.lblAfter.Size = New System.Drawing.Size(133, 13)
        Me.lblAfter.TabIndex = 8
        Me.lblAfter.Text = "minutes after market close."
        '
        'txtNumMinutesAfter
        '
        Me.txtNumMinutesAfter.Location = New System.Drawing.Point(39, 32)
        Me.txtNumMinutesAfter.MaxLength = 4
        Me.txtNumMinutesAfter.Name = "txtNumMinutesAfter"
        Me.txtNumMinutesAfter.Size = New System.Drawing.Size(55, 20)
        Me.txtNumMinutesAfter.TabIndex = 7
        '
        'lblWarning
        '
        Me.lblWarning.AutoSize = True
        Me.lblWarning.Location = New System.Drawing.Point(16, 87)
        Me.lblWarning.Name = "lblWarning"
        Me.lblWarning.Size = New System.Drawing.Size(101, 13)
        Me.lblWarning.TabIndex = 9
        Me.lblWarning.Text = "Data Validation msg"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblCaption)
        Me.GroupBox1.Controls.Add(Me.lblWarning)
        Me.GroupBox1.Controls.Add(Me.txtNumMinutesBefore)
        Me.GroupBox1.Controls.Add(Me.lblAfter)
        Me.GroupBox1.Controls.Add(Me.lblbefore)
        Me.GroupBox1.Controls.Add(Me.txtNumMinutesAfter)
        Me.GroupBox1.Controls.Add(Me.optAfterMarketClose)
        Me.GroupBox1.Controls.Add(Me.optBeforeMarketOpen)
        Me.GroupBox1.Location = New System.Drawing.Point(1, 1)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(273, 104)
        Me.GroupBox1.TabIndex = 10
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "End-of-day: Auto Trade Settings"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmbDefaultOrderTIF)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.cmbDefaultOrderTypes)
        Me.GroupBox2.Controls.Add(Me.lblDefaultOrderType)
        Me.GroupBox2.Location = New System.Drawing.Point(1, 206)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(273, 65)
        Me.GroupBox2.TabIndex = 11
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Tradeplan: (None)"
        '
        'cmbDefaultOrderTIF
        '
        Me.cmbDefaultOrderTIF.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDefaultOrderTIF.Location = New System.Drawing.Point(134, 41)
        Me.cmbDefaultOrderTIF.Name = "cmbDefaultOrderTIF"
        Me.cmbDefaultOrderTIF.Size = New System.Drawing.Size(105, 21)
        Me.cmbDefaultOrderTIF.TabIndex = 38
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(11, 44)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 18)
        Me.Label1.TabIndex = 39
        Me.Label1.Text = "Order TIF:"
        '
        'cmbDefaultOrderTypes
        '
        Me.cmbDefaultOrderTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDefaultOrderTypes.Location = New System.Drawing.Point(134, 13)
        Me.cmbDefaultOrderTypes.Name = "cmbDefaultOrderTypes"
        Me.cmbDefaultOrderTypes.Size = New System.Drawing.Size(105, 21)
        Me.cmbDefaultOrderTypes.TabIndex = 36
        '
        'lblDefaultOrderType
        '
        Me.lblDefaultOrderType.Location = New System.Drawing.Point(11, 16)
        Me.lblDefaultOrderType.Name = "lblDefaultOrderType"
        Me.lblDefaultOrderType.Size = New System.Drawing.Size(120, 18)
        Me.lblDefaultOrderType.TabIndex = 37
        Me.lblDefaultOrderType.Text = "Order type:"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkCloseRTTrades)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.dtEndTime)
        Me.GroupBox3.Controls.Add(Me.dtStartTime)
        Me.GroupBox3.Location = New System.Drawing.Point(2, 108)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(272, 92)
        Me.GroupBox3.TabIndex = 12
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Real Time: Auto Trade Settings"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(15, 43)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(90, 18)
        Me.Label3.TabIndex = 39
        Me.Label3.Text = "End Time:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(15, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(90, 18)
        Me.Label2.TabIndex = 38
        Me.Label2.Text = "Start Time:"
        '
        'dtEndTime
        '
        Me.dtEndTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtEndTime.Location = New System.Drawing.Point(133, 43)
        Me.dtEndTime.Name = "dtEndTime"
        Me.dtEndTime.ShowUpDown = True
        Me.dtEndTime.Size = New System.Drawing.Size(105, 20)
        Me.dtEndTime.TabIndex = 1
        '
        'dtStartTime
        '
        Me.dtStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtStartTime.Location = New System.Drawing.Point(133, 19)
        Me.dtStartTime.Name = "dtStartTime"
        Me.dtStartTime.ShowUpDown = True
        Me.dtStartTime.Size = New System.Drawing.Size(105, 20)
        Me.dtStartTime.TabIndex = 0
        '
        'chkCloseRTTrades
        '
        Me.chkCloseRTTrades.AutoSize = True
        Me.chkCloseRTTrades.Location = New System.Drawing.Point(38, 66)
        Me.chkCloseRTTrades.Name = "chkCloseRTTrades"
        Me.chkCloseRTTrades.Size = New System.Drawing.Size(148, 17)
        Me.chkCloseRTTrades.TabIndex = 41
        Me.chkCloseRTTrades.Text = "Close Trades at End Time"
        Me.chkCloseRTTrades.UseVisualStyleBackColor = True
        '
        'frmThrottleAutoTradeSettings
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(276, 310)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.MinimumSize = New System.Drawing.Size(284, 149)
        Me.Name = "frmThrottleAutoTradeSettings"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "frmThrottleAutoTradeSettings"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtNumMinutesBefore As System.Windows.Forms.TextBox
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblbefore As System.Windows.Forms.Label
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents optAfterMarketClose As System.Windows.Forms.RadioButton
    Friend WithEvents optBeforeMarketOpen As System.Windows.Forms.RadioButton
    Friend WithEvents lblAfter As System.Windows.Forms.Label
    Friend WithEvents txtNumMinutesAfter As System.Windows.Forms.TextBox
    Friend WithEvents lblWarning As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbDefaultOrderTIF As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbDefaultOrderTypes As System.Windows.Forms.ComboBox
    Friend WithEvents lblDefaultOrderType As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents dtStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents dtEndTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkCloseRTTrades As System.Windows.Forms.CheckBox
End Class
