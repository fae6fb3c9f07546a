' Implements an adaptive CCI peak system. Instead of waiting for a cross back through ±100, it
' fires a long on the first upturn after the series has dropped below -100, and a short on the
' first downturn after it has risen above +100. CreateSignals and CreatePlot both go through
' RunSignals. RunSignals checks that the range is long enough, builds the adaptive CCI with
' CAdaptiveIndicatorLib, skips a warmup of twice Max Periods, and hands the rest to
' GenerateSignalsCCIP. Plotting puts the ±100 and zero lines on the scale, along with the series'
' own minimum and maximum.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemAdaptCCIP
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Adaptive Commodity Channel Index Peak", "AdaptCCIP", "Long when the adaptive CCI turns up below -100, short when it turns down above +100.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Slot 0 is Min Periods and slot 1 is Max Periods, defaulting to 10 and 30.
        InitializeParameters(2, New String() {"Min Periods", "Max Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {10, 30})
        InitializeDisplaySettings(1, New String() {"Adaptive CCI"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText As String
        Get
            Dim sNativeInfo As String = String.Empty
            Dim s As String
            Const sDEF_ADVISORTEXT As String = "an Adaptive Commodity Channel Index Peak"

            Try
                s = sDEF_ADVISORTEXT

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

            Return s
        End Get
    End Property

    ''' <summary>
    ''' Warmup is twice the largest Max Periods, e.g. 30 gives 60 bars. This matches the
    ''' lStartOfTrade offset in RunSignals, where the 60th bar is the first tradable one.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim lWarmupDays As Integer

        Try
            lWarmupDays = CInt(afMaxParm(1)) * 2

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

        Return lWarmupDays
    End Function

    ''' <summary>
    ''' Failures are reported in a fixed order, first one wins. A caught exception falls through to
    ''' End Function, which returns the default False.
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
    ''' Checks parameters and length itself, so it exits quietly on bad input even if
    ''' ValidParameters was never called.
    ''' </summary>
    Private Sub RunSignals(ByVal lStartRec As Integer, _
                           ByVal lEndRec As Integer, _
                           ByVal oDP As CNSDPBase, _
                           ByVal oSignals As CSignalsBase, _
                           ByVal oIndicators As CIndicatorLibBase, _
                           ByVal oPlot As CSystemPlotBase, _
                           ByVal bPlot As Boolean)
        Dim afIndic() As Single
        Dim aPlot(4) As Single
        Dim asLabel(4) As String
        Dim fMax As Single
        Dim fMin As Single
        Dim lStartOfTrade As Integer
        Dim lNumDays As Integer
        Dim lLevel1 As Integer
        Dim lLevel2 As Integer
        Dim lStartIdx As Integer
        Const PCTLEVEL1 As Single = -100
        Const PCTLEVEL2 As Single = 100

        Dim lMinPeriod As Integer = CInt(mafParamValue(0))
        Dim lMaxPeriod As Integer = CInt(mafParamValue(1))

        lNumDays = lEndRec - lStartRec + 1

        '   Set some constants
        lLevel1 = PCTLEVEL1
        ' The levels are held as Integer. -100 and 100 convert exactly, and GenerateSignalsCCIP
        ' compares Single values against them.
        lLevel2 = PCTLEVEL2

        '   fAfter warmup, exit if in bad data
        If (lNumDays <= 0) Or (lMinPeriod < 1) Or (lMaxPeriod < 2) Or (lStartRec + lMaxPeriod * 2 - 1) > lEndRec Then
            Exit Sub
        End If

        '   Create indicator array
        Dim oAdaptIndicator As CAdaptiveIndicatorLib = New CAdaptiveIndicatorLib

        '   Create indicator array
        If Not (oAdaptIndicator.indAdaptCCI(lStartRec, lNumDays, lMinPeriod, lMaxPeriod, oDP.ArrHigh(), oDP.ArrLow(), _
                                            oDP.ArrClose(), afIndic)) Then
            Exit Sub
        End If

        '   Find starting point (after warmup and allow for Stop and Reverses)
        lStartOfTrade = lStartRec + lMaxPeriod * 2 - 1

        '   Create signals and plot
        GenerateSignalsCCIP(lStartOfTrade, lEndRec, lLevel1, lLevel2, afIndic, oSignals)

        If bPlot Then
            ' GetStartIndex's result is used as an offset from lStartRec. The minimum is taken
            ' from that offset onward, while the maximum spans the whole range.
            lStartIdx = GetStartIndex(afIndic)

            fMin = oIndicators.indMin((lStartRec + lStartIdx), lNumDays - lStartIdx, afIndic)
            fMax = oIndicators.indMax(lStartRec, lNumDays, afIndic)

            ' Five scale values: -100, 0 and +100 with labels, plus the indicator's minimum and
            ' maximum with empty labels.
            aPlot(0) = lLevel1
            asLabel(0) = CStr(lLevel1)
            aPlot(1) = 0
            asLabel(1) = CStr(0)
            aPlot(2) = lLevel2
            asLabel(2) = CStr(lLevel2)
            aPlot(3) = fMin
            asLabel(3) = ""
            aPlot(4) = fMax
            asLabel(4) = ""

            oPlot.PlotFullScaleCustom(5, aPlot, asLabel, afIndic, afIndic, True, oPlot.Palette(enuPCDPalette.enuPalScale))
            ' The line starts at the same offset used for the minimum.
            oPlot.PlotFullIndicator(lStartRec + lStartIdx, lEndRec, afIndic, manLineColor(0), manLineStyle(0), _
                                    manLineWidth(0), afIndic, afIndic)

            oPlot.PlotFullSignals(oSignals, afIndic, afIndic)
        End If
    End Sub

    ''' <summary>
    ''' Same arm-then-fire structure as a crossover system, but a signal needs only a one-bar turn
    ''' beyond the level. It expects lStartRec &lt;= lEndRec, since it reads afDest(lStartRec)
    ''' before looping.
    ''' </summary>
    Private Shared Sub GenerateSignalsCCIP(ByVal lStartRec As Integer, _
                                           ByVal lEndRec As Integer, _
                                           ByVal lLevel1 As Integer, _
                                           ByVal lLevel2 As Integer, _
                                           ByRef afDest() As Single, _
                                           ByVal oSignals As CSignalsBase)
        Dim bAllowFirstSignal As Boolean = True
        Dim bSetBuyToday As Boolean = False
        Dim bNewSignal As Boolean
        Dim bNewSignalToday As Boolean
        Dim bSetSellToday As Boolean = False
        Dim fPrev As Single
        Dim i As Integer
        Dim lPrevSignal As Integer = enuSignals.enuSignalsNone

        '   Look for crossovers
        i = lStartRec
        ' Seeds the previous value from the first tradable bar, so comparisons start one bar
        ' later.
        fPrev = afDest(i)

        For i = (lStartRec + 1) To lEndRec
            ' The buy fires on an upturn while the previous bar is below -100. For example, with
            ' -80, -120, -130, -125: -120 arms the buy, -130 is still falling, and -125 fires. The
            ' arming bar itself cannot fire, because the signal test precedes the arming test in
            ' the ElseIf chain.
            If (Not bNewSignal) And (afDest(i) > fPrev) And (fPrev < lLevel1) And (bSetBuyToday) Then
                '   Buy Signal
                bNewSignalToday = True
                ' Unlike the crossover system, the signal is placed at the indicator's own value.
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afDest(i), enuPCDChartZone.enuChartZonePricePlot)
                lPrevSignal = enuSignals.enuSignalsLong
                bSetBuyToday = False
                bSetSellToday = True
            ElseIf (Not bNewSignal) And (afDest(i) < fPrev) And (fPrev > lLevel2) And (bSetSellToday) Then
                '   Sell Signal
                bNewSignalToday = True
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afDest(i), enuPCDChartZone.enuChartZonePricePlot)
                lPrevSignal = enuSignals.enuSignalsShort
                bSetBuyToday = True
                bSetSellToday = False
            ElseIf ((fPrev > lLevel1) And (afDest(i) < lLevel1)) Then
                If ((lPrevSignal = enuSignals.enuSignalsLong) Or (bAllowFirstSignal)) Then
                    lPrevSignal = enuSignals.enuSignalsNone
                    bSetBuyToday = True
                    bAllowFirstSignal = False
                End If
            ElseIf ((fPrev < lLevel2) And (afDest(i) > lLevel2)) Then
                If ((lPrevSignal = enuSignals.enuSignalsShort) Or (bAllowFirstSignal)) Then
                    lPrevSignal = enuSignals.enuSignalsNone
                    bSetSellToday = True
                    bAllowFirstSignal = False
                End If
            End If
            ' One-bar cooldown. After a signal, the next bar cannot signal but can still arm.
            If bNewSignalToday Then
                bNewSignal = True
                bNewSignalToday = False
            ElseIf bNewSignal Then
                bNewSignal = False
            End If
            fPrev = afDest(i)
        Next i
    End Sub

End Class
