' Exposes a plot object through the IOTSystemPlotEx interface. Most interface members land on
' private wrappers that call the same-named member through Me, while the remaining ones bind by
' Implements clauses on abstract members that a subclass must provide. DP and ProgID read and
' write fields held in CSystemPlotBase, so the class view and the interface view share one state.
' Some wrappers also bridge type differences, narrowing IOTDP to COTDPBase and IOTSignals to the
' signals type the plotting member takes, so interface callers must pass objects of those derived
' classes.
Imports System.Runtime.InteropServices

''' <summary>
''' Implements IOTSystemPlotEx by forwarding each private interface member to the matching abstract
''' member, so subclasses only override the typed methods.
''' </summary>
Public MustInherit Class CSystemPlotExBase
    Inherits CSystemPlotBase
    Implements IOTSystemPlotEx

    ''' <summary>
    ''' Wraps the protected moDP field; the setter has no try/catch because it only assigns a field.
    ''' </summary>
    Public Overloads Property DP() As COTDPBase
        Get
            ' Catch any errors here to prevent killing the UI
            Dim sRet As String = String.Empty
            ' Declared with no initializer, so it keeps its default of Nothing when the filter
            ' below accepts an exception, and the getter then returns Nothing.
            Dim ret As COTDPBase
            Try
                ret = MyBase.moDP
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sRet)
                ' Err.Number and Err.Description are filled from the caught exception by the
                ' Visual Basic runtime on entry to the Catch. The native details are whatever sRet
                ' holds after the filter call, and that text starts empty.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sRet, False)
            End Try
            ' Reached on both paths, so a logged failure never escapes this getter.
            Return ret
        End Get
        Set(ByVal value As COTDPBase)
            ' No check is made, so Nothing is accepted here and is later returned by both this
            ' getter and the interface DP getter.
            MyBase.moDP = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps the protected msProgID field; it stays Nothing until something assigns it.
    ''' </summary>
    Public Property ProgID() As String Implements IOTSystemPlotEx.ProgID
        Get
            ' Catch any errors here to prevent killing the UI
            Dim sRet As String = String.Empty
            ' As in DP, it stays Nothing if an exception is filtered and logged.
            Dim ret As String
            Try
                ' Reads the same base field that the setter below writes, with no copying or
                ' conversion.
                ret = MyBase.msProgID
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sRet)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sRet, False)
            End Try
            ' The caller cannot tell a logged failure from a ProgID that was never assigned,
            ' because both return Nothing.
            Return ret
        End Get
        Set(ByVal Value As String)
            ' Unlike a getter failure, nothing is logged here; any exception propagates to the
            ' caller.
            MyBase.msProgID = Value
        End Set
    End Property

    ''' <summary>
    ''' Private, so it is reachable only through an IOTSystemPlotEx reference. Palette is not
    ''' declared in this class, so Me.Palette resolves to the member inherited from CSystemPlotBase.
    ''' </summary>
    Private ReadOnly Property IOTSystemPlotEx_Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer Implements IOTSystemPlotEx.Palette
        Get
            IOTSystemPlotEx_Palette = Me.Palette(nPaletteIndex)
        End Get
    End Property

    ''' <summary>
    ''' All of these interface wrappers pass arguments through unchanged, including ByRef arrays, so
    ''' any rebinding done by the override reaches the interface caller.
    ''' </summary>
    Private Sub IOTSystemPlotEx_PlotFullHistogram(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullHistogram
        ' Record range, level and styling pass straight through. The two scale arrays come back to
        ' the interface caller as the callee leaves them.
        Me.PlotFullHistogram(lStartRecord, lEndRecord, fLevel, afValues, lLineColor, nLineStyle, nLineWidth, afScaleMinValue, afScaleMaxValue)
    End Sub

    ''' <summary>
    ''' Same shape as the histogram wrapper, without the fLevel argument.
    ''' </summary>
    Private Sub IOTSystemPlotEx_PlotFullIndicator(ByVal nStartRecord As Integer, ByVal nEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullIndicator
        Me.PlotFullIndicator(nStartRecord, nEndRecord, afValues, lLineColor, nLineStyle, nLineWidth, afScaleMinValue, afScaleMaxValue)
    End Sub

    ''' <summary>
    ''' Takes two (record, value) endpoints, forwarded in the same start-then-end order.
    ''' </summary>
    Private Sub IOTSystemPlotEx_PlotFullLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullLine
        Me.PlotFullLine(lStartRecord, fStartValue, lEndRecord, fEndValue, lLineColor, nLineStyle, nLineWidth, afScaleMinValue, afScaleMaxValue)
    End Sub

    ''' <summary>
    ''' The two-dimensional coordinate arrays and the per-line arrays for box, point count, style,
    ''' colour and width all go ByRef. nNumLines is passed by value, so the callee cannot change the
    ''' count the caller holds.
    ''' </summary>
    Private Sub IOTSystemPlotEx_PlotFullMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As enuLineStyle, ByRef anLineWidth() As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single) Implements IOTSystemPlotEx.PlotFullMultiPolyLine
        Me.PlotFullMultiPolyLine(afX, afY, anBox, anNumPoints, anStyleIndex, nNumLines, alLineColor, anLineStyle, anLineWidth, afMinScaleValue, afMaxScaleValue)
    End Sub

    ''' <summary>
    ''' anRecords and afValues are paired by index, and nNumValues is forwarded unchanged, so it
    ''' governs how many pairs the callee reads.
    ''' </summary>
    Private Sub IOTSystemPlotEx_PlotFullPolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullPolyLine
        Me.PlotFullPolyLine(anRecords, afValues, nNumValues, lLineColor, nLineStyle, nLineWidth, afScaleMinValue, afScaleMaxValue)
    End Sub

    ''' <summary>
    ''' Receives only the two scale arrays, so any automatic scaling shows up to the caller solely
    ''' through those ByRef arrays.
    ''' </summary>
    Private Sub IOTSystemPlotEx_PlotFullScaleAuto(ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullScaleAuto
        Me.PlotFullScaleAuto(afScaleMinValue, afScaleMaxValue)
    End Sub

    ''' <summary>
    ''' The tick values and tick text arrays travel alongside nNumTicks. The bDefaultLabels flag and
    ''' the scale colour pass by value.
    ''' </summary>
    Private Sub IOTSystemPlotEx_PlotFullScaleCustom(ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal bDefaultLabels As Boolean, ByVal lScaleColor As Integer) Implements IOTSystemPlotEx.PlotFullScaleCustom
        Me.PlotFullScaleCustom(nNumTicks, afValues, asText, afScaleMinValue, afScaleMaxValue, bDefaultLabels, lScaleColor)
    End Sub

    Private Sub IOTSystemPlotEx_PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullText
        ' The interface declares two PlotFullText overloads. This five-argument one, with no size,
        ' colour, font or format, maps to the matching short overload reached through Me.
        Me.PlotFullText(lRecord, fValue, sText, afScaleMinValue, afScaleMaxValue)
    End Sub

    ''' <summary>
    ''' ofont is ByRef on both sides, so the override can replace the caller's font object.
    ''' </summary>
    Private Sub IOTSystemPlotEx_PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef ofont As Object, ByVal nFormat As enuTextFormat) Implements IOTSystemPlotEx.PlotFullText
        ' The ten-argument overload. The scale arrays and ofont are the only ByRef values, so
        ' those are the only arguments the callee can hand back changed.
        Me.PlotFullText(lRecord, fValue, sText, afScaleMinValue, afScaleMaxValue, fWidth, fHeight, oColor, ofont, nFormat)
    End Sub

    Private Sub IOTSystemPlotEx_PlotPriceEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceEngulfRect
        ' The high and low values bound the rectangle between the two records. Nothing comes back
        ' because every argument is ByVal.
        Me.PlotPriceEngulfRect(lStartRec, lEndRec, fHighValue, fLowValue, lLineColor, nLineStyle, nLineWidth)
    End Sub

    Private Sub IOTSystemPlotEx_PlotPriceIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceIndicator
        ' Unlike the Full variant, the price-zone indicator takes no scale arrays, so the caller
        ' gets nothing back except what the callee writes into afValues.
        Me.PlotPriceIndicator(lStartRecord, lEndRecord, afValues, lLineColor, nLineStyle, nLineWidth)
    End Sub

    Private Sub IOTSystemPlotEx_PlotPriceLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceLine
        ' Same endpoint layout as PlotFullLine, but without scale arrays.
        Me.PlotPriceLine(lStartRecord, fStartValue, lEndRecord, fEndValue, lLineColor, nLineStyle, nLineWidth)
    End Sub
    Private Sub IOTSystemPlotEx_PlotPriceVerticalMarker(ByVal lRecord As Integer, ByVal fHigh As Single, ByVal fLow As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceVerticalMarker
        ' One record with a high and a low value, forwarded unchanged.
        Me.PlotPriceVerticalMarker(lRecord, fHigh, fLow, lLineColor, nLineStyle, nLineWidth)
    End Sub

    Private Sub IOTSystemPlotEx_PlotPriceEllipse(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal fRadius As Single, ByVal nLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceEllipse
        ' nX1 is an Integer while fY1 and fRadius are Single, and each keeps its own type on the
        ' way through.
        Me.PlotPriceEllipse(nX1, fY1, fRadius, nLineColor, nLineStyle, nLineWidth)
    End Sub
    Private Sub IOTSystemPlotEx_PlotPriceArrow(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal bArrowUp As Boolean, ByVal nFillColor As Integer) Implements IOTSystemPlotEx.PlotPriceArrow
        ' Direction is given by bArrowUp and colour by nFillColor. No line style applies to this
        ' call.
        Me.PlotPriceArrow(nX1, fY1, bArrowUp, nFillColor)
    End Sub


    Private Sub IOTSystemPlotEx_PlotPriceLineEx(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal nStartBarPos As enuBarPos, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal nEndBarPos As enuBarPos, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotPriceLineEx
        ' Like PlotPriceLine, with an enuBarPos placed after each endpoint's value.
        Me.PlotPriceLineEx(lStartRecord, fStartValue, nStartBarPos, lEndRecord, fEndValue, nEndBarPos, lLineColor, nLineStyle, nLineWidth)
    End Sub

    Private Sub IOTSystemPlotEx_PlotPriceMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As enuLineStyle, ByRef anLineWidth() As Short) Implements IOTSystemPlotEx.PlotPriceMultiPolyLine
        ' Mirrors the Full multi-polyline wrapper, minus the two scale arrays.
        Me.PlotPriceMultiPolyLine(afX, afY, anBox, anNumPoints, anStyleIndex, nNumLines, alLineColor, anLineStyle, anLineWidth)
    End Sub

    Private Sub IOTSystemPlotEx_PlotPricePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotPricePolyLine
        ' As with the Full polyline, nNumValues is passed through rather than derived from the
        ' array lengths.
        Me.PlotPricePolyLine(anRecords, afValues, nNumValues, lLineColor, nLineStyle, nLineWidth)
    End Sub

    Private Sub IOTSystemPlotEx_PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef oFont As Object, ByVal nFormat As enuTextFormat) Implements IOTSystemPlotEx.PlotPriceText
        ' The long price-text overload. oFont is ByRef here, as in the long PlotFullText overload.
        Me.PlotPriceText(lRecord, fValue, sText, fWidth, fHeight, oColor, oFont, nFormat)
    End Sub

    Private Sub IOTSystemPlotEx_PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String) Implements IOTSystemPlotEx.PlotPriceText
        ' The three-argument overload. The interface picks between the two PlotPriceText wrappers
        ' by argument count.
        Me.PlotPriceText(lRecord, fValue, sText)
    End Sub

    Private ReadOnly Property IOTSystemPlotEx_PlotType() As enuPlotType Implements IOTSystemPlotEx.PlotType
        Get
            ' The abstract PlotType below has no Implements clause, so this private getter is the
            ' interface's only route to the subclass override.
            IOTSystemPlotEx_PlotType = Me.PlotType
        End Get
    End Property

    Private Sub IOTSystemPlotEx_PlotVolumeIndicator(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotVolumeIndicator
        ' The volume-zone counterpart of PlotPriceIndicator, with the same argument list.
        Me.PlotVolumeIndicator(lStartRecord, lEndRecord, afValues, lLineColor, nLineStyle, nLineWidth)
    End Sub

    Private Sub IOTSystemPlotEx_PlotVolumeLine(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotVolumeLine
        ' Same argument list as PlotPriceLine, directed at the volume zone.
        Me.PlotVolumeLine(lStartRecord, fStartValue, lEndRecord, fEndValue, lLineColor, nLineStyle, nLineWidth)
    End Sub

    Private Sub IOTSystemPlotEx_PlotVolumePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumValues As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short) Implements IOTSystemPlotEx.PlotVolumePolyLine
        ' Same argument list as PlotPricePolyLine.
        Me.PlotVolumePolyLine(anRecords, afValues, nNumValues, lLineColor, nLineStyle, nLineWidth)
    End Sub

    Private Sub IOTSystemPlotEx_PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByRef oFont As Object, ByVal nFormat As enuTextFormat) Implements IOTSystemPlotEx.PlotVolumeText
        ' The long volume-text overload, with oFont passed ByRef through to the callee.
        Me.PlotVolumeText(lRecord, fValue, sText, fWidth, fHeight, oColor, oFont, nFormat)
    End Sub

    Private Sub IOTSystemPlotEx_PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String) Implements IOTSystemPlotEx.PlotVolumeText
        ' The short overload, selected by its three-argument signature.
        Me.PlotVolumeText(lRecord, fValue, sText)
    End Sub

    ''' <summary>
    ''' The getter hands out the stored COTDPBase; the setter narrows an IOTDP to COTDPBase, so a
    ''' value of another type fails the conversion.
    ''' </summary>
    Private Property IOTSystemPlotEx_DP() As IOTDP Implements IOTSystemPlotEx.DP
        Get
            ' Goes through the public DP getter, so reads from the interface get the same
            ' native-exception logging.
            Return Me.DP
        End Get
        Set(ByVal value As IOTDP)
            ' Goes through the public DP setter, which writes the shared base field.
            Me.DP = value
        End Set
    End Property

    ''' <summary>
    ''' The IOTSignals argument is narrowed implicitly to CSignalsExBase for the abstract method.
    ''' </summary>
    Private Sub IOTSystemPlotEx_PlotFullSignals(ByVal oSignals As IOTSignals, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single) Implements IOTSystemPlotEx.PlotFullSignals
        ' Called without the Me qualifier, but it resolves the same way, to the PlotFullSignals
        ' member inherited from CSystemPlotBase.
        PlotFullSignals(oSignals, afScaleMinValue, afScaleMaxValue)
    End Sub


    Private Sub IOTSystemPlotEx_PlotVolumeSignals(ByVal oSignals As IOTSignals) Implements IOTSystemPlotEx.PlotVolumeSignals
        ' oSignals is passed exactly as received, and PlotVolumeSignals resolves to a member this
        ' class does not declare.
        Me.PlotVolumeSignals(oSignals)
    End Sub

    ''' <summary>
    ''' PlotPriceSignals is declared abstract only in this class, so it has no counterpart on
    ''' CSystemPlotBase.
    ''' </summary>
    Private Sub IOTSystemPlotEx_PlotPriceSignals(ByVal oSignals As IOTSignals) Implements IOTSystemPlotEx.PlotPriceSignals
        ' Because the abstract target takes CSignalsExBase, an IOTSignals object that does not
        ' derive from it raises an InvalidCastException before any override code runs.
        Me.PlotPriceSignals(oSignals)
    End Sub

    ''' <summary>
    ''' The interface passes IOTDP, but the abstract Initialize takes COTDPBase, so the argument is
    ''' narrowed here.
    ''' </summary>
    Private Sub IOTSystemPlotEx_Initialize(ByVal oManager As IOTGraphManager, ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal nPlotType As enuPlotType, ByVal nPlotArea As enuPCDChartZone) Implements IOTSystemPlotEx.Initialize
        ' An IOTDP that is not a COTDPBase fails the conversion here, so the subclass Initialize
        ' never sees it.
        Me.Initialize(oManager, oDP, nPeriodicity, nCompression, sCaption, nPlotType, nPlotArea)
    End Sub

    ''' <summary>
    ''' From here on, abstract members implement the interface directly through Implements, with no
    ''' forwarding wrapper.
    ''' </summary>
    Public MustOverride Sub AddGraph(ByVal oGraphToAdd As IOTGraph, ByVal nZone As enuPCDChartZone) Implements IOTSystemPlotEx.AddGraph
    Public MustOverride ReadOnly Property Caption() As String Implements IOTSystemPlotEx.Caption
    ''' <summary>
    ''' GetChild and SetChild pass an untyped Object, so the override alone decides what a child is.
    ''' </summary>
    Public MustOverride Function GetChild() As Object Implements IOTSystemPlotEx.GetChild
    Public MustOverride Sub SetChild(ByVal oVal As Object) Implements IOTSystemPlotEx.SetChild
    Public MustOverride ReadOnly Property Compression() As Short Implements IOTSystemPlotEx.Compression
    Public MustOverride Function ContainsGraph(ByVal oFindGraph As IOTGraph) As Boolean Implements IOTSystemPlotEx.ContainsGraph
    ''' <summary>
    ''' One of the read-write members, so the subclass must supply both Get and Set.
    ''' </summary>
    Public MustOverride Property DisablePlotting() As Boolean Implements IOTSystemPlotEx.DisablePlotting
    ''' <summary>
    ''' Bracketed so the name can also be used as a type name without clashing.
    ''' </summary>
    Public MustOverride ReadOnly Property [GraphManager]() As IOTGraphManager Implements IOTSystemPlotEx.GraphManager
    ''' <summary>
    ''' Has no Implements clause; the interface reaches it through the wrapper above, which converts
    ''' oDP.
    ''' </summary>
    Public MustOverride Sub Initialize(ByVal oManager As IOTGraphManager, ByVal oDP As COTDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal nPlotType As enuPlotType, ByVal nPlotArea As enuPCDChartZone)
    ''' <summary>
    ''' Returns a Boolean, so the subclass reports whether the pointer position was handled.
    ''' </summary>
    Public MustOverride Function MouseHandled(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean Implements IOTSystemPlotEx.MouseHandled
    Public MustOverride Property Name() As String Implements IOTSystemPlotEx.Name
    ''' <summary>
    ''' Together with GetGraph below, this lets interface callers walk the plot's graphs by index.
    ''' </summary>
    Public MustOverride Function NumGraphs() As Integer Implements IOTSystemPlotEx.NumGraphs
    Public MustOverride ReadOnly Property Periodicity() As enuPeriodicity Implements IOTSystemPlotEx.Periodicity
    Public MustOverride Property PlotArea() As enuPCDChartZone Implements IOTSystemPlotEx.PlotArea
    ''' <summary>
    ''' Reached by the interface only through the private IOTSystemPlotEx_PlotType wrapper.
    ''' </summary>
    Public MustOverride ReadOnly Property PlotType() As enuPlotType
    ''' <summary>
    ''' Has no Implements clause; the interface reaches it through IOTSystemPlotEx_PlotPriceSignals.
    ''' </summary>
    Public MustOverride Sub PlotPriceSignals(ByVal oSignals As CSignalsExBase)
    Public MustOverride Property Selected() As Boolean Implements IOTSystemPlotEx.Selected
    ''' <summary>
    ''' The bGraphsOnly flag is passed to the subclass as received.
    ''' </summary>
    Public MustOverride Sub Terminate(ByVal bGraphsOnly As Boolean) Implements IOTSystemPlotEx.Terminate
    ''' <summary>
    ''' The index range is left to the override.
    ''' </summary>
    Public MustOverride Function GetGraph(ByVal lIndex As Integer) As IOTGraph Implements IOTSystemPlotEx.GetGraph
End Class
