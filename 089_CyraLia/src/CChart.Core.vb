' Keeps the whole state of one chart: panes in matPlotInfo, area scales in matScales, drawings in
' mcolGraphs and plots in three collections. It draws itself onto an IOTPicture through layered
' buffers and takes that picture's mouse and key input through IOTGraph. Through IOTGraphManager,
' plots and drawings attach to it, and through IOTDataNotify and IOTAnalyzeNotify it hears of new
' ticks, bars and analysis. The expected order is New, then Initialize to bind the symbol and
' data, then IOTGraph_Initialize from the picture, which creates the buffers and reloads the
' drawings; Terminate undoes both bindings. Most notifications only set flags such as mbDirtyScale
' and mbNeedToUpdatePlots and call SetDirty, leaving the real work to the next Draw. Drawings that
' persist go through goGraphicalObjects, keyed by symbol, country, exchange and symbol type, which
' both stores them and passes changes to the other charts on that symbol.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports VTGraphs110
Imports VTProcess110

''' <summary>
''' The chart's core: its areas, its state, and the IOTGraph, IOTDataNotify and IOTAnalyzeNotify
''' members through which the drawing surface (CGDIPlus), the data and the analysis drive it.
''' </summary>
Partial Public Class CChart

    ''' <summary>
    ''' Handler signature that carries the chart's new title text; Initialize raises UpdateTitle
    ''' with GetTitle() once a new symbol is bound.
    ''' </summary>
    Public Delegate Sub UpdateTitleEventHandler(ByVal sTitle As String)
    ''' <summary>
    ''' Handler signature for a timeframe, given as the same periodicity and compression pair that
    ''' the notification handlers compare against mnPeriodicity and mnCompression.
    ''' </summary>
    Public Delegate Sub SetTimeframeEventHandler(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

#Region "Chart state"
    Private ma_mlArrayOpen As Integer()
    Private ma_mlArrayStatus As Integer()
    Private ma_mlArrayX As Integer()
    Private malSignalLines As Integer()
    Private malSignalVertices As Integer()
    ''' <summary>
    ''' Filled from the template's RTFields in ApplyTemplate; mnNumRTFields follows its length and
    ''' is 0 when the template gives Nothing.
    ''' </summary>
    Private manRTFields As Integer()
    ''' <summary>
    ''' Holds one entry per chart area, from 0 to enuChartAreaZMax, sized in New; New also gives
    ''' every entry its colPlottable list, so later code can Clear it without a Nothing check.
    ''' </summary>
    Private matPlotInfo As TPlotInfo()
    ''' <summary>
    ''' Read by MouseMove and MouseUp while a new drawing is being placed; MouseUp always clears it
    ''' once it has dealt with the active graph.
    ''' </summary>
    Private mbAddNewGraphStart As Boolean
    Private mbAutoAdjustMargin As Boolean
    Private mbBacktestMarksVisible As Boolean
    Private mbCompactRTStats As Boolean
    Private mbCrosshairs As Boolean
    Private mbCrosshairsPrevVisible As Boolean
    Private mbDebug As Boolean
    Private mbDirty As Boolean
    Private mbDisplayWarningMarks As Boolean
    Private mbEnable3StatesCrosshairs As Boolean
    Private mbExpandedSide As Boolean
    Private mbExpandedTop As Boolean
    Private mbForwardTestMarksVisible As Boolean
    Private mbHasFocus As Boolean
    Private mbHistoryBarVisible As Boolean
    Private mbLockAutoScale As Boolean
    Private mbLockAutoScaleVisible As Boolean
    Private mbLockGroupVisible As Boolean
    Private mbLockLeftDate As Boolean
    Private mbLockLeftDateVisible As Boolean
    Private mbLockSymbol As Boolean
    Private mbLockSymbolVisible As Boolean
    Private mbLockSynchVisible As Boolean
    Private mbLockTimeFrame As Boolean
    Private mbLockTimeframeVisible As Boolean
    Private mbLockTrade As Boolean
    Private mbLockTradeVisible As Boolean
    Private mbLockZoom As Boolean
    Private mbLockZoomVisible As Boolean
    Private mbLogScale As Boolean
    Private mbMarkEarnings As Boolean
    ''' <summary>
    ''' Set by MouseDown. While it is set, MouseMove passes moves to the active graph or treats them
    ''' as a drag, and ResetFlagsMouseDown clears it on release.
    ''' </summary>
    Private mbMouseDown As Boolean
    ''' <summary>
    ''' Set on the first move with the button down that the active graph did not handle; MouseUp
    ''' then skips the crosshair click handling, so a drag is not also taken as a click.
    ''' </summary>
    Private mbMouseDragging As Boolean
    ''' <summary>
    ''' Raised by the bar and data-change notifications; the next Draw calls UpdatePlots, so plot
    ''' recalculation waits for a redraw rather than running on every notification.
    ''' </summary>
    Private mbNeedToUpdatePlots As Boolean
    ''' <summary>
    ''' Reported to the picture as IOTGraph.Dirty; Draw clears it after drawing.
    ''' </summary>
    Private mbRender As Boolean
    Private mbScaleAtLeft As Boolean
    Private mbSettingCrossHairDate As Boolean
    Private mbShortButtons As Boolean
    Private mbShowBidAsk As Boolean
    Private mbShowDateScale As Boolean
    Private mbShowEntryDelays As Boolean
    Private mbShowExitDelays As Boolean
    Private mbShowGrid As Boolean
    Private mbShowReinforcedSignals As Boolean
    Private mbShowVolumeData As Boolean
    Private mbShowPatterns As Boolean
    Private mbSignalsVisible As Boolean
    ''' <summary>
    ''' Set when a press starts resizing panes; MouseUp then writes the new pane heights into the
    ''' template.
    ''' </summary>
    Private mbSizingPanes As Boolean
    Private mbTemplateDropdownVisible As Boolean
    Private mbTitlebarVisible As Boolean
    Private mbVisible As Boolean
    Private mbVolumeVisible As Boolean
    Private mbWasDeleteGraph As Boolean
    Private mbWasRightClicked As Boolean
    Private mbWasSelectedGraph As Boolean
    Private mbWasSelectedPlot As Boolean
    ''' <summary>
    ''' Filter plots keyed by text; TerminatePlots ends and clears them together with the other plot
    ''' collections.
    ''' </summary>
    Private mcolFilterPlots As New SortedList(Of String, IOTSystemPlotEx)
    ''' <summary>
    ''' Holds both user drawings and plots' drawing objects. Initialize and Terminate replace it
    ''' with an empty list, and ReLoadGraphs replaces it with the non-persistent graphs it keeps.
    ''' </summary>
    Private mcolGraphs As New List(Of IOTGraph)
    ''' <summary>
    ''' Plots the chart drew from its template and features, such as patterns. ShowPatterns and
    ''' DeleteSystemPlot remove single entries, and TerminatePlots ends them all.
    ''' </summary>
    Private mcolPlots As New List(Of IOTSystemPlotEx)
    Private mcolPlotsCustomSymbols As New SortedList(Of String, Object)
    Private mcolSwitchDate As New SortedList(Of String, Date)
    ''' <summary>
    ''' Keyed by ProgID &amp; "_" &amp; Name in IOTGraphManager_CreateSystemPlot; a second plot with
    ''' the same key replaces the entry.
    ''' </summary>
    Private mcolSystemPlots As New SortedList(Of String, IOTSystemPlotEx)
    Private mdBacktestEnd As Date
    Private mdBacktestStart As Date
    Private mdForwardTestEnd As Date
    Private mdForwardTestStart As Date
    Private mdHistoryBarDate As Date
    Private mdPatterStartDate As Date
    Private mdPatternBreakDate As Date
    ''' <summary>
    ''' Date of the newest bar, taken as moDP.Date(NumRec - 1) in Initialize and on data
    ''' notifications; NotifyBars leaves it alone while the left date is locked.
    ''' </summary>
    Private mdRightDate As Date
    Private mfAdjustDateOffset As Single
    Private mfAdjustDateOffsetLabmode As Single
    Private mfAdjustDateScale As Single
    Private mfAdjustPriceOffset As Single
    Private mfAdjustPriceScale As Single
    Private mfBottomScopePos As Single
    Private mfChartMaxAbs As Single
    Private mfChartMinAbs As Single
    Private mfCrosshairsPrevX As Single
    Private mfCrosshairsPrevY As Single
    Private mfCrosshairsX As Single
    Private mfCrosshairsY As Single
    Private mfLastBarWidth As Single
    Private mfLeftMargin As Single
    Private mfLeftScopePos As Single
    Private mfMaxPriceScaleWidth As Single
    Private mfMouseDownX As Single
    Private mfMouseDownY As Single
    Private mfMouseX As Single
    Private mfMouseY As Single
    Private mfNormalHeight As Single
    Private mfNormalWidth As Single
    Private mfNormalX As Single
    Private mfNormalY As Single
    Private mfRightMargin As Single
    Private mfRightScopePos As Single
    Private mfSavedOnePixelSizeDW As Single
    Private mfTopScopePos As Single
    Private mfTotalUsableHeight As Single
    Private mfVolumeMaxAbs As Single
    ''' <summary>
    ''' Buffer handles returned by CreateBuffers; a handle of 0 means the buffer was never created,
    ''' and DestroyBuffers skips it.
    ''' </summary>
    Private mlBackBuffer As Integer
    Private mlBarBuffer As Integer
    Private mlBarBuffer2 As Integer
    Private mlBarScale As Integer
    Private mlBidAskBuffer As Integer
    Private mlChartHandle As Integer
    Private mlColorBTMarks As Integer
    Private mlColorBackground As Integer
    Private mlColorCrossHairs As Integer
    Private mlColorDataValuesBackground As Integer
    Private mlColorDataValuesText As Integer
    Private mlColorDivider As Integer
    Private mlColorGrid As Integer
    Private mlColorHistoryMarker As Integer
    Private mlColorPriceBarEdgeDown As Integer
    Private mlColorPriceBarEdgeUp As Integer
    Private mlColorPriceDownBar As Integer
    Private mlColorPriceUpBar As Integer
    Private mlColorRTStatsBackground As Integer
    Private mlColorRTStatsText As Integer
    Private mlColorText As Integer
    Private mlColorTitle As Integer
    Private mlColorVolumeDown As Integer
    Private mlColorVolumeUp As Integer
    Private mlDataValuesBuffer As Integer
    Private mlEarningsBuffer As Integer
    Private mlFibonacciBuffer As Integer
    Private mlFrontBuffer As Integer
    Private mlGraphBuffer As Integer
    ''' <summary>
    ''' Area of the active graph while MouseMove feeds it moves.
    ''' </summary>
    Private mlGraphScale As enuChartArea
    Private mlInformationLinkBuffer As Integer
    Private mlLONGCOLOR As Integer
    Private mlLocksBuffer As Integer
    Private mlMultiColorPriceBarEdgeDown As Integer
    Private mlMultiColorPriceBarEdgeUp As Integer
    Private mlMultiColorPriceDownBar As Integer
    Private mlMultiColorPriceUpBar As Integer
    Private mlNumRec As Integer
    Private mlPlotScale As Integer
    Private mlPriceGridBuffer As Integer
    Private mlPriceGridScale As Integer
    Private mlPriceScale As Integer
    Private mlPriceScaleBuffer As Integer
    Private mlPriceScaleBuffer2 As Integer
    Private mlSHORTCOLOR As Integer
    Private mlSignalsBuffer As Integer
    Private mlSignalsScale As Integer
    Private mlTBOLeftDate As Integer
    Private mlTBORightDate As Integer
    ''' <summary>
    ''' Texture handle loaded in IOTGraph_Initialize from the application's Textures folder.
    ''' </summary>
    Private mlTexture As Integer
    Private mlTradeScopeBuffer As Integer
    Private mlVolumeBuffer As Integer
    Private mlVolumeBuffer2 As Integer
    Private mlVolumeScale As Integer
    Private mnAdjustDateOffsetPixels As Integer
    Private mnChartAreaDragStart As enuChartArea
    Private mnChartType As enuChartType
    ''' <summary>
    ''' Together with mnPeriodicity this forms the chart's timeframe; data and analysis
    ''' notifications for any other periodicity or compression are ignored.
    ''' </summary>
    Private mnCompression As Short
    Private mnCrossHairRec As Integer
    Private mnCrosshairsState As enuCrosshairsStates
    Private mnDaysToEarnings As Integer
    Private mnDefaultDataValuesWinPos As enuDataValuesWinPos
    Private mnHorizontalOffset As Integer
    Private mnLockType As enuLockType
    Private mnMinPriceAreaPixelOffset As Integer
    Private mnMouseClickAbove As enuChartArea
    ''' <summary>
    ''' Area under the last press, set by MouseDown from AreaFromPoint.
    ''' </summary>
    Private mnMouseClickArea As enuChartArea
    Private mnMouseClickBelow As enuChartArea
    Private mnMouseClickLeft As enuChartArea
    Private mnMouseClickRight As enuChartArea
    Private mnMultiTimeframe As Integer
    Private mnNumFullPlots As Integer
    Private mnNumRTFields As Integer
    Private mnOptionDataValuesWinPos As enuDataValuesWinPos
    Private mnPeriodicity As enuPeriodicity
    Private mnPriceAreaPixelOffset As Integer
    Private mnSelectedTab As Integer
    Private mnSynchronizationIndex As Integer
    Private mnUseDataValuesWinPos As enuDataValuesWinPos
    Private mnUserPriceAreaPixelOffset As Integer
    Private mnWindowState As FormWindowState
    Private moAnalyze As CAnalyze
    ''' <summary>
    ''' The data provider, held as COTDPBase. Nothing means no data: Draw then draws the empty view,
    ''' and the mouse handlers return False.
    ''' </summary>
    Private moDP As COTDPBase
    Private moDateScaleTimeframe As IPeriod
    Private moFont As stdole.Font
    Private moGraphFont As Object
    ''' <summary>
    ''' The drawing surface: Nothing until IOTGraph_Initialize and again after Terminate, and most
    ''' input handlers do nothing while it is Nothing.
    ''' </summary>
    Private moPicture As IOTPicture
    ''' <summary>
    ''' The real-time source the chart holds a reference on; Initialize and Terminate pair
    ''' AddReference with FreeReference so the count stays balanced.
    ''' </summary>
    Private moRTData As CRTData
    Private msChartID As String
    ''' <summary>
    ''' Set to msUniqueKey on the first IOTGraph_Initialize if empty and cleared by Terminate, so a
    ''' later initialisation sets it again.
    ''' </summary>
    Private msKey As String
    Private msPatterName As String
    Private msPatternKey As String
    Private msReason As String
    ''' <summary>
    ''' Text "Chart" followed by the global chart counter, fixed in New; it also serves as the chart
    ''' ID and as the base of the interface Name.
    ''' </summary>
    Private msUniqueKey As String
    ''' <summary>
    ''' The symbol fields passed to goGraphicalObjects for subscription and for storing drawings;
    ''' they must still hold the old symbol when that symbol is unsubscribed.
    ''' </summary>
    Private mtSymbolInfo As tSymbol
    Private mtSymbolInfoPure As tSymbol
    Private dtLastBarDate As Date
    Private fShortestDistanceDW As Single
    ''' <summary>Set while the pattern examples window is being shown (ShowPatternExamples).</summary>
    Private mbShowingPatternExamples As Boolean
    ''' <summary>The running instance index of GetNextSubProgID.</summary>
    Private mnSubProgIDIndex As Integer
    Private moGraphManager As IOTGraphManager
    Private mbDirtyGraphsLoaded As Boolean
    Private guLastError As TLastError
#End Region

#Region "Chart constants"
    ''' <summary>The alpha byte of an opaque colour: ORed into every colour the picture draws.</summary>
    Private Const mlEXITCOLOR As Integer = &HFF000000
    Private Const mnCHEVRONWIDTHPX As Integer = 20
    Private Const mnFIBAREAWIDTHPX As Integer = 12
    Private Const mnMINVOLUMEPIXELS As Integer = 20
    Private Const mfVOLUMESLACK As Single = 1.1
    Private Const mfSMALLESTWIDTH As Single = 130
    Private Const mfSMALLESTHEIGHT As Single = 80
    ''' <summary>
    ''' Equal to the volume area's index, 3.
    ''' </summary>
    Private Const PLOT_VOLUME As Integer = enuChartArea.enuChartAreaVolume
    Private Const TEXTURESIZE As Integer = &H10000
    ''' <summary>The drawings' properties that an alert line is made from (their first and second point).</summary>
    Private Const IDC_CHART_ADDSIGNAL As Short = enuTrendlineProp.enuLinePropDate1
    Private Const IDC_CHART_DELETE As Short = enuTrendlineProp.enuLinePropDate2
    Private Const IDC_CHART_MOVECURSOR As Short = enuTrendlineProp.enuLinePropPrice1
    ''' <summary>
    ''' Section name under which default graph settings are stored.
    ''' </summary>
    Private Const INI_SECT_DEF_GRAPH_SETTINGS As String = "DefaultGraphSettings"
    ''' <summary>
    ''' Aliases of the picture's text formats under the names the drawing code uses.
    ''' </summary>
    Private Const DT_LEFT As enuTextFormat = enuTextFormat.enuTextFormatLeft
    Private Const enuAlignLeft As enuTextFormat = enuTextFormat.enuTextFormatLeft
    Private Const enuAlignRight As enuTextFormat = enuTextFormat.enuTextFormatRight
    Private Const vbWhite As Integer = &HFFFFFF

    ''' <summary>
    ''' Three values of mnCrosshairsState; New starts the chart in the Off state.
    ''' </summary>
    Private Enum enuCrosshairsStates
        enuCrosshairsOff = 0
        enuCrosshairsOn = 1
        enuCrosshairsHold = 2
    End Enum

    ''' <summary>The picture's Line flags for a box outline and a filled box.</summary>
    Private Enum BoxType As Short
        OutlineBox = enuLineFlags.B
        Filled = enuLineFlags.BF
    End Enum

    ''' <summary>
    ''' Both names map to the same picture flag, so choosing between them names the purpose of the
    ''' line only.
    ''' </summary>
    Private Enum enuLineType As Short
        Divider = enuLineFlags.Line
        Solid = enuLineFlags.Line
    End Enum

    ''' <summary>A drawing's "alert across all panes" property (its alert flag).</summary>
    Private Enum enuGraphProps As Short
        GP_AlertAcrossPane = enuTrendlineProp.enuLinePropAlert
    End Enum

    ''' <summary>The parameter of the clouds plottable that holds its projection length.</summary>
    Private Enum enuParameterType
        enuClouds_Length = 1
    End Enum

    ''' <summary>One pane of the chart: visible, its share of the height and its pixels, its plots.</summary>
    Private Structure TPlotInfo
        Dim bVisible As Boolean
        ''' <summary>
        ''' Share of the usable height; New gives the price pane 0.8 and the volume pane 0.2, which
        ''' add up to the whole height.
        ''' </summary>
        Dim fHeightPercent As Single
        ''' <summary>
        ''' Pixel height worked out from the share; it is declared Single even though its name
        ''' suggests an integer.
        ''' </summary>
        Dim nHeight As Single
        ''' <summary>
        ''' Count of plots in the pane; LoadTemplatePlots resets it to 0 for panes 1 to 16 before
        ''' replotting.
        ''' </summary>
        Dim nNumPlots As Integer
        Dim sCaption As String
        ''' <summary>
        ''' Plottables shown in the pane; every entry's list is created in New.
        ''' </summary>
        Dim colPlottable As List(Of IZalviRo)
    End Structure

    ''' <summary>
    ''' Holds only the name of the calling routine.
    ''' </summary>
    Private Structure TLastError
        Dim Caller As String
    End Structure

    Private Class CTrendSerie
    End Class
    Private Class PriceScale
    End Class
    Private Class DateScale
    End Class
    Private Class DrawingTools
    End Class
    Private Class CChartStateInfo
    End Class
    Private Enum enuInteractionType
        enuInteractionNone
    End Enum
    Private Enum enuTrendType
        enuTrendNone
    End Enum
#End Region

#Region "Construction"
    ''' <summary>
    ''' A new chart: the fixed area scales, the price and volume panes, the default font and the
    ''' colours of the chart window until a template is applied.
    ''' </summary>
    Public Sub New()
        ' One scale per chart area from 0 to enuChartAreaZMax, so 67 scales here.
        mlNumScales = enuChartArea.enuChartAreaZMax + 1
        ReDim matScales(mlNumScales - 1)
        ' An upper bound of ZMax gives 67 entries, one per area index, so matPlotInfo(area) and
        ' matScales(area) address the same area.
        ReDim matPlotInfo(enuChartArea.enuChartAreaZMax)
        ' Every area gets an empty plottable list, so LoadTemplatePlots can clear all of them
        ' without checking for Nothing.
        For nArea As Integer = 0 To enuChartArea.enuChartAreaZMax
            matPlotInfo(nArea).colPlottable = New List(Of IZalviRo)
        Next
        ' Only the price and volume panes start visible; their shares of 0.8 and 0.2 fill the
        ' height until the template or pane sizing changes them.
        matPlotInfo(enuChartArea.enuChartAreaPrice).bVisible = True
        matPlotInfo(enuChartArea.enuChartAreaPrice).fHeightPercent = 0.8
        matPlotInfo(enuChartArea.enuChartAreaVolume).bVisible = True
        matPlotInfo(enuChartArea.enuChartAreaVolume).fHeightPercent = 0.2
        ' One pixel counts as one unit until the first layout works out the real sizes.
        mfOnePixelSizeX = 1
        mfOnePixelSizeY = 1
        mnWindowState = FormWindowState.Normal
        mnPeriodicity = enuPeriodicity.enuPeriodDaily
        mnCompression = 1
        ' Number of bars shown to start with; MouseScroll hands the current value to MouseWheel.
        mlNumRec = 100
        mbVisible = True
        mbTitlebarVisible = True
        mbShowDateScale = True
        mbShowVolumeData = True
        mbVolumeVisible = True
        mbShowGrid = True
        mbLockSymbolVisible = True
        mbLockTimeframeVisible = True
        mbLockSynchVisible = True
        mbLockAutoScaleVisible = True
        mbLockAutoScale = True
        mbTemplateDropdownVisible = True
        mnCrosshairsState = enuCrosshairsStates.enuCrosshairsOff
        ' Colours used until ApplyTemplate's main-graph update replaces them with the template's.
        mlColorBackground = &HFFFFFF
        mlColorDivider = &H808080
        mlColorGrid = &HE0E0E0
        mlColorPriceUpBar = &H8000&
        mlColorPriceDownBar = &HFF&
        mlColorPriceBarEdgeUp = &H8000&
        mlColorPriceBarEdgeDown = &HFF&
        mlColorVolumeUp = &H8000&
        mlColorVolumeDown = &HFF&
        mlColorCrossHairs = &H808080
        mlColorDataValuesBackground = &HFFFFFF
        mlColorRTStatsBackground = &HFFFFFF
        mlColorBTMarks = &HC0C0C0
        ' Default font; ApplyTemplate replaces it only when the template has one.
        moFont = New OleAut.StdFont
        moFont.Name = "Arial"
        moFont.Size = 8
        ' The shared counter goes up once per chart, so the third chart built gets the key
        ' "Chart3".
        glChartCounter += 1
        msUniqueKey = "Chart" & glChartCounter
        msChartID = msUniqueKey
        ' A new chart owns a fresh template until another is assigned.
        moTemplate = New CChartTemplate
    End Sub

    ''' <summary>
    ''' Binds the chart to its symbol: the real-time data, the data provider of the timeframe, the
    ''' analysis and the symbol. Called with no data it lets go of the old symbol (its graphs are
    ''' saved and the notifications dropped).
    ''' </summary>
    Public Sub Initialize(ByVal oRTData As CRTData, ByVal oDP As IOTDP, ByVal oAnalyze As CAnalyze, ByVal tSymbol As tSymbol, ByVal tSymbolPure As tSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        ' Filled by FilterNativeException with details of a native fault, which are then written
        ' to the log.
        Dim sNativeInfo As String = String.Empty
        Try
            ' The old source is released only when a different one arrives. The unsubscribe has to
            ' run here, while mtSymbolInfo still names the old symbol, because it is overwritten a
            ' few lines below.
            If Not moRTData Is Nothing AndAlso Not moRTData Is oRTData Then
                If Not goGraphicalObjects Is Nothing Then goGraphicalObjects.Unsubscribe(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType, Me)
                moRTData.FreeReference(Me, Nothing)
                moRTData = Nothing
            End If
            ' Plots are tied to the old data, so they are ended before the new symbol is stored;
            ' ApplyTemplate plots them again at the end.
            TerminatePlots()
            ' The drawings list is emptied before GraphDeActivate, and the stored drawings of the
            ' new symbol come back through ReLoadGraphs.
            mcolGraphs = New List(Of IOTGraph)
            GraphDeActivate()

            mtSymbolInfo = tSymbol
            mtSymbolInfoPure = tSymbolPure
            mnPeriodicity = nPeriodicity
            mnCompression = nCompression
            moAnalyze = oAnalyze
            moDP = CType(oDP, COTDPBase)
            ' Passing the same RTData again adds no second reference or subscription, so repeated
            ' Initialize calls keep the reference count balanced.
            If Not oRTData Is Nothing AndAlso Not moRTData Is oRTData Then
                moRTData = oRTData
                moRTData.AddReference(Me, Nothing)
                If Not goGraphicalObjects Is Nothing Then goGraphicalObjects.Subscribe(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, Me)
            End If
            ' The right edge starts on the newest bar; with 250 bars it is moDP.Date(249). An
            ' empty provider leaves the old date in place.
            If Not moDP Is Nothing AndAlso moDP.NumRec > 0 Then
                mdRightDate = moDP.Date(moDP.NumRec - 1)
            End If
            ' Drawings are reloaded now only when a picture exists; otherwise IOTGraph_Initialize
            ' loads them once the picture arrives.
            mbGraphsLoaded = False
            If Not moPicture Is Nothing Then ReLoadGraphs()
            ' The template's plots (and stops and patterns) on the new data.
            If Not moDP Is Nothing Then ApplyTemplate(False, True, CChartTemplate.enuTemplateUpdate.enuAllPlots)
            ' Trade plans are drawn even without data; the plots and stops need moDP and wait for
            ' data.
            DrawTradePlans(False, True)
            mbDirtyScale = True
            SetDirty("Initialize")
            RaiseEvent UpdateTitle(GetTitle())
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>The chart's buffers on its picture, from the back layer to the front.</summary>
    Private Sub CreateBuffers()
        ' Creates each buffer for this chart under a Z level (Back, Middle, Front or FrontFront)
        ' and keeps the returned handle in its field so it can be drawn into and later destroyed.
        mlBackBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderBack, "Back")
        mlPriceGridBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderBack, "PriceGrid")
        mlBarBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "Bars")
        mlBarBuffer2 = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "LastBar")
        mlVolumeBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "Volume")
        mlVolumeBuffer2 = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "LastVolume")
        mlSignalsBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "Signals")
        mlPriceScaleBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "PriceScale")
        mlPriceScaleBuffer2 = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "CurrentPrice")
        mlFrontBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "Front")
        mlGraphBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "Graphs")
        mlFibonacciBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "Fibonacci")
        mlTradeScopeBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "TradeScope")
        mlEarningsBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "Earnings")
        mlLocksBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFrontFront, "Locks")
        mlBidAskBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFrontFront, "BidAsk")
        mlInformationLinkBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFrontFront, "InformationLink")
        mlDataValuesBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFrontFront, "DataValues")
    End Sub

    ''' <summary>
    ''' Destroys every buffer handle that CreateBuffers set; it is called only while moPicture still
    ''' exists.
    ''' </summary>
    Private Sub DestroyBuffers()
        For Each lBuffer As Integer In New Integer() {mlBackBuffer, mlPriceGridBuffer, mlBarBuffer, mlBarBuffer2, mlVolumeBuffer, mlVolumeBuffer2, mlSignalsBuffer,
                mlPriceScaleBuffer, mlPriceScaleBuffer2, mlFrontBuffer, mlGraphBuffer, mlFibonacciBuffer, mlTradeScopeBuffer, mlEarningsBuffer,
                mlLocksBuffer, mlBidAskBuffer, mlInformationLinkBuffer, mlDataValuesBuffer}
            ' A handle of 0 was never created, so it is skipped.
            If lBuffer <> 0 Then moPicture.DestroyBuffer(lBuffer)
        Next
    End Sub
#End Region

#Region "Template"
    ''' <summary>
    ''' Takes the template's settings (colours, chart style, font, the visible parts) and, with the
    ''' plots flags, plots the template's indicators and systems again.
    ''' </summary>
    Public Sub ApplyTemplate(ByVal bRender As Boolean, ByVal bReplot As Boolean, ByVal nUpdate As CChartTemplate.enuTemplateUpdate, Optional ByVal bSaveCustom As Boolean = True)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Without a template there is nothing to apply, and the chart keeps its current
            ' settings.
            If moTemplate Is Nothing Then Exit Sub
            ' nUpdate is a set of flags; the enuMainGraph bit alone decides whether the appearance
            ' settings are copied, so a call carrying only enuAllPlots, as Initialize makes,
            ' leaves the colours alone.
            If (nUpdate And CChartTemplate.enuTemplateUpdate.enuMainGraph) <> 0 Then
                With moTemplate
                    mnChartType = .ChartType
                    mlColorBackground = .ColorBackground
                    mlColorTitle = .ColorTitle
                    mlColorText = .ColorText
                    mlColorDivider = .ColorDivider
                    mlColorGrid = .ColorGrid
                    mlColorPriceBarEdgeUp = .ColorPriceBarEdgeUp
                    mlColorPriceBarEdgeDown = .ColorPriceBarEdgeDown
                    mlColorPriceUpBar = .ColorPriceUpBar
                    mlColorPriceDownBar = .ColorPriceDownBar
                    mlMultiColorPriceBarEdgeUp = .MultiColorPriceBarEdgeUp
                    mlMultiColorPriceBarEdgeDown = .MultiColorPriceBarEdgeDown
                    mlMultiColorPriceUpBar = .MultiColorPriceUpBar
                    mlMultiColorPriceDownBar = .MultiColorPriceDownBar
                    mlColorVolumeUp = .ColorVolumeUp
                    mlColorVolumeDown = .ColorVolumeDown
                    mlColorDataValuesBackground = .ColorDataValuesBackground
                    mlColorDataValuesText = .ColorDataValuesText
                    mlColorRTStatsBackground = .ColorRTStatsBackground
                    mlColorRTStatsText = .ColorRTStatsText
                    mlColorBTMarks = .ColorBTMarks
                    ' Crosshairs take the template's text colour; the template has no separate
                    ' crosshair colour.
                    mlColorCrossHairs = .ColorText
                    mbShowGrid = .ShowGrid
                    mbLogScale = .LogScale
                    mbScaleAtLeft = .ScaleAtLeft
                    mbShowBidAsk = .ShowBidAsk
                    mbSignalsVisible = .SignalsVisible
                    mbShowReinforcedSignals = .ShowReinforcedSignals
                    mbShowEntryDelays = .ShowEntryDelays
                    mbShowExitDelays = .ShowExitDelays
                    mbBacktestMarksVisible = .MarkBacktest
                    mbForwardTestMarksVisible = .MarkForwardTest
                    mbMarkEarnings = .MarkEarnings
                    mbShowVolumeData = .ShowVolume
                    mnAdjustDateOffsetPixels = .DateScalePixelOffset
                    If Not .Font Is Nothing Then moFont = .Font
                    manRTFields = .RTFields
                    ' The field count follows the array, and is 0 when the template gives no
                    ' fields.
                    mnNumRTFields = If(manRTFields Is Nothing, 0, manRTFields.Length)
                End With
            End If
            ' Replotting needs both bReplot and the enuAllPlots bit; a call from Initialize passes
            ' both, plus bRender False, so nothing is refreshed until the next paint.
            If bReplot AndAlso (nUpdate And CChartTemplate.enuTemplateUpdate.enuAllPlots) <> 0 Then
                LoadTemplatePlots()
                ' The template's stops, and the patterns when they are shown, plot with the rest.
                If moTemplate.ShowStops Then DrawStops(False, True)
                ' Patterns are replotted only if ShowPatterns has turned them on.
                If mbShowPatterns Then DrawPatterns(False, True)
            End If
            ' Targets are drawn on every call, whatever the flags.
            DrawTargets()
            mbDirtyScale = True
            SetDirty("ApplyTemplate")
            ' The picture is refreshed only when the caller asks and a picture is attached.
            If bRender AndAlso Not moPicture Is Nothing Then moPicture.Refresh()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The chart's patterns (View > Patterns Feature): the pattern engine finds them on the chart's
    ''' bars and draws them, or they are taken away.
    ''' </summary>
    Public Sub ShowPatterns(ByVal bShow As Boolean)
        ' The flag is stored first because ApplyTemplate reads it when it replots later.
        mbShowPatterns = bShow
        ' The existing patterns plot is looked up before anything changes; hiding with no such
        ' plot only clears the flag.
        Dim oPlot As IOTSystemPlotEx = FindExistingPlot(enuPlotType.enuPlotTypePatterns)
        If bShow Then
            DrawPatterns(False, True)
        ElseIf Not oPlot Is Nothing Then
            ' Hiding ends the patterns plot and drops it from mcolPlots; showing leaves the work
            ' to DrawPatterns.
            oPlot.Terminate(False)
            mcolPlots.Remove(oPlot)
        End If
        SetDirty("ShowPatterns")
    End Sub

    ''' <summary>Plots the template's plottables again, each in the pane the template gives it, and the trade plan plot.</summary>
    Private Sub LoadTemplatePlots()
        Dim oPlots As New CPlotTemplateCollectionCore
        ' Old plots are ended before the panes are cleared, so none of them still points into a
        ' cleared pane.
        TerminatePlots()
        For nArea As Integer = 0 To enuChartArea.enuChartAreaZMax
            matPlotInfo(nArea).colPlottable.Clear()
            ' Panes 1 to 16 (areas 17 to 32) are hidden and emptied, so only the panes the
            ' template fills show again; the price and volume areas keep their visibility.
            If nArea >= enuChartArea.enuChartAreaPlot1 AndAlso nArea <= enuChartArea.enuChartAreaPlot16 Then
                matPlotInfo(nArea).bVisible = False
                matPlotInfo(nArea).nNumPlots = 0
            End If
        Next
        moTemplate.GetPlots(oPlots)
        For nIndex As Integer = 0 To oPlots.Count - 1
            Dim oPlotTemplate As CPlotTemplate = oPlots.Item(nIndex)
            If Not oPlotTemplate.Plottable Is Nothing Then
                ' Each template plot is added in the template's PlotArea, as whatever
                ' ClonePlottable returns for its plottable and ProgID; the last argument is True
                ' only when the chart has data.
                AddPlottable2(CType(CChartTemplate.ClonePlottable(oPlotTemplate.Plottable, oPlotTemplate.ProgID), IZalviRo), oPlotTemplate.ProgID, oPlotTemplate.SubProgId, False, oPlotTemplate.PlotArea, Not moDP Is Nothing)
            End If
        Next
        ' The temporary plot collection is disposed once its items have been added.
        oPlots.Dispose()
        DrawTradePlans(False, True)
    End Sub

    ''' <summary>Writes the chart's plots into its template, and saves the template when asked.</summary>
    Private Sub SaveTemplate(ByVal bSave As Boolean)
        ' Plots are written into the template first, so a save includes them; with bSave False the
        ' template changes in memory only.
        SavePlotsToTemplate()
        If bSave Then moTemplate.Save()
    End Sub

    ''' <summary>Ends every plot of the chart and drops them (their graphs go with them).</summary>
    Private Sub TerminatePlots()
        ' Iterates over a snapshot list, because ending a plot can remove it from mcolPlots
        ' (DeleteSystemPlot does), and changing a List while enumerating it throws.
        For Each oPlot As IOTSystemPlotEx In New List(Of IOTSystemPlotEx)(mcolPlots)
            oPlot.Terminate(False)
        Next
        mcolPlots.Clear()
        For Each oPlot As IOTSystemPlotEx In mcolSystemPlots.Values
            oPlot.Terminate(False)
        Next
        ' All three collections end up empty, which is what Initialize and LoadTemplatePlots rely
        ' on before plotting again.
        mcolSystemPlots.Clear()
        For Each oPlot As IOTSystemPlotEx In mcolFilterPlots.Values
            oPlot.Terminate(False)
        Next
        mcolFilterPlots.Clear()
    End Sub
