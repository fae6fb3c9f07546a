' Keeps a chart template's display settings, target options and plot list in private fields, and
' reads and writes them through a CIni under the same key names. Load and SaveEx mirror each
' other: chart settings go in the Chart section, heights in Panes, plots in Plots and fulcrum
' lines in Fulcrum, and then the colour chart loads or saves itself from the same ini. Initialize
' and SaveAs bind the template to a file and table held in moIni, which Save, Reset and the
' plottable line-style methods then use. Setters and plot edits raise mbDirty, while Initialize,
' Save and Reset clear it. Refresh and the script notifications raise Apply so that each chart
' using the template applies it again.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110

''' <summary>
''' A chart template: the look of a chart (style, colours, font, the parts shown, the real-time
''' statistics, targets) and its plots (indicators, systems and stops with their parameters and
''' line styles). It lives in the Ini table of its .vtd file, or of a profile for a custom
''' template; every chart that uses it redraws when it is refreshed.
''' </summary>
Partial Public Class CChartTemplate

    ''' <summary>
    ''' Flag values combine with Or: enuAll is 1 Or 2 = 3, so a test with And against either
    ''' enuMainGraph or enuAllPlots is non-zero for enuAll.
    ''' </summary>
    <Flags()> _
    Public Enum enuTemplateUpdate
        enuMainGraph = 1
        enuAllPlots = 2
        enuAll = enuMainGraph Or enuAllPlots
    End Enum

    ''' <summary>
    ''' Sizes manRTFields as indexes 0 to 13 and sets how many RTField0 to RTField13 keys Load and
    ''' SaveEx handle; stored keys beyond this count are ignored.
    ''' </summary>
    Public Const NUM_RT_FIELDS As Integer = 14
    ''' <summary>
    ''' Section names shared by Load, SaveEx and the plot and fulcrum helpers; renaming one leaves
    ''' values already stored under the old name unread.
    ''' </summary>
    Private Const SECTION_CHART As String = "Chart"
    ''' <summary>
    ''' SavePlots deletes this whole section before writing it, so nothing else may be kept under
    ''' this name.
    ''' </summary>
    Private Const SECTION_PLOTS As String = "Plots"
    ''' <summary>
    ''' A Count of 0 or a missing Count here makes LoadFulcrum clear matFulcrumInfo, which
    ''' LoadFulcrumPlotInfo then fills with its three default lines.
    ''' </summary>
    Private Const SECTION_FULCRUM As String = "Fulcrum"
    ''' <summary>
    ''' Holds the Price and Volume heights, the Count of extra panes and one PaneN height for each
    ''' of them.
    ''' </summary>
    Private Const SECTION_PANES As String = "Panes"

