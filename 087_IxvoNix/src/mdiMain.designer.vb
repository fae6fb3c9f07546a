Partial Class mdiMain
	Inherits IxvoNix.frmDirectX

#Region " Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mdiMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.txtSymbol = New System.Windows.Forms.TextBox
        Me.tmrProcessCmds = New System.Windows.Forms.Timer(Me.components)
        Me.tmrProcessSymbol = New System.Windows.Forms.Timer(Me.components)
        Me.tmrEODUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.tmrTesting = New System.Windows.Forms.Timer(Me.components)
        Me.tmrExit = New System.Windows.Forms.Timer(Me.components)
        Me.tmrAnimation = New System.Windows.Forms.Timer(Me.components)
        Me.tmrRender = New System.Windows.Forms.Timer(Me.components)
        Me.CommonDialog1Open = New System.Windows.Forms.OpenFileDialog
        Me.CommonDialog1Save = New System.Windows.Forms.SaveFileDialog
        Me.IndicatorsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.IndicatorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.IndicatorToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.IndicatorToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.IndicatorToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileNew = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileOpen = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileSeparator0 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFileMainImport = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileImportSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFileImportBrowse = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileImportData = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFileSaveAs = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileDelete = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPrintReports = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileOpenSeparatorPre = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFileOpenProfile0 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileOpenSeparatorPost = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditDataSettings = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditServerSettings = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditSymbolList = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditChartOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.mnuEditToDoList = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditPatterns = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditVotePCs = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditSetups = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditVBA = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuEditMapOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditNewLeadingIndicator = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditLeadingIndicator = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditTransform = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuExchangeEdit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHolidayEdit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditBrokerSettings = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditTradePlans = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEliteTraderSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.mnuEditEliteTrader = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewCharts = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewList = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewList2 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewBrokerage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewQuickTrade = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewPositions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewFulcrumManager = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewTradeThrottle = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewPrivoTra = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewTradeView = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewToolbars = New System.Windows.Forms.ToolStripMenuItem
        Me.ShowAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HideAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemResetToolbars = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.ChartOptionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AllSessionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DrawingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OptionFinderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FulcrumToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TradeThrotleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PrivoTraToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DynamicProfitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TradeViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewAllSessions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.mnuViewPlaybackFeature = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewPatternsFeature = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsMoneyZone = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsTradeScope = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsInitializeDatafeed = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsDisconnect = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuToolsEnableGeometryServer = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsDisableGeometryServer = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuEditBackupGroupsLocation = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditRestoreGroupsLocation = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsSeparator21 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuEditResetGroupsLocation = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewReset = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuViewCheckSpeed = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsImportPriorSettings = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToolsOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindow = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindowHideShowCharts = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindowCloseAllCharts = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindowTileHorizontal = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWindowTileVerticle = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpTutorials = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpGXTraderQuickStart = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpContents = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpIndicatorsSystems = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpManuals = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpManual0 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpDalrizaOnTheWeb = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpVelmeVikHome = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpTechnicalSupport = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpForum = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpDalrizaClub = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuHelpRegistration = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTest = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestAllShortRun = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestAllFullRun = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestLocaleSetToInternational = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestLocaleResetToEnglish = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.mnuTestAlerts = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestChartBook = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestCharting = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestDataFeeds = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestEditList = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandling = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingSolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingUnsolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingExchangeMgrSolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingExchangeMgrUnSolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingLoadSaveSolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingLoadSaveUnsolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingGraphsSolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingGraphsUnsolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingIndicatorSolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingIndicatorUnsolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingMeasureSolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingMeasureUnsolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingControlsSolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingControlsUnsolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingReportingEngineSolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestErrorHandlingReportingEngineUnSolved = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestExchangeInfo = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestFileMenus = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestGraphicalObjects = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestIndicators = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestLinks = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestMeasurements = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestMeasurementsAllShortRun = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestMeasurementsAllFullRun = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestMeasurementSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.mnuTestMeasurementSpecific0 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestPageUpDown = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestSizing = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestSmoke = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestFullTest = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestTBOs = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestTransforms = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestProfiles = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestUserInterface = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestUserInterfaceSpecificRandom = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTestUserInterfaceRandom = New System.Windows.Forms.ToolStripMenuItem
        Me.miniToolStrip = New System.Windows.Forms.ToolStrip
        Me.ToolBarChartOptions = New System.Windows.Forms.ToolStrip
        Me.ToolStripChartOptionsLabel = New System.Windows.Forms.ToolStripLabel
        Me.ToolStripToolStripChartOptions = New System.Windows.Forms.ToolStripButton
        Me.ToolBarPrivoTra = New System.Windows.Forms.ToolStrip
        Me.ToolStripPrivoTraLabel = New System.Windows.Forms.ToolStripLabel
        Me.ToolStripButtonPrivoTra = New System.Windows.Forms.ToolStripButton
        Me.ToolStripDropDownSwitchPrivoTra = New System.Windows.Forms.ToolStripDropDownButton
        Me.ToolStripButtonSwitchPrivoTra = New System.Windows.Forms.ToolStripButton
        Me.ToolBarAllSessions = New System.Windows.Forms.ToolStrip
        Me.ToolStripAllSessionsLabel = New System.Windows.Forms.ToolStripLabel
        Me.ToolStripButtonAllSessions = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolBarDrawings = New System.Windows.Forms.ToolStrip
        Me.ToolStripButtonResetToPointer = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonSupportResistance = New System.Windows.Forms.ToolStripButton
        Me.ToolStripDropDownButtonTrendlines = New System.Windows.Forms.ToolStripDropDownButton
        Me.ToolStripMenuItemDrawSegment = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawRay = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawLine = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripDropDownButtonAlerts = New System.Windows.Forms.ToolStripDropDownButton
        Me.ToolStripMenuItemDrawTrendlineAlert = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawSupResAlert = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawEightsAlert = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripDropDownButtonDrawEights = New System.Windows.Forms.ToolStripDropDownButton
        Me.ToolStripMenuItemDrawEights = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawFibonacci = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripButtonDrawRewardRisk = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonDrawText = New System.Windows.Forms.ToolStripButton
        Me.ToolStripDropDownButtonDrawSignals = New System.Windows.Forms.ToolStripDropDownButton
        Me.ToolStripMenuItemDrawLongSignal = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawShortSignal = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawReinforcingLongSignal = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawReinforcedShortSignal = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripDropDownButtonDrawEnhancedOne = New System.Windows.Forms.ToolStripDropDownButton
        Me.ToolStripMenuItemDrawAndrewPitchfork = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawCycleLines = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawFibonacciArc = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawFibonacciExtensions = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawGannFan = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawRaffRegression = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawTironeLevels = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripDropDownButtonDrawEnhancedTwo = New System.Windows.Forms.ToolStripDropDownButton
        Me.ToolStripMenuItemDrawArc = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawArrow = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawElipse = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawParallelLines = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawRectangle = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItemDrawVLine = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripTest = New System.Windows.Forms.ToolStrip
        Me.ToolBarFulcrum = New System.Windows.Forms.ToolStrip
        Me.ToolStripFulcrumLabel = New System.Windows.Forms.ToolStripLabel
        Me.ToolStripButtonDrawFulcrum = New System.Windows.Forms.ToolStripButton
        Me.ToolStripFulcrumDisplayList = New System.Windows.Forms.ToolStripButton
        Me.ToolBarOptionFinder = New System.Windows.Forms.ToolStrip
        Me.ToolStripOptionFinderLabel = New System.Windows.Forms.ToolStripLabel
        Me.ToolStripButtonOptionFinderProfitTarget = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonOptionFinderInsideRange = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonDoubleRanges = New System.Windows.Forms.ToolStripButton
        Me.ToolBarDynamicProfit = New System.Windows.Forms.ToolStrip
        Me.ToolStripDynamicProfitLabel = New System.Windows.Forms.ToolStripLabel
        Me.ToolStripButtonDynamicProfitLongTarget = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonDynamicProfitShortTarget = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonDynamicProfitAutoTarget = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonDynamicProfitNone = New System.Windows.Forms.ToolStripButton
        Me.PlotFloatingChartToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MainPanel = New System.Windows.Forms.Panel
        Me.ToolStripContainer = New System.Windows.Forms.ToolStripContainer
        Me.ToolBarTradeView = New System.Windows.Forms.ToolStrip
        Me.ToolStripTradeViewLabel = New System.Windows.Forms.ToolStripLabel
        Me.ToolStripButtonTradeViewEnabled = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonTradeViewShowUI = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButtonTradeViewStatus = New System.Windows.Forms.ToolStripButton
        Me.ToolBarTradeThrottle = New System.Windows.Forms.ToolStrip
        Me.ToolStripTradeThrottleLabel = New System.Windows.Forms.ToolStripLabel
        Me.ToolStripButtonTradeThrottle = New System.Windows.Forms.ToolStripButton
        Me.imgListToolbars = New System.Windows.Forms.ImageList(Me.components)
        Me.tmrUpdateTradeViewConnectionStatus = New System.Windows.Forms.Timer(Me.components)
        Me.mnuViewTradeEqualizer = New System.Windows.Forms.ToolStripMenuItem
        Me.MainMenu1.SuspendLayout()
        Me.ToolBarChartOptions.SuspendLayout()
        Me.ToolBarPrivoTra.SuspendLayout()
        Me.ToolBarAllSessions.SuspendLayout()
        Me.ToolBarDrawings.SuspendLayout()
        Me.ToolBarFulcrum.SuspendLayout()
        Me.ToolBarOptionFinder.SuspendLayout()
        Me.ToolBarDynamicProfit.SuspendLayout()
        Me.MainPanel.SuspendLayout()
        Me.ToolStripContainer.ContentPanel.SuspendLayout()
        Me.ToolStripContainer.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer.SuspendLayout()
        Me.ToolBarTradeView.SuspendLayout()
        Me.ToolBarTradeThrottle.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtSymbol
        '
        Me.txtSymbol.AcceptsReturn = True
        Me.txtSymbol.BackColor = System.Drawing.Color.White
        Me.txtSymbol.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSymbol.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSymbol.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSymbol.Location = New System.Drawing.Point(136, 13)
        Me.txtSymbol.MaxLength = 0
        Me.txtSymbol.Name = "txtSymbol"
        Me.txtSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSymbol.Size = New System.Drawing.Size(50, 13)
        Me.txtSymbol.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.txtSymbol, "Find symbol")
        '
        'tmrProcessCmds
        '
        Me.tmrProcessCmds.Interval = 50
        '
        'tmrEODUpdate
        '
        Me.tmrEODUpdate.Interval = 60000
        '
        'tmrTesting
        '
        Me.tmrTesting.Interval = 1
        '
        'tmrExit
        '
        Me.tmrExit.Interval = 10
        '
        'tmrAnimation
        '
        Me.tmrAnimation.Interval = 250
        '
        'tmrRender
        '
        Me.tmrRender.Interval = 1000
        '
        'IndicatorsToolStripMenuItem
        '
        Me.IndicatorsToolStripMenuItem.Name = "IndicatorsToolStripMenuItem"
        Me.IndicatorsToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.IndicatorsToolStripMenuItem.Text = "Indicators"
        '
        'IndicatorToolStripMenuItem
        '
        Me.IndicatorToolStripMenuItem.Name = "IndicatorToolStripMenuItem"
        Me.IndicatorToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.IndicatorToolStripMenuItem.Text = "Indicator"
        '
        'IndicatorToolStripMenuItem1
        '
        Me.IndicatorToolStripMenuItem1.Name = "IndicatorToolStripMenuItem1"
        Me.IndicatorToolStripMenuItem1.Size = New System.Drawing.Size(152, 22)
        Me.IndicatorToolStripMenuItem1.Text = "Indicator"
        '
        'IndicatorToolStripMenuItem2
        '
        Me.IndicatorToolStripMenuItem2.Name = "IndicatorToolStripMenuItem2"
        Me.IndicatorToolStripMenuItem2.Size = New System.Drawing.Size(152, 22)
        Me.IndicatorToolStripMenuItem2.Text = "Indicator"
        '
        'IndicatorToolStripMenuItem3
        '
        Me.IndicatorToolStripMenuItem3.Name = "IndicatorToolStripMenuItem3"
        Me.IndicatorToolStripMenuItem3.Size = New System.Drawing.Size(152, 22)
        Me.IndicatorToolStripMenuItem3.Text = "Indicator"
        '
        'MainMenu1
        '
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdit, Me.mnuView, Me.mnuTools, Me.mnuWindow, Me.mnuHelp, Me.mnuTest})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(1330, 24)
        Me.MainMenu1.TabIndex = 3
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileNew, Me.mnuFileOpen, Me.mnuFileSeparator0, Me.mnuFileMainImport, Me.mnuFileImportData, Me.mnuFileSeparator1, Me.mnuFileSaveAs, Me.mnuFileDelete, Me.mnuPrintReports, Me.mnuFileOpenSeparatorPre, Me.mnuFileOpenProfile0, Me.mnuFileOpenSeparatorPost, Me.mnuFileExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "&File"
        '
        'mnuFileNew
        '
        Me.mnuFileNew.Name = "mnuFileNew"
        Me.mnuFileNew.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.mnuFileNew.Size = New System.Drawing.Size(216, 22)
        Me.mnuFileNew.Text = "&New..."
        '
        'mnuFileOpen
        '
        Me.mnuFileOpen.Name = "mnuFileOpen"
        Me.mnuFileOpen.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.mnuFileOpen.Size = New System.Drawing.Size(216, 22)
        Me.mnuFileOpen.Text = "&Open..."
        '
        'mnuFileSeparator0
        '
        Me.mnuFileSeparator0.Name = "mnuFileSeparator0"
        Me.mnuFileSeparator0.Size = New System.Drawing.Size(213, 6)
        '
        'mnuFileMainImport
        '
        Me.mnuFileMainImport.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileImportSeparator, Me.mnuFileImportBrowse})
        Me.mnuFileMainImport.Name = "mnuFileMainImport"
        Me.mnuFileMainImport.Size = New System.Drawing.Size(216, 22)
        Me.mnuFileMainImport.Text = "Import Symbols"
        '
        'mnuFileImportSeparator
        '
        Me.mnuFileImportSeparator.Name = "mnuFileImportSeparator"
        Me.mnuFileImportSeparator.Size = New System.Drawing.Size(118, 6)
        '
        'mnuFileImportBrowse
        '
        Me.mnuFileImportBrowse.Name = "mnuFileImportBrowse"
        Me.mnuFileImportBrowse.Size = New System.Drawing.Size(121, 22)
        Me.mnuFileImportBrowse.Text = "browse..."
        '
        'mnuFileImportData
        '
        Me.mnuFileImportData.Name = "mnuFileImportData"
        Me.mnuFileImportData.Size = New System.Drawing.Size(216, 22)
        Me.mnuFileImportData.Text = "FileImportData"
        '
        'mnuFileSeparator1
        '
        Me.mnuFileSeparator1.Name = "mnuFileSeparator1"
        Me.mnuFileSeparator1.Size = New System.Drawing.Size(213, 6)
        '
        'mnuFileSaveAs
        '
        Me.mnuFileSaveAs.Name = "mnuFileSaveAs"
        Me.mnuFileSaveAs.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.mnuFileSaveAs.Size = New System.Drawing.Size(216, 22)
        Me.mnuFileSaveAs.Text = "&Save As..."
        '
        'mnuFileDelete
        '
        Me.mnuFileDelete.Name = "mnuFileDelete"
        Me.mnuFileDelete.Size = New System.Drawing.Size(216, 22)
        Me.mnuFileDelete.Text = "&Delete"
        '
        'mnuPrintReports
        '
        Me.mnuPrintReports.Name = "mnuPrintReports"
        Me.mnuPrintReports.Size = New System.Drawing.Size(216, 22)
        Me.mnuPrintReports.Text = "Print Reports..."
        Me.mnuPrintReports.Visible = False
        '
        'mnuFileOpenSeparatorPre
        '
        Me.mnuFileOpenSeparatorPre.Name = "mnuFileOpenSeparatorPre"
        Me.mnuFileOpenSeparatorPre.Size = New System.Drawing.Size(213, 6)
        '
        'mnuFileOpenProfile0
        '
        Me.mnuFileOpenProfile0.Name = "mnuFileOpenProfile0"
        Me.mnuFileOpenProfile0.Size = New System.Drawing.Size(216, 22)
        Me.mnuFileOpenProfile0.Text = "Open profile (place holder)"
        Me.mnuFileOpenProfile0.Visible = False
        '
        'mnuFileOpenSeparatorPost
        '
        Me.mnuFileOpenSeparatorPost.Name = "mnuFileOpenSeparatorPost"
        Me.mnuFileOpenSeparatorPost.Size = New System.Drawing.Size(213, 6)
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Name = "mnuFileExit"
        Me.mnuFileExit.Size = New System.Drawing.Size(216, 22)
        Me.mnuFileExit.Text = "&Exit"
        '
        'mnuEdit
        '
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEditDataSettings, Me.mnuEditServerSettings, Me.mnuEditSymbolList, Me.mnuEditChartOptions, Me.mnuEditSeparator, Me.mnuEditToDoList, Me.mnuEditPatterns, Me.mnuEditVotePCs, Me.mnuEditSetups, Me.mnuEditVBA, Me.mnuEditSeparator1, Me.mnuEditMapOptions, Me.mnuEditNewLeadingIndicator, Me.mnuEditLeadingIndicator, Me.mnuEditTransform, Me.mnuEditSeparator2, Me.mnuExchangeEdit, Me.mnuHolidayEdit, Me.mnuEditBrokerSettings, Me.mnuEditTradePlans, Me.mnuEliteTraderSeparator, Me.mnuEditEliteTrader})
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(39, 20)
        Me.mnuEdit.Text = "&Edit"
        '
        'mnuEditDataSettings
        '
        Me.mnuEditDataSettings.Name = "mnuEditDataSettings"
        Me.mnuEditDataSettings.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditDataSettings.Text = "&Data Provider..."
        '
        'mnuEditServerSettings
        '
        Me.mnuEditServerSettings.Name = "mnuEditServerSettings"
        Me.mnuEditServerSettings.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditServerSettings.Text = "S&erver Settings..."
        Me.mnuEditServerSettings.Visible = False
        '
        'mnuEditSymbolList
        '
        Me.mnuEditSymbolList.Enabled = False
        Me.mnuEditSymbolList.Name = "mnuEditSymbolList"
        Me.mnuEditSymbolList.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.E), System.Windows.Forms.Keys)
        Me.mnuEditSymbolList.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditSymbolList.Text = "S&ymbol List..."
        '
        'mnuEditChartOptions
        '
        Me.mnuEditChartOptions.Name = "mnuEditChartOptions"
        Me.mnuEditChartOptions.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditChartOptions.Text = "Chart &Options..."
        '
        'mnuEditSeparator
        '
        Me.mnuEditSeparator.Name = "mnuEditSeparator"
        Me.mnuEditSeparator.Size = New System.Drawing.Size(196, 6)
        '
        'mnuEditToDoList
        '
        Me.mnuEditToDoList.Name = "mnuEditToDoList"
        Me.mnuEditToDoList.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D), System.Windows.Forms.Keys)
        Me.mnuEditToDoList.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditToDoList.Text = "&Strategies..."
        '
        'mnuEditPatterns
        '
        Me.mnuEditPatterns.Name = "mnuEditPatterns"
        Me.mnuEditPatterns.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditPatterns.Text = "&Patterns..."
        '
        'mnuEditVotePCs
        '
        Me.mnuEditVotePCs.Name = "mnuEditVotePCs"
        Me.mnuEditVotePCs.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditVotePCs.Text = "&Timeframes..."
        '
        'mnuEditSetups
        '
        Me.mnuEditSetups.Name = "mnuEditSetups"
        Me.mnuEditSetups.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditSetups.Text = "Setups..."
        '
        'mnuEditVBA
        '
        Me.mnuEditVBA.Name = "mnuEditVBA"
        Me.mnuEditVBA.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditVBA.Text = "OmniLanguage"
        '
        'mnuEditSeparator1
        '
        Me.mnuEditSeparator1.Name = "mnuEditSeparator1"
        Me.mnuEditSeparator1.Size = New System.Drawing.Size(196, 6)
        '
        'mnuEditMapOptions
        '
        Me.mnuEditMapOptions.Name = "mnuEditMapOptions"
        Me.mnuEditMapOptions.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditMapOptions.Text = "&Map Options..."
        '
        'mnuEditNewLeadingIndicator
        '
        Me.mnuEditNewLeadingIndicator.Name = "mnuEditNewLeadingIndicator"
        Me.mnuEditNewLeadingIndicator.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditNewLeadingIndicator.Text = "Add Leading Indicator"
        '
        'mnuEditLeadingIndicator
        '
        Me.mnuEditLeadingIndicator.Name = "mnuEditLeadingIndicator"
        Me.mnuEditLeadingIndicator.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditLeadingIndicator.Text = "Leading &Indicator..."
        '
        'mnuEditTransform
        '
        Me.mnuEditTransform.Name = "mnuEditTransform"
        Me.mnuEditTransform.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.T), System.Windows.Forms.Keys)
        Me.mnuEditTransform.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditTransform.Text = "T&ransform..."
        '
        'mnuEditSeparator2
        '
        Me.mnuEditSeparator2.Name = "mnuEditSeparator2"
        Me.mnuEditSeparator2.Size = New System.Drawing.Size(196, 6)
        '
        'mnuExchangeEdit
        '
        Me.mnuExchangeEdit.Name = "mnuExchangeEdit"
        Me.mnuExchangeEdit.Size = New System.Drawing.Size(199, 22)
        Me.mnuExchangeEdit.Text = "E&xchange Information..."
        '
        'mnuHolidayEdit
        '
        Me.mnuHolidayEdit.Name = "mnuHolidayEdit"
        Me.mnuHolidayEdit.Size = New System.Drawing.Size(199, 22)
        Me.mnuHolidayEdit.Text = "&Holiday Information..."
        '
        'mnuEditBrokerSettings
        '
        Me.mnuEditBrokerSettings.Name = "mnuEditBrokerSettings"
        Me.mnuEditBrokerSettings.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditBrokerSettings.Text = "&Broker Settings"
        '
        'mnuEditTradePlans
        '
        Me.mnuEditTradePlans.Name = "mnuEditTradePlans"
        Me.mnuEditTradePlans.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditTradePlans.Text = "Trade P&lans"
        '
        'mnuEliteTraderSeparator
        '
        Me.mnuEliteTraderSeparator.Name = "mnuEliteTraderSeparator"
        Me.mnuEliteTraderSeparator.Size = New System.Drawing.Size(196, 6)
        '
        'mnuEditEliteTrader
        '
        Me.mnuEditEliteTrader.Name = "mnuEditEliteTrader"
        Me.mnuEditEliteTrader.Size = New System.Drawing.Size(199, 22)
        Me.mnuEditEliteTrader.Text = "Elite Trader"
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewCharts, Me.mnuViewList, Me.mnuViewList2, Me.mnuViewBrokerage, Me.mnuViewQuickTrade, Me.mnuViewPositions, Me.mnuViewFulcrumManager, Me.mnuViewTradeThrottle, Me.mnuViewTradeEqualizer, Me.mnuViewPrivoTra, Me.mnuViewTradeView, Me.mnuViewToolbars, Me.mnuViewAllSessions, Me.mnuViewSeparator, Me.mnuViewPlaybackFeature, Me.mnuViewPatternsFeature})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(44, 20)
        Me.mnuView.Text = "&View"
        '
        'mnuViewCharts
        '
        Me.mnuViewCharts.Checked = True
        Me.mnuViewCharts.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuViewCharts.Name = "mnuViewCharts"
        Me.mnuViewCharts.ShortcutKeyDisplayString = "Space"
        Me.mnuViewCharts.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewCharts.Text = "&Charts"
        '
        'mnuViewList
        '
        Me.mnuViewList.Checked = True
        Me.mnuViewList.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuViewList.Name = "mnuViewList"
        Me.mnuViewList.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.L), System.Windows.Forms.Keys)
        Me.mnuViewList.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewList.Text = "&List"
        '
        'mnuViewList2
        '
        Me.mnuViewList2.Name = "mnuViewList2"
        Me.mnuViewList2.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewList2.Text = "Second List"
        '
        'mnuViewBrokerage
        '
        Me.mnuViewBrokerage.Name = "mnuViewBrokerage"
        Me.mnuViewBrokerage.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewBrokerage.Text = "Brokerage"
        '
        'mnuViewQuickTrade
        '
        Me.mnuViewQuickTrade.Name = "mnuViewQuickTrade"
        Me.mnuViewQuickTrade.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewQuickTrade.Text = "Quick Trade"
        '
        'mnuViewPositions
        '
        Me.mnuViewPositions.Name = "mnuViewPositions"
        Me.mnuViewPositions.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewPositions.Text = "Positions"
        '
        'mnuViewFulcrumManager
        '
        Me.mnuViewFulcrumManager.Name = "mnuViewFulcrumManager"
        Me.mnuViewFulcrumManager.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.mnuViewFulcrumManager.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewFulcrumManager.Text = "Fulcrum Trading Manager"
        '
        'mnuViewTradeThrottle
        '
        Me.mnuViewTradeThrottle.Name = "mnuViewTradeThrottle"
        Me.mnuViewTradeThrottle.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewTradeThrottle.Text = "Trade Throttle"
        '
        'mnuViewPrivoTra
        '
        Me.mnuViewPrivoTra.Name = "mnuViewPrivoTra"
        Me.mnuViewPrivoTra.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewPrivoTra.Text = "PrivoTra"
        '
        'mnuViewTradeView
        '
        Me.mnuViewTradeView.Name = "mnuViewTradeView"
        Me.mnuViewTradeView.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewTradeView.Text = "Trade View"
        '
        'mnuViewToolbars
        '
        Me.mnuViewToolbars.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowAllToolStripMenuItem, Me.HideAllToolStripMenuItem, Me.ToolStripMenuItemResetToolbars, Me.ToolStripSeparator2, Me.ChartOptionsToolStripMenuItem, Me.AllSessionsToolStripMenuItem, Me.DrawingsToolStripMenuItem, Me.OptionFinderToolStripMenuItem, Me.FulcrumToolStripMenuItem, Me.TradeThrotleToolStripMenuItem, Me.PrivoTraToolStripMenuItem, Me.DynamicProfitToolStripMenuItem, Me.TradeViewToolStripMenuItem})
        Me.mnuViewToolbars.Name = "mnuViewToolbars"
        Me.mnuViewToolbars.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewToolbars.Text = "Toolbars"
        '
        'ShowAllToolStripMenuItem
        '
        Me.ShowAllToolStripMenuItem.Name = "ShowAllToolStripMenuItem"
        Me.ShowAllToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.ShowAllToolStripMenuItem.Text = "Show"
        '
        'HideAllToolStripMenuItem
        '
        Me.HideAllToolStripMenuItem.Name = "HideAllToolStripMenuItem"
        Me.HideAllToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.HideAllToolStripMenuItem.Text = "Hide"
        '
        'ToolStripMenuItemResetToolbars
        '
        Me.ToolStripMenuItemResetToolbars.Name = "ToolStripMenuItemResetToolbars"
        Me.ToolStripMenuItemResetToolbars.Size = New System.Drawing.Size(153, 22)
        Me.ToolStripMenuItemResetToolbars.Text = "Reset"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(150, 6)
        '
        'ChartOptionsToolStripMenuItem
        '
        Me.ChartOptionsToolStripMenuItem.Checked = True
        Me.ChartOptionsToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChartOptionsToolStripMenuItem.Name = "ChartOptionsToolStripMenuItem"
        Me.ChartOptionsToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.ChartOptionsToolStripMenuItem.Text = "Chart Options"
        '
        'AllSessionsToolStripMenuItem
        '
        Me.AllSessionsToolStripMenuItem.Checked = True
        Me.AllSessionsToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AllSessionsToolStripMenuItem.Name = "AllSessionsToolStripMenuItem"
        Me.AllSessionsToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.AllSessionsToolStripMenuItem.Text = "All Sessions"
        '
        'DrawingsToolStripMenuItem
        '
        Me.DrawingsToolStripMenuItem.Checked = True
        Me.DrawingsToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.DrawingsToolStripMenuItem.Name = "DrawingsToolStripMenuItem"
        Me.DrawingsToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.DrawingsToolStripMenuItem.Text = "Drawings"
        '
        'OptionFinderToolStripMenuItem
        '
        Me.OptionFinderToolStripMenuItem.Checked = True
        Me.OptionFinderToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.OptionFinderToolStripMenuItem.Name = "OptionFinderToolStripMenuItem"
        Me.OptionFinderToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.OptionFinderToolStripMenuItem.Text = "Option Finder"
        '
        'FulcrumToolStripMenuItem
        '
        Me.FulcrumToolStripMenuItem.Checked = True
        Me.FulcrumToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.FulcrumToolStripMenuItem.Name = "FulcrumToolStripMenuItem"
        Me.FulcrumToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.FulcrumToolStripMenuItem.Text = "Fulcrum"
        '
        'TradeThrotleToolStripMenuItem
        '
        Me.TradeThrotleToolStripMenuItem.Checked = True
        Me.TradeThrotleToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TradeThrotleToolStripMenuItem.Name = "TradeThrotleToolStripMenuItem"
        Me.TradeThrotleToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.TradeThrotleToolStripMenuItem.Text = "Trade Throttle"
        '
        'PrivoTraToolStripMenuItem
        '
        Me.PrivoTraToolStripMenuItem.Checked = True
        Me.PrivoTraToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.PrivoTraToolStripMenuItem.Name = "PrivoTraToolStripMenuItem"
        Me.PrivoTraToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.PrivoTraToolStripMenuItem.Text = "PrivoTra"
        '
        'DynamicProfitToolStripMenuItem
        '
        Me.DynamicProfitToolStripMenuItem.Checked = True
        Me.DynamicProfitToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.DynamicProfitToolStripMenuItem.Name = "DynamicProfitToolStripMenuItem"
        Me.DynamicProfitToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.DynamicProfitToolStripMenuItem.Text = "Dynamic Profit"
        '
        'TradeViewToolStripMenuItem
        '
        Me.TradeViewToolStripMenuItem.Name = "TradeViewToolStripMenuItem"
        Me.TradeViewToolStripMenuItem.Size = New System.Drawing.Size(153, 22)
        Me.TradeViewToolStripMenuItem.Text = "Trade View"
        '
        'mnuViewAllSessions
        '
        Me.mnuViewAllSessions.Name = "mnuViewAllSessions"
        Me.mnuViewAllSessions.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewAllSessions.Text = "All Sessions"
        '
        'mnuViewSeparator
        '
        Me.mnuViewSeparator.Name = "mnuViewSeparator"
        Me.mnuViewSeparator.Size = New System.Drawing.Size(249, 6)
        '
        'mnuViewPlaybackFeature
        '
        Me.mnuViewPlaybackFeature.Name = "mnuViewPlaybackFeature"
        Me.mnuViewPlaybackFeature.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.B), System.Windows.Forms.Keys)
        Me.mnuViewPlaybackFeature.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewPlaybackFeature.Text = "&Playback Feature"
        '
        'mnuViewPatternsFeature
        '
        Me.mnuViewPatternsFeature.Name = "mnuViewPatternsFeature"
        Me.mnuViewPatternsFeature.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.P), System.Windows.Forms.Keys)
        Me.mnuViewPatternsFeature.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewPatternsFeature.Text = "&Patterns Feature"
        '
        'mnuTools
        '
        Me.mnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToolsMoneyZone, Me.mnuToolsTradeScope, Me.mnuToolsInitializeDatafeed, Me.mnuToolsDisconnect, Me.mnuToolsSeparator1, Me.mnuToolsEnableGeometryServer, Me.mnuToolsDisableGeometryServer, Me.mnuToolsSeparator2, Me.mnuEditBackupGroupsLocation, Me.mnuEditRestoreGroupsLocation, Me.mnuToolsSeparator21, Me.mnuEditResetGroupsLocation, Me.mnuViewReset, Me.mnuToolsSeparator3, Me.mnuViewCheckSpeed, Me.mnuToolsImportPriorSettings, Me.mnuToolsOptions})
        Me.mnuTools.Name = "mnuTools"
        Me.mnuTools.Size = New System.Drawing.Size(48, 20)
        Me.mnuTools.Text = "&Tools"
        '
        'mnuToolsMoneyZone
        '
        Me.mnuToolsMoneyZone.Name = "mnuToolsMoneyZone"
        Me.mnuToolsMoneyZone.Size = New System.Drawing.Size(212, 22)
        Me.mnuToolsMoneyZone.Text = "Money Zone"
        '
        'mnuToolsTradeScope
        '
        Me.mnuToolsTradeScope.Name = "mnuToolsTradeScope"
        Me.mnuToolsTradeScope.Size = New System.Drawing.Size(212, 22)
        Me.mnuToolsTradeScope.Text = "TradeScope"
        '
        'mnuToolsInitializeDatafeed
        '
        Me.mnuToolsInitializeDatafeed.Name = "mnuToolsInitializeDatafeed"
        Me.mnuToolsInitializeDatafeed.Size = New System.Drawing.Size(212, 22)
        Me.mnuToolsInitializeDatafeed.Text = "&Connect to Datafeed"
        '
        'mnuToolsDisconnect
        '
        Me.mnuToolsDisconnect.Name = "mnuToolsDisconnect"
        Me.mnuToolsDisconnect.Size = New System.Drawing.Size(212, 22)
        Me.mnuToolsDisconnect.Text = "&Disconnect from Datafeed"
        '
        'mnuToolsSeparator1
        '
        Me.mnuToolsSeparator1.Name = "mnuToolsSeparator1"
        Me.mnuToolsSeparator1.Size = New System.Drawing.Size(209, 6)
        '
        'mnuToolsEnableGeometryServer
        '
        Me.mnuToolsEnableGeometryServer.Name = "mnuToolsEnableGeometryServer"
        Me.mnuToolsEnableGeometryServer.Size = New System.Drawing.Size(212, 22)
        Me.mnuToolsEnableGeometryServer.Text = "Enable &Geometry Server"
        '
        'mnuToolsDisableGeometryServer
        '
        Me.mnuToolsDisableGeometryServer.Name = "mnuToolsDisableGeometryServer"
        Me.mnuToolsDisableGeometryServer.Size = New System.Drawing.Size(212, 22)
        Me.mnuToolsDisableGeometryServer.Text = "D&isable Geometry Server"
        '
        'mnuToolsSeparator2
        '
        Me.mnuToolsSeparator2.Name = "mnuToolsSeparator2"
        Me.mnuToolsSeparator2.Size = New System.Drawing.Size(209, 6)
        '
        'mnuEditBackupGroupsLocation
        '
        Me.mnuEditBackupGroupsLocation.Name = "mnuEditBackupGroupsLocation"
        Me.mnuEditBackupGroupsLocation.Size = New System.Drawing.Size(212, 22)
        Me.mnuEditBackupGroupsLocation.Text = "&Backup Groups Location"
        '
        'mnuEditRestoreGroupsLocation
        '
        Me.mnuEditRestoreGroupsLocation.Name = "mnuEditRestoreGroupsLocation"
        Me.mnuEditRestoreGroupsLocation.Size = New System.Drawing.Size(212, 22)
        Me.mnuEditRestoreGroupsLocation.Text = "Restore Groups &Location"
        '
        'mnuToolsSeparator21
        '
        Me.mnuToolsSeparator21.Name = "mnuToolsSeparator21"
        Me.mnuToolsSeparator21.Size = New System.Drawing.Size(209, 6)
        '
        'mnuEditResetGroupsLocation
        '
        Me.mnuEditResetGroupsLocation.Name = "mnuEditResetGroupsLocation"
        Me.mnuEditResetGroupsLocation.Size = New System.Drawing.Size(212, 22)
        Me.mnuEditResetGroupsLocation.Text = "&Reset Groups Location"
        '
        'mnuViewReset
        '
        Me.mnuViewReset.Name = "mnuViewReset"
        Me.mnuViewReset.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.R), System.Windows.Forms.Keys)
        Me.mnuViewReset.Size = New System.Drawing.Size(212, 22)
        Me.mnuViewReset.Text = "Reset &View"
        '
        'mnuToolsSeparator3
        '
        Me.mnuToolsSeparator3.Name = "mnuToolsSeparator3"
        Me.mnuToolsSeparator3.Size = New System.Drawing.Size(209, 6)
        '
        'mnuViewCheckSpeed
        '
        Me.mnuViewCheckSpeed.Name = "mnuViewCheckSpeed"
        Me.mnuViewCheckSpeed.Size = New System.Drawing.Size(212, 22)
        Me.mnuViewCheckSpeed.Text = "&Check Video Card Speed"
        '
        'mnuToolsImportPriorSettings
        '
        Me.mnuToolsImportPriorSettings.Name = "mnuToolsImportPriorSettings"
        Me.mnuToolsImportPriorSettings.Size = New System.Drawing.Size(212, 22)
        Me.mnuToolsImportPriorSettings.Text = "Import Prior Settings"
        '
        'mnuToolsOptions
        '
        Me.mnuToolsOptions.Name = "mnuToolsOptions"
        Me.mnuToolsOptions.Size = New System.Drawing.Size(212, 22)
        Me.mnuToolsOptions.Text = "Options..."
        '
        'mnuWindow
        '
        Me.mnuWindow.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuWindowHideShowCharts, Me.mnuWindowCloseAllCharts, Me.mnuWindowTileHorizontal, Me.mnuWindowTileVerticle})
        Me.mnuWindow.Name = "mnuWindow"
        Me.mnuWindow.Size = New System.Drawing.Size(63, 20)
        Me.mnuWindow.Text = "&Window"
        '
        'mnuWindowHideShowCharts
        '
        Me.mnuWindowHideShowCharts.CheckOnClick = True
        Me.mnuWindowHideShowCharts.Name = "mnuWindowHideShowCharts"
        Me.mnuWindowHideShowCharts.Size = New System.Drawing.Size(170, 22)
        Me.mnuWindowHideShowCharts.Text = "Hide/&Show Charts"
        '
        'mnuWindowCloseAllCharts
        '
        Me.mnuWindowCloseAllCharts.Name = "mnuWindowCloseAllCharts"
        Me.mnuWindowCloseAllCharts.Size = New System.Drawing.Size(170, 22)
        Me.mnuWindowCloseAllCharts.Text = "Close &All Charts"
        '
        'mnuWindowTileHorizontal
        '
        Me.mnuWindowTileHorizontal.Checked = True
        Me.mnuWindowTileHorizontal.CheckOnClick = True
        Me.mnuWindowTileHorizontal.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuWindowTileHorizontal.Name = "mnuWindowTileHorizontal"
        Me.mnuWindowTileHorizontal.Size = New System.Drawing.Size(170, 22)
        Me.mnuWindowTileHorizontal.Text = "Tile &Horizontal"
        '
        'mnuWindowTileVerticle
        '
        Me.mnuWindowTileVerticle.CheckOnClick = True
        Me.mnuWindowTileVerticle.Name = "mnuWindowTileVerticle"
        Me.mnuWindowTileVerticle.Size = New System.Drawing.Size(170, 22)
        Me.mnuWindowTileVerticle.Text = "Tile &Vertical"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpTutorials, Me.mnuHelpGXTraderQuickStart, Me.mnuHelpContents, Me.mnuHelpIndicatorsSystems, Me.mnuHelpManuals, Me.mnuHelpDalrizaOnTheWeb, Me.mnuHelpSeparator2, Me.mnuHelpRegistration, Me.mnuHelpSeparator1, Me.mnuHelpAbout})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(44, 20)
        Me.mnuHelp.Text = "&Help"
        '
        'mnuHelpTutorials
        '
        Me.mnuHelpTutorials.Name = "mnuHelpTutorials"
        Me.mnuHelpTutorials.Size = New System.Drawing.Size(206, 22)
        Me.mnuHelpTutorials.Text = "&Tutorials"
        Me.mnuHelpTutorials.Visible = False
        '
        'mnuHelpGXTraderQuickStart
        '
        Me.mnuHelpGXTraderQuickStart.Name = "mnuHelpGXTraderQuickStart"
        Me.mnuHelpGXTraderQuickStart.Size = New System.Drawing.Size(206, 22)
        Me.mnuHelpGXTraderQuickStart.Text = "Quick Start"
        Me.mnuHelpGXTraderQuickStart.Visible = False
        '
        'mnuHelpContents
        '
        Me.mnuHelpContents.Name = "mnuHelpContents"
        Me.mnuHelpContents.Size = New System.Drawing.Size(206, 22)
        Me.mnuHelpContents.Text = "&Contents..."
        '
        'mnuHelpIndicatorsSystems
        '
        Me.mnuHelpIndicatorsSystems.Name = "mnuHelpIndicatorsSystems"
        Me.mnuHelpIndicatorsSystems.Size = New System.Drawing.Size(206, 22)
        Me.mnuHelpIndicatorsSystems.Text = "&Indicators And Systems..."
        '
        'mnuHelpManuals
        '
        Me.mnuHelpManuals.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpManual0})
        Me.mnuHelpManuals.Name = "mnuHelpManuals"
        Me.mnuHelpManuals.Size = New System.Drawing.Size(206, 22)
        Me.mnuHelpManuals.Text = "&Manuals"
        '
        'mnuHelpManual0
        '
        Me.mnuHelpManual0.Name = "mnuHelpManual0"
        Me.mnuHelpManual0.Size = New System.Drawing.Size(184, 22)
        Me.mnuHelpManual0.Text = "Manual Place Holder"
        Me.mnuHelpManual0.Visible = False
        '
        'mnuHelpDalrizaOnTheWeb
        '
        Me.mnuHelpDalrizaOnTheWeb.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpVelmeVikHome, Me.mnuHelpTechnicalSupport, Me.mnuHelpForum, Me.mnuHelpDalrizaClub})
        Me.mnuHelpDalrizaOnTheWeb.Name = "mnuHelpDalrizaOnTheWeb"
        Me.mnuHelpDalrizaOnTheWeb.Size = New System.Drawing.Size(206, 22)
        Me.mnuHelpDalrizaOnTheWeb.Text = "&Brightwater On The Web"
        '
        'mnuHelpVelmeVikHome
        '
        Me.mnuHelpVelmeVikHome.Name = "mnuHelpVelmeVikHome"
        Me.mnuHelpVelmeVikHome.Size = New System.Drawing.Size(181, 22)
        Me.mnuHelpVelmeVikHome.Text = "&VelmeVik Home"
        '
        'mnuHelpTechnicalSupport
        '
        Me.mnuHelpTechnicalSupport.Name = "mnuHelpTechnicalSupport"
        Me.mnuHelpTechnicalSupport.Size = New System.Drawing.Size(181, 22)
        Me.mnuHelpTechnicalSupport.Text = "&Technical Support"
        '
        'mnuHelpForum
        '
        Me.mnuHelpForum.Name = "mnuHelpForum"
        Me.mnuHelpForum.Size = New System.Drawing.Size(181, 22)
        Me.mnuHelpForum.Text = "&Forum"
        '
        'mnuHelpDalrizaClub
        '
        Me.mnuHelpDalrizaClub.Name = "mnuHelpDalrizaClub"
        Me.mnuHelpDalrizaClub.Size = New System.Drawing.Size(181, 22)
        Me.mnuHelpDalrizaClub.Text = "Brightwater &Club Forum"
        '
        'mnuHelpSeparator2
        '
        Me.mnuHelpSeparator2.Name = "mnuHelpSeparator2"
        Me.mnuHelpSeparator2.Size = New System.Drawing.Size(203, 6)
        '
        'mnuHelpRegistration
        '
        Me.mnuHelpRegistration.Name = "mnuHelpRegistration"
        Me.mnuHelpRegistration.Size = New System.Drawing.Size(206, 22)
        Me.mnuHelpRegistration.Text = "&Registration..."
        '
        'mnuHelpSeparator1
        '
        Me.mnuHelpSeparator1.Name = "mnuHelpSeparator1"
        Me.mnuHelpSeparator1.Size = New System.Drawing.Size(203, 6)
        '
        'mnuHelpAbout
        '
        Me.mnuHelpAbout.Name = "mnuHelpAbout"
        Me.mnuHelpAbout.Size = New System.Drawing.Size(206, 22)
        Me.mnuHelpAbout.Text = "&About"
        '
        'mnuTest
        '
        Me.mnuTest.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTestAllShortRun, Me.mnuTestAllFullRun, Me.mnuTestLocaleSetToInternational, Me.mnuTestLocaleResetToEnglish, Me.mnuTestSeparator, Me.mnuTestAlerts, Me.mnuTestChartBook, Me.mnuTestCharting, Me.mnuTestDataFeeds, Me.mnuTestEditList, Me.mnuTestErrorHandling, Me.mnuTestExchangeInfo, Me.mnuTestFileMenus, Me.mnuTestGraphicalObjects, Me.mnuTestIndicators, Me.mnuTestLinks, Me.mnuTestMeasurements, Me.mnuTestPageUpDown, Me.mnuTestSizing, Me.mnuTestSmoke, Me.mnuTestFullTest, Me.mnuTestTBOs, Me.mnuTestTransforms, Me.mnuTestProfiles, Me.mnuTestUserInterface})
        Me.mnuTest.Name = "mnuTest"
        Me.mnuTest.Size = New System.Drawing.Size(41, 20)
        Me.mnuTest.Text = "Test"
        Me.mnuTest.Visible = False
        '
        'mnuTestAllShortRun
        '
        Me.mnuTestAllShortRun.Name = "mnuTestAllShortRun"
        Me.mnuTestAllShortRun.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestAllShortRun.Text = "All - Short Run"
        '
        'mnuTestAllFullRun
        '
        Me.mnuTestAllFullRun.Name = "mnuTestAllFullRun"
        Me.mnuTestAllFullRun.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestAllFullRun.Text = "All - Full Run"
        '
        'mnuTestLocaleSetToInternational
        '
        Me.mnuTestLocaleSetToInternational.Name = "mnuTestLocaleSetToInternational"
        Me.mnuTestLocaleSetToInternational.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestLocaleSetToInternational.Text = "Locale: Set to International settings"
        '
        'mnuTestLocaleResetToEnglish
        '
        Me.mnuTestLocaleResetToEnglish.Name = "mnuTestLocaleResetToEnglish"
        Me.mnuTestLocaleResetToEnglish.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestLocaleResetToEnglish.Text = "Locale: Reset to English settings"
        '
        'mnuTestSeparator
        '
        Me.mnuTestSeparator.Name = "mnuTestSeparator"
        Me.mnuTestSeparator.Size = New System.Drawing.Size(255, 6)
        '
        'mnuTestAlerts
        '
        Me.mnuTestAlerts.Name = "mnuTestAlerts"
        Me.mnuTestAlerts.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestAlerts.Text = "Alerts"
        '
        'mnuTestChartBook
        '
        Me.mnuTestChartBook.Name = "mnuTestChartBook"
        Me.mnuTestChartBook.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestChartBook.Text = "ChartBook"
        '
        'mnuTestCharting
        '
        Me.mnuTestCharting.Name = "mnuTestCharting"
        Me.mnuTestCharting.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestCharting.Text = "Charting"
        '
        'mnuTestDataFeeds
        '
        Me.mnuTestDataFeeds.Name = "mnuTestDataFeeds"
        Me.mnuTestDataFeeds.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestDataFeeds.Text = "DataFeeds"
        '
        'mnuTestEditList
        '
        Me.mnuTestEditList.Name = "mnuTestEditList"
        Me.mnuTestEditList.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestEditList.Text = "EditList"
        '
        'mnuTestErrorHandling
        '
        Me.mnuTestErrorHandling.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTestErrorHandlingSolved, Me.mnuTestErrorHandlingUnsolved, Me.mnuTestErrorHandlingExchangeMgrSolved, Me.mnuTestErrorHandlingExchangeMgrUnSolved, Me.mnuTestErrorHandlingLoadSaveSolved, Me.mnuTestErrorHandlingLoadSaveUnsolved, Me.mnuTestErrorHandlingGraphsSolved, Me.mnuTestErrorHandlingGraphsUnsolved, Me.mnuTestErrorHandlingIndicatorSolved, Me.mnuTestErrorHandlingIndicatorUnsolved, Me.mnuTestErrorHandlingMeasureSolved, Me.mnuTestErrorHandlingMeasureUnsolved, Me.mnuTestErrorHandlingControlsSolved, Me.mnuTestErrorHandlingControlsUnsolved, Me.mnuTestErrorHandlingReportingEngineSolved, Me.mnuTestErrorHandlingReportingEngineUnSolved})
        Me.mnuTestErrorHandling.Name = "mnuTestErrorHandling"
        Me.mnuTestErrorHandling.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestErrorHandling.Text = "ErrorHandling"
        '
        'mnuTestErrorHandlingSolved
        '
        Me.mnuTestErrorHandlingSolved.Name = "mnuTestErrorHandlingSolved"
        Me.mnuTestErrorHandlingSolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingSolved.Text = "Solved bug"
        '
        'mnuTestErrorHandlingUnsolved
        '
        Me.mnuTestErrorHandlingUnsolved.Name = "mnuTestErrorHandlingUnsolved"
        Me.mnuTestErrorHandlingUnsolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingUnsolved.Text = "Unsolved bug"
        '
        'mnuTestErrorHandlingExchangeMgrSolved
        '
        Me.mnuTestErrorHandlingExchangeMgrSolved.Name = "mnuTestErrorHandlingExchangeMgrSolved"
        Me.mnuTestErrorHandlingExchangeMgrSolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingExchangeMgrSolved.Text = "ExchangeMgr Solved bug"
        '
        'mnuTestErrorHandlingExchangeMgrUnSolved
        '
        Me.mnuTestErrorHandlingExchangeMgrUnSolved.Name = "mnuTestErrorHandlingExchangeMgrUnSolved"
        Me.mnuTestErrorHandlingExchangeMgrUnSolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingExchangeMgrUnSolved.Text = "ExchangeMgr Unsolved bug"
        '
        'mnuTestErrorHandlingLoadSaveSolved
        '
        Me.mnuTestErrorHandlingLoadSaveSolved.Name = "mnuTestErrorHandlingLoadSaveSolved"
        Me.mnuTestErrorHandlingLoadSaveSolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingLoadSaveSolved.Text = "LoadSave Solved bug"
        '
        'mnuTestErrorHandlingLoadSaveUnsolved
        '
        Me.mnuTestErrorHandlingLoadSaveUnsolved.Name = "mnuTestErrorHandlingLoadSaveUnsolved"
        Me.mnuTestErrorHandlingLoadSaveUnsolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingLoadSaveUnsolved.Text = "LoadSave Unsolved bug"
        '
        'mnuTestErrorHandlingGraphsSolved
        '
        Me.mnuTestErrorHandlingGraphsSolved.Name = "mnuTestErrorHandlingGraphsSolved"
        Me.mnuTestErrorHandlingGraphsSolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingGraphsSolved.Text = "Graphs Solved bug"
        '
        'mnuTestErrorHandlingGraphsUnsolved
        '
        Me.mnuTestErrorHandlingGraphsUnsolved.Name = "mnuTestErrorHandlingGraphsUnsolved"
        Me.mnuTestErrorHandlingGraphsUnsolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingGraphsUnsolved.Text = "Graphs Unsolved bug"
        '
        'mnuTestErrorHandlingIndicatorSolved
        '
        Me.mnuTestErrorHandlingIndicatorSolved.Name = "mnuTestErrorHandlingIndicatorSolved"
        Me.mnuTestErrorHandlingIndicatorSolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingIndicatorSolved.Text = "Indicator Solved bug"
        '
        'mnuTestErrorHandlingIndicatorUnsolved
        '
        Me.mnuTestErrorHandlingIndicatorUnsolved.Name = "mnuTestErrorHandlingIndicatorUnsolved"
        Me.mnuTestErrorHandlingIndicatorUnsolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingIndicatorUnsolved.Text = "Indicator Unsolved bug"
        '
        'mnuTestErrorHandlingMeasureSolved
        '
        Me.mnuTestErrorHandlingMeasureSolved.Name = "mnuTestErrorHandlingMeasureSolved"
        Me.mnuTestErrorHandlingMeasureSolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingMeasureSolved.Text = "Measure Solved bug"
        '
        'mnuTestErrorHandlingMeasureUnsolved
        '
        Me.mnuTestErrorHandlingMeasureUnsolved.Name = "mnuTestErrorHandlingMeasureUnsolved"
        Me.mnuTestErrorHandlingMeasureUnsolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingMeasureUnsolved.Text = "Measure Unsolved bug"
        '
        'mnuTestErrorHandlingControlsSolved
        '
        Me.mnuTestErrorHandlingControlsSolved.Name = "mnuTestErrorHandlingControlsSolved"
        Me.mnuTestErrorHandlingControlsSolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingControlsSolved.Text = "Controls Solved bug"
        '
        'mnuTestErrorHandlingControlsUnsolved
        '
        Me.mnuTestErrorHandlingControlsUnsolved.Name = "mnuTestErrorHandlingControlsUnsolved"
        Me.mnuTestErrorHandlingControlsUnsolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingControlsUnsolved.Text = "Controls Unsolved bug"
        '
        'mnuTestErrorHandlingReportingEngineSolved
        '
        Me.mnuTestErrorHandlingReportingEngineSolved.Name = "mnuTestErrorHandlingReportingEngineSolved"
        Me.mnuTestErrorHandlingReportingEngineSolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingReportingEngineSolved.Text = "Reporting Engine Solved bug"
        '
        'mnuTestErrorHandlingReportingEngineUnSolved
        '
        Me.mnuTestErrorHandlingReportingEngineUnSolved.Name = "mnuTestErrorHandlingReportingEngineUnSolved"
        Me.mnuTestErrorHandlingReportingEngineUnSolved.Size = New System.Drawing.Size(241, 22)
        Me.mnuTestErrorHandlingReportingEngineUnSolved.Text = "Reporting Engine Unsolved bug"
        '
        'mnuTestExchangeInfo
        '
        Me.mnuTestExchangeInfo.Name = "mnuTestExchangeInfo"
        Me.mnuTestExchangeInfo.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestExchangeInfo.Text = "ExchangeInfo"
        '
        'mnuTestFileMenus
        '
        Me.mnuTestFileMenus.Name = "mnuTestFileMenus"
        Me.mnuTestFileMenus.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestFileMenus.Text = "FileMenus"
        '
        'mnuTestGraphicalObjects
        '
        Me.mnuTestGraphicalObjects.Name = "mnuTestGraphicalObjects"
        Me.mnuTestGraphicalObjects.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestGraphicalObjects.Text = "GraphicalObjects"
        '
        'mnuTestIndicators
        '
        Me.mnuTestIndicators.Name = "mnuTestIndicators"
        Me.mnuTestIndicators.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestIndicators.Text = "Indicator Plotting"
        '
        'mnuTestLinks
        '
        Me.mnuTestLinks.Name = "mnuTestLinks"
        Me.mnuTestLinks.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestLinks.Text = "Links to WWW"
        '
        'mnuTestMeasurements
        '
        Me.mnuTestMeasurements.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTestMeasurementsAllShortRun, Me.mnuTestMeasurementsAllFullRun, Me.mnuTestMeasurementSeparator, Me.mnuTestMeasurementSpecific0})
        Me.mnuTestMeasurements.Name = "mnuTestMeasurements"
        Me.mnuTestMeasurements.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestMeasurements.Text = "Measurements"
        '
        'mnuTestMeasurementsAllShortRun
        '
        Me.mnuTestMeasurementsAllShortRun.Name = "mnuTestMeasurementsAllShortRun"
        Me.mnuTestMeasurementsAllShortRun.Size = New System.Drawing.Size(151, 22)
        Me.mnuTestMeasurementsAllShortRun.Text = "All - Short Run"
        '
        'mnuTestMeasurementsAllFullRun
        '
        Me.mnuTestMeasurementsAllFullRun.Name = "mnuTestMeasurementsAllFullRun"
        Me.mnuTestMeasurementsAllFullRun.Size = New System.Drawing.Size(151, 22)
        Me.mnuTestMeasurementsAllFullRun.Text = "All - Full Run"
        '
        'mnuTestMeasurementSeparator
        '
        Me.mnuTestMeasurementSeparator.Name = "mnuTestMeasurementSeparator"
        Me.mnuTestMeasurementSeparator.Size = New System.Drawing.Size(148, 6)
        '
        'mnuTestMeasurementSpecific0
        '
        Me.mnuTestMeasurementSpecific0.Name = "mnuTestMeasurementSpecific0"
        Me.mnuTestMeasurementSpecific0.Size = New System.Drawing.Size(151, 22)
        Me.mnuTestMeasurementSpecific0.Text = "Place Holder"
        Me.mnuTestMeasurementSpecific0.Visible = False
        '
        'mnuTestPageUpDown
        '
        Me.mnuTestPageUpDown.Name = "mnuTestPageUpDown"
        Me.mnuTestPageUpDown.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestPageUpDown.Text = "Page Up/Down"
        '
        'mnuTestSizing
        '
        Me.mnuTestSizing.Name = "mnuTestSizing"
        Me.mnuTestSizing.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestSizing.Text = "Sizing"
        '
        'mnuTestSmoke
        '
        Me.mnuTestSmoke.Name = "mnuTestSmoke"
        Me.mnuTestSmoke.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestSmoke.Text = "Smoke Test"
        '
        'mnuTestFullTest
        '
        Me.mnuTestFullTest.Name = "mnuTestFullTest"
        Me.mnuTestFullTest.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestFullTest.Text = "FullTest"
        '
        'mnuTestTBOs
        '
        Me.mnuTestTBOs.Name = "mnuTestTBOs"
        Me.mnuTestTBOs.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestTBOs.Text = "TBOs"
        '
        'mnuTestTransforms
        '
        Me.mnuTestTransforms.Name = "mnuTestTransforms"
        Me.mnuTestTransforms.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestTransforms.Text = "Transforms"
        '
        'mnuTestProfiles
        '
        Me.mnuTestProfiles.Name = "mnuTestProfiles"
        Me.mnuTestProfiles.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestProfiles.Text = "Profiles"
        '
        'mnuTestUserInterface
        '
        Me.mnuTestUserInterface.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTestUserInterfaceSpecificRandom, Me.mnuTestUserInterfaceRandom})
        Me.mnuTestUserInterface.Name = "mnuTestUserInterface"
        Me.mnuTestUserInterface.Size = New System.Drawing.Size(258, 22)
        Me.mnuTestUserInterface.Text = "User Interface"
        '
        'mnuTestUserInterfaceSpecificRandom
        '
        Me.mnuTestUserInterfaceSpecificRandom.Name = "mnuTestUserInterfaceSpecificRandom"
        Me.mnuTestUserInterfaceSpecificRandom.Size = New System.Drawing.Size(174, 22)
        Me.mnuTestUserInterfaceSpecificRandom.Text = "Specific + Random"
        '
        'mnuTestUserInterfaceRandom
        '
        Me.mnuTestUserInterfaceRandom.Name = "mnuTestUserInterfaceRandom"
        Me.mnuTestUserInterfaceRandom.Size = New System.Drawing.Size(174, 22)
        Me.mnuTestUserInterfaceRandom.Text = "Random"
        '
        'miniToolStrip
        '
        Me.miniToolStrip.Location = New System.Drawing.Point(0, 0)
        Me.miniToolStrip.Name = "miniToolStrip"
        Me.miniToolStrip.Size = New System.Drawing.Size(100, 25)
        Me.miniToolStrip.TabIndex = 0
        '
        'ToolBarChartOptions
        '
        Me.ToolBarChartOptions.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBarChartOptions.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripChartOptionsLabel, Me.ToolStripToolStripChartOptions})
        Me.ToolBarChartOptions.Location = New System.Drawing.Point(3, 86)
        Me.ToolBarChartOptions.Name = "ToolBarChartOptions"
        Me.ToolBarChartOptions.Padding = New System.Windows.Forms.Padding(0)
        Me.ToolBarChartOptions.Size = New System.Drawing.Size(116, 28)
        Me.ToolBarChartOptions.TabIndex = 1
        '
        'ToolStripChartOptionsLabel
        '
        Me.ToolStripChartOptionsLabel.Name = "ToolStripChartOptionsLabel"
        Me.ToolStripChartOptionsLabel.Size = New System.Drawing.Size(81, 25)
        Me.ToolStripChartOptionsLabel.Text = "Chart Options"
        '
        'ToolStripToolStripChartOptions
        '
        Me.ToolStripToolStripChartOptions.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripToolStripChartOptions.Image = CType(resources.GetObject("ToolStripToolStripChartOptions.Image"), System.Drawing.Image)
        Me.ToolStripToolStripChartOptions.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripToolStripChartOptions.ImageTransparentColor = System.Drawing.Color.Silver
        Me.ToolStripToolStripChartOptions.Margin = New System.Windows.Forms.Padding(0, 3, 0, 2)
        Me.ToolStripToolStripChartOptions.Name = "ToolStripToolStripChartOptions"
        Me.ToolStripToolStripChartOptions.Size = New System.Drawing.Size(24, 23)
        Me.ToolStripToolStripChartOptions.Text = "ToolStripButton1"
        Me.ToolStripToolStripChartOptions.ToolTipText = "Profit Target"
        '
        'ToolBarPrivoTra
        '
        Me.ToolBarPrivoTra.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBarPrivoTra.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripPrivoTraLabel, Me.ToolStripButtonPrivoTra, Me.ToolStripDropDownSwitchPrivoTra, Me.ToolStripButtonSwitchPrivoTra})
        Me.ToolBarPrivoTra.Location = New System.Drawing.Point(124, 57)
        Me.ToolBarPrivoTra.Name = "ToolBarPrivoTra"
        Me.ToolBarPrivoTra.Padding = New System.Windows.Forms.Padding(0)
        Me.ToolBarPrivoTra.Size = New System.Drawing.Size(241, 28)
        Me.ToolBarPrivoTra.TabIndex = 9
        '
        'ToolStripPrivoTraLabel
        '
        Me.ToolStripPrivoTraLabel.Name = "ToolStripPrivoTraLabel"
        Me.ToolStripPrivoTraLabel.Size = New System.Drawing.Size(72, 25)
        Me.ToolStripPrivoTraLabel.Text = "PrivoTra:"
        '
        'ToolStripButtonPrivoTra
        '
        Me.ToolStripButtonPrivoTra.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonPrivoTra.Image = CType(resources.GetObject("ToolStripButtonPrivoTra.Image"), System.Drawing.Image)
        Me.ToolStripButtonPrivoTra.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonPrivoTra.ImageTransparentColor = System.Drawing.Color.White
        Me.ToolStripButtonPrivoTra.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.ToolStripButtonPrivoTra.Name = "ToolStripButtonPrivoTra"
        Me.ToolStripButtonPrivoTra.Size = New System.Drawing.Size(24, 24)
        Me.ToolStripButtonPrivoTra.Text = "PrivoTra"
        Me.ToolStripButtonPrivoTra.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        '
        'ToolStripDropDownSwitchPrivoTra
        '
        Me.ToolStripDropDownSwitchPrivoTra.AutoSize = False
        Me.ToolStripDropDownSwitchPrivoTra.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripDropDownSwitchPrivoTra.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripDropDownSwitchPrivoTra.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownSwitchPrivoTra.Name = "ToolStripDropDownSwitchPrivoTra"
        Me.ToolStripDropDownSwitchPrivoTra.Size = New System.Drawing.Size(134, 25)
        Me.ToolStripDropDownSwitchPrivoTra.Text = "PrivoTra Method"
        Me.ToolStripDropDownSwitchPrivoTra.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolStripDropDownSwitchPrivoTra.ToolTipText = "Choose PrivoTra Method"
        '
        'ToolStripButtonSwitchPrivoTra
        '
        Me.ToolStripButtonSwitchPrivoTra.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripButtonSwitchPrivoTra.Image = CType(resources.GetObject("ToolStripButtonSwitchPrivoTra.Image"), System.Drawing.Image)
        Me.ToolStripButtonSwitchPrivoTra.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonSwitchPrivoTra.Name = "ToolStripButtonSwitchPrivoTra"
        Me.ToolStripButtonSwitchPrivoTra.Size = New System.Drawing.Size(23, 25)
        Me.ToolStripButtonSwitchPrivoTra.Text = "..."
        Me.ToolStripButtonSwitchPrivoTra.ToolTipText = "Switch PrivoTra Method"
        Me.ToolStripButtonSwitchPrivoTra.Visible = False
        '
        'ToolBarAllSessions
        '
        Me.ToolBarAllSessions.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBarAllSessions.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripAllSessionsLabel, Me.ToolStripButtonAllSessions, Me.ToolStripSeparator1})
        Me.ToolBarAllSessions.Location = New System.Drawing.Point(38, 142)
        Me.ToolBarAllSessions.Name = "ToolBarAllSessions"
        Me.ToolBarAllSessions.Size = New System.Drawing.Size(112, 28)
        Me.ToolBarAllSessions.TabIndex = 1
        '
        'ToolStripAllSessionsLabel
        '
        Me.ToolStripAllSessionsLabel.AutoSize = False
        Me.ToolStripAllSessionsLabel.Name = "ToolStripAllSessionsLabel"
        Me.ToolStripAllSessionsLabel.Size = New System.Drawing.Size(71, 25)
        Me.ToolStripAllSessionsLabel.Text = "All Sessions:"
        Me.ToolStripAllSessionsLabel.ToolTipText = "View All Sessions"
        '
        'ToolStripButtonAllSessions
        '
        Me.ToolStripButtonAllSessions.CheckOnClick = True
        Me.ToolStripButtonAllSessions.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonAllSessions.Image = CType(resources.GetObject("ToolStripButtonAllSessions.Image"), System.Drawing.Image)
        Me.ToolStripButtonAllSessions.ImageTransparentColor = System.Drawing.Color.White
        Me.ToolStripButtonAllSessions.Name = "ToolStripButtonAllSessions"
        Me.ToolStripButtonAllSessions.Size = New System.Drawing.Size(23, 25)
        Me.ToolStripButtonAllSessions.Text = "All Sessions"
        Me.ToolStripButtonAllSessions.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Me.ToolStripButtonAllSessions.ToolTipText = "View All Sessions"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 28)
        '
        'ToolBarDrawings
        '
        Me.ToolBarDrawings.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBarDrawings.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButtonResetToPointer, Me.ToolStripButtonSupportResistance, Me.ToolStripDropDownButtonTrendlines, Me.ToolStripDropDownButtonAlerts, Me.ToolStripDropDownButtonDrawEights, Me.ToolStripButtonDrawRewardRisk, Me.ToolStripButtonDrawText, Me.ToolStripDropDownButtonDrawSignals, Me.ToolStripDropDownButtonDrawEnhancedOne, Me.ToolStripDropDownButtonDrawEnhancedTwo})
        Me.ToolBarDrawings.Location = New System.Drawing.Point(3, 170)
        Me.ToolBarDrawings.Name = "ToolBarDrawings"
        Me.ToolBarDrawings.Size = New System.Drawing.Size(301, 28)
        Me.ToolBarDrawings.TabIndex = 2
        '
        'ToolStripButtonResetToPointer
        '
        Me.ToolStripButtonResetToPointer.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonResetToPointer.Image = CType(resources.GetObject("ToolStripButtonResetToPointer.Image"), System.Drawing.Image)
        Me.ToolStripButtonResetToPointer.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonResetToPointer.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripButtonResetToPointer.Margin = New System.Windows.Forms.Padding(0, 1, 2, 2)
        Me.ToolStripButtonResetToPointer.Name = "ToolStripButtonResetToPointer"
        Me.ToolStripButtonResetToPointer.Size = New System.Drawing.Size(23, 25)
        Me.ToolStripButtonResetToPointer.Text = "ToolStripButton5"
        Me.ToolStripButtonResetToPointer.ToolTipText = "Resets the drawing mode"
        '
        'ToolStripButtonSupportResistance
        '
        Me.ToolStripButtonSupportResistance.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonSupportResistance.Image = CType(resources.GetObject("ToolStripButtonSupportResistance.Image"), System.Drawing.Image)
        Me.ToolStripButtonSupportResistance.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonSupportResistance.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripButtonSupportResistance.Name = "ToolStripButtonSupportResistance"
        Me.ToolStripButtonSupportResistance.Size = New System.Drawing.Size(23, 25)
        Me.ToolStripButtonSupportResistance.Text = "ToolStripButton5"
        Me.ToolStripButtonSupportResistance.ToolTipText = "Draw Support/Resistance Line"
        '
        'ToolStripDropDownButtonTrendlines
        '
        Me.ToolStripDropDownButtonTrendlines.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripDropDownButtonTrendlines.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemDrawSegment, Me.ToolStripMenuItemDrawRay, Me.ToolStripMenuItemDrawLine})
        Me.ToolStripDropDownButtonTrendlines.Image = CType(resources.GetObject("ToolStripDropDownButtonTrendlines.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButtonTrendlines.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripDropDownButtonTrendlines.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripDropDownButtonTrendlines.Margin = New System.Windows.Forms.Padding(2, 1, 1, 2)
        Me.ToolStripDropDownButtonTrendlines.Name = "ToolStripDropDownButtonTrendlines"
        Me.ToolStripDropDownButtonTrendlines.Size = New System.Drawing.Size(28, 25)
        Me.ToolStripDropDownButtonTrendlines.Text = "ToolStripDropDownButtonTrendLines"
        Me.ToolStripDropDownButtonTrendlines.ToolTipText = "Draw Trendlines"
        '
        'ToolStripMenuItemDrawSegment
        '
        Me.ToolStripMenuItemDrawSegment.Image = My.Resources.Resources.SegGraph
        Me.ToolStripMenuItemDrawSegment.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawSegment.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawSegment.Name = "ToolStripMenuItemDrawSegment"
        Me.ToolStripMenuItemDrawSegment.Size = New System.Drawing.Size(121, 22)
        Me.ToolStripMenuItemDrawSegment.Text = "Segment"
        Me.ToolStripMenuItemDrawSegment.ToolTipText = "Draw Segment"
        '
        'ToolStripMenuItemDrawRay
        '
        Me.ToolStripMenuItemDrawRay.Image = My.Resources.Resources.RayGraph
        Me.ToolStripMenuItemDrawRay.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawRay.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawRay.Name = "ToolStripMenuItemDrawRay"
        Me.ToolStripMenuItemDrawRay.Size = New System.Drawing.Size(121, 22)
        Me.ToolStripMenuItemDrawRay.Text = "Ray"
        Me.ToolStripMenuItemDrawRay.ToolTipText = "Draw Ray"
        '
        'ToolStripMenuItemDrawLine
        '
        Me.ToolStripMenuItemDrawLine.Image = My.Resources.Resources.LineGraph
        Me.ToolStripMenuItemDrawLine.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawLine.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawLine.Name = "ToolStripMenuItemDrawLine"
        Me.ToolStripMenuItemDrawLine.Size = New System.Drawing.Size(121, 22)
        Me.ToolStripMenuItemDrawLine.Text = "Line"
        Me.ToolStripMenuItemDrawLine.ToolTipText = "Draw Line"
        '
        'ToolStripDropDownButtonAlerts
        '
        Me.ToolStripDropDownButtonAlerts.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripDropDownButtonAlerts.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemDrawTrendlineAlert, Me.ToolStripMenuItemDrawSupResAlert, Me.ToolStripMenuItemDrawEightsAlert})
        Me.ToolStripDropDownButtonAlerts.Image = CType(resources.GetObject("ToolStripDropDownButtonAlerts.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButtonAlerts.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripDropDownButtonAlerts.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripDropDownButtonAlerts.Name = "ToolStripDropDownButtonAlerts"
        Me.ToolStripDropDownButtonAlerts.Size = New System.Drawing.Size(33, 25)
        Me.ToolStripDropDownButtonAlerts.Text = "ToolStripDropDownAlerts"
        Me.ToolStripDropDownButtonAlerts.ToolTipText = "Draw Alerts"
        '
        'ToolStripMenuItemDrawTrendlineAlert
        '
        Me.ToolStripMenuItemDrawTrendlineAlert.Image = My.Resources.Resources.AlertGraph
        Me.ToolStripMenuItemDrawTrendlineAlert.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawTrendlineAlert.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawTrendlineAlert.Name = "ToolStripMenuItemDrawTrendlineAlert"
        Me.ToolStripMenuItemDrawTrendlineAlert.Size = New System.Drawing.Size(206, 24)
        Me.ToolStripMenuItemDrawTrendlineAlert.Text = "Trendline Alert"
        Me.ToolStripMenuItemDrawTrendlineAlert.ToolTipText = "Draw Trendline with Alert"
        '
        'ToolStripMenuItemDrawSupResAlert
        '
        Me.ToolStripMenuItemDrawSupResAlert.Image = My.Resources.Resources.SupResWithAlert
        Me.ToolStripMenuItemDrawSupResAlert.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawSupResAlert.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawSupResAlert.Name = "ToolStripMenuItemDrawSupResAlert"
        Me.ToolStripMenuItemDrawSupResAlert.Size = New System.Drawing.Size(206, 24)
        Me.ToolStripMenuItemDrawSupResAlert.Text = "Support Resistance Alert"
        Me.ToolStripMenuItemDrawSupResAlert.ToolTipText = "Draw Support Resistance with Alert"
        '
        'ToolStripMenuItemDrawEightsAlert
        '
        Me.ToolStripMenuItemDrawEightsAlert.Image = My.Resources.Resources.EightGraphWithAlert
        Me.ToolStripMenuItemDrawEightsAlert.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawEightsAlert.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawEightsAlert.Name = "ToolStripMenuItemDrawEightsAlert"
        Me.ToolStripMenuItemDrawEightsAlert.Size = New System.Drawing.Size(206, 24)
        Me.ToolStripMenuItemDrawEightsAlert.Text = "Draw Eights Alert"
        Me.ToolStripMenuItemDrawEightsAlert.ToolTipText = "Draw Eights with Alert"
        '
        'ToolStripDropDownButtonDrawEights
        '
        Me.ToolStripDropDownButtonDrawEights.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripDropDownButtonDrawEights.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemDrawEights, Me.ToolStripMenuItemDrawFibonacci})
        Me.ToolStripDropDownButtonDrawEights.Image = CType(resources.GetObject("ToolStripDropDownButtonDrawEights.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButtonDrawEights.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripDropDownButtonDrawEights.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripDropDownButtonDrawEights.Margin = New System.Windows.Forms.Padding(2, 1, 2, 2)
        Me.ToolStripDropDownButtonDrawEights.Name = "ToolStripDropDownButtonDrawEights"
        Me.ToolStripDropDownButtonDrawEights.Size = New System.Drawing.Size(28, 25)
        Me.ToolStripDropDownButtonDrawEights.Text = "None"
        Me.ToolStripDropDownButtonDrawEights.ToolTipText = "Draw Eights/Fibonacci"
        '
        'ToolStripMenuItemDrawEights
        '
        Me.ToolStripMenuItemDrawEights.Image = My.Resources.Resources.EightGraph
        Me.ToolStripMenuItemDrawEights.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawEights.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawEights.Name = "ToolStripMenuItemDrawEights"
        Me.ToolStripMenuItemDrawEights.Size = New System.Drawing.Size(125, 24)
        Me.ToolStripMenuItemDrawEights.Text = "Eights"
        Me.ToolStripMenuItemDrawEights.ToolTipText = "Draw Eights"
        '
        'ToolStripMenuItemDrawFibonacci
        '
        Me.ToolStripMenuItemDrawFibonacci.Image = My.Resources.Resources.FibGraph1
        Me.ToolStripMenuItemDrawFibonacci.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawFibonacci.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawFibonacci.Name = "ToolStripMenuItemDrawFibonacci"
        Me.ToolStripMenuItemDrawFibonacci.Size = New System.Drawing.Size(125, 24)
        Me.ToolStripMenuItemDrawFibonacci.Text = "Fibonacci"
        Me.ToolStripMenuItemDrawFibonacci.ToolTipText = "Draw Fibonacci"
        '
        'ToolStripButtonDrawRewardRisk
        '
        Me.ToolStripButtonDrawRewardRisk.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonDrawRewardRisk.Image = CType(resources.GetObject("ToolStripButtonDrawRewardRisk.Image"), System.Drawing.Image)
        Me.ToolStripButtonDrawRewardRisk.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonDrawRewardRisk.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripButtonDrawRewardRisk.Margin = New System.Windows.Forms.Padding(1, 1, 2, 1)
        Me.ToolStripButtonDrawRewardRisk.Name = "ToolStripButtonDrawRewardRisk"
        Me.ToolStripButtonDrawRewardRisk.Size = New System.Drawing.Size(25, 26)
        Me.ToolStripButtonDrawRewardRisk.Text = "ToolStripButton1"
        Me.ToolStripButtonDrawRewardRisk.ToolTipText = "Draw Reward/Risk"
        '
        'ToolStripButtonDrawText
        '
        Me.ToolStripButtonDrawText.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonDrawText.Image = CType(resources.GetObject("ToolStripButtonDrawText.Image"), System.Drawing.Image)
        Me.ToolStripButtonDrawText.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonDrawText.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripButtonDrawText.Margin = New System.Windows.Forms.Padding(1, 1, 1, 2)
        Me.ToolStripButtonDrawText.Name = "ToolStripButtonDrawText"
        Me.ToolStripButtonDrawText.Size = New System.Drawing.Size(23, 25)
        Me.ToolStripButtonDrawText.Text = "ToolStripButton1"
        Me.ToolStripButtonDrawText.ToolTipText = "Draw Text"
        '
        'ToolStripDropDownButtonDrawSignals
        '
        Me.ToolStripDropDownButtonDrawSignals.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripDropDownButtonDrawSignals.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemDrawLongSignal, Me.ToolStripMenuItemDrawShortSignal, Me.ToolStripMenuItemDrawReinforcingLongSignal, Me.ToolStripMenuItemDrawReinforcedShortSignal})
        Me.ToolStripDropDownButtonDrawSignals.Image = CType(resources.GetObject("ToolStripDropDownButtonDrawSignals.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButtonDrawSignals.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripDropDownButtonDrawSignals.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButtonDrawSignals.Name = "ToolStripDropDownButtonDrawSignals"
        Me.ToolStripDropDownButtonDrawSignals.Size = New System.Drawing.Size(28, 25)
        Me.ToolStripDropDownButtonDrawSignals.Text = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButtonDrawSignals.ToolTipText = "Draw a Signal"
        '
        'ToolStripMenuItemDrawLongSignal
        '
        Me.ToolStripMenuItemDrawLongSignal.Image = My.Resources.Resources.SignalLongGraph
        Me.ToolStripMenuItemDrawLongSignal.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawLongSignal.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripMenuItemDrawLongSignal.Name = "ToolStripMenuItemDrawLongSignal"
        Me.ToolStripMenuItemDrawLongSignal.Size = New System.Drawing.Size(167, 22)
        Me.ToolStripMenuItemDrawLongSignal.Text = "Long Signal"
        Me.ToolStripMenuItemDrawLongSignal.ToolTipText = "Draw Long Signal"
        '
        'ToolStripMenuItemDrawShortSignal
        '
        Me.ToolStripMenuItemDrawShortSignal.Image = My.Resources.Resources.SignalShortGraph
        Me.ToolStripMenuItemDrawShortSignal.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawShortSignal.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripMenuItemDrawShortSignal.Name = "ToolStripMenuItemDrawShortSignal"
        Me.ToolStripMenuItemDrawShortSignal.Size = New System.Drawing.Size(167, 22)
        Me.ToolStripMenuItemDrawShortSignal.Text = "Short Signal"
        Me.ToolStripMenuItemDrawShortSignal.ToolTipText = "Draw Short Signal"
        '
        'ToolStripMenuItemDrawReinforcingLongSignal
        '
        Me.ToolStripMenuItemDrawReinforcingLongSignal.Image = My.Resources.Resources.SignalReinforcingLongGraph
        Me.ToolStripMenuItemDrawReinforcingLongSignal.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawReinforcingLongSignal.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripMenuItemDrawReinforcingLongSignal.Name = "ToolStripMenuItemDrawReinforcingLongSignal"
        Me.ToolStripMenuItemDrawReinforcingLongSignal.Size = New System.Drawing.Size(167, 22)
        Me.ToolStripMenuItemDrawReinforcingLongSignal.Text = "Reinf Long Signal"
        Me.ToolStripMenuItemDrawReinforcingLongSignal.ToolTipText = "Draw Reinforcing Long Signal"
        '
        'ToolStripMenuItemDrawReinforcedShortSignal
        '
        Me.ToolStripMenuItemDrawReinforcedShortSignal.Image = My.Resources.Resources.SignalReinforcingShortGraph
        Me.ToolStripMenuItemDrawReinforcedShortSignal.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawReinforcedShortSignal.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripMenuItemDrawReinforcedShortSignal.Name = "ToolStripMenuItemDrawReinforcedShortSignal"
        Me.ToolStripMenuItemDrawReinforcedShortSignal.Size = New System.Drawing.Size(167, 22)
        Me.ToolStripMenuItemDrawReinforcedShortSignal.Text = "Reinf Short Signal"
        Me.ToolStripMenuItemDrawReinforcedShortSignal.ToolTipText = "Draw Reinforced Short Signal"
        '
        'ToolStripDropDownButtonDrawEnhancedOne
        '
        Me.ToolStripDropDownButtonDrawEnhancedOne.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripDropDownButtonDrawEnhancedOne.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemDrawAndrewPitchfork, Me.ToolStripMenuItemDrawCycleLines, Me.ToolStripMenuItemDrawFibonacciArc, Me.ToolStripMenuItemDrawFibonacciExtensions, Me.ToolStripMenuItemDrawGannFan, Me.ToolStripMenuItemDrawRaffRegression, Me.ToolStripMenuItemDrawTironeLevels})
        Me.ToolStripDropDownButtonDrawEnhancedOne.Image = CType(resources.GetObject("ToolStripDropDownButtonDrawEnhancedOne.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButtonDrawEnhancedOne.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripDropDownButtonDrawEnhancedOne.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripDropDownButtonDrawEnhancedOne.Name = "ToolStripDropDownButtonDrawEnhancedOne"
        Me.ToolStripDropDownButtonDrawEnhancedOne.Size = New System.Drawing.Size(35, 25)
        Me.ToolStripDropDownButtonDrawEnhancedOne.Text = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButtonDrawEnhancedOne.ToolTipText = "Draw Advanced Line Studies"
        '
        'ToolStripMenuItemDrawAndrewPitchfork
        '
        Me.ToolStripMenuItemDrawAndrewPitchfork.Image = My.Resources.Resources.pitchfork
        Me.ToolStripMenuItemDrawAndrewPitchfork.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawAndrewPitchfork.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawAndrewPitchfork.Name = "ToolStripMenuItemDrawAndrewPitchfork"
        Me.ToolStripMenuItemDrawAndrewPitchfork.Size = New System.Drawing.Size(191, 28)
        Me.ToolStripMenuItemDrawAndrewPitchfork.Text = "Andrew's Pitchfork"
        '
        'ToolStripMenuItemDrawCycleLines
        '
        Me.ToolStripMenuItemDrawCycleLines.Image = My.Resources.Resources.cycle
        Me.ToolStripMenuItemDrawCycleLines.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawCycleLines.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawCycleLines.Name = "ToolStripMenuItemDrawCycleLines"
        Me.ToolStripMenuItemDrawCycleLines.Size = New System.Drawing.Size(191, 28)
        Me.ToolStripMenuItemDrawCycleLines.Text = "Cycle Lines"
        '
        'ToolStripMenuItemDrawFibonacciArc
        '
        Me.ToolStripMenuItemDrawFibonacciArc.Image = My.Resources.Resources.fibarc
        Me.ToolStripMenuItemDrawFibonacciArc.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawFibonacciArc.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawFibonacciArc.Name = "ToolStripMenuItemDrawFibonacciArc"
        Me.ToolStripMenuItemDrawFibonacciArc.Size = New System.Drawing.Size(191, 28)
        Me.ToolStripMenuItemDrawFibonacciArc.Text = "Fibonacci Arc"
        '
        'ToolStripMenuItemDrawFibonacciExtensions
        '
        Me.ToolStripMenuItemDrawFibonacciExtensions.Image = My.Resources.Resources.fibext
        Me.ToolStripMenuItemDrawFibonacciExtensions.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawFibonacciExtensions.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawFibonacciExtensions.Name = "ToolStripMenuItemDrawFibonacciExtensions"
        Me.ToolStripMenuItemDrawFibonacciExtensions.Size = New System.Drawing.Size(191, 28)
        Me.ToolStripMenuItemDrawFibonacciExtensions.Text = "Fibonacci Extensions"
        '
        'ToolStripMenuItemDrawGannFan
        '
        Me.ToolStripMenuItemDrawGannFan.Image = My.Resources.Resources.gannfan
        Me.ToolStripMenuItemDrawGannFan.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawGannFan.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawGannFan.Name = "ToolStripMenuItemDrawGannFan"
        Me.ToolStripMenuItemDrawGannFan.Size = New System.Drawing.Size(191, 28)
        Me.ToolStripMenuItemDrawGannFan.Text = "Gann Fan"
        '
        'ToolStripMenuItemDrawRaffRegression
        '
        Me.ToolStripMenuItemDrawRaffRegression.Image = My.Resources.Resources.RaffRegression
        Me.ToolStripMenuItemDrawRaffRegression.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawRaffRegression.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawRaffRegression.Name = "ToolStripMenuItemDrawRaffRegression"
        Me.ToolStripMenuItemDrawRaffRegression.Size = New System.Drawing.Size(191, 28)
        Me.ToolStripMenuItemDrawRaffRegression.Text = "Raff Regression"
        '
        'ToolStripMenuItemDrawTironeLevels
        '
        Me.ToolStripMenuItemDrawTironeLevels.Image = My.Resources.Resources.Tirone
        Me.ToolStripMenuItemDrawTironeLevels.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripMenuItemDrawTironeLevels.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawTironeLevels.Name = "ToolStripMenuItemDrawTironeLevels"
        Me.ToolStripMenuItemDrawTironeLevels.Size = New System.Drawing.Size(191, 28)
        Me.ToolStripMenuItemDrawTironeLevels.Text = "Tirone Levels"
        '
        'ToolStripDropDownButtonDrawEnhancedTwo
        '
        Me.ToolStripDropDownButtonDrawEnhancedTwo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripDropDownButtonDrawEnhancedTwo.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemDrawArc, Me.ToolStripMenuItemDrawArrow, Me.ToolStripMenuItemDrawElipse, Me.ToolStripMenuItemDrawParallelLines, Me.ToolStripMenuItemDrawRectangle, Me.ToolStripMenuItemDrawVLine})
        Me.ToolStripDropDownButtonDrawEnhancedTwo.Image = CType(resources.GetObject("ToolStripDropDownButtonDrawEnhancedTwo.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButtonDrawEnhancedTwo.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripDropDownButtonDrawEnhancedTwo.Name = "ToolStripDropDownButtonDrawEnhancedTwo"
        Me.ToolStripDropDownButtonDrawEnhancedTwo.Size = New System.Drawing.Size(29, 25)
        Me.ToolStripDropDownButtonDrawEnhancedTwo.Text = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButtonDrawEnhancedTwo.ToolTipText = "Draw Tools"
        '
        'ToolStripMenuItemDrawArc
        '
        Me.ToolStripMenuItemDrawArc.Image = My.Resources.Resources.arcMenu
        Me.ToolStripMenuItemDrawArc.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawArc.Name = "ToolStripMenuItemDrawArc"
        Me.ToolStripMenuItemDrawArc.Size = New System.Drawing.Size(142, 22)
        Me.ToolStripMenuItemDrawArc.Text = "Arc"
        '
        'ToolStripMenuItemDrawArrow
        '
        Me.ToolStripMenuItemDrawArrow.Image = My.Resources.Resources.arrow
        Me.ToolStripMenuItemDrawArrow.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawArrow.Name = "ToolStripMenuItemDrawArrow"
        Me.ToolStripMenuItemDrawArrow.Size = New System.Drawing.Size(142, 22)
        Me.ToolStripMenuItemDrawArrow.Text = "Arrow"
        '
        'ToolStripMenuItemDrawElipse
        '
        Me.ToolStripMenuItemDrawElipse.Image = My.Resources.Resources.ellipse
        Me.ToolStripMenuItemDrawElipse.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawElipse.Name = "ToolStripMenuItemDrawElipse"
        Me.ToolStripMenuItemDrawElipse.Size = New System.Drawing.Size(142, 22)
        Me.ToolStripMenuItemDrawElipse.Text = "Ellipse"
        '
        'ToolStripMenuItemDrawParallelLines
        '
        Me.ToolStripMenuItemDrawParallelLines.Image = My.Resources.Resources.parallel
        Me.ToolStripMenuItemDrawParallelLines.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawParallelLines.Name = "ToolStripMenuItemDrawParallelLines"
        Me.ToolStripMenuItemDrawParallelLines.Size = New System.Drawing.Size(142, 22)
        Me.ToolStripMenuItemDrawParallelLines.Text = "Parallel Lines"
        '
        'ToolStripMenuItemDrawRectangle
        '
        Me.ToolStripMenuItemDrawRectangle.Image = My.Resources.Resources.rectangle
        Me.ToolStripMenuItemDrawRectangle.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawRectangle.Name = "ToolStripMenuItemDrawRectangle"
        Me.ToolStripMenuItemDrawRectangle.Size = New System.Drawing.Size(142, 22)
        Me.ToolStripMenuItemDrawRectangle.Text = "Rectangle"
        '
        'ToolStripMenuItemDrawVLine
        '
        Me.ToolStripMenuItemDrawVLine.Image = My.Resources.Resources.Vline
        Me.ToolStripMenuItemDrawVLine.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripMenuItemDrawVLine.Name = "ToolStripMenuItemDrawVLine"
        Me.ToolStripMenuItemDrawVLine.Size = New System.Drawing.Size(142, 22)
        Me.ToolStripMenuItemDrawVLine.Text = "V Line"
        '
        'ToolStripTest
        '
        Me.ToolStripTest.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStripTest.Location = New System.Drawing.Point(50, 50)
        Me.ToolStripTest.Name = "ToolStripTest"
        Me.ToolStripTest.Size = New System.Drawing.Size(111, 25)
        Me.ToolStripTest.TabIndex = 0
        '
        'ToolBarFulcrum
        '
        Me.ToolBarFulcrum.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBarFulcrum.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripFulcrumLabel, Me.ToolStripButtonDrawFulcrum, Me.ToolStripFulcrumDisplayList})
        Me.ToolBarFulcrum.Location = New System.Drawing.Point(3, 57)
        Me.ToolBarFulcrum.Name = "ToolBarFulcrum"
        Me.ToolBarFulcrum.Size = New System.Drawing.Size(121, 29)
        Me.ToolBarFulcrum.TabIndex = 7
        Me.ToolBarFulcrum.Text = "ToolStrip1"
        '
        'ToolStripFulcrumLabel
        '
        Me.ToolStripFulcrumLabel.Name = "ToolStripFulcrumLabel"
        Me.ToolStripFulcrumLabel.Size = New System.Drawing.Size(54, 26)
        Me.ToolStripFulcrumLabel.Text = "Fulcrum:"
        '
        'ToolStripButtonDrawFulcrum
        '
        Me.ToolStripButtonDrawFulcrum.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonDrawFulcrum.Image = CType(resources.GetObject("ToolStripButtonDrawFulcrum.Image"), System.Drawing.Image)
        Me.ToolStripButtonDrawFulcrum.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonDrawFulcrum.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripButtonDrawFulcrum.Name = "ToolStripButtonDrawFulcrum"
        Me.ToolStripButtonDrawFulcrum.Size = New System.Drawing.Size(27, 26)
        Me.ToolStripButtonDrawFulcrum.Text = "ToolStripButton1"
        Me.ToolStripButtonDrawFulcrum.ToolTipText = "Draw a Fulcrum"
        '
        'ToolStripFulcrumDisplayList
        '
        Me.ToolStripFulcrumDisplayList.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripFulcrumDisplayList.Image = CType(resources.GetObject("ToolStripFulcrumDisplayList.Image"), System.Drawing.Image)
        Me.ToolStripFulcrumDisplayList.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripFulcrumDisplayList.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripFulcrumDisplayList.Name = "ToolStripFulcrumDisplayList"
        Me.ToolStripFulcrumDisplayList.Size = New System.Drawing.Size(28, 26)
        Me.ToolStripFulcrumDisplayList.Text = "ToolStripButton2"
        Me.ToolStripFulcrumDisplayList.ToolTipText = "Display the Fulcrum List"
        '
        'ToolBarOptionFinder
        '
        Me.ToolBarOptionFinder.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBarOptionFinder.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripOptionFinderLabel, Me.ToolStripButtonOptionFinderProfitTarget, Me.ToolStripButtonOptionFinderInsideRange, Me.ToolStripButtonDoubleRanges})
        Me.ToolBarOptionFinder.Location = New System.Drawing.Point(3, 114)
        Me.ToolBarOptionFinder.Name = "ToolBarOptionFinder"
        Me.ToolBarOptionFinder.Size = New System.Drawing.Size(176, 28)
        Me.ToolBarOptionFinder.TabIndex = 5
        Me.ToolBarOptionFinder.Text = "Option Finder:"
        '
        'ToolStripOptionFinderLabel
        '
        Me.ToolStripOptionFinderLabel.Name = "ToolStripOptionFinderLabel"
        Me.ToolStripOptionFinderLabel.Size = New System.Drawing.Size(83, 25)
        Me.ToolStripOptionFinderLabel.Text = "Option Finder:"
        '
        'ToolStripButtonOptionFinderProfitTarget
        '
        Me.ToolStripButtonOptionFinderProfitTarget.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonOptionFinderProfitTarget.Image = CType(resources.GetObject("ToolStripButtonOptionFinderProfitTarget.Image"), System.Drawing.Image)
        Me.ToolStripButtonOptionFinderProfitTarget.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonOptionFinderProfitTarget.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripButtonOptionFinderProfitTarget.Name = "ToolStripButtonOptionFinderProfitTarget"
        Me.ToolStripButtonOptionFinderProfitTarget.Size = New System.Drawing.Size(27, 25)
        Me.ToolStripButtonOptionFinderProfitTarget.Text = "ToolStripButton1"
        Me.ToolStripButtonOptionFinderProfitTarget.ToolTipText = "Profit Target"
        '
        'ToolStripButtonOptionFinderInsideRange
        '
        Me.ToolStripButtonOptionFinderInsideRange.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonOptionFinderInsideRange.Image = CType(resources.GetObject("ToolStripButtonOptionFinderInsideRange.Image"), System.Drawing.Image)
        Me.ToolStripButtonOptionFinderInsideRange.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonOptionFinderInsideRange.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripButtonOptionFinderInsideRange.Name = "ToolStripButtonOptionFinderInsideRange"
        Me.ToolStripButtonOptionFinderInsideRange.Size = New System.Drawing.Size(28, 25)
        Me.ToolStripButtonOptionFinderInsideRange.Text = "ToolStripButton1"
        Me.ToolStripButtonOptionFinderInsideRange.ToolTipText = "Inside Range"
        '
        'ToolStripButtonDoubleRanges
        '
        Me.ToolStripButtonDoubleRanges.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonDoubleRanges.Image = CType(resources.GetObject("ToolStripButtonDoubleRanges.Image"), System.Drawing.Image)
        Me.ToolStripButtonDoubleRanges.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonDoubleRanges.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripButtonDoubleRanges.Name = "ToolStripButtonDoubleRanges"
        Me.ToolStripButtonDoubleRanges.Size = New System.Drawing.Size(26, 25)
        Me.ToolStripButtonDoubleRanges.Text = "ToolStripButton1"
        Me.ToolStripButtonDoubleRanges.ToolTipText = "Double Ranges"
        '
        'ToolBarDynamicProfit
        '
        Me.ToolBarDynamicProfit.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBarDynamicProfit.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripDynamicProfitLabel, Me.ToolStripButtonDynamicProfitLongTarget, Me.ToolStripButtonDynamicProfitShortTarget, Me.ToolStripButtonDynamicProfitAutoTarget, Me.ToolStripButtonDynamicProfitNone})
        Me.ToolBarDynamicProfit.Location = New System.Drawing.Point(119, 86)
        Me.ToolBarDynamicProfit.Name = "ToolBarDynamicProfit"
        Me.ToolBarDynamicProfit.Size = New System.Drawing.Size(204, 28)
        Me.ToolBarDynamicProfit.TabIndex = 6
        Me.ToolBarDynamicProfit.Text = "ToolStrip1"
        '
        'ToolStripDynamicProfitLabel
        '
        Me.ToolStripDynamicProfitLabel.AutoSize = False
        Me.ToolStripDynamicProfitLabel.Name = "ToolStripDynamicProfitLabel"
        Me.ToolStripDynamicProfitLabel.Size = New System.Drawing.Size(89, 25)
        Me.ToolStripDynamicProfitLabel.Text = "Dynamic Profit:"
        '
        'ToolStripButtonDynamicProfitLongTarget
        '
        Me.ToolStripButtonDynamicProfitLongTarget.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonDynamicProfitLongTarget.Image = CType(resources.GetObject("ToolStripButtonDynamicProfitLongTarget.Image"), System.Drawing.Image)
        Me.ToolStripButtonDynamicProfitLongTarget.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonDynamicProfitLongTarget.ImageTransparentColor = System.Drawing.Color.Red
        Me.ToolStripButtonDynamicProfitLongTarget.Name = "ToolStripButtonDynamicProfitLongTarget"
        Me.ToolStripButtonDynamicProfitLongTarget.Size = New System.Drawing.Size(27, 25)
        Me.ToolStripButtonDynamicProfitLongTarget.Text = "ToolStripButton1"
        Me.ToolStripButtonDynamicProfitLongTarget.ToolTipText = "Draw a Long Target"
        '
        'ToolStripButtonDynamicProfitShortTarget
        '
        Me.ToolStripButtonDynamicProfitShortTarget.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonDynamicProfitShortTarget.Image = CType(resources.GetObject("ToolStripButtonDynamicProfitShortTarget.Image"), System.Drawing.Image)
        Me.ToolStripButtonDynamicProfitShortTarget.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonDynamicProfitShortTarget.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonDynamicProfitShortTarget.Name = "ToolStripButtonDynamicProfitShortTarget"
        Me.ToolStripButtonDynamicProfitShortTarget.Size = New System.Drawing.Size(26, 25)
        Me.ToolStripButtonDynamicProfitShortTarget.Text = "ToolStripButton1"
        Me.ToolStripButtonDynamicProfitShortTarget.ToolTipText = "Draw a Short Target"
        '
        'ToolStripButtonDynamicProfitAutoTarget
        '
        Me.ToolStripButtonDynamicProfitAutoTarget.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonDynamicProfitAutoTarget.Image = CType(resources.GetObject("ToolStripButtonDynamicProfitAutoTarget.Image"), System.Drawing.Image)
        Me.ToolStripButtonDynamicProfitAutoTarget.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonDynamicProfitAutoTarget.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonDynamicProfitAutoTarget.Name = "ToolStripButtonDynamicProfitAutoTarget"
        Me.ToolStripButtonDynamicProfitAutoTarget.Size = New System.Drawing.Size(26, 25)
        Me.ToolStripButtonDynamicProfitAutoTarget.Text = "ToolStripButton1"
        Me.ToolStripButtonDynamicProfitAutoTarget.ToolTipText = "Draw an Automatic Target"
        '
        'ToolStripButtonDynamicProfitNone
        '
        Me.ToolStripButtonDynamicProfitNone.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonDynamicProfitNone.Image = CType(resources.GetObject("ToolStripButtonDynamicProfitNone.Image"), System.Drawing.Image)
        Me.ToolStripButtonDynamicProfitNone.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonDynamicProfitNone.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonDynamicProfitNone.Name = "ToolStripButtonDynamicProfitNone"
        Me.ToolStripButtonDynamicProfitNone.Size = New System.Drawing.Size(24, 25)
        Me.ToolStripButtonDynamicProfitNone.Text = "ToolStripButton1"
        Me.ToolStripButtonDynamicProfitNone.ToolTipText = "Clear Target"
        '
        'PlotFloatingChartToolStripMenuItem
        '
        Me.PlotFloatingChartToolStripMenuItem.Name = "PlotFloatingChartToolStripMenuItem"
        Me.PlotFloatingChartToolStripMenuItem.Size = New System.Drawing.Size(173, 22)
        Me.PlotFloatingChartToolStripMenuItem.Text = "Plot Floating Chart"
        '
        'MainPanel
        '
        Me.MainPanel.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.MainPanel.Controls.Add(Me.txtSymbol)
        Me.MainPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainPanel.Location = New System.Drawing.Point(0, 0)
        Me.MainPanel.Name = "MainPanel"
        Me.MainPanel.Size = New System.Drawing.Size(1330, 273)
        Me.MainPanel.TabIndex = 12
        '
        'ToolStripContainer
        '
        '
        'ToolStripContainer.ContentPanel
        '
        Me.ToolStripContainer.ContentPanel.Controls.Add(Me.MainPanel)
        Me.ToolStripContainer.ContentPanel.Size = New System.Drawing.Size(1330, 273)
        Me.ToolStripContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer.Location = New System.Drawing.Point(0, 24)
        Me.ToolStripContainer.Name = "ToolStripContainer"
        Me.ToolStripContainer.Size = New System.Drawing.Size(1330, 471)
        Me.ToolStripContainer.TabIndex = 13
        Me.ToolStripContainer.Text = "ToolStripContainer1"
        '
        'ToolStripContainer.TopToolStripPanel
        '
        Me.ToolStripContainer.TopToolStripPanel.Controls.Add(Me.ToolBarTradeView)
        Me.ToolStripContainer.TopToolStripPanel.Controls.Add(Me.ToolBarTradeThrottle)
        Me.ToolStripContainer.TopToolStripPanel.Controls.Add(Me.ToolBarFulcrum)
        Me.ToolStripContainer.TopToolStripPanel.Controls.Add(Me.ToolBarPrivoTra)
        Me.ToolStripContainer.TopToolStripPanel.Controls.Add(Me.ToolBarChartOptions)
        Me.ToolStripContainer.TopToolStripPanel.Controls.Add(Me.ToolBarDynamicProfit)
        Me.ToolStripContainer.TopToolStripPanel.Controls.Add(Me.ToolBarOptionFinder)
        Me.ToolStripContainer.TopToolStripPanel.Controls.Add(Me.ToolBarAllSessions)
        Me.ToolStripContainer.TopToolStripPanel.Controls.Add(Me.ToolBarDrawings)
        '
        'ToolBarTradeView
        '
        Me.ToolBarTradeView.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBarTradeView.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripTradeViewLabel, Me.ToolStripButtonTradeViewEnabled, Me.ToolStripButtonTradeViewShowUI, Me.ToolStripButtonTradeViewStatus})
        Me.ToolBarTradeView.Location = New System.Drawing.Point(3, 0)
        Me.ToolBarTradeView.Name = "ToolBarTradeView"
        Me.ToolBarTradeView.Padding = New System.Windows.Forms.Padding(0)
        Me.ToolBarTradeView.Size = New System.Drawing.Size(151, 29)
        Me.ToolBarTradeView.TabIndex = 8
        '
        'ToolStripTradeViewLabel
        '
        Me.ToolStripTradeViewLabel.AutoSize = False
        Me.ToolStripTradeViewLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.ToolStripTradeViewLabel.Name = "ToolStripTradeViewLabel"
        Me.ToolStripTradeViewLabel.Size = New System.Drawing.Size(68, 25)
        Me.ToolStripTradeViewLabel.Text = "Trade View:"
        '
        'ToolStripButtonTradeViewEnabled
        '
        Me.ToolStripButtonTradeViewEnabled.BackColor = System.Drawing.SystemColors.Control
        Me.ToolStripButtonTradeViewEnabled.CheckOnClick = True
        Me.ToolStripButtonTradeViewEnabled.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonTradeViewEnabled.Image = CType(resources.GetObject("ToolStripButtonTradeViewEnabled.Image"), System.Drawing.Image)
        Me.ToolStripButtonTradeViewEnabled.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonTradeViewEnabled.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ToolStripButtonTradeViewEnabled.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.ToolStripButtonTradeViewEnabled.Name = "ToolStripButtonTradeViewEnabled"
        Me.ToolStripButtonTradeViewEnabled.Size = New System.Drawing.Size(24, 25)
        Me.ToolStripButtonTradeViewEnabled.Text = "Enable"
        Me.ToolStripButtonTradeViewEnabled.ToolTipText = "Enable/Disable TradeView Mode"
        '
        'ToolStripButtonTradeViewShowUI
        '
        Me.ToolStripButtonTradeViewShowUI.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonTradeViewShowUI.Image = CType(resources.GetObject("ToolStripButtonTradeViewShowUI.Image"), System.Drawing.Image)
        Me.ToolStripButtonTradeViewShowUI.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonTradeViewShowUI.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ToolStripButtonTradeViewShowUI.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.ToolStripButtonTradeViewShowUI.Name = "ToolStripButtonTradeViewShowUI"
        Me.ToolStripButtonTradeViewShowUI.Size = New System.Drawing.Size(24, 25)
        Me.ToolStripButtonTradeViewShowUI.Text = "UI"
        Me.ToolStripButtonTradeViewShowUI.ToolTipText = "Show TradeView UI"
        '
        'ToolStripButtonTradeViewStatus
        '
        Me.ToolStripButtonTradeViewStatus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonTradeViewStatus.Image = CType(resources.GetObject("ToolStripButtonTradeViewStatus.Image"), System.Drawing.Image)
        Me.ToolStripButtonTradeViewStatus.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonTradeViewStatus.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ToolStripButtonTradeViewStatus.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.ToolStripButtonTradeViewStatus.Name = "ToolStripButtonTradeViewStatus"
        Me.ToolStripButtonTradeViewStatus.Size = New System.Drawing.Size(24, 25)
        Me.ToolStripButtonTradeViewStatus.Text = "ToolStripButton1"
        Me.ToolStripButtonTradeViewStatus.ToolTipText = "TradeView Connection Status"
        '
        'ToolBarTradeThrottle
        '
        Me.ToolBarTradeThrottle.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBarTradeThrottle.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripTradeThrottleLabel, Me.ToolStripButtonTradeThrottle})
        Me.ToolBarTradeThrottle.Location = New System.Drawing.Point(8, 29)
        Me.ToolBarTradeThrottle.Name = "ToolBarTradeThrottle"
        Me.ToolBarTradeThrottle.Padding = New System.Windows.Forms.Padding(0)
        Me.ToolBarTradeThrottle.Size = New System.Drawing.Size(120, 28)
        Me.ToolBarTradeThrottle.TabIndex = 4
        '
        'ToolStripTradeThrottleLabel
        '
        Me.ToolStripTradeThrottleLabel.Name = "ToolStripTradeThrottleLabel"
        Me.ToolStripTradeThrottleLabel.Size = New System.Drawing.Size(85, 25)
        Me.ToolStripTradeThrottleLabel.Text = "Trade Throttle:"
        '
        'ToolStripButtonTradeThrottle
        '
        Me.ToolStripButtonTradeThrottle.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonTradeThrottle.Image = CType(resources.GetObject("ToolStripButtonTradeThrottle.Image"), System.Drawing.Image)
        Me.ToolStripButtonTradeThrottle.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButtonTradeThrottle.ImageTransparentColor = System.Drawing.Color.White
        Me.ToolStripButtonTradeThrottle.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.ToolStripButtonTradeThrottle.Name = "ToolStripButtonTradeThrottle"
        Me.ToolStripButtonTradeThrottle.Size = New System.Drawing.Size(24, 24)
        Me.ToolStripButtonTradeThrottle.Text = "Throttle"
        Me.ToolStripButtonTradeThrottle.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        '
        'imgListToolbars
        '
        Me.imgListToolbars.ImageStream = CType(resources.GetObject("imgListToolbars.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgListToolbars.TransparentColor = System.Drawing.Color.Transparent
        Me.imgListToolbars.Images.SetKeyName(0, "AllSessionsEnabled")
        Me.imgListToolbars.Images.SetKeyName(1, "AllSessionsDisabled")
        Me.imgListToolbars.Images.SetKeyName(2, "TradeViewEnabled")
        Me.imgListToolbars.Images.SetKeyName(3, "TradeViewDisabled")
        Me.imgListToolbars.Images.SetKeyName(4, "TradeViewDisconnected")
        Me.imgListToolbars.Images.SetKeyName(5, "TradeViewConnected")
        '
        'tmrUpdateTradeViewConnectionStatus
        '
        Me.tmrUpdateTradeViewConnectionStatus.Enabled = True
        Me.tmrUpdateTradeViewConnectionStatus.Interval = 2000
        '
        'mnuViewTradeEqualizer
        '
        Me.mnuViewTradeEqualizer.Name = "mnuViewTradeEqualizer"
        Me.mnuViewTradeEqualizer.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewTradeEqualizer.Text = "Trade Equalizer"
        '
        'mdiMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1330, 495)
        Me.Controls.Add(Me.ToolStripContainer)
        Me.Controls.Add(Me.MainMenu1)
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(11, 57)
        Me.MainMenuStrip = Me.MainMenu1
        Me.Name = "mdiMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        Me.ToolBarChartOptions.ResumeLayout(False)
        Me.ToolBarChartOptions.PerformLayout()
        Me.ToolBarPrivoTra.ResumeLayout(False)
        Me.ToolBarPrivoTra.PerformLayout()
        Me.ToolBarAllSessions.ResumeLayout(False)
        Me.ToolBarAllSessions.PerformLayout()
        Me.ToolBarDrawings.ResumeLayout(False)
        Me.ToolBarDrawings.PerformLayout()
        Me.ToolBarFulcrum.ResumeLayout(False)
        Me.ToolBarFulcrum.PerformLayout()
        Me.ToolBarOptionFinder.ResumeLayout(False)
        Me.ToolBarOptionFinder.PerformLayout()
        Me.ToolBarDynamicProfit.ResumeLayout(False)
        Me.ToolBarDynamicProfit.PerformLayout()
        Me.MainPanel.ResumeLayout(False)
        Me.MainPanel.PerformLayout()
        Me.ToolStripContainer.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer.ResumeLayout(False)
        Me.ToolStripContainer.PerformLayout()
        Me.ToolBarTradeView.ResumeLayout(False)
        Me.ToolBarTradeView.PerformLayout()
        Me.ToolBarTradeThrottle.ResumeLayout(False)
        Me.ToolBarTradeThrottle.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
