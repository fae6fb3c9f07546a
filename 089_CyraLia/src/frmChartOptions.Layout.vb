Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' The layout of the chart options: the template chooser above the tabs (chart, colours,
''' statistics, indicators, systems, heatmaps, trades, targets, colour charts, TradeScopes) and the
''' Copy to Custom, Save As and Close buttons below them. The designer file of the form was not
''' kept, only its declarations; this places each declared control on its tab.
''' </summary>
Partial Friend Class frmChartOptions

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ctlLibrary = New VelnoMex.ctlDropDownButton
        Me.cmbTemplates = New CyraLia.Controls.ComboBoxTree
        Me.cmdClose = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tabsMain = New System.Windows.Forms.TabControl
        Me.tabIndicators = New System.Windows.Forms.TabPage
        Me.tabSystems = New System.Windows.Forms.TabPage
        Me.tabTrades = New System.Windows.Forms.TabPage
        Me.lblChartStyle = New System.Windows.Forms.Label
        Me.cmbChartStyle = New System.Windows.Forms.ComboBox
        Me.cmdSaveAs = New System.Windows.Forms.Button
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog
        Me.chkDefaultTemplate = New System.Windows.Forms.CheckBox
        Me.tabStatistics = New System.Windows.Forms.TabPage
        Me.lblRTStat1 = New System.Windows.Forms.Label
        Me.cmbField11 = New System.Windows.Forms.ComboBox
        Me.cmbField12 = New System.Windows.Forms.ComboBox
        Me.cmbField10 = New System.Windows.Forms.ComboBox
        Me.cmbField14 = New System.Windows.Forms.ComboBox
        Me.cmbField13 = New System.Windows.Forms.ComboBox
        Me.lblRTStat14 = New System.Windows.Forms.Label
        Me.lblRTStat13 = New System.Windows.Forms.Label
        Me.lblRTStat12 = New System.Windows.Forms.Label
        Me.lblRTStat11 = New System.Windows.Forms.Label
        Me.lblRTStat10 = New System.Windows.Forms.Label
        Me.lblRTStat9 = New System.Windows.Forms.Label
        Me.lblRTStat8 = New System.Windows.Forms.Label
        Me.lblRTStat7 = New System.Windows.Forms.Label
        Me.lblRTStat6 = New System.Windows.Forms.Label
        Me.lblRTStat5 = New System.Windows.Forms.Label
        Me.lblRTStat4 = New System.Windows.Forms.Label
        Me.lblRTStat2 = New System.Windows.Forms.Label
        Me.lblRTStat3 = New System.Windows.Forms.Label
        Me.chkShowExitCodes = New System.Windows.Forms.CheckBox
        Me.chkShowEntryDelays = New System.Windows.Forms.CheckBox
        Me.chkShowExitDelays = New System.Windows.Forms.CheckBox
        Me.chkShowAllReinforcedSignals = New System.Windows.Forms.CheckBox
        Me.chkShowStops = New System.Windows.Forms.CheckBox
        Me.cmdEditIndicator = New System.Windows.Forms.Button
        Me.tdbIndicators = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.tdbSystems = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.cmbField09 = New System.Windows.Forms.ComboBox
        Me.cmbField08 = New System.Windows.Forms.ComboBox
        Me.cmbField07 = New System.Windows.Forms.ComboBox
        Me.cmbField05 = New System.Windows.Forms.ComboBox
        Me.cmbField06 = New System.Windows.Forms.ComboBox
        Me.cmbField04 = New System.Windows.Forms.ComboBox
        Me.cmbField03 = New System.Windows.Forms.ComboBox
        Me.cmbField02 = New System.Windows.Forms.ComboBox
        Me.cmbField01 = New System.Windows.Forms.ComboBox
        Me.cmdEditSystem = New System.Windows.Forms.Button
        Me.lblColorScheme = New System.Windows.Forms.Label
        Me.cmbColorScheme = New System.Windows.Forms.ComboBox
        Me.txtTarget3 = New System.Windows.Forms.TextBox
        Me.txtTarget2 = New System.Windows.Forms.TextBox
        Me.txtTarget1 = New System.Windows.Forms.TextBox
        Me.lblPercent3 = New System.Windows.Forms.Label
        Me.lblPercent2 = New System.Windows.Forms.Label
        Me.lblPercent1 = New System.Windows.Forms.Label
        Me.fraDisplaySettings = New System.Windows.Forms.GroupBox
        Me.lblVertical = New System.Windows.Forms.Label
        Me.lblHorizontal = New System.Windows.Forms.Label
        Me.txtVerticalProjection = New System.Windows.Forms.TextBox
        Me.txtHorizontalProjection = New System.Windows.Forms.TextBox
        Me.cmdColorTitleText = New System.Windows.Forms.Button
        Me.lblColorTitleText = New System.Windows.Forms.Label
        Me.lblTitleText = New System.Windows.Forms.Label
        Me.fraDynamicTarget = New System.Windows.Forms.GroupBox
        Me.optDTNone = New System.Windows.Forms.RadioButton
        Me.optDTAuto = New System.Windows.Forms.RadioButton
        Me.optDTShort = New System.Windows.Forms.RadioButton
        Me.optDTLong = New System.Windows.Forms.RadioButton
        Me.tabTradeScopes = New System.Windows.Forms.TabPage
        Me.lblctlTradeScopeSettings = New System.Windows.Forms.Label
        Me.tabHeatmaps = New System.Windows.Forms.TabPage
        Me.cmdDuplicateHeatmap = New System.Windows.Forms.Button
        Me.cmdAllHeatmapsOff = New System.Windows.Forms.Button
        Me.cmdEditHeatmap = New System.Windows.Forms.Button
        Me.tdbHeatmaps = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.chkMarkEarnings = New System.Windows.Forms.CheckBox
        Me.cmdColorShortSignal = New System.Windows.Forms.Button
        Me.lblColorShortSignal = New System.Windows.Forms.Label
        Me.lblShortSignalColor = New System.Windows.Forms.Label
        Me.cmdColorLongSignal = New System.Windows.Forms.Button
        Me.lblColorLongSignal = New System.Windows.Forms.Label
        Me.lblLongSignalColor = New System.Windows.Forms.Label
        Me.lblSignalSizeMultiplier = New System.Windows.Forms.Label
        Me.txtSignalSizeMultiplier = New System.Windows.Forms.TextBox
        Me.chkDisplayGrid = New System.Windows.Forms.CheckBox
        Me.chkPriceScalePosition = New System.Windows.Forms.CheckBox
        Me.chkMarkBacktest = New System.Windows.Forms.CheckBox
        Me.cmdFont = New System.Windows.Forms.Button
        Me.lblFontDisplay = New System.Windows.Forms.Label
        Me.lblFont = New System.Windows.Forms.Label
        Me.FontDialog1 = New System.Windows.Forms.FontDialog
        Me.cmdColorVolumeDown = New System.Windows.Forms.Button
        Me.lblColorVolumeDown = New System.Windows.Forms.Label
        Me.lblVolumeDown = New System.Windows.Forms.Label
        Me.cmdColorBarEdgeDown = New System.Windows.Forms.Button
        Me.lblColorBarEdgeDown = New System.Windows.Forms.Label
        Me.lblBarEdgeDown = New System.Windows.Forms.Label
        Me.cmdColorBTMarks = New System.Windows.Forms.Button
        Me.cmdColorDivider = New System.Windows.Forms.Button
        Me.cmdColorGrid = New System.Windows.Forms.Button
        Me.cmdColorVolumeUp = New System.Windows.Forms.Button
        Me.cmdColorBarEdgeUp = New System.Windows.Forms.Button
        Me.cmdColorPriceDownBar = New System.Windows.Forms.Button
        Me.cmdColorPriceUpBar = New System.Windows.Forms.Button
        Me.cmdColorDataValuesText = New System.Windows.Forms.Button
        Me.cmdColorRTStatsText = New System.Windows.Forms.Button
        Me.cmdColorText = New System.Windows.Forms.Button
        Me.cmdColorDataValuesBackground = New System.Windows.Forms.Button
        Me.lblColorBTMarks = New System.Windows.Forms.Label
        Me.lblColorDivider = New System.Windows.Forms.Label
        Me.lblColorGrid = New System.Windows.Forms.Label
        Me.lblColorVolumeUp = New System.Windows.Forms.Label
        Me.lblColorBarEdgeUp = New System.Windows.Forms.Label
        Me.lblColorPriceDownBar = New System.Windows.Forms.Label
        Me.lblColorPriceUpBar = New System.Windows.Forms.Label
        Me.lblColorDataValuesText = New System.Windows.Forms.Label
        Me.lblColorRTStatsText = New System.Windows.Forms.Label
        Me.lblColorDataValuesBackground = New System.Windows.Forms.Label
        Me.lblColorText = New System.Windows.Forms.Label
        Me.lblDataValuesBackground = New System.Windows.Forms.Label
        Me.lblText = New System.Windows.Forms.Label
        Me.lblRTStatsText = New System.Windows.Forms.Label
        Me.lblDataValuesText = New System.Windows.Forms.Label
        Me.lblPriceUpBar = New System.Windows.Forms.Label
        Me.lblPriceDownBar = New System.Windows.Forms.Label
        Me.lblBarEdgeUp = New System.Windows.Forms.Label
        Me.lblVolumeUp = New System.Windows.Forms.Label
        Me.lblGrid = New System.Windows.Forms.Label
        Me.lblBTMarks = New System.Windows.Forms.Label
        Me.lblDivider = New System.Windows.Forms.Label
        Me.cmdColorBackgroundStatistics = New System.Windows.Forms.Button
        Me.lblColorBackgroundStatistics = New System.Windows.Forms.Label
        Me.lblBackgroundStatistics = New System.Windows.Forms.Label
        Me.cmdColorBackground = New System.Windows.Forms.Button
        Me.lblColorBackground = New System.Windows.Forms.Label
        Me.lblBackground = New System.Windows.Forms.Label
        Me.fraColors = New System.Windows.Forms.GroupBox
        Me.tabChart = New System.Windows.Forms.TabPage
        Me.tabColors = New System.Windows.Forms.TabPage
        Me.cmdEditStop = New System.Windows.Forms.Button
        Me.fraStopLineStyles = New System.Windows.Forms.GroupBox
        Me.tdbStops = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.cmdAllIndicatorsOff = New System.Windows.Forms.Button
        Me.cmdAllSystemsOff = New System.Windows.Forms.Button
        Me.cmdDuplicateIndicator = New System.Windows.Forms.Button
        Me.cmdDuplicateSystem = New System.Windows.Forms.Button
        Me.tdbPanes = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.cmdPaneEditRule = New System.Windows.Forms.Button
        Me.cmdPaneAddRule = New System.Windows.Forms.Button
        Me.cmdPaneDeleteRule = New System.Windows.Forms.Button
        Me.cmdPaneMoveUpRule = New System.Windows.Forms.Button
        Me.cmdPaneMoveDownRule = New System.Windows.Forms.Button
        Me.tabColorCharts = New System.Windows.Forms.TabPage
        Me.mnuColorCharts = New System.Windows.Forms.ContextMenu
        Me.muiAddColorChartRule = New System.Windows.Forms.MenuItem
        Me.muiEditColorChartRule = New System.Windows.Forms.MenuItem
        Me.muiDeleteColorChartRule = New System.Windows.Forms.MenuItem
        Me.muiColorChartRuleSeperator = New System.Windows.Forms.MenuItem
        Me.muiMoveUpColorChartRule = New System.Windows.Forms.MenuItem
        Me.muiMoveDownColorChartRule = New System.Windows.Forms.MenuItem
        Me.mnuLibrary = New System.Windows.Forms.ContextMenu
        Me.imglstTemplatesTree = New System.Windows.Forms.ImageList(Me.components)
        Me.chkMarkForwardTest = New System.Windows.Forms.CheckBox
        Me.lblDatePixelOffset = New System.Windows.Forms.Label
        Me.cmbDateScaleOffset = New System.Windows.Forms.ComboBox
        Me.lblChevronFont = New System.Windows.Forms.Label
        Me.lblChevronFontDisplay = New System.Windows.Forms.Label
        Me.cmdChevronFont = New System.Windows.Forms.Button
        Me.lblTPMarkersStrategies = New System.Windows.Forms.Label
        Me.lblColorTPMarkersStrategies = New System.Windows.Forms.Label
        Me.cmdColorTPMarkersStrategies = New System.Windows.Forms.Button
        Me.lblColorTPMarkersBrokerage = New System.Windows.Forms.Label
        Me.cmdColorTPMarkersBrokerage = New System.Windows.Forms.Button
        Me.lblTPMarkersBrokerage = New System.Windows.Forms.Label
        Me.chkPlotVotedSignals = New System.Windows.Forms.CheckBox
        Me.chkLogScale = New System.Windows.Forms.CheckBox
        Me.cmdEditFulcrum = New System.Windows.Forms.Button
        Me.lblPlotFulcrums = New System.Windows.Forms.Label
        Me.fraMultiTimeFrameCandles = New System.Windows.Forms.GroupBox
        Me.cmdMultiColorBarEdgeDown = New System.Windows.Forms.Button
        Me.lblMultiColorBarEdgeDown = New System.Windows.Forms.Label
        Me.lblMultiBarEdgeDown = New System.Windows.Forms.Label
        Me.cmdMultiColorBarEdgeUp = New System.Windows.Forms.Button
        Me.cmdMultiColorPriceDownBar = New System.Windows.Forms.Button
        Me.cmdMultiColorPriceUpBar = New System.Windows.Forms.Button
        Me.lblMultiColorBarEdgeUp = New System.Windows.Forms.Label
        Me.lblMultiColorPriceDownBar = New System.Windows.Forms.Label
        Me.lblMultiColorPriceUpBar = New System.Windows.Forms.Label
        Me.lblMultiPriceUpBar = New System.Windows.Forms.Label
        Me.lblMultiPriceDownBar = New System.Windows.Forms.Label
        Me.lblMultiBarEdgeUp = New System.Windows.Forms.Label
        Me.cmdCopyToCustom = New System.Windows.Forms.Button
        Me.fraOptionCurves = New System.Windows.Forms.GroupBox
        Me.cmdColorLossCurve = New System.Windows.Forms.Button
        Me.cmdColorBreakevenCurve = New System.Windows.Forms.Button
        Me.cmdColorGainCurve = New System.Windows.Forms.Button
        Me.lblColorLossCurve = New System.Windows.Forms.Label
        Me.lblColorBreakevenCurve = New System.Windows.Forms.Label
        Me.lblColorGainCurve = New System.Windows.Forms.Label
        Me.lblBreakevenCurve = New System.Windows.Forms.Label
        Me.lblLossCurve = New System.Windows.Forms.Label
        Me.pnlColors = New System.Windows.Forms.Panel
        Me.lblGainCurve = New System.Windows.Forms.Label
        Me.chkShowVolume = New System.Windows.Forms.CheckBox
        Me.tabTargets = New System.Windows.Forms.TabPage
        Me.fraCycleSettings = New System.Windows.Forms.GroupBox
        Me.fraTargetSettings = New System.Windows.Forms.GroupBox
        Me.chkPlotRuleOfEigths = New System.Windows.Forms.CheckBox
        Me.chkPlotCycleProjection = New System.Windows.Forms.CheckBox
        Me.chkPlotCycles = New System.Windows.Forms.CheckBox
        Me.cmbTargetMethod = New System.Windows.Forms.ComboBox
        Me.lblTargetMethod = New System.Windows.Forms.Label
        Me.chkShowTimeProjection = New System.Windows.Forms.CheckBox
        Me.chkPlotWithStopLevels = New System.Windows.Forms.CheckBox
        Me.optDirectionalCycles = New System.Windows.Forms.RadioButton
        Me.optAllCycles = New System.Windows.Forms.RadioButton
        Me.lblAnalysis = New System.Windows.Forms.Label
        Me.txtCycles = New System.Windows.Forms.TextBox
        Me.txtATRPeriods = New System.Windows.Forms.TextBox
        Me.txtPivotSensitivity = New System.Windows.Forms.TextBox
        Me.lblStopLossRatio = New System.Windows.Forms.Label
        Me.txtLossDenominator = New System.Windows.Forms.TextBox
        Me.txtLossNumerator = New System.Windows.Forms.TextBox
        Me.lblCycles = New System.Windows.Forms.Label
        Me.lblATRPeriods = New System.Windows.Forms.Label
        Me.lblPivotSensitivity = New System.Windows.Forms.Label
        Me.lblColon = New System.Windows.Forms.Label
        Me.chkTarget3 = New System.Windows.Forms.CheckBox
        Me.chkTarget2 = New System.Windows.Forms.CheckBox
        Me.chkTarget1 = New System.Windows.Forms.CheckBox
        Me.lblTargets = New System.Windows.Forms.Label
        Me.SuspendLayout()
        Me.tabsMain.SuspendLayout()
        '
        'cmbTemplates
        '
        Me.cmbTemplates.Name = "cmbTemplates"
        Me.cmbTemplates.Location = New System.Drawing.Point(8, 10)
        Me.cmbTemplates.Size = New System.Drawing.Size(300, 21)
        Me.Controls.Add(Me.cmbTemplates)
        '
        'chkDefaultTemplate
        '
        Me.chkDefaultTemplate.Name = "chkDefaultTemplate"
        Me.chkDefaultTemplate.Location = New System.Drawing.Point(318, 10)
        Me.chkDefaultTemplate.Size = New System.Drawing.Size(200, 21)
        Me.chkDefaultTemplate.Text = "Default template"
        Me.Controls.Add(Me.chkDefaultTemplate)
        '
        'tabsMain
        '
        Me.tabsMain.Name = "tabsMain"
        Me.tabsMain.Location = New System.Drawing.Point(4, 40)
        Me.tabsMain.Size = New System.Drawing.Size(512, 400)
        Me.tabsMain.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        Me.Controls.Add(Me.tabsMain)
        Me.tabChart.Name = "tabChart"
        Me.tabChart.Text = "Chart"
        Me.tabChart.UseVisualStyleBackColor = True
        Me.tabsMain.Controls.Add(Me.tabChart)
        Me.tabColors.Name = "tabColors"
        Me.tabColors.Text = "Colors"
        Me.tabColors.UseVisualStyleBackColor = True
        Me.tabsMain.Controls.Add(Me.tabColors)
        Me.tabStatistics.Name = "tabStatistics"
        Me.tabStatistics.Text = "Statistics"
        Me.tabStatistics.UseVisualStyleBackColor = True
        Me.tabsMain.Controls.Add(Me.tabStatistics)
        Me.tabIndicators.Name = "tabIndicators"
        Me.tabIndicators.Text = "Indicators"
        Me.tabIndicators.UseVisualStyleBackColor = True
        Me.tabsMain.Controls.Add(Me.tabIndicators)
        Me.tabSystems.Name = "tabSystems"
        Me.tabSystems.Text = "Systems"
        Me.tabSystems.UseVisualStyleBackColor = True
        Me.tabsMain.Controls.Add(Me.tabSystems)
        Me.tabHeatmaps.Name = "tabHeatmaps"
        Me.tabHeatmaps.Text = "Heatmaps"
        Me.tabHeatmaps.UseVisualStyleBackColor = True
        Me.tabsMain.Controls.Add(Me.tabHeatmaps)
        Me.tabTrades.Name = "tabTrades"
        Me.tabTrades.Text = "Trades"
        Me.tabTrades.UseVisualStyleBackColor = True
        Me.tabsMain.Controls.Add(Me.tabTrades)
        Me.tabTargets.Name = "tabTargets"
        Me.tabTargets.Text = "Targets"
        Me.tabTargets.UseVisualStyleBackColor = True
        Me.tabsMain.Controls.Add(Me.tabTargets)
        Me.tabColorCharts.Name = "tabColorCharts"
        Me.tabColorCharts.Text = "Color Charts"
        Me.tabColorCharts.UseVisualStyleBackColor = True
        Me.tabsMain.Controls.Add(Me.tabColorCharts)
        Me.tabTradeScopes.Name = "tabTradeScopes"
        Me.tabTradeScopes.Text = "TradeScopes"
        Me.tabTradeScopes.UseVisualStyleBackColor = True
        Me.tabsMain.Controls.Add(Me.tabTradeScopes)
        ' The pages take the tab control's inner size now, so their controls anchor to it (Mono
        ' sizes a page only at the tab control's layout, after the controls below are placed).
        For Each oPage As TabPage In Me.tabsMain.TabPages
            oPage.Size = New System.Drawing.Size(504, 374)
        Next
        '
        'cmdCopyToCustom
        '
        Me.cmdCopyToCustom.Name = "cmdCopyToCustom"
        Me.cmdCopyToCustom.Location = New System.Drawing.Point(8, 450)
        Me.cmdCopyToCustom.Size = New System.Drawing.Size(110, 25)
        Me.cmdCopyToCustom.Text = "Copy to Custom"
        Me.cmdCopyToCustom.Anchor = CType(AnchorStyles.Bottom Or AnchorStyles.Left, AnchorStyles)
        Me.Controls.Add(Me.cmdCopyToCustom)
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.Location = New System.Drawing.Point(316, 450)
        Me.cmdSaveAs.Size = New System.Drawing.Size(96, 25)
        Me.cmdSaveAs.Text = "Save &As..."
        Me.cmdSaveAs.Anchor = CType(AnchorStyles.Bottom Or AnchorStyles.Right, AnchorStyles)
        Me.Controls.Add(Me.cmdSaveAs)
        '
        'cmdClose
        '
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Location = New System.Drawing.Point(420, 450)
        Me.cmdClose.Size = New System.Drawing.Size(96, 25)
        Me.cmdClose.Text = "&Close"
        Me.cmdClose.Anchor = CType(AnchorStyles.Bottom Or AnchorStyles.Right, AnchorStyles)
        Me.cmdClose.DialogResult = DialogResult.Cancel
        Me.Controls.Add(Me.cmdClose)
        '
        'lblChartStyle
        '
        Me.lblChartStyle.Name = "lblChartStyle"
        Me.lblChartStyle.Location = New System.Drawing.Point(12, 14)
        Me.lblChartStyle.Size = New System.Drawing.Size(100, 18)
        Me.lblChartStyle.Text = "Chart style:"
        Me.tabChart.Controls.Add(Me.lblChartStyle)
        '
        'cmbChartStyle
        '
        Me.cmbChartStyle.Name = "cmbChartStyle"
        Me.cmbChartStyle.Location = New System.Drawing.Point(120, 12)
        Me.cmbChartStyle.Size = New System.Drawing.Size(150, 21)
        Me.cmbChartStyle.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabChart.Controls.Add(Me.cmbChartStyle)
        '
        'chkLogScale
        '
        Me.chkLogScale.Name = "chkLogScale"
        Me.chkLogScale.Location = New System.Drawing.Point(12, 44)
        Me.chkLogScale.Size = New System.Drawing.Size(240, 20)
        Me.chkLogScale.Text = "Logarithmic scale"
        Me.tabChart.Controls.Add(Me.chkLogScale)
        '
        'chkDisplayGrid
        '
        Me.chkDisplayGrid.Name = "chkDisplayGrid"
        Me.chkDisplayGrid.Location = New System.Drawing.Point(12, 68)
        Me.chkDisplayGrid.Size = New System.Drawing.Size(240, 20)
        Me.chkDisplayGrid.Text = "Display grid"
        Me.tabChart.Controls.Add(Me.chkDisplayGrid)
        '
        'chkMarkBacktest
        '
        Me.chkMarkBacktest.Name = "chkMarkBacktest"
        Me.chkMarkBacktest.Location = New System.Drawing.Point(12, 92)
        Me.chkMarkBacktest.Size = New System.Drawing.Size(240, 20)
        Me.chkMarkBacktest.Text = "Mark backtest period"
        Me.tabChart.Controls.Add(Me.chkMarkBacktest)
        '
        'chkMarkForwardTest
        '
        Me.chkMarkForwardTest.Name = "chkMarkForwardTest"
        Me.chkMarkForwardTest.Location = New System.Drawing.Point(12, 116)
        Me.chkMarkForwardTest.Size = New System.Drawing.Size(240, 20)
        Me.chkMarkForwardTest.Text = "Mark forward test period"
        Me.tabChart.Controls.Add(Me.chkMarkForwardTest)
        '
        'chkShowVolume
        '
        Me.chkShowVolume.Name = "chkShowVolume"
        Me.chkShowVolume.Location = New System.Drawing.Point(12, 140)
        Me.chkShowVolume.Size = New System.Drawing.Size(240, 20)
        Me.chkShowVolume.Text = "Show volume"
        Me.tabChart.Controls.Add(Me.chkShowVolume)
        '
        'chkMarkEarnings
        '
        Me.chkMarkEarnings.Name = "chkMarkEarnings"
        Me.chkMarkEarnings.Location = New System.Drawing.Point(12, 164)
        Me.chkMarkEarnings.Size = New System.Drawing.Size(240, 20)
        Me.chkMarkEarnings.Text = "Mark earnings"
        Me.chkMarkEarnings.Visible = False
        Me.tabChart.Controls.Add(Me.chkMarkEarnings)
        '
        'chkPriceScalePosition
        '
        Me.chkPriceScalePosition.Name = "chkPriceScalePosition"
        Me.chkPriceScalePosition.Location = New System.Drawing.Point(12, 188)
        Me.chkPriceScalePosition.Size = New System.Drawing.Size(240, 20)
        Me.chkPriceScalePosition.Text = "Price scale at left"
        Me.tabChart.Controls.Add(Me.chkPriceScalePosition)
        '
        'lblDatePixelOffset
        '
        Me.lblDatePixelOffset.Name = "lblDatePixelOffset"
        Me.lblDatePixelOffset.Location = New System.Drawing.Point(12, 220)
        Me.lblDatePixelOffset.Size = New System.Drawing.Size(150, 18)
        Me.lblDatePixelOffset.Text = "Date scale offset (pixels):"
        Me.tabChart.Controls.Add(Me.lblDatePixelOffset)
        '
        'cmbDateScaleOffset
        '
        Me.cmbDateScaleOffset.Name = "cmbDateScaleOffset"
        Me.cmbDateScaleOffset.Location = New System.Drawing.Point(170, 218)
        Me.cmbDateScaleOffset.Size = New System.Drawing.Size(80, 21)
        Me.cmbDateScaleOffset.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabChart.Controls.Add(Me.cmbDateScaleOffset)
        '
        'lblFont
        '
        Me.lblFont.Name = "lblFont"
        Me.lblFont.Location = New System.Drawing.Point(12, 256)
        Me.lblFont.Size = New System.Drawing.Size(80, 18)
        Me.lblFont.Text = "Font:"
        Me.tabChart.Controls.Add(Me.lblFont)
        '
        'lblFontDisplay
        '
        Me.lblFontDisplay.Name = "lblFontDisplay"
        Me.lblFontDisplay.Location = New System.Drawing.Point(96, 252)
        Me.lblFontDisplay.Size = New System.Drawing.Size(260, 24)
        Me.lblFontDisplay.Text = ""
        Me.lblFontDisplay.BorderStyle = BorderStyle.Fixed3D
        Me.lblFontDisplay.TextAlign = ContentAlignment.MiddleLeft
        Me.tabChart.Controls.Add(Me.lblFontDisplay)
        '
        'cmdFont
        '
        Me.cmdFont.Name = "cmdFont"
        Me.cmdFont.Location = New System.Drawing.Point(362, 252)
        Me.cmdFont.Size = New System.Drawing.Size(30, 24)
        Me.cmdFont.Text = "..."
        Me.tabChart.Controls.Add(Me.cmdFont)
        '
        'lblChevronFont
        '
        Me.lblChevronFont.Name = "lblChevronFont"
        Me.lblChevronFont.Location = New System.Drawing.Point(12, 288)
        Me.lblChevronFont.Size = New System.Drawing.Size(80, 18)
        Me.lblChevronFont.Text = "Chevron font:"
        Me.tabChart.Controls.Add(Me.lblChevronFont)
        '
        'lblChevronFontDisplay
        '
        Me.lblChevronFontDisplay.Name = "lblChevronFontDisplay"
        Me.lblChevronFontDisplay.Location = New System.Drawing.Point(96, 284)
        Me.lblChevronFontDisplay.Size = New System.Drawing.Size(260, 24)
        Me.lblChevronFontDisplay.Text = ""
        Me.lblChevronFontDisplay.BorderStyle = BorderStyle.Fixed3D
        Me.lblChevronFontDisplay.TextAlign = ContentAlignment.MiddleLeft
        Me.tabChart.Controls.Add(Me.lblChevronFontDisplay)
        '
        'cmdChevronFont
        '
        Me.cmdChevronFont.Name = "cmdChevronFont"
        Me.cmdChevronFont.Location = New System.Drawing.Point(362, 284)
        Me.cmdChevronFont.Size = New System.Drawing.Size(30, 24)
        Me.cmdChevronFont.Text = "..."
        Me.tabChart.Controls.Add(Me.cmdChevronFont)
        '
        'lblColorScheme
        '
        Me.lblColorScheme.Name = "lblColorScheme"
        Me.lblColorScheme.Location = New System.Drawing.Point(12, 12)
        Me.lblColorScheme.Size = New System.Drawing.Size(90, 18)
        Me.lblColorScheme.Text = "Color scheme:"
        Me.tabColors.Controls.Add(Me.lblColorScheme)
        '
        'cmbColorScheme
        '
        Me.cmbColorScheme.Name = "cmbColorScheme"
        Me.cmbColorScheme.Location = New System.Drawing.Point(104, 10)
        Me.cmbColorScheme.Size = New System.Drawing.Size(150, 21)
        Me.cmbColorScheme.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabColors.Controls.Add(Me.cmbColorScheme)
        '
        'pnlColors
        '
        Me.pnlColors.Name = "pnlColors"
        Me.pnlColors.Location = New System.Drawing.Point(4, 38)
        Me.pnlColors.Size = New System.Drawing.Size(496, 330)
        Me.pnlColors.AutoScroll = True
        Me.pnlColors.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        Me.tabColors.Controls.Add(Me.pnlColors)
        '
        'fraColors
        '
        Me.fraColors.Name = "fraColors"
        Me.fraColors.Location = New System.Drawing.Point(4, 2)
        Me.fraColors.Size = New System.Drawing.Size(470, 284)
        Me.fraColors.Text = "Chart"
        Me.pnlColors.Controls.Add(Me.fraColors)
        '
        'lblBackground
        '
        Me.lblBackground.Name = "lblBackground"
        Me.lblBackground.Location = New System.Drawing.Point(8, 21)
        Me.lblBackground.Size = New System.Drawing.Size(140, 18)
        Me.lblBackground.Text = "Background"
        Me.fraColors.Controls.Add(Me.lblBackground)
        '
        'lblColorBackground
        '
        Me.lblColorBackground.Name = "lblColorBackground"
        Me.lblColorBackground.Location = New System.Drawing.Point(152, 18)
        Me.lblColorBackground.Size = New System.Drawing.Size(40, 20)
        Me.lblColorBackground.Text = ""
        Me.lblColorBackground.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorBackground)
        '
        'cmdColorBackground
        '
        Me.cmdColorBackground.Name = "cmdColorBackground"
        Me.cmdColorBackground.Location = New System.Drawing.Point(196, 18)
        Me.cmdColorBackground.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorBackground.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorBackground)
        '
        'lblBackgroundStatistics
        '
        Me.lblBackgroundStatistics.Name = "lblBackgroundStatistics"
        Me.lblBackgroundStatistics.Location = New System.Drawing.Point(8, 47)
        Me.lblBackgroundStatistics.Size = New System.Drawing.Size(140, 18)
        Me.lblBackgroundStatistics.Text = "Statistics background"
        Me.fraColors.Controls.Add(Me.lblBackgroundStatistics)
        '
        'lblColorBackgroundStatistics
        '
        Me.lblColorBackgroundStatistics.Name = "lblColorBackgroundStatistics"
        Me.lblColorBackgroundStatistics.Location = New System.Drawing.Point(152, 44)
        Me.lblColorBackgroundStatistics.Size = New System.Drawing.Size(40, 20)
        Me.lblColorBackgroundStatistics.Text = ""
        Me.lblColorBackgroundStatistics.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorBackgroundStatistics)
        '
        'cmdColorBackgroundStatistics
        '
        Me.cmdColorBackgroundStatistics.Name = "cmdColorBackgroundStatistics"
        Me.cmdColorBackgroundStatistics.Location = New System.Drawing.Point(196, 44)
        Me.cmdColorBackgroundStatistics.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorBackgroundStatistics.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorBackgroundStatistics)
        '
        'lblText
        '
        Me.lblText.Name = "lblText"
        Me.lblText.Location = New System.Drawing.Point(8, 73)
        Me.lblText.Size = New System.Drawing.Size(140, 18)
        Me.lblText.Text = "Text"
        Me.fraColors.Controls.Add(Me.lblText)
        '
        'lblColorText
        '
        Me.lblColorText.Name = "lblColorText"
        Me.lblColorText.Location = New System.Drawing.Point(152, 70)
        Me.lblColorText.Size = New System.Drawing.Size(40, 20)
        Me.lblColorText.Text = ""
        Me.lblColorText.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorText)
        '
        'cmdColorText
        '
        Me.cmdColorText.Name = "cmdColorText"
        Me.cmdColorText.Location = New System.Drawing.Point(196, 70)
        Me.cmdColorText.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorText.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorText)
        '
        'lblTitleText
        '
        Me.lblTitleText.Name = "lblTitleText"
        Me.lblTitleText.Location = New System.Drawing.Point(8, 99)
        Me.lblTitleText.Size = New System.Drawing.Size(140, 18)
        Me.lblTitleText.Text = "Title text"
        Me.fraColors.Controls.Add(Me.lblTitleText)
        '
        'lblColorTitleText
        '
        Me.lblColorTitleText.Name = "lblColorTitleText"
        Me.lblColorTitleText.Location = New System.Drawing.Point(152, 96)
        Me.lblColorTitleText.Size = New System.Drawing.Size(40, 20)
        Me.lblColorTitleText.Text = ""
        Me.lblColorTitleText.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorTitleText)
        '
        'cmdColorTitleText
        '
        Me.cmdColorTitleText.Name = "cmdColorTitleText"
        Me.cmdColorTitleText.Location = New System.Drawing.Point(196, 96)
        Me.cmdColorTitleText.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorTitleText.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorTitleText)
        '
        'lblRTStatsText
        '
        Me.lblRTStatsText.Name = "lblRTStatsText"
        Me.lblRTStatsText.Location = New System.Drawing.Point(8, 125)
        Me.lblRTStatsText.Size = New System.Drawing.Size(140, 18)
        Me.lblRTStatsText.Text = "Statistics text"
        Me.fraColors.Controls.Add(Me.lblRTStatsText)
        '
        'lblColorRTStatsText
        '
        Me.lblColorRTStatsText.Name = "lblColorRTStatsText"
        Me.lblColorRTStatsText.Location = New System.Drawing.Point(152, 122)
        Me.lblColorRTStatsText.Size = New System.Drawing.Size(40, 20)
        Me.lblColorRTStatsText.Text = ""
        Me.lblColorRTStatsText.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorRTStatsText)
        '
        'cmdColorRTStatsText
        '
        Me.cmdColorRTStatsText.Name = "cmdColorRTStatsText"
        Me.cmdColorRTStatsText.Location = New System.Drawing.Point(196, 122)
        Me.cmdColorRTStatsText.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorRTStatsText.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorRTStatsText)
        '
        'lblDataValuesBackground
        '
        Me.lblDataValuesBackground.Name = "lblDataValuesBackground"
        Me.lblDataValuesBackground.Location = New System.Drawing.Point(8, 151)
        Me.lblDataValuesBackground.Size = New System.Drawing.Size(140, 18)
        Me.lblDataValuesBackground.Text = "Data values background"
        Me.fraColors.Controls.Add(Me.lblDataValuesBackground)
        '
        'lblColorDataValuesBackground
        '
        Me.lblColorDataValuesBackground.Name = "lblColorDataValuesBackground"
        Me.lblColorDataValuesBackground.Location = New System.Drawing.Point(152, 148)
        Me.lblColorDataValuesBackground.Size = New System.Drawing.Size(40, 20)
        Me.lblColorDataValuesBackground.Text = ""
        Me.lblColorDataValuesBackground.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorDataValuesBackground)
        '
        'cmdColorDataValuesBackground
        '
        Me.cmdColorDataValuesBackground.Name = "cmdColorDataValuesBackground"
        Me.cmdColorDataValuesBackground.Location = New System.Drawing.Point(196, 148)
        Me.cmdColorDataValuesBackground.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorDataValuesBackground.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorDataValuesBackground)
        '
        'lblDataValuesText
        '
        Me.lblDataValuesText.Name = "lblDataValuesText"
        Me.lblDataValuesText.Location = New System.Drawing.Point(8, 177)
        Me.lblDataValuesText.Size = New System.Drawing.Size(140, 18)
        Me.lblDataValuesText.Text = "Data values text"
        Me.fraColors.Controls.Add(Me.lblDataValuesText)
        '
        'lblColorDataValuesText
        '
        Me.lblColorDataValuesText.Name = "lblColorDataValuesText"
        Me.lblColorDataValuesText.Location = New System.Drawing.Point(152, 174)
        Me.lblColorDataValuesText.Size = New System.Drawing.Size(40, 20)
        Me.lblColorDataValuesText.Text = ""
        Me.lblColorDataValuesText.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorDataValuesText)
        '
        'cmdColorDataValuesText
        '
        Me.cmdColorDataValuesText.Name = "cmdColorDataValuesText"
        Me.cmdColorDataValuesText.Location = New System.Drawing.Point(196, 174)
        Me.cmdColorDataValuesText.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorDataValuesText.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorDataValuesText)
        '
        'lblPriceUpBar
        '
        Me.lblPriceUpBar.Name = "lblPriceUpBar"
        Me.lblPriceUpBar.Location = New System.Drawing.Point(8, 203)
        Me.lblPriceUpBar.Size = New System.Drawing.Size(140, 18)
        Me.lblPriceUpBar.Text = "Up bar"
        Me.fraColors.Controls.Add(Me.lblPriceUpBar)
        '
        'lblColorPriceUpBar
        '
        Me.lblColorPriceUpBar.Name = "lblColorPriceUpBar"
        Me.lblColorPriceUpBar.Location = New System.Drawing.Point(152, 200)
        Me.lblColorPriceUpBar.Size = New System.Drawing.Size(40, 20)
        Me.lblColorPriceUpBar.Text = ""
        Me.lblColorPriceUpBar.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorPriceUpBar)
        '
        'cmdColorPriceUpBar
        '
        Me.cmdColorPriceUpBar.Name = "cmdColorPriceUpBar"
        Me.cmdColorPriceUpBar.Location = New System.Drawing.Point(196, 200)
        Me.cmdColorPriceUpBar.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorPriceUpBar.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorPriceUpBar)
        '
        'lblPriceDownBar
        '
        Me.lblPriceDownBar.Name = "lblPriceDownBar"
        Me.lblPriceDownBar.Location = New System.Drawing.Point(8, 229)
        Me.lblPriceDownBar.Size = New System.Drawing.Size(140, 18)
        Me.lblPriceDownBar.Text = "Down bar"
        Me.fraColors.Controls.Add(Me.lblPriceDownBar)
        '
        'lblColorPriceDownBar
        '
        Me.lblColorPriceDownBar.Name = "lblColorPriceDownBar"
        Me.lblColorPriceDownBar.Location = New System.Drawing.Point(152, 226)
        Me.lblColorPriceDownBar.Size = New System.Drawing.Size(40, 20)
        Me.lblColorPriceDownBar.Text = ""
        Me.lblColorPriceDownBar.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorPriceDownBar)
        '
        'cmdColorPriceDownBar
        '
        Me.cmdColorPriceDownBar.Name = "cmdColorPriceDownBar"
        Me.cmdColorPriceDownBar.Location = New System.Drawing.Point(196, 226)
        Me.cmdColorPriceDownBar.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorPriceDownBar.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorPriceDownBar)
        '
        'lblBarEdgeUp
        '
        Me.lblBarEdgeUp.Name = "lblBarEdgeUp"
        Me.lblBarEdgeUp.Location = New System.Drawing.Point(8, 255)
        Me.lblBarEdgeUp.Size = New System.Drawing.Size(140, 18)
        Me.lblBarEdgeUp.Text = "Up bar edge"
        Me.fraColors.Controls.Add(Me.lblBarEdgeUp)
        '
        'lblColorBarEdgeUp
        '
        Me.lblColorBarEdgeUp.Name = "lblColorBarEdgeUp"
        Me.lblColorBarEdgeUp.Location = New System.Drawing.Point(152, 252)
        Me.lblColorBarEdgeUp.Size = New System.Drawing.Size(40, 20)
        Me.lblColorBarEdgeUp.Text = ""
        Me.lblColorBarEdgeUp.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorBarEdgeUp)
        '
        'cmdColorBarEdgeUp
        '
        Me.cmdColorBarEdgeUp.Name = "cmdColorBarEdgeUp"
        Me.cmdColorBarEdgeUp.Location = New System.Drawing.Point(196, 252)
        Me.cmdColorBarEdgeUp.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorBarEdgeUp.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorBarEdgeUp)
        '
        'lblBarEdgeDown
        '
        Me.lblBarEdgeDown.Name = "lblBarEdgeDown"
        Me.lblBarEdgeDown.Location = New System.Drawing.Point(240, 21)
        Me.lblBarEdgeDown.Size = New System.Drawing.Size(140, 18)
        Me.lblBarEdgeDown.Text = "Down bar edge"
        Me.fraColors.Controls.Add(Me.lblBarEdgeDown)
        '
        'lblColorBarEdgeDown
        '
        Me.lblColorBarEdgeDown.Name = "lblColorBarEdgeDown"
        Me.lblColorBarEdgeDown.Location = New System.Drawing.Point(384, 18)
        Me.lblColorBarEdgeDown.Size = New System.Drawing.Size(40, 20)
        Me.lblColorBarEdgeDown.Text = ""
        Me.lblColorBarEdgeDown.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorBarEdgeDown)
        '
        'cmdColorBarEdgeDown
        '
        Me.cmdColorBarEdgeDown.Name = "cmdColorBarEdgeDown"
        Me.cmdColorBarEdgeDown.Location = New System.Drawing.Point(428, 18)
        Me.cmdColorBarEdgeDown.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorBarEdgeDown.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorBarEdgeDown)
        '
        'lblVolumeUp
        '
        Me.lblVolumeUp.Name = "lblVolumeUp"
        Me.lblVolumeUp.Location = New System.Drawing.Point(240, 47)
        Me.lblVolumeUp.Size = New System.Drawing.Size(140, 18)
        Me.lblVolumeUp.Text = "Volume up"
        Me.fraColors.Controls.Add(Me.lblVolumeUp)
        '
        'lblColorVolumeUp
        '
        Me.lblColorVolumeUp.Name = "lblColorVolumeUp"
        Me.lblColorVolumeUp.Location = New System.Drawing.Point(384, 44)
        Me.lblColorVolumeUp.Size = New System.Drawing.Size(40, 20)
        Me.lblColorVolumeUp.Text = ""
        Me.lblColorVolumeUp.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorVolumeUp)
        '
        'cmdColorVolumeUp
        '
        Me.cmdColorVolumeUp.Name = "cmdColorVolumeUp"
        Me.cmdColorVolumeUp.Location = New System.Drawing.Point(428, 44)
        Me.cmdColorVolumeUp.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorVolumeUp.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorVolumeUp)
        '
        'lblVolumeDown
        '
        Me.lblVolumeDown.Name = "lblVolumeDown"
        Me.lblVolumeDown.Location = New System.Drawing.Point(240, 73)
        Me.lblVolumeDown.Size = New System.Drawing.Size(140, 18)
        Me.lblVolumeDown.Text = "Volume down"
        Me.fraColors.Controls.Add(Me.lblVolumeDown)
        '
        'lblColorVolumeDown
        '
        Me.lblColorVolumeDown.Name = "lblColorVolumeDown"
        Me.lblColorVolumeDown.Location = New System.Drawing.Point(384, 70)
        Me.lblColorVolumeDown.Size = New System.Drawing.Size(40, 20)
        Me.lblColorVolumeDown.Text = ""
        Me.lblColorVolumeDown.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorVolumeDown)
        '
        'cmdColorVolumeDown
        '
        Me.cmdColorVolumeDown.Name = "cmdColorVolumeDown"
        Me.cmdColorVolumeDown.Location = New System.Drawing.Point(428, 70)
        Me.cmdColorVolumeDown.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorVolumeDown.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorVolumeDown)
        '
        'lblGrid
        '
        Me.lblGrid.Name = "lblGrid"
        Me.lblGrid.Location = New System.Drawing.Point(240, 99)
        Me.lblGrid.Size = New System.Drawing.Size(140, 18)
        Me.lblGrid.Text = "Grid"
        Me.fraColors.Controls.Add(Me.lblGrid)
        '
        'lblColorGrid
        '
        Me.lblColorGrid.Name = "lblColorGrid"
        Me.lblColorGrid.Location = New System.Drawing.Point(384, 96)
        Me.lblColorGrid.Size = New System.Drawing.Size(40, 20)
        Me.lblColorGrid.Text = ""
        Me.lblColorGrid.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorGrid)
        '
        'cmdColorGrid
        '
        Me.cmdColorGrid.Name = "cmdColorGrid"
        Me.cmdColorGrid.Location = New System.Drawing.Point(428, 96)
        Me.cmdColorGrid.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorGrid.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorGrid)
        '
        'lblDivider
        '
        Me.lblDivider.Name = "lblDivider"
        Me.lblDivider.Location = New System.Drawing.Point(240, 125)
        Me.lblDivider.Size = New System.Drawing.Size(140, 18)
        Me.lblDivider.Text = "Divider"
        Me.fraColors.Controls.Add(Me.lblDivider)
        '
        'lblColorDivider
        '
        Me.lblColorDivider.Name = "lblColorDivider"
        Me.lblColorDivider.Location = New System.Drawing.Point(384, 122)
        Me.lblColorDivider.Size = New System.Drawing.Size(40, 20)
        Me.lblColorDivider.Text = ""
        Me.lblColorDivider.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorDivider)
        '
        'cmdColorDivider
        '
        Me.cmdColorDivider.Name = "cmdColorDivider"
        Me.cmdColorDivider.Location = New System.Drawing.Point(428, 122)
        Me.cmdColorDivider.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorDivider.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorDivider)
        '
        'lblBTMarks
        '
        Me.lblBTMarks.Name = "lblBTMarks"
        Me.lblBTMarks.Location = New System.Drawing.Point(240, 151)
        Me.lblBTMarks.Size = New System.Drawing.Size(140, 18)
        Me.lblBTMarks.Text = "Backtest marks"
        Me.fraColors.Controls.Add(Me.lblBTMarks)
        '
        'lblColorBTMarks
        '
        Me.lblColorBTMarks.Name = "lblColorBTMarks"
        Me.lblColorBTMarks.Location = New System.Drawing.Point(384, 148)
        Me.lblColorBTMarks.Size = New System.Drawing.Size(40, 20)
        Me.lblColorBTMarks.Text = ""
        Me.lblColorBTMarks.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorBTMarks)
        '
        'cmdColorBTMarks
        '
        Me.cmdColorBTMarks.Name = "cmdColorBTMarks"
        Me.cmdColorBTMarks.Location = New System.Drawing.Point(428, 148)
        Me.cmdColorBTMarks.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorBTMarks.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorBTMarks)
        '
        'lblLongSignalColor
        '
        Me.lblLongSignalColor.Name = "lblLongSignalColor"
        Me.lblLongSignalColor.Location = New System.Drawing.Point(240, 177)
        Me.lblLongSignalColor.Size = New System.Drawing.Size(140, 18)
        Me.lblLongSignalColor.Text = "Long signal"
        Me.fraColors.Controls.Add(Me.lblLongSignalColor)
        '
        'lblColorLongSignal
        '
        Me.lblColorLongSignal.Name = "lblColorLongSignal"
        Me.lblColorLongSignal.Location = New System.Drawing.Point(384, 174)
        Me.lblColorLongSignal.Size = New System.Drawing.Size(40, 20)
        Me.lblColorLongSignal.Text = ""
        Me.lblColorLongSignal.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorLongSignal)
        '
        'cmdColorLongSignal
        '
        Me.cmdColorLongSignal.Name = "cmdColorLongSignal"
        Me.cmdColorLongSignal.Location = New System.Drawing.Point(428, 174)
        Me.cmdColorLongSignal.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorLongSignal.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorLongSignal)
        '
        'lblShortSignalColor
        '
        Me.lblShortSignalColor.Name = "lblShortSignalColor"
        Me.lblShortSignalColor.Location = New System.Drawing.Point(240, 203)
        Me.lblShortSignalColor.Size = New System.Drawing.Size(140, 18)
        Me.lblShortSignalColor.Text = "Short signal"
        Me.fraColors.Controls.Add(Me.lblShortSignalColor)
        '
        'lblColorShortSignal
        '
        Me.lblColorShortSignal.Name = "lblColorShortSignal"
        Me.lblColorShortSignal.Location = New System.Drawing.Point(384, 200)
        Me.lblColorShortSignal.Size = New System.Drawing.Size(40, 20)
        Me.lblColorShortSignal.Text = ""
        Me.lblColorShortSignal.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorShortSignal)
        '
        'cmdColorShortSignal
        '
        Me.cmdColorShortSignal.Name = "cmdColorShortSignal"
        Me.cmdColorShortSignal.Location = New System.Drawing.Point(428, 200)
        Me.cmdColorShortSignal.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorShortSignal.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorShortSignal)
        '
        'lblTPMarkersStrategies
        '
        Me.lblTPMarkersStrategies.Name = "lblTPMarkersStrategies"
        Me.lblTPMarkersStrategies.Location = New System.Drawing.Point(240, 229)
        Me.lblTPMarkersStrategies.Size = New System.Drawing.Size(140, 18)
        Me.lblTPMarkersStrategies.Text = "Trade markers (strategies)"
        Me.fraColors.Controls.Add(Me.lblTPMarkersStrategies)
        '
        'lblColorTPMarkersStrategies
        '
        Me.lblColorTPMarkersStrategies.Name = "lblColorTPMarkersStrategies"
        Me.lblColorTPMarkersStrategies.Location = New System.Drawing.Point(384, 226)
        Me.lblColorTPMarkersStrategies.Size = New System.Drawing.Size(40, 20)
        Me.lblColorTPMarkersStrategies.Text = ""
        Me.lblColorTPMarkersStrategies.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorTPMarkersStrategies)
        '
        'cmdColorTPMarkersStrategies
        '
        Me.cmdColorTPMarkersStrategies.Name = "cmdColorTPMarkersStrategies"
        Me.cmdColorTPMarkersStrategies.Location = New System.Drawing.Point(428, 226)
        Me.cmdColorTPMarkersStrategies.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorTPMarkersStrategies.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorTPMarkersStrategies)
        '
        'lblTPMarkersBrokerage
        '
        Me.lblTPMarkersBrokerage.Name = "lblTPMarkersBrokerage"
        Me.lblTPMarkersBrokerage.Location = New System.Drawing.Point(240, 255)
        Me.lblTPMarkersBrokerage.Size = New System.Drawing.Size(140, 18)
        Me.lblTPMarkersBrokerage.Text = "Trade markers (brokerage)"
        Me.fraColors.Controls.Add(Me.lblTPMarkersBrokerage)
        '
        'lblColorTPMarkersBrokerage
        '
        Me.lblColorTPMarkersBrokerage.Name = "lblColorTPMarkersBrokerage"
        Me.lblColorTPMarkersBrokerage.Location = New System.Drawing.Point(384, 252)
        Me.lblColorTPMarkersBrokerage.Size = New System.Drawing.Size(40, 20)
        Me.lblColorTPMarkersBrokerage.Text = ""
        Me.lblColorTPMarkersBrokerage.BorderStyle = BorderStyle.FixedSingle
        Me.fraColors.Controls.Add(Me.lblColorTPMarkersBrokerage)
        '
        'cmdColorTPMarkersBrokerage
        '
        Me.cmdColorTPMarkersBrokerage.Name = "cmdColorTPMarkersBrokerage"
        Me.cmdColorTPMarkersBrokerage.Location = New System.Drawing.Point(428, 252)
        Me.cmdColorTPMarkersBrokerage.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorTPMarkersBrokerage.Text = "..."
        Me.fraColors.Controls.Add(Me.cmdColorTPMarkersBrokerage)
        '
        'fraMultiTimeFrameCandles
        '
        Me.fraMultiTimeFrameCandles.Name = "fraMultiTimeFrameCandles"
        Me.fraMultiTimeFrameCandles.Location = New System.Drawing.Point(4, 292)
        Me.fraMultiTimeFrameCandles.Size = New System.Drawing.Size(230, 128)
        Me.fraMultiTimeFrameCandles.Text = "Multi-timeframe candles"
        Me.pnlColors.Controls.Add(Me.fraMultiTimeFrameCandles)
        '
        'lblMultiPriceUpBar
        '
        Me.lblMultiPriceUpBar.Name = "lblMultiPriceUpBar"
        Me.lblMultiPriceUpBar.Location = New System.Drawing.Point(8, 21)
        Me.lblMultiPriceUpBar.Size = New System.Drawing.Size(110, 18)
        Me.lblMultiPriceUpBar.Text = "Up bar"
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.lblMultiPriceUpBar)
        '
        'lblMultiColorPriceUpBar
        '
        Me.lblMultiColorPriceUpBar.Name = "lblMultiColorPriceUpBar"
        Me.lblMultiColorPriceUpBar.Location = New System.Drawing.Point(122, 18)
        Me.lblMultiColorPriceUpBar.Size = New System.Drawing.Size(40, 20)
        Me.lblMultiColorPriceUpBar.Text = ""
        Me.lblMultiColorPriceUpBar.BorderStyle = BorderStyle.FixedSingle
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.lblMultiColorPriceUpBar)
        '
        'cmdMultiColorPriceUpBar
        '
        Me.cmdMultiColorPriceUpBar.Name = "cmdMultiColorPriceUpBar"
        Me.cmdMultiColorPriceUpBar.Location = New System.Drawing.Point(166, 18)
        Me.cmdMultiColorPriceUpBar.Size = New System.Drawing.Size(28, 20)
        Me.cmdMultiColorPriceUpBar.Text = "..."
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.cmdMultiColorPriceUpBar)
        '
        'lblMultiPriceDownBar
        '
        Me.lblMultiPriceDownBar.Name = "lblMultiPriceDownBar"
        Me.lblMultiPriceDownBar.Location = New System.Drawing.Point(8, 47)
        Me.lblMultiPriceDownBar.Size = New System.Drawing.Size(110, 18)
        Me.lblMultiPriceDownBar.Text = "Down bar"
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.lblMultiPriceDownBar)
        '
        'lblMultiColorPriceDownBar
        '
        Me.lblMultiColorPriceDownBar.Name = "lblMultiColorPriceDownBar"
        Me.lblMultiColorPriceDownBar.Location = New System.Drawing.Point(122, 44)
        Me.lblMultiColorPriceDownBar.Size = New System.Drawing.Size(40, 20)
        Me.lblMultiColorPriceDownBar.Text = ""
        Me.lblMultiColorPriceDownBar.BorderStyle = BorderStyle.FixedSingle
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.lblMultiColorPriceDownBar)
        '
        'cmdMultiColorPriceDownBar
        '
        Me.cmdMultiColorPriceDownBar.Name = "cmdMultiColorPriceDownBar"
        Me.cmdMultiColorPriceDownBar.Location = New System.Drawing.Point(166, 44)
        Me.cmdMultiColorPriceDownBar.Size = New System.Drawing.Size(28, 20)
        Me.cmdMultiColorPriceDownBar.Text = "..."
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.cmdMultiColorPriceDownBar)
        '
        'lblMultiBarEdgeUp
        '
        Me.lblMultiBarEdgeUp.Name = "lblMultiBarEdgeUp"
        Me.lblMultiBarEdgeUp.Location = New System.Drawing.Point(8, 73)
        Me.lblMultiBarEdgeUp.Size = New System.Drawing.Size(110, 18)
        Me.lblMultiBarEdgeUp.Text = "Up bar edge"
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.lblMultiBarEdgeUp)
        '
        'lblMultiColorBarEdgeUp
        '
        Me.lblMultiColorBarEdgeUp.Name = "lblMultiColorBarEdgeUp"
        Me.lblMultiColorBarEdgeUp.Location = New System.Drawing.Point(122, 70)
        Me.lblMultiColorBarEdgeUp.Size = New System.Drawing.Size(40, 20)
        Me.lblMultiColorBarEdgeUp.Text = ""
        Me.lblMultiColorBarEdgeUp.BorderStyle = BorderStyle.FixedSingle
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.lblMultiColorBarEdgeUp)
        '
        'cmdMultiColorBarEdgeUp
        '
        Me.cmdMultiColorBarEdgeUp.Name = "cmdMultiColorBarEdgeUp"
        Me.cmdMultiColorBarEdgeUp.Location = New System.Drawing.Point(166, 70)
        Me.cmdMultiColorBarEdgeUp.Size = New System.Drawing.Size(28, 20)
        Me.cmdMultiColorBarEdgeUp.Text = "..."
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.cmdMultiColorBarEdgeUp)
        '
        'lblMultiBarEdgeDown
        '
        Me.lblMultiBarEdgeDown.Name = "lblMultiBarEdgeDown"
        Me.lblMultiBarEdgeDown.Location = New System.Drawing.Point(8, 99)
        Me.lblMultiBarEdgeDown.Size = New System.Drawing.Size(110, 18)
        Me.lblMultiBarEdgeDown.Text = "Down bar edge"
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.lblMultiBarEdgeDown)
        '
        'lblMultiColorBarEdgeDown
        '
        Me.lblMultiColorBarEdgeDown.Name = "lblMultiColorBarEdgeDown"
        Me.lblMultiColorBarEdgeDown.Location = New System.Drawing.Point(122, 96)
        Me.lblMultiColorBarEdgeDown.Size = New System.Drawing.Size(40, 20)
        Me.lblMultiColorBarEdgeDown.Text = ""
        Me.lblMultiColorBarEdgeDown.BorderStyle = BorderStyle.FixedSingle
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.lblMultiColorBarEdgeDown)
        '
        'cmdMultiColorBarEdgeDown
        '
        Me.cmdMultiColorBarEdgeDown.Name = "cmdMultiColorBarEdgeDown"
        Me.cmdMultiColorBarEdgeDown.Location = New System.Drawing.Point(166, 96)
        Me.cmdMultiColorBarEdgeDown.Size = New System.Drawing.Size(28, 20)
        Me.cmdMultiColorBarEdgeDown.Text = "..."
        Me.fraMultiTimeFrameCandles.Controls.Add(Me.cmdMultiColorBarEdgeDown)
        '
        'fraOptionCurves
        '
        Me.fraOptionCurves.Name = "fraOptionCurves"
        Me.fraOptionCurves.Location = New System.Drawing.Point(244, 292)
        Me.fraOptionCurves.Size = New System.Drawing.Size(230, 102)
        Me.fraOptionCurves.Text = "Option curves"
        Me.pnlColors.Controls.Add(Me.fraOptionCurves)
        '
        'lblGainCurve
        '
        Me.lblGainCurve.Name = "lblGainCurve"
        Me.lblGainCurve.Location = New System.Drawing.Point(8, 21)
        Me.lblGainCurve.Size = New System.Drawing.Size(110, 18)
        Me.lblGainCurve.Text = "Gain"
        Me.fraOptionCurves.Controls.Add(Me.lblGainCurve)
        '
        'lblColorGainCurve
        '
        Me.lblColorGainCurve.Name = "lblColorGainCurve"
        Me.lblColorGainCurve.Location = New System.Drawing.Point(122, 18)
        Me.lblColorGainCurve.Size = New System.Drawing.Size(40, 20)
        Me.lblColorGainCurve.Text = ""
        Me.lblColorGainCurve.BorderStyle = BorderStyle.FixedSingle
        Me.fraOptionCurves.Controls.Add(Me.lblColorGainCurve)
        '
        'cmdColorGainCurve
        '
        Me.cmdColorGainCurve.Name = "cmdColorGainCurve"
        Me.cmdColorGainCurve.Location = New System.Drawing.Point(166, 18)
        Me.cmdColorGainCurve.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorGainCurve.Text = "..."
        Me.fraOptionCurves.Controls.Add(Me.cmdColorGainCurve)
        '
        'lblLossCurve
        '
        Me.lblLossCurve.Name = "lblLossCurve"
        Me.lblLossCurve.Location = New System.Drawing.Point(8, 47)
        Me.lblLossCurve.Size = New System.Drawing.Size(110, 18)
        Me.lblLossCurve.Text = "Loss"
        Me.fraOptionCurves.Controls.Add(Me.lblLossCurve)
        '
        'lblColorLossCurve
        '
        Me.lblColorLossCurve.Name = "lblColorLossCurve"
        Me.lblColorLossCurve.Location = New System.Drawing.Point(122, 44)
        Me.lblColorLossCurve.Size = New System.Drawing.Size(40, 20)
        Me.lblColorLossCurve.Text = ""
        Me.lblColorLossCurve.BorderStyle = BorderStyle.FixedSingle
        Me.fraOptionCurves.Controls.Add(Me.lblColorLossCurve)
        '
        'cmdColorLossCurve
        '
        Me.cmdColorLossCurve.Name = "cmdColorLossCurve"
        Me.cmdColorLossCurve.Location = New System.Drawing.Point(166, 44)
        Me.cmdColorLossCurve.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorLossCurve.Text = "..."
        Me.fraOptionCurves.Controls.Add(Me.cmdColorLossCurve)
        '
        'lblBreakevenCurve
        '
        Me.lblBreakevenCurve.Name = "lblBreakevenCurve"
        Me.lblBreakevenCurve.Location = New System.Drawing.Point(8, 73)
        Me.lblBreakevenCurve.Size = New System.Drawing.Size(110, 18)
        Me.lblBreakevenCurve.Text = "Breakeven"
        Me.fraOptionCurves.Controls.Add(Me.lblBreakevenCurve)
        '
        'lblColorBreakevenCurve
        '
        Me.lblColorBreakevenCurve.Name = "lblColorBreakevenCurve"
        Me.lblColorBreakevenCurve.Location = New System.Drawing.Point(122, 70)
        Me.lblColorBreakevenCurve.Size = New System.Drawing.Size(40, 20)
        Me.lblColorBreakevenCurve.Text = ""
        Me.lblColorBreakevenCurve.BorderStyle = BorderStyle.FixedSingle
        Me.fraOptionCurves.Controls.Add(Me.lblColorBreakevenCurve)
        '
        'cmdColorBreakevenCurve
        '
        Me.cmdColorBreakevenCurve.Name = "cmdColorBreakevenCurve"
        Me.cmdColorBreakevenCurve.Location = New System.Drawing.Point(166, 70)
        Me.cmdColorBreakevenCurve.Size = New System.Drawing.Size(28, 20)
        Me.cmdColorBreakevenCurve.Text = "..."
        Me.fraOptionCurves.Controls.Add(Me.cmdColorBreakevenCurve)
        '
        'lblRTStat1
        '
        Me.lblRTStat1.Name = "lblRTStat1"
        Me.lblRTStat1.Location = New System.Drawing.Point(8, 15)
        Me.lblRTStat1.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat1.Text = "Field 1:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat1)
        '
        'cmbField01
        '
        Me.cmbField01.Name = "cmbField01"
        Me.cmbField01.Location = New System.Drawing.Point(82, 12)
        Me.cmbField01.Size = New System.Drawing.Size(160, 21)
        Me.cmbField01.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField01)
        '
        'lblRTStat2
        '
        Me.lblRTStat2.Name = "lblRTStat2"
        Me.lblRTStat2.Location = New System.Drawing.Point(8, 45)
        Me.lblRTStat2.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat2.Text = "Field 2:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat2)
        '
        'cmbField02
        '
        Me.cmbField02.Name = "cmbField02"
        Me.cmbField02.Location = New System.Drawing.Point(82, 42)
        Me.cmbField02.Size = New System.Drawing.Size(160, 21)
        Me.cmbField02.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField02)
        '
        'lblRTStat3
        '
        Me.lblRTStat3.Name = "lblRTStat3"
        Me.lblRTStat3.Location = New System.Drawing.Point(8, 75)
        Me.lblRTStat3.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat3.Text = "Field 3:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat3)
        '
        'cmbField03
        '
        Me.cmbField03.Name = "cmbField03"
        Me.cmbField03.Location = New System.Drawing.Point(82, 72)
        Me.cmbField03.Size = New System.Drawing.Size(160, 21)
        Me.cmbField03.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField03)
        '
        'lblRTStat4
        '
        Me.lblRTStat4.Name = "lblRTStat4"
        Me.lblRTStat4.Location = New System.Drawing.Point(8, 105)
        Me.lblRTStat4.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat4.Text = "Field 4:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat4)
        '
        'cmbField04
        '
        Me.cmbField04.Name = "cmbField04"
        Me.cmbField04.Location = New System.Drawing.Point(82, 102)
        Me.cmbField04.Size = New System.Drawing.Size(160, 21)
        Me.cmbField04.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField04)
        '
        'lblRTStat5
        '
        Me.lblRTStat5.Name = "lblRTStat5"
        Me.lblRTStat5.Location = New System.Drawing.Point(8, 135)
        Me.lblRTStat5.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat5.Text = "Field 5:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat5)
        '
        'cmbField05
        '
        Me.cmbField05.Name = "cmbField05"
        Me.cmbField05.Location = New System.Drawing.Point(82, 132)
        Me.cmbField05.Size = New System.Drawing.Size(160, 21)
        Me.cmbField05.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField05)
        '
        'lblRTStat6
        '
        Me.lblRTStat6.Name = "lblRTStat6"
        Me.lblRTStat6.Location = New System.Drawing.Point(8, 165)
        Me.lblRTStat6.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat6.Text = "Field 6:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat6)
        '
        'cmbField06
        '
        Me.cmbField06.Name = "cmbField06"
        Me.cmbField06.Location = New System.Drawing.Point(82, 162)
        Me.cmbField06.Size = New System.Drawing.Size(160, 21)
        Me.cmbField06.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField06)
        '
        'lblRTStat7
        '
        Me.lblRTStat7.Name = "lblRTStat7"
        Me.lblRTStat7.Location = New System.Drawing.Point(8, 195)
        Me.lblRTStat7.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat7.Text = "Field 7:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat7)
        '
        'cmbField07
        '
        Me.cmbField07.Name = "cmbField07"
        Me.cmbField07.Location = New System.Drawing.Point(82, 192)
        Me.cmbField07.Size = New System.Drawing.Size(160, 21)
        Me.cmbField07.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField07)
        '
        'lblRTStat8
        '
        Me.lblRTStat8.Name = "lblRTStat8"
        Me.lblRTStat8.Location = New System.Drawing.Point(256, 15)
        Me.lblRTStat8.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat8.Text = "Field 8:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat8)
        '
        'cmbField08
        '
        Me.cmbField08.Name = "cmbField08"
        Me.cmbField08.Location = New System.Drawing.Point(330, 12)
        Me.cmbField08.Size = New System.Drawing.Size(160, 21)
        Me.cmbField08.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField08)
        '
        'lblRTStat9
        '
        Me.lblRTStat9.Name = "lblRTStat9"
        Me.lblRTStat9.Location = New System.Drawing.Point(256, 45)
        Me.lblRTStat9.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat9.Text = "Field 9:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat9)
        '
        'cmbField09
        '
        Me.cmbField09.Name = "cmbField09"
        Me.cmbField09.Location = New System.Drawing.Point(330, 42)
        Me.cmbField09.Size = New System.Drawing.Size(160, 21)
        Me.cmbField09.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField09)
        '
        'lblRTStat10
        '
        Me.lblRTStat10.Name = "lblRTStat10"
        Me.lblRTStat10.Location = New System.Drawing.Point(256, 75)
        Me.lblRTStat10.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat10.Text = "Field 10:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat10)
        '
        'cmbField10
        '
        Me.cmbField10.Name = "cmbField10"
        Me.cmbField10.Location = New System.Drawing.Point(330, 72)
        Me.cmbField10.Size = New System.Drawing.Size(160, 21)
        Me.cmbField10.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField10)
        '
        'lblRTStat11
        '
        Me.lblRTStat11.Name = "lblRTStat11"
        Me.lblRTStat11.Location = New System.Drawing.Point(256, 105)
        Me.lblRTStat11.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat11.Text = "Field 11:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat11)
        '
        'cmbField11
        '
        Me.cmbField11.Name = "cmbField11"
        Me.cmbField11.Location = New System.Drawing.Point(330, 102)
        Me.cmbField11.Size = New System.Drawing.Size(160, 21)
        Me.cmbField11.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField11)
        '
        'lblRTStat12
        '
        Me.lblRTStat12.Name = "lblRTStat12"
        Me.lblRTStat12.Location = New System.Drawing.Point(256, 135)
        Me.lblRTStat12.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat12.Text = "Field 12:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat12)
        '
        'cmbField12
        '
        Me.cmbField12.Name = "cmbField12"
        Me.cmbField12.Location = New System.Drawing.Point(330, 132)
        Me.cmbField12.Size = New System.Drawing.Size(160, 21)
        Me.cmbField12.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField12)
        '
        'lblRTStat13
        '
        Me.lblRTStat13.Name = "lblRTStat13"
        Me.lblRTStat13.Location = New System.Drawing.Point(256, 165)
        Me.lblRTStat13.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat13.Text = "Field 13:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat13)
        '
        'cmbField13
        '
        Me.cmbField13.Name = "cmbField13"
        Me.cmbField13.Location = New System.Drawing.Point(330, 162)
        Me.cmbField13.Size = New System.Drawing.Size(160, 21)
        Me.cmbField13.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField13)
        '
        'lblRTStat14
        '
        Me.lblRTStat14.Name = "lblRTStat14"
        Me.lblRTStat14.Location = New System.Drawing.Point(256, 195)
        Me.lblRTStat14.Size = New System.Drawing.Size(70, 18)
        Me.lblRTStat14.Text = "Field 14:"
        Me.tabStatistics.Controls.Add(Me.lblRTStat14)
        '
        'cmbField14
        '
        Me.cmbField14.Name = "cmbField14"
        Me.cmbField14.Location = New System.Drawing.Point(330, 192)
        Me.cmbField14.Size = New System.Drawing.Size(160, 21)
        Me.cmbField14.DropDownStyle = ComboBoxStyle.DropDownList
        Me.tabStatistics.Controls.Add(Me.cmbField14)
        '
        'tdbIndicators
        '
        Me.tdbIndicators.Name = "tdbIndicators"
        Me.tdbIndicators.Location = New System.Drawing.Point(6, 6)
        Me.tdbIndicators.Size = New System.Drawing.Size(390, 350)
        Me.tdbIndicators.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        Me.tabIndicators.Controls.Add(Me.tdbIndicators)
        '
        'cmdEditIndicator
        '
        Me.cmdEditIndicator.Name = "cmdEditIndicator"
        Me.cmdEditIndicator.Location = New System.Drawing.Point(402, 6)
        Me.cmdEditIndicator.Size = New System.Drawing.Size(96, 25)
        Me.cmdEditIndicator.Text = "&Edit..."
        Me.cmdEditIndicator.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabIndicators.Controls.Add(Me.cmdEditIndicator)
        '
        'cmdDuplicateIndicator
        '
        Me.cmdDuplicateIndicator.Name = "cmdDuplicateIndicator"
        Me.cmdDuplicateIndicator.Location = New System.Drawing.Point(402, 38)
        Me.cmdDuplicateIndicator.Size = New System.Drawing.Size(96, 25)
        Me.cmdDuplicateIndicator.Text = "&Duplicate"
        Me.cmdDuplicateIndicator.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabIndicators.Controls.Add(Me.cmdDuplicateIndicator)
        '
        'cmdAllIndicatorsOff
        '
        Me.cmdAllIndicatorsOff.Name = "cmdAllIndicatorsOff"
        Me.cmdAllIndicatorsOff.Location = New System.Drawing.Point(402, 70)
        Me.cmdAllIndicatorsOff.Size = New System.Drawing.Size(96, 25)
        Me.cmdAllIndicatorsOff.Text = "All &off"
        Me.cmdAllIndicatorsOff.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabIndicators.Controls.Add(Me.cmdAllIndicatorsOff)
        '
        'tdbSystems
        '
        Me.tdbSystems.Name = "tdbSystems"
        Me.tdbSystems.Location = New System.Drawing.Point(6, 6)
        Me.tdbSystems.Size = New System.Drawing.Size(390, 350)
        Me.tdbSystems.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        Me.tabSystems.Controls.Add(Me.tdbSystems)
        '
        'cmdEditSystem
        '
        Me.cmdEditSystem.Name = "cmdEditSystem"
        Me.cmdEditSystem.Location = New System.Drawing.Point(402, 6)
        Me.cmdEditSystem.Size = New System.Drawing.Size(96, 25)
        Me.cmdEditSystem.Text = "&Edit..."
        Me.cmdEditSystem.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabSystems.Controls.Add(Me.cmdEditSystem)
        '
        'cmdDuplicateSystem
        '
        Me.cmdDuplicateSystem.Name = "cmdDuplicateSystem"
        Me.cmdDuplicateSystem.Location = New System.Drawing.Point(402, 38)
        Me.cmdDuplicateSystem.Size = New System.Drawing.Size(96, 25)
        Me.cmdDuplicateSystem.Text = "&Duplicate"
        Me.cmdDuplicateSystem.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabSystems.Controls.Add(Me.cmdDuplicateSystem)
        '
        'cmdAllSystemsOff
        '
        Me.cmdAllSystemsOff.Name = "cmdAllSystemsOff"
        Me.cmdAllSystemsOff.Location = New System.Drawing.Point(402, 70)
        Me.cmdAllSystemsOff.Size = New System.Drawing.Size(96, 25)
        Me.cmdAllSystemsOff.Text = "All &off"
        Me.cmdAllSystemsOff.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabSystems.Controls.Add(Me.cmdAllSystemsOff)
        '
        'tdbHeatmaps
        '
        Me.tdbHeatmaps.Name = "tdbHeatmaps"
        Me.tdbHeatmaps.Location = New System.Drawing.Point(6, 6)
        Me.tdbHeatmaps.Size = New System.Drawing.Size(390, 350)
        Me.tdbHeatmaps.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        Me.tabHeatmaps.Controls.Add(Me.tdbHeatmaps)
        '
        'cmdEditHeatmap
        '
        Me.cmdEditHeatmap.Name = "cmdEditHeatmap"
        Me.cmdEditHeatmap.Location = New System.Drawing.Point(402, 6)
        Me.cmdEditHeatmap.Size = New System.Drawing.Size(96, 25)
        Me.cmdEditHeatmap.Text = "&Edit..."
        Me.cmdEditHeatmap.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabHeatmaps.Controls.Add(Me.cmdEditHeatmap)
        '
        'cmdDuplicateHeatmap
        '
        Me.cmdDuplicateHeatmap.Name = "cmdDuplicateHeatmap"
        Me.cmdDuplicateHeatmap.Location = New System.Drawing.Point(402, 38)
        Me.cmdDuplicateHeatmap.Size = New System.Drawing.Size(96, 25)
        Me.cmdDuplicateHeatmap.Text = "&Duplicate"
        Me.cmdDuplicateHeatmap.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabHeatmaps.Controls.Add(Me.cmdDuplicateHeatmap)
        '
        'cmdAllHeatmapsOff
        '
        Me.cmdAllHeatmapsOff.Name = "cmdAllHeatmapsOff"
        Me.cmdAllHeatmapsOff.Location = New System.Drawing.Point(402, 70)
        Me.cmdAllHeatmapsOff.Size = New System.Drawing.Size(96, 25)
        Me.cmdAllHeatmapsOff.Text = "All &off"
        Me.cmdAllHeatmapsOff.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabHeatmaps.Controls.Add(Me.cmdAllHeatmapsOff)
        '
        'chkPlotVotedSignals
        '
        Me.chkPlotVotedSignals.Name = "chkPlotVotedSignals"
        Me.chkPlotVotedSignals.Location = New System.Drawing.Point(12, 10)
        Me.chkPlotVotedSignals.Size = New System.Drawing.Size(240, 20)
        Me.chkPlotVotedSignals.Text = "Plot voted signals"
        Me.tabTrades.Controls.Add(Me.chkPlotVotedSignals)
        '
        'chkShowAllReinforcedSignals
        '
        Me.chkShowAllReinforcedSignals.Name = "chkShowAllReinforcedSignals"
        Me.chkShowAllReinforcedSignals.Location = New System.Drawing.Point(12, 34)
        Me.chkShowAllReinforcedSignals.Size = New System.Drawing.Size(240, 20)
        Me.chkShowAllReinforcedSignals.Text = "Show all reinforced signals"
        Me.tabTrades.Controls.Add(Me.chkShowAllReinforcedSignals)
        '
        'chkShowEntryDelays
        '
        Me.chkShowEntryDelays.Name = "chkShowEntryDelays"
        Me.chkShowEntryDelays.Location = New System.Drawing.Point(12, 58)
        Me.chkShowEntryDelays.Size = New System.Drawing.Size(240, 20)
        Me.chkShowEntryDelays.Text = "Show entry delays"
        Me.tabTrades.Controls.Add(Me.chkShowEntryDelays)
        '
        'chkShowExitDelays
        '
        Me.chkShowExitDelays.Name = "chkShowExitDelays"
        Me.chkShowExitDelays.Location = New System.Drawing.Point(12, 82)
        Me.chkShowExitDelays.Size = New System.Drawing.Size(240, 20)
        Me.chkShowExitDelays.Text = "Show exit delays"
        Me.tabTrades.Controls.Add(Me.chkShowExitDelays)
        '
        'chkShowExitCodes
        '
        Me.chkShowExitCodes.Name = "chkShowExitCodes"
        Me.chkShowExitCodes.Location = New System.Drawing.Point(12, 106)
        Me.chkShowExitCodes.Size = New System.Drawing.Size(240, 20)
        Me.chkShowExitCodes.Text = "Show exit codes"
        Me.tabTrades.Controls.Add(Me.chkShowExitCodes)
        '
        'lblSignalSizeMultiplier
        '
        Me.lblSignalSizeMultiplier.Name = "lblSignalSizeMultiplier"
        Me.lblSignalSizeMultiplier.Location = New System.Drawing.Point(260, 14)
        Me.lblSignalSizeMultiplier.Size = New System.Drawing.Size(140, 18)
        Me.lblSignalSizeMultiplier.Text = "Signal size multiplier:"
        Me.tabTrades.Controls.Add(Me.lblSignalSizeMultiplier)
        '
        'txtSignalSizeMultiplier
        '
        Me.txtSignalSizeMultiplier.Name = "txtSignalSizeMultiplier"
        Me.txtSignalSizeMultiplier.Location = New System.Drawing.Point(404, 12)
        Me.txtSignalSizeMultiplier.Size = New System.Drawing.Size(60, 20)
        Me.tabTrades.Controls.Add(Me.txtSignalSizeMultiplier)
        '
        'chkShowStops
        '
        Me.chkShowStops.Name = "chkShowStops"
        Me.chkShowStops.Location = New System.Drawing.Point(12, 130)
        Me.chkShowStops.Size = New System.Drawing.Size(240, 20)
        Me.chkShowStops.Text = "Show stops"
        Me.tabTrades.Controls.Add(Me.chkShowStops)
        '
        'fraStopLineStyles
        '
        Me.fraStopLineStyles.Name = "fraStopLineStyles"
        Me.fraStopLineStyles.Location = New System.Drawing.Point(8, 156)
        Me.fraStopLineStyles.Size = New System.Drawing.Size(490, 204)
        Me.fraStopLineStyles.Text = "Stops"
        Me.fraStopLineStyles.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        Me.tabTrades.Controls.Add(Me.fraStopLineStyles)
        '
        'tdbStops
        '
        Me.tdbStops.Name = "tdbStops"
        Me.tdbStops.Location = New System.Drawing.Point(8, 18)
        Me.tdbStops.Size = New System.Drawing.Size(370, 144)
        Me.fraStopLineStyles.Controls.Add(Me.tdbStops)
        '
        'cmdEditStop
        '
        Me.cmdEditStop.Name = "cmdEditStop"
        Me.cmdEditStop.Location = New System.Drawing.Point(386, 18)
        Me.cmdEditStop.Size = New System.Drawing.Size(96, 25)
        Me.cmdEditStop.Text = "&Edit..."
        Me.fraStopLineStyles.Controls.Add(Me.cmdEditStop)
        '
        'lblPlotFulcrums
        '
        Me.lblPlotFulcrums.Name = "lblPlotFulcrums"
        Me.lblPlotFulcrums.Location = New System.Drawing.Point(8, 168)
        Me.lblPlotFulcrums.Size = New System.Drawing.Size(200, 18)
        Me.lblPlotFulcrums.Text = "Fulcrum line styles:"
        Me.fraStopLineStyles.Controls.Add(Me.lblPlotFulcrums)
        '
        'cmdEditFulcrum
        '
        Me.cmdEditFulcrum.Name = "cmdEditFulcrum"
        Me.cmdEditFulcrum.Location = New System.Drawing.Point(386, 164)
        Me.cmdEditFulcrum.Size = New System.Drawing.Size(96, 25)
        Me.cmdEditFulcrum.Text = "Edit &Fulcrum..."
        Me.fraStopLineStyles.Controls.Add(Me.cmdEditFulcrum)
        '
        'fraTargetSettings
        '
        Me.fraTargetSettings.Name = "fraTargetSettings"
        Me.fraTargetSettings.Location = New System.Drawing.Point(6, 4)
        Me.fraTargetSettings.Size = New System.Drawing.Size(250, 250)
        Me.fraTargetSettings.Text = "Targets"
        Me.tabTargets.Controls.Add(Me.fraTargetSettings)
        '
        'lblTargetMethod
        '
        Me.lblTargetMethod.Name = "lblTargetMethod"
        Me.lblTargetMethod.Location = New System.Drawing.Point(8, 22)
        Me.lblTargetMethod.Size = New System.Drawing.Size(60, 18)
        Me.lblTargetMethod.Text = "Method:"
        Me.fraTargetSettings.Controls.Add(Me.lblTargetMethod)
        '
        'cmbTargetMethod
        '
        Me.cmbTargetMethod.Name = "cmbTargetMethod"
        Me.cmbTargetMethod.Location = New System.Drawing.Point(72, 20)
        Me.cmbTargetMethod.Size = New System.Drawing.Size(160, 21)
        Me.cmbTargetMethod.DropDownStyle = ComboBoxStyle.DropDownList
        Me.fraTargetSettings.Controls.Add(Me.cmbTargetMethod)
        '
        'lblTargets
        '
        Me.lblTargets.Name = "lblTargets"
        Me.lblTargets.Location = New System.Drawing.Point(8, 50)
        Me.lblTargets.Size = New System.Drawing.Size(100, 18)
        Me.lblTargets.Text = "Targets:"
        Me.fraTargetSettings.Controls.Add(Me.lblTargets)
        '
        'chkTarget1
        '
        Me.chkTarget1.Name = "chkTarget1"
        Me.chkTarget1.Location = New System.Drawing.Point(12, 70)
        Me.chkTarget1.Size = New System.Drawing.Size(80, 20)
        Me.chkTarget1.Text = "Target 1"
        Me.fraTargetSettings.Controls.Add(Me.chkTarget1)
        '
        'txtTarget1
        '
        Me.txtTarget1.Name = "txtTarget1"
        Me.txtTarget1.Location = New System.Drawing.Point(96, 70)
        Me.txtTarget1.Size = New System.Drawing.Size(50, 20)
        Me.fraTargetSettings.Controls.Add(Me.txtTarget1)
        '
        'lblPercent1
        '
        Me.lblPercent1.Name = "lblPercent1"
        Me.lblPercent1.Location = New System.Drawing.Point(150, 72)
        Me.lblPercent1.Size = New System.Drawing.Size(20, 18)
        Me.lblPercent1.Text = "%"
        Me.fraTargetSettings.Controls.Add(Me.lblPercent1)
        '
        'chkTarget2
        '
        Me.chkTarget2.Name = "chkTarget2"
        Me.chkTarget2.Location = New System.Drawing.Point(12, 94)
        Me.chkTarget2.Size = New System.Drawing.Size(80, 20)
        Me.chkTarget2.Text = "Target 2"
        Me.fraTargetSettings.Controls.Add(Me.chkTarget2)
        '
        'txtTarget2
        '
        Me.txtTarget2.Name = "txtTarget2"
        Me.txtTarget2.Location = New System.Drawing.Point(96, 94)
        Me.txtTarget2.Size = New System.Drawing.Size(50, 20)
        Me.fraTargetSettings.Controls.Add(Me.txtTarget2)
        '
        'lblPercent2
        '
        Me.lblPercent2.Name = "lblPercent2"
        Me.lblPercent2.Location = New System.Drawing.Point(150, 96)
        Me.lblPercent2.Size = New System.Drawing.Size(20, 18)
        Me.lblPercent2.Text = "%"
        Me.fraTargetSettings.Controls.Add(Me.lblPercent2)
        '
        'chkTarget3
        '
        Me.chkTarget3.Name = "chkTarget3"
        Me.chkTarget3.Location = New System.Drawing.Point(12, 118)
        Me.chkTarget3.Size = New System.Drawing.Size(80, 20)
        Me.chkTarget3.Text = "Target 3"
        Me.fraTargetSettings.Controls.Add(Me.chkTarget3)
        '
        'txtTarget3
        '
        Me.txtTarget3.Name = "txtTarget3"
        Me.txtTarget3.Location = New System.Drawing.Point(96, 118)
        Me.txtTarget3.Size = New System.Drawing.Size(50, 20)
        Me.fraTargetSettings.Controls.Add(Me.txtTarget3)
        '
        'lblPercent3
        '
        Me.lblPercent3.Name = "lblPercent3"
        Me.lblPercent3.Location = New System.Drawing.Point(150, 120)
        Me.lblPercent3.Size = New System.Drawing.Size(20, 18)
        Me.lblPercent3.Text = "%"
        Me.fraTargetSettings.Controls.Add(Me.lblPercent3)
        '
        'chkPlotWithStopLevels
        '
        Me.chkPlotWithStopLevels.Name = "chkPlotWithStopLevels"
        Me.chkPlotWithStopLevels.Location = New System.Drawing.Point(12, 146)
        Me.chkPlotWithStopLevels.Size = New System.Drawing.Size(220, 20)
        Me.chkPlotWithStopLevels.Text = "Plot with stop levels"
        Me.fraTargetSettings.Controls.Add(Me.chkPlotWithStopLevels)
        '
        'chkShowTimeProjection
        '
        Me.chkShowTimeProjection.Name = "chkShowTimeProjection"
        Me.chkShowTimeProjection.Location = New System.Drawing.Point(12, 170)
        Me.chkShowTimeProjection.Size = New System.Drawing.Size(220, 20)
        Me.chkShowTimeProjection.Text = "Show time projection"
        Me.fraTargetSettings.Controls.Add(Me.chkShowTimeProjection)
        '
        'lblStopLossRatio
        '
        Me.lblStopLossRatio.Name = "lblStopLossRatio"
        Me.lblStopLossRatio.Location = New System.Drawing.Point(8, 198)
        Me.lblStopLossRatio.Size = New System.Drawing.Size(100, 18)
        Me.lblStopLossRatio.Text = "Stop loss ratio:"
        Me.fraTargetSettings.Controls.Add(Me.lblStopLossRatio)
        '
        'txtLossNumerator
        '
        Me.txtLossNumerator.Name = "txtLossNumerator"
        Me.txtLossNumerator.Location = New System.Drawing.Point(112, 196)
        Me.txtLossNumerator.Size = New System.Drawing.Size(40, 20)
        Me.fraTargetSettings.Controls.Add(Me.txtLossNumerator)
        '
        'lblColon
        '
        Me.lblColon.Name = "lblColon"
        Me.lblColon.Location = New System.Drawing.Point(154, 198)
        Me.lblColon.Size = New System.Drawing.Size(10, 18)
        Me.lblColon.Text = ":"
        Me.fraTargetSettings.Controls.Add(Me.lblColon)
        '
        'txtLossDenominator
        '
        Me.txtLossDenominator.Name = "txtLossDenominator"
        Me.txtLossDenominator.Location = New System.Drawing.Point(166, 196)
        Me.txtLossDenominator.Size = New System.Drawing.Size(40, 20)
        Me.fraTargetSettings.Controls.Add(Me.txtLossDenominator)
        '
        'lblATRPeriods
        '
        Me.lblATRPeriods.Name = "lblATRPeriods"
        Me.lblATRPeriods.Location = New System.Drawing.Point(8, 224)
        Me.lblATRPeriods.Size = New System.Drawing.Size(100, 18)
        Me.lblATRPeriods.Text = "ATR periods:"
        Me.fraTargetSettings.Controls.Add(Me.lblATRPeriods)
        '
        'txtATRPeriods
        '
        Me.txtATRPeriods.Name = "txtATRPeriods"
        Me.txtATRPeriods.Location = New System.Drawing.Point(112, 222)
        Me.txtATRPeriods.Size = New System.Drawing.Size(40, 20)
        Me.fraTargetSettings.Controls.Add(Me.txtATRPeriods)
        '
        'fraCycleSettings
        '
        Me.fraCycleSettings.Name = "fraCycleSettings"
        Me.fraCycleSettings.Location = New System.Drawing.Point(262, 4)
        Me.fraCycleSettings.Size = New System.Drawing.Size(236, 210)
        Me.fraCycleSettings.Text = "Cycles"
        Me.tabTargets.Controls.Add(Me.fraCycleSettings)
        '
        'chkPlotCycles
        '
        Me.chkPlotCycles.Name = "chkPlotCycles"
        Me.chkPlotCycles.Location = New System.Drawing.Point(8, 20)
        Me.chkPlotCycles.Size = New System.Drawing.Size(220, 20)
        Me.chkPlotCycles.Text = "Plot cycles"
        Me.fraCycleSettings.Controls.Add(Me.chkPlotCycles)
        '
        'chkPlotCycleProjection
        '
        Me.chkPlotCycleProjection.Name = "chkPlotCycleProjection"
        Me.chkPlotCycleProjection.Location = New System.Drawing.Point(8, 44)
        Me.chkPlotCycleProjection.Size = New System.Drawing.Size(220, 20)
        Me.chkPlotCycleProjection.Text = "Plot cycle projection"
        Me.fraCycleSettings.Controls.Add(Me.chkPlotCycleProjection)
        '
        'chkPlotRuleOfEigths
        '
        Me.chkPlotRuleOfEigths.Name = "chkPlotRuleOfEigths"
        Me.chkPlotRuleOfEigths.Location = New System.Drawing.Point(8, 68)
        Me.chkPlotRuleOfEigths.Size = New System.Drawing.Size(220, 20)
        Me.chkPlotRuleOfEigths.Text = "Plot rule of eighths"
        Me.fraCycleSettings.Controls.Add(Me.chkPlotRuleOfEigths)
        '
        'lblAnalysis
        '
        Me.lblAnalysis.Name = "lblAnalysis"
        Me.lblAnalysis.Location = New System.Drawing.Point(8, 96)
        Me.lblAnalysis.Size = New System.Drawing.Size(80, 18)
        Me.lblAnalysis.Text = "Analysis:"
        Me.fraCycleSettings.Controls.Add(Me.lblAnalysis)
        '
        'optAllCycles
        '
        Me.optAllCycles.Name = "optAllCycles"
        Me.optAllCycles.Location = New System.Drawing.Point(12, 116)
        Me.optAllCycles.Size = New System.Drawing.Size(100, 20)
        Me.optAllCycles.Text = "All cycles"
        Me.fraCycleSettings.Controls.Add(Me.optAllCycles)
        '
        'optDirectionalCycles
        '
        Me.optDirectionalCycles.Name = "optDirectionalCycles"
        Me.optDirectionalCycles.Location = New System.Drawing.Point(116, 116)
        Me.optDirectionalCycles.Size = New System.Drawing.Size(110, 20)
        Me.optDirectionalCycles.Text = "Directional"
        Me.fraCycleSettings.Controls.Add(Me.optDirectionalCycles)
        '
        'lblCycles
        '
        Me.lblCycles.Name = "lblCycles"
        Me.lblCycles.Location = New System.Drawing.Point(8, 146)
        Me.lblCycles.Size = New System.Drawing.Size(110, 18)
        Me.lblCycles.Text = "Cycles:"
        Me.fraCycleSettings.Controls.Add(Me.lblCycles)
        '
        'txtCycles
        '
        Me.txtCycles.Name = "txtCycles"
        Me.txtCycles.Location = New System.Drawing.Point(122, 144)
        Me.txtCycles.Size = New System.Drawing.Size(50, 20)
        Me.fraCycleSettings.Controls.Add(Me.txtCycles)
        '
        'lblPivotSensitivity
        '
        Me.lblPivotSensitivity.Name = "lblPivotSensitivity"
        Me.lblPivotSensitivity.Location = New System.Drawing.Point(8, 174)
        Me.lblPivotSensitivity.Size = New System.Drawing.Size(110, 18)
        Me.lblPivotSensitivity.Text = "Pivot sensitivity:"
        Me.fraCycleSettings.Controls.Add(Me.lblPivotSensitivity)
        '
        'txtPivotSensitivity
        '
        Me.txtPivotSensitivity.Name = "txtPivotSensitivity"
        Me.txtPivotSensitivity.Location = New System.Drawing.Point(122, 172)
        Me.txtPivotSensitivity.Size = New System.Drawing.Size(50, 20)
        Me.fraCycleSettings.Controls.Add(Me.txtPivotSensitivity)
        '
        'fraDynamicTarget
        '
        Me.fraDynamicTarget.Name = "fraDynamicTarget"
        Me.fraDynamicTarget.Location = New System.Drawing.Point(6, 260)
        Me.fraDynamicTarget.Size = New System.Drawing.Size(250, 100)
        Me.fraDynamicTarget.Text = "Dynamic target"
        Me.tabTargets.Controls.Add(Me.fraDynamicTarget)
        '
        'optDTNone
        '
        Me.optDTNone.Name = "optDTNone"
        Me.optDTNone.Location = New System.Drawing.Point(12, 20)
        Me.optDTNone.Size = New System.Drawing.Size(100, 20)
        Me.optDTNone.Text = "None"
        Me.fraDynamicTarget.Controls.Add(Me.optDTNone)
        '
        'optDTAuto
        '
        Me.optDTAuto.Name = "optDTAuto"
        Me.optDTAuto.Location = New System.Drawing.Point(120, 20)
        Me.optDTAuto.Size = New System.Drawing.Size(100, 20)
        Me.optDTAuto.Text = "Auto"
        Me.fraDynamicTarget.Controls.Add(Me.optDTAuto)
        '
        'optDTLong
        '
        Me.optDTLong.Name = "optDTLong"
        Me.optDTLong.Location = New System.Drawing.Point(12, 46)
        Me.optDTLong.Size = New System.Drawing.Size(100, 20)
        Me.optDTLong.Text = "Long"
        Me.fraDynamicTarget.Controls.Add(Me.optDTLong)
        '
        'optDTShort
        '
        Me.optDTShort.Name = "optDTShort"
        Me.optDTShort.Location = New System.Drawing.Point(120, 46)
        Me.optDTShort.Size = New System.Drawing.Size(100, 20)
        Me.optDTShort.Text = "Short"
        Me.fraDynamicTarget.Controls.Add(Me.optDTShort)
        '
        'fraDisplaySettings
        '
        Me.fraDisplaySettings.Name = "fraDisplaySettings"
        Me.fraDisplaySettings.Location = New System.Drawing.Point(262, 220)
        Me.fraDisplaySettings.Size = New System.Drawing.Size(236, 90)
        Me.fraDisplaySettings.Text = "Projection"
        Me.tabTargets.Controls.Add(Me.fraDisplaySettings)
        '
        'lblHorizontal
        '
        Me.lblHorizontal.Name = "lblHorizontal"
        Me.lblHorizontal.Location = New System.Drawing.Point(8, 24)
        Me.lblHorizontal.Size = New System.Drawing.Size(110, 18)
        Me.lblHorizontal.Text = "Horizontal (bars):"
        Me.fraDisplaySettings.Controls.Add(Me.lblHorizontal)
        '
        'txtHorizontalProjection
        '
        Me.txtHorizontalProjection.Name = "txtHorizontalProjection"
        Me.txtHorizontalProjection.Location = New System.Drawing.Point(122, 22)
        Me.txtHorizontalProjection.Size = New System.Drawing.Size(60, 20)
        Me.fraDisplaySettings.Controls.Add(Me.txtHorizontalProjection)
        '
        'lblVertical
        '
        Me.lblVertical.Name = "lblVertical"
        Me.lblVertical.Location = New System.Drawing.Point(8, 52)
        Me.lblVertical.Size = New System.Drawing.Size(110, 18)
        Me.lblVertical.Text = "Vertical (%):"
        Me.fraDisplaySettings.Controls.Add(Me.lblVertical)
        '
        'txtVerticalProjection
        '
        Me.txtVerticalProjection.Name = "txtVerticalProjection"
        Me.txtVerticalProjection.Location = New System.Drawing.Point(122, 50)
        Me.txtVerticalProjection.Size = New System.Drawing.Size(60, 20)
        Me.fraDisplaySettings.Controls.Add(Me.txtVerticalProjection)
        '
        'tdbPanes
        '
        Me.tdbPanes.Name = "tdbPanes"
        Me.tdbPanes.Location = New System.Drawing.Point(6, 6)
        Me.tdbPanes.Size = New System.Drawing.Size(390, 350)
        Me.tdbPanes.ContextMenu = Me.mnuColorCharts
        Me.tdbPanes.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        Me.tabColorCharts.Controls.Add(Me.tdbPanes)
        '
        'cmdPaneAddRule
        '
        Me.cmdPaneAddRule.Name = "cmdPaneAddRule"
        Me.cmdPaneAddRule.Location = New System.Drawing.Point(402, 6)
        Me.cmdPaneAddRule.Size = New System.Drawing.Size(96, 25)
        Me.cmdPaneAddRule.Text = "&Add Rule..."
        Me.cmdPaneAddRule.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabColorCharts.Controls.Add(Me.cmdPaneAddRule)
        '
        'cmdPaneEditRule
        '
        Me.cmdPaneEditRule.Name = "cmdPaneEditRule"
        Me.cmdPaneEditRule.Location = New System.Drawing.Point(402, 38)
        Me.cmdPaneEditRule.Size = New System.Drawing.Size(96, 25)
        Me.cmdPaneEditRule.Text = "&Edit Rule..."
        Me.cmdPaneEditRule.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabColorCharts.Controls.Add(Me.cmdPaneEditRule)
        '
        'cmdPaneDeleteRule
        '
        Me.cmdPaneDeleteRule.Name = "cmdPaneDeleteRule"
        Me.cmdPaneDeleteRule.Location = New System.Drawing.Point(402, 70)
        Me.cmdPaneDeleteRule.Size = New System.Drawing.Size(96, 25)
        Me.cmdPaneDeleteRule.Text = "&Delete Rule"
        Me.cmdPaneDeleteRule.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabColorCharts.Controls.Add(Me.cmdPaneDeleteRule)
        '
        'cmdPaneMoveUpRule
        '
        Me.cmdPaneMoveUpRule.Name = "cmdPaneMoveUpRule"
        Me.cmdPaneMoveUpRule.Location = New System.Drawing.Point(402, 102)
        Me.cmdPaneMoveUpRule.Size = New System.Drawing.Size(96, 25)
        Me.cmdPaneMoveUpRule.Text = "Move &Up"
        Me.cmdPaneMoveUpRule.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabColorCharts.Controls.Add(Me.cmdPaneMoveUpRule)
        '
        'cmdPaneMoveDownRule
        '
        Me.cmdPaneMoveDownRule.Name = "cmdPaneMoveDownRule"
        Me.cmdPaneMoveDownRule.Location = New System.Drawing.Point(402, 134)
        Me.cmdPaneMoveDownRule.Size = New System.Drawing.Size(96, 25)
        Me.cmdPaneMoveDownRule.Text = "Move Do&wn"
        Me.cmdPaneMoveDownRule.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabColorCharts.Controls.Add(Me.cmdPaneMoveDownRule)
        '
        'lblctlTradeScopeSettings
        '
        Me.lblctlTradeScopeSettings.Name = "lblctlTradeScopeSettings"
        Me.lblctlTradeScopeSettings.Location = New System.Drawing.Point(2, 4)
        Me.lblctlTradeScopeSettings.Size = New System.Drawing.Size(500, 360)
        Me.lblctlTradeScopeSettings.Text = "lblctlTradeScopeSettings"
        Me.lblctlTradeScopeSettings.Visible = False
        Me.lblctlTradeScopeSettings.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        Me.tabTradeScopes.Controls.Add(Me.lblctlTradeScopeSettings)
        '
        'context menus of the colour chart grid and of the criteria library
        '
        Me.muiAddColorChartRule.Text = "&Add Rule..."
        Me.muiEditColorChartRule.Text = "&Edit Rule..."
        Me.muiDeleteColorChartRule.Text = "&Delete Rule"
        Me.muiColorChartRuleSeperator.Text = "-"
        Me.muiMoveUpColorChartRule.Text = "Move &Up"
        Me.muiMoveDownColorChartRule.Text = "Move Do&wn"
        Me.mnuColorCharts.MenuItems.AddRange(New MenuItem() {Me.muiAddColorChartRule, Me.muiEditColorChartRule, Me.muiDeleteColorChartRule, Me.muiColorChartRuleSeperator, Me.muiMoveUpColorChartRule, Me.muiMoveDownColorChartRule})
        Me.ctlLibrary.Name = "ctlLibrary"
        Me.ctlLibrary.Location = New System.Drawing.Point(402, 6 + 5 * 32)
        Me.ctlLibrary.Size = New System.Drawing.Size(96, 25)
        Me.ctlLibrary.Text = "&Library"
        Me.ctlLibrary.ContextMenu = Me.mnuLibrary
        Me.ctlLibrary.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)
        Me.tabColorCharts.Controls.Add(Me.ctlLibrary)
        Me.imglstTemplatesTree.ImageSize = New System.Drawing.Size(16, 16)
        Me.imglstTemplatesTree.ColorDepth = ColorDepth.Depth32Bit
        Me.ColorDialog1.FullOpen = True
        Me.ColorDialog1.AnyColor = True
        Me.FontDialog1.ShowEffects = False
        '
        'frmChartOptions
        '
        Me.AcceptButton = Me.cmdClose
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(528, 484)
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimumSize = New System.Drawing.Size(528, 520)
        Me.Name = "frmChartOptions"
        Me.Text = "Chart Options"
        Me.tabsMain.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
