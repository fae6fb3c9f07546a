Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Collections.Generic

''' <summary>
''' The chart's core: its areas, its state, and the IOTGraph, IOTDataNotify and IOTAnalyzeNotify
''' members through which the drawing surface (CGDIPlus), the data and the analysis drive it.
''' </summary>
Partial Public Class CChart

    Public Delegate Sub UpdateTitleEventHandler(ByVal sTitle As String)
    Public Delegate Sub SetTimeframeEventHandler(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

    ''' <summary>
    ''' The chart's rectangles, each the index of its scale in matScales. The price, volume, pane
    ''' (17 to 32), pane scale (33 to 48), Fibonacci and chevron areas carry the numbers of the
    ''' matching enuPCDChartZone, because the graphs' zones index the same table. Slots from 67 up
    ''' are the scales that CreateScale hands out.
    ''' </summary>
    Public Enum enuChartArea
        enuChartAreaZMin = 0
        enuChartAreaWholeArea = 0
        enuChartAreaPrice = 1
        Price = 1
        enuPrimaryChart = 1
        enuChartAreaPlot = 1
        enuChartAreaGraphsBase = 1
        enuChartAreaPriceScale = 2
        enuChartAreaScaleRight = 2
        enuChartAreaSeparator1 = 2
        enuChartAreaPlot5 = 2
        enuChartAreaVolume = 3
        enuChartAreaVolumeScale = 4
        enuChartAreaStops = 5
        enuChartAreaTitle = 6
        enuChartAreaTitlePure = 7
        enuChartAreaDates = 8
        enuChartAreaSignals = 9
        enuChartAreaSignalsTitle = 10
        enuChartAreaFullPlot = 11
        enuChartAreaFullPlotScale = 12
        enuChartAreaTemplate = 13
        enuChartAreaBidAsk = 14
        enuChartAreaInformationLink = 15
        enuChartAreaControlsPanel = 16
        enuChartAreaPlot1 = 17
        enuChartAreaPane1 = 17
        enuChartAreaIndicator0 = 17
        enuChartAreaPlot16 = 32
        enuChartAreaPane16 = 32
        enuChartAreaIndicator015 = 32
        enuChartAreaLast = 32
        enuChartAreaPane17 = 33
        enuChartAreaPane32 = 48
        enuChartAreaFibST = 49
        enuChartAreaFibMT = 50
        enuChartAreaFibLT = 51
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
        enuChartAreaZMax = 66
    End Enum

End Class

''' <summary>The corner of the price area where the data values window stands.</summary>
Public Enum enuDataValuesWinPos
    enuTopLeftWin = 0
    enuTopRightWin = 1
    enuBottomLeftWin = 2
    enuBottomRightWin = 3
End Enum
