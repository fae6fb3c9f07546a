<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmThrottleBase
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
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.lblOVWarningLabel = New System.Windows.Forms.Label()
        Me.lblWarnings = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.lblOVName = New System.Windows.Forms.Label()
        Me.cmbName = New System.Windows.Forms.ComboBox()
        Me.cmdSaveAs = New System.Windows.Forms.Button()
        Me.lblOVSwitchingInterval = New System.Windows.Forms.Label()
        Me.pnlTimeframe = New System.Windows.Forms.Panel()
        Me.chkBars = New System.Windows.Forms.CheckBox()
        Me.chkSpecificDay = New System.Windows.Forms.CheckBox()
        Me.chkMarketState = New System.Windows.Forms.CheckBox()
        Me.lblOVEvery = New System.Windows.Forms.Label()
        Me.cmbTimeframeDayOfWeek = New System.Windows.Forms.ComboBox()
        Me.cmbDayofWeek = New System.Windows.Forms.ComboBox()
        Me.lblOVBars = New System.Windows.Forms.Label()
        Me.txtNumBars = New System.Windows.Forms.TextBox()
        Me.lblMaxPercOfEquity = New System.Windows.Forms.Label()
        Me.txtMaxPercEquity = New System.Windows.Forms.TextBox()
        Me.lineSeparator = New System.Windows.Forms.GroupBox()
        Me.chkEnableAutoSIM = New System.Windows.Forms.CheckBox()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.cmdTrade = New System.Windows.Forms.Button()
        Me.cmdDebug = New System.Windows.Forms.Button()
        Me.chkEnableAutoTrade = New System.Windows.Forms.CheckBox()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.pnlTradeControls = New System.Windows.Forms.Panel()
        Me.cmdAutoTradeSettings = New System.Windows.Forms.Button()
        Me.ctlPrivoTraMarketStates1 = New VelnoMex.ctlPrivoTraMarketStates()
        Me.ctlThrottleSettings1 = New VelnoMex.ctlThrottleSettings()
        Me.pnlTimeframe.SuspendLayout()
        Me.pnlTradeControls.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(741, 497)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(75, 23)
        Me.cmdSave.TabIndex = 30
        Me.cmdSave.Text = "&Save"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'lblOVWarningLabel
        '
        Me.lblOVWarningLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblOVWarningLabel.AutoSize = True
        Me.lblOVWarningLabel.Location = New System.Drawing.Point(9, 466)
        Me.lblOVWarningLabel.Name = "lblOVWarningLabel"
        Me.lblOVWarningLabel.Size = New System.Drawing.Size(55, 13)
        Me.lblOVWarningLabel.TabIndex = 29
        Me.lblOVWarningLabel.Text = "Warnings:"
        '
        'lblWarnings
        '
        Me.lblWarnings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblWarnings.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWarnings.ForeColor = System.Drawing.Color.DarkRed
        Me.lblWarnings.Location = New System.Drawing.Point(152, 466)
        Me.lblWarnings.Name = "lblWarnings"
        Me.lblWarnings.Size = New System.Drawing.Size(745, 18)
        Me.lblWarnings.TabIndex = 28
        Me.lblWarnings.Text = "Label6"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(822, 497)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 27
        Me.cmdClose.Text = "&Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'lblOVName
        '
        Me.lblOVName.Location = New System.Drawing.Point(9, 9)
        Me.lblOVName.Name = "lblOVName"
        Me.lblOVName.Size = New System.Drawing.Size(38, 13)
        Me.lblOVName.TabIndex = 33
        Me.lblOVName.Text = "Name:"
        '
        'cmbName
        '
        Me.cmbName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbName.FormattingEnabled = True
        Me.cmbName.Location = New System.Drawing.Point(157, 6)
        Me.cmbName.Name = "cmbName"
        Me.cmbName.Size = New System.Drawing.Size(154, 21)
        Me.cmbName.TabIndex = 34
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSaveAs.Location = New System.Drawing.Point(660, 497)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.Size = New System.Drawing.Size(75, 23)
        Me.cmdSaveAs.TabIndex = 35
        Me.cmdSaveAs.Text = "Save &As"
        Me.cmdSaveAs.UseVisualStyleBackColor = True
        '
        'lblOVSwitchingInterval
        '
        Me.lblOVSwitchingInterval.AutoSize = True
        Me.lblOVSwitchingInterval.Location = New System.Drawing.Point(6, 40)
        Me.lblOVSwitchingInterval.Name = "lblOVSwitchingInterval"
        Me.lblOVSwitchingInterval.Size = New System.Drawing.Size(94, 13)
        Me.lblOVSwitchingInterval.TabIndex = 47
        Me.lblOVSwitchingInterval.Text = "Switching Interval:"
        '
        'pnlTimeframe
        '
        Me.pnlTimeframe.Controls.Add(Me.chkBars)
        Me.pnlTimeframe.Controls.Add(Me.chkSpecificDay)
        Me.pnlTimeframe.Controls.Add(Me.chkMarketState)
        Me.pnlTimeframe.Controls.Add(Me.lblOVEvery)
        Me.pnlTimeframe.Controls.Add(Me.cmbTimeframeDayOfWeek)
        Me.pnlTimeframe.Controls.Add(Me.cmbDayofWeek)
        Me.pnlTimeframe.Controls.Add(Me.lblOVBars)
        Me.pnlTimeframe.Controls.Add(Me.txtNumBars)
        Me.pnlTimeframe.Location = New System.Drawing.Point(157, 33)
        Me.pnlTimeframe.Name = "pnlTimeframe"
        Me.pnlTimeframe.Size = New System.Drawing.Size(423, 84)
        Me.pnlTimeframe.TabIndex = 48
        '
        'chkBars
        '
        Me.chkBars.AutoSize = True
        Me.chkBars.Location = New System.Drawing.Point(6, 6)
        Me.chkBars.Name = "chkBars"
        Me.chkBars.Size = New System.Drawing.Size(15, 14)
        Me.chkBars.TabIndex = 54
        Me.chkBars.UseVisualStyleBackColor = True
        '
        'chkSpecificDay
        '
        Me.chkSpecificDay.AutoSize = True
        Me.chkSpecificDay.Location = New System.Drawing.Point(6, 33)
        Me.chkSpecificDay.Name = "chkSpecificDay"
        Me.chkSpecificDay.Size = New System.Drawing.Size(15, 14)
        Me.chkSpecificDay.TabIndex = 53
        Me.chkSpecificDay.UseVisualStyleBackColor = True
        '
        'chkMarketState
        '
        Me.chkMarketState.AutoSize = True
        Me.chkMarketState.Location = New System.Drawing.Point(6, 58)
        Me.chkMarketState.Name = "chkMarketState"
        Me.chkMarketState.Size = New System.Drawing.Size(160, 17)
        Me.chkMarketState.TabIndex = 52
        Me.chkMarketState.Text = "when Market State changes"
        Me.chkMarketState.UseVisualStyleBackColor = True
        '
        'lblOVEvery
        '
        Me.lblOVEvery.AutoSize = True
        Me.lblOVEvery.Location = New System.Drawing.Point(26, 34)
        Me.lblOVEvery.Name = "lblOVEvery"
        Me.lblOVEvery.Size = New System.Drawing.Size(33, 13)
        Me.lblOVEvery.TabIndex = 50
        Me.lblOVEvery.Text = "every"
        '
        'cmbTimeframeDayOfWeek
        '
        Me.cmbTimeframeDayOfWeek.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTimeframeDayOfWeek.FormattingEnabled = True
        Me.cmbTimeframeDayOfWeek.Items.AddRange(New Object() {"Weekly", "Bi-Weekly", "Monthly"})
        Me.cmbTimeframeDayOfWeek.Location = New System.Drawing.Point(160, 31)
        Me.cmbTimeframeDayOfWeek.Name = "cmbTimeframeDayOfWeek"
        Me.cmbTimeframeDayOfWeek.Size = New System.Drawing.Size(92, 21)
        Me.cmbTimeframeDayOfWeek.TabIndex = 49
        '
        'cmbDayofWeek
        '
        Me.cmbDayofWeek.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDayofWeek.FormattingEnabled = True
        Me.cmbDayofWeek.Items.AddRange(New Object() {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday"})
        Me.cmbDayofWeek.Location = New System.Drawing.Point(65, 31)
        Me.cmbDayofWeek.Name = "cmbDayofWeek"
        Me.cmbDayofWeek.Size = New System.Drawing.Size(89, 21)
        Me.cmbDayofWeek.TabIndex = 48
        '
        'lblOVBars
        '
        Me.lblOVBars.AutoSize = True
        Me.lblOVBars.Location = New System.Drawing.Point(68, 9)
        Me.lblOVBars.Name = "lblOVBars"
        Me.lblOVBars.Size = New System.Drawing.Size(30, 13)
        Me.lblOVBars.TabIndex = 42
        Me.lblOVBars.Text = "bars."
        '
        'txtNumBars
        '
        Me.txtNumBars.Location = New System.Drawing.Point(26, 4)
        Me.txtNumBars.Name = "txtNumBars"
        Me.txtNumBars.Size = New System.Drawing.Size(36, 20)
        Me.txtNumBars.TabIndex = 33
        Me.txtNumBars.Text = "1"
        '
        'lblMaxPercOfEquity
        '
        Me.lblMaxPercOfEquity.AutoSize = True
        Me.lblMaxPercOfEquity.Location = New System.Drawing.Point(9, 138)
        Me.lblMaxPercOfEquity.Name = "lblMaxPercOfEquity"
        Me.lblMaxPercOfEquity.Size = New System.Drawing.Size(85, 13)
        Me.lblMaxPercOfEquity.TabIndex = 49
        Me.lblMaxPercOfEquity.Text = "Max % of Equity:"
        '
        'txtMaxPercEquity
        '
        Me.txtMaxPercEquity.Location = New System.Drawing.Point(155, 135)
        Me.txtMaxPercEquity.Name = "txtMaxPercEquity"
        Me.txtMaxPercEquity.Size = New System.Drawing.Size(74, 20)
        Me.txtMaxPercEquity.TabIndex = 50
        '
        'lineSeparator
        '
        Me.lineSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lineSeparator.BackColor = System.Drawing.SystemColors.ControlText
        Me.lineSeparator.Location = New System.Drawing.Point(11, 122)
        Me.lineSeparator.Name = "lineSeparator"
        Me.lineSeparator.Size = New System.Drawing.Size(888, 1)
        Me.lineSeparator.TabIndex = 52
        Me.lineSeparator.TabStop = False
        '
        'chkEnableAutoSIM
        '
        Me.chkEnableAutoSIM.AutoSize = True
        Me.chkEnableAutoSIM.Location = New System.Drawing.Point(3, 63)
        Me.chkEnableAutoSIM.Name = "chkEnableAutoSIM"
        Me.chkEnableAutoSIM.Size = New System.Drawing.Size(103, 17)
        Me.chkEnableAutoSIM.TabIndex = 55
        Me.chkEnableAutoSIM.Text = "Enable AutoSIM"
        Me.chkEnableAutoSIM.UseVisualStyleBackColor = True
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(139, 2)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(130, 24)
        Me.cmdExit.TabIndex = 53
        Me.cmdExit.Text = "EXIT Trades"
        '
        'cmdTrade
        '
        Me.cmdTrade.Location = New System.Drawing.Point(3, 3)
        Me.cmdTrade.Name = "cmdTrade"
        Me.cmdTrade.Size = New System.Drawing.Size(130, 24)
        Me.cmdTrade.TabIndex = 54
        Me.cmdTrade.Text = "ENTER Trades"
        '
        'cmdDebug
        '
        Me.cmdDebug.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDebug.Location = New System.Drawing.Point(579, 497)
        Me.cmdDebug.Name = "cmdDebug"
        Me.cmdDebug.Size = New System.Drawing.Size(75, 23)
        Me.cmdDebug.TabIndex = 56
        Me.cmdDebug.Text = "&Detailed Info"
        Me.cmdDebug.UseVisualStyleBackColor = True
        Me.cmdDebug.Visible = False
        '
        'chkEnableAutoTrade
        '
        Me.chkEnableAutoTrade.AutoSize = True
        Me.chkEnableAutoTrade.Location = New System.Drawing.Point(139, 63)
        Me.chkEnableAutoTrade.Name = "chkEnableAutoTrade"
        Me.chkEnableAutoTrade.Size = New System.Drawing.Size(112, 17)
        Me.chkEnableAutoTrade.TabIndex = 57
        Me.chkEnableAutoTrade.Text = "Enable AutoTrade"
        Me.chkEnableAutoTrade.UseVisualStyleBackColor = True
        '
        'lblMode
        '
        Me.lblMode.AutoSize = True
        Me.lblMode.Location = New System.Drawing.Point(3, 39)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.Size = New System.Drawing.Size(88, 13)
        Me.lblMode.TabIndex = 58
        Me.lblMode.Text = "Mode: Simulation"
        '
        'pnlTradeControls
        '
        Me.pnlTradeControls.Controls.Add(Me.cmdAutoTradeSettings)
        Me.pnlTradeControls.Controls.Add(Me.cmdTrade)
        Me.pnlTradeControls.Controls.Add(Me.lblMode)
        Me.pnlTradeControls.Controls.Add(Me.cmdExit)
        Me.pnlTradeControls.Controls.Add(Me.chkEnableAutoTrade)
        Me.pnlTradeControls.Controls.Add(Me.chkEnableAutoSIM)
        Me.pnlTradeControls.Location = New System.Drawing.Point(613, 5)
        Me.pnlTradeControls.Name = "pnlTradeControls"
        Me.pnlTradeControls.Size = New System.Drawing.Size(285, 112)
        Me.pnlTradeControls.TabIndex = 59
        '
        'cmdAutoTradeSettings
        '
        Me.cmdAutoTradeSettings.Location = New System.Drawing.Point(249, 59)
        Me.cmdAutoTradeSettings.Name = "cmdAutoTradeSettings"
        Me.cmdAutoTradeSettings.Size = New System.Drawing.Size(28, 24)
        Me.cmdAutoTradeSettings.TabIndex = 59
        Me.cmdAutoTradeSettings.Text = "..."
        Me.cmdAutoTradeSettings.UseVisualStyleBackColor = True
        '
        'ctlPrivoTraMarketStates1
        '
        Me.ctlPrivoTraMarketStates1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlPrivoTraMarketStates1.Location = New System.Drawing.Point(613, 127)
        Me.ctlPrivoTraMarketStates1.Name = "ctlPrivoTraMarketStates1"
        Me.ctlPrivoTraMarketStates1.Size = New System.Drawing.Size(290, 334)
        Me.ctlPrivoTraMarketStates1.TabIndex = 51
        '
        'ctlThrottleSettings1
        '
        Me.ctlThrottleSettings1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ctlThrottleSettings1.Location = New System.Drawing.Point(0, 270)
        Me.ctlThrottleSettings1.Name = "ctlThrottleSettings1"
        Me.ctlThrottleSettings1.Size = New System.Drawing.Size(612, 193)
        Me.ctlThrottleSettings1.TabIndex = 31
        '
        'frmThrottleBase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(902, 525)
        Me.Controls.Add(Me.pnlTradeControls)
        Me.Controls.Add(Me.cmdDebug)
        Me.Controls.Add(Me.lineSeparator)
        Me.Controls.Add(Me.ctlPrivoTraMarketStates1)
        Me.Controls.Add(Me.txtMaxPercEquity)
        Me.Controls.Add(Me.lblMaxPercOfEquity)
        Me.Controls.Add(Me.lblOVSwitchingInterval)
        Me.Controls.Add(Me.pnlTimeframe)
        Me.Controls.Add(Me.cmdSaveAs)
        Me.Controls.Add(Me.cmbName)
        Me.Controls.Add(Me.lblOVName)
        Me.Controls.Add(Me.ctlThrottleSettings1)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.lblOVWarningLabel)
        Me.Controls.Add(Me.lblWarnings)
        Me.Controls.Add(Me.cmdClose)
        Me.Name = "frmThrottleBase"
        Me.Text = "frmThrottleBase"
        Me.pnlTimeframe.ResumeLayout(False)
        Me.pnlTimeframe.PerformLayout()
        Me.pnlTradeControls.ResumeLayout(False)
        Me.pnlTradeControls.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents cmdSave As System.Windows.Forms.Button
    Public WithEvents lblOVWarningLabel As System.Windows.Forms.Label
    Public WithEvents lblWarnings As System.Windows.Forms.Label
    Public WithEvents cmdClose As System.Windows.Forms.Button
    Public WithEvents ctlThrottleSettings1 As VelnoMex.ctlThrottleSettings
    Public WithEvents cmdSaveAs As System.Windows.Forms.Button
    Public WithEvents lblOVName As System.Windows.Forms.Label
    Public WithEvents cmbName As System.Windows.Forms.ComboBox
    Public WithEvents pnlTimeframe As System.Windows.Forms.Panel
    Friend WithEvents lblOVEvery As System.Windows.Forms.Label
    Friend WithEvents cmbTimeframeDayOfWeek As System.Windows.Forms.ComboBox
    Friend WithEvents cmbDayofWeek As System.Windows.Forms.ComboBox
    Friend WithEvents lblOVBars As System.Windows.Forms.Label
    Friend WithEvents txtNumBars As System.Windows.Forms.TextBox
    Public WithEvents lblMaxPercOfEquity As System.Windows.Forms.Label
    Public WithEvents txtMaxPercEquity As System.Windows.Forms.TextBox
    Public WithEvents ctlPrivoTraMarketStates1 As VelnoMex.ctlPrivoTraMarketStates
    Public WithEvents lineSeparator As System.Windows.Forms.GroupBox
    Public WithEvents cmdDebug As System.Windows.Forms.Button
    Public WithEvents lblOVSwitchingInterval As System.Windows.Forms.Label
    Public WithEvents chkEnableAutoSIM As System.Windows.Forms.CheckBox
    Public WithEvents cmdExit As System.Windows.Forms.Button
    Public WithEvents cmdTrade As System.Windows.Forms.Button
    Public WithEvents chkEnableAutoTrade As System.Windows.Forms.CheckBox
    Public WithEvents lblMode As System.Windows.Forms.Label
    Public WithEvents pnlTradeControls As System.Windows.Forms.Panel
    Friend WithEvents chkMarketState As System.Windows.Forms.CheckBox
    Friend WithEvents chkBars As System.Windows.Forms.CheckBox
    Friend WithEvents chkSpecificDay As System.Windows.Forms.CheckBox
    Friend WithEvents cmdAutoTradeSettings As System.Windows.Forms.Button
End Class
