' Generates long and short signals when a volume accumulation series moves past plus or minus
' BONANZA_VAL, with repeats spaced by the Days parameter. RunSignals computes the series with
' indVolAccumulation over the requested range and hands it to GenerateSignalsVAPB. Only when
' plotting does it build bound arrays, a five-level scale, the indicator line and the signal
' markers. CreateSignals runs the caller's range without drawing; CreatePlot runs records 0
' through NumRec - 1 with drawing. The series is indexed by absolute record number, and signals
' are only tested from lStartRec + lPeriods onward.
Imports System.Math
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.enuSignals

Public Class CSystemVAPB
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Volume Accumulation Bonanza", "VAPB", "Signals when the volume accumulation goes beyond plus or minus 50.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(2, New String() {"Periods", "Days"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {14, 5})
        InitializeDisplaySettings(1, New String() {"Volume Accumulation"})
    End Sub

    ''' <summary>
    ''' Threshold for both directions: readings above 50 can go long and readings below -50 can go
    ''' short. The plot scale always shows both levels.
    ''' </summary>
    Private Const BONANZA_VAL As Integer = 50

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sPROC As String = "WarmupPeriod"
        Dim sSTACK As String = String.Empty

        Try


            ' Warmup is the larger of Periods and Days, so the defaults of 14 and 5 give 14.
            WarmupPeriod = Max(CInt(afMaxParm(0)), CInt(afMaxParm(1)))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
        End Try
    End Function
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                            ByVal oDP As CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, _
                                             ByVal oIndicators As CIndicatorLibBase)
        Const sPROC As String = "CreateSignals"
        Dim sSTACK As String = String.Empty

        Try


            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
        End Try
    End Sub
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Const sPROC As String = "CreatePlot"
        Dim sSTACK As String = String.Empty

        Try


            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)
        End Try
    End Sub
    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                           ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                           ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        Const sPROC As String = "RunSignals"
        Dim sSTACK As String = String.Empty

        Try
            Dim afVAPB() As Single
            Dim afParm(4) As Single
            Dim asParm(4) As String
            Dim fMin As Single
            Dim fMax As Single
            Dim lPeriods As Integer
            Dim lDays As Integer
            Dim lMult As Integer
            Dim lLen As Integer

            lPeriods = mafParamValue(0)
            lDays = mafParamValue(1)
            lMult = 1

            lLen = lEndRec - lStartRec + 1
            'Is there enough data to process our algorithm
            If lLen <= 0 Or lPeriods < 1 Or lLen <= lPeriods Then Exit Sub

            If Not oIndicators.indVolAccumulation(lStartRec, lLen, oDP.ArrOpen(), _
                                oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), oDP.ArrVolume(), _
                                 lPeriods, lMult, _
                                 afVAPB) Then
                Exit Sub
            End If

            ' Signals are generated before plotting and apart from it, so CreateSignals and
            ' CreatePlot add the same signals for the same range.
            GenerateSignalsVAPB(lPeriods, lStartRec, lEndRec, lDays, afVAPB, oSignals)

            'DO PLOTTING
            If bPlot Then
                Dim afMinBase() As Single
                Dim afMaxBase() As Single
                ' Sized to lEndRec so the bound arrays share the absolute indexing of afVAPB;
                ' cells before lStartRec stay 0.
                ReDim afMinBase(lEndRec)
                ReDim afMaxBase(lEndRec)

                For lCtr As Integer = lStartRec To lEndRec
                    afMinBase(lCtr) = -BONANZA_VAL
                    afMaxBase(lCtr) = BONANZA_VAL
                Next lCtr

                ' Both bound arrays start at the fixed -50 and 50 levels. They are then passed
                ' with afVAPB through indMinArray and indMaxArray from the first tested bar, and
                ' the returned arrays become the bounds for the scale, line and signal plots.
                afMinBase = oIndicators.indMinArray(lStartRec + lPeriods, lLen - lPeriods, afMinBase, afVAPB)
                afMaxBase = oIndicators.indMaxArray(lStartRec + lPeriods, lLen - lPeriods, afMaxBase, afVAPB)

                fMin = oIndicators.indMin(lStartRec + lPeriods, lLen - lPeriods, afVAPB)
                fMax = oIndicators.indMax(lStartRec + lPeriods, lLen - lPeriods, afVAPB)
                ' Widens a flat series by one unit each way so the scale never has zero height.
                If fMin = fMax Then
                    fMin -= 1
                    fMax += 1
                End If

                ' Levels 0 to 2 are the labelled lines -50, 0 and 50. Levels 3 and 4 are
                ' unlabelled and reach the data only where it goes past the thresholds: a minimum
                ' of -80 gives -80, while a minimum of -30 keeps -50.
                afParm(0) = -BONANZA_VAL
                asParm(0) = BONANZA_VAL * -1
                afParm(1) = 0
                asParm(1) = 0
                afParm(2) = BONANZA_VAL
                asParm(2) = BONANZA_VAL
                If fMin > -BONANZA_VAL Then
                    afParm(3) = -BONANZA_VAL
                Else
                    afParm(3) = fMin
                End If

                If fMax < BONANZA_VAL Then
                    afParm(4) = BONANZA_VAL
                Else
                    afParm(4) = fMax
                End If

                oPlot.PlotFullScaleCustom(5, afParm, asParm, afMinBase, afMaxBase, True, oPlot.Palette(enuPCDPalette.enuPalScale))

                oPlot.PlotFullIndicator(lStartRec + lPeriods, lEndRec, afVAPB, manLineColor(0), manLineStyle(0), manLineWidth(0), afMinBase, afMaxBase)

                'Plot Signals
                oPlot.PlotFullSignals(oSignals, afMinBase, afMaxBase)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK)

        End Try
    End Sub
    ''' <summary>
    ''' Adds a long on a reading above BONANZA_VAL and a short on a reading below its negative.
    ''' Neither is added if the same side had such a reading within the last lDays bars.
    ''' </summary>
    Private Shared Sub GenerateSignalsVAPB(ByVal lPeriods As Integer, ByVal lStartRec As Integer, _
                            ByVal lEndRec As Integer, ByVal lDays As Integer, _
                            ByRef afVAPB() As Single, _
                            ByVal oSignals As CSignalsBase)

        Dim lLastBuy As Integer
        Dim lLastSell As Integer

        ' The counters hold the number of bars since the last reading past each threshold. They
        ' start at lStartRec + lPeriods, so whenever that exceeds lDays the first crossing
        ' signals; for example, 0 + 14 > 5.
        lLastBuy = lStartRec + lPeriods
        lLastSell = lLastBuy

        For lCtr As Integer = lStartRec + lPeriods To lEndRec
            If afVAPB(lCtr) > BONANZA_VAL Then
                ' The counter resets on every reading above 50, whether or not it signalled, so a
                ' run of high readings gives one long. If the last high reading was at bar t and
                ' lDays is 5, the next long can come no earlier than bar t + 6.
                If lLastBuy > lDays Then
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lCtr, afVAPB(lCtr), enuPCDChartZone.enuChartZoneSystemPlot)
                End If
                lLastBuy = 0
            ElseIf afVAPB(lCtr) < -BONANZA_VAL Then
                If lLastSell > lDays Then
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lCtr, afVAPB(lCtr), enuPCDChartZone.enuChartZoneSystemPlot)
                End If
                lLastSell = 0
            End If

            'Default
            lLastBuy += 1
            ' Both counters advance every bar, including the bar that reset them, so a reset
            ' leaves a counter at 1 for the next bar.
            lLastSell += 1
        Next lCtr
    End Sub
End Class
