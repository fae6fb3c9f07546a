' Implements an adaptive RSI peak system with user-set levels. A long fires on the first upturn
' after the RSI has dropped below the buy level, and a short on the first downturn after it has
' risen above the sell level. CreateSignals and CreatePlot both call RunSignals. RunSignals builds
' the adaptive RSI from closing prices, starts signals Max Periods bars into the range, and passes
' the series to GenerateSignalsRSIP. For plotting, it derives lower and upper bound arrays through
' the indicator library and draws the two levels, the RSI line and the signals against them.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemAdaptRSIP
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Adaptive Relative Strength Index Peak", "AdaptRSIP", "Long when the adaptive RSI turns up below the buy level, short when it turns down above the sell level.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Slots 0 to 3 are Min Periods, Max Periods, Buy Level and Sell Level, with defaults 10,
        ' 30, 30 and 70. Levels are floats; periods are whole periods.
        InitializeParameters(4, New String() {"Min Periods", "Max Periods", "Buy Level", "Sell Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {10, 30, 30, 70})
        InitializeDisplaySettings(1, New String() {"Adaptive RSI"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText As String
        Get
            Dim sNativeInfo As String = String.Empty
            Dim s As String
            Const sDEF_ADVISORTEXT As String = "an Adaptive Relative Strength Index Peak"

            Try
                s = sDEF_ADVISORTEXT

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

            Return s
        End Get
    End Property

    ''' <summary>
    ''' Warmup equals the largest Max Periods, e.g. 30 bars, matching the lStartRec + lMaxPeriod
    ''' start used for signals.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim lWarmupDays As Integer

        Try
            ' A caught exception leaves lWarmupDays at 0, and 0 is returned.
            lWarmupDays = CInt(afMaxParm(1))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

        Return lWarmupDays
    End Function

    ''' <summary>
    ''' Checks only the two period parameters, in a fixed order, reporting the first failure. Buy
    ''' and Sell Level are accepted as given. A caught exception returns the default False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            If CInt(mafParamValue(0)) < 1 Then
                sErrorDescription = "Min Periods cannot be less than one (1)."
                Return False
            End If
            If CInt(mafParamValue(1)) < 2 Then
                sErrorDescription = "Max Periods cannot be less than two (2)."
                Return False
            End If
            If CInt(mafParamValue(0)) >= CInt(mafParamValue(1)) Then
                sErrorDescription = "Max Periods must be greater than Min Periods."
                Return False
            End If

            Return True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
                                       ByVal lEndRec As Integer, _
                                       ByVal oDP As CNSDPBase, _
                                       ByVal oSignals As CSignalsBase, _
                                       ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty

        Try
            '   Generate Signals
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                                    ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, _
                                    ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty

        Try
            '   Generate Signals and Plot
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads all four parameters, validates length, builds the RSI, generates signals from Max
    ''' Periods into the range and, when bPlot is True, plots against derived bound arrays.
    ''' </summary>
    Private Sub RunSignals(ByVal lStartRec As Integer, _
                           ByVal lEndRec As Integer, _
                           ByVal oDP As CNSDPBase, _
                           ByVal oSignals As CSignalsBase, _
                           ByVal oIndicators As CIndicatorLibBase, _
                           ByVal oPlot As CSystemPlotBase, _
                           ByVal bPlot As Boolean)
        Dim afIndic() As Single
        Dim aPlot(3) As Single
        Dim asLabel(3) As String
        Dim fLevel1 As Single
        Dim fLevel2 As Single
        Dim lNumDays As Integer

        Dim lMinPeriod As Integer = CInt(mafParamValue(0))
        Dim lMaxPeriod As Integer = CInt(mafParamValue(1))
        fLevel1 = mafParamValue(2)
        fLevel2 = mafParamValue(3)

        lNumDays = lEndRec - lStartRec + 1

        '   Exit if in bad data
        If (lNumDays <= 0) Or (lMinPeriod < 1) Or (lMaxPeriod < 2) Or (lNumDays <= lMaxPeriod) Then
            Exit Sub
        End If

        '   Create indicator array
        Dim oAdaptIndicator As CAdaptiveIndicatorLib = New CAdaptiveIndicatorLib

        '   Create indicator array
        If Not (oAdaptIndicator.indAdaptRelStrengthIndex(lStartRec, lNumDays, lMinPeriod, lMaxPeriod, oDP.ArrClose(), afIndic)) Then
            Exit Sub
        End If
        oAdaptIndicator = Nothing

        '   Create signals and plot
        GenerateSignalsRSIP(lStartRec + lMaxPeriod, lEndRec, fLevel1, fLevel2, afIndic, oSignals)

        If bPlot Then
            ' Arrays of lEndRec + 1 elements, indexed by absolute record. afPeak starts at zeros,
            ' while afPick is set to 100 across the range before both go to the library.
            Dim afPeak(lEndRec) As Single
            Dim afPick(lEndRec) As Single
            Dim i As Integer
            For i = lStartRec To lEndRec
                afPick(i) = 100
            Next i

            ' The returned arrays replace the locals and are later passed as the lower and upper
            ' arrays for the scale, the indicator line and the signals, where the CCI systems pass
            ' the indicator array twice.
            afPeak = oIndicators.indMinArray(lStartRec, lNumDays, afPeak, afIndic)
            afPick = oIndicators.indMaxArray(lStartRec, lNumDays, afPick, afIndic)
            Dim lStartIdx As Integer = GetStartIndex(afIndic)
            Dim fMin As Single = oIndicators.indMin((lStartRec + lStartIdx), lNumDays - lStartIdx, afIndic)
            Dim fMax As Single = oIndicators.indMax(lStartRec, lNumDays, afIndic)

            ' A flat series would give equal bounds, so each is moved out by one, e.g. 50 and 50
            ' become 49 and 51.
            If fMin = fMax Then
                fMin -= 1
                fMax += 1
            End If

            '   Plot
            aPlot(0) = fLevel1
            asLabel(0) = fLevel1
            aPlot(1) = fLevel2
            asLabel(1) = fLevel2

            oPlot.PlotFullScaleCustom(2, aPlot, asLabel, afPeak, afPick, False, oPlot.Palette(enuPCDPalette.enuPalScale))
            oPlot.PlotFullIndicator(lStartRec + lStartIdx, lEndRec, afIndic, manLineColor(0), manLineStyle(0), manLineWidth(0), afPeak, afPick)
            oPlot.PlotFullSignals(oSignals, afPeak, afPick)
        End If
    End Sub

    ''' <summary>
    ''' Peak state machine with configurable levels. It arms on a strict cross of a level and fires
    ''' on the next turn beyond it, with a one-bar cooldown after each signal.
    ''' </summary>
    Private Shared Sub GenerateSignalsRSIP(ByVal lStartRec As Integer, _
                                           ByVal lEndRec As Integer, _
                                           ByVal fLevel1 As Single, _
                                           ByRef fLevel2 As Single, _
                                           ByRef afDest() As Single, _
                                           ByVal oSignals As CSignalsBase)
        Dim bNewSignal As Boolean
        Dim bNewSignalToday As Boolean
        Dim fPrev As Single
        Dim lSignalNow As Integer
        Dim bAllowFirstSignal As Boolean = True
        Dim bSetBuyToday As Boolean = False
        Dim bSetSellToday As Boolean = False

        Dim i As Integer = lStartRec
        ' Empty range: no seed bar exists, so nothing is read.
        If i > lEndRec Then Exit Sub
        fPrev = afDest(i)
        i += 1

        '   Look for crossovers
        Do While (i <= lEndRec)
            ' With levels 30/70 and values 35, 28, 25, 27: 28 arms the buy, 25 keeps falling, and
            ' 27 turns up with the previous bar below 30, so it fires at 27. The arming bar cannot
            ' fire on the same pass, since this test comes first.
            If (Not bNewSignal) And (bSetBuyToday) And (fPrev < fLevel1) And (afDest(i) > fPrev) Then                      '   Possible Buy Signal
                bNewSignalToday = True
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afDest(i), enuPCDChartZone.enuChartZonePricePlot)                   '   Buy Signal
                lSignalNow = enuSignals.enuSignalsLong
                bSetBuyToday = False                                                                                       '   Don;t Look for another 'Buy' tomorrow
                ' A long arms the sell side directly. A later downturn above the sell level can
                ' then short without a separate arming cross.
                bSetSellToday = True
            ElseIf (Not bNewSignal) And (bSetSellToday) And (fPrev > fLevel2) And (afDest(i) < fPrev) Then                  '   Possible Sell
                bNewSignalToday = True
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afDest(i), enuPCDChartZone.enuChartZonePricePlot)                  '   Sell Signal
                lSignalNow = enuSignals.enuSignalsShort
                bSetBuyToday = True
                bSetSellToday = False                                                                                      '   Don;t Look for another 'Sell' tomorrow
            ElseIf (fPrev > fLevel1) And (afDest(i) < fLevel1) Then                                                          '   Reset 'Buy' Crossover
                If (lSignalNow = enuSignals.enuSignalsLong) Or (bAllowFirstSignal) Then
                    lSignalNow = enuSignals.enuSignalsNone
                    bSetBuyToday = True
                    bAllowFirstSignal = False
                End If
            ElseIf (fPrev < fLevel2) And (afDest(i) > fLevel2) Then                                                          '   Reset 'Sell' Crossover
                If (lSignalNow = enuSignals.enuSignalsShort) Or (bAllowFirstSignal) Then
                    lSignalNow = enuSignals.enuSignalsNone
                    bSetSellToday = True
                    bAllowFirstSignal = False
                End If
            End If
            ' After a signal bar, the next bar is barred from signalling but may still arm; then
            ' the block is cleared.
            If bNewSignalToday Then
                bNewSignal = True
                bNewSignalToday = False
            ElseIf bNewSignal Then
                bNewSignal = False
            End If
            fPrev = afDest(i)
            i += 1
        Loop
    End Sub

End Class
