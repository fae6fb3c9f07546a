' Implements an adaptive CCI crossover trading system on top of CSystemBase. The constructor
' registers two period parameters and ValidParameters checks them. CreateSignals, which covers a
' given record range without plotting, and CreatePlot, which covers every record and draws, both
' go through RunSignals. RunSignals gets the adaptive CCI series from CAdaptiveIndicatorLib and
' passes it to GenerateSignalsCCI. That routine arms a buy when the series drops below -100 and
' fires a long when it climbs back above, with mirror logic at +100 for shorts. RunSignals does
' not recheck the parameters, so ValidParameters is what enforces Min Periods < Max Periods.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemAdaptCCIC
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Adaptive CCI Crossover", "AdaptCCIC", "Long when the adaptive CCI crosses back above -100, short when it crosses back below +100.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Parameter slot 0 is Min Periods and slot 1 is Max Periods, defaulting to 10 and 30.
        ' WarmupPeriod, ValidParameters and RunSignals read them by these indices.
        InitializeParameters(2, New String() {"Min Periods", "Max Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {10, 30})
        InitializeDisplaySettings(1, New String() {"Adaptive CCI"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText As String
        Get
            Dim sNativeInfo As String = String.Empty
            Dim s As String
            Const sDEF_ADVISORTEXT As String = "an Adaptive CCI Crossover"

            Try
                s = sDEF_ADVISORTEXT

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

            Return s
        End Get
    End Property

    ''' <summary>
    ''' Warmup is twice the largest Max Periods plus one, e.g. 30 gives 61 bars. If an exception is
    ''' caught and logged, lWarmupDays keeps its default 0 and that is returned.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim lWarmupDays As Integer

        Try
            lWarmupDays = CInt(afMaxParm(1)) * 2 + 1

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

        Return lWarmupDays
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and only the first failure is reported through
    ''' sErrorDescription. For example, Min 10 with Max 10 passes the first two checks and fails the
    ''' third. If an exception is caught, control reaches End Function and the default False is
    ''' returned.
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

    ''' <summary>
    ''' Passing Nothing for oPlot is safe here only because bPlot is False, so RunSignals never
    ''' touches the plot object.
    ''' </summary>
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

    ''' <summary>
    ''' Always starts at record 0. That is what lets lStartRec + lStartIdx in RunSignals land
    ''' exactly on the first valid indicator bar.
    ''' </summary>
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
    ''' Shared worker for both entry points. It validates the range, builds the adaptive CCI,
    ''' generates signals and, when bPlot is True, draws the scale, the indicator line and the
    ''' signals.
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
        Dim fMax As Single
        Dim fMin As Single
        Dim lNumDays As Integer

        Dim lMinPeriod As Integer = CInt(mafParamValue(0))
        Dim lMaxPeriod As Integer = CInt(mafParamValue(1))

        ' Inclusive range, e.g. records 100 to 159 give 60 days. An end before the start gives
        ' zero or less and causes an early exit.
        lNumDays = lEndRec - lStartRec + 1

        '   fAfter warmup, exit if in bad data
        If (lNumDays <= 0) Or (lStartRec < 0) Then
            Exit Sub
        End If

        '   Set some constants
        fMin = -100
        ' The same fixed ±100 thresholds drive both the signal levels and the reference lines on
        ' the scale.
        fMax = 100

        '   Create indicator array
        Dim oAdaptIndicator As CAdaptiveIndicatorLib = New CAdaptiveIndicatorLib

        '   Created indicator array
        If Not (oAdaptIndicator.indAdaptCCI(lStartRec, lNumDays, lMinPeriod, lMaxPeriod, oDP.ArrHigh(), oDP.ArrLow(), _
                                            oDP.ArrClose(), afIndic)) Then
            ' If the indicator cannot be built, nothing is generated or plotted. afIndic is
            ' indexed by absolute record number, since GenerateSignalsCCI reads it from lStartRec
            ' up to lEndRec.
            Exit Sub
        End If
        oAdaptIndicator = Nothing

        '   Create signals and plot
        Dim lStartIdx As Integer = GenerateSignalsCCI(fMin, fMax, afIndic, oSignals, lStartRec, lEndRec)

        If bPlot Then
            ' The scale gets three reference lines, -100, +100 and 0, each labelled with its
            ' rounded value. The indicator array itself is passed as both range arrays.
            aPlot(0) = fMin
            aPlot(1) = fMax
            asLabel(0) = Math.Round(fMin).ToString
            asLabel(1) = Math.Round(fMax).ToString
            aPlot(2) = 0
            ' Under Option Strict Off the integer 0 is converted implicitly to the label "0".
            asLabel(2) = 0

            oPlot.PlotFullScaleCustom(3, aPlot, asLabel, afIndic, afIndic, True, oPlot.Palette(enuPCDPalette.enuPalScale))
            ' The line starts at the first valid indicator bar, so unset leading values are not
            ' drawn.
            oPlot.PlotFullIndicator(lStartRec + lStartIdx, lEndRec, afIndic, manLineColor(0), _
                                    manLineStyle(0), manLineWidth(0), afIndic, afIndic)
            oPlot.PlotFullSignals(oSignals, afIndic, afIndic)
        End If
    End Sub

    ''' <summary>
    ''' This is a crossover state machine over afData. The buy and sell "armed" flags, the last
    ''' signal and a one-bar cooldown flag together decide when a long or short is added.
    ''' </summary>
    Private Shared Function GenerateSignalsCCI(ByVal fLevel1 As Single, _
                                               ByVal flevel2 As Single, _
                                               ByRef afData() As Single, _
                                               ByVal oSignals As CSignalsBase, _
                                               ByVal lStartRec As Integer, _
                                               ByVal lEndRec As Integer) As Integer
        ' Lets the very first threshold crossing arm either side, whatever the previous signal
        ' was.
        Dim bAllowFirstSignal As Boolean = True
        Dim bSetBuyToday As Boolean = False
        Dim bNewSignal As Boolean
        Dim bNewSignalToday As Boolean
        Dim bSetSellToday As Boolean = False
        bNewSignal = False
        bNewSignalToday = False
        Dim fPrev As Single
        Dim i As Integer
        Dim lStartIdx As Integer
        Dim lPrevSignal As Integer = enuSignals.enuSignalsNone
        fPrev = 0
        lStartIdx = 0

        '   Find 1st valid value that will produce a signal
        For i = lStartRec To lEndRec
            ' Single.MinValue marks bars that have no indicator value. If every bar is unset, the
            ' For loop leaves i at lEndRec + 1, the crossover loop never runs, and 0 is returned.
            If (afData(i) <> Single.MinValue) Then Exit For
        Next i

        If i <= lEndRec Then
            fPrev = afData(i)
            lStartIdx = i
            i += 1
        End If

        '   Look for crossovers
        Do While (i <= lEndRec)
            ' A long fires when a buy is armed, the previous bar is at or below -100 and the
            ' current bar is above it. For example, with values -90, -110, -95, the -110 bar arms
            ' and the -95 bar fires. The signal is placed at the level value, not at the indicator
            ' value.
            If ((Not bNewSignal) And (bSetBuyToday) And (fPrev <= fLevel1) And (afData(i) > fLevel1)) Then
                bNewSignalToday = True
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, fLevel1, enuPCDChartZone.enuChartZonePricePlot)
                lPrevSignal = enuSignals.enuSignalsLong
                bSetBuyToday = False
                ' Firing a long arms the sell side directly, so a later fall back through +100
                ' from above can fire a short without a fresh arming step.
                bSetSellToday = True
            ElseIf ((Not bNewSignal) And (bSetSellToday) And (fPrev >= flevel2) And (afData(i) < flevel2)) Then
                bNewSignalToday = True
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, flevel2, enuPCDChartZone.enuChartZonePricePlot)
                lPrevSignal = enuSignals.enuSignalsShort
                bSetSellToday = False
                bSetBuyToday = True
            ElseIf ((fPrev >= fLevel1) And (afData(i) < fLevel1)) Then
                If ((lPrevSignal = enuSignals.enuSignalsLong) Or (bAllowFirstSignal)) Then
                    lPrevSignal = enuSignals.enuSignalsNone
                    bSetBuyToday = True
                    bAllowFirstSignal = False
                End If
            ElseIf ((fPrev <= flevel2) And (afData(i) > flevel2)) Then
                If ((lPrevSignal = enuSignals.enuSignalsShort) Or (bAllowFirstSignal)) Then
                    lPrevSignal = enuSignals.enuSignalsNone
                    bSetSellToday = True
                    bAllowFirstSignal = False
                End If
            End If
            ' One-bar cooldown. A signal sets bNewSignal, which blocks both signal branches on the
            ' next bar and is then cleared, though arming can still happen on that bar.
            If bNewSignalToday Then
                bNewSignal = True
                bNewSignalToday = False
            ElseIf bNewSignal Then
                bNewSignal = False
            End If
            fPrev = afData(i)
            i += 1
        Loop

        Return lStartIdx
    End Function

End Class