#Region "Events"
    ''' <summary>The charts of the template apply it again (and redraw when asked).</summary>
    Public Event Apply(ByVal bRender As Boolean)
    Public Event SavePlotsToTemplate()
    ''' <summary>
    ''' Each ColorChart event passes the template first, then the pane, area and rule indexes taken
    ''' from the matching CColorChart event, so one listener can serve several templates.
    ''' </summary>
    Public Event ColorChartColorChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldColor As Integer)
    Public Event ColorChartRuleAdded(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer)
    Public Event ColorChartRuleChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldRule As String)
    Public Event ColorChartRuleDeleted(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldPriority As Integer, ByVal sOldRule As String, ByVal nOldColor As Integer)
    Public Event ColorChartPriorityChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nNewRuleIndex As Integer)
    Public Event ColorChartSymbolChanged(ByVal oChartTemplate As CChartTemplate, ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldSymbol As String)
#End Region

#Region "Settings"
    ''' <summary>
    ''' Bound by Initialize or SaveAs, and created without a path by moIniOrNew. While it is
    ''' Nothing, Save and Reset return without doing anything.
    ''' </summary>
    Private moIni As CIni
    Private msPath As String = String.Empty
    Private msName As String = String.Empty
    ''' <summary>
    ''' Only a starting value; Initialize and SaveAs overwrite it with the table they are given.
    ''' </summary>
    Private msTable As String = "Ini"
    ''' <summary>
    ''' Made for each instance and never saved or loaded, so a Clone, or a second template read from
    ''' the same table, has a different ID.
    ''' </summary>
    Private msID As String = Guid.NewGuid.ToString
    ''' <summary>
    ''' Set by SetToCustom and cleared by SaveAs; it is not stored in the ini, so Clone copies it by
    ''' hand.
    ''' </summary>
    Private mbCustom As Boolean
    ''' <summary>
    ''' Not part of the ini data; only its property and Clone carry it.
    ''' </summary>
    Private mbStrategyTemplate As Boolean
    ''' <summary>
    ''' Once set, it stays True until Initialize, Save or Reset clears it; setters only ever OR a
    ''' change into it.
    ''' </summary>
    Private mbDirty As Boolean
    ''' <summary>
    ''' WithEvents ties this instance to the handlers in the chart view event region, which mark the
    ''' template dirty and re-raise rule changes; assigning a new instance moves those handlers to
    ''' it.
    ''' </summary>
    Private WithEvents moColorChart As New CColorChart
    ''' <summary>
    ''' LoadPlots and SetPlots replace this with a new collection. GetPlots and SetPlots copy
    ''' entries in and out rather than sharing them.
    ''' </summary>
    Private moPlots As New CPlotTemplateCollectionCore
    ''' <summary>
    ''' Nothing means no fulcrum lines are stored; LoadFulcrumPlotInfo then creates three defaults.
    ''' </summary>
    Private matFulcrumInfo() As CPlottableBase.TypeFulcrumPlotInfo
    ''' <summary>
    ''' One height for each extra pane; it stays Nothing on a new template until Load or
    ''' SetPaneHeights runs, a case SaveEx treats as zero panes.
    ''' </summary>
    Private mafPaneHeights() As Single
    ''' <summary>
    ''' Shares of the chart height; the two defaults sum to 1.0.
    ''' </summary>
    Private mfVolumeHeight As Single = 0.2
    Private mfPriceHeight As Single = 0.8
    ''' <summary>
    ''' Only stores the ID assigned through IOTVBAScriptNotify and returns it.
    ''' </summary>
    Private mnVBAScriptUniqueID As Integer

    Private mnChartType As enuChartType = enuChartType.enuChartTypeBar
    Private mnColorScheme As enuChartColorScheme = enuChartColorScheme.enuChartColorSchemeNormal
    Private moFont As stdole.Font
    Private moChevronFont As stdole.Font
    ''' <summary>
    ''' Colours are plain integers stored and loaded as they are, with no conversion, unlike plot
    ''' line colours, which go through ToWin32 and FromWin32.
    ''' </summary>
    Private mnColorBackground As Integer = &HFFFFFF
    Private mnColorTitle As Integer = 0
    Private mnColorText As Integer = 0
    Private mnColorDivider As Integer = &H808080
    Private mnColorGrid As Integer = &HE0E0E0
    Private mnColorPriceBarEdgeUp As Integer = &H8000&
    Private mnColorPriceBarEdgeDown As Integer = &HFF&
    Private mnColorPriceUpBar As Integer = &H8000&
    Private mnColorPriceDownBar As Integer = &HFF&
    Private mnMultiColorPriceBarEdgeUp As Integer = &H4000&
    Private mnMultiColorPriceBarEdgeDown As Integer = &H80&
    Private mnMultiColorPriceUpBar As Integer = &H4000&
    Private mnMultiColorPriceDownBar As Integer = &H80&
    Private mnColorVolumeUp As Integer = &H8000&
    Private mnColorVolumeDown As Integer = &HFF&
    Private mnColorDataValuesBackground As Integer = &HFFFFFF
    Private mnColorDataValuesText As Integer = 0
    Private mnColorRTStatsBackground As Integer = &HFFFFFF
    Private mnColorRTStatsText As Integer = 0
    Private mnColorBTMarks As Integer = &HC0C0C0
    Private mnColorLongSignal As Integer = &H8000&
    Private mnColorShortSignal As Integer = &HFF&
    Private mnColorTPMarkersStrategies As Integer = &HFF0000
    Private mnColorTPMarkersBrokerage As Integer = &H800080
    Private mnColorGainCurve As Integer = &H8000&
    Private mnColorLossCurve As Integer = &HFF&
    Private mnColorBreakevenCurve As Integer = &H808080
    Private mbShowGrid As Boolean = True
    Private mbMarkBacktest As Boolean
    Private mbMarkForwardTest As Boolean
    Private mbMarkEarnings As Boolean
    Private mbShowVolume As Boolean = True
    Private mbShowEntryDelays As Boolean
    Private mbShowExitDelays As Boolean
    Private mbShowExitCodes As Boolean
    ''' <summary>The chart's patterns take the strength set on the toolbar (the pattern power passed as -1, "toolbar defined"); off, none are plotted.</summary>
    Private mbPatternPowerToolbar As Boolean = True
    Private mfOpaqueness As Single = 1
    ''' <summary>
    ''' With enuNone, CChart.DrawTargets removes any target plot and draws nothing.
    ''' </summary>
    Private mnTargetMode As enuTargetMode = enuTargetMode.enuNone
    ''' <summary>
    ''' Each slot holds a statistic number or -1 for an empty field; the constructor sets -1 because
    ''' the array starts as zeros and 0 counts as a chosen statistic in RTFields.
    ''' </summary>
    Private manRTFields(NUM_RT_FIELDS - 1) As Integer
    ''' <summary>
    ''' One switch for each of the three targets; PlotTargets passes each as 1 or 0 ahead of its
    ''' percentage.
    ''' </summary>
    Private mabTargets(2) As Boolean
    ''' <summary>
    ''' Percentages for targets 0 to 2; Load and SaveEx loop over indexes 0 to 2, so this array must
    ''' keep exactly three elements.
    ''' </summary>
    Private mafTargets() As Single = New Single() {50, 100, 150}
    ''' <summary>
    ''' PlotTargets converts this to Single and passes it as the second Dynamic Target parameter.
    ''' </summary>
    Private mnTargetMethod As Integer
    Private mbPlotCycleProjection As Boolean
    Private mbPlotWithStopLevels As Boolean
    Private mbAllCycles As Boolean = True
    ''' <summary>
    ''' Passed as parameter 14 of the Dynamic Target, right after a fixed value of 3.
    ''' </summary>
    Private mnCycles As Integer = 3
    Private mnATRPeriods As Integer = 14
    Private mfPivotSensitivity As Single = 1
    ''' <summary>
    ''' PlotTargets passes LossDenominator before LossNumerator, so with the defaults parameter 10
    ''' gets 2 and parameter 11 gets 1.
    ''' </summary>
    Private mnLossNumerator As Integer = 1
    Private mnLossDenominator As Integer = 2

    Private mbShowTargetCycles As Boolean
    Private mbShowTargetProjection As Boolean
    Private mbShowTargetRuleOfEights As Boolean
    Private mnHorizontalProjection As Integer
    Private mfVerticalProjection As Single
    Private msTradeScope As String = String.Empty
    Private mbSymbolTradeScope As Boolean
    ''' <summary>
    ''' Three colours paired with the three values below, whose defaults are 0, 50 and 100.
    ''' </summary>
    Private mnTradeScopeLowColor As Integer = &HFF&
    Private mnTradeScopeMiddleColor As Integer = &HFFFF&
    Private mnTradeScopeHighColor As Integer = &H8000&
    Private mfTradeScopeLowColorValue As Single
    Private mfTradeScopeMiddleColorValue As Single = 50
    Private mfTradeScopeHighColorValue As Single = 100
    Private mnHorizontalMargin As Integer
    Private mbAdjustVerticalScale As Boolean
    Private mbTradeScopePlotHistorical As Boolean
    ''' <summary>The statistics strip shows the fields chosen on the Statistics tab (none until chosen).</summary>
    Private mbShowBidAsk As Boolean = True
    Private mbLogScale As Boolean
    Private mbScaleAtLeft As Boolean
    Private mnDateScalePixelOffset As Integer
    Private mbSignalsVisible As Boolean = True
    Private mbPlotVotedSignals As Boolean
    Private mfVotedSignalSizeMultiplier As Single = 1
    Private mbShowStops As Boolean
    Private mbShowReinforcedSignals As Boolean
#End Region

#Region "Construction and storage"
    ''' <summary>
    ''' Sets the defaults that Load keeps for any key missing from an ini, because Load passes each
    ''' field's current value as the default.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        moFont = New OleAut.StdFont With {.Name = "Arial", .Size = 8}
        moChevronFont = New OleAut.StdFont With {.Name = "Arial", .Size = 8}
        For nIndex As Integer = 0 To NUM_RT_FIELDS - 1
            manRTFields(nIndex) = -1
        Next
    End Sub

    ''' <summary>
    ''' The chained constructor sets defaults first, and then Initialize reads the ini over them.
    ''' </summary>
    Public Sub New(ByVal sPath As String, ByVal sName As String, ByVal sTable As String, ByVal bUpdateDelegates As Boolean)
        Me.New()
        Initialize(sPath, sName, sTable, bUpdateDelegates)
    End Sub

    ''' <summary>Opens the template stored in the table of the file and reads it.</summary>
    Public Sub Initialize(ByVal sPath As String, ByVal sName As String, ByVal sTable As String, ByVal bUpdateDelegates As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            msPath = sPath
            msName = sName
            msTable = sTable
            ' moIni is bound before Load runs, so it points at this table even if Load fails
            ' partway.
            moIni = New CIni(sPath, sTable)
            Load(moIni)
            mbDirty = False
            ' The compile request is enuCompileColorCharts, one of the three kinds that
            ' DelegatesUpdated answers by resetting the colour chart functions.
            If bUpdateDelegates AndAlso Not goIDE Is Nothing Then goIDE.UpdateDelegates(enuVBACompileProject.enuCompileColorCharts)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>Reads every setting and plot of the template from an ini.</summary>
    Public Sub Load(ByVal oIni As CIni)
        ' Every LoadData call gets the field's current value as its default, so a key missing from
        ' the ini keeps what the field held: the constructor default on a new template, and the
        ' in-memory value on Reset.
        With oIni
            ' Enums are stored as integers and cast back; a stored number outside the enum is
            ' still accepted by CType.
            mnChartType = CType(.LoadData(SECTION_CHART, "ChartType", CInt(mnChartType)), enuChartType)
            mnColorScheme = CType(.LoadData(SECTION_CHART, "ColorScheme", CInt(mnColorScheme)), enuChartColorScheme)
            ' Each font is read as a new object built from the separate font keys, with the
            ' current font supplying the defaults.
            moFont = LoadFont(oIni, "Font", moFont)
            moChevronFont = LoadFont(oIni, "ChevronFont", moChevronFont)
            mnColorBackground = .LoadData(SECTION_CHART, "ColorBackground", mnColorBackground)
            mnColorTitle = .LoadData(SECTION_CHART, "ColorTitle", mnColorTitle)
            mnColorText = .LoadData(SECTION_CHART, "ColorText", mnColorText)
            mnColorDivider = .LoadData(SECTION_CHART, "ColorDivider", mnColorDivider)
            mnColorGrid = .LoadData(SECTION_CHART, "ColorGrid", mnColorGrid)
            mnColorPriceBarEdgeUp = .LoadData(SECTION_CHART, "ColorPriceBarEdgeUp", mnColorPriceBarEdgeUp)
            mnColorPriceBarEdgeDown = .LoadData(SECTION_CHART, "ColorPriceBarEdgeDown", mnColorPriceBarEdgeDown)
            mnColorPriceUpBar = .LoadData(SECTION_CHART, "ColorPriceUpBar", mnColorPriceUpBar)
            mnColorPriceDownBar = .LoadData(SECTION_CHART, "ColorPriceDownBar", mnColorPriceDownBar)
            mnMultiColorPriceBarEdgeUp = .LoadData(SECTION_CHART, "MultiColorPriceBarEdgeUp", mnMultiColorPriceBarEdgeUp)
            mnMultiColorPriceBarEdgeDown = .LoadData(SECTION_CHART, "MultiColorPriceBarEdgeDown", mnMultiColorPriceBarEdgeDown)
            mnMultiColorPriceUpBar = .LoadData(SECTION_CHART, "MultiColorPriceUpBar", mnMultiColorPriceUpBar)
            mnMultiColorPriceDownBar = .LoadData(SECTION_CHART, "MultiColorPriceDownBar", mnMultiColorPriceDownBar)
            mnColorVolumeUp = .LoadData(SECTION_CHART, "ColorVolumeUp", mnColorVolumeUp)
            mnColorVolumeDown = .LoadData(SECTION_CHART, "ColorVolumeDown", mnColorVolumeDown)
            mnColorDataValuesBackground = .LoadData(SECTION_CHART, "ColorDataValuesBackground", mnColorDataValuesBackground)
            mnColorDataValuesText = .LoadData(SECTION_CHART, "ColorDataValuesText", mnColorDataValuesText)
            mnColorRTStatsBackground = .LoadData(SECTION_CHART, "ColorRTStatsBackground", mnColorRTStatsBackground)
            mnColorRTStatsText = .LoadData(SECTION_CHART, "ColorRTStatsText", mnColorRTStatsText)
            mnColorBTMarks = .LoadData(SECTION_CHART, "ColorBTMarks", mnColorBTMarks)
            mnColorLongSignal = .LoadData(SECTION_CHART, "ColorLongSignal", mnColorLongSignal)
            mnColorShortSignal = .LoadData(SECTION_CHART, "ColorShortSignal", mnColorShortSignal)
            mnColorTPMarkersStrategies = .LoadData(SECTION_CHART, "ColorTPMarkersStrategies", mnColorTPMarkersStrategies)
            mnColorTPMarkersBrokerage = .LoadData(SECTION_CHART, "ColorTPMarkersBrokerage", mnColorTPMarkersBrokerage)
            mnColorGainCurve = .LoadData(SECTION_CHART, "ColorGainCurve", mnColorGainCurve)
            mnColorLossCurve = .LoadData(SECTION_CHART, "ColorLossCurve", mnColorLossCurve)
            mnColorBreakevenCurve = .LoadData(SECTION_CHART, "ColorBreakevenCurve", mnColorBreakevenCurve)
            mbShowGrid = .LoadData(SECTION_CHART, "ShowGrid", mbShowGrid)
            mbMarkBacktest = .LoadData(SECTION_CHART, "MarkBacktest", mbMarkBacktest)
            mbMarkForwardTest = .LoadData(SECTION_CHART, "MarkForwardTest", mbMarkForwardTest)
            mbMarkEarnings = .LoadData(SECTION_CHART, "MarkEarnings", mbMarkEarnings)
            mbShowVolume = .LoadData(SECTION_CHART, "ShowVolume", mbShowVolume)
            mbShowEntryDelays = .LoadData(SECTION_CHART, "ShowEntryDelays", mbShowEntryDelays)
            mbShowExitDelays = .LoadData(SECTION_CHART, "ShowExitDelays", mbShowExitDelays)
            mbShowExitCodes = .LoadData(SECTION_CHART, "ShowExitCodes", mbShowExitCodes)
            mbPatternPowerToolbar = .LoadData(SECTION_CHART, "PatternPowerToolbar", mbPatternPowerToolbar)
            mfOpaqueness = .LoadData(SECTION_CHART, "Opaqueness", mfOpaqueness)
            mnTargetMode = CType(.LoadData(SECTION_CHART, "TargetMode", CInt(mnTargetMode)), enuTargetMode)
            ' Reads keys RTField0 to RTField13; a missing key leaves that slot at -1 from the
            ' constructor.
            For nIndex As Integer = 0 To NUM_RT_FIELDS - 1
                manRTFields(nIndex) = .LoadData(SECTION_CHART, "RTField" & nIndex, manRTFields(nIndex))
            Next
            ' Key suffixes 0 to 2 match the three elements of mabTargets and mafTargets.
            For nIndex As Integer = 0 To 2
                mabTargets(nIndex) = .LoadData(SECTION_CHART, "Target" & nIndex, mabTargets(nIndex))
                mafTargets(nIndex) = .LoadData(SECTION_CHART, "TargetPercent" & nIndex, mafTargets(nIndex))
            Next
            mnTargetMethod = .LoadData(SECTION_CHART, "TargetMethod", mnTargetMethod)
            mbPlotCycleProjection = .LoadData(SECTION_CHART, "PlotCycleProjection", mbPlotCycleProjection)
            mbPlotWithStopLevels = .LoadData(SECTION_CHART, "PlotWithStopLevels", mbPlotWithStopLevels)
            mbAllCycles = .LoadData(SECTION_CHART, "AllCycles", mbAllCycles)
            mnCycles = .LoadData(SECTION_CHART, "Cycles", mnCycles)
            mnATRPeriods = .LoadData(SECTION_CHART, "ATRPeriods", mnATRPeriods)
            mfPivotSensitivity = .LoadData(SECTION_CHART, "PivotSensitivity", mfPivotSensitivity)
            mnLossNumerator = .LoadData(SECTION_CHART, "LossNumerator", mnLossNumerator)
            mnLossDenominator = .LoadData(SECTION_CHART, "LossDenominator", mnLossDenominator)
            mbShowTargetCycles = .LoadData(SECTION_CHART, "ShowTargetCycles", mbShowTargetCycles)
            mbShowTargetProjection = .LoadData(SECTION_CHART, "ShowTargetProjection", mbShowTargetProjection)
            mbShowTargetRuleOfEights = .LoadData(SECTION_CHART, "ShowTargetRuleOfEights", mbShowTargetRuleOfEights)
            mnHorizontalProjection = .LoadData(SECTION_CHART, "HorizontalProjection", mnHorizontalProjection)
            mfVerticalProjection = .LoadData(SECTION_CHART, "VerticalProjection", mfVerticalProjection)
            msTradeScope = .LoadData(SECTION_CHART, "TradeScope", msTradeScope)
            mbSymbolTradeScope = .LoadData(SECTION_CHART, "SymbolTradeScope", mbSymbolTradeScope)
            mnTradeScopeLowColor = .LoadData(SECTION_CHART, "TradeScopeLowColor", mnTradeScopeLowColor)
            mnTradeScopeMiddleColor = .LoadData(SECTION_CHART, "TradeScopeMiddleColor", mnTradeScopeMiddleColor)
            mnTradeScopeHighColor = .LoadData(SECTION_CHART, "TradeScopeHighColor", mnTradeScopeHighColor)
            mfTradeScopeLowColorValue = .LoadData(SECTION_CHART, "TradeScopeLowColorValue", mfTradeScopeLowColorValue)
            mfTradeScopeMiddleColorValue = .LoadData(SECTION_CHART, "TradeScopeMiddleColorValue", mfTradeScopeMiddleColorValue)
            mfTradeScopeHighColorValue = .LoadData(SECTION_CHART, "TradeScopeHighColorValue", mfTradeScopeHighColorValue)
            mnHorizontalMargin = .LoadData(SECTION_CHART, "HorizontalMargin", mnHorizontalMargin)
            mbAdjustVerticalScale = .LoadData(SECTION_CHART, "AdjustVerticalScale", mbAdjustVerticalScale)
            mbTradeScopePlotHistorical = .LoadData(SECTION_CHART, "TradeScopePlotHistorical", mbTradeScopePlotHistorical)
            mbShowBidAsk = .LoadData(SECTION_CHART, "ShowBidAsk", mbShowBidAsk)
            mbLogScale = .LoadData(SECTION_CHART, "LogScale", mbLogScale)
            mbScaleAtLeft = .LoadData(SECTION_CHART, "ScaleAtLeft", mbScaleAtLeft)
            mnDateScalePixelOffset = .LoadData(SECTION_CHART, "DateScalePixelOffset", mnDateScalePixelOffset)
            mbSignalsVisible = .LoadData(SECTION_CHART, "SignalsVisible", mbSignalsVisible)
            mbPlotVotedSignals = .LoadData(SECTION_CHART, "PlotVotedSignals", mbPlotVotedSignals)
            mfVotedSignalSizeMultiplier = .LoadData(SECTION_CHART, "VotedSignalSizeMultiplier", mfVotedSignalSizeMultiplier)
            mbShowStops = .LoadData(SECTION_CHART, "ShowStops", mbShowStops)
            mbShowReinforcedSignals = .LoadData(SECTION_CHART, "ShowReinforcedSignals", mbShowReinforcedSignals)
            mfPriceHeight = .LoadData(SECTION_PANES, "Price", mfPriceHeight)
            mfVolumeHeight = .LoadData(SECTION_PANES, "Volume", mfVolumeHeight)
            ' A missing Count gives 0, and ReDim to an upper bound of -1 makes an empty array; for
            ' example, Count 2 reads Pane0 and Pane1.
            Dim nPanes As Integer = .LoadData(SECTION_PANES, "Count", 0)
            ReDim mafPaneHeights(nPanes - 1)
            For nIndex As Integer = 0 To nPanes - 1
                ' A missing PaneN key gives a height of 0, not the previous value.
                mafPaneHeights(nIndex) = .LoadData(SECTION_PANES, "Pane" & nIndex, 0.0F)
            Next
        End With
        ' Plots, fulcrum lines and the colour chart each read their own sections of the same ini,
        ' after the chart settings.
        LoadPlots(oIni)
        LoadFulcrum(oIni)
        moColorChart.Load(oIni)
    End Sub

    ''' <summary>
    ''' A font of the template, from the keys CIni keeps a font under (_FontName, _FontHeight, _FontBold,
    ''' _FontItalic). CIni.LoadData(Font) makes a COM StdFont, which Mono can't create: the
    ''' managed OleAut.StdFont stands in.
    ''' </summary>
    Private Shared Function LoadFont(ByVal oIni As CIni, ByVal sItem As String, ByVal oDefault As stdole.Font) As stdole.Font
        ' Always returns a new font object, so the template never keeps oDefault itself.
        Dim oFont As New OleAut.StdFont
        oFont.Name = oIni.LoadData(SECTION_CHART, sItem & "_FontName", If(oDefault Is Nothing, "Arial", oDefault.Name))
        ' 8D is a Decimal literal, the type of StdFont.Size.
        oFont.Size = oIni.LoadData(SECTION_CHART, sItem & "_FontHeight", If(oDefault Is Nothing, 8D, oDefault.Size))
        ' AndAlso stops before reading Bold when there is no default font, so the fallback is not
        ' bold; the next line does the same for italic.
        oFont.Bold = oIni.LoadData(SECTION_CHART, sItem & "_FontBold", Not oDefault Is Nothing AndAlso oDefault.Bold)
        oFont.Italic = oIni.LoadData(SECTION_CHART, sItem & "_FontItalic", Not oDefault Is Nothing AndAlso oDefault.Italic)
        Return oFont
    End Function

    ''' <summary>Writes the template back into its own table.</summary>
    Public Sub Save()
        ' On an unbound template this does nothing, and mbDirty keeps its value.
        If moIni Is Nothing Then Exit Sub
        SaveEx(moIni)
        ' Cleared only after SaveEx returns; if SaveEx throws, the template stays marked as
        ' changed.
        mbDirty = False
    End Sub

    ''' <summary>Writes the template into another file and table, which then becomes its own (a named template, no chart's custom one).</summary>
    Public Sub SaveAs(ByVal sPath As String, ByVal sTable As String)
        ' The name comes from the file, for example a path ending in Blue.vtd gives Blue, and the
        ' template stops being a custom one before it is written.
        mbCustom = False
        msPath = sPath
        msTable = sTable
        msName = System.IO.Path.GetFileNameWithoutExtension(sPath)
        ' The new CIni replaces the old binding, so later Save and Reset calls use this file and
        ' table.
        moIni = New CIni(sPath, sTable)
        Save()
    End Sub

    ''' <summary>Writes every setting and plot of the template into an ini.</summary>
    Public Sub SaveEx(ByVal oIni As CIni)
        ' Must stay key for key in step with Load: a key written here but spelled differently
        ' there comes back as the default on the next load.
        With oIni
            .SaveData(SECTION_CHART, "ChartType", CInt(mnChartType))
            .SaveData(SECTION_CHART, "ColorScheme", CInt(mnColorScheme))
            ' CIni's font overload writes the _FontName, _FontHeight, _FontBold and _FontItalic
            ' keys that LoadFont reads back.
            .SaveData(SECTION_CHART, "Font", moFont)
            .SaveData(SECTION_CHART, "ChevronFont", moChevronFont)
            .SaveData(SECTION_CHART, "ColorBackground", mnColorBackground)
            .SaveData(SECTION_CHART, "ColorTitle", mnColorTitle)
            .SaveData(SECTION_CHART, "ColorText", mnColorText)
            .SaveData(SECTION_CHART, "ColorDivider", mnColorDivider)
            .SaveData(SECTION_CHART, "ColorGrid", mnColorGrid)
            .SaveData(SECTION_CHART, "ColorPriceBarEdgeUp", mnColorPriceBarEdgeUp)
            .SaveData(SECTION_CHART, "ColorPriceBarEdgeDown", mnColorPriceBarEdgeDown)
            .SaveData(SECTION_CHART, "ColorPriceUpBar", mnColorPriceUpBar)
            .SaveData(SECTION_CHART, "ColorPriceDownBar", mnColorPriceDownBar)
            .SaveData(SECTION_CHART, "MultiColorPriceBarEdgeUp", mnMultiColorPriceBarEdgeUp)
            .SaveData(SECTION_CHART, "MultiColorPriceBarEdgeDown", mnMultiColorPriceBarEdgeDown)
            .SaveData(SECTION_CHART, "MultiColorPriceUpBar", mnMultiColorPriceUpBar)
            .SaveData(SECTION_CHART, "MultiColorPriceDownBar", mnMultiColorPriceDownBar)
            .SaveData(SECTION_CHART, "ColorVolumeUp", mnColorVolumeUp)
            .SaveData(SECTION_CHART, "ColorVolumeDown", mnColorVolumeDown)
            .SaveData(SECTION_CHART, "ColorDataValuesBackground", mnColorDataValuesBackground)
            .SaveData(SECTION_CHART, "ColorDataValuesText", mnColorDataValuesText)
            .SaveData(SECTION_CHART, "ColorRTStatsBackground", mnColorRTStatsBackground)
            .SaveData(SECTION_CHART, "ColorRTStatsText", mnColorRTStatsText)
            .SaveData(SECTION_CHART, "ColorBTMarks", mnColorBTMarks)
            .SaveData(SECTION_CHART, "ColorLongSignal", mnColorLongSignal)
            .SaveData(SECTION_CHART, "ColorShortSignal", mnColorShortSignal)
            .SaveData(SECTION_CHART, "ColorTPMarkersStrategies", mnColorTPMarkersStrategies)
            .SaveData(SECTION_CHART, "ColorTPMarkersBrokerage", mnColorTPMarkersBrokerage)
            .SaveData(SECTION_CHART, "ColorGainCurve", mnColorGainCurve)
            .SaveData(SECTION_CHART, "ColorLossCurve", mnColorLossCurve)
            .SaveData(SECTION_CHART, "ColorBreakevenCurve", mnColorBreakevenCurve)
            .SaveData(SECTION_CHART, "ShowGrid", mbShowGrid)
            .SaveData(SECTION_CHART, "MarkBacktest", mbMarkBacktest)
            .SaveData(SECTION_CHART, "MarkForwardTest", mbMarkForwardTest)
            .SaveData(SECTION_CHART, "MarkEarnings", mbMarkEarnings)
            .SaveData(SECTION_CHART, "ShowVolume", mbShowVolume)
            .SaveData(SECTION_CHART, "ShowEntryDelays", mbShowEntryDelays)
            .SaveData(SECTION_CHART, "ShowExitDelays", mbShowExitDelays)
            .SaveData(SECTION_CHART, "ShowExitCodes", mbShowExitCodes)
            .SaveData(SECTION_CHART, "PatternPowerToolbar", mbPatternPowerToolbar)
            .SaveData(SECTION_CHART, "Opaqueness", mfOpaqueness)
            .SaveData(SECTION_CHART, "TargetMode", CInt(mnTargetMode))
            For nIndex As Integer = 0 To NUM_RT_FIELDS - 1
                .SaveData(SECTION_CHART, "RTField" & nIndex, manRTFields(nIndex))
            Next
            For nIndex As Integer = 0 To 2
                .SaveData(SECTION_CHART, "Target" & nIndex, mabTargets(nIndex))
                .SaveData(SECTION_CHART, "TargetPercent" & nIndex, mafTargets(nIndex))
            Next
            .SaveData(SECTION_CHART, "TargetMethod", mnTargetMethod)
            .SaveData(SECTION_CHART, "PlotCycleProjection", mbPlotCycleProjection)
            .SaveData(SECTION_CHART, "PlotWithStopLevels", mbPlotWithStopLevels)
            .SaveData(SECTION_CHART, "AllCycles", mbAllCycles)
            .SaveData(SECTION_CHART, "Cycles", mnCycles)
            .SaveData(SECTION_CHART, "ATRPeriods", mnATRPeriods)
            .SaveData(SECTION_CHART, "PivotSensitivity", mfPivotSensitivity)
            .SaveData(SECTION_CHART, "LossNumerator", mnLossNumerator)
            .SaveData(SECTION_CHART, "LossDenominator", mnLossDenominator)
            .SaveData(SECTION_CHART, "ShowTargetCycles", mbShowTargetCycles)
            .SaveData(SECTION_CHART, "ShowTargetProjection", mbShowTargetProjection)
            .SaveData(SECTION_CHART, "ShowTargetRuleOfEights", mbShowTargetRuleOfEights)
            .SaveData(SECTION_CHART, "HorizontalProjection", mnHorizontalProjection)
            .SaveData(SECTION_CHART, "VerticalProjection", mfVerticalProjection)
            .SaveData(SECTION_CHART, "TradeScope", msTradeScope)
            .SaveData(SECTION_CHART, "SymbolTradeScope", mbSymbolTradeScope)
            .SaveData(SECTION_CHART, "TradeScopeLowColor", mnTradeScopeLowColor)
            .SaveData(SECTION_CHART, "TradeScopeMiddleColor", mnTradeScopeMiddleColor)
            .SaveData(SECTION_CHART, "TradeScopeHighColor", mnTradeScopeHighColor)
            .SaveData(SECTION_CHART, "TradeScopeLowColorValue", mfTradeScopeLowColorValue)
            .SaveData(SECTION_CHART, "TradeScopeMiddleColorValue", mfTradeScopeMiddleColorValue)
            .SaveData(SECTION_CHART, "TradeScopeHighColorValue", mfTradeScopeHighColorValue)
            .SaveData(SECTION_CHART, "HorizontalMargin", mnHorizontalMargin)
            .SaveData(SECTION_CHART, "AdjustVerticalScale", mbAdjustVerticalScale)
            .SaveData(SECTION_CHART, "TradeScopePlotHistorical", mbTradeScopePlotHistorical)
            .SaveData(SECTION_CHART, "ShowBidAsk", mbShowBidAsk)
            .SaveData(SECTION_CHART, "LogScale", mbLogScale)
            .SaveData(SECTION_CHART, "ScaleAtLeft", mbScaleAtLeft)
            .SaveData(SECTION_CHART, "DateScalePixelOffset", mnDateScalePixelOffset)
            .SaveData(SECTION_CHART, "SignalsVisible", mbSignalsVisible)
            .SaveData(SECTION_CHART, "PlotVotedSignals", mbPlotVotedSignals)
            .SaveData(SECTION_CHART, "VotedSignalSizeMultiplier", mfVotedSignalSizeMultiplier)
            .SaveData(SECTION_CHART, "ShowStops", mbShowStops)
            .SaveData(SECTION_CHART, "ShowReinforcedSignals", mbShowReinforcedSignals)
            .SaveData(SECTION_PANES, "Price", mfPriceHeight)
            .SaveData(SECTION_PANES, "Volume", mfVolumeHeight)
            ' mafPaneHeights is still Nothing on a template that has never loaded or set pane
            ' heights, and it is written as Count 0.
            Dim nPanes As Integer = If(mafPaneHeights Is Nothing, 0, mafPaneHeights.Length)
            .SaveData(SECTION_PANES, "Count", nPanes)
            For nIndex As Integer = 0 To nPanes - 1
                .SaveData(SECTION_PANES, "Pane" & nIndex, mafPaneHeights(nIndex))
            Next
        End With
        ' Written after the Chart and Panes sections; SavePlots first clears the Plots section.
        SavePlots(oIni)
        SaveFulcrum(oIni)
        moColorChart.Save(oIni)
    End Sub

    ''' <summary>A copy of the template with copies of its plots, saved nowhere yet.</summary>
    Public Function Clone() As CChartTemplate
        ' Copies by writing this template into a CIni created without a path and loading that into
        ' a fresh template, so plottables are recreated from their ProgIDs and are not shared.
        Dim oClone As New CChartTemplate
        Dim oIni As New CIni
        SaveEx(oIni)
        ' Because it goes through LoadPlots, the copy leaves out any plot whose ProgID creates no
        ' plottable and keeps entries that have no ProgID as type-only entries.
        oClone.Load(oIni)
        ' Name, path, table and the custom and strategy flags are not in the ini, so they are
        ' copied by hand. moIni stays Nothing, so Save on the clone does nothing until SaveAs
        ' binds it.
        oClone.msName = msName
        oClone.msPath = msPath
        oClone.msTable = msTable
        oClone.mbCustom = mbCustom
        oClone.mbStrategyTemplate = mbStrategyTemplate
        Return oClone
    End Function

    ''' <summary>The template as it was last saved.</summary>
    Public Sub Reset()
        ' Reloads over the current fields, so any key missing from the stored table keeps its
        ' in-memory value rather than a default; plots, fulcrum lines and colour chart are rebuilt
        ' from the table.
        If moIni Is Nothing Then Exit Sub
        Load(moIni)
        mbDirty = False
    End Sub

    ''' <summary>The template becomes the chart's own (custom) copy, shown as "(custom)".</summary>
    Public Sub SetToCustom()
        ' Path, table and moIni are left as they were, so a later Save still writes to the table
        ' the template was read from; mbDirty is not changed.
        mbCustom = True
        msName = "Custom"
    End Sub

    ''' <summary>Every chart of the template applies it again and redraws.</summary>
    Public Sub Refresh()
        ' Passing True asks each handling chart to redraw; handlers run one after another before
        ' Refresh returns.
        RaiseEvent Apply(True)
    End Sub

    ''' <summary>
    ''' Has the same effect as Refresh.
    ''' </summary>
    Private Sub DisplayStops()
        RaiseEvent Apply(True)
    End Sub

    ''' <summary>
    ''' Has the same effect as Refresh.
    ''' </summary>
    Private Sub DisplayVotedSignals()
        RaiseEvent Apply(True)
    End Sub

    ''' <summary>The template's scripts (its colour chart rules) copied under another template's name.</summary>
    Public Sub SaveScripts(ByVal sTemplateName As String)
        ' Passes both the current template name and the new one to the colour chart, which does
        ' the copying.
        moColorChart.SaveScripts(msName, sTemplateName)
    End Sub

    ''' <summary>
    ''' Disposes only the plot collection and drops the ini; after that, Save and Reset do nothing,
    ''' while moIniOrNew would create a new ini without a path.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moPlots.Dispose()
        moIni = Nothing
    End Sub
#End Region

#Region "Plots"
    ''' <summary>Copies of the template's plots into a collection.</summary>
    Public Sub GetPlots(ByVal oPlots As CPlotTemplateCollectionCore)
        ' Adds clones to whatever oPlots already holds without clearing it, so calling this twice
        ' on the same collection lists each plot twice.
        For nIndex As Integer = 0 To moPlots.Count - 1
            Dim oPlotTemplate As CPlotTemplate = moPlots.Item(nIndex)
            oPlots.Add(CType(oPlotTemplate.Clone(), CPlotTemplate))
        Next
    End Sub

    ''' <summary>The template's plots become copies of those of a collection.</summary>
    Public Sub SetPlots(ByVal oPlots As CPlotTemplateCollectionCore)
        ' A new collection is built, so the caller's collection and its items stay separate from
        ' the template; mbDirty is set even when the plots are the same.
        moPlots = New CPlotTemplateCollectionCore
        For nIndex As Integer = 0 To oPlots.Count - 1
            moPlots.Add(CType(oPlots.Item(nIndex).Clone(), CPlotTemplate))
        Next
        mbDirty = True
    End Sub

    ''' <summary>Takes a chart's plot out of the template (bRemoved tells whether it stood in it).</summary>
    Public Sub RemovePlot(ByVal oPlot As IOTSystemPlotEx, ByRef bRemoved As Boolean)
        ' A plot matches on ProgID (ignoring case) and plot type, and also on plottable CompareTo
        ' unless either side has no plottable.
        bRemoved = False
        For nIndex As Integer = 0 To moPlots.Count - 1
            Dim oPlotTemplate As CPlotTemplate = moPlots.Item(nIndex)
            If String.Compare(oPlotTemplate.ProgID, oPlot.ProgID, True) = 0 AndAlso oPlotTemplate.Type = oPlot.PlotType AndAlso _
               (oPlot.GetChild Is Nothing OrElse oPlotTemplate.Plottable Is Nothing OrElse oPlotTemplate.Plottable.CompareTo(CType(oPlot.GetChild, IZalviRo)) = 0) Then
                ' Only the first match is removed; the loop exits at once because removing shifts
                ' the later indexes. For example, two entries with the same ProgID and type,
                ' checked against a plot with no child, lose only the first.
                moPlots.Remove(nIndex)
                bRemoved = True
                mbDirty = True
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Records the pane a plot of the template stands in.</summary>
    Public Sub UpdatePlotArea(ByVal sProgID As String, ByVal nSubProgID As Integer, ByVal nPlotArea As enuPCDChartZone)
        ' Unlike RemovePlot, every entry with this ProgID and SubProgID is updated, and mbDirty is
        ' set only when an area actually changes.
        For nIndex As Integer = 0 To moPlots.Count - 1
            Dim oPlotTemplate As CPlotTemplate = moPlots.Item(nIndex)
            If String.Compare(oPlotTemplate.ProgID, sProgID, True) = 0 AndAlso oPlotTemplate.SubProgId = nSubProgID AndAlso oPlotTemplate.PlotArea <> nPlotArea Then
                oPlotTemplate.PlotArea = nPlotArea
                mbDirty = True
            End If
        Next
    End Sub

    ''' <summary>A plot's edited plottable replaces the template's copy of the same plot.</summary>
    Public Sub UpdateTemplate(ByVal oPlottable As IZalviRo)
        ' Updates every entry whose plottable CompareTo reports as equal. An entry already holding
        ' this very object is skipped, and the others get a new copy, so the template does not
        ' keep the instance it was given.
        If oPlottable Is Nothing Then Exit Sub
        For nIndex As Integer = 0 To moPlots.Count - 1
            Dim oPlotTemplate As CPlotTemplate = moPlots.Item(nIndex)
            If Not oPlotTemplate.Plottable Is Nothing AndAlso Not oPlotTemplate.Plottable Is oPlottable AndAlso oPlotTemplate.Plottable.CompareTo(oPlottable) = 0 Then
                oPlotTemplate.Plottable = CType(ClonePlottable(oPlottable, oPlotTemplate.ProgID), IZalviRo)
                mbDirty = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' A new plottable of a ProgID with the parameters and line styles of another one (Nothing
    ''' when the ProgID makes no plottable).
    ''' </summary>
    Public Shared Function ClonePlottable(ByVal oPlottable As Object, ByVal sProgID As String) As CPlottableBase
        ' Returns Nothing in two cases: when the object is not a CPlottableBase, and when
        ' CreatePlottableObject makes nothing for the ProgID.
        Dim oSource As CPlottableBase = TryCast(oPlottable, CPlottableBase)
        Dim oClone As CPlottableBase
        If oSource Is Nothing Then Return Nothing
        oClone = VTVotingEngine110.CVotingEngineLib.CreatePlottableObject(sProgID)
        If oClone Is Nothing Then Return Nothing
        CopyPlottable(oSource, oClone)
        Return oClone
    End Function

    Private Shared Sub CopyPlottable(ByVal oFrom As CPlottableBase, ByVal oTo As CPlottableBase)
        ' Copies only the parameters and lines both sides have. For example, 5 source parameters
        ' into a plottable with 3 copy indexes 0 to 2; string parameters also copy their text.
        For nParam As Integer = 0 To Math.Min(oFrom.NumParameters, oTo.NumParameters) - 1
            oTo.ParameterValue(nParam) = oFrom.ParameterValue(nParam)
            If oFrom.ParameterType(nParam) = enuParamType.enuParamTypeString Then oTo.ParameterValueString(nParam) = oFrom.ParameterValueString(nParam)
        Next
        For nLine As Integer = 0 To Math.Min(oFrom.NumLines, oTo.NumLines) - 1
            oTo.LineColor(nLine) = oFrom.LineColor(nLine)
            oTo.LineStyle(nLine) = oFrom.LineStyle(nLine)
            oTo.LineWidth(nLine) = oFrom.LineWidth(nLine)
        Next
        ' Heatmap and cloud are only switched on, never off, which fits a target freshly made by
        ' CreatePlottableObject.
        If oFrom.Heatmap Then oTo.MakeHeatmap()
        If oFrom.Cloud Then oTo.MakeCloud()
    End Sub

    ''' <summary>A plottable takes the line styles the template keeps for its kind (a stop).</summary>
    Public Sub LoadPlottable(ByVal oPlottable As CPlottableBase)
        ' Reads the section named Plottable followed by the plottable's name, using moIniOrNew, so
        ' it also works on a template with no file; a missing key keeps the plottable's current
        ' line setting.
        Dim sSection As String = "Plottable " & oPlottable.Name
        For nLine As Integer = 0 To oPlottable.NumLines - 1
            ' Colours are stored as Win32 integers and converted back to Color when read.
            oPlottable.LineColor(nLine) = Drawing.ColorTranslator.FromWin32(moIniOrNew.LoadData(sSection, "LineColor" & nLine, Drawing.ColorTranslator.ToWin32(oPlottable.LineColor(nLine))))
            oPlottable.LineStyle(nLine) = CType(moIniOrNew.LoadData(sSection, "LineStyle" & nLine, CInt(oPlottable.LineStyle(nLine))), enuLineStyle)
            oPlottable.LineWidth(nLine) = moIniOrNew.LoadData(sSection, "LineWidth" & nLine, oPlottable.LineWidth(nLine))
        Next
    End Sub

    ''' <summary>Keeps a plottable's line styles in the template for its kind.</summary>
    Public Sub SavePlottable(ByVal oPlottable As CPlottableBase, ByVal bParameters As Boolean, ByVal bLineStyles As Boolean)
        ' Parameters and line styles are written on their own flags to the same section
        ' LoadPlottable reads, and LoadPlottable reads only the line keys back. mbDirty is set
        ' even when both flags are False.
        Dim sSection As String = "Plottable " & oPlottable.Name
        If bParameters Then
            For nParam As Integer = 0 To oPlottable.NumParameters - 1
                moIniOrNew.SaveData(sSection, "Param" & nParam, oPlottable.ParameterValue(nParam))
            Next
        End If
        If bLineStyles Then
            For nLine As Integer = 0 To oPlottable.NumLines - 1
                moIniOrNew.SaveData(sSection, "LineColor" & nLine, Drawing.ColorTranslator.ToWin32(oPlottable.LineColor(nLine)))
                moIniOrNew.SaveData(sSection, "LineStyle" & nLine, CInt(oPlottable.LineStyle(nLine)))
                moIniOrNew.SaveData(sSection, "LineWidth" & nLine, CInt(oPlottable.LineWidth(nLine)))
            Next
        End If
        ' SaveEx does not delete these Plottable sections, so they stay in the table across later
        ' saves.
        mbDirty = True
    End Sub

    ''' <summary>
    ''' Creates an ini without a path on first use. From then on, Save no longer exits early and
    ''' writes into that ini.
    ''' </summary>
    Private ReadOnly Property moIniOrNew() As CIni
        Get
            If moIni Is Nothing Then moIni = New CIni
            Return moIni
        End Get
    End Property

    ''' <summary>
    ''' With no stored fulcrum lines, three default lines are created once and kept, without marking
    ''' the template dirty; the caller always receives a copy of the array, not the template's own.
    ''' </summary>
    Public Sub LoadFulcrumPlotInfo(ByRef atFulcrumInfo() As CPlottableBase.TypeFulcrumPlotInfo)
        If matFulcrumInfo Is Nothing Then
            ReDim matFulcrumInfo(2)
            Dim asNames() As String = New String() {"Fulcrum", "Upper Band", "Lower Band"}
            For nIndex As Integer = 0 To 2
                matFulcrumInfo(nIndex).sName = asNames(nIndex)
                matFulcrumInfo(nIndex).nColor = &HFF0000
                matFulcrumInfo(nIndex).nWidth = 1
                matFulcrumInfo(nIndex).nStyle = enuLineStyle.enuLineStyleSolid
            Next
        End If
        atFulcrumInfo = CType(matFulcrumInfo.Clone(), CPlottableBase.TypeFulcrumPlotInfo())
    End Sub

    Public Sub SaveFulcrumPlotInfo(ByVal atFulcrumInfo() As CPlottableBase.TypeFulcrumPlotInfo)
        ' atFulcrumInfo must not be Nothing, because Clone is called on it directly; the template
        ' keeps a copy, not the caller's array.
        matFulcrumInfo = CType(atFulcrumInfo.Clone(), CPlottableBase.TypeFulcrumPlotInfo())
        mbDirty = True
    End Sub

    ''' <summary>The line settings of the template, through which a strategy's stops are drawn.</summary>
    Public Function GetDisplaySettings() As INSDisplaySettings
        ' Builds a new settings object on each call over the template's ini, creating that ini if
        ' needed.
        Return New CNSDisplaySettings(moIniOrNew)
    End Function

    ''' <summary>The share of the chart's height of the price, the volume and each pane.</summary>
    Public Sub SetPaneHeights(ByVal fVolumeHeight As Single, ByVal fPriceHeight As Single, ByVal nNumPanes As Integer, ByVal afPaneHeights() As Single)
        mfVolumeHeight = fVolumeHeight
        mfPriceHeight = fPriceHeight
        ' The new array has nNumPanes slots and copies only as many heights as both sides have.
        ' For example, 3 panes with a 2-element array leave the third height at 0; 0 panes give an
        ' empty array.
        ReDim mafPaneHeights(nNumPanes - 1)
        For nIndex As Integer = 0 To Math.Min(nNumPanes, afPaneHeights.Length) - 1
            mafPaneHeights(nIndex) = afPaneHeights(nIndex)
        Next
        mbDirty = True
    End Sub

    Private Sub LoadPlots(ByVal oIni As CIni)
        ' A missing Count gives 0 plots; the collection is replaced even then.
        Dim nCount As Integer = oIni.LoadData(SECTION_PLOTS, "Count", 0)
        moPlots = New CPlotTemplateCollectionCore
        For nIndex As Integer = 0 To nCount - 1
            Dim sKey As String = "Plot" & nIndex & "."
            Dim sProgID As String = oIni.LoadData(SECTION_PLOTS, sKey & "ProgID", String.Empty)
            Dim nType As enuPlotType = CType(oIni.LoadData(SECTION_PLOTS, sKey & "Type", 0), enuPlotType)
            Dim nArea As enuPCDChartZone = CType(oIni.LoadData(SECTION_PLOTS, sKey & "Area", CInt(enuPCDChartZone.enuChartZonePricePlot)), enuPCDChartZone)
            Dim nSubProgID As Integer = oIni.LoadData(SECTION_PLOTS, sKey & "SubProgID", 0)
            Dim oPlottable As CPlottableBase = Nothing
            ' Three outcomes for each entry: an empty ProgID adds a type-only entry; a ProgID that
            ' creates nothing is skipped; otherwise the plottable is filled and added.
            If sProgID.Length > 0 Then oPlottable = VTVotingEngine110.CVotingEngineLib.CreatePlottableObject(sProgID)
            If oPlottable Is Nothing Then
                ' Skipped entries shift the numbering. For example, Count 3 with an unknown ProgID
                ' for Plot1 loads two plots, which the next save writes as Plot0 and Plot1.
                If sProgID.Length = 0 Then moPlots.Add(nType)
                Continue For
            End If
            For nParam As Integer = 0 To oPlottable.NumParameters - 1
                ' Each stored value defaults to the new plottable's own, so a key missing for one
                ' parameter keeps that parameter's default; string parameters also read their
                ' ParamText key.
                oPlottable.ParameterValue(nParam) = oIni.LoadData(SECTION_PLOTS, sKey & "Param" & nParam, oPlottable.ParameterValue(nParam))
                If oPlottable.ParameterType(nParam) = enuParamType.enuParamTypeString Then oPlottable.ParameterValueString(nParam) = oIni.LoadData(SECTION_PLOTS, sKey & "ParamText" & nParam, oPlottable.ParameterValueString(nParam))
            Next
            For nLine As Integer = 0 To oPlottable.NumLines - 1
                oPlottable.LineColor(nLine) = Drawing.ColorTranslator.FromWin32(oIni.LoadData(SECTION_PLOTS, sKey & "LineColor" & nLine, Drawing.ColorTranslator.ToWin32(oPlottable.LineColor(nLine))))
                oPlottable.LineStyle(nLine) = CType(oIni.LoadData(SECTION_PLOTS, sKey & "LineStyle" & nLine, CInt(oPlottable.LineStyle(nLine))), enuLineStyle)
                oPlottable.LineWidth(nLine) = oIni.LoadData(SECTION_PLOTS, sKey & "LineWidth" & nLine, oPlottable.LineWidth(nLine))
            Next
            ' Only the heatmap state is stored for each plot; the cloud state that CopyPlottable
            ' carries is neither written nor read here.
            If oIni.LoadData(SECTION_PLOTS, sKey & "Heatmap", False) Then oPlottable.MakeHeatmap()
            moPlots.Add(nArea, nType, oPlottable, sProgID, nSubProgID)
        Next
    End Sub

    Private Sub SavePlots(ByVal oIni As CIni)
        ' The section is cleared first so keys from a longer list do not linger. For example,
        ' going from 5 plots to 3 removes Plot3 and Plot4.
        oIni.DeleteSection(SECTION_PLOTS)
        oIni.SaveData(SECTION_PLOTS, "Count", moPlots.Count)
        For nIndex As Integer = 0 To moPlots.Count - 1
            Dim oPlotTemplate As CPlotTemplate = moPlots.Item(nIndex)
            Dim sKey As String = "Plot" & nIndex & "."
            Dim oPlottable As CPlottableBase = TryCast(oPlotTemplate.Plottable, CPlottableBase)
            ' A Nothing ProgID is written as an empty string, which LoadPlots reads back as a
            ' type-only entry.
            oIni.SaveData(SECTION_PLOTS, sKey & "ProgID", If(oPlotTemplate.ProgID, String.Empty))
            oIni.SaveData(SECTION_PLOTS, sKey & "Type", CInt(oPlotTemplate.Type))
            oIni.SaveData(SECTION_PLOTS, sKey & "Area", CInt(oPlotTemplate.PlotArea))
            oIni.SaveData(SECTION_PLOTS, sKey & "SubProgID", oPlotTemplate.SubProgId)
            ' An entry without a CPlottableBase gets only its ProgID, Type, Area and SubProgID
            ' keys.
            If oPlottable Is Nothing Then Continue For
            For nParam As Integer = 0 To oPlottable.NumParameters - 1
                oIni.SaveData(SECTION_PLOTS, sKey & "Param" & nParam, oPlottable.ParameterValue(nParam))
                If oPlottable.ParameterType(nParam) = enuParamType.enuParamTypeString Then oIni.SaveData(SECTION_PLOTS, sKey & "ParamText" & nParam, If(oPlottable.ParameterValueString(nParam), String.Empty))
            Next
            For nLine As Integer = 0 To oPlottable.NumLines - 1
                oIni.SaveData(SECTION_PLOTS, sKey & "LineColor" & nLine, Drawing.ColorTranslator.ToWin32(oPlottable.LineColor(nLine)))
                oIni.SaveData(SECTION_PLOTS, sKey & "LineStyle" & nLine, CInt(oPlottable.LineStyle(nLine)))
                oIni.SaveData(SECTION_PLOTS, sKey & "LineWidth" & nLine, CInt(oPlottable.LineWidth(nLine)))
            Next
            oIni.SaveData(SECTION_PLOTS, sKey & "Heatmap", oPlottable.Heatmap)
        Next
    End Sub

    Private Sub LoadFulcrum(ByVal oIni As CIni)
        ' Count 0 or a missing Count sets matFulcrumInfo to Nothing rather than an empty array, so
        ' LoadFulcrumPlotInfo falls back to its defaults.
        Dim nCount As Integer = oIni.LoadData(SECTION_FULCRUM, "Count", 0)
        If nCount = 0 Then
            matFulcrumInfo = Nothing
            Exit Sub
        End If
        ReDim matFulcrumInfo(nCount - 1)
        For nIndex As Integer = 0 To nCount - 1
            matFulcrumInfo(nIndex).sName = oIni.LoadData(SECTION_FULCRUM, "Name" & nIndex, String.Empty)
            matFulcrumInfo(nIndex).nColor = oIni.LoadData(SECTION_FULCRUM, "Color" & nIndex, 0)
            matFulcrumInfo(nIndex).nWidth = oIni.LoadData(SECTION_FULCRUM, "Width" & nIndex, CShort(1))
            matFulcrumInfo(nIndex).nStyle = CType(oIni.LoadData(SECTION_FULCRUM, "Style" & nIndex, 0), enuLineStyle)
        Next
    End Sub

    Private Sub SaveFulcrum(ByVal oIni As CIni)
        ' The Fulcrum section is not cleared first; keys beyond the new Count stay in the table,
        ' but LoadFulcrum reads only up to Count.
        Dim nCount As Integer = If(matFulcrumInfo Is Nothing, 0, matFulcrumInfo.Length)
        oIni.SaveData(SECTION_FULCRUM, "Count", nCount)
        For nIndex As Integer = 0 To nCount - 1
            oIni.SaveData(SECTION_FULCRUM, "Name" & nIndex, If(matFulcrumInfo(nIndex).sName, String.Empty))
            oIni.SaveData(SECTION_FULCRUM, "Color" & nIndex, matFulcrumInfo(nIndex).nColor)
            oIni.SaveData(SECTION_FULCRUM, "Width" & nIndex, CInt(matFulcrumInfo(nIndex).nWidth))
            oIni.SaveData(SECTION_FULCRUM, "Style" & nIndex, CInt(matFulcrumInfo(nIndex).nStyle))
        Next
    End Sub
#End Region

#Region "Colour charts"
    ''' <summary>
    ''' Gives the template's own colour chart, so changes made through it raise the events this
    ''' class handles.
    ''' </summary>
    Public ReadOnly Property ColorChart() As CColorChart
        Get
            Return moColorChart
        End Get
    End Property

    ''' <summary>
    ''' Goes through the default indexed member of CColorChart for one pane.
    ''' </summary>
    Public ReadOnly Property ColorChart(ByVal nPaneIndex As Integer) As CColorPane
        Get
            Return moColorChart(nPaneIndex)
        End Get
    End Property

    ''' <summary>
    ''' Any PaneAdded event the colour chart raises is handled in this class by setting mbDirty.
    ''' </summary>
    Public Sub AddColorChartPane(ByVal nChartZone As enuPCDChartZone)
        moColorChart.AddPane(nChartZone)
    End Sub

    ''' <summary>
    ''' Any PaneDeleted event the colour chart raises is handled in this class by setting mbDirty.
    ''' </summary>
    Public Sub RemoveColorChartPane(ByVal nChartZone As enuPCDChartZone)
        moColorChart.RemovePane(nChartZone)
    End Sub

    ''' <summary>
    ''' The colour of each bar from the first to the last record of an area of a pane, from the
    ''' rules of the template's colour chart (0 where no rule holds). False when the area has no
    ''' rule.
    ''' </summary>
    Public Function GetColorArray(ByVal oDP As COTDPBase, ByVal nChartZone As enuPCDChartZone, ByVal sArea As String, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef anColor() As Integer) As Boolean Implements IChartTemplate.GetColorArray
        ' Passes the template's current name along with the data, zone, area and record range.
        Return moColorChart.GetColorArray(msName, oDP, nChartZone, sArea, nStartRec, nEndRec, anColor)
    End Function
#End Region

#Region "Properties"
    Public Property Name() As String
        Get
            Return msName
        End Get
        Set(ByVal sName As String)
            ' Does not mark the template dirty; the new name also changes VBAScriptNotifyName.
            msName = sName
        End Set
    End Property

    Public ReadOnly Property Path() As String
        Get
            Return msPath
        End Get
    End Property

    Public ReadOnly Property ID() As String
        Get
            Return msID
        End Get
    End Property

    Public ReadOnly Property Custom() As Boolean
        Get
            Return mbCustom
        End Get
    End Property

    ''' <summary>
    ''' Kept only in memory and in Clone; it is neither saved nor loaded.
    ''' </summary>
    Public Property StrategyTemplate() As Boolean
        Get
            Return mbStrategyTemplate
        End Get
        Set(ByVal bStrategyTemplate As Boolean)
            mbStrategyTemplate = bStrategyTemplate
        End Set
    End Property

    Public ReadOnly Property Dirty() As Boolean
        Get
            Return mbDirty
        End Get
    End Property

    Public Property ChartType() As enuChartType
        Get
            Return mnChartType
        End Get
        Set(ByVal nValue As enuChartType)
            ' Setting the current value leaves mbDirty as it was. Once a change has set it,
            ' setting the original value back does not clear it.
            mbDirty = mbDirty Or (nValue <> mnChartType)
            mnChartType = nValue
        End Set
    End Property

    Public Property ColorScheme() As enuChartColorScheme
        Get
            Return mnColorScheme
        End Get
        Set(ByVal nValue As enuChartColorScheme)
            mbDirty = mbDirty Or (nValue <> mnColorScheme)
            mnColorScheme = nValue
        End Set
    End Property

    Public Property Font() As stdole.Font
        Get
            Return moFont
        End Get
        Set(ByVal oFont As stdole.Font)
            ' Always marks the template dirty and keeps the caller's font object itself. Changes
            ' made later to that object reach the template without setting mbDirty.
            moFont = oFont
            mbDirty = True
        End Set
    End Property

    Public Property ChevronFont() As stdole.Font
        Get
            Return moChevronFont
        End Get
        Set(ByVal oFont As stdole.Font)
            moChevronFont = oFont
            mbDirty = True
        End Set
    End Property

    ''' <summary>The real-time statistic shown in each of the 14 fields (-1 for none).</summary>
    Public Property RTField(ByVal nIndex As Integer) As Integer
        Get
            ' Valid indexes are 0 to NUM_RT_FIELDS - 1; any other index throws.
            Return manRTFields(nIndex)
        End Get
        Set(ByVal nField As Integer)
            mbDirty = mbDirty Or (nField <> manRTFields(nIndex))
            manRTFields(nIndex) = nField
        End Set
    End Property

    ''' <summary>The statistics shown, in field order, without the empty fields.</summary>
    Public ReadOnly Property RTFields() As Integer()
        Get
            ' Keeps every slot with a value of 0 or more, in order. For example, slots 5, -1, 2
            ' and the rest -1 give {5, 2}; all -1 gives an empty array.
            Dim colFields As New List(Of Integer)
            For Each nField As Integer In manRTFields
                If nField >= 0 Then colFields.Add(nField)
            Next
            Return colFields.ToArray()
        End Get
    End Property

    Public Property Target(ByVal nIndex As Integer) As Boolean
        Get
            ' Valid indexes are 0 to 2, matching the three targets that PlotTargets passes.
            Return mabTargets(nIndex)
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mabTargets(nIndex))
            mabTargets(nIndex) = bValue
        End Set
    End Property

    Public Property TargetPercent(ByVal nIndex As Integer) As Single
        Get
            Return mafTargets(nIndex)
        End Get
        Set(ByVal fValue As Single)
            ' Single values are compared exactly, so any difference at all marks the template as
            ' changed.
            mbDirty = mbDirty Or (fValue <> mafTargets(nIndex))
            mafTargets(nIndex) = fValue
        End Set
    End Property

    ''' <summary>
    ''' Each colour property below follows the same rule: an integer colour, with mbDirty raised
    ''' only when the value differs.
    ''' </summary>
    Public Property ColorBackground() As Integer
        Get
            Return mnColorBackground
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorBackground)
            mnColorBackground = nValue
        End Set
    End Property
    Public Property ColorTitle() As Integer
        Get
            Return mnColorTitle
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorTitle)
            mnColorTitle = nValue
        End Set
    End Property
    Public Property ColorText() As Integer
        Get
            Return mnColorText
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorText)
            mnColorText = nValue
        End Set
    End Property
    Public Property ColorDivider() As Integer
        Get
            Return mnColorDivider
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorDivider)
            mnColorDivider = nValue
        End Set
    End Property
    Public Property ColorGrid() As Integer
        Get
            Return mnColorGrid
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorGrid)
            mnColorGrid = nValue
        End Set
    End Property
    Public Property ColorPriceBarEdgeUp() As Integer
        Get
            Return mnColorPriceBarEdgeUp
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorPriceBarEdgeUp)
            mnColorPriceBarEdgeUp = nValue
        End Set
    End Property
    Public Property ColorPriceBarEdgeDown() As Integer
        Get
            Return mnColorPriceBarEdgeDown
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorPriceBarEdgeDown)
            mnColorPriceBarEdgeDown = nValue
        End Set
    End Property
    Public Property ColorPriceUpBar() As Integer
        Get
            Return mnColorPriceUpBar
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorPriceUpBar)
            mnColorPriceUpBar = nValue
        End Set
    End Property
    Public Property ColorPriceDownBar() As Integer
        Get
            Return mnColorPriceDownBar
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorPriceDownBar)
            mnColorPriceDownBar = nValue
        End Set
    End Property
    Public Property MultiColorPriceBarEdgeUp() As Integer
        Get
            Return mnMultiColorPriceBarEdgeUp
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnMultiColorPriceBarEdgeUp)
            mnMultiColorPriceBarEdgeUp = nValue
        End Set
    End Property
    Public Property MultiColorPriceBarEdgeDown() As Integer
        Get
            Return mnMultiColorPriceBarEdgeDown
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnMultiColorPriceBarEdgeDown)
            mnMultiColorPriceBarEdgeDown = nValue
        End Set
    End Property
    Public Property MultiColorPriceUpBar() As Integer
        Get
            Return mnMultiColorPriceUpBar
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnMultiColorPriceUpBar)
            mnMultiColorPriceUpBar = nValue
        End Set
    End Property
    Public Property MultiColorPriceDownBar() As Integer
        Get
            Return mnMultiColorPriceDownBar
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnMultiColorPriceDownBar)
            mnMultiColorPriceDownBar = nValue
        End Set
    End Property
    Public Property ColorVolumeUp() As Integer
        Get
            Return mnColorVolumeUp
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorVolumeUp)
            mnColorVolumeUp = nValue
        End Set
    End Property
    Public Property ColorVolumeDown() As Integer
        Get
            Return mnColorVolumeDown
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorVolumeDown)
            mnColorVolumeDown = nValue
        End Set
    End Property
    Public Property ColorDataValuesBackground() As Integer
        Get
            Return mnColorDataValuesBackground
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorDataValuesBackground)
            mnColorDataValuesBackground = nValue
        End Set
    End Property
    Public Property ColorDataValuesText() As Integer
        Get
            Return mnColorDataValuesText
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorDataValuesText)
            mnColorDataValuesText = nValue
        End Set
    End Property
    Public Property ColorRTStatsBackground() As Integer
        Get
            Return mnColorRTStatsBackground
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorRTStatsBackground)
            mnColorRTStatsBackground = nValue
        End Set
    End Property
    Public Property ColorRTStatsText() As Integer
        Get
            Return mnColorRTStatsText
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorRTStatsText)
            mnColorRTStatsText = nValue
        End Set
    End Property
    Public Property ColorBTMarks() As Integer
        Get
            Return mnColorBTMarks
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorBTMarks)
            mnColorBTMarks = nValue
        End Set
    End Property
    Public Property ColorLongSignal() As Integer
        Get
            Return mnColorLongSignal
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorLongSignal)
            mnColorLongSignal = nValue
        End Set
    End Property
    Public Property ColorShortSignal() As Integer
        Get
            Return mnColorShortSignal
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorShortSignal)
            mnColorShortSignal = nValue
        End Set
    End Property
    Public Property ColorTPMarkersStrategies() As Integer
        Get
            Return mnColorTPMarkersStrategies
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorTPMarkersStrategies)
            mnColorTPMarkersStrategies = nValue
        End Set
    End Property
    Public Property ColorTPMarkersBrokerage() As Integer
        Get
            Return mnColorTPMarkersBrokerage
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorTPMarkersBrokerage)
            mnColorTPMarkersBrokerage = nValue
        End Set
    End Property
    Public Property ColorGainCurve() As Integer
        Get
            Return mnColorGainCurve
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorGainCurve)
            mnColorGainCurve = nValue
        End Set
    End Property
    Public Property ColorLossCurve() As Integer
        Get
            Return mnColorLossCurve
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorLossCurve)
            mnColorLossCurve = nValue
        End Set
    End Property
    Public Property ColorBreakevenCurve() As Integer
        Get
            Return mnColorBreakevenCurve
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnColorBreakevenCurve)
            mnColorBreakevenCurve = nValue
        End Set
    End Property
    Public Property ShowGrid() As Boolean
        Get
            Return mbShowGrid
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbShowGrid)
            mbShowGrid = bValue
        End Set
    End Property
    Public Property MarkBacktest() As Boolean
        Get
            Return mbMarkBacktest
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbMarkBacktest)
            mbMarkBacktest = bValue
        End Set
    End Property
    Public Property MarkForwardTest() As Boolean
        Get
            Return mbMarkForwardTest
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbMarkForwardTest)
            mbMarkForwardTest = bValue
        End Set
    End Property
    Public Property MarkEarnings() As Boolean
        Get
            Return mbMarkEarnings
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbMarkEarnings)
            mbMarkEarnings = bValue
        End Set
    End Property
    Public Property ShowVolume() As Boolean
        Get
            Return mbShowVolume
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbShowVolume)
            mbShowVolume = bValue
        End Set
    End Property
    Public Property ShowEntryDelays() As Boolean
        Get
            Return mbShowEntryDelays
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbShowEntryDelays)
            mbShowEntryDelays = bValue
        End Set
    End Property
    Public Property ShowExitDelays() As Boolean
        Get
            Return mbShowExitDelays
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbShowExitDelays)
            mbShowExitDelays = bValue
        End Set
    End Property
    Public Property ShowExitCodes() As Boolean
        Get
            Return mbShowExitCodes
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbShowExitCodes)
            mbShowExitCodes = bValue
        End Set
    End Property
    Public Property PatternPowerToolbar() As Boolean
        Get
            Return mbPatternPowerToolbar
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbPatternPowerToolbar)
            mbPatternPowerToolbar = bValue
        End Set
    End Property
    Public Property Opaqueness() As Single
        Get
            Return mfOpaqueness
        End Get
        Set(ByVal nValue As Single)
            mbDirty = mbDirty Or (nValue <> mfOpaqueness)
            mfOpaqueness = nValue
        End Set
    End Property
    ''' <summary>
    ''' CChart.DrawTargets reads this first; enuNone stops any targets from being drawn.
    ''' </summary>
    Public Property TargetMode() As enuTargetMode
        Get
            Return mnTargetMode
        End Get
        Set(ByVal nValue As enuTargetMode)
            mbDirty = mbDirty Or (nValue <> mnTargetMode)
            mnTargetMode = nValue
        End Set
    End Property
    ''' <summary>
    ''' Passed as the second Dynamic Target parameter right after TargetMode, converted to Single.
    ''' </summary>
    Public Property TargetMethod() As Integer
        Get
            Return mnTargetMethod
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnTargetMethod)
            mnTargetMethod = nValue
        End Set
    End Property
    Public Property PlotCycleProjection() As Boolean
        Get
            Return mbPlotCycleProjection
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbPlotCycleProjection)
            mbPlotCycleProjection = bValue
        End Set
    End Property
    Public Property PlotWithStopLevels() As Boolean
        Get
            Return mbPlotWithStopLevels
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbPlotWithStopLevels)
            mbPlotWithStopLevels = bValue
        End Set
    End Property
    Public Property AllCycles() As Boolean
        Get
            Return mbAllCycles
        End Get
        Set(ByVal bValue As Boolean)
            mbDirty = mbDirty Or (bValue <> mbAllCycles)
            mbAllCycles = bValue
        End Set
    End Property
    Public Property Cycles() As Integer
        Get
            Return mnCycles
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnCycles)
            mnCycles = nValue
        End Set
    End Property
    Public Property ATRPeriods() As Integer
        Get
            Return mnATRPeriods
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnATRPeriods)
            mnATRPeriods = nValue
        End Set
    End Property
    Public Property PivotSensitivity() As Single
        Get
            Return mfPivotSensitivity
        End Get
        Set(ByVal nValue As Single)
            mbDirty = mbDirty Or (nValue <> mfPivotSensitivity)
            mfPivotSensitivity = nValue
        End Set
    End Property
    Public Property LossNumerator() As Integer
        Get
            Return mnLossNumerator
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnLossNumerator)
            mnLossNumerator = nValue
        End Set
    End Property
    Public Property LossDenominator() As Integer
        Get
            Return mnLossDenominator
        End Get
        Set(ByVal nValue As Integer)
            mbDirty = mbDirty Or (nValue <> mnLossDenominator)
            mnLossDenominator = nValue
        End Set
    End Property
#End Region

#Region "IOTVBAScriptNotify: the template's colour chart scripts"
    ''' <summary>
    ''' Implemented privately, so it can be reached only through IOTVBAScriptNotify; it only stores
    ''' and returns the assigned ID.
    ''' </summary>
    Private Property VBAScriptNotifyUniqueID() As Integer Implements IOTVBAScriptNotify.VBAScriptNotifyUniqueID
        Get
            Return mnVBAScriptUniqueID
        End Get
        Set(ByVal nID As Integer)
            mnVBAScriptUniqueID = nID
        End Set
    End Property

    Private ReadOnly Property VBAScriptNotifyName() As String Implements IOTVBAScriptNotify.VBAScriptNotifyName
        Get
            ' Follows the current name, so after SetToCustom it reads Chart Template Custom.
            Return "Chart Template " & msName
        End Get
    End Property

    Private ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority Implements IOTVBAScriptNotify.VBAScriptNotifyPriority
        Get
            Return enumNotifyPriority.enuMedium
        End Get
    End Property

    ''' <summary>New delegates of the colour chart scripts: the rules take them on their next use.</summary>
    Private Sub DelegatesUpdated(ByVal nType As enuVBACompileProject) Implements IOTVBAScriptNotify.DelegatesUpdated
        ' Only these three compile kinds reset the colour chart functions; any other kind is
        ' ignored.
        If nType = enuVBACompileProject.enuCompileColorCharts OrElse nType = enuVBACompileProject.enuCompileAllColorCharts OrElse nType = enuVBACompileProject.enuCompileAll Then
            moColorChart.ResetFunctions()
        End If
    End Sub

    Private Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String) Implements IOTVBAScriptNotify.VBAScriptChanged
        ' Resets on any script change, whatever the arrays hold, and does not redraw.
        moColorChart.ResetFunctions()
    End Sub

    Private Sub VBAScriptChangedFinalCall() Implements IOTVBAScriptNotify.VBAScriptChangedFinalCall
        ' The resets above do not redraw; the template's charts redraw here through Refresh.
        Refresh()
    End Sub

    Private Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String) Implements IOTVBAScriptNotify.VBAScriptDeleted
        ' Resets without redrawing, like VBAScriptChanged.
        moColorChart.ResetFunctions()
    End Sub
#End Region

End Class
