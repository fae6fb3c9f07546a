Option Strict On
Option Explicit On

''' <summary>
''' Signal timing shared by the system plug-ins (033's volume price trend systems, 073). The
''' zigzag arrays are per bar: entry [bar] is the record of the latest peak (valley) known at that
''' bar, -1 before the first, so a pivot is known from the bar where the entry changes.
''' </summary>
Public Module modSystemSignals

    ''' <summary>
    ''' A long signal on each bar from lStartRec + 1 to lEndRec where afFast moves from at or below
    ''' afSlow to above it, a short signal where it moves from at or above to below.
    ''' </summary>
    Public Sub CrossoverSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal afFast() As Single, ByVal afSlow() As Single, ByVal oSignals As IOTSignals)
        For nRec As Integer = lStartRec + 1 To lEndRec
            If afFast(nRec) > afSlow(nRec) AndAlso afFast(nRec - 1) <= afSlow(nRec - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)
            ElseIf afFast(nRec) < afSlow(nRec) AndAlso afFast(nRec - 1) >= afSlow(nRec - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, nRec)
            End If
        Next nRec
    End Sub

    ''' <summary>
    ''' A long signal where afIndicator crosses above afUpperBound, a short signal where it crosses
    ''' below the lower bound, which is -afUpperBound.
    ''' </summary>
    Public Sub TrendSignalsWithBounds(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal afUpperBound() As Single, ByVal afIndicator() As Single, ByVal oSignals As IOTSignals)
        For nRec As Integer = lStartRec + 1 To lEndRec
            If afIndicator(nRec) > afUpperBound(nRec) AndAlso afIndicator(nRec - 1) <= afUpperBound(nRec - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)
            ElseIf afIndicator(nRec) < -afUpperBound(nRec) AndAlso afIndicator(nRec - 1) >= -afUpperBound(nRec - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, nRec)
            End If
        Next nRec
    End Sub

    ''' <summary>
    ''' A short signal on the bar where a zigzag peak at or after lStartRec becomes known, if the
    ''' indicator at the peak lies above the upper bound; a long signal for a valley below the lower
    ''' bound. A pivot less than nMinPeriods bars (by TBO) after the pivot before it is rejected.
    ''' With bPlot each accepted pivot is joined to the pivot before it with line nLineIndex.
    ''' </summary>
    Public Sub PeakSignalsUsingZigZag(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal afIndicator() As Single, ByVal alTBO() As Integer,
                                      ByVal afUpperBound() As Single, ByVal afLowerBound() As Single, ByVal nMinPeriods As Integer,
                                      ByVal alPeaks() As Integer, ByVal alValleys() As Integer, ByVal oSignals As IOTSignals,
                                      ByVal bPlot As Boolean, ByVal oPlot As IOTSystemPlot, ByVal afBottoms() As Single, ByVal afTops() As Single,
                                      ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short, ByVal nLineIndex As Integer)
        Dim nLastPivot As Integer = -1
        Dim nPivot As Integer
        Dim bPeak As Boolean

        For nRec As Integer = Math.Max(lStartRec, 1) To lEndRec
            For Each bPeak In New Boolean() {True, False}
                Dim alPivots() As Integer = If(bPeak, alPeaks, alValleys)
                nPivot = alPivots(nRec)
                If nPivot < 0 OrElse nPivot = alPivots(nRec - 1) Then Continue For
                If nPivot >= lStartRec AndAlso (nLastPivot < 0 OrElse alTBO(nPivot) - alTBO(nLastPivot) >= nMinPeriods) AndAlso
                   If(bPeak, afIndicator(nPivot) > afUpperBound(nPivot), afIndicator(nPivot) < afLowerBound(nPivot)) Then
                    oSignals.AddSignal(If(bPeak, enuSignals.enuSignalsShort, enuSignals.enuSignalsLong), nRec)
                    If bPlot AndAlso nLastPivot >= 0 Then
                        oPlot.PlotFullLine(nLastPivot, afIndicator(nLastPivot), nPivot, afIndicator(nPivot), anColor(nLineIndex), anStyle(nLineIndex), anWidth(nLineIndex), afBottoms, afTops)
                    End If
                End If
                nLastPivot = nPivot
            Next bPeak
        Next nRec
    End Sub

    ''' <summary>
    ''' Divergence between afPrice and afIndicator at the zigzag pivots of the indicator. When a new
    ''' peak becomes known and the price at it is above the price at the peak before while the
    ''' indicator is below, a short signal goes on that bar; a lower price low with a higher
    ''' indicator low gives a long signal. The two pivots must lie nMinPeriods to nMaxPeriods bars
    ''' apart by TBO (0 = no limit), and a signal within nLockOut bars of the last one is skipped.
    ''' With bPlot the indicator is drawn with line 0 and each divergence with line 1.
    ''' </summary>
    Public Sub GenericDivergence(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal afIndicator() As Single, ByVal afPrice() As Single, ByVal alTBO() As Integer,
                                 ByVal nLockOut As Integer, ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer,
                                 ByVal alPeaks() As Integer, ByVal alValleys() As Integer, ByVal bPlot As Boolean, ByVal afBottoms() As Single, ByVal afTops() As Single,
                                 ByVal oSignals As IOTSignals, ByVal oPlot As IOTSystemPlot,
                                 ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short)
        Dim nLastSignal As Integer = -1
        Dim nPivot As Integer, nPrevPivot As Integer, nSpan As Integer
        Dim bPeak As Boolean, bDiverge As Boolean

        If bPlot Then oPlot.PlotFullIndicator(lStartRec, lEndRec, afIndicator, anColor(0), anStyle(0), anWidth(0), afBottoms, afTops)
        For nRec As Integer = Math.Max(lStartRec, 1) To lEndRec
            For Each bPeak In New Boolean() {True, False}
                Dim alPivots() As Integer = If(bPeak, alPeaks, alValleys)
                nPivot = alPivots(nRec)
                nPrevPivot = alPivots(nRec - 1)
                If nPivot < 0 OrElse nPrevPivot < 0 OrElse nPivot = nPrevPivot OrElse nPrevPivot < lStartRec Then Continue For
                nSpan = alTBO(nPivot) - alTBO(nPrevPivot)
                If nSpan < nMinPeriods OrElse (nMaxPeriods > 0 AndAlso nSpan > nMaxPeriods) Then Continue For
                If bPeak Then
                    bDiverge = afPrice(nPivot) > afPrice(nPrevPivot) AndAlso afIndicator(nPivot) < afIndicator(nPrevPivot)
                Else
                    bDiverge = afPrice(nPivot) < afPrice(nPrevPivot) AndAlso afIndicator(nPivot) > afIndicator(nPrevPivot)
                End If
                If bDiverge AndAlso (nLastSignal < 0 OrElse nRec - nLastSignal > nLockOut) Then
                    oSignals.AddSignal(If(bPeak, enuSignals.enuSignalsShort, enuSignals.enuSignalsLong), nRec)
                    nLastSignal = nRec
                    If bPlot Then oPlot.PlotFullLine(nPrevPivot, afIndicator(nPrevPivot), nPivot, afIndicator(nPivot), anColor(1), anStyle(1), anWidth(1), afBottoms, afTops)
                End If
            Next bPeak
        Next nRec
    End Sub

    ''' <summary>
    ''' The first index whose value lies strictly between 0 and 1e20, where a system's plot of afData
    ''' starts (051's adaptive systems); the last index if none does, -1 for an empty array.
    ''' </summary>
    Public Function GetStartIndex(ByVal afData() As Single) As Integer
        Dim nIndex As Integer
        For nIndex = 0 To afData.Length - 1
            If afData(nIndex) > 0.0F AndAlso afData(nIndex) < 1.0E+20F Then Exit For
        Next nIndex
        If nIndex > afData.Length - 1 Then nIndex = afData.Length - 1
        Return nIndex
    End Function

    ''' <summary>
    ''' Divergence at the zigzag pivots of an indicator, in the form 021's systems call. When a new
    ''' peak becomes known on bar nRec and the price at it is above the price at the peak before
    ''' while the indicator is below, a short signal goes on nRec; a lower price low with a higher
    ''' indicator low gives a long signal. The two peaks may lie at most nHiDivPeriods records
    ''' apart, the two valleys nLoDivPeriods (0 = no limit). With bPlot each divergence is drawn on
    ''' the indicator and on the price with line nLineIndex.
    ''' </summary>
    Public Sub GenericDivergence(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal nHiDivPeriods As Integer, ByVal nLoDivPeriods As Integer,
                                 ByVal alPeaks() As Integer, ByVal alValleys() As Integer, ByVal afPrice() As Single, ByVal afIndicator() As Single,
                                 ByVal bPlot As Boolean, ByVal afScaleMin() As Single, ByVal afScaleMax() As Single,
                                 ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short, ByVal nLineIndex As Integer,
                                 ByVal oDP As CNSDPBase, ByVal oSignals As IOTSignals, ByVal oPlot As IOTSystemPlot)
        Dim nPivot As Integer, nPrevPivot As Integer, nMaxSpan As Integer
        Dim bDiverge As Boolean

        For nRec As Integer = Math.Max(lStartRec, 1) To lEndRec
            For Each bPeak As Boolean In New Boolean() {True, False}
                Dim alPivots() As Integer = If(bPeak, alPeaks, alValleys)
                nPivot = alPivots(nRec)
                nPrevPivot = alPivots(nRec - 1)
                If nPivot < 0 OrElse nPrevPivot < 0 OrElse nPivot = nPrevPivot Then Continue For
                nMaxSpan = If(bPeak, nHiDivPeriods, nLoDivPeriods)
                If nMaxSpan > 0 AndAlso nPivot - nPrevPivot > nMaxSpan Then Continue For
                If bPeak Then
                    bDiverge = afPrice(nPivot) > afPrice(nPrevPivot) AndAlso afIndicator(nPivot) < afIndicator(nPrevPivot)
                Else
                    bDiverge = afPrice(nPivot) < afPrice(nPrevPivot) AndAlso afIndicator(nPivot) > afIndicator(nPrevPivot)
                End If
                If Not bDiverge Then Continue For
                oSignals.AddSignal(If(bPeak, enuSignals.enuSignalsShort, enuSignals.enuSignalsLong), nRec)
                If bPlot Then
                    oPlot.PlotFullLine(nPrevPivot, afIndicator(nPrevPivot), nPivot, afIndicator(nPivot), anColor(nLineIndex), anStyle(nLineIndex), anWidth(nLineIndex), afScaleMin, afScaleMax)
                    oPlot.PlotPriceLine(nPrevPivot, afPrice(nPrevPivot), nPivot, afPrice(nPivot), anColor(nLineIndex), anStyle(nLineIndex), anWidth(nLineIndex))
                End If
            Next bPeak
        Next nRec
    End Sub

    ''' <summary>
    ''' Signals where afData turns at a peak beyond a level (021's peak systems): a long signal on
    ''' bar nRec when bar nRec - 1 is a low below fLevelLow (lower than the bars on either side), a
    ''' short signal when it is a high above fLevelHigh.
    ''' </summary>
    Public Sub GenericPeak(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fLevelLow As Single, ByVal fLevelHigh As Single, ByVal afData() As Single, ByVal oSignals As IOTSignals)
        For nRec As Integer = lStartRec + 2 To lEndRec
            If afData(nRec - 1) < fLevelLow AndAlso afData(nRec - 1) < afData(nRec - 2) AndAlso afData(nRec) > afData(nRec - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)
            ElseIf afData(nRec - 1) > fLevelHigh AndAlso afData(nRec - 1) > afData(nRec - 2) AndAlso afData(nRec) < afData(nRec - 1) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, nRec)
            End If
        Next nRec
    End Sub

    ''' <summary>
    ''' Trend line signals (021's trend line break and reversal systems). The term sets the window
    ''' before each bar nRec: 16 records for short, 32 for medium, 64 for long. The support line
    ''' runs through the lowest low of the window's older half and the lowest low of its newer
    ''' half, the resistance line through the highest highs; both are carried on to nRec (the
    ''' first of equal extremes counts). With bBreak a close more than fPercent percent below a
    ''' rising support line, after a close that was not, gives a short signal, and a close more than
    ''' fPercent percent above a falling resistance line a long signal. Without bBreak the lines
    ''' give reversals: a low within fPercent percent of a rising support line with the close above
    ''' the line and above the close before gives a long signal; a high within fPercent percent of a
    ''' falling resistance line with the close below both gives a short signal. With bPlot the
    ''' line of each signal is drawn, support with line 0 and resistance with line 1.
    ''' </summary>
    Public Sub GenerateTrendLineSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal bBreak As Boolean, ByVal fPercent As Single, ByVal nTerm As enuTerm,
                                        ByVal oSignals As IOTSignals, ByVal oPlot As IOTSystemPlot, ByVal bPlot As Boolean,
                                        ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short)
        Dim afHigh() As Single = oDP.ArrHigh()
        Dim afLow() As Single = oDP.ArrLow()
        Dim afClose() As Single = oDP.ArrClose()
        Dim nWindow As Integer = If(nTerm = enuTerm.enuTermLong, 64, If(nTerm = enuTerm.enuTermMedium, 32, 16))
        Dim fFactor As Single = fPercent / 100.0F
        Dim fSupport As Single, fPrevSupport As Single, fResistance As Single, fPrevResistance As Single
        Dim nLow1 As Integer, nLow2 As Integer, nHigh1 As Integer, nHigh2 As Integer
        Dim bSupport As Boolean, bResistance As Boolean

        For nRec As Integer = Math.Max(lStartRec, nWindow) To lEndRec
            nLow1 = nRec - nWindow : nLow2 = nRec - nWindow \ 2
            nHigh1 = nLow1 : nHigh2 = nLow2
            For nBar As Integer = nRec - nWindow To nRec - 1
                If nBar < nRec - nWindow \ 2 Then
                    If afLow(nBar) < afLow(nLow1) Then nLow1 = nBar
                    If afHigh(nBar) > afHigh(nHigh1) Then nHigh1 = nBar
                Else
                    If afLow(nBar) < afLow(nLow2) Then nLow2 = nBar
                    If afHigh(nBar) > afHigh(nHigh2) Then nHigh2 = nBar
                End If
            Next nBar
            fSupport = afLow(nLow1) + (afLow(nLow2) - afLow(nLow1)) * (nRec - nLow1) / (nLow2 - nLow1)
            fPrevSupport = afLow(nLow1) + (afLow(nLow2) - afLow(nLow1)) * (nRec - 1 - nLow1) / (nLow2 - nLow1)
            fResistance = afHigh(nHigh1) + (afHigh(nHigh2) - afHigh(nHigh1)) * (nRec - nHigh1) / (nHigh2 - nHigh1)
            fPrevResistance = afHigh(nHigh1) + (afHigh(nHigh2) - afHigh(nHigh1)) * (nRec - 1 - nHigh1) / (nHigh2 - nHigh1)
            bSupport = afLow(nLow2) > afLow(nLow1)
            bResistance = afHigh(nHigh2) < afHigh(nHigh1)
            If bBreak Then
                If bSupport AndAlso afClose(nRec) < fSupport * (1 - fFactor) AndAlso afClose(nRec - 1) >= fPrevSupport * (1 - fFactor) Then
                    oSignals.AddSignal(enuSignals.enuSignalsShort, nRec)
                    If bPlot Then oPlot.PlotPriceLine(nLow1, afLow(nLow1), nRec, fSupport, anColor(0), anStyle(0), anWidth(0))
                ElseIf bResistance AndAlso afClose(nRec) > fResistance * (1 + fFactor) AndAlso afClose(nRec - 1) <= fPrevResistance * (1 + fFactor) Then
                    oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)
                    If bPlot Then oPlot.PlotPriceLine(nHigh1, afHigh(nHigh1), nRec, fResistance, anColor(1), anStyle(1), anWidth(1))
                End If
            Else
                If bSupport AndAlso afLow(nRec) <= fSupport * (1 + fFactor) AndAlso afClose(nRec) > fSupport AndAlso afClose(nRec) > afClose(nRec - 1) Then
                    oSignals.AddSignal(enuSignals.enuSignalsLong, nRec)
                    If bPlot Then oPlot.PlotPriceLine(nLow1, afLow(nLow1), nRec, fSupport, anColor(0), anStyle(0), anWidth(0))
                ElseIf bResistance AndAlso afHigh(nRec) >= fResistance * (1 - fFactor) AndAlso afClose(nRec) < fResistance AndAlso afClose(nRec) < afClose(nRec - 1) Then
                    oSignals.AddSignal(enuSignals.enuSignalsShort, nRec)
                    If bPlot Then oPlot.PlotPriceLine(nHigh1, afHigh(nHigh1), nRec, fResistance, anColor(1), anStyle(1), anWidth(1))
                End If
            End If
        Next nRec
    End Sub

    ''' <summary>
    ''' Candle pattern signals (021's candle systems); nPattern selects the pattern: 1 hammer (long)
    ''' and hanging man (short), 4 doji star, 5 belt hold. The trend before a pattern is the close
    ''' before its first bar against the close four bars earlier: falling for the long form, rising
    ''' for the short form. A bar's body is close - open, its range high - low.
    ''' 1: lower shadow over twice the body, upper shadow under 0.3 of it.
    ''' 4: a long bar (body at least 0.6 of the range), then a doji (body at most 0.1 of the range)
    ''' whose body gaps beyond the long bar's close: below a falling bar (long), above a rising one
    ''' (short).
    ''' 5: a long bar that opens at its low and closes up (long) or opens at its high and closes
    ''' down (short).
    ''' The signal goes on the pattern's last bar; with bPlot a box is drawn round the pattern with
    ''' line 0.
    ''' </summary>
    Public Sub GenerateCandleSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal nPattern As Integer, ByVal afHigh() As Single, ByVal afLow() As Single,
                                     ByVal afClose() As Single, ByVal afOpen() As Single, ByVal oSignals As IOTSignals, ByVal oPlot As IOTSystemPlot, ByVal bPlot As Boolean,
                                     ByVal anColor() As Integer, ByVal anStyle() As enuLineStyle, ByVal anWidth() As Short)
        Dim nBars As Integer = If(nPattern = 4, 2, 1)
        Dim nFirst As Integer, nSignal As enuSignals
        Dim fBody As Single, fRange As Single, bFalling As Boolean, bRising As Boolean

        For nRec As Integer = Math.Max(lStartRec, nBars + 4) To lEndRec
            nFirst = nRec - nBars + 1
            bFalling = afClose(nFirst - 1) < afClose(nFirst - 5)
            bRising = afClose(nFirst - 1) > afClose(nFirst - 5)
            fBody = afClose(nFirst) - afOpen(nFirst)
            fRange = afHigh(nFirst) - afLow(nFirst)
            nSignal = enuSignals.enuSignalsNone
            Select Case nPattern
                Case 1
                    If Math.Min(afOpen(nRec), afClose(nRec)) - afLow(nRec) > 2 * Math.Abs(fBody) AndAlso afHigh(nRec) - Math.Max(afOpen(nRec), afClose(nRec)) < 0.3 * Math.Abs(fBody) Then
                        If bFalling Then
                            nSignal = enuSignals.enuSignalsLong
                        ElseIf bRising Then
                            nSignal = enuSignals.enuSignalsShort
                        End If
                    End If
                Case 4
                    If Math.Abs(fBody) >= 0.6 * fRange AndAlso fRange > 0 AndAlso Math.Abs(afClose(nRec) - afOpen(nRec)) <= 0.1 * (afHigh(nRec) - afLow(nRec)) Then
                        If bFalling AndAlso fBody < 0 AndAlso Math.Max(afOpen(nRec), afClose(nRec)) < afClose(nFirst) Then
                            nSignal = enuSignals.enuSignalsLong
                        ElseIf bRising AndAlso fBody > 0 AndAlso Math.Min(afOpen(nRec), afClose(nRec)) > afClose(nFirst) Then
                            nSignal = enuSignals.enuSignalsShort
                        End If
                    End If
                Case 5
                    If Math.Abs(fBody) >= 0.6 * fRange AndAlso fRange > 0 Then
                        If bFalling AndAlso fBody > 0 AndAlso afOpen(nRec) = afLow(nRec) Then
                            nSignal = enuSignals.enuSignalsLong
                        ElseIf bRising AndAlso fBody < 0 AndAlso afOpen(nRec) = afHigh(nRec) Then
                            nSignal = enuSignals.enuSignalsShort
                        End If
                    End If
            End Select
            If nSignal <> enuSignals.enuSignalsNone Then
                oSignals.AddSignal(nSignal, nRec)
                If bPlot Then oPlot.PlotPriceEngulfRect(nFirst, nRec, Math.Max(afHigh(nFirst), afHigh(nRec)), Math.Min(afLow(nFirst), afLow(nRec)), anColor(0), anStyle(0), anWidth(0))
            End If
        Next nRec
    End Sub

End Module
