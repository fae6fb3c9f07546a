''' <summary>
''' Abstract drawing target for systems. Most IOTSystemPlot members are implemented directly by
''' MustOverride declarations, so interface calls land unchanged on the derived class that does the
''' drawing. Members come in families, and among them only Full* methods take
''' afScaleMinValue/afScaleMaxValue arrays. The two signal-plotting interface members are
''' implemented privately and forward IOTSignals to overloads typed as CSignalsExBase. Ellipse,
''' arrow, Palette and the WithColors variants have no Implements clause, so callers reach them only
''' through a CSystemPlotBase reference, not through IOTSystemPlot.
''' </summary>
Public MustInherit Class CSystemPlotBase
    Implements IOTSystemPlot
    ''' <summary>
    ''' Protected for derived classes; nothing in this class assigns or reads it.
    ''' </summary>
    Protected moDP As COTDPBase
    ''' <summary>
    ''' Like moDP, left for derived classes to set and use.
    ''' </summary>
    Protected msProgID As String
    ''' <summary>
    ''' Like the other ByRef scale-array drawers, it lets an implementation replace the caller's
    ''' min/max arrays, not just write into their elements.
    ''' </summary>
    Public MustOverride Sub PlotFullHistogram(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlot.PlotFullHistogram
    Public MustOverride Sub PlotFullIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlot.PlotFullIndicator
    ''' <summary>
    ''' Connects two (record, value) points, the same shape as PlotPriceLine and PlotVolumeLine plus
    ''' the scale arrays.
    ''' </summary>
    Public MustOverride Sub PlotFullLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlot.PlotFullLine
    ''' <summary>
    ''' afX and afY are two-dimensional. The one-dimensional arrays (point counts, style indexes,
    ''' colors, styles, widths) give one entry per line alongside nNumLines, the only line count
    ''' passed.
    ''' </summary>
    Public MustOverride Sub PlotFullMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As enuLineStyle, ByRef anLineWidth() As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single) Implements IOTSystemPlot.PlotFullMultiPolyLine
    Public Overloads MustOverride Sub PlotPriceVerticalMarker(ByVal lRecord As Integer, ByVal fHigh As Single, ByVal fLow As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlot.PlotPriceVerticalMarker
    ''' <summary>
    ''' Ellipse and arrow take an Integer x and a Single y and carry no Implements clause, so they
    ''' are outside IOTSystemPlot.
    ''' </summary>
    Public MustOverride Sub PlotPriceEllipse(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal fRadius As Single, ByVal nLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    Public MustOverride Sub PlotPriceArrow(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal bArrowUp As Boolean, ByVal nFillColor As Integer)


    ''' <summary>
    ''' Each end also takes an enuBarPos. PlotPriceLineExEx below instead takes Single record
    ''' positions, so its ends can fall between whole records.
    ''' </summary>
    Public MustOverride Sub PlotPriceLineEx(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal nStartBarPos As enuBarPos, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal nEndBarPos As enuBarPos, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlot.PlotPriceLineEx
    Public MustOverride Sub PlotPriceLineExEx(ByVal fStartRecord As Single, ByVal fStartValue As Single, ByVal fEndRecord As Single, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlot.PlotPriceLineExEx
    Public MustOverride Sub PlotPriceMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As enuLineStyle, ByRef anLineWidth() As Short) Implements IOTSystemPlot.PlotPriceMultiPolyLine
    ''' <summary>
    ''' Price text and volume text each have two overloads that implement the matching interface
    ''' overloads. The long form adds size, color, font and format, with color and font passed as
    ''' Object and the font ByRef.
    ''' </summary>
    Public MustOverride Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef oFont As Object, ByVal nFormat As enuTextFormat) Implements IOTSystemPlot.PlotPriceText
    Public MustOverride Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String) Implements IOTSystemPlot.PlotPriceText
    Public MustOverride Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef oFont As Object, ByVal nFormat As enuTextFormat) Implements IOTSystemPlot.PlotVolumeText
    Public MustOverride Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String) Implements IOTSystemPlot.PlotVolumeText
    ' Abstract interface: void
    Public MustOverride Sub PlotFullPolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlot.PlotFullPolyLine
    ''' <summary>
    ''' The auto form works only from the min/max arrays. The custom form also takes nNumTicks, tick
    ''' values and labels, a flag for default labels, and a scale color.
    ''' </summary>
    Public MustOverride Sub PlotFullScaleAuto(ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlot.PlotFullScaleAuto
    Public MustOverride Sub PlotFullScaleCustom(ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal bDefaultLabels As Boolean, ByVal lScaleColor As Integer) Implements IOTSystemPlot.PlotFullScaleCustom
    ''' <summary>
    ''' Takes the concrete CSignalsExBase; IOTSystemPlot_PlotFullSignals below converts the
    ''' interface's IOTSignals into it.
    ''' </summary>
    Public MustOverride Sub PlotFullSignals(ByVal oSignals As CSignalsExBase, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    Public MustOverride Sub PlotPriceEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlot.PlotPriceEngulfRect
    Public MustOverride Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef oFont As Object, ByVal nFormat As enuTextFormat) Implements IOTSystemPlot.PlotFullText
    Public MustOverride Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlot.PlotFullText
    ''' <summary>
    ''' Unlike the other Full* drawers, it takes no scale arrays. It gets a value with its min and
    ''' max, a line count, a record range and a color array.
    ''' </summary>
    Public MustOverride Sub PlotFullHeatmap(ByVal fValue As Single, ByVal fMinValue As Single, ByVal fMaxValue As Single, ByVal nNumLines As Integer, ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef alLineColor() As Integer) Implements IOTSystemPlot.PlotFullHeatmap
    Public MustOverride Sub PlotPriceIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlot.PlotPriceIndicator
    Public MustOverride Sub PlotPriceLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlot.PlotPriceLine
    ''' <summary>
    ''' Poly-line forms pass parallel anRecords and afValues arrays, with nNumValues as the point
    ''' count.
    ''' </summary>
    Public MustOverride Sub PlotPricePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlot.PlotPricePolyLine
    Public MustOverride Sub PlotVolumeLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlot.PlotVolumeLine
    Public MustOverride Sub PlotVolumePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlot.PlotVolumePolyLine
    Public MustOverride Sub PlotVolumeIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlot.PlotVolumeIndicator
    Public MustOverride Sub PlotVolumeSignals(ByVal oSignals As CSignalsExBase)
    ''' <summary>
    ''' Indexed by enuPCDPalette and returning an Integer, the same type used for lLineColor
    ''' throughout.
    ''' </summary>
    Public MustOverride ReadOnly Property Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer

    ''' <summary>
    ''' WithColors variants replace the single lLineColor with an alLineColor array. These first
    ''' three take even their scale arrays ByVal, so unlike PlotFullHistogram an implementation can
    ''' write into the caller's arrays but cannot replace them.
    ''' </summary>
    Public MustOverride Sub PlotFullHistogramWithColors(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByVal afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByVal afScaleMinValue() As Single, ByVal afScaleMaxValue() As Single)
    Public MustOverride Sub PlotFullIndicatorWithColors(ByVal nStartRecord As Integer, ByVal nEndRecord As Integer, ByVal afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByVal afScaleMinValue() As Single, ByVal afScaleMaxValue() As Single)
    Public MustOverride Sub PlotFullPolyLineWithColors(ByVal anRecords() As Integer, ByVal afValues() As Single, ByVal nNumRec As Integer, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByVal afScaleMinValue() As Single, ByVal afScaleMaxValue() As Single)
    Public MustOverride Sub PlotPriceIndicatorWithColors(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    Public MustOverride Sub PlotPricePolyLineWithColors(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    Public MustOverride Sub PlotVolumeIndicatorWithColors(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    Public MustOverride Sub PlotVolumePolyLineWithColors(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    ''' <summary>
    ''' The interface passes IOTSignals, which is implicitly converted to CSignalsExBase for the
    ''' call; an object of another type fails that conversion at run time.
    ''' </summary>
    Private Sub IOTSystemPlot_PlotFullSignals(ByVal oSignals As IOTSignals, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlot.PlotFullSignals
        PlotFullSignals(oSignals, afScaleMinValue, afScaleMaxValue)
    End Sub
    ''' <summary>
    ''' Same forwarding as PlotFullSignals, for the volume signals.
    ''' </summary>
    Private Sub IOTSystemPlot_PlotVolumeSignals(ByVal oSignals As IOTSignals) Implements IOTSystemPlot.PlotVolumeSignals
        PlotVolumeSignals(oSignals)
    End Sub

End Class
