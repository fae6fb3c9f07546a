Partial Class frmTradeThrottle
    Inherits VelnoMex.frmThrottleBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTradeThrottle))
        Me.trkTotalAllocation = New System.Windows.Forms.TrackBar()
        Me.trkLSRatio = New System.Windows.Forms.TrackBar()
        Me.lblTotalAllocation = New System.Windows.Forms.Label()
        Me.lblPerTradeAllocation = New System.Windows.Forms.Label()
        Me.chkAny = New System.Windows.Forms.CheckBox()
        Me.txtTotalAllocation = New System.Windows.Forms.TextBox()
        Me.chkFormingSignal = New System.Windows.Forms.CheckBox()
        Me.chkNewSignal = New System.Windows.Forms.CheckBox()
        Me.chkReinforcingSignal = New System.Windows.Forms.CheckBox()
        Me.chkInSignal = New System.Windows.Forms.CheckBox()
        Me.chkPattern = New System.Windows.Forms.CheckBox()
        Me.chkRequireSignal = New System.Windows.Forms.CheckBox()
        Me.chkRequirePattern = New System.Windows.Forms.CheckBox()
        Me.lblZeroMargin = New System.Windows.Forms.Label()
        Me.trkChoke = New System.Windows.Forms.TrackBar()
        Me.lblBars = New System.Windows.Forms.Label()
        Me.txtInBars = New System.Windows.Forms.TextBox()
        Me.lblLSRatio = New System.Windows.Forms.Label()
        Me.lblLSStatus = New System.Windows.Forms.Label()
        Me.lbl10 = New System.Windows.Forms.Label()
        Me.lbl11 = New System.Windows.Forms.Label()
        Me.lbl12 = New System.Windows.Forms.Label()
        Me.lbl13 = New System.Windows.Forms.Label()
        Me.lbl01 = New System.Windows.Forms.Label()
        Me.lbl31 = New System.Windows.Forms.Label()
        Me.lbl21 = New System.Windows.Forms.Label()
        Me.lblChoke = New System.Windows.Forms.Label()
        Me.lblDirection = New System.Windows.Forms.Label()
        Me.chkGroupConf = New System.Windows.Forms.CheckBox()
        Me.txtGroupSignals = New System.Windows.Forms.TextBox()
        Me.lblChokeType = New System.Windows.Forms.Label()
        Me.lblPercent3 = New System.Windows.Forms.Label()
        Me.lblPercent4 = New System.Windows.Forms.Label()
        Me.lblPercent5 = New System.Windows.Forms.Label()
        Me.lblMaxChoke = New System.Windows.Forms.Label()
        Me.lblMaxMargin = New System.Windows.Forms.Label()
        Me.lblMinChoke = New System.Windows.Forms.Label()
        Me.fraTradeThrottle = New System.Windows.Forms.GroupBox()
        Me.lblSettings = New System.Windows.Forms.Label()
        Me.fraRequire = New System.Windows.Forms.GroupBox()
        Me.fraAllowSignal = New System.Windows.Forms.GroupBox()
        Me.chkUsePriority = New System.Windows.Forms.CheckBox()
        Me.pnlInSignal = New System.Windows.Forms.Panel()
        Me.lblInSignal = New System.Windows.Forms.Label()
        Me.cmdUp = New System.Windows.Forms.Button()
        Me.pnlPattern = New System.Windows.Forms.Panel()
        Me.lblPatterns = New System.Windows.Forms.Label()
        Me.cmdDown = New System.Windows.Forms.Button()
        Me.pnlReinforcing = New System.Windows.Forms.Panel()
        Me.lblReinforcing = New System.Windows.Forms.Label()
        Me.pnlNew = New System.Windows.Forms.Panel()
        Me.lblNew = New System.Windows.Forms.Label()
        Me.pnlForming = New System.Windows.Forms.Panel()
        Me.lblForming = New System.Windows.Forms.Label()
        Me.cmdChoke = New System.Windows.Forms.Button()
        Me.cmdUseAvailableBP = New System.Windows.Forms.Button()
        Me.nudBPperTrade = New System.Windows.Forms.NumericUpDown()
        Me.lblctlThrottleOrders = New System.Windows.Forms.Label()
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblTradePlan = New System.Windows.Forms.Label()
        Me.cmbTradeplan = New System.Windows.Forms.ComboBox()
        Me.lblExpLS = New System.Windows.Forms.Label()
        Me.lblMargin = New System.Windows.Forms.Label()
        Me.ctlChoke = New VTTradeThrottle110.ctlThrottle()
        Me.ctlMargin = New VTTradeThrottle110.ctlThrottle()
        Me.ctlDirection = New VTTradeThrottle110.ctlThrottle()
        Me.cmdUpdate = New System.Windows.Forms.Button()
        Me.pnlTradeControls.SuspendLayout()
        CType(Me.trkTotalAllocation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trkLSRatio, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.trkChoke, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraTradeThrottle.SuspendLayout()
        Me.fraRequire.SuspendLayout()
        Me.fraAllowSignal.SuspendLayout()
        Me.pnlInSignal.SuspendLayout()
        Me.pnlPattern.SuspendLayout()
        Me.pnlReinforcing.SuspendLayout()
        Me.pnlNew.SuspendLayout()
        Me.pnlForming.SuspendLayout()
        CType(Me.nudBPperTrade, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdSave
        '
        Me.cmdSave.Location = New System.Drawing.Point(560, 661)
        '
        'lblOVWarningLabel
        '
        Me.lblOVWarningLabel.Location = New System.Drawing.Point(20, 667)
        '
        'lblWarnings
        '
        Me.lblWarnings.Location = New System.Drawing.Point(81, 667)
        Me.lblWarnings.Size = New System.Drawing.Size(301, 18)
        Me.lblWarnings.Text = "Interval bars needs to be a positive number."
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(642, 661)
        '
        'ctlThrottleSettings1
        '
        Me.ctlThrottleSettings1.Location = New System.Drawing.Point(13, 461)
        Me.ctlThrottleSettings1.Size = New System.Drawing.Size(704, 194)
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.Location = New System.Drawing.Point(480, 661)
        '
        'lblOVName
        '
        Me.lblOVName.Location = New System.Drawing.Point(10, 10)
        '
        'cmbName
        '
        Me.cmbName.Location = New System.Drawing.Point(113, 4)
        '
        'pnlTimeframe
        '
        Me.pnlTimeframe.Location = New System.Drawing.Point(110, 25)
        Me.pnlTimeframe.Size = New System.Drawing.Size(302, 84)
        '
        'lblMaxPercOfEquity
        '
        Me.lblMaxPercOfEquity.Location = New System.Drawing.Point(513, 573)
        '
        'txtMaxPercEquity
        '
        Me.txtMaxPercEquity.Location = New System.Drawing.Point(618, 570)
        '
        'ctlPrivoTraMarketStates1
        '
        Me.ctlPrivoTraMarketStates1.Location = New System.Drawing.Point(418, 119)
        Me.ctlPrivoTraMarketStates1.Size = New System.Drawing.Size(301, 340)
        '
        'lineSeparator
        '
        Me.lineSeparator.Location = New System.Drawing.Point(11, 110)
        Me.lineSeparator.Size = New System.Drawing.Size(1267, 1)
        '
        'cmdDebug
        '
        Me.cmdDebug.Location = New System.Drawing.Point(400, 661)
        '
        'lblOVSwitchingInterval
        '
        Me.lblOVSwitchingInterval.Location = New System.Drawing.Point(10, 34)
        '
        'chkEnableAutoSIM
        '
        Me.chkEnableAutoSIM.Location = New System.Drawing.Point(8, 66)
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(144, 3)
        '
        'cmdTrade
        '
        Me.cmdTrade.Location = New System.Drawing.Point(8, 3)
        '
        'chkEnableAutoTrade
        '
        Me.chkEnableAutoTrade.Location = New System.Drawing.Point(144, 66)
        '
        'lblMode
        '
        Me.lblMode.Location = New System.Drawing.Point(9, 37)
        '
        'pnlTradeControls
        '
        Me.pnlTradeControls.Location = New System.Drawing.Point(418, 1)
        Me.pnlTradeControls.Size = New System.Drawing.Size(299, 93)
        '
        'trkTotalAllocation
        '
        Me.trkTotalAllocation.AutoSize = False
        Me.trkTotalAllocation.Cursor = System.Windows.Forms.Cursors.Default
        Me.trkTotalAllocation.Location = New System.Drawing.Point(83, 71)
        Me.trkTotalAllocation.Maximum = 100
        Me.trkTotalAllocation.Name = "trkTotalAllocation"
        Me.trkTotalAllocation.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.trkTotalAllocation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.trkTotalAllocation.Size = New System.Drawing.Size(31, 195)
        Me.trkTotalAllocation.TabIndex = 8
        Me.trkTotalAllocation.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trkTotalAllocation.Value = 50
        '
        'trkLSRatio
        '
        Me.trkLSRatio.AutoSize = False
        Me.trkLSRatio.Cursor = System.Windows.Forms.Cursors.Default
        Me.trkLSRatio.LargeChange = 1
        Me.trkLSRatio.Location = New System.Drawing.Point(5, 73)
        Me.trkLSRatio.Maximum = 6
        Me.trkLSRatio.Name = "trkLSRatio"
        Me.trkLSRatio.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.trkLSRatio.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.trkLSRatio.Size = New System.Drawing.Size(40, 193)
        Me.trkLSRatio.TabIndex = 35
        Me.trkLSRatio.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trkLSRatio.Value = 3
        '
        'lblTotalAllocation
        '
        Me.lblTotalAllocation.AutoSize = True
        Me.lblTotalAllocation.Location = New System.Drawing.Point(78, 16)
        Me.lblTotalAllocation.Name = "lblTotalAllocation"
        Me.lblTotalAllocation.Size = New System.Drawing.Size(39, 13)
        Me.lblTotalAllocation.TabIndex = 0
        Me.lblTotalAllocation.Text = "Equity:"
        '
        'lblPerTradeAllocation
        '
        Me.lblPerTradeAllocation.AutoSize = True
        Me.lblPerTradeAllocation.Location = New System.Drawing.Point(246, 128)
        Me.lblPerTradeAllocation.Name = "lblPerTradeAllocation"
        Me.lblPerTradeAllocation.Size = New System.Drawing.Size(73, 13)
        Me.lblPerTradeAllocation.TabIndex = 2
        Me.lblPerTradeAllocation.Text = "% Eq / Trade:"
        '
        'chkAny
        '
        Me.chkAny.AutoSize = True
        Me.chkAny.Location = New System.Drawing.Point(9, 38)
        Me.chkAny.Name = "chkAny"
        Me.chkAny.Size = New System.Drawing.Size(44, 17)
        Me.chkAny.TabIndex = 4
        Me.chkAny.Text = "Any"
        Me.chkAny.UseVisualStyleBackColor = True
        '
        'txtTotalAllocation
        '
        Me.txtTotalAllocation.Enabled = False
        Me.txtTotalAllocation.Location = New System.Drawing.Point(77, 36)
        Me.txtTotalAllocation.MaxLength = 10
        Me.txtTotalAllocation.Name = "txtTotalAllocation"
        Me.txtTotalAllocation.Size = New System.Drawing.Size(40, 20)
        Me.txtTotalAllocation.TabIndex = 6
        Me.txtTotalAllocation.Text = "50"
        Me.txtTotalAllocation.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkFormingSignal
        '
        Me.chkFormingSignal.Checked = True
        Me.chkFormingSignal.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFormingSignal.Location = New System.Drawing.Point(3, 3)
        Me.chkFormingSignal.Name = "chkFormingSignal"
        Me.chkFormingSignal.Size = New System.Drawing.Size(16, 17)
        Me.chkFormingSignal.TabIndex = 9
        Me.chkFormingSignal.Text = "Forming"
        Me.chkFormingSignal.UseVisualStyleBackColor = True
        '
        'chkNewSignal
        '
        Me.chkNewSignal.Checked = True
        Me.chkNewSignal.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNewSignal.Location = New System.Drawing.Point(3, 3)
        Me.chkNewSignal.Name = "chkNewSignal"
        Me.chkNewSignal.Size = New System.Drawing.Size(16, 17)
        Me.chkNewSignal.TabIndex = 10
        Me.chkNewSignal.Text = "New"
        Me.chkNewSignal.UseVisualStyleBackColor = True
        '
        'chkReinforcingSignal
        '
        Me.chkReinforcingSignal.Location = New System.Drawing.Point(3, 3)
        Me.chkReinforcingSignal.Name = "chkReinforcingSignal"
        Me.chkReinforcingSignal.Size = New System.Drawing.Size(16, 17)
        Me.chkReinforcingSignal.TabIndex = 11
        Me.chkReinforcingSignal.Text = "Reinforcing"
        Me.chkReinforcingSignal.UseVisualStyleBackColor = True
        '
        'chkInSignal
        '
        Me.chkInSignal.Location = New System.Drawing.Point(3, 3)
        Me.chkInSignal.Name = "chkInSignal"
        Me.chkInSignal.Size = New System.Drawing.Size(16, 17)
        Me.chkInSignal.TabIndex = 12
        Me.chkInSignal.Text = "In <="
        Me.chkInSignal.UseVisualStyleBackColor = True
        '
        'chkPattern
        '
        Me.chkPattern.Location = New System.Drawing.Point(3, 3)
        Me.chkPattern.Name = "chkPattern"
        Me.chkPattern.Size = New System.Drawing.Size(16, 17)
        Me.chkPattern.TabIndex = 13
        Me.chkPattern.Text = "Chart Pattern"
        Me.chkPattern.UseVisualStyleBackColor = True
        '
        'chkRequireSignal
        '
        Me.chkRequireSignal.AutoSize = True
        Me.chkRequireSignal.Location = New System.Drawing.Point(6, 19)
        Me.chkRequireSignal.Name = "chkRequireSignal"
        Me.chkRequireSignal.Size = New System.Drawing.Size(94, 17)
        Me.chkRequireSignal.TabIndex = 14
        Me.chkRequireSignal.Text = "Trading Signal"
        Me.chkRequireSignal.UseVisualStyleBackColor = True
        '
        'chkRequirePattern
        '
        Me.chkRequirePattern.AutoSize = True
        Me.chkRequirePattern.Location = New System.Drawing.Point(6, 42)
        Me.chkRequirePattern.Name = "chkRequirePattern"
        Me.chkRequirePattern.Size = New System.Drawing.Size(88, 17)
        Me.chkRequirePattern.TabIndex = 15
        Me.chkRequirePattern.Text = "Chart Pattern"
        Me.chkRequirePattern.UseVisualStyleBackColor = True
        '
        'lblZeroMargin
        '
        Me.lblZeroMargin.Location = New System.Drawing.Point(84, 267)
        Me.lblZeroMargin.Name = "lblZeroMargin"
        Me.lblZeroMargin.Size = New System.Drawing.Size(49, 17)
        Me.lblZeroMargin.TabIndex = 18
        Me.lblZeroMargin.Text = "0         %"
        '
        'trkChoke
        '
        Me.trkChoke.AutoSize = False
        Me.trkChoke.Cursor = System.Windows.Forms.Cursors.Default
        Me.trkChoke.Location = New System.Drawing.Point(161, 71)
        Me.trkChoke.Maximum = 1000
        Me.trkChoke.Name = "trkChoke"
        Me.trkChoke.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.trkChoke.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.trkChoke.Size = New System.Drawing.Size(40, 195)
        Me.trkChoke.TabIndex = 22
        Me.trkChoke.TickStyle = System.Windows.Forms.TickStyle.None
        Me.trkChoke.Value = 1000
        '
        'lblBars
        '
        Me.lblBars.AutoSize = True
        Me.lblBars.Location = New System.Drawing.Point(97, 3)
        Me.lblBars.Name = "lblBars"
        Me.lblBars.Size = New System.Drawing.Size(27, 13)
        Me.lblBars.TabIndex = 23
        Me.lblBars.Text = "bars"
        '
        'txtInBars
        '
        Me.txtInBars.Location = New System.Drawing.Point(55, 1)
        Me.txtInBars.MaxLength = 3
        Me.txtInBars.Name = "txtInBars"
        Me.txtInBars.Size = New System.Drawing.Size(40, 20)
        Me.txtInBars.TabIndex = 24
        Me.txtInBars.Text = "2"
        Me.txtInBars.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblLSRatio
        '
        Me.lblLSRatio.Location = New System.Drawing.Point(25, 58)
        Me.lblLSRatio.Name = "lblLSRatio"
        Me.lblLSRatio.Size = New System.Drawing.Size(32, 17)
        Me.lblLSRatio.TabIndex = 33
        Me.lblLSRatio.Text = "L:S"
        '
        'lblLSStatus
        '
        Me.lblLSStatus.Location = New System.Drawing.Point(6, 267)
        Me.lblLSStatus.Name = "lblLSStatus"
        Me.lblLSStatus.Size = New System.Drawing.Size(72, 17)
        Me.lblLSStatus.TabIndex = 34
        Me.lblLSStatus.Text = "L: 0; S: 0"
        '
        'lbl10
        '
        Me.lbl10.Location = New System.Drawing.Point(25, 79)
        Me.lbl10.Name = "lbl10"
        Me.lbl10.Size = New System.Drawing.Size(32, 17)
        Me.lbl10.TabIndex = 36
        Me.lbl10.Text = "1:0"
        '
        'lbl11
        '
        Me.lbl11.Location = New System.Drawing.Point(25, 160)
        Me.lbl11.Name = "lbl11"
        Me.lbl11.Size = New System.Drawing.Size(32, 17)
        Me.lbl11.TabIndex = 37
        Me.lbl11.Text = "1:1"
        '
        'lbl12
        '
        Me.lbl12.Location = New System.Drawing.Point(25, 187)
        Me.lbl12.Name = "lbl12"
        Me.lbl12.Size = New System.Drawing.Size(32, 17)
        Me.lbl12.TabIndex = 38
        Me.lbl12.Text = "1:2"
        '
        'lbl13
        '
        Me.lbl13.Location = New System.Drawing.Point(25, 214)
        Me.lbl13.Name = "lbl13"
        Me.lbl13.Size = New System.Drawing.Size(32, 17)
        Me.lbl13.TabIndex = 39
        Me.lbl13.Text = "1:3"
        '
        'lbl01
        '
        Me.lbl01.Location = New System.Drawing.Point(25, 241)
        Me.lbl01.Name = "lbl01"
        Me.lbl01.Size = New System.Drawing.Size(32, 17)
        Me.lbl01.TabIndex = 40
        Me.lbl01.Text = "0:1"
        '
        'lbl31
        '
        Me.lbl31.Location = New System.Drawing.Point(25, 106)
        Me.lbl31.Name = "lbl31"
        Me.lbl31.Size = New System.Drawing.Size(32, 17)
        Me.lbl31.TabIndex = 41
        Me.lbl31.Text = "3:1"
        '
        'lbl21
        '
        Me.lbl21.Location = New System.Drawing.Point(25, 133)
        Me.lbl21.Name = "lbl21"
        Me.lbl21.Size = New System.Drawing.Size(32, 17)
        Me.lbl21.TabIndex = 42
        Me.lbl21.Text = "2:1"
        '
        'lblChoke
        '
        Me.lblChoke.Location = New System.Drawing.Point(149, 16)
        Me.lblChoke.Name = "lblChoke"
        Me.lblChoke.Size = New System.Drawing.Size(45, 17)
        Me.lblChoke.TabIndex = 43
        Me.lblChoke.Text = "Choke:"
        '
        'lblDirection
        '
        Me.lblDirection.Location = New System.Drawing.Point(6, 16)
        Me.lblDirection.Name = "lblDirection"
        Me.lblDirection.Size = New System.Drawing.Size(64, 17)
        Me.lblDirection.TabIndex = 47
        Me.lblDirection.Text = "Direction:"
        '
        'chkGroupConf
        '
        Me.chkGroupConf.AutoSize = True
        Me.chkGroupConf.Location = New System.Drawing.Point(6, 63)
        Me.chkGroupConf.Name = "chkGroupConf"
        Me.chkGroupConf.Size = New System.Drawing.Size(125, 17)
        Me.chkGroupConf.TabIndex = 48
        Me.chkGroupConf.Text = "Group Confirmation >"
        Me.chkGroupConf.UseVisualStyleBackColor = True
        '
        'txtGroupSignals
        '
        Me.txtGroupSignals.Location = New System.Drawing.Point(134, 60)
        Me.txtGroupSignals.MaxLength = 3
        Me.txtGroupSignals.Name = "txtGroupSignals"
        Me.txtGroupSignals.Size = New System.Drawing.Size(40, 20)
        Me.txtGroupSignals.TabIndex = 49
        Me.txtGroupSignals.Text = "2"
        Me.txtGroupSignals.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblChokeType
        '
        Me.lblChokeType.AutoSize = True
        Me.lblChokeType.Location = New System.Drawing.Point(189, 39)
        Me.lblChokeType.Name = "lblChokeType"
        Me.lblChokeType.Size = New System.Drawing.Size(19, 13)
        Me.lblChokeType.TabIndex = 53
        Me.lblChokeType.Text = "FL"
        '
        'lblPercent3
        '
        Me.lblPercent3.Location = New System.Drawing.Point(120, 58)
        Me.lblPercent3.Name = "lblPercent3"
        Me.lblPercent3.Size = New System.Drawing.Size(15, 17)
        Me.lblPercent3.TabIndex = 54
        Me.lblPercent3.Text = "%"
        '
        'lblPercent4
        '
        Me.lblPercent4.AutoSize = True
        Me.lblPercent4.Location = New System.Drawing.Point(188, 58)
        Me.lblPercent4.Name = "lblPercent4"
        Me.lblPercent4.Size = New System.Drawing.Size(15, 13)
        Me.lblPercent4.TabIndex = 55
        Me.lblPercent4.Text = "%"
        '
        'lblPercent5
        '
        Me.lblPercent5.AutoSize = True
        Me.lblPercent5.Location = New System.Drawing.Point(188, 267)
        Me.lblPercent5.Name = "lblPercent5"
        Me.lblPercent5.Size = New System.Drawing.Size(15, 13)
        Me.lblPercent5.TabIndex = 56
        Me.lblPercent5.Text = "%"
        '
        'lblMaxChoke
        '
        Me.lblMaxChoke.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMaxChoke.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMaxChoke.Location = New System.Drawing.Point(149, 58)
        Me.lblMaxChoke.Name = "lblMaxChoke"
        Me.lblMaxChoke.Size = New System.Drawing.Size(41, 17)
        Me.lblMaxChoke.TabIndex = 57
        Me.lblMaxChoke.Text = "3"
        Me.lblMaxChoke.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblMaxMargin
        '
        Me.lblMaxMargin.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMaxMargin.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMaxMargin.Location = New System.Drawing.Point(76, 58)
        Me.lblMaxMargin.Name = "lblMaxMargin"
        Me.lblMaxMargin.Size = New System.Drawing.Size(41, 17)
        Me.lblMaxMargin.TabIndex = 58
        Me.lblMaxMargin.Text = "100"
        Me.lblMaxMargin.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblMinChoke
        '
        Me.lblMinChoke.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMinChoke.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMinChoke.Location = New System.Drawing.Point(149, 267)
        Me.lblMinChoke.Name = "lblMinChoke"
        Me.lblMinChoke.Size = New System.Drawing.Size(41, 17)
        Me.lblMinChoke.TabIndex = 59
        Me.lblMinChoke.Text = "0"
        Me.lblMinChoke.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'fraTradeThrottle
        '
        Me.fraTradeThrottle.Controls.Add(Me.cmdUpdate)
        Me.fraTradeThrottle.Controls.Add(Me.ctlChoke)
        Me.fraTradeThrottle.Controls.Add(Me.ctlMargin)
        Me.fraTradeThrottle.Controls.Add(Me.ctlDirection)
        Me.fraTradeThrottle.Controls.Add(Me.lbl10)
        Me.fraTradeThrottle.Controls.Add(Me.lbl01)
        Me.fraTradeThrottle.Controls.Add(Me.lblSettings)
        Me.fraTradeThrottle.Controls.Add(Me.lblDirection)
        Me.fraTradeThrottle.Controls.Add(Me.lbl31)
        Me.fraTradeThrottle.Controls.Add(Me.lbl21)
        Me.fraTradeThrottle.Controls.Add(Me.lbl13)
        Me.fraTradeThrottle.Controls.Add(Me.fraRequire)
        Me.fraTradeThrottle.Controls.Add(Me.lblChoke)
        Me.fraTradeThrottle.Controls.Add(Me.lblTotalAllocation)
        Me.fraTradeThrottle.Controls.Add(Me.lbl12)
        Me.fraTradeThrottle.Controls.Add(Me.fraAllowSignal)
        Me.fraTradeThrottle.Controls.Add(Me.lbl11)
        Me.fraTradeThrottle.Controls.Add(Me.chkAny)
        Me.fraTradeThrottle.Controls.Add(Me.lblChokeType)
        Me.fraTradeThrottle.Controls.Add(Me.cmdChoke)
        Me.fraTradeThrottle.Controls.Add(Me.txtTotalAllocation)
        Me.fraTradeThrottle.Controls.Add(Me.lblPercent3)
        Me.fraTradeThrottle.Controls.Add(Me.lblMinChoke)
        Me.fraTradeThrottle.Controls.Add(Me.lblLSStatus)
        Me.fraTradeThrottle.Controls.Add(Me.lblZeroMargin)
        Me.fraTradeThrottle.Controls.Add(Me.lblPercent4)
        Me.fraTradeThrottle.Controls.Add(Me.lblMaxMargin)
        Me.fraTradeThrottle.Controls.Add(Me.lblLSRatio)
        Me.fraTradeThrottle.Controls.Add(Me.lblMaxChoke)
        Me.fraTradeThrottle.Controls.Add(Me.lblPercent5)
        Me.fraTradeThrottle.Controls.Add(Me.trkLSRatio)
        Me.fraTradeThrottle.Controls.Add(Me.trkChoke)
        Me.fraTradeThrottle.Controls.Add(Me.trkTotalAllocation)
        Me.fraTradeThrottle.Location = New System.Drawing.Point(13, 149)
        Me.fraTradeThrottle.Name = "fraTradeThrottle"
        Me.fraTradeThrottle.Size = New System.Drawing.Size(398, 289)
        Me.fraTradeThrottle.TabIndex = 0
        Me.fraTradeThrottle.TabStop = False
        Me.fraTradeThrottle.Text = "Trade Throttle Controls"
        '
        'lblSettings
        '
        Me.lblSettings.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSettings.Location = New System.Drawing.Point(283, 14)
        Me.lblSettings.Name = "lblSettings"
        Me.lblSettings.Size = New System.Drawing.Size(52, 17)
        Me.lblSettings.TabIndex = 78
        Me.lblSettings.Text = "Settings"
        Me.lblSettings.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'fraRequire
        '
        Me.fraRequire.Controls.Add(Me.chkRequireSignal)
        Me.fraRequire.Controls.Add(Me.chkRequirePattern)
        Me.fraRequire.Controls.Add(Me.chkGroupConf)
        Me.fraRequire.Controls.Add(Me.txtGroupSignals)
        Me.fraRequire.Location = New System.Drawing.Point(207, 199)
        Me.fraRequire.Name = "fraRequire"
        Me.fraRequire.Size = New System.Drawing.Size(180, 83)
        Me.fraRequire.TabIndex = 71
        Me.fraRequire.TabStop = False
        Me.fraRequire.Text = "Requirements"
        '
        'fraAllowSignal
        '
        Me.fraAllowSignal.Controls.Add(Me.chkUsePriority)
        Me.fraAllowSignal.Controls.Add(Me.pnlInSignal)
        Me.fraAllowSignal.Controls.Add(Me.cmdUp)
        Me.fraAllowSignal.Controls.Add(Me.pnlPattern)
        Me.fraAllowSignal.Controls.Add(Me.cmdDown)
        Me.fraAllowSignal.Controls.Add(Me.pnlReinforcing)
        Me.fraAllowSignal.Controls.Add(Me.pnlNew)
        Me.fraAllowSignal.Controls.Add(Me.pnlForming)
        Me.fraAllowSignal.Location = New System.Drawing.Point(207, 34)
        Me.fraAllowSignal.Name = "fraAllowSignal"
        Me.fraAllowSignal.Size = New System.Drawing.Size(180, 160)
        Me.fraAllowSignal.TabIndex = 70
        Me.fraAllowSignal.TabStop = False
        Me.fraAllowSignal.Text = "Allow Signal"
        '
        'chkUsePriority
        '
        Me.chkUsePriority.AutoSize = True
        Me.chkUsePriority.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkUsePriority.Location = New System.Drawing.Point(32, 137)
        Me.chkUsePriority.Name = "chkUsePriority"
        Me.chkUsePriority.Size = New System.Drawing.Size(78, 17)
        Me.chkUsePriority.TabIndex = 70
        Me.chkUsePriority.Text = "Use Priority"
        Me.chkUsePriority.UseVisualStyleBackColor = True
        '
        'pnlInSignal
        '
        Me.pnlInSignal.Controls.Add(Me.lblInSignal)
        Me.pnlInSignal.Controls.Add(Me.chkInSignal)
        Me.pnlInSignal.Controls.Add(Me.lblBars)
        Me.pnlInSignal.Controls.Add(Me.txtInBars)
        Me.pnlInSignal.Location = New System.Drawing.Point(6, 85)
        Me.pnlInSignal.Name = "pnlInSignal"
        Me.pnlInSignal.Size = New System.Drawing.Size(170, 22)
        Me.pnlInSignal.TabIndex = 69
        '
        'lblInSignal
        '
        Me.lblInSignal.AutoSize = True
        Me.lblInSignal.Location = New System.Drawing.Point(23, 4)
        Me.lblInSignal.Name = "lblInSignal"
        Me.lblInSignal.Size = New System.Drawing.Size(31, 13)
        Me.lblInSignal.TabIndex = 25
        Me.lblInSignal.Text = "In <="
        '
        'cmdUp
        '
        Me.cmdUp.Enabled = False
        Me.cmdUp.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUp.Location = New System.Drawing.Point(126, 132)
        Me.cmdUp.Name = "cmdUp"
        Me.cmdUp.Size = New System.Drawing.Size(24, 24)
        Me.cmdUp.TabIndex = 64
        '
        'pnlPattern
        '
        Me.pnlPattern.Controls.Add(Me.lblPatterns)
        Me.pnlPattern.Controls.Add(Me.chkPattern)
        Me.pnlPattern.Location = New System.Drawing.Point(6, 109)
        Me.pnlPattern.Name = "pnlPattern"
        Me.pnlPattern.Size = New System.Drawing.Size(170, 22)
        Me.pnlPattern.TabIndex = 69
        '
        'lblPatterns
        '
        Me.lblPatterns.AutoSize = True
        Me.lblPatterns.Location = New System.Drawing.Point(23, 4)
        Me.lblPatterns.Name = "lblPatterns"
        Me.lblPatterns.Size = New System.Drawing.Size(74, 13)
        Me.lblPatterns.TabIndex = 14
        Me.lblPatterns.Text = "Chart Patterns"
        '
        'cmdDown
        '
        Me.cmdDown.Enabled = False
        Me.cmdDown.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDown.Location = New System.Drawing.Point(150, 132)
        Me.cmdDown.Name = "cmdDown"
        Me.cmdDown.Size = New System.Drawing.Size(24, 24)
        Me.cmdDown.TabIndex = 65
        '
        'pnlReinforcing
        '
        Me.pnlReinforcing.Controls.Add(Me.lblReinforcing)
        Me.pnlReinforcing.Controls.Add(Me.chkReinforcingSignal)
        Me.pnlReinforcing.Location = New System.Drawing.Point(6, 61)
        Me.pnlReinforcing.Name = "pnlReinforcing"
        Me.pnlReinforcing.Size = New System.Drawing.Size(170, 22)
        Me.pnlReinforcing.TabIndex = 69
        '
        'lblReinforcing
        '
        Me.lblReinforcing.AutoSize = True
        Me.lblReinforcing.Location = New System.Drawing.Point(23, 4)
        Me.lblReinforcing.Name = "lblReinforcing"
        Me.lblReinforcing.Size = New System.Drawing.Size(61, 13)
        Me.lblReinforcing.TabIndex = 12
        Me.lblReinforcing.Text = "Reinforcing"
        '
        'pnlNew
        '
        Me.pnlNew.Controls.Add(Me.lblNew)
        Me.pnlNew.Controls.Add(Me.chkNewSignal)
        Me.pnlNew.Location = New System.Drawing.Point(6, 13)
        Me.pnlNew.Name = "pnlNew"
        Me.pnlNew.Size = New System.Drawing.Size(170, 22)
        Me.pnlNew.TabIndex = 68
        '
        'lblNew
        '
        Me.lblNew.AutoSize = True
        Me.lblNew.Location = New System.Drawing.Point(23, 4)
        Me.lblNew.Name = "lblNew"
        Me.lblNew.Size = New System.Drawing.Size(29, 13)
        Me.lblNew.TabIndex = 11
        Me.lblNew.Text = "New"
        '
        'pnlForming
        '
        Me.pnlForming.Controls.Add(Me.lblForming)
        Me.pnlForming.Controls.Add(Me.chkFormingSignal)
        Me.pnlForming.Location = New System.Drawing.Point(6, 37)
        Me.pnlForming.Name = "pnlForming"
        Me.pnlForming.Size = New System.Drawing.Size(170, 22)
        Me.pnlForming.TabIndex = 69
        '
        'lblForming
        '
        Me.lblForming.AutoSize = True
        Me.lblForming.Location = New System.Drawing.Point(23, 4)
        Me.lblForming.Name = "lblForming"
        Me.lblForming.Size = New System.Drawing.Size(44, 13)
        Me.lblForming.TabIndex = 12
        Me.lblForming.Text = "Forming"
        '
        'cmdChoke
        '
        Me.cmdChoke.Location = New System.Drawing.Point(150, 36)
        Me.cmdChoke.Name = "cmdChoke"
        Me.cmdChoke.Size = New System.Drawing.Size(40, 20)
        Me.cmdChoke.TabIndex = 66
        '
        'cmdUseAvailableBP
        '
        Me.cmdUseAvailableBP.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUseAvailableBP.Image = CType(resources.GetObject("cmdUseAvailableBP.Image"), System.Drawing.Image)
        Me.cmdUseAvailableBP.Location = New System.Drawing.Point(375, 122)
        Me.cmdUseAvailableBP.Name = "cmdUseAvailableBP"
        Me.cmdUseAvailableBP.Size = New System.Drawing.Size(30, 24)
        Me.cmdUseAvailableBP.TabIndex = 74
        '
        'nudBPperTrade
        '
        Me.nudBPperTrade.Location = New System.Drawing.Point(322, 124)
        Me.nudBPperTrade.Name = "nudBPperTrade"
        Me.nudBPperTrade.Size = New System.Drawing.Size(47, 20)
        Me.nudBPperTrade.TabIndex = 73
        Me.nudBPperTrade.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudBPperTrade.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'lblctlThrottleOrders
        '
        Me.lblctlThrottleOrders.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblctlThrottleOrders.Location = New System.Drawing.Point(7, 147)
        Me.lblctlThrottleOrders.Name = "lblctlThrottleOrders"
        Me.lblctlThrottleOrders.Size = New System.Drawing.Size(398, 421)
        Me.lblctlThrottleOrders.TabIndex = 77
        Me.lblctlThrottleOrders.Visible = False
        '
        'lblTradePlan
        '
        Me.lblTradePlan.AutoSize = True
        Me.lblTradePlan.Location = New System.Drawing.Point(17, 126)
        Me.lblTradePlan.Name = "lblTradePlan"
        Me.lblTradePlan.Size = New System.Drawing.Size(58, 13)
        Me.lblTradePlan.TabIndex = 75
        Me.lblTradePlan.Text = "Tradeplan:"
        '
        'cmbTradeplan
        '
        Me.cmbTradeplan.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTradeplan.FormattingEnabled = True
        Me.cmbTradeplan.Location = New System.Drawing.Point(107, 122)
        Me.cmbTradeplan.Name = "cmbTradeplan"
        Me.cmbTradeplan.Size = New System.Drawing.Size(119, 21)
        Me.cmbTradeplan.TabIndex = 76
        '
        'lblExpLS
        '
        Me.lblExpLS.AutoSize = True
        Me.lblExpLS.Location = New System.Drawing.Point(15, 446)
        Me.lblExpLS.Name = "lblExpLS"
        Me.lblExpLS.Size = New System.Drawing.Size(0, 13)
        Me.lblExpLS.TabIndex = 78
        '
        'lblMargin
        '
        Me.lblMargin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMargin.AutoSize = True
        Me.lblMargin.Location = New System.Drawing.Point(384, 446)
        Me.lblMargin.Name = "lblMargin"
        Me.lblMargin.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMargin.Size = New System.Drawing.Size(0, 13)
        Me.lblMargin.TabIndex = 79
        '
        'ctlChoke
        '
        Me.ctlChoke.ExpectedValue = 155
        Me.ctlChoke.LineVisible = True
        Me.ctlChoke.Location = New System.Drawing.Point(183, 79)
        Me.ctlChoke.MeterHeight = 175
        Me.ctlChoke.Name = "ctlChoke"
        Me.ctlChoke.Size = New System.Drawing.Size(14, 180)
        Me.ctlChoke.TabIndex = 76
        Me.ctlChoke.Value1FillColor = System.Drawing.Color.Green
        Me.ctlChoke.Value1Height = 0
        Me.ctlChoke.Value1Top = 175
        Me.ctlChoke.Value2FillColor = System.Drawing.Color.Red
        Me.ctlChoke.Value2Height = 0
        Me.ctlChoke.Value2Top = 175
        Me.ctlChoke.Value3FillColor = System.Drawing.Color.Yellow
        Me.ctlChoke.Value3Height = 10
        Me.ctlChoke.Value3Top = 85
        Me.ctlChoke.Value3Visible = False
        '
        'ctlMargin
        '
        Me.ctlMargin.ExpectedValue = 155
        Me.ctlMargin.LineVisible = True
        Me.ctlMargin.Location = New System.Drawing.Point(105, 79)
        Me.ctlMargin.MeterHeight = 175
        Me.ctlMargin.Name = "ctlMargin"
        Me.ctlMargin.Size = New System.Drawing.Size(16, 180)
        Me.ctlMargin.TabIndex = 75
        Me.ctlMargin.Value1FillColor = System.Drawing.Color.Blue
        Me.ctlMargin.Value1Height = 0
        Me.ctlMargin.Value1Top = 175
        Me.ctlMargin.Value2FillColor = System.Drawing.Color.Gray
        Me.ctlMargin.Value2Height = 0
        Me.ctlMargin.Value2Top = 175
        Me.ctlMargin.Value3FillColor = System.Drawing.Color.Yellow
        Me.ctlMargin.Value3Height = 0
        Me.ctlMargin.Value3Top = 175
        Me.ctlMargin.Value3Visible = True
        '
        'ctlDirection
        '
        Me.ctlDirection.ExpectedValue = 155
        Me.ctlDirection.LineVisible = False
        Me.ctlDirection.Location = New System.Drawing.Point(46, 78)
        Me.ctlDirection.MeterHeight = 175
        Me.ctlDirection.Name = "ctlDirection"
        Me.ctlDirection.Size = New System.Drawing.Size(14, 180)
        Me.ctlDirection.TabIndex = 77
        Me.ctlDirection.Value1FillColor = System.Drawing.Color.Green
        Me.ctlDirection.Value1Height = 0
        Me.ctlDirection.Value1Top = 175
        Me.ctlDirection.Value2FillColor = System.Drawing.Color.Red
        Me.ctlDirection.Value2Height = 0
        Me.ctlDirection.Value2Top = 175
        Me.ctlDirection.Value3FillColor = System.Drawing.Color.Yellow
        Me.ctlDirection.Value3Height = 0
        Me.ctlDirection.Value3Top = 175
        Me.ctlDirection.Value3Visible = False
        '
        'cmdUpdate
        '
        Me.cmdUpdate.Font = New System.Drawing.Font("Times New Roman", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdate.Location = New System.Drawing.Point(341, 9)
        Me.cmdUpdate.Name = "cmdUpdate"
        Me.cmdUpdate.Size = New System.Drawing.Size(51, 24)
        Me.cmdUpdate.TabIndex = 79
        Me.cmdUpdate.Text = "Update"
        '
        'frmTradeThrottle
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(729, 691)
        Me.Controls.Add(Me.lblMargin)
        Me.Controls.Add(Me.lblExpLS)
        Me.Controls.Add(Me.cmdUseAvailableBP)
        Me.Controls.Add(Me.cmbTradeplan)
        Me.Controls.Add(Me.lblTradePlan)
        Me.Controls.Add(Me.nudBPperTrade)
        Me.Controls.Add(Me.fraTradeThrottle)
        Me.Controls.Add(Me.lblctlThrottleOrders)
        Me.Controls.Add(Me.lblPerTradeAllocation)
        Me.MinimumSize = New System.Drawing.Size(436, 477)
        Me.Name = "frmTradeThrottle"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Trade Throttle"
        Me.Controls.SetChildIndex(Me.pnlTradeControls, 0)
        Me.Controls.SetChildIndex(Me.lblOVSwitchingInterval, 0)
        Me.Controls.SetChildIndex(Me.cmdClose, 0)
        Me.Controls.SetChildIndex(Me.lblPerTradeAllocation, 0)
        Me.Controls.SetChildIndex(Me.lblctlThrottleOrders, 0)
        Me.Controls.SetChildIndex(Me.fraTradeThrottle, 0)
        Me.Controls.SetChildIndex(Me.nudBPperTrade, 0)
        Me.Controls.SetChildIndex(Me.lblTradePlan, 0)
        Me.Controls.SetChildIndex(Me.cmbTradeplan, 0)
        Me.Controls.SetChildIndex(Me.cmdUseAvailableBP, 0)
        Me.Controls.SetChildIndex(Me.lblWarnings, 0)
        Me.Controls.SetChildIndex(Me.lblOVWarningLabel, 0)
        Me.Controls.SetChildIndex(Me.cmdSave, 0)
        Me.Controls.SetChildIndex(Me.ctlThrottleSettings1, 0)
        Me.Controls.SetChildIndex(Me.lblOVName, 0)
        Me.Controls.SetChildIndex(Me.cmbName, 0)
        Me.Controls.SetChildIndex(Me.cmdSaveAs, 0)
        Me.Controls.SetChildIndex(Me.pnlTimeframe, 0)
        Me.Controls.SetChildIndex(Me.lblMaxPercOfEquity, 0)
        Me.Controls.SetChildIndex(Me.txtMaxPercEquity, 0)
        Me.Controls.SetChildIndex(Me.ctlPrivoTraMarketStates1, 0)
        Me.Controls.SetChildIndex(Me.lineSeparator, 0)
        Me.Controls.SetChildIndex(Me.cmdDebug, 0)
        Me.Controls.SetChildIndex(Me.lblExpLS, 0)
        Me.Controls.SetChildIndex(Me.lblMargin, 0)
        Me.pnlTradeControls.ResumeLayout(False)
        Me.pnlTradeControls.PerformLayout()
        CType(Me.trkTotalAllocation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trkLSRatio, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.trkChoke, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraTradeThrottle.ResumeLayout(False)
        Me.fraTradeThrottle.PerformLayout()
        Me.fraRequire.ResumeLayout(False)
        Me.fraRequire.PerformLayout()
        Me.fraAllowSignal.ResumeLayout(False)
        Me.fraAllowSignal.PerformLayout()
        Me.pnlInSignal.ResumeLayout(False)
        Me.pnlInSignal.PerformLayout()
        Me.pnlPattern.ResumeLayout(False)
        Me.pnlPattern.PerformLayout()
        Me.pnlReinforcing.ResumeLayout(False)
        Me.pnlReinforcing.PerformLayout()
        Me.pnlNew.ResumeLayout(False)
        Me.pnlNew.PerformLayout()
        Me.pnlForming.ResumeLayout(False)
        Me.pnlForming.PerformLayout()
        CType(Me.nudBPperTrade, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
