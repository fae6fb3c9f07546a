<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmThrottleEquitySettings
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
		MyBase.Dispose(disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents chkMinShortPrice As System.Windows.Forms.CheckBox
	Friend WithEvents chkMaxBidAskSpread As System.Windows.Forms.CheckBox
	Friend WithEvents txtMaxBidAskSpread As System.Windows.Forms.TextBox
    Friend WithEvents chkTradeInIncrements As System.Windows.Forms.CheckBox
	Friend WithEvents txtTradeInIncrements As System.Windows.Forms.TextBox
	Friend WithEvents chkAllowOddLots As System.Windows.Forms.CheckBox
    Friend WithEvents lblShares As System.Windows.Forms.Label
    Friend WithEvents lblDollar As System.Windows.Forms.Label
    Friend WithEvents chkMaxSharesPerTrade As System.Windows.Forms.CheckBox
    Friend WithEvents txtMaxSharesPerTrade As System.Windows.Forms.TextBox
    Friend WithEvents fraEquityTrades As System.Windows.Forms.GroupBox
	Friend WithEvents fraChoke As System.Windows.Forms.GroupBox
    Friend WithEvents lblChokeType As System.Windows.Forms.Label
	Friend WithEvents optFixedChoke As System.Windows.Forms.RadioButton
	Friend WithEvents optTrailingChoke As System.Windows.Forms.RadioButton
	Friend WithEvents optPercent As System.Windows.Forms.RadioButton
	Friend WithEvents optPoints As System.Windows.Forms.RadioButton
    Friend WithEvents lblChokeUnit As System.Windows.Forms.Label
    Friend WithEvents panType As System.Windows.Forms.Panel
	Friend WithEvents optBarClose As System.Windows.Forms.RadioButton
	Friend WithEvents optTick As System.Windows.Forms.RadioButton
	Friend WithEvents lblUpdate As System.Windows.Forms.Label
	Friend WithEvents panUpdate As System.Windows.Forms.Panel
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtUpdateInterval As System.Windows.Forms.TextBox
    Friend WithEvents optUpdatEndOfBar As System.Windows.Forms.RadioButton
    Friend WithEvents optUpdateSeconds As System.Windows.Forms.RadioButton
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cmdSave = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.txtMinShortPrice = New System.Windows.Forms.TextBox
        Me.chkMinShortPrice = New System.Windows.Forms.CheckBox
        Me.chkMaxBidAskSpread = New System.Windows.Forms.CheckBox
        Me.txtMaxBidAskSpread = New System.Windows.Forms.TextBox
        Me.chkTradeInIncrements = New System.Windows.Forms.CheckBox
        Me.txtTradeInIncrements = New System.Windows.Forms.TextBox
        Me.chkAllowOddLots = New System.Windows.Forms.CheckBox
        Me.lblShares = New System.Windows.Forms.Label
        Me.lblDollar = New System.Windows.Forms.Label
        Me.chkMaxSharesPerTrade = New System.Windows.Forms.CheckBox
        Me.txtMaxSharesPerTrade = New System.Windows.Forms.TextBox
        Me.fraEquityTrades = New System.Windows.Forms.GroupBox
        Me.fraChoke = New System.Windows.Forms.GroupBox
        Me.panUpdate = New System.Windows.Forms.Panel
        Me.optBarClose = New System.Windows.Forms.RadioButton
        Me.optTick = New System.Windows.Forms.RadioButton
        Me.lblUpdate = New System.Windows.Forms.Label
        Me.panType = New System.Windows.Forms.Panel
        Me.optTrailingChoke = New System.Windows.Forms.RadioButton
        Me.optFixedChoke = New System.Windows.Forms.RadioButton
        Me.optPercent = New System.Windows.Forms.RadioButton
        Me.optPoints = New System.Windows.Forms.RadioButton
        Me.lblChokeUnit = New System.Windows.Forms.Label
        Me.lblChokeType = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtUpdateInterval = New System.Windows.Forms.TextBox
        Me.optUpdatEndOfBar = New System.Windows.Forms.RadioButton
        Me.optUpdateSeconds = New System.Windows.Forms.RadioButton
        Me.fraEquityTrades.SuspendLayout()
        Me.fraChoke.SuspendLayout()
        Me.panUpdate.SuspendLayout()
        Me.panType.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.cmdSave.Location = New System.Drawing.Point(185, 255)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(64, 24)
        Me.cmdSave.TabIndex = 13
        Me.cmdSave.Text = "&Save"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.cmdCancel.Location = New System.Drawing.Point(115, 255)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "&Cancel"
        '
        'txtMinShortPrice
        '
        Me.txtMinShortPrice.Location = New System.Drawing.Point(154, 17)
        Me.txtMinShortPrice.MaxLength = 10
        Me.txtMinShortPrice.Name = "txtMinShortPrice"
        Me.txtMinShortPrice.Size = New System.Drawing.Size(54, 20)
        Me.txtMinShortPrice.TabIndex = 15
        Me.txtMinShortPrice.Text = "50"
        Me.txtMinShortPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkMinShortPrice
        '
        Me.chkMinShortPrice.AutoSize = True
        Me.chkMinShortPrice.Location = New System.Drawing.Point(6, 19)
        Me.chkMinShortPrice.Name = "chkMinShortPrice"
        Me.chkMinShortPrice.Size = New System.Drawing.Size(125, 17)
        Me.chkMinShortPrice.TabIndex = 16
        Me.chkMinShortPrice.Text = "Minimum Short Price:"
        Me.chkMinShortPrice.UseVisualStyleBackColor = True
        '
        'chkMaxBidAskSpread
        '
        Me.chkMaxBidAskSpread.AutoSize = True
        Me.chkMaxBidAskSpread.Location = New System.Drawing.Point(6, 42)
        Me.chkMaxBidAskSpread.Name = "chkMaxBidAskSpread"
        Me.chkMaxBidAskSpread.Size = New System.Drawing.Size(149, 17)
        Me.chkMaxBidAskSpread.TabIndex = 18
        Me.chkMaxBidAskSpread.Text = "Maximum Bid-Ask Spread:"
        Me.chkMaxBidAskSpread.UseVisualStyleBackColor = True
        '
        'txtMaxBidAskSpread
        '
        Me.txtMaxBidAskSpread.Location = New System.Drawing.Point(154, 40)
        Me.txtMaxBidAskSpread.MaxLength = 10
        Me.txtMaxBidAskSpread.Name = "txtMaxBidAskSpread"
        Me.txtMaxBidAskSpread.Size = New System.Drawing.Size(54, 20)
        Me.txtMaxBidAskSpread.TabIndex = 17
        Me.txtMaxBidAskSpread.Text = "50"
        Me.txtMaxBidAskSpread.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkTradeInIncrements
        '
        Me.chkTradeInIncrements.AutoSize = True
        Me.chkTradeInIncrements.Location = New System.Drawing.Point(6, 88)
        Me.chkTradeInIncrements.Name = "chkTradeInIncrements"
        Me.chkTradeInIncrements.Size = New System.Drawing.Size(135, 17)
        Me.chkTradeInIncrements.TabIndex = 20
        Me.chkTradeInIncrements.Text = "Trade in Increments of:"
        Me.chkTradeInIncrements.UseVisualStyleBackColor = True
        '
        'txtTradeInIncrements
        '
        Me.txtTradeInIncrements.Location = New System.Drawing.Point(154, 86)
        Me.txtTradeInIncrements.MaxLength = 10
        Me.txtTradeInIncrements.Name = "txtTradeInIncrements"
        Me.txtTradeInIncrements.Size = New System.Drawing.Size(54, 20)
        Me.txtTradeInIncrements.TabIndex = 19
        Me.txtTradeInIncrements.Text = "50"
        Me.txtTradeInIncrements.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkAllowOddLots
        '
        Me.chkAllowOddLots.AutoSize = True
        Me.chkAllowOddLots.Location = New System.Drawing.Point(26, 111)
        Me.chkAllowOddLots.Name = "chkAllowOddLots"
        Me.chkAllowOddLots.Size = New System.Drawing.Size(201, 17)
        Me.chkAllowOddLots.TabIndex = 22
        Me.chkAllowOddLots.Text = "Allow Odd Lots if Rounded Value is 0"
        Me.chkAllowOddLots.UseVisualStyleBackColor = True
        '
        'lblShares
        '
        Me.lblShares.AutoSize = True
        Me.lblShares.Location = New System.Drawing.Point(208, 90)
        Me.lblShares.Name = "lblShares"
        Me.lblShares.Size = New System.Drawing.Size(40, 13)
        Me.lblShares.TabIndex = 23
        Me.lblShares.Text = "Shares"
        '
        'lblDollar
        '
        Me.lblDollar.AutoSize = True
        Me.lblDollar.Location = New System.Drawing.Point(140, 21)
        Me.lblDollar.Name = "lblDollar"
        Me.lblDollar.Size = New System.Drawing.Size(13, 13)
        Me.lblDollar.TabIndex = 25
        Me.lblDollar.Text = "$"
        '
        'chkMaxSharesPerTrade
        '
        Me.chkMaxSharesPerTrade.AutoSize = True
        Me.chkMaxSharesPerTrade.Location = New System.Drawing.Point(6, 65)
        Me.chkMaxSharesPerTrade.Name = "chkMaxSharesPerTrade"
        Me.chkMaxSharesPerTrade.Size = New System.Drawing.Size(142, 17)
        Me.chkMaxSharesPerTrade.TabIndex = 27
        Me.chkMaxSharesPerTrade.Text = "Maximum Shares/Trade:"
        Me.chkMaxSharesPerTrade.UseVisualStyleBackColor = True
        '
        'txtMaxSharesPerTrade
        '
        Me.txtMaxSharesPerTrade.Location = New System.Drawing.Point(154, 63)
        Me.txtMaxSharesPerTrade.MaxLength = 10
        Me.txtMaxSharesPerTrade.Name = "txtMaxSharesPerTrade"
        Me.txtMaxSharesPerTrade.Size = New System.Drawing.Size(54, 20)
        Me.txtMaxSharesPerTrade.TabIndex = 26
        Me.txtMaxSharesPerTrade.Text = "100"
        Me.txtMaxSharesPerTrade.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'fraEquityTrades
        '
        Me.fraEquityTrades.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraEquityTrades.Controls.Add(Me.chkMinShortPrice)
        Me.fraEquityTrades.Controls.Add(Me.chkMaxSharesPerTrade)
        Me.fraEquityTrades.Controls.Add(Me.txtMinShortPrice)
        Me.fraEquityTrades.Controls.Add(Me.txtMaxSharesPerTrade)
        Me.fraEquityTrades.Controls.Add(Me.txtMaxBidAskSpread)
        Me.fraEquityTrades.Controls.Add(Me.lblDollar)
        Me.fraEquityTrades.Controls.Add(Me.chkMaxBidAskSpread)
        Me.fraEquityTrades.Controls.Add(Me.lblShares)
        Me.fraEquityTrades.Controls.Add(Me.txtTradeInIncrements)
        Me.fraEquityTrades.Controls.Add(Me.chkAllowOddLots)
        Me.fraEquityTrades.Controls.Add(Me.chkTradeInIncrements)
        Me.fraEquityTrades.Location = New System.Drawing.Point(2, 38)
        Me.fraEquityTrades.Name = "fraEquityTrades"
        Me.fraEquityTrades.Size = New System.Drawing.Size(251, 134)
        Me.fraEquityTrades.TabIndex = 28
        Me.fraEquityTrades.TabStop = False
        Me.fraEquityTrades.Text = "Equity Trades"
        '
        'fraChoke
        '
        Me.fraChoke.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraChoke.Controls.Add(Me.panUpdate)
        Me.fraChoke.Controls.Add(Me.lblUpdate)
        Me.fraChoke.Controls.Add(Me.panType)
        Me.fraChoke.Controls.Add(Me.optPercent)
        Me.fraChoke.Controls.Add(Me.optPoints)
        Me.fraChoke.Controls.Add(Me.lblChokeUnit)
        Me.fraChoke.Controls.Add(Me.lblChokeType)
        Me.fraChoke.Location = New System.Drawing.Point(2, 172)
        Me.fraChoke.Name = "fraChoke"
        Me.fraChoke.Size = New System.Drawing.Size(251, 79)
        Me.fraChoke.TabIndex = 29
        Me.fraChoke.TabStop = False
        Me.fraChoke.Text = "Choke"
        '
        'panUpdate
        '
        Me.panUpdate.Controls.Add(Me.optBarClose)
        Me.panUpdate.Controls.Add(Me.optTick)
        Me.panUpdate.Location = New System.Drawing.Point(45, 36)
        Me.panUpdate.Name = "panUpdate"
        Me.panUpdate.Size = New System.Drawing.Size(200, 19)
        Me.panUpdate.TabIndex = 32
        '
        'optBarClose
        '
        Me.optBarClose.AutoSize = True
        Me.optBarClose.Location = New System.Drawing.Point(84, -1)
        Me.optBarClose.Name = "optBarClose"
        Me.optBarClose.Size = New System.Drawing.Size(70, 17)
        Me.optBarClose.TabIndex = 30
        Me.optBarClose.Text = "Bar Close"
        Me.optBarClose.UseVisualStyleBackColor = True
        '
        'optTick
        '
        Me.optTick.AutoSize = True
        Me.optTick.Checked = True
        Me.optTick.Location = New System.Drawing.Point(3, 0)
        Me.optTick.Name = "optTick"
        Me.optTick.Size = New System.Drawing.Size(72, 17)
        Me.optTick.TabIndex = 31
        Me.optTick.TabStop = True
        Me.optTick.Text = "High\Low"
        Me.optTick.UseVisualStyleBackColor = True
        '
        'lblUpdate
        '
        Me.lblUpdate.AutoSize = True
        Me.lblUpdate.Location = New System.Drawing.Point(5, 37)
        Me.lblUpdate.Name = "lblUpdate"
        Me.lblUpdate.Size = New System.Drawing.Size(45, 13)
        Me.lblUpdate.TabIndex = 29
        Me.lblUpdate.Text = "Update:"
        '
        'panType
        '
        Me.panType.Controls.Add(Me.optTrailingChoke)
        Me.panType.Controls.Add(Me.optFixedChoke)
        Me.panType.Location = New System.Drawing.Point(45, 10)
        Me.panType.Name = "panType"
        Me.panType.Size = New System.Drawing.Size(203, 23)
        Me.panType.TabIndex = 28
        '
        'optTrailingChoke
        '
        Me.optTrailingChoke.AutoSize = True
        Me.optTrailingChoke.Location = New System.Drawing.Point(84, 5)
        Me.optTrailingChoke.Name = "optTrailingChoke"
        Me.optTrailingChoke.Size = New System.Drawing.Size(120, 17)
        Me.optTrailingChoke.TabIndex = 6
        Me.optTrailingChoke.Text = "Simple Trailing Profit"
        Me.optTrailingChoke.UseVisualStyleBackColor = True
        '
        'optFixedChoke
        '
        Me.optFixedChoke.AutoSize = True
        Me.optFixedChoke.Checked = True
        Me.optFixedChoke.Location = New System.Drawing.Point(3, 5)
        Me.optFixedChoke.Name = "optFixedChoke"
        Me.optFixedChoke.Size = New System.Drawing.Size(75, 17)
        Me.optFixedChoke.TabIndex = 5
        Me.optFixedChoke.TabStop = True
        Me.optFixedChoke.Text = "Fixed Loss"
        Me.optFixedChoke.UseVisualStyleBackColor = True
        '
        'optPercent
        '
        Me.optPercent.AutoSize = True
        Me.optPercent.Checked = True
        Me.optPercent.Location = New System.Drawing.Point(48, 55)
        Me.optPercent.Name = "optPercent"
        Me.optPercent.Size = New System.Drawing.Size(33, 17)
        Me.optPercent.TabIndex = 26
        Me.optPercent.TabStop = True
        Me.optPercent.Text = "%"
        Me.optPercent.UseVisualStyleBackColor = True
        '
        'optPoints
        '
        Me.optPoints.AutoSize = True
        Me.optPoints.Location = New System.Drawing.Point(129, 55)
        Me.optPoints.Name = "optPoints"
        Me.optPoints.Size = New System.Drawing.Size(54, 17)
        Me.optPoints.TabIndex = 27
        Me.optPoints.Text = "Points"
        Me.optPoints.UseVisualStyleBackColor = True
        '
        'lblChokeUnit
        '
        Me.lblChokeUnit.AutoSize = True
        Me.lblChokeUnit.Location = New System.Drawing.Point(5, 57)
        Me.lblChokeUnit.Name = "lblChokeUnit"
        Me.lblChokeUnit.Size = New System.Drawing.Size(29, 13)
        Me.lblChokeUnit.TabIndex = 25
        Me.lblChokeUnit.Text = "Unit:"
        '
        'lblChokeType
        '
        Me.lblChokeType.AutoSize = True
        Me.lblChokeType.Location = New System.Drawing.Point(5, 17)
        Me.lblChokeType.Name = "lblChokeType"
        Me.lblChokeType.Size = New System.Drawing.Size(34, 13)
        Me.lblChokeType.TabIndex = 24
        Me.lblChokeType.Text = "Type:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtUpdateInterval)
        Me.GroupBox1.Controls.Add(Me.optUpdatEndOfBar)
        Me.GroupBox1.Controls.Add(Me.optUpdateSeconds)
        Me.GroupBox1.Location = New System.Drawing.Point(2, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(251, 36)
        Me.GroupBox1.TabIndex = 30
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Update Interval"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(196, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(49, 13)
        Me.Label1.TabIndex = 29
        Me.Label1.Text = "Seconds"
        '
        'txtUpdateInterval
        '
        Me.txtUpdateInterval.Location = New System.Drawing.Point(154, 14)
        Me.txtUpdateInterval.MaxLength = 10
        Me.txtUpdateInterval.Name = "txtUpdateInterval"
        Me.txtUpdateInterval.Size = New System.Drawing.Size(36, 20)
        Me.txtUpdateInterval.TabIndex = 28
        Me.txtUpdateInterval.Text = "5"
        Me.txtUpdateInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'optUpdatEndOfBar
        '
        Me.optUpdatEndOfBar.AutoSize = True
        Me.optUpdatEndOfBar.Location = New System.Drawing.Point(8, 14)
        Me.optUpdatEndOfBar.Name = "optUpdatEndOfBar"
        Me.optUpdatEndOfBar.Size = New System.Drawing.Size(75, 17)
        Me.optUpdatEndOfBar.TabIndex = 26
        Me.optUpdatEndOfBar.Text = "End of Bar"
        Me.optUpdatEndOfBar.UseVisualStyleBackColor = True
        '
        'optUpdateSeconds
        '
        Me.optUpdateSeconds.AutoSize = True
        Me.optUpdateSeconds.Checked = True
        Me.optUpdateSeconds.Location = New System.Drawing.Point(101, 14)
        Me.optUpdateSeconds.Name = "optUpdateSeconds"
        Me.optUpdateSeconds.Size = New System.Drawing.Size(52, 17)
        Me.optUpdateSeconds.TabIndex = 27
        Me.optUpdateSeconds.TabStop = True
        Me.optUpdateSeconds.Text = "Every"
        Me.optUpdateSeconds.UseVisualStyleBackColor = True
        '
        'frmThrottleEquitySettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(253, 282)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.fraChoke)
        Me.Controls.Add(Me.fraEquityTrades)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSave)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmThrottleEquitySettings"
        Me.Text = "Throttle Settings"
        Me.TopMost = True
        Me.fraEquityTrades.ResumeLayout(False)
        Me.fraEquityTrades.PerformLayout()
        Me.fraChoke.ResumeLayout(False)
        Me.fraChoke.PerformLayout()
        Me.panUpdate.ResumeLayout(False)
        Me.panUpdate.PerformLayout()
        Me.panType.ResumeLayout(False)
        Me.panType.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
#End Region
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents txtMinShortPrice As System.Windows.Forms.TextBox
	Friend WithEvents cmdSave As System.Windows.Forms.Button
End Class
