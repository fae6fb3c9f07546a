Imports System.Runtime.InteropServices

<Guid("9E550BC1-C437-4C98-BCA4-AAEFBE0EEB34")>
Public Enum enuPCDChartZone
    ''' <summary>
    ''' Negative zones lie outside every plot range: None is -1 and SystemPlot -2.
    ''' </summary>
    enuChartZoneNone = -1
    enuChartZoneSystemPlot = -2                                  'zone that includes system plots and buy/sell flag lines

    ''' <summary>
    ''' The fixed zones run 1 to 5; no member uses 6 to 16.
    ''' </summary>
    enuChartZonePricePlot = 1                                   'main price plot area
    enuChartZonePriceScale = enuChartZonePricePlot + 1          'price side of the left scale for price plot (right scale, if time bar)
    enuChartZoneVolumePlot = enuChartZonePriceScale + 1         'main volume plot area
    enuChartZoneVolumeScale = enuChartZoneVolumePlot + 1        'volume side of the right scale for volume plot (left scale, if time bar)
    enuChartZoneStops = enuChartZoneVolumeScale + 1             'Hidden zone where cobadraw.stop objects are drawn

    ''' <summary>
    ''' Every later value is derived from this count; changing it moves all plot, scale, Fibonacci
    ''' and chevron zones.
    ''' </summary>
    enuNumPlotAreas = 16


    ''' <summary>
    ''' Plot n is enuNumPlotAreas + n, so Plot1 is 17 and Plot16 is 32.
    ''' </summary>
    enuChartZonePlot1 = enuNumPlotAreas + 1
    enuChartZonePlot2 = enuNumPlotAreas + 2
    enuChartZonePlot3 = enuNumPlotAreas + 3
    enuChartZonePlot4 = enuNumPlotAreas + 4
    enuChartZonePlot5 = enuNumPlotAreas + 5
    enuChartZonePlot6 = enuNumPlotAreas + 6
    enuChartZonePlot7 = enuNumPlotAreas + 7
    enuChartZonePlot8 = enuNumPlotAreas + 8
    enuChartZonePlot9 = enuNumPlotAreas + 9
    enuChartZonePlot10 = enuNumPlotAreas + 10
    enuChartZonePlot11 = enuNumPlotAreas + 11
    enuChartZonePlot12 = enuNumPlotAreas + 12
    enuChartZonePlot13 = enuNumPlotAreas + 13
    enuChartZonePlot14 = enuNumPlotAreas + 14
    enuChartZonePlot15 = enuNumPlotAreas + 15
    enuChartZonePlot16 = enuNumPlotAreas + 16

    ''' <summary>
    ''' Scales follow the plots: PlotScale1 is 33 and PlotScale16 is 48, so each scale is its plot +
    ''' 16.
    ''' </summary>
    enuChartZonePlotScale1 = enuChartZonePlot16 + 1
    enuChartZonePlotScale2 = enuChartZonePlotScale1 + 1
    enuChartZonePlotScale3 = enuChartZonePlotScale2 + 1
    enuChartZonePlotScale4 = enuChartZonePlotScale3 + 1
    enuChartZonePlotScale5 = enuChartZonePlotScale4 + 1
    enuChartZonePlotScale6 = enuChartZonePlotScale5 + 1
    enuChartZonePlotScale7 = enuChartZonePlotScale6 + 1
    enuChartZonePlotScale8 = enuChartZonePlotScale7 + 1
    enuChartZonePlotScale9 = enuChartZonePlotScale8 + 1
    enuChartZonePlotScale10 = enuChartZonePlotScale9 + 1
    enuChartZonePlotScale11 = enuChartZonePlotScale10 + 1
    enuChartZonePlotScale12 = enuChartZonePlotScale11 + 1
    enuChartZonePlotScale13 = enuChartZonePlotScale12 + 1
    enuChartZonePlotScale14 = enuChartZonePlotScale13 + 1
    enuChartZonePlotScale15 = enuChartZonePlotScale14 + 1
    enuChartZonePlotScale16 = enuChartZonePlotScale15 + 1

    ''' <summary>
    ''' FibST is 49, FibMT 50, FibLT 51, and the chevron zone below is 52.
    ''' </summary>
    enuChartZoneFibST = enuChartZonePlotScale16 + 1             'Chart zone for short-term fibonacci retracement/extension
    enuChartZoneFibMT = enuChartZoneFibST + 1                   'chart zone for medium-term fibonacci retracement/extension
    enuChartZoneFibLT = enuChartZoneFibMT + 1                   'Chart zone for long-term fibonacci retracement/extension

    enuChartZoneChevron = enuChartZoneFibLT + 1                 'Chart zone for plots that graph cheveron
End Enum
