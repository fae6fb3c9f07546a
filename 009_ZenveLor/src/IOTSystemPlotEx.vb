' Declares the extended plot contract. Initialize takes the graph manager, DP, timeframe, caption,
' plot type and plot area, and the drawing members mirror IOTSystemPlot's Price, Volume and Full
' calls. The contract also carries state: DP, ProgID, PlotArea, DisablePlotting, Selected, Name,
' an Object child slot, a palette lookup and a MouseHandled check. It does not inherit
' IOTSystemPlot, so a reference of this type is not accepted where IOTSystemPlot is required
' unless the object implements both. Its last members let the platform test for, add, count and
' fetch IOTGraph objects.
Option Strict Off
Option Explicit On

<System.Runtime.InteropServices.Guid("F4701693-3A49-490D-80F8-A69BA26B2E5E")> _
Public Interface IOTSystemPlotEx
    ''' <summary>
    ''' This is the only member that takes the graph manager, periodicity, compression, caption and
    ''' plot type, all exposed read-only elsewhere here; DP and PlotArea, also passed here, have
    ''' setters of their own.
    ''' </summary>
    Sub Initialize(ByVal oManager As ZenveLor.IOTGraphManager, ByVal oDP As ZenveLor.IOTDP, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal nPlotType As ZenveLor.enuPlotType, ByVal nPlotarea As ZenveLor.enuPCDChartZone)
    Property DP() As IOTDP
    Sub Terminate(ByVal bGraphsOnly As Boolean)
    ReadOnly Property GraphManager() As ZenveLor.IOTGraphManager
    ReadOnly Property Periodicity() As ZenveLor.enuPeriodicity
    ReadOnly Property Compression() As Short
    ''' <summary>
    ''' The child is passed as an untyped Object, so any type can be stored and, under Option Strict
    ''' Off, callers reach its members by late binding.
    ''' </summary>
    Function GetChild() As Object
    Sub SetChild(ByVal oVal As Object)
    Property ProgID() As String
    Property PlotArea() As ZenveLor.enuPCDChartZone
    Property DisablePlotting() As Boolean
    Property Selected() As Boolean
    ''' <summary>
    ''' As the Default property, Palette lets callers write plot(nIndex) to get an Integer palette
    ''' entry for an enuPCDPalette index.
    ''' </summary>
    Default ReadOnly Property Palette(ByVal nPalletIndex As ZenveLor.enuPCDPalette) As Integer
    ''' <summary>
    ''' IOTSystemPlot has no Price signal member and plots signals only in the Volume and Full
    ''' areas.
    ''' </summary>
    Sub PlotPriceSignals(ByVal oSignals As ZenveLor.IOTSignals)
    Sub PlotPriceLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    Sub PlotPriceIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    Sub PlotPricePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As ZenveLor.enuTextFormat)
    Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)
    Sub PlotPriceMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As ZenveLor.enuLineStyle, ByRef anLineWidth() As Short)
    Sub PlotPriceVerticalMarker(ByVal lRecords As Integer, ByVal fHigh As Single, ByVal fLow As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    ''' <summary>
    ''' Neither PlotPriceEllipse nor PlotPriceArrow is in IOTSystemPlot; both take an Integer X with
    ''' a Single Y, and the arrow takes a direction flag and a fill colour instead of line settings.
    ''' </summary>
    Sub PlotPriceEllipse(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal fRadius As Single, ByVal nLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)
    Sub PlotPriceArrow(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal bArrowUp As Boolean, ByVal nFillColor As Integer)
    ''' <summary>
    ''' Matches IOTSystemPlot's Ex form with an enuBarPos at each end; this interface has no ExEx
    ''' form with Single records.
    ''' </summary>
    Sub PlotPriceLineEx(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal nStartBarPos As ZenveLor.enuBarPos, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal nEndBarPos As ZenveLor.enuBarPos, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)
    Sub PlotVolumeSignals(ByVal oSignal As ZenveLor.IOTSignals)
    Sub PlotVolumeLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    Sub PlotVolumeIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    Sub PlotVolumePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As ZenveLor.enuTextFormat)
    Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)
    ''' <summary>
    ''' As in IOTSystemPlot, the Full members take ByRef scale minimum and maximum arrays;
    ''' PlotFullHeatmap is not part of this interface.
    ''' </summary>
    Sub PlotFullSignals(ByVal oSignal As ZenveLor.IOTSignals, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullPolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As ZenveLor.enuTextFormat)
    Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullHistogram(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullScaleAuto(ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullScaleCustom(ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal bDefaultLabels As Boolean, ByVal lScaleColor As Integer)
    Sub PlotFullMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As ZenveLor.enuLineStyle, ByRef anLineWidth() As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotPriceEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)
    ''' <summary>
    ''' Name is read/write and Initialize takes no name, so Name is set separately from the caption.
    ''' </summary>
    ReadOnly Property PlotType() As ZenveLor.enuPlotType
    Property Name() As String
    ReadOnly Property Caption() As String
    ''' <summary>
    ''' Takes a point, an origin point, a width and a height, all Single, and returns Boolean.
    ''' </summary>
    Function MouseHandled(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
    ''' <summary>
    ''' PLATFORM INTERNAL USE ONLY
    ''' </summary>
    Function ContainsGraph(ByVal oFindGraph As IOTGraph) As Boolean
    ''' <summary>
    ''' PLATFORM INTERNAL USE ONLY
    ''' </summary>
    Sub AddGraph(ByVal oGraphToAdd As IOTGraph, ByVal nZone As enuPCDChartZone)
    ''' <summary>
    ''' PLATFORM INTERNAL USE ONLY
    ''' </summary>
    Function NumGraphs() As Integer
    ''' <summary>
    ''' PLATFORM INTERNAL USE ONLY
    ''' </summary>
    Function GetGraph(ByVal lIndex As Integer) As ZenveLor.IOTGraph

End Interface
