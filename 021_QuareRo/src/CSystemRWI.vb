' Produces Random Walk Index signals: a long on every record where the index of the highs is above
' 1, and a short on every record where the index of the lows is below -1, with nothing when both
' hold. RunSignals checks the range and look-back parameters and has CalcRandomWalkIndicator fill
' both index arrays from the high, low and close series. It then emits the signals and, in the
' plot path, builds a scale and draws both lines. CalcRandomWalkIndicator first takes true ranges
' from CalcTrueRange, then keeps a rolling average of them for every look-back length.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemRWI
    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Random Walk Breakout", "RWI", "Long while the random walk index of the highs is above 1, short while that of the lows is below -1.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' Defaults are look-backs of 2 to 14 records; WarmupPeriod returns the second entry of the
        ' array it gets, rounded to Integer.
        InitializeParameters(2, New String() {"Min Periods", "Max Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {2, 14})
        InitializeDisplaySettings(2, New String() {"RWI High", "RWI Low"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Const sVALUE As String = "a Random Walk Breakout"

                AdvisorText = sVALUE
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' Reached only for exceptions the When filter accepts; others propagate to the
                ' caller.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nRC As Integer
            nRC = afMaxParm(1)
            WarmupPeriod = nRC
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Me.RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Me.RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)

        Dim afMaxArr() As Single
        Dim afMinArr() As Single
        Dim afRWIHi() As Single
        Dim afRWILo() As Single
        Dim afTRMA() As Single
        Dim afMaxParmArr(5) As Single
        Dim asMaxParmArr(5) As String
        Dim bRWIAbove1 As Boolean, bRWIBelowm1 As Boolean
        Dim fMax As Single
        Dim fMin As Single
        Dim lStartIndex As Integer
        Dim lCount As Integer
        Dim lPeriodsMax As Integer
        Dim lPeriodsMin As Integer
        Dim iRec1 As Integer

        If lEndRec < lStartRec Then Exit Sub

        lCount = lEndRec - lStartRec + 1
        lPeriodsMin = mafParamValue(0)
        lPeriodsMax = mafParamValue(1)

        ' Needs more records than the maximum look-back, and a minimum no larger than the maximum;
        ' with the default 14, a range of 14 records exits here.
        If lCount <= 0 Or lCount <= lPeriodsMax Or lPeriodsMin > lPeriodsMax Then Exit Sub

        ' The last array receives, per record, the excess of the rise index over 1 minus that of
        ' the fall index.
        Call CalcRandomWalkIndicator(lStartRec, lEndRec, _
                lPeriodsMin, lPeriodsMax, oDP.ArrHigh, oDP.ArrLow, _
                oDP.ArrClose, afRWIHi, afRWILo, afTRMA)

        For iRec1 = lStartRec To lEndRec
            ' Records before lStartRec + lPeriodsMax keep both indexes at 0, so they can never
            ' trigger a signal.
            bRWIAbove1 = (afRWIHi(iRec1) > 1.0#)
            bRWIBelowm1 = (afRWILo(iRec1) < -1.0#)

            If bRWIAbove1 And bRWIBelowm1 Then
                ' do nothing ambiguous
            ElseIf bRWIAbove1 Then
                ' Signals repeat on every qualifying record, not only where a threshold is
                ' crossed; longs are placed at -1 and shorts at 1 in the system pane.
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, iRec1, -1, enuPCDChartZone.enuChartZoneSystemPlot)
            ElseIf bRWIBelowm1 Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, iRec1, 1, enuPCDChartZone.enuChartZoneSystemPlot)
            End If
        Next

        If bPlot Then
            afMinArr = oIndicators.indMinArray(lStartRec, lCount, afRWIHi, afRWILo)
            afMaxArr = oIndicators.indMaxArray(lStartRec, lCount, afRWIHi, afRWILo)

            lStartIndex = GetStartIndex(afMinArr)

            ' The minimum is searched only from lStartIndex onward, while the maximum covers the
            ' whole range.
            fMin = oIndicators.indMin(lStartRec + lStartIndex, _
                lCount - lStartIndex, afMinArr)
            fMax = oIndicators.indMax(lStartRec, lCount, afMaxArr)

            ' Five scale lines: 0, the minimum, the maximum, 1 and -1; only the minimum and
            ' maximum lines get empty labels.
            afMaxParmArr(0) = 0
            afMaxParmArr(1) = fMin
            afMaxParmArr(2) = fMax
            afMaxParmArr(3) = 1
            afMaxParmArr(4) = -1
            asMaxParmArr(0) = 0
            asMaxParmArr(1) = ""
            asMaxParmArr(2) = ""
            asMaxParmArr(3) = 1
            asMaxParmArr(4) = -1

            oPlot.PlotFullScaleCustom(5, afMaxParmArr, asMaxParmArr, _
                afMinArr, afMaxArr, True, oPlot.Palette(ZenveLor.enuPCDPalette.enuPalScale))

            lStartIndex = GetStartIndex(afRWIHi)
            oPlot.PlotFullIndicator(lStartIndex, lEndRec, _
                afRWIHi, Me.manLineColor(0), Me.manLineStyle(0), _
                Me.manLineWidth(0), afMinArr, afMaxArr)

            lStartIndex = GetStartIndex(afRWILo)
            oPlot.PlotFullIndicator(lStartIndex, lEndRec, _
                afRWILo, Me.manLineColor(1), Me.manLineStyle(1), _
                Me.manLineWidth(1), afMinArr, afMaxArr)

            oPlot.PlotFullSignals(oSignals, afMinArr, afMaxArr)
        End If


    End Sub

    ''' <summary>
    ''' Fills afRWIHi with the largest rise and afRWILo with the negated largest fall over
    ''' look-backs lLBMin to lLBMax, each divided by the mean true range over that look-back times
    ''' its square root. afTRMA(k) holds the mean of the last k + 1 true ranges. While record iRec
    ''' is processed those ranges end at iRec - 1, so look-back iLB averages records iRec - iLB to
    ''' iRec - 1. The outputs are sized lEndRec + 1 and stay 0 before lStartRec + lLBMax.
    ''' </summary>
    Private Shared Sub CalcRandomWalkIndicator(ByVal lStartRec As Integer, _
                             ByVal lEndRec As Integer, _
                             ByVal lLBMin As Integer, _
                             ByVal lLBMax As Integer, _
                             ByVal afArrHigh() As Single, _
                             ByVal afArrLow() As Single, _
                             ByVal afArrClose() As Single, _
                             ByRef afRWIHi() As Single, _
                             ByRef afRWILo() As Single, _
                             ByRef afRWISum() As Single)

        ' Random Walk Index
        ReDim afRWIHi(lEndRec): ReDim afRWILo(lEndRec)
        ReDim afRWISum(lEndRec)

        Dim afTR() As Single
        ReDim afTR(lEndRec)

        ' moving average of the True Range
        Dim afTRMA() As Single
        ReDim afTRMA(lLBMax - 1)

        ' range of price movement measured in ATR units
        Dim fATR As Single, fRWIHi As Single, fRWILo As Single
        Dim fRWIHiMax As Single, fRWILoMax As Single
        Dim iRec As Integer, iTRMA As Integer
        ' look-back period ranging from lLBMin to lLBMax
        Dim iLB As Integer
        Dim iPrev As Integer
        Dim i1 As Integer

        ' initialize arrays
        For iTRMA = 0 To lLBMax - 1
            afTRMA(iTRMA) = 0
        Next iTRMA
        For iRec = lStartRec To lEndRec
            afRWIHi(iRec) = 0.0#
            afRWILo(iRec) = 0.0#
        Next iRec

        ' calculate True Range
        Call CalcTrueRange(afArrHigh, afArrLow, afArrClose, afTR, lStartRec, lEndRec)

        ' initial True Range MA; will contain TRMA[NP] at the end
        For iLB = lLBMax To 1 Step -1
            ' Seeds each average with the iLB True Ranges ending at index lStartRec + lLBMax - 1.
            For iTRMA = lStartRec + lLBMax - 1 To lStartRec + lLBMax - iLB Step -1
                afTRMA(iLB - 1) += afTR(iTRMA)
            Next iTRMA
            ' Example with lStartRec 0 and lLBMax 14: afTRMA(13) is the mean of true ranges 0 to
            ' 13 and afTRMA(0) is true range 13 alone, both ending just before the first record
            ' the main loop handles.
            afTRMA(iLB - 1) /= iLB
        Next iLB

        For iRec = lStartRec + lLBMax To lEndRec
            fRWIHiMax = 0.0#
            fRWILoMax = 0.0#

            fRWIHi = 0.0#
            fRWILo = 0.0#
            iLB = lLBMax
            ' iLB counts down as iPrev moves forward, so iRec - iPrev always equals iLB. If lLBMin
            ' exceeds lLBMax, this loop does not run and the record keeps 0.
            For iPrev = iRec - lLBMax To iRec - lLBMin
                ' calculate Average True Range
                fATR = afTRMA(iLB - 1) * CSng(System.Math.Sqrt(System.Math.Abs(iLB)))

                ' update % rises
                If fATR <> 0.0# Then
                    ' Example: high 110 now, low 100 at iPrev, a 4-record look-back and a mean
                    ' true range of 2.5 give an ATR of 5 and a rise of 2. A zero ATR skips both
                    ' divisions and leaves the previous ratios, which can no longer raise either
                    ' maximum.
                    fRWIHi = (afArrHigh(iRec) - afArrLow(iPrev)) / fATR
                    fRWILo = (afArrHigh(iPrev) - afArrLow(iRec)) / fATR
                End If

                ' update the highest % rise
                If fRWIHi > fRWIHiMax Then
                    fRWIHiMax = fRWIHi
                End If

                ' update the highest % fall
                If fRWILo > fRWILoMax Then
                    fRWILoMax = fRWILo
                End If

                iLB = iLB - 1
            Next iPrev

            ' update highest peaks
            afRWIHi(iRec) = fRWIHiMax
            ' Rises are stored positive and falls negated, which is why RunSignals tests against 1
            ' and -1.
            afRWILo(iRec) = -fRWILoMax
            ' Only the excess above 1 of each side enters afRWISum: a rise of 1.5 and a fall of
            ' 0.8 give 0.5 - 0 = 0.5.
            If fRWIHiMax > 1.0# Then
                fRWIHiMax -= 1.0#
            Else
                fRWIHiMax = 0.0#
            End If
            If fRWILoMax > 1.0# Then
                fRWILoMax -= 1.0#
            Else
                fRWILoMax = 0.0#
            End If

            afRWISum(iRec) = fRWIHiMax - fRWILoMax

            ' store next average True Range value
            For i1 = 0 To lLBMax - 1
                ' Rolling update of the mean of length i1 + 1: turn it back into a sum, add
                ' TR(iRec), drop TR(iRec - i1 - 1) and divide again, so length 1 simply becomes
                ' TR(iRec). The oldest index dropped is iRec - lLBMax, never below lStartRec.
                afTRMA(i1) *= (i1 + 1)
                afTRMA(i1) += afTR(iRec)
                afTRMA(i1) -= afTR(iRec - (i1 + 1))
                afTRMA(i1) /= (i1 + 1)
            Next i1
        Next iRec

    End Sub

    ''' <summary>
    ''' Writes true ranges for records max(lStartRec, 1) to lEndRec, plus record 0 as its plain high
    ''' minus low, since it has no previous close. Records 1 to lStartRec - 1 stay 0, and
    ''' CalcRandomWalkIndicator reads none of them.
    ''' </summary>
    Private Shared Sub CalcTrueRange(ByVal afArrHigh() As Single, ByVal afArrLow() As Single, ByVal afArrClose() As Single, ByRef afTR() As Single, ByVal lStartRec As Integer, ByVal lEndRec As Integer)
        Dim i As Integer

        afTR(0) = afArrHigh(0) - afArrLow(0)
        For i = System.Math.Max(lStartRec, 1) To lEndRec
            ' True Range is the true stock price movement for the day,
            ' true because gaps are considered as part of the price
            ' movement, if any.
            If afArrClose(i - 1) < afArrLow(i) Then
                ' Each branch equals the larger of the high and previous close minus the smaller
                ' of the low and previous close, so gaps count; previous close 10, high 12 and low
                ' 11 give 2.
                afTR(i) = afArrHigh(i) - afArrClose(i - 1)
            ElseIf afArrClose(i - 1) > afArrHigh(i) Then
                afTR(i) = afArrClose(i - 1) - afArrLow(i)
            Else
                afTR(i) = afArrHigh(i) - afArrLow(i)
            End If
        Next
    End Sub

End Class
