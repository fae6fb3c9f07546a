' Emits long and short signals when the two stochastic series from indStochastic cross, filtered
' by the clear and overbought levels, and can plot both series with those levels. CreateSignals
' and CreatePlot share RunSignals, which validates parameters, computes the stochastic and calls
' GenerateSignalsSTOM. GenerateSignalsSTOM uses CalcCrossLevel to estimate the value at which a
' crossing happened. A cross counts only when both the previous bar and that estimated value lie
' beyond the level. GenerateSignalsSTOM returns the first computed index, which the plot uses as
' the start of the drawn lines.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemSTOM
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Stochastic %D Moving Average Crossover", "STOM", "Long when %K crosses above %D below the clear level, short when it crosses below %D above the overbought level.")
        InitializeSystem(enuSystemClass.enuSystemClassMovingAverage)
        ' Defaults are periods 14, 3 and 3, a clear level of 20 and an overbought level of 80.
        ' Positions 3 and 4 are read as floats by RunSignals.
        InitializeParameters(5, New String() {"K Periods", "D Periods", "Signal Periods", "Clear Level", "Overbought Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 3, 3, 20, 80})
        ' Index 0 styles the afD line and index 1 the afK line.
        InitializeDisplaySettings(2, New String() {"%D", "%K"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeException As String = String.Empty
            Try
                ' Fixed advisor text; if the filter catches an exception, the getter returns
                ' Nothing.
                Return "a Stochastic %D Moving Average Crossover"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
            End Try
        End Get
    End Property
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeException As String = String.Empty
        Try
            ' The same sum of the three periods that RunSignals requires as a minimum record
            ' count, for example 14 + 3 + 3 = 20.
            Return CInt(afMaxParm(0)) + CInt(afMaxParm(1)) + CInt(afMaxParm(2))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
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
            ' Signal-only run over the caller's range with no plot object.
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
            ' Full-data run from record 0 with drawing enabled.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub
    Private Sub RunSignals( _
            ByVal lStartRec As Integer, _
            ByVal lEndRec As Integer, _
            ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
            ByVal oPlot As CSystemPlotBase, _
            ByVal bPlot As Boolean)
        'exit if data number < 0
        Dim lNumRec As Integer
        Dim fClearM As Single
        Dim fOverboughtM As Single
        Dim lPeriodK As Integer
        Dim lPeriodD As Integer
        Dim lSIgnalNr As Integer
        Dim afD() As Single
        Dim afK() As Single
        Dim afTickFut() As Single
        Dim afMax() As Single
        Dim afLevels(3) As Single
        Dim asLevelText(3) As String
        Dim lStart As Integer

        ' Exits before any parameter is read when the range is reversed, for example lStartRec 10
        ' and lEndRec 9.
        If lEndRec < lStartRec Then Exit Sub
        Dim i As Integer

        lNumRec = lEndRec - lStartRec + 1
        lPeriodK = CInt(mafParamValue(0))
        lPeriodD = CInt(mafParamValue(1))
        lSIgnalNr = CInt(mafParamValue(2))
        fClearM = mafParamValue(3)
        fOverboughtM = mafParamValue(4)

        If lNumRec <= 0 Or lPeriodK < 1 Or lPeriodD < 1 Or _
            lSIgnalNr < 1 Then Exit Sub

        ' At least K + signal + D records are needed, the same sum WarmupPeriod reports.
        If lNumRec < lPeriodK + lSIgnalNr + lPeriodD Then Exit Sub
        ' %D periods greater than %K periods yield no signals.
        If lPeriodK < lPeriodD Then Exit Sub
        'calculate indicators and create signals
        If oIndicators.indStochastic(lStartRec, lNumRec, oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), lPeriodK, lPeriodD, lSIgnalNr, afD, afK) = False Then Exit Sub
        'generate signals
        lStart = GenerateSignalsSTOM(fClearM, fOverboughtM, lPeriodK, afD, afK, oSignals, lStartRec, lEndRec)
        'Plot system info and data
        If bPlot Then
            ' The scale is fixed from 0 to 100: a new array is all zeros for the lower bound, and
            ' afMax is set to 100 for each bar.
            afTickFut = New Single(lEndRec) {}
            afMax = New Single(lEndRec) {}
            For i = lStartRec To lEndRec
                afMax(i) = 100
            Next i
            'plot lines
            asLevelText(0) = Format(fClearM, "0")
            ' Level lines sit at the clear and overbought values, labelled rounded by the "0"
            ' format, so 20.4 shows as 20. Only two of the four slots are used.
            afLevels(0) = fClearM
            asLevelText(1) = Format(fOverboughtM, "0")
            afLevels(1) = fOverboughtM
            oPlot.PlotFullScaleCustom(2, afLevels, asLevelText, afTickFut, afMax, True, oPlot.Palette(enuPCDPalette.enuPalScale))
            ' Both lines start at lStartRec + lStart, where lStart is the index
            ' GenerateSignalsSTOM returned.
            oPlot.PlotFullIndicator(lStartRec + lStart, lEndRec, _
                afD, Me.manLineColor(0), Me.manLineStyle(0), _
                Me.manLineWidth(0), afTickFut, afMax)
            oPlot.PlotFullIndicator(lStartRec + lStart, lEndRec, _
                afK, Me.manLineColor(1), Me.manLineStyle(1), _
                Me.manLineWidth(1), afTickFut, afMax)
            'draws signals on chart
            oPlot.PlotFullSignals(oSignals, afTickFut, afMax)
        End If
    End Sub
    ''' <summary>
    ''' Scans afDataK from lStartRec + lKPeriods - 1 for the first value that is not
    ''' Single.MinValue, which marks values not yet computed. It then tests each later bar against
    ''' the one before it. Returns that first index, or 0 when every value in the range is the
    ''' marker.
    ''' </summary>
    Private Shared Function GenerateSignalsSTOM( _
            ByVal fLevel1 As Single, _
            ByVal flevel2 As Single, _
            ByVal lKPeriods As Integer, _
            ByRef afDataK() As Single, _
            ByRef afDataD() As Single, _
            ByVal oSignals As ZenveLor.CSignalsBase, _
            ByVal lStartRec As Integer, _
            ByVal lEndRec As Integer) As Integer
        Dim lStartSignal As Integer = 0
        Dim i As Integer
        For i = lStartRec + lKPeriods - 1 To lEndRec
            If afDataK(i) <> Single.MinValue Then Exit For
        Next i
        ' The loop starts one past the first valid bar, so i - 1 always refers to a computed
        ' value.
        If (i <= lEndRec) Then
            lStartSignal = i
            i += 1
        Else
            Return 0
        End If
        Do While i <= lEndRec
            ' Long test: the previous afDataK is below fLevel1, and afDataK moves from below
            ' afDataD to at or above it. Example with fLevel1 20: previous 15 against 18 and
            ' current 22 against 19 pass all three tests.
            If (afDataK(i - 1) < fLevel1) And _
                    (afDataK(i) >= afDataD(i)) And _
                    (afDataK(i - 1) < afDataD(i - 1)) Then
                ' Also requires the interpolated crossing value to be below fLevel1. For the
                ' example, CalcCrossLevel gives 18.5, so a long is added at the value afDataK(i).
                If CalcCrossLevel(afDataK, afDataD, i) < fLevel1 Then
                    'Buy
                    oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, i, afDataK(i), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)
                End If
            ElseIf (afDataK(i - 1) > flevel2) And _
                    (afDataK(i) <= afDataD(i)) And _
                    (afDataK(i - 1) > afDataD(i - 1)) Then
                ' Mirrors the long case: the previous afDataK is above flevel2, it crosses down
                ' through afDataD, and the crossing value is above flevel2. Because of the ElseIf,
                ' one bar never yields both signals.
                If CalcCrossLevel(afDataK, afDataD, i) > flevel2 Then
                    'Sell
                    oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsShort, i, afDataK(i), ZenveLor.enuPCDChartZone.enuChartZoneSystemPlot)
                End If
            End If
            i += 1
        Loop
        Return lStartSignal
    End Function
    ''' <summary>
    ''' Treats each series as a straight line through bars lX - 1 and lX, solves for the x where the
    ''' lines meet, and returns the first line's value there. Returns 0 when lX is 0 or less, or
    ''' when both step differences are equal so the lines never meet.
    ''' </summary>
    Private Shared Function CalcCrossLevel(ByRef afY1() As Single, ByRef afY2() As Single, _
            ByVal lX As Integer) As Single
        Dim fY1 As Single
        Dim fX0 As Double = 0
        Dim fY2 As Single
        If lX <= 0 Then Return CSng(fX0)
        Dim fSlope1 As Single = afY1(lX - 1) - afY1(lX)
        Dim fSlope2 As Single = afY2(lX - 1) - afY2(lX)
        ' Worked example at lX = 10, with afY1 going 15 then 22 and afY2 going 18 then 19. The
        ' slopes are -7 and -1 and the intercepts 92 and 29. Then fX = -63 / -6 = 10.5, and the
        ' result is -7 × 10.5 + 92 = 18.5, the value where the two segments meet.
        fY1 = afY1(lX) - (fSlope1 * lX)
        fY2 = afY2(lX) - (fSlope2 * lX)
        If fSlope1 <> fSlope2 Then
            Dim fX As Single = (fY2 - fY1) / (fSlope1 - fSlope2)
            fX0 = fSlope1 * fX + fY1
        End If
        Return CSng(fX0)
    End Function

End Class
