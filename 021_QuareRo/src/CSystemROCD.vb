' Builds a divergence trading system on the price rate of change of the closes. The constructor
' registers three parameters (ROC periods, lock-out interval, level) and two display lines.
' CreateSignals and CreatePlot both funnel into the private RunSignals: the first over the
' caller's record range without plotting, the second over every record with plotting on.
' RunSignals computes the ROC, runs a zigzag over it to find its peaks and valleys, and hands
' those turning points, the closes and the ROC to the inherited GenericDivergence, which adds the
' signals. mafParamValue must already hold the parameter values in constructor order when
' RunSignals runs.
Option Strict On
Option Explicit On
Imports ZenveLor

Public Class CSystemROCD
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Rate of Change Divergence", "ROCD", "Signals where the close and the rate of change diverge at its zigzag peaks and valleys.")
        InitializeSystem(enuSystemClass.enuSystemClassDivergence)
        InitializeParameters(3, New String() {"ROC Periods", "Lock-Out Interval", "Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {12, 50, 50})
        InitializeDisplaySettings(2, New String() {"ROC", "Divergence"})
    End Sub

    ''' <summary>
    ''' Warm-up equals the largest ROC period setting in afMaxParm(0); the lock-out and level
    ''' parameters do not lengthen it. An exception accepted by FilterNativeException is logged
    ''' rather than rethrown, which leaves the result at 0.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeError As String = ""

        Try
            WarmupPeriod = CInt(afMaxParm(0))

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Signals-only path: bPlot is False and oPlot is Nothing, so the plotting block is skipped and
    ''' GenericDivergence is told not to plot.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
                            ByVal lEndRec As Integer, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeError As String = ""

        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' The plot path always recomputes from record 0 to the last record, so the drawn signals cover
    ''' the whole series whatever range an earlier CreateSignals used.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase)
        Dim sNativeError As String = ""

        Try
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, _
                            ByVal lEndRec As Integer, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase, _
                            ByVal bPlot As Boolean)

        '*** Rate of Change with Divergence
        Dim afROC() As Single
        Dim afPlotBottom(2) As Single
        Dim alHighZZ() As Integer, alLowZZ() As Integer
        Dim asPlotLabel(2) As String
        Dim lIndex As Integer, lPeriods As Integer, lROCPeriods As Integer, lLevel As Integer
        Dim lLockOutInt As Integer
        Dim fHiLoDiffPct As Single

        ' Parameters are read by position in constructor order; the lock-out interval and level
        ' pass unchanged to GenericDivergence.
        lROCPeriods = CInt(mafParamValue(0))
        lLockOutInt = CInt(mafParamValue(1))
        lLevel = CInt(mafParamValue(2))
        lPeriods = lEndRec - lStartRec + 1
        ' Fixed 25 percent reversal size for the zigzag; it is not a user parameter.
        fHiLoDiffPct = 25

        If (lEndRec < lStartRec) Then Exit Sub
        ' The range must hold more records than the ROC period, e.g. 100..199 gives 100 periods
        ' and passes with 12, while 5..5 gives 1 and exits without signals.
        If ((lPeriods <= 0) Or (lROCPeriods < 1) Or (lPeriods <= lROCPeriods)) Then Exit Sub

        ' ATTACH RATE OF CHANGE INDICATOR
        If Not (oIndicators.indPriceRateOfChange(0, (lEndRec + 1), oDP.ArrClose, lROCPeriods, afROC)) Then Exit Sub

        ' Build the ZigZag on the ROC
        If Not (oIndicators.indZigZagOld(0, (lEndRec + 1), afROC, afROC, fHiLoDiffPct, alHighZZ, alLowZZ)) Then Exit Sub

        ' Both the ROC and the zigzag cover records 0 through lEndRec, so history before lStartRec
        ' shapes the turning points. No bound arrays are passed here, unlike the RSI divergence
        ' system.
        Call GenericDivergence(lStartRec, lEndRec, lLockOutInt, lLevel, alHighZZ, alLowZZ, oDP.ArrClose, afROC, bPlot, Nothing, Nothing, manLineColor, manLineStyle, manLineWidth, 1, oDP, oSignals, oPlot)

        '*** Do The Plotting if Called For Plotting
        If (bPlot) Then
            ' The minimum and the plotted line start at lStartRec plus the offset GetStartIndex
            ' returns for afROC, while the maximum spans the whole range.
            lIndex = GetStartIndex(afROC)
            afPlotBottom(0) = CSng(oIndicators.indMin(lStartRec + lIndex, lPeriods - lIndex, afROC))
            asPlotLabel(0) = ""
            afPlotBottom(1) = oIndicators.indMax(lStartRec, lPeriods, afROC)
            asPlotLabel(1) = ""
            ' Two scale lines, at the ROC minimum and maximum, with empty labels.
            oPlot.PlotFullScaleCustom(2, afPlotBottom, asPlotLabel, Nothing, Nothing, True, oPlot.Palette(enuPCDPalette.enuPalScale))
            oPlot.PlotFullIndicator(lStartRec + lIndex, lEndRec, afROC, manLineColor(0), manLineStyle(0), manLineWidth(0), Nothing, Nothing)

            ' oSignals must actually be a CSignalsExBase, or the CType cast throws into
            ' CreatePlot's handler.
            oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), Nothing, Nothing)
        End If		'If (bPlot) Then
    End Sub

End Class