#End Region

#Region "Graphs"
    ''' <summary>A drawing the user placed (not a plot's drawing object).</summary>
    Private Function IsDrawingTooolGraph(ByVal oGraph As IOTGraph) As Boolean
        ' Decided by the graph's type through IsPersistentGraph, the same test used when drawings
        ' are saved and shared.
        Return IsPersistentGraph(oGraph.Type)
    End Function

    ''' <summary>A graph of this chart has changed: the symbol's store and the other charts learn of it.</summary>
    Private Sub GraphChanged(ByVal oGraph As IOTGraph)
        ' Marks the drawings as changed; only drawings the user placed are passed to the shared
        ' store, and the chart refreshes in every case.
        mbDirtyGraphs = True
        If IsPersistentGraph(oGraph.Type) AndAlso Not goGraphicalObjects Is Nothing Then
            goGraphicalObjects.ChangeGraph(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType, oGraph, Me)
        End If
        Refresh()
    End Sub

    ''' <summary>A graph left this chart: the drawings are saved without it and the other charts learn of it.</summary>
    Private Sub GraphDeleted(ByVal oGraph As IOTGraph)
        ' Unlike GraphChanged, no refresh happens here; the caller redraws.
        mbDirtyGraphs = True
        If IsPersistentGraph(oGraph.Type) AndAlso Not goGraphicalObjects Is Nothing Then
            goGraphicalObjects.DeleteGraph(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType, oGraph, Me)
        End If
    End Sub

    ''' <summary>
    ''' The drawings of the chart as one blob (CPersistenceGO's): per drawing its settings, under
    ''' the chart area it lies in. Only drawings the user placed are kept; with none the blob is
    ''' Nothing.
    ''' </summary>
    Private Function GetGOsBBlob(ByVal bSelectedOnly As Boolean) As Byte()
        Dim oBlob As New CPersistenceGO
        Dim bAny As Boolean
        For Each oGraph As IOTGraph In mcolGraphs
            ' A drawing is kept only if its type persists, it is selected when bSelectedOnly is
            ' set, and it is not empty.
            If IsPersistentGraph(oGraph.Type) AndAlso (Not bSelectedOnly OrElse oGraph.Selected) AndAlso Not oGraph.IsEmpty Then
                Dim abySettings() As Byte = CType(oGraph.GetSettings(), Byte())
                ' A drawing that returns no settings is left out instead of adding an empty entry.
                If abySettings Is Nothing Then Continue For
                ' The area index is stored as text, which ReLoadGraphs reads back with Val; a
                ' drawing in pane 1 is stored under "17".
                oBlob.AddSBlob2BBlob(abySettings, abySettings.Length, CStr(oGraph.GraphScale))
                bAny = True
            End If
        Next
        ' Returns Nothing when nothing qualifies, so callers can tell "no drawings" apart from a
        ' blob.
        Return If(bAny, oBlob.BBlob, Nothing)
    End Function

    ''' <summary>Rebuilds the drawings of the chart from the symbol's stored drawings.</summary>
    Private Sub ReLoadGraphs()
        Dim abyData() As Byte
        Dim colGraphs As New List(Of IOTGraph)
        ' Needs both the shared store and a picture; without either, the current drawings stay as
        ' they are.
        If goGraphicalObjects Is Nothing OrElse moPicture Is Nothing Then Exit Sub
        For Each oGraph As IOTGraph In mcolGraphs
            ' Persistent drawings are ended and dropped so that reloading cannot duplicate them,
            ' while plots' drawing objects are kept in the new list.
            If IsPersistentGraph(oGraph.Type) Then oGraph.Terminate() Else colGraphs.Add(oGraph)
        Next
        mcolGraphs = colGraphs
        abyData = goGraphicalObjects.LoadGO(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType)
        ' An empty or missing store leaves only the kept graphs, but the load still counts as
        ' done.
        If Not abyData Is Nothing AndAlso abyData.Length > 0 Then
            Dim oBlob As New CPersistenceGO
            Dim nType As enuGraphType, sArea As String = String.Empty, abySettings() As Byte = Nothing
            oBlob.BBlob = abyData
            oBlob.EnumBegin("")
            ' Each entry gives the drawing type, the area text and its settings bytes, in the
            ' order GetGOsBBlob wrote them.
            While oBlob.EnumNextSBlob(nType, sArea, abySettings)
                ' Types that CreateGraph does not know come back as Nothing and are skipped.
                Dim oGraph As IOTGraph = CreateGraph(nType)
                If Not oGraph Is Nothing Then
                    ' Initialize runs before the area and settings are set, so the drawing is
                    ' bound to the chart and data first.
                    oGraph.Initialize(Me, Me, moDP)
                    ' Val of text that is not a number gives 0, which places the drawing on the
                    ' whole-area scale.
                    oGraph.GraphScale = CInt(Val(sArea))
                    oGraph.SetSettings(abySettings)
                    mcolGraphs.Add(oGraph)
                End If
            End While
        End If
        ' mbDirtyGraphs is set even after a pure load.
        mbGraphsLoaded = True
        mbDirtyGraphs = True
    End Sub

    ''' <summary>
    ''' A new drawing of a type, from the drawing library (Nothing for a type it lacks); the
    ''' drawings that draw several types are told theirs.
    ''' </summary>
    Private Shared Function CreateGraph(ByVal nType As enuGraphType) As IOTGraph
        Dim oGraph As IOTGraph = Nothing
        Select Case nType
            ' The four trendline kinds share one class, which is told its subtype through the
            ' graph-type property; Eights and Fibonacci retracement share CDrawEights the same
            ' way.
            Case enuGraphType.enuGraphTypeLine, enuGraphType.enuGraphTypeSegment, enuGraphType.enuGraphTypeRay, enuGraphType.enuGraphTypeSupport
                oGraph = New CDrawTrendline
                oGraph.SetProperties(CShort(enuGraphProp.enuGraphType), nType)
            Case enuGraphType.enuGraphTypeEights, enuGraphType.enuGraphTypeFibonacciRetracement
                oGraph = New CDrawEights
                oGraph.SetProperties(CDrawEights.enuEightsProp.enuEightsPropSubtype, nType)
            Case enuGraphType.enuGraphTypeAlert : oGraph = New CDrawAlert
            Case enuGraphType.enuGraphTypeFibonacciExt : oGraph = New CDrawFibonacciExt
            Case enuGraphType.enuGraphTypeRewardRisk : oGraph = New CDrawRewardRisk
            Case enuGraphType.enuGraphTypePitchfork : oGraph = New CDrawPitchfork
            Case enuGraphType.enuGraphTypeRegressionChannel : oGraph = New CDrawRegressionChannel
            Case enuGraphType.enuGraphTypeFibonacciArc : oGraph = New CDrawFibonacciArc
            Case enuGraphType.enuGraphTypeGannFan : oGraph = New CDrawGannFan
            Case enuGraphType.enuGraphTypeTironeLevels : oGraph = New CDrawTironeLevels
            Case enuGraphType.enuGraphTypeCycleLines : oGraph = New CDrawCycleLines
            Case enuGraphType.enuGraphTypeRectangle : oGraph = New CDrawRectangle
            Case enuGraphType.enuGraphTypeEllipse : oGraph = New CDrawEllipse
            Case enuGraphType.enuGraphTypeParallelLines : oGraph = New CDrawParallelLines
            Case enuGraphType.enuGraphTypeArrow : oGraph = New CDrawArrow
            Case enuGraphType.enuGraphTypeTarget : oGraph = New CDrawTarget
            Case enuGraphType.enuGraphTypeOutsideRange : oGraph = New CDrawOutsideRange
            Case enuGraphType.enuGraphTypeSineWave : oGraph = New CDrawSineWave
            Case enuGraphType.enuGraphTypeVLine : oGraph = New CDrawVLine
            Case enuGraphType.enuGraphTypeText : oGraph = New CDrawText
        End Select
        ' Any type not listed, including Other and Chart, returns Nothing.
        Return oGraph
    End Function

    ''' <summary>The drawing a drawing tool places (Other for a tool that places none).</summary>
    Private Shared Function GraphTypeOfMode(ByVal nMode As enuPCDGraphMode) As enuGraphType
        Select Case nMode
            ' The alert tools place a plain drawing, either a line, a support line or eights;
            ' MouseUp then makes it an alert through SetGraphAlert based on mnGraphMode.
            Case enuPCDGraphMode.enuGraphModeLine, enuPCDGraphMode.enuGraphModeAlert : Return enuGraphType.enuGraphTypeLine
            Case enuPCDGraphMode.enuGraphModeSupport, enuPCDGraphMode.enuGraphModeSupResAlert : Return enuGraphType.enuGraphTypeSupport
            Case enuPCDGraphMode.enuGraphModeSegment : Return enuGraphType.enuGraphTypeSegment
            Case enuPCDGraphMode.enuGraphModeRay : Return enuGraphType.enuGraphTypeRay
            Case enuPCDGraphMode.enuGraphModeEights, enuPCDGraphMode.enuGraphModeEightsAlert : Return enuGraphType.enuGraphTypeEights
            Case enuPCDGraphMode.enuGraphModeFibonacciRetracement : Return enuGraphType.enuGraphTypeFibonacciRetracement
            Case enuPCDGraphMode.enuGraphModeFibonacciExt : Return enuGraphType.enuGraphTypeFibonacciExt
            Case enuPCDGraphMode.enuGraphModeRewardRisk : Return enuGraphType.enuGraphTypeRewardRisk
            Case enuPCDGraphMode.enuGraphModePitchfork : Return enuGraphType.enuGraphTypePitchfork
            Case enuPCDGraphMode.enuGraphModeRegressionChannel : Return enuGraphType.enuGraphTypeRegressionChannel
            Case enuPCDGraphMode.enuGraphModeFibonacciArc : Return enuGraphType.enuGraphTypeFibonacciArc
            Case enuPCDGraphMode.enuGraphModeGannFan : Return enuGraphType.enuGraphTypeGannFan
            Case enuPCDGraphMode.enuGraphModeTironeLevels : Return enuGraphType.enuGraphTypeTironeLevels
            Case enuPCDGraphMode.enuGraphModeCycleLines : Return enuGraphType.enuGraphTypeCycleLines
            Case enuPCDGraphMode.enuGraphModeRectangle : Return enuGraphType.enuGraphTypeRectangle
            Case enuPCDGraphMode.enuGraphModeEllipse : Return enuGraphType.enuGraphTypeEllipse
            Case enuPCDGraphMode.enuGraphModeParallelLines : Return enuGraphType.enuGraphTypeParallelLines
            Case enuPCDGraphMode.enuGraphModeArrow : Return enuGraphType.enuGraphTypeArrow
            Case enuPCDGraphMode.enuGraphModeTarget : Return enuGraphType.enuGraphTypeTarget
            Case enuPCDGraphMode.enuGraphModeOutRange : Return enuGraphType.enuGraphTypeOutsideRange
            Case enuPCDGraphMode.enuGraphModeSineWave : Return enuGraphType.enuGraphTypeSineWave
            Case enuPCDGraphMode.enuGraphModeVLine : Return enuGraphType.enuGraphTypeVLine
            Case enuPCDGraphMode.enuGraphModeText : Return enuGraphType.enuGraphTypeText
        End Select
        ' Tools that place no drawing map to Other, for which CreateGraph returns Nothing, so
        ' StartNewGraph does nothing.
        Return enuGraphType.enuGraphTypeOther
    End Function

    ''' <summary>
    ''' With a drawing tool chosen, a press on the chart starts a new drawing of the tool (unless
    ''' one is being placed): it becomes the active graph that the press places.
    ''' </summary>
    Private Sub StartNewGraph()
        ' An active graph that is not yet in mcolGraphs is a drawing still being placed, so no
        ' second one is started over it.
        If Not moActiveGraph Is Nothing AndAlso Not mcolGraphs.Contains(moActiveGraph) Then Exit Sub
        Dim oGraph As IOTGraph = CreateGraph(GraphTypeOfMode(mnGraphMode))
        If oGraph Is Nothing Then Exit Sub
        ' The previous selection is let go before the new drawing becomes active.
        GraphDeActivate()
        oGraph.Initialize(Me, Me, moDP)
        GraphActivate(oGraph)
    End Sub
#End Region

#Region "IOTGraph: the chart on its picture"
    Private Sub IOTGraph_Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As IOTDP) Implements IOTGraph.Initialize
        moPicture = oPicture
        moGraphManager = oGraphManager
        ' A Nothing provider keeps the one Initialize set.
        If Not oDP Is Nothing Then moDP = CType(oDP, COTDPBase)
        ' The key is filled only if empty, so a key set earlier survives.
        If Len(msKey) = 0 Then msKey = msUniqueKey
        ' Without a picture there is nothing to create buffers on, so only the references are
        ' stored.
        If moPicture Is Nothing Then Exit Sub
        CreateBuffers()
        ' The colour argument is magenta as an OLE colour with the top alpha byte set.
        mlTexture = moPicture.LoadTexture(VelnoMex.modAppUtils.AppPath & "\Textures\AlertGraph.bmp", 32, Drawing.ColorTranslator.ToOle(Drawing.Color.Magenta) Or &HFF000000)
        ' Drawings can load only now that a picture exists, which is the case that Initialize
        ' skips.
        ReLoadGraphs()
        mbDirtyScale = True
        SetDirty("IOTGraph_Initialize")
    End Sub

    ''' <summary>Lets go of the picture and the symbol; the chart can be initialised again.</summary>
    Public Sub Terminate() Implements IOTGraph.Terminate
        Dim sNativeInfo As String = String.Empty
        Try
            ' Plots end first, before the data source they read is released.
            TerminatePlots()
            ' The symbol's store keeps the drawings as the chart leaves them.
            If Not moRTData Is Nothing Then
                If Not goGraphicalObjects Is Nothing Then goGraphicalObjects.Unsubscribe(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType, Me)
                moRTData.FreeReference(Me, Nothing)
                moRTData = Nothing
            End If
            ' Every graph is ended, including plots' drawing objects, and the list starts again
            ' empty.
            For Each oGraph As IOTGraph In mcolGraphs
                oGraph.Terminate()
            Next
            mcolGraphs = New List(Of IOTGraph)
            ' Buffers are destroyed only while the picture that made them is still held; the
            ' picture is dropped afterwards.
            If Not moPicture Is Nothing Then DestroyBuffers()
            moPicture = Nothing
            moGraphManager = Nothing
            ' The key is cleared so the next IOTGraph_Initialize sets it again.
            msKey = String.Empty
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>Draws the chart in the rectangle its picture gives it.</summary>
    Private Sub IOTGraph_Draw(ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer) Implements IOTGraph.Draw
        If moPicture Is Nothing OrElse Not mbVisible Then Exit Sub
        ' matScales(0) is the whole-area scale. Its stored height can be negative, so the absolute
        ' value is compared; any change of size or left edge lays the chart out again through
        ' Move.
        If matScales(0).tDevScale.fWidth <> Width OrElse Math.Abs(matScales(0).tDevScale.fHeight) <> Height OrElse matScales(0).tDevScale.fOriginX <> Ori_X Then
            Move(Ori_X, Ori_Y, Width, Height)
        End If
        ' Plot recalculation that notifications deferred happens here, before drawing.
        If mbNeedToUpdatePlots Then UpdatePlots(False, True, True)
        ' No provider, or one with no bars, draws the empty view instead of the chart.
        If moDP Is Nothing OrElse moDP.NumRec = 0 Then
            DrawChartNoData(Ori_X, Ori_Y, Width, Height, String.Empty)
        Else
            DrawChart(Ori_X, Ori_Y, Width, Height)
        End If
        ' Dirty reports False from now until something sets mbRender again.
        mbRender = False
    End Sub

    Private Function IOTGraph_MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseDown
        Dim nArea As enuChartArea
        Dim tgScale As tScale
        ' Returning False hands the press back to the picture when the chart has no surface or no
        ' data.
        If moPicture Is Nothing OrElse moDP Is Nothing Then Return False
        SaveMousePositions(fX, fY)
        mbMouseDown = True
        mbHasFocus = True
        nArea = AreaFromPoint(fX, fY)
        mnMouseClickArea = nArea
        ' The pressed area's device scale is turned into screen terms by MakeScreenScale and given
        ' to each handler below.
        tgScale = matScales(nArea).tDevScale
        MakeScreenScale(tgScale)
        ' Pane resizing comes before any other handling, so a press on a pane border never reaches
        ' the drawings.
        If DeterminePanesToSize(False, nArea, fX, fY) Then
            mbSizingPanes = True
            Return True
        End If
        ' The template button drops down the templates.
        If mbTemplateDropdownVisible AndAlso WithinArea(enuChartArea.enuChartAreaTemplate, fX, fY, False) AndAlso Not moChartMenuEvents Is Nothing Then
            moChartMenuEvents.RightClick(IGalmeLiaMenuEvents.enuChartRightClick.enuChartRightClickTemplates, fX, fY)
            Return True
        End If
        ' The order matters: deleting comes first, then a left press may start a drawing of the
        ' chosen tool, then that drawing is placed, then selection happens.
        If HandleDeleteGraph(nArea, nButton, nShift, fX, fY, tgScale) Then Return True
        If nButton = enuMouseButtons.enuLeftButton Then StartNewGraph()
        If HandleNewGraph(nArea, nButton, nShift, fX, fY, tgScale) Then Return True
        ' A right click selects the drawing or plot under it, then shows the chart's menu for it.
        Dim bSelected As Boolean = HandleSelectGraph(nArea, nButton, nShift, fX, fY, tgScale) OrElse HandleSelectPlot(nArea, nButton, nShift, fX, fY, tgScale)
        ' A right press is always handled and always shows the main menu, whether or not anything
        ' was selected.
        If nButton = enuMouseButtons.enuRightButton Then
            mbWasRightClicked = True
            If Not moChartMenuEvents Is Nothing Then moChartMenuEvents.RightClick(IGalmeLiaMenuEvents.enuChartRightClick.enuChartRightClickMain, fX, fY)
            Return True
        End If
        If bSelected Then Return True
        ' Only presses that nothing else took reach the signals area handler.
        If nArea = enuChartArea.enuChartAreaSignals Then ProcessMouseDownInSignalsArea(nButton, nShift)
        Return False
    End Function

    Private Function IOTGraph_MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseMove
        Dim bHandled As Boolean
        If moPicture Is Nothing OrElse moDP Is Nothing Then Return False
        ' The active graph gets the moves while it is being placed or while the button is down,
        ' measured in its own area's scale rather than the area under the pointer.
        If Not moActiveGraph Is Nothing AndAlso (mbAddNewGraphStart OrElse mbMouseDown) Then
            Dim tgScale As tScale = matScales(moActiveGraph.GraphScale).tDevScale
            MakeScreenScale(tgScale)
            mlGraphScale = CType(moActiveGraph.GraphScale, enuChartArea)
            bHandled = moActiveGraph.MouseMove(nButton, nShift, fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight)
            If bHandled Then mbDirtyGraphs = True
        End If
        ' A move with the button down that the graph did not take is a drag of the chart.
        If Not bHandled AndAlso mbMouseDown Then
            mbMouseDragging = True
            bHandled = ProcessMouseMovement(nButton, fX, fY)
        End If
        ' Crosshairs follow every move, handled or not.
        ProcessCrossHairsMouseMove(fX, fY)
        ' The last pointer position is stored after handling, so the handlers above still see the
        ' previous one.
        mfMouseX = fX
        mfMouseY = fY
        UpdateMousePointer(nButton, bHandled, fX, fY)
        Return bHandled
    End Function

    Private Function IOTGraph_MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseUp
        Dim bHandled As Boolean
        If moPicture Is Nothing OrElse moDP Is Nothing Then Return False
        If Not moActiveGraph Is Nothing Then
            Dim tgScale As tScale = matScales(moActiveGraph.GraphScale).tDevScale
            MakeScreenScale(tgScale)
            bHandled = moActiveGraph.MouseUp(nButton, nShift, fX, fY, tgScale.fOriginX, tgScale.fOriginY, tgScale.fWidth, tgScale.fHeight)
            ' A new drawing is kept only while one is being placed, is not already listed and has
            ' some extent; a click that placed nothing is dropped.
            If mbAddNewGraphStart AndAlso Not mcolGraphs.Contains(moActiveGraph) AndAlso Not moActiveGraph.IsEmpty Then
                mcolGraphs.Add(moActiveGraph)
                ' The alert tools' drawing becomes an alert line of the program's alerts.
                Select Case mnGraphMode
                    Case enuPCDGraphMode.enuGraphModeAlert, enuPCDGraphMode.enuGraphModeSupResAlert, enuPCDGraphMode.enuGraphModeEightsAlert : SetGraphAlert()
                End Select
                ' The new drawing is added to the symbol's shared store.
                If Not goGraphicalObjects Is Nothing Then goGraphicalObjects.AddGraph(mtSymbolInfo.sSymbol, mtSymbolInfo.sCountry, mtSymbolInfo.sExchange, mtSymbolInfo.nSymbolType, moActiveGraph, Me)
            ElseIf bHandled Then
                ' An existing drawing that the release changed is reported like any other change.
                GraphChanged(moActiveGraph)
            End If
            mbAddNewGraphStart = False
            mbDirtyGraphs = True
        End If
        ' A plain left click, with no drag and nothing else handling it, goes to the crosshairs.
        If Not bHandled AndAlso Not mbMouseDragging AndAlso nButton = enuMouseButtons.enuLeftButton Then
            bHandled = ProcessCrosshairsMouseUp(fX, fY)
        End If
        ' The pane heights are saved to the template after resizing ends.
        If mbSizingPanes Then UpdateTemplateWithPaneHeights(True)
        ' Press and drag flags are cleared on every release, so the next press starts clean.
        ResetFlagsMouseDown()
        If bHandled Then moPicture.Refresh()
        Return bHandled
    End Function

    Private Function IOTGraph_MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single) As Boolean Implements IOTGraph.MouseScroll
        ' Without bars there is nothing to scroll, so the wheel is left to the picture.
        If moDP Is Nothing OrElse moDP.NumRec = 0 Then Return False
        ' The wheel works from the current bar count.
        MouseWheel(bScrollUp, mlNumRec)
        Return True
    End Function

    Private Function IOTGraph_DblClick(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.DblClick
        ' A double click edits the active graph; with none it is not handled.
        If Not moActiveGraph Is Nothing Then Return EditActiveGraph()
        Return False
    End Function

    Private Function IOTGraph_KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraph.KeyDown
        ' Delete deletes whether or not a graph is active; other keys go to the active graph.
        If nKeyCode = Keys.Delete Then Return DeleteGraph()
        If Not moActiveGraph Is Nothing Then Return moActiveGraph.KeyDown(nKeyCode, nShift)
        Return False
    End Function

    Private Function IOTGraph_Delete(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.Delete
        Return DeleteGraph()
    End Function

    Private Function IOTGraph_DoSettings(ByVal oParent As Object) As Boolean Implements IOTGraph.DoSettings
        Return EditActiveGraph()
    End Function

    Private Function IOTGraph_IsOutdated(ByVal oDP As IOTDP, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fYy As Single) As Boolean Implements IOTGraph.IsOutdated
        ' The chart never reports itself outdated.
        Return False
    End Function

    ''' <summary>
    ''' The chart has no properties through this interface and ignores any that are set.
    ''' </summary>
    Private Function IOTGraph_GetProperties(ByVal nPropId As Short) As Object Implements IOTGraph.GetProperties
        Return Nothing
    End Function

    Private Sub IOTGraph_SetProperties(ByVal nPropId As Short, ByVal oValue As Object) Implements IOTGraph.SetProperties
    End Sub

    ''' <summary>The chart's settings are its template's name.</summary>
    Private Function IOTGraph_GetSettings() As Object Implements IOTGraph.GetSettings
        Return If(moTemplate Is Nothing, Nothing, moTemplate.Name)
    End Function

    Private Sub IOTGraph_SetSettings(ByVal oValue As Object) Implements IOTGraph.SetSettings
        ' Only a template name is accepted; a name the manager does not return leaves the current
        ' template in place.
        If TypeOf oValue Is String AndAlso Not goChartTemplateMgr Is Nothing Then
            Dim oTemplate As CChartTemplate = goChartTemplateMgr.GetTemplate(CStr(oValue), False)
            If Not oTemplate Is Nothing Then Template = oTemplate
        End If
    End Sub

    Private Function IOTGraph_GetTag() As Object Implements IOTGraph.GetTag
        Return mlTag
    End Function

    Private Sub IOTGraph_SetTag(ByVal oValue As Object) Implements IOTGraph.SetTag
        ' The value has to convert to Integer, since CInt throws on text that is not numeric.
        mlTag = CInt(oValue)
    End Sub

    Private Property IOTGraph_DataObject() As IOTDP Implements IOTGraph.DataObject
        Get
            Return moDP
        End Get
        Set(ByVal oDP As IOTDP)
            ' The provider is held as COTDPBase, so only objects of that type can be set.
            moDP = CType(oDP, COTDPBase)
            SetDirty("DataObject")
        End Set
    End Property

    Private Property IOTGraph_GraphScale() As Integer Implements IOTGraph.GraphScale
        Get
            ' Always reports the whole-area scale (0), and setting it does nothing.
            Return enuChartArea.enuChartAreaZMin
        End Get
        Set(ByVal nScale As Integer)
        End Set
    End Property

    Private Property IOTGraph_Selected() As Boolean Implements IOTGraph.Selected
        Get
            ' Selection and focus are the same flag.
            Return mbHasFocus
        End Get
        Set(ByVal bSelected As Boolean)
            mbHasFocus = bSelected
        End Set
    End Property

    Private ReadOnly Property IOTGraph_Dirty() As Boolean Implements IOTGraph.Dirty
        Get
            ' Tells the picture whether a redraw is pending.
            Return mbRender
        End Get
    End Property

    Private ReadOnly Property IOTGraph_IsEmpty() As Boolean Implements IOTGraph.IsEmpty
        Get
            ' A chart with no provider counts as empty.
            Return moDP Is Nothing
        End Get
    End Property

    Private ReadOnly Property IOTGraph_Name() As String Implements IOTGraph.Name, IOTDataNotify.Name, IOTAnalyzeNotify.Name
        Get
            ' One property serves all three interfaces; with key "Chart3" it reads "Chart Chart3".
            Return "Chart " & msUniqueKey
        End Get
    End Property

    Private ReadOnly Property IOTGraph_PictureObject() As IOTPicture Implements IOTGraph.PictureObject
        Get
            Return moPicture
        End Get
    End Property

    Private ReadOnly Property IOTGraph_Type() As enuGraphType Implements IOTGraph.Type
        Get
            Return enuGraphType.enuGraphTypeChart
        End Get
    End Property

    ''' <summary>
    ''' A refresh only marks the chart dirty; drawing happens on the picture's next Draw.
    ''' </summary>
    Private Sub IOTGraph_Refresh() Implements IOTGraph.Refresh
        SetDirty("IOTGraph_Refresh")
    End Sub
