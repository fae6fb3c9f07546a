Option Strict On
Option Explicit On

''' <summary>
''' The indicator routines that CIndicatorLib hands its price arrays to (once a native
''' VTIndi110.dll). Each routine reads lNumRec records from index lStartRec of its input arrays and
''' writes the same records of its output arrays, which the caller has sized to lStartRec + lNumRec.
''' A record whose look-back window is not yet full gets FLT_FLOOR, the library's mark for a missing
''' value (CleanData turns it into 0), and a routine that averages another series starts at that
''' series' first value. The result is 1 on success and 0 when a period is out of range.
''' </summary>
Friend Module modIndicatorRoutines

    Private Const FLT_FLOOR As Single = Single.MinValue

#Region "Helpers"

    ''' <summary>The first record from lStart to lEnd that holds a value, lEnd + 1 if none does.</summary>
    Private Function FirstValue(ByVal afData() As Single, ByVal lStart As Integer, ByVal lEnd As Integer) As Integer
        Dim i As Integer = lStart
        Do While i <= lEnd AndAlso afData(i) = FLT_FLOOR
            i += 1
        Loop
        Return i
    End Function

    Private Sub FillMissing(ByVal afOut() As Single, ByVal lStart As Integer, ByVal lEnd As Integer)
        For i As Integer = lStart To lEnd
            afOut(i) = FLT_FLOOR
        Next
    End Sub

    Private Function NewArray(ByVal lEnd As Integer) As Single()
        Dim afNew(lEnd) As Single
        Return afNew
    End Function

    Private Function Difference(ByVal fA As Single, ByVal fB As Single) As Single
        If fA = FLT_FLOOR OrElse fB = FLT_FLOOR Then Return FLT_FLOOR
        Return fA - fB
    End Function

    ''' <summary>Simple average of the last nPeriods values, from the first record that holds one.</summary>
    Private Sub SimpleAverage(ByVal afData() As Single, ByVal lStart As Integer, ByVal lEnd As Integer, ByVal nPeriods As Integer, ByVal afOut() As Single)
        Dim lFirst As Integer = FirstValue(afData, lStart, lEnd)
        Dim dSum As Double
        FillMissing(afOut, lStart, Math.Min(lEnd, lFirst + nPeriods - 2))
        For i As Integer = lFirst To lEnd
            dSum += afData(i)
            If i - nPeriods >= lFirst Then dSum -= afData(i - nPeriods)
            If i >= lFirst + nPeriods - 1 Then afOut(i) = CSng(dSum / nPeriods)
        Next
    End Sub

    ''' <summary>
    ''' Exponential average with the weight 2 / (nPeriods + 1), started with the simple average of
    ''' the first nPeriods values.
    ''' </summary>
    Private Sub ExpAverage(ByVal afData() As Single, ByVal lStart As Integer, ByVal lEnd As Integer, ByVal nPeriods As Integer, ByVal afOut() As Single)
        Dim lFirst As Integer = FirstValue(afData, lStart, lEnd)
        Dim dWeight As Double = 2.0 / (nPeriods + 1)
        Dim dAvg As Double
        FillMissing(afOut, lStart, Math.Min(lEnd, lFirst + nPeriods - 2))
        If lFirst + nPeriods - 1 > lEnd Then Exit Sub
        For i As Integer = lFirst To lFirst + nPeriods - 1
            dAvg += afData(i)
        Next
        dAvg /= nPeriods
        afOut(lFirst + nPeriods - 1) = CSng(dAvg)
        For i As Integer = lFirst + nPeriods To lEnd
            dAvg += dWeight * (afData(i) - dAvg)
            afOut(i) = CSng(dAvg)
        Next
    End Sub

    ''' <summary>Highest high and lowest low of the nPeriods bars that end at record i.</summary>
    Private Sub Extremes(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal i As Integer, ByVal nPeriods As Integer, ByRef fHighest As Single, ByRef fLowest As Single)
        fHighest = afHigh(i)
        fLowest = afLow(i)
        For j As Integer = i - nPeriods + 1 To i - 1
            fHighest = Math.Max(fHighest, afHigh(j))
            fLowest = Math.Min(fLowest, afLow(j))
        Next
    End Sub

    ''' <summary>The true range of record i: its range stretched to the close before it.</summary>
    Private Function TrueRange(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal i As Integer) As Double
        Return Math.Max(afHigh(i), afClose(i - 1)) - Math.Min(afLow(i), afClose(i - 1))
    End Function

#End Region

#Region "Averages"

    Friend Function indSimpleMovAvgCPP(ByVal afData() As Single, ByVal lPeriod As Integer, ByVal afMovAvg() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If lPeriod < 1 Then Return 0
        SimpleAverage(afData, lStartRec, lStartRec + lNumRec - 1, lPeriod, afMovAvg)
        Return 1
    End Function

    Friend Function indExpMovAvgCPP(ByVal afData() As Single, ByVal lPeriod As Integer, ByVal afExpMovAvg() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If lPeriod < 1 Then Return 0
        ExpAverage(afData, lStartRec, lStartRec + lNumRec - 1, lPeriod, afExpMovAvg)
        Return 1
    End Function

    ''' <summary>Linearly weighted average: the newest of lPeriod values weighs lPeriod, the oldest 1.</summary>
    Friend Function indWeightedMovAvgCPP(ByVal afData() As Single, ByVal lPeriod As Integer, ByVal afWeightedMovAvg() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If lPeriod < 1 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim lFirst As Integer = FirstValue(afData, lStartRec, lEnd)
        Dim dDivisor As Double = lPeriod * (lPeriod + 1) / 2.0
        FillMissing(afWeightedMovAvg, lStartRec, Math.Min(lEnd, lFirst + lPeriod - 2))
        For i As Integer = lFirst + lPeriod - 1 To lEnd
            Dim dSum As Double = 0
            For j As Integer = 0 To lPeriod - 1
                dSum += afData(i - j) * (lPeriod - j)
            Next
            afWeightedMovAvg(i) = CSng(dSum / dDivisor)
        Next
        Return 1
    End Function

    ''' <summary>MACD: the nPeriod1 less the nPeriod2 exponential average.</summary>
    Friend Function indMacdCPP(ByVal afData() As Single, ByVal nPeriod1 As Integer, ByVal nPeriod2 As Integer, ByVal afMACD() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriod1 < 1 OrElse nPeriod2 < 1 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim afFast() As Single = NewArray(lEnd), afSlow() As Single = NewArray(lEnd)
        ExpAverage(afData, lStartRec, lEnd, nPeriod1, afFast)
        ExpAverage(afData, lStartRec, lEnd, nPeriod2, afSlow)
        For i As Integer = lStartRec To lEnd
            afMACD(i) = Difference(afFast(i), afSlow(i))
        Next
        Return 1
    End Function

    ''' <summary>The exponential average taken three times over, each of nPeriods.</summary>
    Private Function TripleAverage(ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Single()
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim afOnce() As Single = NewArray(lEnd), afTwice() As Single = NewArray(lEnd), afThrice() As Single = NewArray(lEnd)
        ExpAverage(afClose, lStartRec, lEnd, nPeriods, afOnce)
        ExpAverage(afOnce, lStartRec, lEnd, nPeriods, afTwice)
        ExpAverage(afTwice, lStartRec, lEnd, nPeriods, afThrice)
        Return afThrice
    End Function

    ''' <summary>TRIX: the one-bar percent change of the triple exponential average.</summary>
    Friend Function indTrixCPP(ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal afTrix() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        Dim afAvg() As Single = TripleAverage(afClose, nPeriods, lNumRec, lStartRec)
        For i As Integer = lStartRec To lStartRec + lNumRec - 1
            If i = lStartRec OrElse afAvg(i) = FLT_FLOOR OrElse afAvg(i - 1) = FLT_FLOOR OrElse afAvg(i - 1) = 0 Then
                afTrix(i) = FLT_FLOOR
            Else
                afTrix(i) = CSng(100.0 * (afAvg(i) - afAvg(i - 1)) / afAvg(i - 1))
            End If
        Next
        Return 1
    End Function

    ''' <summary>TRIX momentum: the one-bar change of the triple exponential average, in price units.</summary>
    Friend Function indTrixMomentumCPP(ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal afTrixMomentum() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        Dim afAvg() As Single = TripleAverage(afClose, nPeriods, lNumRec, lStartRec)
        For i As Integer = lStartRec To lStartRec + lNumRec - 1
            afTrixMomentum(i) = If(i = lStartRec, FLT_FLOOR, Difference(afAvg(i), afAvg(i - 1)))
        Next
        Return 1
    End Function

#End Region

#Region "Oscillators"

    ''' <summary>Momentum: the close as a percentage of the close nPeriods bars before.</summary>
    Friend Function indMomentumCPP(ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal afMomentum() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        For i As Integer = lStartRec To lStartRec + lNumRec - 1
            If i - nPeriods < lStartRec OrElse afClose(i - nPeriods) = 0 Then
                afMomentum(i) = FLT_FLOOR
            Else
                afMomentum(i) = CSng(100.0 * afClose(i) / afClose(i - nPeriods))
            End If
        Next
        Return 1
    End Function

    ''' <summary>Rate of change: the percent change of the close over nPeriods bars.</summary>
    Friend Function indPriceRateOfChangeCPP(ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal afPriceRateOfChange() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        For i As Integer = lStartRec To lStartRec + lNumRec - 1
            If i - nPeriods < lStartRec OrElse afClose(i - nPeriods) = 0 Then
                afPriceRateOfChange(i) = FLT_FLOOR
            Else
                afPriceRateOfChange(i) = CSng(100.0 * (afClose(i) - afClose(i - nPeriods)) / afClose(i - nPeriods))
            End If
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Wilder's relative strength index: 100 - 100 / (1 + average gain / average loss), the
    ''' averages started with the simple average of the first nPeriods changes and then smoothed by
    ''' 1 / nPeriods; 100 when there is no loss.
    ''' </summary>
    Friend Function indRelStrengthIndexCPP(ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal afRelStrengthIndex() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim dGain As Double, dLoss As Double
        FillMissing(afRelStrengthIndex, lStartRec, Math.Min(lEnd, lStartRec + nPeriods - 1))
        For i As Integer = lStartRec + 1 To lEnd
            Dim dChange As Double = afClose(i) - afClose(i - 1)
            If i <= lStartRec + nPeriods Then
                dGain += Math.Max(dChange, 0) / nPeriods
                dLoss += Math.Max(-dChange, 0) / nPeriods
            Else
                dGain = (dGain * (nPeriods - 1) + Math.Max(dChange, 0)) / nPeriods
                dLoss = (dLoss * (nPeriods - 1) + Math.Max(-dChange, 0)) / nPeriods
            End If
            If i >= lStartRec + nPeriods Then
                afRelStrengthIndex(i) = If(dLoss = 0, 100.0F, CSng(100.0 - 100.0 / (1.0 + dGain / dLoss)))
            End If
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Commodity channel index of the typical price (high + low + close) / 3: its distance from its
    ''' nPeriods average over 0.015 times the mean absolute deviation; 0 without deviation.
    ''' </summary>
    Friend Function indCCICPP(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal afCCI() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim afTypical() As Single = NewArray(lEnd)
        For i As Integer = lStartRec To lEnd
            afTypical(i) = (afHigh(i) + afLow(i) + afClose(i)) / 3.0F
        Next
        ChannelIndex(afTypical, nPeriods, afCCI, lStartRec, lEnd)
        Return 1
    End Function

    ''' <summary>
    ''' The commodity channel index as the product's own systems use it (NSP-31): the same measure
    ''' taken on the close alone instead of the typical price.
    ''' </summary>
    Friend Function indCCIDalrizaCPP(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal afCCI() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        ChannelIndex(afClose, nPeriods, afCCI, lStartRec, lStartRec + lNumRec - 1)
        Return 1
    End Function

    Private Sub ChannelIndex(ByVal afPrice() As Single, ByVal nPeriods As Integer, ByVal afCCI() As Single, ByVal lStart As Integer, ByVal lEnd As Integer)
        Dim afAverage() As Single = NewArray(lEnd)
        SimpleAverage(afPrice, lStart, lEnd, nPeriods, afAverage)
        FillMissing(afCCI, lStart, Math.Min(lEnd, lStart + nPeriods - 2))
        For i As Integer = lStart + nPeriods - 1 To lEnd
            Dim dDeviation As Double = 0
            For j As Integer = i - nPeriods + 1 To i
                dDeviation += Math.Abs(afPrice(j) - afAverage(i))
            Next
            dDeviation /= nPeriods
            afCCI(i) = If(dDeviation = 0, 0.0F, CSng((afPrice(i) - afAverage(i)) / (0.015 * dDeviation)))
        Next
    End Sub

    ''' <summary>
    ''' Stochastic: the fast %K, 100 * (close - lowest low) / (highest high - lowest low) over
    ''' nKPeriods, slowed by a simple average of nKSlowingPeriods; %D is the simple average of %K
    ''' over nDPeriods. A bar range of 0 gives 50.
    ''' </summary>
    Friend Function indStochasticCPP(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nKPeriods As Integer, ByVal nKSlowingPeriods As Integer, ByVal nDPeriods As Integer, ByVal afPercK() As Single, ByVal afPercD() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nKPeriods < 1 OrElse nKSlowingPeriods < 1 OrElse nDPeriods < 1 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim afFastK() As Single = NewArray(lEnd)
        Dim fHighest As Single, fLowest As Single
        FillMissing(afFastK, lStartRec, Math.Min(lEnd, lStartRec + nKPeriods - 2))
        For i As Integer = lStartRec + nKPeriods - 1 To lEnd
            Extremes(afHigh, afLow, i, nKPeriods, fHighest, fLowest)
            afFastK(i) = If(fHighest = fLowest, 50.0F, CSng(100.0 * (afClose(i) - fLowest) / (fHighest - fLowest)))
        Next
        SimpleAverage(afFastK, lStartRec, lEnd, nKSlowingPeriods, afPercK)
        SimpleAverage(afPercK, lStartRec, lEnd, nDPeriods, afPercD)
        Return 1
    End Function

    ''' <summary>
    ''' Williams' %R before the caller turns its sign: 100 * (highest high - close) / (highest high -
    ''' lowest low) over nPeriods. The caller negates every record, so a record without a full
    ''' window is written as -FLT_FLOOR.
    ''' </summary>
    Friend Function indWILLRCPP(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal afExpMovAvg() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        Dim fHighest As Single, fLowest As Single
        For i As Integer = lStartRec To lStartRec + lNumRec - 1
            If i < lStartRec + nPeriods - 1 Then
                afExpMovAvg(i) = -FLT_FLOOR
            Else
                Extremes(afHigh, afLow, i, nPeriods, fHighest, fLowest)
                afExpMovAvg(i) = If(fHighest = fLowest, 50.0F, CSng(100.0 * (fHighest - afClose(i)) / (fHighest - fLowest)))
            End If
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Money flow index: 100 - 100 / (1 + positive flow / negative flow), the flows being the sums
    ''' over nPeriods bars of typical price times volume on bars whose typical price rose or fell.
    ''' </summary>
    Friend Function indMoneyFlowIndexCPP(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal nPeriods As Integer, ByVal afMOneyFlowIndex() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        FillMissing(afMOneyFlowIndex, lStartRec, Math.Min(lEnd, lStartRec + nPeriods - 1))
        For i As Integer = lStartRec + nPeriods To lEnd
            Dim dPositive As Double = 0, dNegative As Double = 0
            For j As Integer = i - nPeriods + 1 To i
                Dim dTypical As Double = (CDbl(afHigh(j)) + afLow(j) + afClose(j)) / 3.0
                Dim dTypicalBefore As Double = (CDbl(afHigh(j - 1)) + afLow(j - 1) + afClose(j - 1)) / 3.0
                If dTypical > dTypicalBefore Then
                    dPositive += dTypical * afVolume(j)
                ElseIf dTypical < dTypicalBefore Then
                    dNegative += dTypical * afVolume(j)
                End If
            Next
            afMOneyFlowIndex(i) = If(dNegative = 0, 100.0F, CSng(100.0 - 100.0 / (1.0 + dPositive / dNegative)))
        Next
        Return 1
    End Function

    ''' <summary>Volume oscillator: the nPeriods1 less the nPeriods2 simple average of the volume.</summary>
    Friend Function indVolOscCPP(ByVal afVolume() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByVal afVolOsc() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods1 < 1 OrElse nPeriods2 < 1 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim afShort() As Single = NewArray(lEnd), afLong() As Single = NewArray(lEnd)
        SimpleAverage(afVolume, lStartRec, lEnd, nPeriods1, afShort)
        SimpleAverage(afVolume, lStartRec, lEnd, nPeriods2, afLong)
        For i As Integer = lStartRec To lEnd
            afVolOsc(i) = Difference(afShort(i), afLong(i))
        Next
        Return 1
    End Function

    ''' <summary>Bull power: the high less the exponential average handed in.</summary>
    Friend Function indBullPowerCPP(ByVal afHigh() As Single, ByVal afExpMovAvg() As Single, ByVal afBullPower() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        For i As Integer = lStartRec To lStartRec + lNumRec - 1
            afBullPower(i) = Difference(afHigh(i), afExpMovAvg(i))
        Next
        Return 1
    End Function

    ''' <summary>Bear power: the low less the exponential average handed in.</summary>
    Friend Function indBearPowerCPP(ByVal afLow() As Single, ByVal afExpMovAvg() As Single, ByVal afBearPower() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        For i As Integer = lStartRec To lStartRec + lNumRec - 1
            afBearPower(i) = Difference(afLow(i), afExpMovAvg(i))
        Next
        Return 1
    End Function

#End Region

#Region "Trend"

    ''' <summary>
    ''' Wilder's directional movement. The true range and the plus and minus movements are summed
    ''' over the first nPeriods bars after the first and then smoothed by 1 / nPeriods; +DI and -DI
    ''' are the smoothed movements as percentages of the smoothed range. ADX starts as the average
    ''' of the first nPeriods values of DX = 100 * |+DI - -DI| / (+DI + -DI) and is smoothed the
    ''' same way; ADXR is the average of ADX and ADX nPeriods - 1 bars before.
    ''' </summary>
    Friend Function indADXCPP(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal afAccumDist() As Single, ByVal afPlusDIp() As Single, ByVal afMinusDIp() As Single, ByVal afADXR() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim dRange As Double, dPlus As Double, dMinus As Double, dADX As Double
        FillMissing(afAccumDist, lStartRec, lEnd)
        FillMissing(afPlusDIp, lStartRec, lEnd)
        FillMissing(afMinusDIp, lStartRec, lEnd)
        FillMissing(afADXR, lStartRec, lEnd)
        For i As Integer = lStartRec + 1 To lEnd
            Dim dUp As Double = afHigh(i) - afHigh(i - 1)
            Dim dDown As Double = afLow(i - 1) - afLow(i)
            Dim dPlusMove As Double = If(dUp > dDown AndAlso dUp > 0, dUp, 0)
            Dim dMinusMove As Double = If(dDown > dUp AndAlso dDown > 0, dDown, 0)
            If i <= lStartRec + nPeriods Then
                dRange += TrueRange(afHigh, afLow, afClose, i)
                dPlus += dPlusMove
                dMinus += dMinusMove
            Else
                dRange += TrueRange(afHigh, afLow, afClose, i) - dRange / nPeriods
                dPlus += dPlusMove - dPlus / nPeriods
                dMinus += dMinusMove - dMinus / nPeriods
            End If
            If i < lStartRec + nPeriods Then Continue For

            Dim dPlusDI As Double = If(dRange = 0, 0, 100.0 * dPlus / dRange)
            Dim dMinusDI As Double = If(dRange = 0, 0, 100.0 * dMinus / dRange)
            Dim dDX As Double = If(dPlusDI + dMinusDI = 0, 0, 100.0 * Math.Abs(dPlusDI - dMinusDI) / (dPlusDI + dMinusDI))
            afPlusDIp(i) = CSng(dPlusDI)
            afMinusDIp(i) = CSng(dMinusDI)
            If i < lStartRec + 2 * nPeriods - 1 Then
                dADX += dDX / nPeriods
            ElseIf i = lStartRec + 2 * nPeriods - 1 Then
                dADX += dDX / nPeriods
                afAccumDist(i) = CSng(dADX)
            Else
                dADX = (dADX * (nPeriods - 1) + dDX) / nPeriods
                afAccumDist(i) = CSng(dADX)
            End If
            If i - (nPeriods - 1) >= lStartRec + 2 * nPeriods - 1 Then
                afADXR(i) = (afAccumDist(i) + afAccumDist(i - (nPeriods - 1))) / 2.0F
            End If
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Standard error of the least-squares line through the last nPeriods values:
    ''' sqrt(sum of squared residuals / (nPeriods - 2)); 0 for fewer than 3 periods.
    ''' </summary>
    Friend Function indStdErrRegCPP(ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal afStdErrReg() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        FillMissing(afStdErrReg, lStartRec, Math.Min(lEnd, lStartRec + nPeriods - 2))
        For i As Integer = lStartRec + nPeriods - 1 To lEnd
            If nPeriods < 3 Then
                afStdErrReg(i) = 0
                Continue For
            End If
            Dim dSumX As Double = 0, dSumY As Double = 0, dSumXY As Double = 0, dSumXX As Double = 0
            For x As Integer = 0 To nPeriods - 1
                Dim dY As Double = afClose(i - nPeriods + 1 + x)
                dSumX += x : dSumY += dY : dSumXY += x * dY : dSumXX += CDbl(x) * x
            Next
            Dim dSlope As Double = (nPeriods * dSumXY - dSumX * dSumY) / (nPeriods * dSumXX - dSumX * dSumX)
            Dim dIntercept As Double = (dSumY - dSlope * dSumX) / nPeriods
            Dim dResiduals As Double = 0
            For x As Integer = 0 To nPeriods - 1
                Dim dResidual As Double = afClose(i - nPeriods + 1 + x) - (dIntercept + dSlope * x)
                dResiduals += dResidual * dResidual
            Next
            afStdErrReg(i) = CSng(Math.Sqrt(dResiduals / (nPeriods - 2)))
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Zigzag of a high and a low series whose swings must reverse by at least fScalePercent percent
    ''' of the series' whole range (highest high - lowest low). A peak is the highest high between two
    ''' valleys and becomes known on the bar whose low lies that far below it; valleys the other way
    ''' round. anPeaks and anValleys get, for each bar, the record of the latest peak or valley known
    ''' at that bar, -1 before the first.
    ''' </summary>
    Friend Function indZigZagOldCPP(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal fScalePercent As Single, ByVal anPeaks() As Integer, ByVal anValleys() As Integer, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        If fScalePercent <= 0 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim lFirst As Integer = Math.Max(FirstValue(afHigh, lStartRec, lEnd), FirstValue(afLow, lStartRec, lEnd))
        For i As Integer = lStartRec To Math.Min(lEnd, lFirst - 1)
            anPeaks(i) = -1
            anValleys(i) = -1
        Next
        If lFirst > lEnd Then Return 1
        Dim fHighest As Single = afHigh(lFirst), fLowest As Single = afLow(lFirst)
        For i As Integer = lFirst To lEnd
            fHighest = Math.Max(fHighest, afHigh(i))
            fLowest = Math.Min(fLowest, afLow(i))
        Next
        Dim fReversal As Single = (fHighest - fLowest) * fScalePercent / 100.0F
        ' nDirection: 1 after a valley (a peak is sought), -1 after a peak, 0 before the first pivot.
        Dim nDirection As Integer = 0
        Dim nHigh As Integer = lFirst, nLow As Integer = lFirst
        Dim nPeak As Integer = -1, nValley As Integer = -1
        For i As Integer = lFirst To lEnd
            If afHigh(i) > afHigh(nHigh) Then nHigh = i
            If afLow(i) < afLow(nLow) Then nLow = i
            If fReversal > 0 AndAlso nDirection >= 0 AndAlso afHigh(nHigh) - afLow(i) >= fReversal AndAlso nHigh < i Then
                nPeak = nHigh
                nDirection = -1
                nLow = nHigh + 1
                For j As Integer = nHigh + 1 To i
                    If afLow(j) < afLow(nLow) Then nLow = j
                Next
            ElseIf fReversal > 0 AndAlso nDirection <= 0 AndAlso afHigh(i) - afLow(nLow) >= fReversal AndAlso nLow < i Then
                nValley = nLow
                nDirection = 1
                nHigh = nLow + 1
                For j As Integer = nLow + 1 To i
                    If afHigh(j) > afHigh(nHigh) Then nHigh = j
                Next
            End If
            anPeaks(i) = nPeak
            anValleys(i) = nValley
        Next
        Return 1
    End Function

#End Region

#Region "Accumulation"

    ''' <summary>
    ''' Accumulation/distribution line: the running sum of volume times the close location value
    ''' ((close - low) - (high - close)) / (high - low), 0 for a bar without range.
    ''' </summary>
    Friend Function indAccumDistCPP(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afAccumDist() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        Dim dSum As Double
        For i As Integer = lStartRec To lStartRec + lNumRec - 1
            Dim dRange As Double = afHigh(i) - afLow(i)
            If dRange <> 0 Then dSum += afVolume(i) * ((afClose(i) - afLow(i)) - (afHigh(i) - afClose(i))) / dRange
            afAccumDist(i) = CSng(dSum)
        Next
        Return 1
    End Function

    ''' <summary>Chaikin oscillator: the 3-bar less the 10-bar exponential average of the accumulation/distribution line.</summary>
    Friend Function indChaikinOscCPP(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afChaikinOsc() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim afAD() As Single = NewArray(lEnd), afFast() As Single = NewArray(lEnd), afSlow() As Single = NewArray(lEnd)
        indAccumDistCPP(afHigh, afLow, afClose, afVolume, afAD, lNumRec, lStartRec)
        ExpAverage(afAD, lStartRec, lEnd, 3, afFast)
        ExpAverage(afAD, lStartRec, lEnd, 10, afSlow)
        For i As Integer = lStartRec To lEnd
            afChaikinOsc(i) = Difference(afFast(i), afSlow(i))
        Next
        Return 1
    End Function

    ''' <summary>On-balance volume: the running sum of the volume of up closes less that of down closes, 0 on the first bar.</summary>
    Friend Function indOnBalanceVolCPP(ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afOnBalanceVol() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        Dim dSum As Double
        For i As Integer = lStartRec To lStartRec + lNumRec - 1
            If i > lStartRec Then
                If afClose(i) > afClose(i - 1) Then
                    dSum += afVolume(i)
                ElseIf afClose(i) < afClose(i - 1) Then
                    dSum -= afVolume(i)
                End If
            End If
            afOnBalanceVol(i) = CSng(dSum)
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Volume index started at 1000: on a bar whose volume falls (bPositive False) or rises (True)
    ''' against the bar before, the index moves by the close's percent change; otherwise it holds.
    ''' </summary>
    Private Function VolumeIndex(ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afIndex() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer, ByVal bPositive As Boolean) As Integer
        Dim dIndex As Double = 1000
        For i As Integer = lStartRec To lStartRec + lNumRec - 1
            If i > lStartRec AndAlso afClose(i - 1) <> 0 AndAlso
               If(bPositive, afVolume(i) > afVolume(i - 1), afVolume(i) < afVolume(i - 1)) Then
                dIndex *= afClose(i) / afClose(i - 1)
            End If
            afIndex(i) = CSng(dIndex)
        Next
        Return 1
    End Function

    Friend Function indNegVolIndexCPP(ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afNegVolIndex() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        Return VolumeIndex(afClose, afVolume, afNegVolIndex, lNumRec, lStartRec, False)
    End Function

    Friend Function indPosVolIndexCPP(ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afPosVolIndex() As Single, ByVal lNumRec As Integer, ByVal lStartRec As Integer) As Integer
        Return VolumeIndex(afClose, afVolume, afPosVolIndex, lNumRec, lStartRec, True)
    End Function

#End Region

#Region "Volume"

    ''' <summary>
    ''' Volume accumulation over nPeriods bars: the sum of each bar's volume weighted by where the
    ''' close lies in the bar, ((close - low) - (high - close)) / (high - low) for nType 0 and
    ''' (close - open) / (high - low) for any other nType; 0 for a bar without range.
    ''' </summary>
    Friend Function indVolAccumulationCPP(ByVal afOpen() As Single, ByVal afClose() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afVolume() As Single, ByVal nPeriods As Integer, ByVal afVolAccumulation() As Single, ByVal lNumRec As Integer, ByVal nType As Integer, ByVal lStartRec As Integer) As Integer
        If nPeriods < 1 Then Return 0
        Dim lEnd As Integer = lStartRec + lNumRec - 1
        Dim afBar() As Single = NewArray(lEnd)
        For i As Integer = lStartRec To lEnd
            Dim dRange As Double = afHigh(i) - afLow(i)
            If dRange <> 0 Then
                If nType = 0 Then
                    afBar(i) = CSng(afVolume(i) * ((afClose(i) - afLow(i)) - (afHigh(i) - afClose(i))) / dRange)
                Else
                    afBar(i) = CSng(afVolume(i) * (afClose(i) - afOpen(i)) / dRange)
                End If
            End If
        Next
        SimpleAverage(afBar, lStartRec, lEnd, nPeriods, afVolAccumulation)
        For i As Integer = lStartRec + nPeriods - 1 To lEnd
            afVolAccumulation(i) *= nPeriods
        Next
        Return 1
    End Function

#End Region

End Module
