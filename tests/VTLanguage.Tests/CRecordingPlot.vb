''' <summary>
''' A chart plot that keeps the lines and scales it is asked to draw (kind, records, values, colour),
''' so a test sees what the script language or a system sends to the chart.
''' </summary>
Public Class CRecordingPlot
    Inherits CSystemPlotBase

    ''' <summary>
    ''' Every recorded call is one Object array: element 0 is a kind tag such as "Indicator" or
    ''' "ScaleAuto", and the rest are chosen arguments in a fixed order per kind. Tests read entries
    ''' by index, so reordering an Add breaks them. Tests also pick an entry with Single on the tag,
    ''' so two calls of the same kind in one run make that lookup throw.
    ''' </summary>
    Public ReadOnly Calls As New List(Of Object())

    ''' <summary>
    ''' Keeps the record range, the level and the values. Colour, style, width and both scale arrays
    ''' are dropped, so a test can check where a histogram sits but not how it is drawn.
    ''' </summary>
    Public Overrides Sub PlotFullHistogram(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        ' The values array goes into the entry as passed, with no copy made here. The test
        ' therefore sees its elements as they stand when it reads them.
        Calls.Add({"Histogram", lStartRecord, lEndRecord, fLevel, afValues})
    End Sub
    ''' <summary>
    ''' Indicator layout is 1 start record, 2 end record, 3 values, 4 colour and 5 width, with the
    ''' width boxed as Short. For a script Plot of {MinValue, 5, MinValue, 7, MinValue} in red at
    ''' width 3, the tests expect 1 and 3, then 5, 6, 7 at value indices 1 to 3, then red's Win32
    ''' value and 3S.
    ''' </summary>
    Public Overrides Sub PlotFullIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        Calls.Add({"Indicator", lStartRecord, lEndRecord, afValues, lLineColor, nLineWidth})
    End Sub
    ''' <summary>
    ''' Line layout is start record, start value, end record, end value and colour, with style and
    ''' width dropped. A trend from record 1 at 5 to record 3 at 7 is read back as {1, 5.0F, 3,
    ''' 7.0F}, the values staying Single.
    ''' </summary>
    Public Overrides Sub PlotFullLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        Calls.Add({"Line", lStartRecord, fStartValue, lEndRecord, fEndValue, lLineColor})
    End Sub
    ''' <summary>
    ''' This and every other override with an empty body keeps no trace. A call to one of them
    ''' cannot be checked, and a Single lookup for it finds nothing.
    ''' </summary>
    Public Overrides Sub PlotFullMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As enuLineStyle, ByRef anLineWidth() As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
    End Sub
    Public Overloads Overrides Sub PlotPriceVerticalMarker(ByVal lRecord As Integer, ByVal fHigh As Single, ByVal fLow As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotPriceEllipse(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal fRadius As Single, ByVal nLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotPriceArrow(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal bArrowUp As Boolean, ByVal nFillColor As Integer)
    End Sub
    Public Overrides Sub PlotPriceLineEx(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal nStartBarPos As enuBarPos, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal nEndBarPos As enuBarPos, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotPriceLineExEx(ByVal fStartRecord As Single, ByVal fStartValue As Single, ByVal fEndRecord As Single, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotPriceMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As enuLineStyle, ByRef anLineWidth() As Short)
    End Sub
    Public Overrides Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef oFont As Object, ByVal nFormat As enuTextFormat)
    End Sub
    Public Overrides Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)
    End Sub
    Public Overrides Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef oFont As Object, ByVal nFormat As enuTextFormat)
    End Sub
    Public Overrides Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)
    End Sub
    Public Overrides Sub PlotFullPolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    End Sub
    ''' <summary>
    ''' Keeps both scale arrays, which hold one bound per record. For a flat line at -5 over three
    ''' records, the tests expect -5.05 in each minimum and -4.95 in each maximum.
    ''' </summary>
    Public Overrides Sub PlotFullScaleAuto(ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        Calls.Add({"ScaleAuto", afScaleMinValue, afScaleMaxValue})
    End Sub
    ''' <summary>
    ''' Only the tick count, the tick values and their labels are kept. The scale bounds, the
    ''' default-label flag and the scale colour are not.
    ''' </summary>
    Public Overrides Sub PlotFullScaleCustom(ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal bDefaultLabels As Boolean, ByVal lScaleColor As Integer)
        Calls.Add({"ScaleCustom", nNumTicks, afValues, asText})
    End Sub
    Public Overrides Sub PlotFullSignals(ByVal oSignals As CSignalsExBase, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    End Sub
    Public Overrides Sub PlotPriceEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef oFont As Object, ByVal nFormat As enuTextFormat)
    End Sub
    Public Overrides Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
    End Sub
    Public Overrides Sub PlotFullHeatmap(ByVal fValue As Single, ByVal fMinValue As Single, ByVal fMaxValue As Single, ByVal nNumLines As Integer, ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef alLineColor() As Integer)
    End Sub
    ''' <summary>
    ''' Same layout as the full indicator under its own tag, so the two kinds are told apart by the
    ''' tag alone and a test for one never matches the other.
    ''' </summary>
    Public Overrides Sub PlotPriceIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
        Calls.Add({"PriceIndicator", lStartRecord, lEndRecord, afValues, lLineColor, nLineWidth})
    End Sub
    Public Overrides Sub PlotPriceLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotPricePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotVolumeLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotVolumePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotVolumeIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotVolumeSignals(ByVal oSignals As CSignalsExBase)
    End Sub
    ''' <summary>
    ''' Every palette index answers 0, whatever is asked. Any colour the code under test takes from
    ''' the palette therefore comes out as 0 rather than a real colour, and a test should not expect
    ''' one.
    ''' </summary>
    Public Overrides ReadOnly Property Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer
        Get
            Return 0
        End Get
    End Property
    Public Overrides Sub PlotFullHistogramWithColors(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByVal afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByVal afScaleMinValue() As Single, ByVal afScaleMaxValue() As Single)
    End Sub
    ''' <summary>
    ''' Keeps one colour per value instead of a single colour, at index 4 after start, end and
    ''' values. Style, width and both scale arrays are dropped.
    ''' </summary>
    Public Overrides Sub PlotFullIndicatorWithColors(ByVal nStartRecord As Integer, ByVal nEndRecord As Integer, ByVal afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByVal afScaleMinValue() As Single, ByVal afScaleMaxValue() As Single)
        Calls.Add({"IndicatorWithColors", nStartRecord, nEndRecord, afValues, alLineColor})
    End Sub
    Public Overrides Sub PlotFullPolyLineWithColors(ByVal anRecords() As Integer, ByVal afValues() As Single, ByVal nNumRec As Integer, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByVal afScaleMinValue() As Single, ByVal afScaleMaxValue() As Single)
    End Sub
    Public Overrides Sub PlotPriceIndicatorWithColors(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotPricePolyLineWithColors(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotVolumeIndicatorWithColors(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
    Public Overrides Sub PlotVolumePolyLineWithColors(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByVal alLineColor() As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
    End Sub
End Class