#End Region

#Region "IOTGraphManager: the graphs and plots drawn on the chart"
    ''' <summary>A graph (a drawing or a plot's drawing object) joins the chart in a zone of it.</summary>
    Private Sub IOTGraphManager_AddGraph(ByVal oGraph As IOTGraph, ByVal nChartZone As enuPCDChartZone) Implements IOTGraphManager.AddGraph
        ' The chart stands in as both picture and manager for the graph.
        oGraph.Initialize(Me, Me, moDP)
        ' Zone numbers are used directly as area indexes, as the area enum lays out, so zone 17
        ' lands in pane 1; None or lower falls back to the price area.
        oGraph.GraphScale = If(nChartZone > enuPCDChartZone.enuChartZoneNone, CInt(nChartZone), CInt(enuChartArea.enuChartAreaPrice))
        ' A graph added twice is listed only once.
        If Not mcolGraphs.Contains(oGraph) Then mcolGraphs.Add(oGraph)
        mbDirtyGraphs = True
    End Sub

    ''' <summary>
    ''' The caller's reference is set to Nothing whether or not the graph belonged to this chart.
    ''' </summary>
    Private Sub IOTGraphManager_DeleteGraph(ByRef oGraph As Object) Implements IOTGraphManager.DeleteGraph
        Dim oTheGraph As IOTGraph = CType(oGraph, IOTGraph)
        ' Only a graph that was listed is ended; if it was the active graph it is let go first, so
        ' the chart keeps no reference to an ended graph.
        If mcolGraphs.Remove(oTheGraph) Then
            If moActiveGraph Is oTheGraph Then GraphDeActivate()
            oTheGraph.Terminate()
            mbDirtyGraphs = True
        End If
        oGraph = Nothing
    End Sub

    Private Function IOTGraphManager_CreateSystemPlot(ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As IOTSystemPlotEx Implements IOTGraphManager.CreateSystemPlot
        Dim oSystemPlot As IOTSystemPlotEx = New CSystemPlot
        ' Every system plot starts in the price plot zone whatever it plots.
        oSystemPlot.Initialize(Me, oDP, nPeriodicity, nCompression, sCaption, nPlotType, enuPCDChartZone.enuChartZonePricePlot)
        oSystemPlot.SetChild(oChild)
        oSystemPlot.ProgID = sProgId
        oSystemPlot.Name = sName
        ' The plot is listed only in mcolSystemPlots, under its key, and not in mcolPlots.
        mcolSystemPlots(sProgId & "_" & sName) = oSystemPlot
        Return oSystemPlot
    End Function

    ''' <summary>
    ''' Ends the plot and removes it from both mcolPlots and mcolSystemPlots, since it may be listed
    ''' in either.
    ''' </summary>
    Private Sub IOTGraphManager_DeleteSystemPlot(ByVal oSystemPlot As IOTSystemPlotEx) Implements IOTGraphManager.DeleteSystemPlot
        oSystemPlot.Terminate(False)
        mcolPlots.Remove(oSystemPlot)
        Dim nIndex As Integer = mcolSystemPlots.IndexOfValue(oSystemPlot)
        If nIndex >= 0 Then mcolSystemPlots.RemoveAt(nIndex)
        mbDirtyGraphs = True
    End Sub

    Private ReadOnly Property IOTGraphManager_OTPicture() As IOTPicture Implements IOTGraphManager.OTPicture
        Get
            ' Graphs asking for a picture get the chart itself, so their drawing goes through the
            ' chart.
            Return Me
        End Get
    End Property
#End Region

#Region "IOTDataNotify, IOTAnalyzeNotify: new data and new analysis"
    Private Sub IOTDataNotify_NotifyTick(ByVal oRTData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements IOTDataNotify.NotifyTick
        ' Only the last tick of a batch triggers a redraw, so a burst of ticks costs one refresh.
        If bLastTick Then
            SetDirty("NotifyTick")
            If mbVisible AndAlso Not moPicture Is Nothing Then moPicture.Refresh()
        End If
    End Sub

    Private Sub IOTDataNotify_NotifyBars(ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements IOTDataNotify.NotifyBars
        ' Bars for any timeframe other than the chart's own are ignored.
        If nPeriodicity <> mnPeriodicity OrElse nCompression <> mnCompression Then Exit Sub
        ' A locked left date keeps the view in place; otherwise the right edge follows the newest
        ' bar.
        If Not moDP Is Nothing AndAlso moDP.NumRec > 0 AndAlso Not mbLockLeftDate Then mdRightDate = moDP.Date(moDP.NumRec - 1)
        ' Plot recalculation waits for the next Draw.
        mbNeedToUpdatePlots = True
        SetDirty("NotifyBars")
        If mbVisible AndAlso Not moPicture Is Nothing Then moPicture.Refresh()
    End Sub

    Private Sub IOTDataNotify_NotifyChange(ByVal oRTData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTDataNotify.NotifyChange
        ' The provider is fetched again for the chart's own timeframe, whatever timeframe the
        ' message names.
        If Not moRTData Is Nothing Then moDP = CType(moRTData.DPObject(mnPeriodicity, mnCompression), COTDPBase)
        ' Unlike NotifyBars, this ignores the left-date lock and always moves the right edge to
        ' the newest bar.
        If Not moDP Is Nothing AndAlso moDP.NumRec > 0 Then mdRightDate = moDP.Date(moDP.NumRec - 1)
        mbNeedToUpdatePlots = True
        mbDirtyScale = True
        SetDirty("NotifyChange")
        If mbVisible AndAlso Not moPicture Is Nothing Then moPicture.Refresh()
    End Sub

    Private ReadOnly Property IOTDataNotify_IsChart() As Boolean Implements IOTDataNotify.IsChart
        Get
            ' Tells the data source that the listener is a chart.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' One handler serves both vote notifications, filtered by timeframe like the data
    ''' notifications.
    ''' </summary>
    Private Sub IOTAnalyzeNotify_NotifyVote(ByVal oAnalysis As IAnalyze, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTAnalyzeNotify.NotifyVote, IOTAnalyzeNotify.NotifyVoteDSS
        If nPeriodicity <> mnPeriodicity OrElse nCompression <> mnCompression Then Exit Sub
        UpdatePlots(False, False, True)
        SetDirty("NotifyVote")
    End Sub

    ''' <summary>
    ''' Analysis changes for the chart's timeframe recalculate the plots right away, unlike bar
    ''' updates, which wait for Draw.
    ''' </summary>
    Private Sub IOTAnalyzeNotify_NotifyChange(ByVal oAnalysis As IAnalyze, ByVal nMessage As IOTAnalyzeNotify.enuAnalysisChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTAnalyzeNotify.NotifyChange, IOTAnalyzeNotify.NotifyChangeDSS
        If nPeriodicity <> mnPeriodicity OrElse nCompression <> mnCompression Then Exit Sub
        UpdatePlots(False, False, True)
        SetDirty("NotifyAnalysisChange")
    End Sub
#End Region

    ''' <summary>
    ''' Releases everything Terminate releases and then drops the template, so a disposed chart has
    ''' no template left to apply.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Terminate()
        moTemplate = Nothing
    End Sub

    ''' <summary>The larger and the smaller of two values (the chart's own Min and Max take a series).</summary>
    Private Shared Function Max(ByVal fValue1 As Single, ByVal fValue2 As Single) As Single
        Return Math.Max(fValue1, fValue2)
    End Function

    Private Shared Function Min(ByVal fValue1 As Single, ByVal fValue2 As Single) As Single
        Return Math.Min(fValue1, fValue2)
    End Function

#Region "Events"
    Public Event TemplateChanged()
    Public Event ScaleAdjusted()
    Public Event ScaleAdjustReset()
    Public Event MouseWheelZoomReset()
    Public Event DeletedRightClickedItems()
#End Region

    ''' <summary>
    ''' The chart's rectangles, each the index of its scale in matScales. The price, volume, pane
    ''' (17 to 32), pane scale (33 to 48), Fibonacci and chevron areas carry the numbers of the
    ''' matching enuPCDChartZone, because the graphs' zones index the same table. Slots from 67 up
    ''' are the scales that CreateScale hands out.
    ''' </summary>
    Public Enum enuChartArea
        enuChartAreaZMin = 0
        ''' <summary>
        ''' Several names share one number: 0 is the whole area, and 1 is the price area, primary
        ''' chart, plot and graphs base.
        ''' </summary>
        enuChartAreaWholeArea = 0
        enuChartAreaPrice = 1
        Price = 1
        enuPrimaryChart = 1
        enuChartAreaPlot = 1
        enuChartAreaGraphsBase = 1
        ''' <summary>
        ''' The price scale, right scale, first separator and Plot5 all share index 2.
        ''' </summary>
        enuChartAreaPriceScale = 2
        enuChartAreaScaleRight = 2
        enuChartAreaSeparator1 = 2
        enuChartAreaPlot5 = 2
        enuChartAreaVolume = 3
        enuChartAreaVolumeScale = 4
        enuChartAreaStops = 5
        enuChartAreaFullPlot = 6
        enuChartAreaTitlePure = 7
        enuChartAreaDates = 8
        enuChartAreaSignals = 9
        enuChartAreaTitle = 10
        enuChartAreaSignalsTitle = 11
        enuChartAreaFullPlotScale = 12
        enuChartAreaTemplate = 13
        enuChartAreaBidAsk = 14
        enuChartAreaInformationLink = 15
        enuChartAreaControlsPanel = 16
        ''' <summary>
        ''' Panes 1 to 16 are areas 17 to 32, the range LoadTemplatePlots hides and resets.
        ''' </summary>
        enuChartAreaPlot1 = 17
        enuChartAreaPane1 = 17
        enuChartAreaIndicator0 = 17
        enuChartAreaPlot16 = 32
        enuChartAreaPane16 = 32
        enuChartAreaIndicator015 = 32
        enuChartAreaLast = 32
        ''' <summary>
        ''' Panes 17 to 32 use areas 33 to 48.
        ''' </summary>
        enuChartAreaPane17 = 33
        enuChartAreaPane32 = 48
        enuChartAreaFibST = 49
        enuChartAreaFibMT = 50
        enuChartAreaFibLT = 51
        ''' <summary>
        ''' Chevron and FibBT share 52, and no name has the value 53.
        ''' </summary>
        enuChartAreaChevron = 52
        enuChartAreaFibBT = 52
        enuChartAreaLockZoom = 54
        enuChartAreaLockTrade = 55
        enuChartAreaLockSymbol = 56
        enuChartAreaLockSynchronization = 57
        enuChartAreaLockLeftDate = 58
        enuChartAreaLockTimeFrame = 59
        enuChartAreaLockAutoScale = 60
        enuChartAreaLockGroup = 61
        enuChartAreaControlsMinimize = 62
        enuChartAreaControlsRestore = 63
        enuChartAreaControlsMaximize = 64
        enuChartAreaControlsClose = 65
        ''' <summary>
        ''' The highest area index; New sizes matScales and matPlotInfo from it.
        ''' </summary>
        enuChartAreaZMax = 66
    End Enum

End Class

''' <summary>A panel that holds a chart (the chart keeps one; no part fills it).</summary>
Public Class CChartPanel
End Class

''' <summary>A chart that stands in a window of its own (the main window closes them all together).</summary>
Public Class frmChartFloating
    Inherits ZenveLor.frmBase
End Class

''' <summary>The corner of the price area where the data values window stands.</summary>
Public Enum enuDataValuesWinPos
    ''' <summary>
    ''' The four corners, numbered 0 to 3.
    ''' </summary>
    enuTopLeftWin = 0
    enuTopRightWin = 1
    enuBottomLeftWin = 2
    enuBottomRightWin = 3
End Enum
