#Region " Imports "

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Windows.Forms


#End Region

Partial Public Class frmOptions
    Inherits ZenveLor.frmBase

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOptions))
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.tabGeneral = New System.Windows.Forms.TabPage
        Me.fraSignalOptions = New System.Windows.Forms.GroupBox
        Me.txtSigTolerance = New System.Windows.Forms.TextBox
        Me.lblSigToleranceBars = New System.Windows.Forms.Label
        Me.lblSigTolerance = New System.Windows.Forms.Label
        Me.fraMisc = New System.Windows.Forms.GroupBox
        Me.chkRunAnalysisRegardlessOfNewTick = New System.Windows.Forms.CheckBox
        Me.cmbFontSize = New System.Windows.Forms.ComboBox
        Me.lblFontSize = New System.Windows.Forms.Label
        Me.chkConfirmClose = New System.Windows.Forms.CheckBox
        Me.chkUserInteractionOptimizations = New System.Windows.Forms.CheckBox
        Me.chkAskRTConnect = New System.Windows.Forms.CheckBox
        Me.cmbRealtimeStartup = New System.Windows.Forms.ComboBox
        Me.lblRealtimeStartUp = New System.Windows.Forms.Label
        Me.lblSeconds = New System.Windows.Forms.Label
        Me.lblInternetConnection = New System.Windows.Forms.Label
        Me.chkBoostPriority = New System.Windows.Forms.CheckBox
        Me.chkFLSeparate = New System.Windows.Forms.CheckBox
        Me.txtConnectTime = New System.Windows.Forms.TextBox
        Me.fraProductOptions = New System.Windows.Forms.GroupBox
        Me.cmbInformMeAbout = New System.Windows.Forms.ComboBox
        Me.lblInformNew = New System.Windows.Forms.Label
        Me.chkParticipateInFeedback = New System.Windows.Forms.CheckBox
        Me.fraStartup = New System.Windows.Forms.GroupBox
        Me.fraStartupOther = New System.Windows.Forms.GroupBox
        Me.chkQuickStart = New System.Windows.Forms.CheckBox
        Me.chkFoliofnStartup = New System.Windows.Forms.CheckBox
        Me.fraStartupProfile = New System.Windows.Forms.GroupBox
        Me.optStartupChooseProfile = New System.Windows.Forms.RadioButton
        Me.optStartupOpenLastProfile = New System.Windows.Forms.RadioButton
        Me.fraImportOption = New System.Windows.Forms.GroupBox
        Me.chkImportOnePlate = New System.Windows.Forms.CheckBox
        Me.tabRemote = New System.Windows.Forms.TabPage
        Me.fraOTRemoteSizing = New System.Windows.Forms.GroupBox
        Me.optToolbarButtonLarge = New System.Windows.Forms.RadioButton
        Me.optToolbarButtonMedium = New System.Windows.Forms.RadioButton
        Me.optToolbarButtonSmall = New System.Windows.Forms.RadioButton
        Me.cmbFLFontSize = New System.Windows.Forms.ComboBox
        Me.lblToolbarButtonSize = New System.Windows.Forms.Label
        Me.lblFLFontSize = New System.Windows.Forms.Label
        Me.fraDeviceSettings = New System.Windows.Forms.GroupBox
        Me.txtZoom = New System.Windows.Forms.TextBox
        Me.lblZoom = New System.Windows.Forms.Label
        Me.cmbHeight = New System.Windows.Forms.ComboBox
        Me.cmbWidth = New System.Windows.Forms.ComboBox
        Me.lblHeight = New System.Windows.Forms.Label
        Me.lblWidth = New System.Windows.Forms.Label
        Me.TabControlMain = New System.Windows.Forms.TabControl
        Me.tabChartOptions = New System.Windows.Forms.TabPage
        Me.fraChartTabs = New System.Windows.Forms.GroupBox
        Me.chkEnableChartTabs = New System.Windows.Forms.CheckBox
        Me.chkNewsFundamentals = New System.Windows.Forms.CheckBox
        Me.fraSynchCrossHairs = New System.Windows.Forms.GroupBox
        Me.chkDisableCrossHairs = New System.Windows.Forms.CheckBox
        Me.chkSyncChrosshairs = New System.Windows.Forms.CheckBox
        Me.fraMTCZoom = New System.Windows.Forms.GroupBox
        Me.lblMTCActivates = New System.Windows.Forms.Label
        Me.pnlMTCZoom = New System.Windows.Forms.Panel
        Me.lblMTCNumRecIncrement = New System.Windows.Forms.Label
        Me.chkMTCEnabled = New System.Windows.Forms.CheckBox
        Me.txtMTCNumRecIncrement = New System.Windows.Forms.TextBox
        Me.chkMTZAutomatic = New System.Windows.Forms.CheckBox
        Me.lblMTCNumRecIncrementPERC = New System.Windows.Forms.Label
        Me.lblMTCPixelsToSwitchPX = New System.Windows.Forms.Label
        Me.lblMinMTCPixelsPerBar = New System.Windows.Forms.Label
        Me.txtMTCPixelsToSwitch = New System.Windows.Forms.TextBox
        Me.txtMinMTCPixelsPerBar = New System.Windows.Forms.TextBox
        Me.lblMTCPixelsToSwitch = New System.Windows.Forms.Label
        Me.lblMinMTCPixelsPerBarPX = New System.Windows.Forms.Label
        Me.optMultiTimeframeZoom = New System.Windows.Forms.RadioButton
        Me.optMultiTimeframeCandles = New System.Windows.Forms.RadioButton
        Me.fraChartSpeed = New System.Windows.Forms.GroupBox
        Me.optChartSpeedFocusListSignalOnly = New System.Windows.Forms.RadioButton
        Me.optChartSpeedCacheAllSignals = New System.Windows.Forms.RadioButton
        Me.optChartSpeedVoteLineOnly = New System.Windows.Forms.RadioButton
        Me.optChartSpeedAnalyzeEntireChart = New System.Windows.Forms.RadioButton
        Me.fraCharts = New System.Windows.Forms.GroupBox
        Me.chkAutoAdjustMargin = New System.Windows.Forms.CheckBox
        Me.fraTemplateOptions = New System.Windows.Forms.GroupBox
        Me.chkAutomaticChartTemplate = New System.Windows.Forms.CheckBox
        Me.optEditChartAsk = New System.Windows.Forms.RadioButton
        Me.optEditChartCreateCustom = New System.Windows.Forms.RadioButton
        Me.optEditChartUpdateTemplate = New System.Windows.Forms.RadioButton
        Me.tabData = New System.Windows.Forms.TabPage
        Me.fraMarketSymbol = New System.Windows.Forms.GroupBox
        Me.lblMarketSymbol = New System.Windows.Forms.Label
        Me.txtMarketSymbol = New System.Windows.Forms.TextBox
        Me.fraOptionsModelingData = New System.Windows.Forms.GroupBox
        Me.optModelingDataFirstUse = New System.Windows.Forms.RadioButton
        Me.optModelingDataManual = New System.Windows.Forms.RadioButton
        Me.optModelingDataWhenOpenProfile = New System.Windows.Forms.RadioButton
        Me.fraOptionsSettings = New System.Windows.Forms.GroupBox
        Me.updownUpdateChainFrequency = New System.Windows.Forms.NumericUpDown
        Me.lblUpdateChainSeconds = New System.Windows.Forms.Label
        Me.lblUpdateChainFrequency = New System.Windows.Forms.Label
        Me.fraOmniData = New System.Windows.Forms.GroupBox
        Me.chkAutoFundDistributions = New System.Windows.Forms.CheckBox
        Me.chkAutoStockDividends = New System.Windows.Forms.CheckBox
        Me.chkAutoStockSplits = New System.Windows.Forms.CheckBox
        Me.fraFiltering = New System.Windows.Forms.GroupBox
        Me.optDontFilterBadTicks = New System.Windows.Forms.RadioButton
        Me.optFilterBadTicksOT2008 = New System.Windows.Forms.RadioButton
        Me.optFilterBadTicksVT7 = New System.Windows.Forms.RadioButton
        Me.optFilterBadTicks = New System.Windows.Forms.RadioButton
        Me.tabLabMode = New System.Windows.Forms.TabPage
        Me.chkFutureBarsLabMode = New System.Windows.Forms.CheckBox
        Me.tabToolbars = New System.Windows.Forms.TabPage
        Me.chkDrawingTBQuickClick = New System.Windows.Forms.CheckBox
        Me.tabPlayback = New System.Windows.Forms.TabPage
        Me.fraPlayback = New System.Windows.Forms.GroupBox
        Me.chkPlaySort = New System.Windows.Forms.CheckBox
        Me.fraOptions = New System.Windows.Forms.GroupBox
        Me.optPlaybackRightDate = New System.Windows.Forms.RadioButton
        Me.optPlaybackHistoryBar = New System.Windows.Forms.RadioButton
        Me.fraSim = New System.Windows.Forms.GroupBox
        Me.chkFutureBars = New System.Windows.Forms.CheckBox
        Me.tabGroupSignal = New System.Windows.Forms.TabPage
        Me.fraMeas = New System.Windows.Forms.GroupBox
        Me.optMeasConsensus = New System.Windows.Forms.RadioButton
        Me.optMeasChart = New System.Windows.Forms.RadioButton
        Me.fraGroupSignal = New System.Windows.Forms.GroupBox
        Me.fraVotingMethod = New System.Windows.Forms.GroupBox
        Me.lblAtLeast = New System.Windows.Forms.Label
        Me.txtPercent = New System.Windows.Forms.TextBox
        Me.optVoteAtLeast = New System.Windows.Forms.RadioButton
        Me.optVoteAll = New System.Windows.Forms.RadioButton
        Me.optVoteMajority = New System.Windows.Forms.RadioButton
        Me.txtBars = New System.Windows.Forms.TextBox
        Me.lblBars = New System.Windows.Forms.Label
        Me.lblLookbackPeriod = New System.Windows.Forms.Label
        Me.optConsensus = New System.Windows.Forms.RadioButton
        Me.optChart = New System.Windows.Forms.RadioButton
        Me.tabFocusList = New System.Windows.Forms.TabPage
        Me.fraInteraction = New System.Windows.Forms.GroupBox
        Me.chkEnableSymbolTargeting = New System.Windows.Forms.CheckBox
        Me.chkDisableZoomWithSymDblClick = New System.Windows.Forms.CheckBox
        Me.fraLeadingIndicator = New System.Windows.Forms.GroupBox
        Me.lblViewMode = New System.Windows.Forms.Label
        Me.optNormal = New System.Windows.Forms.RadioButton
        Me.optExtended = New System.Windows.Forms.RadioButton
        Me.tabMultiWindow = New System.Windows.Forms.TabPage
        Me.lblMultiWindowPositions = New System.Windows.Forms.Label
        Me.lblMultiWindowCharts = New System.Windows.Forms.Label
        Me.cmbMultiWindowPositions = New System.Windows.Forms.ComboBox
        Me.cmbMultiWindowCharts = New System.Windows.Forms.ComboBox
        Me.cmbMultiWindowMap = New System.Windows.Forms.ComboBox
        Me.lblMultiWindowMap = New System.Windows.Forms.Label
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.chkDownloadOptionsModelingData = New System.Windows.Forms.CheckBox
        Me.chkDownloadHistoricalFundamentalData = New System.Windows.Forms.CheckBox
        Me.chkDownloadCurrentFundamentalData = New System.Windows.Forms.CheckBox
        Me.chkDownloadPremiumSubscriptions = New System.Windows.Forms.CheckBox
        Me.chkSyncMarketScans = New System.Windows.Forms.CheckBox
        Me.chkShowOmniVestAccounts = New System.Windows.Forms.CheckBox
        Me.fraOmniScanSettings = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.numScanTradingDays = New System.Windows.Forms.NumericUpDown
        Me.optScanRecent = New System.Windows.Forms.RadioButton
        Me.optScanLastTradingDay = New System.Windows.Forms.RadioButton
        Me.optScanAll = New System.Windows.Forms.RadioButton
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tabGeneral.SuspendLayout()
        Me.fraSignalOptions.SuspendLayout()
        Me.fraMisc.SuspendLayout()
        Me.fraProductOptions.SuspendLayout()
        Me.fraStartup.SuspendLayout()
        Me.fraStartupOther.SuspendLayout()
        Me.fraStartupProfile.SuspendLayout()
        Me.fraImportOption.SuspendLayout()
        Me.tabRemote.SuspendLayout()
        Me.fraOTRemoteSizing.SuspendLayout()
        Me.fraDeviceSettings.SuspendLayout()
        Me.TabControlMain.SuspendLayout()
        Me.tabChartOptions.SuspendLayout()
        Me.fraChartTabs.SuspendLayout()
        Me.fraSynchCrossHairs.SuspendLayout()
        Me.fraMTCZoom.SuspendLayout()
        Me.pnlMTCZoom.SuspendLayout()
        Me.fraChartSpeed.SuspendLayout()
        Me.fraCharts.SuspendLayout()
        Me.fraTemplateOptions.SuspendLayout()
        Me.tabData.SuspendLayout()
        Me.fraMarketSymbol.SuspendLayout()
        Me.fraOptionsModelingData.SuspendLayout()
        Me.fraOptionsSettings.SuspendLayout()
        CType(Me.updownUpdateChainFrequency, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraOmniData.SuspendLayout()
        Me.fraFiltering.SuspendLayout()
        Me.tabLabMode.SuspendLayout()
        Me.tabToolbars.SuspendLayout()
        Me.tabPlayback.SuspendLayout()
        Me.fraPlayback.SuspendLayout()
        Me.fraOptions.SuspendLayout()
        Me.fraSim.SuspendLayout()
        Me.tabGroupSignal.SuspendLayout()
        Me.fraMeas.SuspendLayout()
        Me.fraGroupSignal.SuspendLayout()
        Me.fraVotingMethod.SuspendLayout()
        Me.tabFocusList.SuspendLayout()
        Me.fraInteraction.SuspendLayout()
        Me.fraLeadingIndicator.SuspendLayout()
        Me.tabMultiWindow.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.fraOmniScanSettings.SuspendLayout()
        CType(Me.numScanTradingDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(409, 488)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(477, 488)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "&OK"
        '
        'tabGeneral
        '
        Me.tabGeneral.Controls.Add(Me.fraSignalOptions)
        Me.tabGeneral.Controls.Add(Me.fraMisc)
        Me.tabGeneral.Controls.Add(Me.fraProductOptions)
        Me.tabGeneral.Controls.Add(Me.fraStartup)
        Me.tabGeneral.Location = New System.Drawing.Point(4, 40)
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.Size = New System.Drawing.Size(533, 434)
        Me.tabGeneral.TabIndex = 0
        Me.tabGeneral.Text = INI_SECT_GENERAL
        Me.tabGeneral.UseVisualStyleBackColor = True
        '
        'fraSignalOptions
        '
        Me.fraSignalOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraSignalOptions.Controls.Add(Me.txtSigTolerance)
        Me.fraSignalOptions.Controls.Add(Me.lblSigToleranceBars)
        Me.fraSignalOptions.Controls.Add(Me.lblSigTolerance)
        Me.fraSignalOptions.Location = New System.Drawing.Point(0, 360)
        Me.fraSignalOptions.Name = "fraSignalOptions"
        Me.fraSignalOptions.Size = New System.Drawing.Size(508, 45)
        Me.fraSignalOptions.TabIndex = 4
        Me.fraSignalOptions.TabStop = False
        Me.fraSignalOptions.Text = "Signal Options"
        '
        'txtSigTolerance
        '
        Me.txtSigTolerance.Location = New System.Drawing.Point(156, 16)
        Me.txtSigTolerance.MaxLength = 4
        Me.txtSigTolerance.Name = "txtSigTolerance"
        Me.txtSigTolerance.Size = New System.Drawing.Size(36, 20)
        Me.txtSigTolerance.TabIndex = 8
        Me.txtSigTolerance.Text = "0"
        '
        'lblSigToleranceBars
        '
        Me.lblSigToleranceBars.Location = New System.Drawing.Point(196, 24)
        Me.lblSigToleranceBars.Name = "lblSigToleranceBars"
        Me.lblSigToleranceBars.Size = New System.Drawing.Size(60, 16)
        Me.lblSigToleranceBars.TabIndex = 7
        Me.lblSigToleranceBars.Text = "bars."
        '
        'lblSigTolerance
        '
        Me.lblSigTolerance.Location = New System.Drawing.Point(6, 20)
        Me.lblSigTolerance.Name = "lblSigTolerance"
        Me.lblSigTolerance.Size = New System.Drawing.Size(134, 16)
        Me.lblSigTolerance.TabIndex = 6
        Me.lblSigTolerance.Text = "Lookback for Signal:"
        '
        'fraMisc
        '
        Me.fraMisc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraMisc.Controls.Add(Me.chkRunAnalysisRegardlessOfNewTick)
        Me.fraMisc.Controls.Add(Me.cmbFontSize)
        Me.fraMisc.Controls.Add(Me.lblFontSize)
        Me.fraMisc.Controls.Add(Me.chkConfirmClose)
        Me.fraMisc.Controls.Add(Me.chkUserInteractionOptimizations)
        Me.fraMisc.Controls.Add(Me.chkAskRTConnect)
        Me.fraMisc.Controls.Add(Me.cmbRealtimeStartup)
        Me.fraMisc.Controls.Add(Me.lblRealtimeStartUp)
        Me.fraMisc.Controls.Add(Me.lblSeconds)
        Me.fraMisc.Controls.Add(Me.lblInternetConnection)
        Me.fraMisc.Controls.Add(Me.chkBoostPriority)
        Me.fraMisc.Controls.Add(Me.chkFLSeparate)
        Me.fraMisc.Controls.Add(Me.txtConnectTime)
        Me.fraMisc.Location = New System.Drawing.Point(0, 153)
        Me.fraMisc.Name = "fraMisc"
        Me.fraMisc.Size = New System.Drawing.Size(508, 205)
        Me.fraMisc.TabIndex = 2
        Me.fraMisc.TabStop = False
        Me.fraMisc.Text = "Misc"
        '
        'chkRunAnalysisRegardlessOfNewTick
        '
        Me.chkRunAnalysisRegardlessOfNewTick.AutoSize = True
        Me.chkRunAnalysisRegardlessOfNewTick.Location = New System.Drawing.Point(8, 118)
        Me.chkRunAnalysisRegardlessOfNewTick.Name = "chkRunAnalysisRegardlessOfNewTick"
        Me.chkRunAnalysisRegardlessOfNewTick.Size = New System.Drawing.Size(206, 17)
        Me.chkRunAnalysisRegardlessOfNewTick.TabIndex = 12
        Me.chkRunAnalysisRegardlessOfNewTick.Text = "Run Analysis Regardless Of New Tick"
        Me.ToolTip1.SetToolTip(Me.chkRunAnalysisRegardlessOfNewTick, resources.GetString("chkRunAnalysisRegardlessOfNewTick.ToolTip"))
        Me.chkRunAnalysisRegardlessOfNewTick.UseVisualStyleBackColor = True
        '
        'cmbFontSize
        '
        Me.cmbFontSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFontSize.Items.AddRange(New Object() {"8", "10", "12", "14"})
        Me.cmbFontSize.Location = New System.Drawing.Point(154, 91)
        Me.cmbFontSize.Name = "cmbFontSize"
        Me.cmbFontSize.Size = New System.Drawing.Size(65, 21)
        Me.cmbFontSize.TabIndex = 11
        '
        'lblFontSize
        '
        Me.lblFontSize.Location = New System.Drawing.Point(7, 95)
        Me.lblFontSize.Name = "lblFontSize"
        Me.lblFontSize.Size = New System.Drawing.Size(141, 16)
        Me.lblFontSize.TabIndex = 10
        Me.lblFontSize.Text = "Grids Font Size:"
        '
        'chkConfirmClose
        '
        Me.chkConfirmClose.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkConfirmClose.Checked = True
        Me.chkConfirmClose.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkConfirmClose.Location = New System.Drawing.Point(8, 182)
        Me.chkConfirmClose.Name = "chkConfirmClose"
        Me.chkConfirmClose.Size = New System.Drawing.Size(486, 17)
        Me.chkConfirmClose.TabIndex = 0
        Me.chkConfirmClose.Text = "Confirm on closing of VT?"
        '
        'chkUserInteractionOptimizations
        '
        Me.chkUserInteractionOptimizations.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkUserInteractionOptimizations.Location = New System.Drawing.Point(8, 159)
        Me.chkUserInteractionOptimizations.Name = "chkUserInteractionOptimizations"
        Me.chkUserInteractionOptimizations.Size = New System.Drawing.Size(486, 17)
        Me.chkUserInteractionOptimizations.TabIndex = 9
        Me.chkUserInteractionOptimizations.Text = "Enable user interaction optimizations during real-time sessions"
        '
        'chkAskRTConnect
        '
        Me.chkAskRTConnect.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAskRTConnect.Location = New System.Drawing.Point(16, 29)
        Me.chkAskRTConnect.Name = "chkAskRTConnect"
        Me.chkAskRTConnect.Size = New System.Drawing.Size(492, 18)
        Me.chkAskRTConnect.TabIndex = 2
        Me.chkAskRTConnect.Text = "Ask whether to connect to the realtime datafeed on startup."
        '
        'cmbRealtimeStartup
        '
        Me.cmbRealtimeStartup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbRealtimeStartup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRealtimeStartup.Items.AddRange(New Object() {"Always", "On opening an RT Profile", "Manually"})
        Me.cmbRealtimeStartup.Location = New System.Drawing.Point(156, 64)
        Me.cmbRealtimeStartup.Name = "cmbRealtimeStartup"
        Me.cmbRealtimeStartup.Size = New System.Drawing.Size(348, 21)
        Me.cmbRealtimeStartup.TabIndex = 6
        '
        'lblRealtimeStartUp
        '
        Me.lblRealtimeStartUp.Location = New System.Drawing.Point(6, 68)
        Me.lblRealtimeStartUp.Name = "lblRealtimeStartUp"
        Me.lblRealtimeStartUp.Size = New System.Drawing.Size(144, 16)
        Me.lblRealtimeStartUp.TabIndex = 5
        Me.lblRealtimeStartUp.Text = "Realtime starts:"
        '
        'lblSeconds
        '
        Me.lblSeconds.Location = New System.Drawing.Point(272, 20)
        Me.lblSeconds.Name = "lblSeconds"
        Me.lblSeconds.Size = New System.Drawing.Size(60, 16)
        Me.lblSeconds.TabIndex = 3
        Me.lblSeconds.Text = "seconds."
        '
        'lblInternetConnection
        '
        Me.lblInternetConnection.Location = New System.Drawing.Point(5, 19)
        Me.lblInternetConnection.Name = "lblInternetConnection"
        Me.lblInternetConnection.Size = New System.Drawing.Size(216, 16)
        Me.lblInternetConnection.TabIndex = 1
        Me.lblInternetConnection.Text = "Timeout for internet connection attempts:"
        '
        'chkBoostPriority
        '
        Me.chkBoostPriority.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkBoostPriority.Location = New System.Drawing.Point(8, 138)
        Me.chkBoostPriority.Name = "chkBoostPriority"
        Me.chkBoostPriority.Size = New System.Drawing.Size(486, 17)
        Me.chkBoostPriority.TabIndex = 7
        Me.chkBoostPriority.Text = "Boost CPU priority while backtesting/voting."
        '
        'chkFLSeparate
        '
        Me.chkFLSeparate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkFLSeparate.Location = New System.Drawing.Point(8, 44)
        Me.chkFLSeparate.Name = "chkFLSeparate"
        Me.chkFLSeparate.Size = New System.Drawing.Size(492, 18)
        Me.chkFLSeparate.TabIndex = 4
        Me.chkFLSeparate.Text = "&Focus List is separate from OT."
        '
        'txtConnectTime
        '
        Me.txtConnectTime.Location = New System.Drawing.Point(232, 16)
        Me.txtConnectTime.MaxLength = 3
        Me.txtConnectTime.Name = "txtConnectTime"
        Me.txtConnectTime.Size = New System.Drawing.Size(36, 20)
        Me.txtConnectTime.TabIndex = 1
        '
        'fraProductOptions
        '
        Me.fraProductOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraProductOptions.Controls.Add(Me.cmbInformMeAbout)
        Me.fraProductOptions.Controls.Add(Me.lblInformNew)
        Me.fraProductOptions.Controls.Add(Me.chkParticipateInFeedback)
        Me.fraProductOptions.Location = New System.Drawing.Point(0, 81)
        Me.fraProductOptions.Name = "fraProductOptions"
        Me.fraProductOptions.Size = New System.Drawing.Size(508, 70)
        Me.fraProductOptions.TabIndex = 1
        Me.fraProductOptions.TabStop = False
        Me.fraProductOptions.Text = "Product Options"
        '
        'cmbInformMeAbout
        '
        Me.cmbInformMeAbout.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbInformMeAbout.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbInformMeAbout.ItemHeight = 13
        Me.cmbInformMeAbout.Items.AddRange(New Object() {"Releases", "Pre-Releases", "Don't inform me"})
        Me.cmbInformMeAbout.Location = New System.Drawing.Point(156, 40)
        Me.cmbInformMeAbout.Name = "cmbInformMeAbout"
        Me.cmbInformMeAbout.Size = New System.Drawing.Size(348, 21)
        Me.cmbInformMeAbout.TabIndex = 2
        '
        'lblInformNew
        '
        Me.lblInformNew.Location = New System.Drawing.Point(6, 45)
        Me.lblInformNew.Name = "lblInformNew"
        Me.lblInformNew.Size = New System.Drawing.Size(120, 16)
        Me.lblInformNew.TabIndex = 1
        Me.lblInformNew.Text = "Inform me about new:"
        '
        'chkParticipateInFeedback
        '
        Me.chkParticipateInFeedback.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkParticipateInFeedback.Location = New System.Drawing.Point(8, 16)
        Me.chkParticipateInFeedback.Name = "chkParticipateInFeedback"
        Me.chkParticipateInFeedback.Size = New System.Drawing.Size(496, 16)
        Me.chkParticipateInFeedback.TabIndex = 0
        Me.chkParticipateInFeedback.Text = "&Submit errors to Dalriza Systems."
        '
        'fraStartup
        '
        Me.fraStartup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraStartup.Controls.Add(Me.fraStartupOther)
        Me.fraStartup.Controls.Add(Me.fraStartupProfile)
        Me.fraStartup.Controls.Add(Me.fraImportOption)
        Me.fraStartup.Location = New System.Drawing.Point(0, 4)
        Me.fraStartup.Name = "fraStartup"
        Me.fraStartup.Size = New System.Drawing.Size(508, 75)
        Me.fraStartup.TabIndex = 0
        Me.fraStartup.TabStop = False
        Me.fraStartup.Text = "Startup Options"
        '
        'fraStartupOther
        '
        Me.fraStartupOther.Controls.Add(Me.chkQuickStart)
        Me.fraStartupOther.Controls.Add(Me.chkFoliofnStartup)
        Me.fraStartupOther.Location = New System.Drawing.Point(6, 14)
        Me.fraStartupOther.Name = "fraStartupOther"
        Me.fraStartupOther.Size = New System.Drawing.Size(251, 54)
        Me.fraStartupOther.TabIndex = 1
        Me.fraStartupOther.TabStop = False
        '
        'chkQuickStart
        '
        Me.chkQuickStart.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkQuickStart.Location = New System.Drawing.Point(6, 10)
        Me.chkQuickStart.Name = "chkQuickStart"
        Me.chkQuickStart.Size = New System.Drawing.Size(239, 18)
        Me.chkQuickStart.TabIndex = 0
        Me.chkQuickStart.Text = "Display &QuickStart tutorial on startup."
        '
        'chkFoliofnStartup
        '
        Me.chkFoliofnStartup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkFoliofnStartup.Location = New System.Drawing.Point(6, 33)
        Me.chkFoliofnStartup.Name = "chkFoliofnStartup"
        Me.chkFoliofnStartup.Size = New System.Drawing.Size(239, 18)
        Me.chkFoliofnStartup.TabIndex = 1
        Me.chkFoliofnStartup.Text = "Launch FOLIOfn on startup."
        '
        'fraStartupProfile
        '
        Me.fraStartupProfile.Controls.Add(Me.optStartupChooseProfile)
        Me.fraStartupProfile.Controls.Add(Me.optStartupOpenLastProfile)
        Me.fraStartupProfile.Location = New System.Drawing.Point(265, 14)
        Me.fraStartupProfile.Name = "fraStartupProfile"
        Me.fraStartupProfile.Size = New System.Drawing.Size(237, 54)
        Me.fraStartupProfile.TabIndex = 2
        Me.fraStartupProfile.TabStop = False
        '
        'optStartupChooseProfile
        '
        Me.optStartupChooseProfile.AutoSize = True
        Me.optStartupChooseProfile.Location = New System.Drawing.Point(10, 31)
        Me.optStartupChooseProfile.Name = "optStartupChooseProfile"
        Me.optStartupChooseProfile.Size = New System.Drawing.Size(191, 17)
        Me.optStartupChooseProfile.TabIndex = 1
        Me.optStartupChooseProfile.TabStop = True
        Me.optStartupChooseProfile.Text = "Let me choose what profile to open"
        Me.optStartupChooseProfile.UseVisualStyleBackColor = True
        '
        'optStartupOpenLastProfile
        '
        Me.optStartupOpenLastProfile.AutoSize = True
        Me.optStartupOpenLastProfile.Location = New System.Drawing.Point(10, 10)
        Me.optStartupOpenLastProfile.Name = "optStartupOpenLastProfile"
        Me.optStartupOpenLastProfile.Size = New System.Drawing.Size(119, 17)
        Me.optStartupOpenLastProfile.TabIndex = 0
        Me.optStartupOpenLastProfile.TabStop = True
        Me.optStartupOpenLastProfile.Text = "Open the last profile"
        Me.optStartupOpenLastProfile.UseVisualStyleBackColor = True
        '
        'fraImportOption
        '
        Me.fraImportOption.Controls.Add(Me.chkImportOnePlate)
        Me.fraImportOption.Location = New System.Drawing.Point(258, 62)
        Me.fraImportOption.Name = "fraImportOption"
        Me.fraImportOption.Size = New System.Drawing.Size(237, 51)
        Me.fraImportOption.TabIndex = 2
        Me.fraImportOption.TabStop = False
        Me.fraImportOption.Text = "Import Option"
        '
        'chkImportOnePlate
        '
        Me.chkImportOnePlate.AutoSize = True
        Me.chkImportOnePlate.Location = New System.Drawing.Point(6, 19)
        Me.chkImportOnePlate.Name = "chkImportOnePlate"
        Me.chkImportOnePlate.Size = New System.Drawing.Size(162, 17)
        Me.chkImportOnePlate.TabIndex = 0
        Me.chkImportOnePlate.Text = "Import symbols into one plate"
        Me.chkImportOnePlate.UseVisualStyleBackColor = True
        '
        'tabRemote
        '
        Me.tabRemote.Controls.Add(Me.fraOTRemoteSizing)
        Me.tabRemote.Controls.Add(Me.fraDeviceSettings)
        Me.tabRemote.Location = New System.Drawing.Point(4, 40)
        Me.tabRemote.Name = "tabRemote"
        Me.tabRemote.Size = New System.Drawing.Size(533, 434)
        Me.tabRemote.TabIndex = 1
        Me.tabRemote.Text = INI_SECT_REMOTE
        Me.tabRemote.UseVisualStyleBackColor = True
        '
        'fraOTRemoteSizing
        '
        Me.fraOTRemoteSizing.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraOTRemoteSizing.Controls.Add(Me.optToolbarButtonLarge)
        Me.fraOTRemoteSizing.Controls.Add(Me.optToolbarButtonMedium)
        Me.fraOTRemoteSizing.Controls.Add(Me.optToolbarButtonSmall)
        Me.fraOTRemoteSizing.Controls.Add(Me.cmbFLFontSize)
        Me.fraOTRemoteSizing.Controls.Add(Me.lblToolbarButtonSize)
        Me.fraOTRemoteSizing.Controls.Add(Me.lblFLFontSize)
        Me.fraOTRemoteSizing.Location = New System.Drawing.Point(4, 104)
        Me.fraOTRemoteSizing.Name = "fraOTRemoteSizing"
        Me.fraOTRemoteSizing.Size = New System.Drawing.Size(504, 104)
        Me.fraOTRemoteSizing.TabIndex = 1
        Me.fraOTRemoteSizing.TabStop = False
        Me.fraOTRemoteSizing.Text = "OT Sizing"
        '
        'optToolbarButtonLarge
        '
        Me.optToolbarButtonLarge.Location = New System.Drawing.Point(176, 84)
        Me.optToolbarButtonLarge.Name = "optToolbarButtonLarge"
        Me.optToolbarButtonLarge.Size = New System.Drawing.Size(72, 16)
        Me.optToolbarButtonLarge.TabIndex = 6
        Me.optToolbarButtonLarge.Text = "Large"
        '
        'optToolbarButtonMedium
        '
        Me.optToolbarButtonMedium.Location = New System.Drawing.Point(176, 64)
        Me.optToolbarButtonMedium.Name = "optToolbarButtonMedium"
        Me.optToolbarButtonMedium.Size = New System.Drawing.Size(72, 16)
        Me.optToolbarButtonMedium.TabIndex = 4
        Me.optToolbarButtonMedium.Text = "Medium"
        '
        'optToolbarButtonSmall
        '
        Me.optToolbarButtonSmall.Checked = True
        Me.optToolbarButtonSmall.Location = New System.Drawing.Point(176, 44)
        Me.optToolbarButtonSmall.Name = "optToolbarButtonSmall"
        Me.optToolbarButtonSmall.Size = New System.Drawing.Size(72, 16)
        Me.optToolbarButtonSmall.TabIndex = 3
        Me.optToolbarButtonSmall.TabStop = True
        Me.optToolbarButtonSmall.Text = "Small"
        '
        'cmbFLFontSize
        '
        Me.cmbFLFontSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFLFontSize.Items.AddRange(New Object() {"8", "10", "12", "14", "16"})
        Me.cmbFLFontSize.Location = New System.Drawing.Point(176, 16)
        Me.cmbFLFontSize.Name = "cmbFLFontSize"
        Me.cmbFLFontSize.Size = New System.Drawing.Size(100, 21)
        Me.cmbFLFontSize.TabIndex = 2
        '
        'lblToolbarButtonSize
        '
        Me.lblToolbarButtonSize.Location = New System.Drawing.Point(8, 40)
        Me.lblToolbarButtonSize.Name = "lblToolbarButtonSize"
        Me.lblToolbarButtonSize.Size = New System.Drawing.Size(152, 16)
        Me.lblToolbarButtonSize.TabIndex = 1
        Me.lblToolbarButtonSize.Text = "Toolbar Button Size:"
        '
        'lblFLFontSize
        '
        Me.lblFLFontSize.Location = New System.Drawing.Point(8, 16)
        Me.lblFLFontSize.Name = "lblFLFontSize"
        Me.lblFLFontSize.Size = New System.Drawing.Size(152, 16)
        Me.lblFLFontSize.TabIndex = 0
        Me.lblFLFontSize.Text = "FL Font Size:"
        '
        'fraDeviceSettings
        '
        Me.fraDeviceSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraDeviceSettings.Controls.Add(Me.txtZoom)
        Me.fraDeviceSettings.Controls.Add(Me.lblZoom)
        Me.fraDeviceSettings.Controls.Add(Me.cmbHeight)
        Me.fraDeviceSettings.Controls.Add(Me.cmbWidth)
        Me.fraDeviceSettings.Controls.Add(Me.lblHeight)
        Me.fraDeviceSettings.Controls.Add(Me.lblWidth)
        Me.fraDeviceSettings.Location = New System.Drawing.Point(4, 4)
        Me.fraDeviceSettings.Name = "fraDeviceSettings"
        Me.fraDeviceSettings.Size = New System.Drawing.Size(504, 92)
        Me.fraDeviceSettings.TabIndex = 0
        Me.fraDeviceSettings.TabStop = False
        Me.fraDeviceSettings.Text = "Remote Device Settings"
        '
        'txtZoom
        '
        Me.txtZoom.Location = New System.Drawing.Point(176, 64)
        Me.txtZoom.MaxLength = 3
        Me.txtZoom.Name = "txtZoom"
        Me.txtZoom.Size = New System.Drawing.Size(40, 20)
        Me.txtZoom.TabIndex = 5
        Me.txtZoom.Text = "100"
        '
        'lblZoom
        '
        Me.lblZoom.Location = New System.Drawing.Point(8, 68)
        Me.lblZoom.Name = "lblZoom"
        Me.lblZoom.Size = New System.Drawing.Size(160, 16)
        Me.lblZoom.TabIndex = 4
        Me.lblZoom.Text = "Device Zoom %:"
        '
        'cmbHeight
        '
        Me.cmbHeight.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbHeight.Items.AddRange(New Object() {"240", "320", "480", "600", "640", "800", "1024", "1200", "1280", "1600"})
        Me.cmbHeight.Location = New System.Drawing.Point(176, 40)
        Me.cmbHeight.Name = "cmbHeight"
        Me.cmbHeight.Size = New System.Drawing.Size(100, 21)
        Me.cmbHeight.TabIndex = 3
        '
        'cmbWidth
        '
        Me.cmbWidth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbWidth.Items.AddRange(New Object() {"240", "320", "480", "600", "640", "800", "1024", "1200", "1280", "1600"})
        Me.cmbWidth.Location = New System.Drawing.Point(176, 16)
        Me.cmbWidth.Name = "cmbWidth"
        Me.cmbWidth.Size = New System.Drawing.Size(100, 21)
        Me.cmbWidth.TabIndex = 2
        '
        'lblHeight
        '
        Me.lblHeight.Location = New System.Drawing.Point(8, 44)
        Me.lblHeight.Name = "lblHeight"
        Me.lblHeight.Size = New System.Drawing.Size(160, 16)
        Me.lblHeight.TabIndex = 1
        Me.lblHeight.Text = "Device Screen Height:"
        '
        'lblWidth
        '
        Me.lblWidth.Location = New System.Drawing.Point(8, 20)
        Me.lblWidth.Name = "lblWidth"
        Me.lblWidth.Size = New System.Drawing.Size(160, 16)
        Me.lblWidth.TabIndex = 0
        Me.lblWidth.Text = "Device Screen Width:"
        '
        'TabControlMain
        '
        Me.TabControlMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControlMain.Controls.Add(Me.tabGeneral)
        Me.TabControlMain.Controls.Add(Me.tabChartOptions)
        Me.TabControlMain.Controls.Add(Me.tabData)
        Me.TabControlMain.Controls.Add(Me.tabLabMode)
        Me.TabControlMain.Controls.Add(Me.tabRemote)
        Me.TabControlMain.Controls.Add(Me.tabToolbars)
        Me.TabControlMain.Controls.Add(Me.tabPlayback)
        Me.TabControlMain.Controls.Add(Me.tabGroupSignal)
        Me.TabControlMain.Controls.Add(Me.tabFocusList)
        Me.TabControlMain.Controls.Add(Me.tabMultiWindow)
        Me.TabControlMain.Controls.Add(Me.TabPage1)
        Me.TabControlMain.ItemSize = New System.Drawing.Size(49, 18)
        Me.TabControlMain.Location = New System.Drawing.Point(0, 4)
        Me.TabControlMain.Multiline = True
        Me.TabControlMain.Name = "TabControlMain"
        Me.TabControlMain.SelectedIndex = 0
        Me.TabControlMain.Size = New System.Drawing.Size(541, 478)
        Me.TabControlMain.TabIndex = 0
        '
        'tabChartOptions
        '
        Me.tabChartOptions.Controls.Add(Me.fraChartTabs)
        Me.tabChartOptions.Controls.Add(Me.fraSynchCrossHairs)
        Me.tabChartOptions.Controls.Add(Me.fraMTCZoom)
        Me.tabChartOptions.Controls.Add(Me.fraChartSpeed)
        Me.tabChartOptions.Controls.Add(Me.fraCharts)
        Me.tabChartOptions.Controls.Add(Me.fraTemplateOptions)
        Me.tabChartOptions.Location = New System.Drawing.Point(4, 40)
        Me.tabChartOptions.Name = "tabChartOptions"
        Me.tabChartOptions.Size = New System.Drawing.Size(533, 434)
        Me.tabChartOptions.TabIndex = 2
        Me.tabChartOptions.Text = "Chart Options"
        Me.tabChartOptions.UseVisualStyleBackColor = True
        '
        'fraChartTabs
        '
        Me.fraChartTabs.Controls.Add(Me.chkEnableChartTabs)
        Me.fraChartTabs.Controls.Add(Me.chkNewsFundamentals)
        Me.fraChartTabs.Location = New System.Drawing.Point(4, 176)
        Me.fraChartTabs.Name = "fraChartTabs"
        Me.fraChartTabs.Size = New System.Drawing.Size(524, 48)
        Me.fraChartTabs.TabIndex = 5
        Me.fraChartTabs.TabStop = False
        Me.fraChartTabs.Text = "Chart Tabs"
        '
        'chkEnableChartTabs
        '
        Me.chkEnableChartTabs.AutoSize = True
        Me.chkEnableChartTabs.Location = New System.Drawing.Point(8, 19)
        Me.chkEnableChartTabs.Name = "chkEnableChartTabs"
        Me.chkEnableChartTabs.Size = New System.Drawing.Size(117, 17)
        Me.chkEnableChartTabs.TabIndex = 1
        Me.chkEnableChartTabs.Text = "Enable Chart Tabs."
        '
        'chkNewsFundamentals
        '
        Me.chkNewsFundamentals.AutoSize = True
        Me.chkNewsFundamentals.Location = New System.Drawing.Point(158, 19)
        Me.chkNewsFundamentals.Name = "chkNewsFundamentals"
        Me.chkNewsFundamentals.Size = New System.Drawing.Size(197, 17)
        Me.chkNewsFundamentals.TabIndex = 0
        Me.chkNewsFundamentals.Text = "Download News and Fundamentals."
        '
        'fraSynchCrossHairs
        '
        Me.fraSynchCrossHairs.Controls.Add(Me.chkDisableCrossHairs)
        Me.fraSynchCrossHairs.Controls.Add(Me.chkSyncChrosshairs)
        Me.fraSynchCrossHairs.Location = New System.Drawing.Point(7, 122)
        Me.fraSynchCrossHairs.Name = "fraSynchCrossHairs"
        Me.fraSynchCrossHairs.Size = New System.Drawing.Size(280, 48)
        Me.fraSynchCrossHairs.TabIndex = 4
        Me.fraSynchCrossHairs.TabStop = False
        Me.fraSynchCrossHairs.Text = "Cross Hairs"
        '
        'chkDisableCrossHairs
        '
        Me.chkDisableCrossHairs.AutoSize = True
        Me.chkDisableCrossHairs.Location = New System.Drawing.Point(155, 20)
        Me.chkDisableCrossHairs.Name = "chkDisableCrossHairs"
        Me.chkDisableCrossHairs.Size = New System.Drawing.Size(112, 17)
        Me.chkDisableCrossHairs.TabIndex = 0
        Me.chkDisableCrossHairs.Text = "Disable Crosshairs"
        Me.chkDisableCrossHairs.UseVisualStyleBackColor = True
        '
        'chkSyncChrosshairs
        '
        Me.chkSyncChrosshairs.AutoSize = True
        Me.chkSyncChrosshairs.Location = New System.Drawing.Point(6, 20)
        Me.chkSyncChrosshairs.Name = "chkSyncChrosshairs"
        Me.chkSyncChrosshairs.Size = New System.Drawing.Size(135, 17)
        Me.chkSyncChrosshairs.TabIndex = 0
        Me.chkSyncChrosshairs.Text = "Synchronize Crosshairs"
        Me.chkSyncChrosshairs.UseVisualStyleBackColor = True
        '
        'fraMTCZoom
        '
        Me.fraMTCZoom.Controls.Add(Me.lblMTCActivates)
        Me.fraMTCZoom.Controls.Add(Me.pnlMTCZoom)
        Me.fraMTCZoom.Controls.Add(Me.optMultiTimeframeZoom)
        Me.fraMTCZoom.Controls.Add(Me.optMultiTimeframeCandles)
        Me.fraMTCZoom.Location = New System.Drawing.Point(4, 230)
        Me.fraMTCZoom.Name = "fraMTCZoom"
        Me.fraMTCZoom.Size = New System.Drawing.Size(525, 200)
        Me.fraMTCZoom.TabIndex = 3
        Me.fraMTCZoom.TabStop = False
        Me.fraMTCZoom.Text = "Multi Timeframe"
        '
        'lblMTCActivates
        '
        Me.lblMTCActivates.AutoSize = True
        Me.lblMTCActivates.Location = New System.Drawing.Point(6, 19)
        Me.lblMTCActivates.Name = "lblMTCActivates"
        Me.lblMTCActivates.Size = New System.Drawing.Size(110, 13)
        Me.lblMTCActivates.TabIndex = 14
        Me.lblMTCActivates.Text = "MouseWheel actives:"
        '
        'pnlMTCZoom
        '
        Me.pnlMTCZoom.Controls.Add(Me.lblMTCNumRecIncrement)
        Me.pnlMTCZoom.Controls.Add(Me.chkMTCEnabled)
        Me.pnlMTCZoom.Controls.Add(Me.txtMTCNumRecIncrement)
        Me.pnlMTCZoom.Controls.Add(Me.chkMTZAutomatic)
        Me.pnlMTCZoom.Controls.Add(Me.lblMTCNumRecIncrementPERC)
        Me.pnlMTCZoom.Controls.Add(Me.lblMTCPixelsToSwitchPX)
        Me.pnlMTCZoom.Controls.Add(Me.lblMinMTCPixelsPerBar)
        Me.pnlMTCZoom.Controls.Add(Me.txtMTCPixelsToSwitch)
        Me.pnlMTCZoom.Controls.Add(Me.txtMinMTCPixelsPerBar)
        Me.pnlMTCZoom.Controls.Add(Me.lblMTCPixelsToSwitch)
        Me.pnlMTCZoom.Controls.Add(Me.lblMinMTCPixelsPerBarPX)
        Me.pnlMTCZoom.Location = New System.Drawing.Point(35, 77)
        Me.pnlMTCZoom.Name = "pnlMTCZoom"
        Me.pnlMTCZoom.Size = New System.Drawing.Size(484, 117)
        Me.pnlMTCZoom.TabIndex = 13
        '
        'lblMTCNumRecIncrement
        '
        Me.lblMTCNumRecIncrement.AutoSize = True
        Me.lblMTCNumRecIncrement.Location = New System.Drawing.Point(3, 26)
        Me.lblMTCNumRecIncrement.Name = "lblMTCNumRecIncrement"
        Me.lblMTCNumRecIncrement.Size = New System.Drawing.Size(251, 13)
        Me.lblMTCNumRecIncrement.TabIndex = 1
        Me.lblMTCNumRecIncrement.Text = "Mouse wheel changes number of displayed bars by:"
        '
        'chkMTCEnabled
        '
        Me.chkMTCEnabled.AutoSize = True
        Me.chkMTCEnabled.Location = New System.Drawing.Point(7, 73)
        Me.chkMTCEnabled.Name = "chkMTCEnabled"
        Me.chkMTCEnabled.Size = New System.Drawing.Size(178, 17)
        Me.chkMTCEnabled.TabIndex = 7
        Me.chkMTCEnabled.Text = "Display Multi Timeframe Candles"
        Me.chkMTCEnabled.UseVisualStyleBackColor = True
        '
        'txtMTCNumRecIncrement
        '
        Me.txtMTCNumRecIncrement.Location = New System.Drawing.Point(276, 23)
        Me.txtMTCNumRecIncrement.Name = "txtMTCNumRecIncrement"
        Me.txtMTCNumRecIncrement.Size = New System.Drawing.Size(38, 20)
        Me.txtMTCNumRecIncrement.TabIndex = 2
        '
        'chkMTZAutomatic
        '
        Me.chkMTZAutomatic.AutoSize = True
        Me.chkMTZAutomatic.Location = New System.Drawing.Point(7, 6)
        Me.chkMTZAutomatic.Name = "chkMTZAutomatic"
        Me.chkMTZAutomatic.Size = New System.Drawing.Size(180, 17)
        Me.chkMTZAutomatic.TabIndex = 0
        Me.chkMTZAutomatic.Text = "Zoom activated by MouseWheel"
        Me.chkMTZAutomatic.UseVisualStyleBackColor = True
        '
        'lblMTCNumRecIncrementPERC
        '
        Me.lblMTCNumRecIncrementPERC.AutoSize = True
        Me.lblMTCNumRecIncrementPERC.Location = New System.Drawing.Point(320, 26)
        Me.lblMTCNumRecIncrementPERC.Name = "lblMTCNumRecIncrementPERC"
        Me.lblMTCNumRecIncrementPERC.Size = New System.Drawing.Size(15, 13)
        Me.lblMTCNumRecIncrementPERC.TabIndex = 3
        Me.lblMTCNumRecIncrementPERC.Text = "%"
        '
        'lblMTCPixelsToSwitchPX
        '
        Me.lblMTCPixelsToSwitchPX.AutoSize = True
        Me.lblMTCPixelsToSwitchPX.Location = New System.Drawing.Point(320, 48)
        Me.lblMTCPixelsToSwitchPX.Name = "lblMTCPixelsToSwitchPX"
        Me.lblMTCPixelsToSwitchPX.Size = New System.Drawing.Size(36, 13)
        Me.lblMTCPixelsToSwitchPX.TabIndex = 6
        Me.lblMTCPixelsToSwitchPX.Text = "pixels."
        '
        'lblMinMTCPixelsPerBar
        '
        Me.lblMinMTCPixelsPerBar.AutoSize = True
        Me.lblMinMTCPixelsPerBar.Location = New System.Drawing.Point(26, 93)
        Me.lblMinMTCPixelsPerBar.Name = "lblMinMTCPixelsPerBar"
        Me.lblMinMTCPixelsPerBar.Size = New System.Drawing.Size(209, 13)
        Me.lblMinMTCPixelsPerBar.TabIndex = 8
        Me.lblMinMTCPixelsPerBar.Text = "Minimum width of Multi Timeframe Candles:"
        '
        'txtMTCPixelsToSwitch
        '
        Me.txtMTCPixelsToSwitch.Location = New System.Drawing.Point(276, 45)
        Me.txtMTCPixelsToSwitch.Name = "txtMTCPixelsToSwitch"
        Me.txtMTCPixelsToSwitch.Size = New System.Drawing.Size(38, 20)
        Me.txtMTCPixelsToSwitch.TabIndex = 5
        '
        'txtMinMTCPixelsPerBar
        '
        Me.txtMinMTCPixelsPerBar.Location = New System.Drawing.Point(276, 90)
        Me.txtMinMTCPixelsPerBar.Name = "txtMinMTCPixelsPerBar"
        Me.txtMinMTCPixelsPerBar.Size = New System.Drawing.Size(38, 20)
        Me.txtMinMTCPixelsPerBar.TabIndex = 9
        '
        'lblMTCPixelsToSwitch
        '
        Me.lblMTCPixelsToSwitch.AutoSize = True
        Me.lblMTCPixelsToSwitch.Location = New System.Drawing.Point(3, 48)
        Me.lblMTCPixelsToSwitch.Name = "lblMTCPixelsToSwitch"
        Me.lblMTCPixelsToSwitch.Size = New System.Drawing.Size(232, 13)
        Me.lblMTCPixelsToSwitch.TabIndex = 4
        Me.lblMTCPixelsToSwitch.Text = "Switch timeframes when bar reaches a width of:"
        '
        'lblMinMTCPixelsPerBarPX
        '
        Me.lblMinMTCPixelsPerBarPX.AutoSize = True
        Me.lblMinMTCPixelsPerBarPX.Location = New System.Drawing.Point(320, 93)
        Me.lblMinMTCPixelsPerBarPX.Name = "lblMinMTCPixelsPerBarPX"
        Me.lblMinMTCPixelsPerBarPX.Size = New System.Drawing.Size(36, 13)
        Me.lblMinMTCPixelsPerBarPX.TabIndex = 10
        Me.lblMinMTCPixelsPerBarPX.Text = "pixels."
        '
        'optMultiTimeframeZoom
        '
        Me.optMultiTimeframeZoom.AutoSize = True
        Me.optMultiTimeframeZoom.Location = New System.Drawing.Point(23, 57)
        Me.optMultiTimeframeZoom.Name = "optMultiTimeframeZoom"
        Me.optMultiTimeframeZoom.Size = New System.Drawing.Size(143, 17)
        Me.optMultiTimeframeZoom.TabIndex = 12
        Me.optMultiTimeframeZoom.TabStop = True
        Me.optMultiTimeframeZoom.Text = "Multi Timeframe Zooming"
        Me.optMultiTimeframeZoom.UseVisualStyleBackColor = True
        '
        'optMultiTimeframeCandles
        '
        Me.optMultiTimeframeCandles.AutoSize = True
        Me.optMultiTimeframeCandles.Location = New System.Drawing.Point(23, 37)
        Me.optMultiTimeframeCandles.Name = "optMultiTimeframeCandles"
        Me.optMultiTimeframeCandles.Size = New System.Drawing.Size(140, 17)
        Me.optMultiTimeframeCandles.TabIndex = 11
        Me.optMultiTimeframeCandles.TabStop = True
        Me.optMultiTimeframeCandles.Text = "Multi Timeframe Candles"
        Me.optMultiTimeframeCandles.UseVisualStyleBackColor = True
        '
        'fraChartSpeed
        '
        Me.fraChartSpeed.Controls.Add(Me.optChartSpeedFocusListSignalOnly)
        Me.fraChartSpeed.Controls.Add(Me.optChartSpeedCacheAllSignals)
        Me.fraChartSpeed.Controls.Add(Me.optChartSpeedVoteLineOnly)
        Me.fraChartSpeed.Controls.Add(Me.optChartSpeedAnalyzeEntireChart)
        Me.fraChartSpeed.Location = New System.Drawing.Point(293, 4)
        Me.fraChartSpeed.Name = "fraChartSpeed"
        Me.fraChartSpeed.Size = New System.Drawing.Size(236, 112)
        Me.fraChartSpeed.TabIndex = 1
        Me.fraChartSpeed.TabStop = False
        Me.fraChartSpeed.Text = "Chart Speed for End-of-Day"
        '
        'optChartSpeedFocusListSignalOnly
        '
        Me.optChartSpeedFocusListSignalOnly.AutoSize = True
        Me.optChartSpeedFocusListSignalOnly.Location = New System.Drawing.Point(8, 85)
        Me.optChartSpeedFocusListSignalOnly.Name = "optChartSpeedFocusListSignalOnly"
        Me.optChartSpeedFocusListSignalOnly.Size = New System.Drawing.Size(129, 17)
        Me.optChartSpeedFocusListSignalOnly.TabIndex = 3
        Me.optChartSpeedFocusListSignalOnly.Text = "Focus List Signal Only"
        '
        'optChartSpeedCacheAllSignals
        '
        Me.optChartSpeedCacheAllSignals.AutoSize = True
        Me.optChartSpeedCacheAllSignals.Location = New System.Drawing.Point(8, 63)
        Me.optChartSpeedCacheAllSignals.Name = "optChartSpeedCacheAllSignals"
        Me.optChartSpeedCacheAllSignals.Size = New System.Drawing.Size(191, 17)
        Me.optChartSpeedCacheAllSignals.TabIndex = 2
        Me.optChartSpeedCacheAllSignals.Text = "Cache Data and Signals in Memory"
        '
        'optChartSpeedVoteLineOnly
        '
        Me.optChartSpeedVoteLineOnly.AutoSize = True
        Me.optChartSpeedVoteLineOnly.Location = New System.Drawing.Point(8, 42)
        Me.optChartSpeedVoteLineOnly.Name = "optChartSpeedVoteLineOnly"
        Me.optChartSpeedVoteLineOnly.Size = New System.Drawing.Size(124, 17)
        Me.optChartSpeedVoteLineOnly.TabIndex = 1
        Me.optChartSpeedVoteLineOnly.Text = "Show Vote Line Only"
        '
        'optChartSpeedAnalyzeEntireChart
        '
        Me.optChartSpeedAnalyzeEntireChart.AutoSize = True
        Me.optChartSpeedAnalyzeEntireChart.Location = New System.Drawing.Point(8, 19)
        Me.optChartSpeedAnalyzeEntireChart.Name = "optChartSpeedAnalyzeEntireChart"
        Me.optChartSpeedAnalyzeEntireChart.Size = New System.Drawing.Size(174, 17)
        Me.optChartSpeedAnalyzeEntireChart.TabIndex = 0
        Me.optChartSpeedAnalyzeEntireChart.Text = "Analyze Entire Chart Each Time"
        '
        'fraCharts
        '
        Me.fraCharts.Controls.Add(Me.chkAutoAdjustMargin)
        Me.fraCharts.Location = New System.Drawing.Point(293, 122)
        Me.fraCharts.Name = "fraCharts"
        Me.fraCharts.Size = New System.Drawing.Size(235, 48)
        Me.fraCharts.TabIndex = 2
        Me.fraCharts.TabStop = False
        Me.fraCharts.Text = "Chart Scale"
        '
        'chkAutoAdjustMargin
        '
        Me.chkAutoAdjustMargin.AutoSize = True
        Me.chkAutoAdjustMargin.Location = New System.Drawing.Point(8, 20)
        Me.chkAutoAdjustMargin.Name = "chkAutoAdjustMargin"
        Me.chkAutoAdjustMargin.Size = New System.Drawing.Size(210, 17)
        Me.chkAutoAdjustMargin.TabIndex = 0
        Me.chkAutoAdjustMargin.Text = "Adjust price scale margin automatically."
        '
        'fraTemplateOptions
        '
        Me.fraTemplateOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraTemplateOptions.Controls.Add(Me.chkAutomaticChartTemplate)
        Me.fraTemplateOptions.Controls.Add(Me.optEditChartAsk)
        Me.fraTemplateOptions.Controls.Add(Me.optEditChartCreateCustom)
        Me.fraTemplateOptions.Controls.Add(Me.optEditChartUpdateTemplate)
        Me.fraTemplateOptions.Location = New System.Drawing.Point(4, 4)
        Me.fraTemplateOptions.Name = "fraTemplateOptions"
        Me.fraTemplateOptions.Size = New System.Drawing.Size(283, 112)
        Me.fraTemplateOptions.TabIndex = 0
        Me.fraTemplateOptions.TabStop = False
        Me.fraTemplateOptions.Text = "Template Options"
        '
        'chkAutomaticChartTemplate
        '
        Me.chkAutomaticChartTemplate.AutoSize = True
        Me.chkAutomaticChartTemplate.Location = New System.Drawing.Point(8, 88)
        Me.chkAutomaticChartTemplate.Name = "chkAutomaticChartTemplate"
        Me.chkAutomaticChartTemplate.Size = New System.Drawing.Size(223, 17)
        Me.chkAutomaticChartTemplate.TabIndex = 3
        Me.chkAutomaticChartTemplate.Text = "Enable Automatic Chart Template feature."
        '
        'optEditChartAsk
        '
        Me.optEditChartAsk.AutoSize = True
        Me.optEditChartAsk.Location = New System.Drawing.Point(8, 60)
        Me.optEditChartAsk.Name = "optEditChartAsk"
        Me.optEditChartAsk.Size = New System.Drawing.Size(203, 17)
        Me.optEditChartAsk.TabIndex = 2
        Me.optEditChartAsk.Text = "When editing a chart, ask what to do."
        '
        'optEditChartCreateCustom
        '
        Me.optEditChartCreateCustom.AutoSize = True
        Me.optEditChartCreateCustom.Location = New System.Drawing.Point(8, 40)
        Me.optEditChartCreateCustom.Name = "optEditChartCreateCustom"
        Me.optEditChartCreateCustom.Size = New System.Drawing.Size(252, 17)
        Me.optEditChartCreateCustom.TabIndex = 1
        Me.optEditChartCreateCustom.Text = "When editing a chart, create a custom template."
        '
        'optEditChartUpdateTemplate
        '
        Me.optEditChartUpdateTemplate.AutoSize = True
        Me.optEditChartUpdateTemplate.Location = New System.Drawing.Point(8, 20)
        Me.optEditChartUpdateTemplate.Name = "optEditChartUpdateTemplate"
        Me.optEditChartUpdateTemplate.Size = New System.Drawing.Size(227, 17)
        Me.optEditChartUpdateTemplate.TabIndex = 0
        Me.optEditChartUpdateTemplate.Text = "When editing a chart, update the template."
        '
        'tabData
        '
        Me.tabData.Controls.Add(Me.fraMarketSymbol)
        Me.tabData.Controls.Add(Me.fraOptionsModelingData)
        Me.tabData.Controls.Add(Me.fraOptionsSettings)
        Me.tabData.Controls.Add(Me.fraOmniData)
        Me.tabData.Controls.Add(Me.fraFiltering)
        Me.tabData.Location = New System.Drawing.Point(4, 40)
        Me.tabData.Name = "tabData"
        Me.tabData.Size = New System.Drawing.Size(533, 434)
        Me.tabData.TabIndex = 11
        Me.tabData.Text = "Data"
        Me.tabData.UseVisualStyleBackColor = True
        '
        'fraMarketSymbol
        '
        Me.fraMarketSymbol.Controls.Add(Me.lblMarketSymbol)
        Me.fraMarketSymbol.Controls.Add(Me.txtMarketSymbol)
        Me.fraMarketSymbol.Location = New System.Drawing.Point(11, 384)
        Me.fraMarketSymbol.Name = "fraMarketSymbol"
        Me.fraMarketSymbol.Size = New System.Drawing.Size(492, 47)
        Me.fraMarketSymbol.TabIndex = 4
        Me.fraMarketSymbol.TabStop = False
        Me.fraMarketSymbol.Text = "Market Symbol"
        '
        'lblMarketSymbol
        '
        Me.lblMarketSymbol.AutoSize = True
        Me.lblMarketSymbol.Location = New System.Drawing.Point(13, 20)
        Me.lblMarketSymbol.Name = "lblMarketSymbol"
        Me.lblMarketSymbol.Size = New System.Drawing.Size(186, 13)
        Me.lblMarketSymbol.TabIndex = 11
        Me.lblMarketSymbol.Text = "Symbol to use for Market calculations:"
        '
        'txtMarketSymbol
        '
        Me.txtMarketSymbol.Location = New System.Drawing.Point(212, 17)
        Me.txtMarketSymbol.Name = "txtMarketSymbol"
        Me.txtMarketSymbol.Size = New System.Drawing.Size(60, 20)
        Me.txtMarketSymbol.TabIndex = 10
        Me.txtMarketSymbol.Text = "$SPX"
        '
        'fraOptionsModelingData
        '
        Me.fraOptionsModelingData.Controls.Add(Me.optModelingDataFirstUse)
        Me.fraOptionsModelingData.Controls.Add(Me.optModelingDataManual)
        Me.fraOptionsModelingData.Controls.Add(Me.optModelingDataWhenOpenProfile)
        Me.fraOptionsModelingData.Location = New System.Drawing.Point(11, 68)
        Me.fraOptionsModelingData.Name = "fraOptionsModelingData"
        Me.fraOptionsModelingData.Size = New System.Drawing.Size(492, 95)
        Me.fraOptionsModelingData.TabIndex = 3
        Me.fraOptionsModelingData.TabStop = False
        Me.fraOptionsModelingData.Text = "Options Modeling Batch Data Updating in Real-Time Profiles"
        '
        'optModelingDataFirstUse
        '
        Me.optModelingDataFirstUse.AutoSize = True
        Me.optModelingDataFirstUse.Location = New System.Drawing.Point(16, 23)
        Me.optModelingDataFirstUse.Name = "optModelingDataFirstUse"
        Me.optModelingDataFirstUse.Size = New System.Drawing.Size(247, 17)
        Me.optModelingDataFirstUse.TabIndex = 4
        Me.optModelingDataFirstUse.TabStop = True
        Me.optModelingDataFirstUse.Text = "Only If Option Trade Plan is Present In Strategy"
        Me.optModelingDataFirstUse.UseVisualStyleBackColor = True
        '
        'optModelingDataManual
        '
        Me.optModelingDataManual.AutoSize = True
        Me.optModelingDataManual.Location = New System.Drawing.Point(16, 69)
        Me.optModelingDataManual.Name = "optModelingDataManual"
        Me.optModelingDataManual.Size = New System.Drawing.Size(129, 17)
        Me.optModelingDataManual.TabIndex = 4
        Me.optModelingDataManual.TabStop = True
        Me.optModelingDataManual.Text = "Manual via To-Do List"
        Me.optModelingDataManual.UseVisualStyleBackColor = True
        '
        'optModelingDataWhenOpenProfile
        '
        Me.optModelingDataWhenOpenProfile.AutoSize = True
        Me.optModelingDataWhenOpenProfile.Location = New System.Drawing.Point(16, 46)
        Me.optModelingDataWhenOpenProfile.Name = "optModelingDataWhenOpenProfile"
        Me.optModelingDataWhenOpenProfile.Size = New System.Drawing.Size(147, 17)
        Me.optModelingDataWhenOpenProfile.TabIndex = 4
        Me.optModelingDataWhenOpenProfile.TabStop = True
        Me.optModelingDataWhenOpenProfile.Text = "When Opening the Profile"
        Me.optModelingDataWhenOpenProfile.UseVisualStyleBackColor = True
        '
        'fraOptionsSettings
        '
        Me.fraOptionsSettings.Controls.Add(Me.updownUpdateChainFrequency)
        Me.fraOptionsSettings.Controls.Add(Me.lblUpdateChainSeconds)
        Me.fraOptionsSettings.Controls.Add(Me.lblUpdateChainFrequency)
        Me.fraOptionsSettings.Location = New System.Drawing.Point(11, 7)
        Me.fraOptionsSettings.Name = "fraOptionsSettings"
        Me.fraOptionsSettings.Size = New System.Drawing.Size(492, 55)
        Me.fraOptionsSettings.TabIndex = 2
        Me.fraOptionsSettings.TabStop = False
        Me.fraOptionsSettings.Text = "Options Chain Settings"
        '
        'updownUpdateChainFrequency
        '
        Me.updownUpdateChainFrequency.Location = New System.Drawing.Point(188, 19)
        Me.updownUpdateChainFrequency.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.updownUpdateChainFrequency.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.updownUpdateChainFrequency.Name = "updownUpdateChainFrequency"
        Me.updownUpdateChainFrequency.Size = New System.Drawing.Size(48, 20)
        Me.updownUpdateChainFrequency.TabIndex = 1
        Me.updownUpdateChainFrequency.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'lblUpdateChainSeconds
        '
        Me.lblUpdateChainSeconds.AutoSize = True
        Me.lblUpdateChainSeconds.Location = New System.Drawing.Point(240, 22)
        Me.lblUpdateChainSeconds.Name = "lblUpdateChainSeconds"
        Me.lblUpdateChainSeconds.Size = New System.Drawing.Size(47, 13)
        Me.lblUpdateChainSeconds.TabIndex = 0
        Me.lblUpdateChainSeconds.Text = "seconds"
        '
        'lblUpdateChainFrequency
        '
        Me.lblUpdateChainFrequency.AutoSize = True
        Me.lblUpdateChainFrequency.Location = New System.Drawing.Point(16, 22)
        Me.lblUpdateChainFrequency.Name = "lblUpdateChainFrequency"
        Me.lblUpdateChainFrequency.Size = New System.Drawing.Size(162, 13)
        Me.lblUpdateChainFrequency.TabIndex = 0
        Me.lblUpdateChainFrequency.Text = "Update Option Chain Data Every"
        '
        'fraOmniData
        '
        Me.fraOmniData.Controls.Add(Me.chkAutoFundDistributions)
        Me.fraOmniData.Controls.Add(Me.chkAutoStockDividends)
        Me.fraOmniData.Controls.Add(Me.chkAutoStockSplits)
        Me.fraOmniData.Location = New System.Drawing.Point(11, 169)
        Me.fraOmniData.Name = "fraOmniData"
        Me.fraOmniData.Size = New System.Drawing.Size(492, 94)
        Me.fraOmniData.TabIndex = 1
        Me.fraOmniData.TabStop = False
        Me.fraOmniData.Text = "OmniData Settings"
        '
        'chkAutoFundDistributions
        '
        Me.chkAutoFundDistributions.AutoSize = True
        Me.chkAutoFundDistributions.Location = New System.Drawing.Point(15, 68)
        Me.chkAutoFundDistributions.Name = "chkAutoFundDistributions"
        Me.chkAutoFundDistributions.Size = New System.Drawing.Size(262, 17)
        Me.chkAutoFundDistributions.TabIndex = 0
        Me.chkAutoFundDistributions.Text = "Automatically Adjust Mutual Funds for Distributions"
        Me.chkAutoFundDistributions.UseVisualStyleBackColor = True
        '
        'chkAutoStockDividends
        '
        Me.chkAutoStockDividends.AutoSize = True
        Me.chkAutoStockDividends.Location = New System.Drawing.Point(15, 45)
        Me.chkAutoStockDividends.Name = "chkAutoStockDividends"
        Me.chkAutoStockDividends.Size = New System.Drawing.Size(216, 17)
        Me.chkAutoStockDividends.TabIndex = 0
        Me.chkAutoStockDividends.Text = "Automatically Adjust Stock for Dividends"
        Me.chkAutoStockDividends.UseVisualStyleBackColor = True
        '
        'chkAutoStockSplits
        '
        Me.chkAutoStockSplits.AutoSize = True
        Me.chkAutoStockSplits.Location = New System.Drawing.Point(15, 22)
        Me.chkAutoStockSplits.Name = "chkAutoStockSplits"
        Me.chkAutoStockSplits.Size = New System.Drawing.Size(204, 17)
        Me.chkAutoStockSplits.TabIndex = 0
        Me.chkAutoStockSplits.Text = "Automatically Adjusts Stocks for Splits"
        Me.chkAutoStockSplits.UseVisualStyleBackColor = True
        '
        'fraFiltering
        '
        Me.fraFiltering.Controls.Add(Me.optDontFilterBadTicks)
        Me.fraFiltering.Controls.Add(Me.optFilterBadTicksOT2008)
        Me.fraFiltering.Controls.Add(Me.optFilterBadTicksVT7)
        Me.fraFiltering.Controls.Add(Me.optFilterBadTicks)
        Me.fraFiltering.Location = New System.Drawing.Point(11, 269)
        Me.fraFiltering.Name = "fraFiltering"
        Me.fraFiltering.Size = New System.Drawing.Size(492, 110)
        Me.fraFiltering.TabIndex = 0
        Me.fraFiltering.TabStop = False
        Me.fraFiltering.Text = "Data Filtering Settings"
        Me.fraFiltering.Visible = False
        '
        'optDontFilterBadTicks
        '
        Me.optDontFilterBadTicks.AutoSize = True
        Me.optDontFilterBadTicks.Location = New System.Drawing.Point(18, 19)
        Me.optDontFilterBadTicks.Name = "optDontFilterBadTicks"
        Me.optDontFilterBadTicks.Size = New System.Drawing.Size(135, 17)
        Me.optDontFilterBadTicks.TabIndex = 3
        Me.optDontFilterBadTicks.TabStop = True
        Me.optDontFilterBadTicks.Text = "Do Not Filter Bad Ticks"
        Me.optDontFilterBadTicks.UseVisualStyleBackColor = True
        '
        'optFilterBadTicksOT2008
        '
        Me.optFilterBadTicksOT2008.AutoSize = True
        Me.optFilterBadTicksOT2008.Location = New System.Drawing.Point(18, 88)
        Me.optFilterBadTicksOT2008.Name = "optFilterBadTicksOT2008"
        Me.optFilterBadTicksOT2008.Size = New System.Drawing.Size(159, 17)
        Me.optFilterBadTicksOT2008.TabIndex = 2
        Me.optFilterBadTicksOT2008.TabStop = True
        Me.optFilterBadTicksOT2008.Text = "Filter Bad Ticks like OT2008"
        Me.optFilterBadTicksOT2008.UseVisualStyleBackColor = True
        '
        'optFilterBadTicksVT7
        '
        Me.optFilterBadTicksVT7.AutoSize = True
        Me.optFilterBadTicksVT7.Location = New System.Drawing.Point(18, 65)
        Me.optFilterBadTicksVT7.Name = "optFilterBadTicksVT7"
        Me.optFilterBadTicksVT7.Size = New System.Drawing.Size(140, 17)
        Me.optFilterBadTicksVT7.TabIndex = 1
        Me.optFilterBadTicksVT7.TabStop = True
        Me.optFilterBadTicksVT7.Text = "Filter Bad Ticks like VT7"
        Me.optFilterBadTicksVT7.UseVisualStyleBackColor = True
        '
        'optFilterBadTicks
        '
        Me.optFilterBadTicks.AutoSize = True
        Me.optFilterBadTicks.Location = New System.Drawing.Point(18, 42)
        Me.optFilterBadTicks.Name = "optFilterBadTicks"
        Me.optFilterBadTicks.Size = New System.Drawing.Size(150, 17)
        Me.optFilterBadTicks.TabIndex = 0
        Me.optFilterBadTicks.TabStop = True
        Me.optFilterBadTicks.Text = "Filter Bad Ticks like OT8.0"
        Me.optFilterBadTicks.UseVisualStyleBackColor = True
        '
        'tabLabMode
        '
        Me.tabLabMode.Controls.Add(Me.chkFutureBarsLabMode)
        Me.tabLabMode.Location = New System.Drawing.Point(4, 40)
        Me.tabLabMode.Name = "tabLabMode"
        Me.tabLabMode.Size = New System.Drawing.Size(533, 434)
        Me.tabLabMode.TabIndex = 9
        Me.tabLabMode.Text = "Lab Mode"
        Me.tabLabMode.UseVisualStyleBackColor = True
        '
        'chkFutureBarsLabMode
        '
        Me.chkFutureBarsLabMode.AutoSize = True
        Me.chkFutureBarsLabMode.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkFutureBarsLabMode.Location = New System.Drawing.Point(9, 10)
        Me.chkFutureBarsLabMode.Name = "chkFutureBarsLabMode"
        Me.chkFutureBarsLabMode.Size = New System.Drawing.Size(339, 17)
        Me.chkFutureBarsLabMode.TabIndex = 2
        Me.chkFutureBarsLabMode.Text = "Allow completed bars (future data) to be visible in other time frames"
        Me.chkFutureBarsLabMode.UseVisualStyleBackColor = True
        '
        'tabToolbars
        '
        Me.tabToolbars.Controls.Add(Me.chkDrawingTBQuickClick)
        Me.tabToolbars.Location = New System.Drawing.Point(4, 40)
        Me.tabToolbars.Name = "tabToolbars"
        Me.tabToolbars.Padding = New System.Windows.Forms.Padding(3)
        Me.tabToolbars.Size = New System.Drawing.Size(533, 434)
        Me.tabToolbars.TabIndex = 4
        Me.tabToolbars.Text = "Drawing Toolbar"
        Me.tabToolbars.UseVisualStyleBackColor = True
        '
        'chkDrawingTBQuickClick
        '
        Me.chkDrawingTBQuickClick.AutoSize = True
        Me.chkDrawingTBQuickClick.Location = New System.Drawing.Point(9, 10)
        Me.chkDrawingTBQuickClick.Name = "chkDrawingTBQuickClick"
        Me.chkDrawingTBQuickClick.Size = New System.Drawing.Size(303, 17)
        Me.chkDrawingTBQuickClick.TabIndex = 0
        Me.chkDrawingTBQuickClick.Text = "Remember last used drawing command during this session."
        Me.chkDrawingTBQuickClick.UseVisualStyleBackColor = True
        '
        'tabPlayback
        '
        Me.tabPlayback.Controls.Add(Me.fraPlayback)
        Me.tabPlayback.Controls.Add(Me.fraSim)
        Me.tabPlayback.Location = New System.Drawing.Point(4, 40)
        Me.tabPlayback.Name = "tabPlayback"
        Me.tabPlayback.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPlayback.Size = New System.Drawing.Size(533, 434)
        Me.tabPlayback.TabIndex = 5
        Me.tabPlayback.Text = "Playback"
        Me.tabPlayback.UseVisualStyleBackColor = True
        '
        'fraPlayback
        '
        Me.fraPlayback.Controls.Add(Me.chkPlaySort)
        Me.fraPlayback.Controls.Add(Me.fraOptions)
        Me.fraPlayback.Location = New System.Drawing.Point(3, 6)
        Me.fraPlayback.Name = "fraPlayback"
        Me.fraPlayback.Size = New System.Drawing.Size(503, 119)
        Me.fraPlayback.TabIndex = 5
        Me.fraPlayback.TabStop = False
        Me.fraPlayback.Text = "Playback Mode"
        '
        'chkPlaySort
        '
        Me.chkPlaySort.Location = New System.Drawing.Point(6, 19)
        Me.chkPlaySort.Name = "chkPlaySort"
        Me.chkPlaySort.Size = New System.Drawing.Size(235, 22)
        Me.chkPlaySort.TabIndex = 0
        Me.chkPlaySort.Text = "Sort in between bars"
        Me.chkPlaySort.UseVisualStyleBackColor = True
        '
        'fraOptions
        '
        Me.fraOptions.Controls.Add(Me.optPlaybackRightDate)
        Me.fraOptions.Controls.Add(Me.optPlaybackHistoryBar)
        Me.fraOptions.Location = New System.Drawing.Point(6, 45)
        Me.fraOptions.Name = "fraOptions"
        Me.fraOptions.Size = New System.Drawing.Size(491, 68)
        Me.fraOptions.TabIndex = 3
        Me.fraOptions.TabStop = False
        Me.fraOptions.Text = "Playback Options"
        '
        'optPlaybackRightDate
        '
        Me.optPlaybackRightDate.AutoSize = True
        Me.optPlaybackRightDate.Location = New System.Drawing.Point(6, 42)
        Me.optPlaybackRightDate.Name = "optPlaybackRightDate"
        Me.optPlaybackRightDate.Size = New System.Drawing.Size(174, 17)
        Me.optPlaybackRightDate.TabIndex = 2
        Me.optPlaybackRightDate.TabStop = True
        Me.optPlaybackRightDate.Text = "Adjust the Right Date on Charts"
        Me.optPlaybackRightDate.UseVisualStyleBackColor = True
        '
        'optPlaybackHistoryBar
        '
        Me.optPlaybackHistoryBar.AutoSize = True
        Me.optPlaybackHistoryBar.Checked = True
        Me.optPlaybackHistoryBar.Location = New System.Drawing.Point(6, 19)
        Me.optPlaybackHistoryBar.Name = "optPlaybackHistoryBar"
        Me.optPlaybackHistoryBar.Size = New System.Drawing.Size(170, 17)
        Me.optPlaybackHistoryBar.TabIndex = 1
        Me.optPlaybackHistoryBar.TabStop = True
        Me.optPlaybackHistoryBar.Text = "Display a History Bar on Charts"
        Me.optPlaybackHistoryBar.UseVisualStyleBackColor = True
        '
        'fraSim
        '
        Me.fraSim.Controls.Add(Me.chkFutureBars)
        Me.fraSim.Location = New System.Drawing.Point(3, 131)
        Me.fraSim.Name = "fraSim"
        Me.fraSim.Size = New System.Drawing.Size(503, 48)
        Me.fraSim.TabIndex = 4
        Me.fraSim.TabStop = False
        Me.fraSim.Text = "Playback/Simulation Mode"
        '
        'chkFutureBars
        '
        Me.chkFutureBars.AutoSize = True
        Me.chkFutureBars.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkFutureBars.Location = New System.Drawing.Point(12, 19)
        Me.chkFutureBars.Name = "chkFutureBars"
        Me.chkFutureBars.Size = New System.Drawing.Size(339, 17)
        Me.chkFutureBars.TabIndex = 1
        Me.chkFutureBars.Text = "Allow completed bars (future data) to be visible in other time frames"
        Me.chkFutureBars.UseVisualStyleBackColor = True
        '
        'tabGroupSignal
        '
        Me.tabGroupSignal.Controls.Add(Me.fraMeas)
        Me.tabGroupSignal.Controls.Add(Me.fraGroupSignal)
        Me.tabGroupSignal.Location = New System.Drawing.Point(4, 40)
        Me.tabGroupSignal.Name = "tabGroupSignal"
        Me.tabGroupSignal.Size = New System.Drawing.Size(533, 434)
        Me.tabGroupSignal.TabIndex = 7
        Me.tabGroupSignal.Text = "Group View"
        Me.tabGroupSignal.UseVisualStyleBackColor = True
        '
        'fraMeas
        '
        Me.fraMeas.Controls.Add(Me.optMeasConsensus)
        Me.fraMeas.Controls.Add(Me.optMeasChart)
        Me.fraMeas.Location = New System.Drawing.Point(3, 196)
        Me.fraMeas.Name = "fraMeas"
        Me.fraMeas.Size = New System.Drawing.Size(505, 74)
        Me.fraMeas.TabIndex = 1
        Me.fraMeas.TabStop = False
        Me.fraMeas.Text = "Group Measurements"
        '
        'optMeasConsensus
        '
        Me.optMeasConsensus.AutoSize = True
        Me.optMeasConsensus.Location = New System.Drawing.Point(7, 43)
        Me.optMeasConsensus.Name = "optMeasConsensus"
        Me.optMeasConsensus.Size = New System.Drawing.Size(227, 17)
        Me.optMeasConsensus.TabIndex = 1
        Me.optMeasConsensus.TabStop = True
        Me.optMeasConsensus.Text = "Calculated from average of group members"
        Me.optMeasConsensus.UseVisualStyleBackColor = True
        '
        'optMeasChart
        '
        Me.optMeasChart.AutoSize = True
        Me.optMeasChart.Location = New System.Drawing.Point(7, 20)
        Me.optMeasChart.Name = "optMeasChart"
        Me.optMeasChart.Size = New System.Drawing.Size(155, 17)
        Me.optMeasChart.TabIndex = 0
        Me.optMeasChart.TabStop = True
        Me.optMeasChart.Text = "Calculated from group chart"
        Me.optMeasChart.UseVisualStyleBackColor = True
        '
        'fraGroupSignal
        '
        Me.fraGroupSignal.Controls.Add(Me.fraVotingMethod)
        Me.fraGroupSignal.Controls.Add(Me.txtBars)
        Me.fraGroupSignal.Controls.Add(Me.lblBars)
        Me.fraGroupSignal.Controls.Add(Me.lblLookbackPeriod)
        Me.fraGroupSignal.Controls.Add(Me.optConsensus)
        Me.fraGroupSignal.Controls.Add(Me.optChart)
        Me.fraGroupSignal.Location = New System.Drawing.Point(3, 3)
        Me.fraGroupSignal.Name = "fraGroupSignal"
        Me.fraGroupSignal.Size = New System.Drawing.Size(505, 187)
        Me.fraGroupSignal.TabIndex = 0
        Me.fraGroupSignal.TabStop = False
        Me.fraGroupSignal.Text = "Group Signals"
        '
        'fraVotingMethod
        '
        Me.fraVotingMethod.Controls.Add(Me.lblAtLeast)
        Me.fraVotingMethod.Controls.Add(Me.txtPercent)
        Me.fraVotingMethod.Controls.Add(Me.optVoteAtLeast)
        Me.fraVotingMethod.Controls.Add(Me.optVoteAll)
        Me.fraVotingMethod.Controls.Add(Me.optVoteMajority)
        Me.fraVotingMethod.Location = New System.Drawing.Point(6, 87)
        Me.fraVotingMethod.Name = "fraVotingMethod"
        Me.fraVotingMethod.Size = New System.Drawing.Size(493, 93)
        Me.fraVotingMethod.TabIndex = 5
        Me.fraVotingMethod.TabStop = False
        Me.fraVotingMethod.Text = "Voting Method"
        '
        'lblAtLeast
        '
        Me.lblAtLeast.AutoSize = True
        Me.lblAtLeast.Location = New System.Drawing.Point(107, 67)
        Me.lblAtLeast.Name = "lblAtLeast"
        Me.lblAtLeast.Size = New System.Drawing.Size(228, 13)
        Me.lblAtLeast.TabIndex = 6
        Me.lblAtLeast.Text = "% of the member symbols must fire long or short"
        '
        'txtPercent
        '
        Me.txtPercent.Location = New System.Drawing.Point(66, 64)
        Me.txtPercent.Name = "txtPercent"
        Me.txtPercent.Size = New System.Drawing.Size(35, 20)
        Me.txtPercent.TabIndex = 5
        '
        'optVoteAtLeast
        '
        Me.optVoteAtLeast.AutoSize = True
        Me.optVoteAtLeast.Location = New System.Drawing.Point(6, 65)
        Me.optVoteAtLeast.Name = "optVoteAtLeast"
        Me.optVoteAtLeast.Size = New System.Drawing.Size(63, 17)
        Me.optVoteAtLeast.TabIndex = 2
        Me.optVoteAtLeast.TabStop = True
        Me.optVoteAtLeast.Text = "At least "
        Me.optVoteAtLeast.UseVisualStyleBackColor = True
        '
        'optVoteAll
        '
        Me.optVoteAll.AutoSize = True
        Me.optVoteAll.Location = New System.Drawing.Point(6, 42)
        Me.optVoteAll.Name = "optVoteAll"
        Me.optVoteAll.Size = New System.Drawing.Size(227, 17)
        Me.optVoteAll.TabIndex = 1
        Me.optVoteAll.TabStop = True
        Me.optVoteAll.Text = "All members symbols must fire  long or short"
        Me.optVoteAll.UseVisualStyleBackColor = True
        '
        'optVoteMajority
        '
        Me.optVoteMajority.AutoSize = True
        Me.optVoteMajority.Location = New System.Drawing.Point(6, 19)
        Me.optVoteMajority.Name = "optVoteMajority"
        Me.optVoteMajority.Size = New System.Drawing.Size(156, 17)
        Me.optVoteMajority.TabIndex = 0
        Me.optVoteMajority.TabStop = True
        Me.optVoteMajority.Text = "Majority of Longs (or Shorts)"
        Me.optVoteMajority.UseVisualStyleBackColor = True
        '
        'txtBars
        '
        Me.txtBars.Location = New System.Drawing.Point(198, 61)
        Me.txtBars.Name = "txtBars"
        Me.txtBars.Size = New System.Drawing.Size(35, 20)
        Me.txtBars.TabIndex = 4
        '
        'lblBars
        '
        Me.lblBars.AutoSize = True
        Me.lblBars.Location = New System.Drawing.Point(239, 64)
        Me.lblBars.Name = "lblBars"
        Me.lblBars.Size = New System.Drawing.Size(27, 13)
        Me.lblBars.TabIndex = 3
        Me.lblBars.Text = "bars"
        '
        'lblLookbackPeriod
        '
        Me.lblLookbackPeriod.AutoSize = True
        Me.lblLookbackPeriod.Location = New System.Drawing.Point(24, 63)
        Me.lblLookbackPeriod.Name = "lblLookbackPeriod"
        Me.lblLookbackPeriod.Size = New System.Drawing.Size(171, 13)
        Me.lblLookbackPeriod.TabIndex = 2
        Me.lblLookbackPeriod.Text = "Member symbols lookback Period: "
        '
        'optConsensus
        '
        Me.optConsensus.AutoSize = True
        Me.optConsensus.Location = New System.Drawing.Point(7, 43)
        Me.optConsensus.Name = "optConsensus"
        Me.optConsensus.Size = New System.Drawing.Size(191, 17)
        Me.optConsensus.TabIndex = 1
        Me.optConsensus.TabStop = True
        Me.optConsensus.Text = "Display based on group concensus"
        Me.optConsensus.UseVisualStyleBackColor = True
        '
        'optChart
        '
        Me.optChart.AutoSize = True
        Me.optChart.Location = New System.Drawing.Point(7, 20)
        Me.optChart.Name = "optChart"
        Me.optChart.Size = New System.Drawing.Size(163, 17)
        Me.optChart.TabIndex = 0
        Me.optChart.TabStop = True
        Me.optChart.Text = "Display based on group chart"
        Me.optChart.UseVisualStyleBackColor = True
        '
        'tabFocusList
        '
        Me.tabFocusList.Controls.Add(Me.fraInteraction)
        Me.tabFocusList.Controls.Add(Me.fraLeadingIndicator)
        Me.tabFocusList.Location = New System.Drawing.Point(4, 40)
        Me.tabFocusList.Name = "tabFocusList"
        Me.tabFocusList.Size = New System.Drawing.Size(533, 434)
        Me.tabFocusList.TabIndex = 8
        Me.tabFocusList.Text = "Opportunity List"
        Me.tabFocusList.UseVisualStyleBackColor = True
        '
        'fraInteraction
        '
        Me.fraInteraction.Controls.Add(Me.chkEnableSymbolTargeting)
        Me.fraInteraction.Controls.Add(Me.chkDisableZoomWithSymDblClick)
        Me.fraInteraction.Location = New System.Drawing.Point(7, 44)
        Me.fraInteraction.Name = "fraInteraction"
        Me.fraInteraction.Size = New System.Drawing.Size(501, 67)
        Me.fraInteraction.TabIndex = 17
        Me.fraInteraction.TabStop = False
        Me.fraInteraction.Text = "Interaction"
        '
        'chkEnableSymbolTargeting
        '
        Me.chkEnableSymbolTargeting.AutoSize = True
        Me.chkEnableSymbolTargeting.Location = New System.Drawing.Point(5, 42)
        Me.chkEnableSymbolTargeting.Name = "chkEnableSymbolTargeting"
        Me.chkEnableSymbolTargeting.Size = New System.Drawing.Size(237, 17)
        Me.chkEnableSymbolTargeting.TabIndex = 17
        Me.chkEnableSymbolTargeting.Text = "Enable symbol targeting in the opportunity list"
        Me.chkEnableSymbolTargeting.UseVisualStyleBackColor = True
        '
        'chkDisableZoomWithSymDblClick
        '
        Me.chkDisableZoomWithSymDblClick.AutoSize = True
        Me.chkDisableZoomWithSymDblClick.Location = New System.Drawing.Point(5, 19)
        Me.chkDisableZoomWithSymDblClick.Name = "chkDisableZoomWithSymDblClick"
        Me.chkDisableZoomWithSymDblClick.Size = New System.Drawing.Size(244, 17)
        Me.chkDisableZoomWithSymDblClick.TabIndex = 16
        Me.chkDisableZoomWithSymDblClick.Text = "Disable zoom to plate with symbol double-click"
        Me.chkDisableZoomWithSymDblClick.UseVisualStyleBackColor = True
        '
        'fraLeadingIndicator
        '
        Me.fraLeadingIndicator.Controls.Add(Me.lblViewMode)
        Me.fraLeadingIndicator.Controls.Add(Me.optNormal)
        Me.fraLeadingIndicator.Controls.Add(Me.optExtended)
        Me.fraLeadingIndicator.Location = New System.Drawing.Point(3, 3)
        Me.fraLeadingIndicator.Name = "fraLeadingIndicator"
        Me.fraLeadingIndicator.Size = New System.Drawing.Size(505, 38)
        Me.fraLeadingIndicator.TabIndex = 15
        Me.fraLeadingIndicator.TabStop = False
        Me.fraLeadingIndicator.Text = "Leading Indicator"
        '
        'lblViewMode
        '
        Me.lblViewMode.AutoSize = True
        Me.lblViewMode.Location = New System.Drawing.Point(6, 16)
        Me.lblViewMode.Name = "lblViewMode"
        Me.lblViewMode.Size = New System.Drawing.Size(138, 13)
        Me.lblViewMode.TabIndex = 0
        Me.lblViewMode.Text = "Display leading indicator as "
        '
        'optNormal
        '
        Me.optNormal.AutoSize = True
        Me.optNormal.Checked = True
        Me.optNormal.Location = New System.Drawing.Point(170, 14)
        Me.optNormal.Name = "optNormal"
        Me.optNormal.Size = New System.Drawing.Size(58, 17)
        Me.optNormal.TabIndex = 12
        Me.optNormal.TabStop = True
        Me.optNormal.Text = "Normal"
        Me.optNormal.UseVisualStyleBackColor = True
        '
        'optExtended
        '
        Me.optExtended.AutoSize = True
        Me.optExtended.Location = New System.Drawing.Point(258, 16)
        Me.optExtended.Name = "optExtended"
        Me.optExtended.Size = New System.Drawing.Size(70, 17)
        Me.optExtended.TabIndex = 13
        Me.optExtended.Text = "Extended"
        Me.optExtended.UseVisualStyleBackColor = True
        '
        'tabMultiWindow
        '
        Me.tabMultiWindow.Controls.Add(Me.lblMultiWindowPositions)
        Me.tabMultiWindow.Controls.Add(Me.lblMultiWindowCharts)
        Me.tabMultiWindow.Controls.Add(Me.cmbMultiWindowPositions)
        Me.tabMultiWindow.Controls.Add(Me.cmbMultiWindowCharts)
        Me.tabMultiWindow.Controls.Add(Me.cmbMultiWindowMap)
        Me.tabMultiWindow.Controls.Add(Me.lblMultiWindowMap)
        Me.tabMultiWindow.Location = New System.Drawing.Point(4, 40)
        Me.tabMultiWindow.Name = "tabMultiWindow"
        Me.tabMultiWindow.Size = New System.Drawing.Size(533, 434)
        Me.tabMultiWindow.TabIndex = 10
        Me.tabMultiWindow.Text = "Multi Window"
        Me.tabMultiWindow.UseVisualStyleBackColor = True
        '
        'lblMultiWindowPositions
        '
        Me.lblMultiWindowPositions.AutoSize = True
        Me.lblMultiWindowPositions.Location = New System.Drawing.Point(17, 72)
        Me.lblMultiWindowPositions.Name = "lblMultiWindowPositions"
        Me.lblMultiWindowPositions.Size = New System.Drawing.Size(52, 13)
        Me.lblMultiWindowPositions.TabIndex = 8
        Me.lblMultiWindowPositions.Text = "Positions:"
        '
        'lblMultiWindowCharts
        '
        Me.lblMultiWindowCharts.AutoSize = True
        Me.lblMultiWindowCharts.Location = New System.Drawing.Point(17, 45)
        Me.lblMultiWindowCharts.Name = "lblMultiWindowCharts"
        Me.lblMultiWindowCharts.Size = New System.Drawing.Size(40, 13)
        Me.lblMultiWindowCharts.TabIndex = 6
        Me.lblMultiWindowCharts.Text = "Charts:"
        '
        'cmbMultiWindowPositions
        '
        Me.cmbMultiWindowPositions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMultiWindowPositions.FormattingEnabled = True
        Me.cmbMultiWindowPositions.Items.AddRange(New Object() {"Main Window", "Window 1", "Window 2", "Window 3"})
        Me.cmbMultiWindowPositions.Location = New System.Drawing.Point(122, 69)
        Me.cmbMultiWindowPositions.Name = "cmbMultiWindowPositions"
        Me.cmbMultiWindowPositions.Size = New System.Drawing.Size(135, 21)
        Me.cmbMultiWindowPositions.TabIndex = 4
        '
        'cmbMultiWindowCharts
        '
        Me.cmbMultiWindowCharts.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMultiWindowCharts.FormattingEnabled = True
        Me.cmbMultiWindowCharts.Items.AddRange(New Object() {"Main Window", "Window 1", "Window 2", "Window 3"})
        Me.cmbMultiWindowCharts.Location = New System.Drawing.Point(122, 42)
        Me.cmbMultiWindowCharts.Name = "cmbMultiWindowCharts"
        Me.cmbMultiWindowCharts.Size = New System.Drawing.Size(135, 21)
        Me.cmbMultiWindowCharts.TabIndex = 2
        '
        'cmbMultiWindowMap
        '
        Me.cmbMultiWindowMap.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMultiWindowMap.FormattingEnabled = True
        Me.cmbMultiWindowMap.Items.AddRange(New Object() {"Main Window", "Window 1", "Window 2", "Window 3"})
        Me.cmbMultiWindowMap.Location = New System.Drawing.Point(122, 15)
        Me.cmbMultiWindowMap.Name = "cmbMultiWindowMap"
        Me.cmbMultiWindowMap.Size = New System.Drawing.Size(135, 21)
        Me.cmbMultiWindowMap.TabIndex = 1
        '
        'lblMultiWindowMap
        '
        Me.lblMultiWindowMap.AutoSize = True
        Me.lblMultiWindowMap.Location = New System.Drawing.Point(17, 18)
        Me.lblMultiWindowMap.Name = "lblMultiWindowMap"
        Me.lblMultiWindowMap.Size = New System.Drawing.Size(31, 13)
        Me.lblMultiWindowMap.TabIndex = 0
        Me.lblMultiWindowMap.Text = "Map:"
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.chkSyncMarketScans)
        Me.TabPage1.Controls.Add(Me.chkShowOmniVestAccounts)
        Me.TabPage1.Controls.Add(Me.fraOmniScanSettings)
        Me.TabPage1.Location = New System.Drawing.Point(4, 40)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(533, 434)
        Me.TabPage1.TabIndex = 12
        Me.TabPage1.Text = "OmniScan"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkDownloadOptionsModelingData)
        Me.GroupBox1.Controls.Add(Me.chkDownloadHistoricalFundamentalData)
        Me.GroupBox1.Controls.Add(Me.chkDownloadCurrentFundamentalData)
        Me.GroupBox1.Controls.Add(Me.chkDownloadPremiumSubscriptions)
        Me.GroupBox1.Location = New System.Drawing.Point(11, 116)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(514, 110)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Update Subscriptions Settings"
        '
        'chkDownloadOptionsModelingData
        '
        Me.chkDownloadOptionsModelingData.AutoSize = True
        Me.chkDownloadOptionsModelingData.Location = New System.Drawing.Point(9, 86)
        Me.chkDownloadOptionsModelingData.Name = "chkDownloadOptionsModelingData"
        Me.chkDownloadOptionsModelingData.Size = New System.Drawing.Size(185, 17)
        Me.chkDownloadOptionsModelingData.TabIndex = 0
        Me.chkDownloadOptionsModelingData.Text = "Download Options Modeling Data"
        Me.chkDownloadOptionsModelingData.UseVisualStyleBackColor = True
        '
        'chkDownloadHistoricalFundamentalData
        '
        Me.chkDownloadHistoricalFundamentalData.AutoSize = True
        Me.chkDownloadHistoricalFundamentalData.Location = New System.Drawing.Point(9, 65)
        Me.chkDownloadHistoricalFundamentalData.Name = "chkDownloadHistoricalFundamentalData"
        Me.chkDownloadHistoricalFundamentalData.Size = New System.Drawing.Size(210, 17)
        Me.chkDownloadHistoricalFundamentalData.TabIndex = 0
        Me.chkDownloadHistoricalFundamentalData.Text = "Download Historical Fundamental Data"
        Me.chkDownloadHistoricalFundamentalData.UseVisualStyleBackColor = True
        '
        'chkDownloadCurrentFundamentalData
        '
        Me.chkDownloadCurrentFundamentalData.AutoSize = True
        Me.chkDownloadCurrentFundamentalData.Location = New System.Drawing.Point(9, 42)
        Me.chkDownloadCurrentFundamentalData.Name = "chkDownloadCurrentFundamentalData"
        Me.chkDownloadCurrentFundamentalData.Size = New System.Drawing.Size(201, 17)
        Me.chkDownloadCurrentFundamentalData.TabIndex = 0
        Me.chkDownloadCurrentFundamentalData.Text = "Download Current Fundamental Data"
        Me.chkDownloadCurrentFundamentalData.UseVisualStyleBackColor = True
        '
        'chkDownloadPremiumSubscriptions
        '
        Me.chkDownloadPremiumSubscriptions.AutoSize = True
        Me.chkDownloadPremiumSubscriptions.Location = New System.Drawing.Point(9, 19)
        Me.chkDownloadPremiumSubscriptions.Name = "chkDownloadPremiumSubscriptions"
        Me.chkDownloadPremiumSubscriptions.Size = New System.Drawing.Size(183, 17)
        Me.chkDownloadPremiumSubscriptions.TabIndex = 0
        Me.chkDownloadPremiumSubscriptions.Text = "Download Premium Subscriptions"
        Me.chkDownloadPremiumSubscriptions.UseVisualStyleBackColor = True
        '
        'chkSyncMarketScans
        '
        Me.chkSyncMarketScans.AutoSize = True
        Me.chkSyncMarketScans.Location = New System.Drawing.Point(20, 235)
        Me.chkSyncMarketScans.Name = "chkSyncMarketScans"
        Me.chkSyncMarketScans.Size = New System.Drawing.Size(238, 17)
        Me.chkSyncMarketScans.TabIndex = 7
        Me.chkSyncMarketScans.Text = "Sync MarketScans Lists in Real-Time profiles"
        Me.chkSyncMarketScans.UseVisualStyleBackColor = True
        '
        'chkShowOmniVestAccounts
        '
        Me.chkShowOmniVestAccounts.AutoSize = True
        Me.chkShowOmniVestAccounts.Location = New System.Drawing.Point(20, 258)
        Me.chkShowOmniVestAccounts.Name = "chkShowOmniVestAccounts"
        Me.chkShowOmniVestAccounts.Size = New System.Drawing.Size(207, 17)
        Me.chkShowOmniVestAccounts.TabIndex = 6
        Me.chkShowOmniVestAccounts.Text = "Show OmniVest Account in OmniScan"
        Me.chkShowOmniVestAccounts.UseVisualStyleBackColor = True
        '
        'fraOmniScanSettings
        '
        Me.fraOmniScanSettings.Controls.Add(Me.Label2)
        Me.fraOmniScanSettings.Controls.Add(Me.numScanTradingDays)
        Me.fraOmniScanSettings.Controls.Add(Me.optScanRecent)
        Me.fraOmniScanSettings.Controls.Add(Me.optScanLastTradingDay)
        Me.fraOmniScanSettings.Controls.Add(Me.optScanAll)
        Me.fraOmniScanSettings.Location = New System.Drawing.Point(8, 8)
        Me.fraOmniScanSettings.Name = "fraOmniScanSettings"
        Me.fraOmniScanSettings.Size = New System.Drawing.Size(517, 102)
        Me.fraOmniScanSettings.TabIndex = 5
        Me.fraOmniScanSettings.TabStop = False
        Me.fraOmniScanSettings.Text = "Scan Settings"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(318, 75)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Trading Days"
        '
        'numScanTradingDays
        '
        Me.numScanTradingDays.Location = New System.Drawing.Point(262, 71)
        Me.numScanTradingDays.Maximum = New Decimal(New Integer() {250, 0, 0, 0})
        Me.numScanTradingDays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numScanTradingDays.Name = "numScanTradingDays"
        Me.numScanTradingDays.Size = New System.Drawing.Size(45, 20)
        Me.numScanTradingDays.TabIndex = 1
        Me.numScanTradingDays.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'optScanRecent
        '
        Me.optScanRecent.AutoSize = True
        Me.optScanRecent.Location = New System.Drawing.Point(12, 72)
        Me.optScanRecent.Name = "optScanRecent"
        Me.optScanRecent.Size = New System.Drawing.Size(249, 17)
        Me.optScanRecent.TabIndex = 0
        Me.optScanRecent.TabStop = True
        Me.optScanRecent.Text = "Only Scan the Stocks That Traded Within Last "
        Me.optScanRecent.UseVisualStyleBackColor = True
        '
        'optScanLastTradingDay
        '
        Me.optScanLastTradingDay.AutoSize = True
        Me.optScanLastTradingDay.Location = New System.Drawing.Point(12, 46)
        Me.optScanLastTradingDay.Name = "optScanLastTradingDay"
        Me.optScanLastTradingDay.Size = New System.Drawing.Size(308, 17)
        Me.optScanLastTradingDay.TabIndex = 0
        Me.optScanLastTradingDay.TabStop = True
        Me.optScanLastTradingDay.Text = "Only Scan Stocks That Traded During the Last Trading Day"
        Me.optScanLastTradingDay.UseVisualStyleBackColor = True
        '
        'optScanAll
        '
        Me.optScanAll.AutoSize = True
        Me.optScanAll.Location = New System.Drawing.Point(12, 21)
        Me.optScanAll.Name = "optScanAll"
        Me.optScanAll.Size = New System.Drawing.Size(100, 17)
        Me.optScanAll.TabIndex = 0
        Me.optScanAll.TabStop = True
        Me.optScanAll.Text = "Scan All Stocks"
        Me.optScanAll.UseVisualStyleBackColor = True
        '
        'frmOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(545, 517)
        Me.Controls.Add(Me.TabControlMain)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "frmOptions"
        Me.tabGeneral.ResumeLayout(False)
        Me.fraSignalOptions.ResumeLayout(False)
        Me.fraSignalOptions.PerformLayout()
        Me.fraMisc.ResumeLayout(False)
        Me.fraMisc.PerformLayout()
        Me.fraProductOptions.ResumeLayout(False)
        Me.fraStartup.ResumeLayout(False)
        Me.fraStartupOther.ResumeLayout(False)
        Me.fraStartupProfile.ResumeLayout(False)
        Me.fraStartupProfile.PerformLayout()
        Me.fraImportOption.ResumeLayout(False)
        Me.fraImportOption.PerformLayout()
        Me.tabRemote.ResumeLayout(False)
        Me.fraOTRemoteSizing.ResumeLayout(False)
        Me.fraDeviceSettings.ResumeLayout(False)
        Me.fraDeviceSettings.PerformLayout()
        Me.TabControlMain.ResumeLayout(False)
        Me.tabChartOptions.ResumeLayout(False)
        Me.fraChartTabs.ResumeLayout(False)
        Me.fraChartTabs.PerformLayout()
        Me.fraSynchCrossHairs.ResumeLayout(False)
        Me.fraSynchCrossHairs.PerformLayout()
        Me.fraMTCZoom.ResumeLayout(False)
        Me.fraMTCZoom.PerformLayout()
        Me.pnlMTCZoom.ResumeLayout(False)
        Me.pnlMTCZoom.PerformLayout()
        Me.fraChartSpeed.ResumeLayout(False)
        Me.fraChartSpeed.PerformLayout()
        Me.fraCharts.ResumeLayout(False)
        Me.fraCharts.PerformLayout()
        Me.fraTemplateOptions.ResumeLayout(False)
        Me.fraTemplateOptions.PerformLayout()
        Me.tabData.ResumeLayout(False)
        Me.fraMarketSymbol.ResumeLayout(False)
        Me.fraMarketSymbol.PerformLayout()
        Me.fraOptionsModelingData.ResumeLayout(False)
        Me.fraOptionsModelingData.PerformLayout()
        Me.fraOptionsSettings.ResumeLayout(False)
        Me.fraOptionsSettings.PerformLayout()
        CType(Me.updownUpdateChainFrequency, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraOmniData.ResumeLayout(False)
        Me.fraOmniData.PerformLayout()
        Me.fraFiltering.ResumeLayout(False)
        Me.fraFiltering.PerformLayout()
        Me.tabLabMode.ResumeLayout(False)
        Me.tabLabMode.PerformLayout()
        Me.tabToolbars.ResumeLayout(False)
        Me.tabToolbars.PerformLayout()
        Me.tabPlayback.ResumeLayout(False)
        Me.fraPlayback.ResumeLayout(False)
        Me.fraOptions.ResumeLayout(False)
        Me.fraOptions.PerformLayout()
        Me.fraSim.ResumeLayout(False)
        Me.fraSim.PerformLayout()
        Me.tabGroupSignal.ResumeLayout(False)
        Me.fraMeas.ResumeLayout(False)
        Me.fraMeas.PerformLayout()
        Me.fraGroupSignal.ResumeLayout(False)
        Me.fraGroupSignal.PerformLayout()
        Me.fraVotingMethod.ResumeLayout(False)
        Me.fraVotingMethod.PerformLayout()
        Me.tabFocusList.ResumeLayout(False)
        Me.fraInteraction.ResumeLayout(False)
        Me.fraInteraction.PerformLayout()
        Me.fraLeadingIndicator.ResumeLayout(False)
        Me.fraLeadingIndicator.PerformLayout()
        Me.tabMultiWindow.ResumeLayout(False)
        Me.tabMultiWindow.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.fraOmniScanSettings.ResumeLayout(False)
        Me.fraOmniScanSettings.PerformLayout()
        CType(Me.numScanTradingDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
