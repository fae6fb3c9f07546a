' Declares the COM drawing contract handed to IOTSystem.CreatePlot, with Price, Volume and Full
' groups of line, indicator, polyline and text calls. Positions are given as record numbers paired
' with Single values, and styling is given as an Integer colour, an enuLineStyle and a Short
' width. Every Full member except PlotFullHeatmap also takes ByRef scale minimum and maximum
' arrays.
Option Strict Off
Option Explicit On

<System.Runtime.InteropServices.Guid("5A1DF92D-8B60-4442-9F73-1606DFE7B0F1")> _
Public Interface IOTSystemPlot
    ''' <summary>
    ''' Each Price line form takes a start and an end, each as a record paired with a value, then
    ''' colour, style and width.
    ''' </summary>
    Sub PlotPriceLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    ''' <summary>
    ''' Adds an enuBarPos for each end of the line.
    ''' </summary>
    Sub PlotPriceLineEx(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal nStartBarPos As ZenveLor.enuBarPos, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal nEndBarPos As ZenveLor.enuBarPos, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)
    ''' <summary>
    ''' Start and end records are Single rather than Integer, so positions between records can be
    ''' passed; there are no bar-position arguments.
    ''' </summary>
    Sub PlotPriceLineExEx(ByVal fStartRecord As Single, ByVal fStartValue As Single, ByVal fEndRecord As Single, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)
    ''' <summary>
    ''' Indicator members take a record range and a ByRef afValues array; PolyLine members take
    ''' paired anRecords and afValues arrays, with nNumValues as the count.
    ''' </summary>
    Sub PlotPriceIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    Sub PlotPricePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    ''' <summary>
    ''' The long Text overload adds width, height, an untyped colour, a ByRef untyped font and an
    ''' enuTextFormat; the short overload takes only record, value and text.
    ''' </summary>
    Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As ZenveLor.enuTextFormat)
    Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)
    ''' <summary>
    ''' X and Y are two-dimensional Single arrays, so one call carries several lines, with nNumLines
    ''' and one-dimensional arrays for point counts, boxes, style indexes, colours, styles and
    ''' widths.
    ''' </summary>
    Sub PlotPriceMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As ZenveLor.enuLineStyle, ByRef anLineWidth() As Short)
    Sub PlotPriceVerticalMarker(ByVal lRecords As Integer, ByVal fHigh As Single, ByVal fLow As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    ''' <summary>
    ''' Volume members take the same argument shapes as their Price namesakes, except that signals
    ''' are passed as an IOTSignals object.
    ''' </summary>
    Sub PlotVolumeSignals(ByVal oSignal As ZenveLor.IOTSignals)
    Sub PlotVolumeLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    Sub PlotVolumeIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    Sub PlotVolumePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short)
    Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As ZenveLor.enuTextFormat)
    Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)
    ''' <summary>
    ''' The scale arrays are ByRef, so the callee can change or replace the caller's arrays, and the
    ''' same arrays can be handed to each Full call.
    ''' </summary>
    Sub PlotFullSignals(ByVal oSignal As ZenveLor.IOTSignals, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullPolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal lLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As ZenveLor.enuTextFormat)
    Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullHistogram(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    ''' <summary>
    ''' Takes only the two scale arrays; PlotFullScaleCustom adds a tick count with tick values and
    ''' labels, a default-labels flag and a scale colour.
    ''' </summary>
    Sub PlotFullScaleAuto(ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Sub PlotFullScaleCustom(ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal bDefaultLabels As Boolean, ByVal lScaleColor As Integer)
    Sub PlotFullMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As ZenveLor.enuLineStyle, ByRef anLineWidth() As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    ''' <summary>
    ''' Takes a record range with high and low values and no scale arrays, despite sitting among the
    ''' Full members.
    ''' </summary>
    Sub PlotPriceEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)
    ''' <summary>
    ''' Receives its range as scalar fMinValue and fMaxValue instead of the scale arrays, plus a
    ''' line count and a ByRef colour array.
    ''' </summary>
    Sub PlotFullHeatmap(ByVal fValue As Single, ByVal fMinValue As Single, ByVal fMaxValue As Single, ByVal nNumLines As Integer, ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef alLineColor() As Integer)
End Interface
