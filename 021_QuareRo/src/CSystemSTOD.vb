' Computes the stochastic %K and %D over a record range, finds zigzag turning points of %K, and
' passes them with the close prices to the inherited GenericDivergence routine, which adds the
' signals. The constructor registers five parameters and three display lines with the base class.
' WarmupPeriod, CreateSignals and CreatePlot are the overrides the host calls. CreateSignals and
' CreatePlot both lead into RunSignals: the first over a caller-chosen range without drawing, the
' second over every record with plotting. Parameter values are read at run time from the inherited
' mafParamValue array, in the order the constructor declares them.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemSTOD
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Stochastic Divergence", "STOD", "Signals where the close and the stochastic %K diverge at the %K's zigzag peaks and valleys.")
        InitializeSystem(enuSystemClass.enuSystemClassDivergence)
        ' Defaults are 14, 3 and 3 periods and 50 left and right bars. The position of each name
        ' here is the index RunSignals reads from mafParamValue.
        InitializeParameters(5, New String() {"K Periods", "D Periods", "Signal Periods", "Left Bars", "Right Bars"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {14, 3, 3, 50, 50})
        ' Three display settings. When plotting, their color, style and width arrays are indexed 0
        ' for %K and 1 for %D, and all three are handed to GenericDivergence.
        InitializeDisplaySettings(3, New String() {"%K", "%D", "Divergence"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeException As String = String.Empty
        Try
            ' Sums the K, D and signal periods from the maximum parameter values, which matches
            ' the minimum record count RunSignals requires: with the defaults, 14 + 3 + 3 = 20.
            Return CInt(afMaxParm(0)) + CInt(afMaxParm(1)) + CInt(afMaxParm(2))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            ' Reached only when FilterNativeException accepts the exception in the When filter,
            ' which runs before the stack unwinds and fills sNativeException for the log. The
            ' function then falls through and returns 0. Exceptions the filter rejects propagate
            ' to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function
    Public Overrides Sub CreateSignals( _
            ByVal lStartRec As Integer, _
            ByVal lEndRec As Integer, _
            ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeException As String = String.Empty
        Try
            ' Nothing for the plot and False for bPlot make RunSignals only add signals for the
            ' given range.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
            ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeException As String = String.Empty
        Try
            ' Covers every record from 0 to NumRec - 1 and enables drawing on oPlot.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub
    Private Sub RunSignals(ByVal lStartRec As Integer, _
            ByVal lEndRec As Integer, _
            ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
            ByVal oPlot As CSystemPlotBase, _
            ByVal bPlot As Boolean)
        'exit if data number < 0
        Dim lKPeriods As Integer
        Dim lDPeriods As Integer
        Dim lSIgnalNr As Integer
        Dim afD() As Single
        Dim afK() As Single
        Dim afTickFut() As Single
        Dim afMax() As Single
        Dim afLevels(2) As Single
        Dim asLevelText(2) As String
        Dim lStart As Integer
        Dim lNumRec As Integer
        Dim fMinMove As Single
        Dim fMin As Single
        Dim fMax As Single
        Dim alTurnPointIndex() As Integer
        Dim aiDIvData() As Integer
        Dim lLeftBars As Integer
        Dim lRightBars As Integer

        ' Indices follow the parameter order declared in the constructor.
        lKPeriods = CInt(mafParamValue(0))
        lDPeriods = CInt(mafParamValue(1))
        lSIgnalNr = CInt(mafParamValue(2))
        lLeftBars = CInt(mafParamValue(3))
        lRightBars = CInt(mafParamValue(4))
        ' Fixed minimum move handed to the zigzag routine; it is not a user parameter.
        fMinMove = 25

        lNumRec = lEndRec - lStartRec + 1
        If lNumRec <= 0 Or lKPeriods < 1 Or lSIgnalNr < 1 Or _
            lDPeriods < 1 Then Exit Sub

        ' Needs at least K + signal + D records, the same sum WarmupPeriod reports. With the
        ' defaults, a 19-record range exits here.
        If lNumRec < lKPeriods + lSIgnalNr + lDPeriods Then Exit Sub
        ' %D periods may not exceed %K periods; for example, K = 3 with D = 5 produces no signals.
        If lKPeriods < lDPeriods Then Exit Sub
        'calculate indicators and create signals
        If oIndicators.indStochastic(lStartRec, lNumRec, oDP.ArrHigh(), _
            oDP.ArrLow(), oDP.ArrClose(), lKPeriods, lDPeriods, lSIgnalNr, _
            afK, afD) = False Then Exit Sub
        'generate ZigZag data
        If oIndicators.indZigZagOld(0, lEndRec + 1, afK, afK, fMinMove, _
            alTurnPointIndex, aiDIvData) = False Then Exit Sub
        ' The zigzag above runs on %K from record 0 over lEndRec + 1 records, not from lStartRec,
        ' so its turn points index the full array. Any library call that returns False ends the
        ' run without signals.
        If bPlot Then
            ' A new Single array starts as all zeros, and afMax is then set to 100 for each bar.
            ' The two bounds therefore begin at 0 and 100 before the library calls combine them
            ' with %K.
            afTickFut = New Single(lEndRec) {}
            afMax = New Single(lEndRec) {}
            'find minimum and maximum for plotting
            For i As Integer = lStartRec To lEndRec
                afMax(i) = 100
            Next i
            ' The returned arrays replace the local ones, and GenericDivergence and the plot calls
            ' use them as the scaling bounds.
            afTickFut = oIndicators.indMinArray(lStartRec, lNumRec, afTickFut, afK)
            afMax = oIndicators.indMaxArray(lStartRec, lNumRec, afMax, afK)
        End If
        'generate signals
        GenericDivergence( _
            lStartRec, _
            lEndRec, _
            lLeftBars, _
            lRightBars, _
            alTurnPointIndex, _
            aiDIvData, _
            oDP.ArrClose(), _
            afK, _
            bPlot, _
            afTickFut, _
            afMax, _
            manLineColor, _
            manLineStyle, _
            manLineWidth, _
            2, _
            oDP, _
            oSignals, _
            oPlot)
        ' GenericDivergence above receives the turn points, close prices, %K, these bounds and the
        ' display settings, and adds signals to oSignals in both modes.
        If bPlot Then
            ' lStart moves the first drawn bar past the leading %K values. The lower level and
            ' both indicator lines start there, while the upper level is taken over the whole
            ' range.
            lStart = GetStartIndex(afK)
            fMin = oIndicators.indMin(lStartRec + lStart, lNumRec - lStart, afTickFut)
            fMax = oIndicators.indMax(lStartRec, lNumRec, afMax)
            'plot lines
            afLevels(0) = fMin
            ' Both level labels stay empty. Only two of the three slots are filled, matching the
            ' count of 2 passed to PlotFullScaleCustom.
            asLevelText(0) = ""
            afLevels(1) = fMax
            asLevelText(1) = ""
            'scale graph and draw lines
            oPlot.PlotFullScaleCustom(2, afLevels, asLevelText, afTickFut, afMax, True, oPlot.Palette(enuPCDPalette.enuPalScale))
            'plot indicators
            oPlot.PlotFullIndicator(lStartRec + lStart, lEndRec, _
                afK, Me.manLineColor(0), Me.manLineStyle(0), _
                Me.manLineWidth(0), afTickFut, afMax)
            oPlot.PlotFullIndicator(lStartRec + lStart, lEndRec, _
                afD, Me.manLineColor(1), Me.manLineStyle(1), _
                Me.manLineWidth(1), afTickFut, afMax)
            ' Draws the signals GenericDivergence added, using the same bounds as the lines.
            oPlot.PlotFullSignals(oSignals, afTickFut, afMax)
        End If
    End Sub
End Class
