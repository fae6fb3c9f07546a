' Implements the averaging, envelope, lowest-low and volume indicators of the indicator class.
' Each takes a start record and a record count, and sizes its output so that it ends at index
' start + count - 1. Some compute in managed loops. Others check the range and pass the arrays to
' the matching CPP routine, which takes the count before the start. Composite indicators build on
' the others: the commodity selection index chains true range, simple average and ADX; the
' adaptive average uses the moving sum; the envelopes use simple or exponential averages. Each
' returns False on rejected input, a failed helper or a caught exception.
Option Explicit On

Imports ZenveLor
Imports ZenveLor.CExternalLib
Imports ZenveLor.modOTError
Imports ZenveLor.modOTMarshalHelpers
Imports ZenveLor.modOTOptions
Imports System.Runtime.InteropServices

Partial Public Class CIndicatorLib
    Inherits ZenveLor.CIndicatorLibBase



    ''' <summary>
    ''' Multiplies ADX by ATR and scales the product by the price factor over the square root of the
    ''' margin, divided by 150 plus commission, times 100. Worked case: ADX 25, ATR 2, price factor
    ''' 50, margin 2500 (root 50) and commission 0 give 25 * 2 * (50 / 50 / 150) * 100 = 33.33.
    ''' </summary>
    Public Overrides Function indCommoditySelectionIndex(nStartRec As Integer, nNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, dMargin As Double, dPriceFactor As Double, nPeriods As Integer, fCommission As Single, ByRef afCommSelIndex() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim f_Margin As Single
        Dim f_PriceFactor As Single
        Dim nIndex As Integer
        Dim fADX() As Single
        Dim fDIPlus() As Single
        Dim fDIMinus() As Single
        Dim fTrueRange() As Single
        Dim fATR() As Single
        Dim bReturn As Boolean

        Try
            f_Margin = CSng(dMargin)
            f_PriceFactor = CSng(dPriceFactor)

            ' A zero margin makes the square-root divisor zero, and 150 + commission is the other
            ' divisor, so both are rejected here. A zero price factor would make every value zero.
            If f_Margin = 0 Then GoTo ErrExit
            If f_PriceFactor = 0 Then GoTo ErrExit
            If 150 + fCommission <= 0 Then GoTo ErrExit

            If nNumRec <= 0 Then GoTo ErrExit
            ' nPeriods must be at least 1 and no greater than the last index; with start 0 and
            ' count 20, the largest accepted period is 19.
            If nPeriods > ((nStartRec + nNumRec) - 1) Or nPeriods <= 0 Then GoTo ErrExit

            ' The true range is averaged with a simple moving average to give the ATR; indADX then
            ' writes its ADXR over the true range, which is no longer needed.
            bReturn = indTrueRange(nStartRec, nNumRec, afHigh, afLow, afClose, fTrueRange)
            ' No result has been assigned yet, so this jump and the two like it return the Boolean
            ' default of False.
            If bReturn = False Then GoTo ErrExit

            ' To determine the ATR, we are going to use a simple moving average.
            bReturn = indSimpleMovAvg(nStartRec, nNumRec, fTrueRange, nPeriods, fATR)
            If bReturn = False Then GoTo ErrExit

            ' The same nPeriods drives both the ADX and the ATR average.
            bReturn = indADX(nStartRec, nNumRec, afHigh, afLow, afClose, nPeriods, fADX, fTrueRange, fDIPlus, fDIMinus)
            If bReturn = False Then GoTo ErrExit

            ' A plain ReDim gives a fresh zeroed array, and the loop below then writes every index
            ' from 0 to start + count - 1.
            ReDim afCommSelIndex(nStartRec + nNumRec - 1)

            For nIndex = 0 To (nStartRec + nNumRec - 1)
                If nIndex < nStartRec Then
                    ' For values outside the update region, set them to the floor.
                    afCommSelIndex(nIndex) = FLT_FLOOR
                Else
                    ' For values inside the update region, compute the CSI value.
                    afCommSelIndex(nIndex) = fADX(nIndex) * fATR(nIndex) * (f_PriceFactor / CSng(Math.Sqrt(f_Margin)) / (150 + fCommission)) * 100
                End If
            Next

            'Success
            indCommoditySelectionIndex = bReturn

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            ' The When filter decides whether this handler runs. When it does, the error is logged
            ' with its stack trace and sThisProcedure appended. Control then falls through to
            ' ErrExit with the result unchanged, which is False if no assignment happened before
            ' the exception.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

' Every early jump, including those out of the Try block, lands here; the function returns
' whatever its result variable holds.
ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Computes an exponential moving average with indExpMovAvgCPP, after the period and input
    ''' length checks below.
    ''' </summary>
    Public Overrides Function indExpMovAvg(lStartRec As Integer, lNumRec As Integer, ByRef afData() As Single, nPeriods As Integer, ByRef afExpMovAvg() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty

        Try
            If lNumRec <= 0 Then GoTo ErrExit
            If nPeriods > ((lStartRec + lNumRec) - 1) Or nPeriods <= 0 Then GoTo ErrExit
            ' The routine reads the input from lStartRec with lNumRec as the count. The
            ' input must therefore reach index lStartRec + lNumRec - 1, and the output is sized to
            ' match next.
            If lStartRec + lNumRec > afData.Length Then GoTo ErrExit

            ' ReDim Preserve keeps the caller's existing entries up to the new last index instead
            ' of clearing them.
            ReDim Preserve afExpMovAvg(lStartRec + lNumRec - 1)

            ' The arguments go in the order data, period, output, count, start, and the routine's
            ' Boolean becomes the result.
            indExpMovAvg = indExpMovAvgCPP(afData, nPeriods, afExpMovAvg, lNumRec, lStartRec)
            If indExpMovAvg = False Then GoTo ErrExit

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Computes a rolling minimum of afLow over nPeriods records ending at each index. The first
    ''' min(nPeriods, nNumRec) outputs hold the minimum so far rather than a full window.
    ''' </summary>
    Public Overrides Function indLowestLow(nStartRec As Integer, nNumRec As Integer, ByRef afLow() As Single, nPeriods As Integer, ByRef afLowestLow() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim fLowest As Single
        Dim nIndex2 As Integer
        Dim nEndIndex As Integer
        Dim nEndUpdate As Integer
        Dim nClampedPeriods As Integer

        Try
            ' Clamp the actual number of periods to work with in the initial loop population and window prolog.
            nClampedPeriods = Math.Min(nPeriods, nNumRec)

            If (nNumRec <= 0) Or (nPeriods < 1) Or (nStartRec < 0) Then GoTo ErrExit

            ' If things look reasonable, redimension the result array.
            ReDim Preserve afLowestLow(nStartRec + nNumRec - 1)

            ' Loop through the initial period to populate the buffer.
            fLowest = afLow(nStartRec)
            For nEndIndex = nStartRec To nStartRec + nClampedPeriods - 1
                If afLow(nEndIndex) < fLowest Then fLowest = afLow(nEndIndex)
                afLowestLow(nEndIndex) = fLowest
            Next

            ' Roll the buffer the rest of the array.
            nEndUpdate = nStartRec + nNumRec - 1
            ' The window at nEndIndex spans nEndIndex - nPeriods + 1 through nEndIndex. Trace with
            ' lows 5, 3, 4, 6, nPeriods 2 and start 0: the prolog writes 5 and 3. At index 2 the
            ' departing 5 is not the lowest and 4 is not lower, giving 3. At index 3 the departing
            ' 3 equals the lowest, the rescan gives 4, and 6 does not lower it, giving 4.
            For nEndIndex = (nStartRec + nPeriods) To nEndUpdate
                ' The equality test also fires on a tie, so another copy of the minimum still
                ' inside the window is found again by the rescan. The rescan skips the incoming
                ' value, which is checked just after.
                If afLow(nEndIndex - nPeriods) = fLowest Then
                    ' If the lowest just left the window, search for a new lowest.
                    fLowest = afLow(nEndIndex - nPeriods + 1)
                    For nIndex2 = (nEndIndex - nPeriods + 2) To (nEndIndex - 1)
                        If afLow(nIndex2) < fLowest Then fLowest = afLow(nIndex2)
                    Next
                End If
                ' Otherwise just track the incoming value.
                If afLow(nEndIndex) < fLowest Then fLowest = afLow(nEndIndex)
                afLowestLow(nEndIndex) = fLowest
            Next

            indLowestLow = True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Computes MACD from two periods with indMacdCPP. Each period must be at least 1 and no
    ''' greater than the last index, as in indExpMovAvg.
    ''' </summary>
    Public Overrides Function indMACD(lStartRec As Integer, lNumRec As Integer, ByRef afData() As Single, nPeriod1 As Integer, nPeriod2 As Integer, ByRef afMACD() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim lRetCode As Integer

        Try
            If lNumRec <= 0 Then GoTo ErrExit
            If nPeriod1 > ((lStartRec + lNumRec) - 1) Or nPeriod1 <= 0 Then GoTo ErrExit
            If nPeriod2 > ((lStartRec + lNumRec) - 1) Or nPeriod2 <= 0 Then GoTo ErrExit

            ReDim Preserve afMACD(lStartRec + lNumRec - 1)

            lRetCode = indMacdCPP(afData, nPeriod1, nPeriod2, afMACD, lNumRec, lStartRec)
            ' The routine signals success with any nonzero code.
            indMACD = (lRetCode <> 0)
            If indMACD = False Then GoTo ErrExit

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Computes momentum with indMomentumCPP, using the same period rule and the same convention
    ''' that a nonzero integer code means success.
    ''' </summary>
    Public Overrides Function indMomentum(lStartRec As Integer, lNumRec As Integer, ByRef afClose() As Single, nPeriods As Integer, ByRef afMomentum() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim lRetCode As Integer

        Try
            If lNumRec <= 0 Then GoTo ErrExit
            If nPeriods > ((lStartRec + lNumRec) - 1) Or nPeriods <= 0 Then GoTo ErrExit

            ReDim Preserve afMomentum(lStartRec + lNumRec - 1)

            lRetCode = indMomentumCPP(afClose, nPeriods, afMomentum, lNumRec, lStartRec)
            indMomentum = (lRetCode <> 0)
            If indMomentum = False Then GoTo ErrExit

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Computes the money flow index with indMoneyFlowIndexCPP. Comparing its Boolean to False
    ''' leaves that value unchanged as the result.
    ''' </summary>
    Public Overrides Function indMoneyFlowIndex(lStartRec As Integer, lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, nPeriods As Integer, ByRef afMoneyFlow() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim bRetCode As Boolean

        Try
            If lNumRec <= 0 Then GoTo ErrExit
            If nPeriods > ((lStartRec + lNumRec) - 1) Or nPeriods <= 0 Then GoTo ErrExit

            ReDim Preserve afMoneyFlow(lStartRec + lNumRec - 1)

            bRetCode = indMoneyFlowIndexCPP(afHigh, afLow, afClose, afVolume, nPeriods, afMoneyFlow, lNumRec, lStartRec)
            indMoneyFlowIndex = (bRetCode <> False)
            If indMoneyFlowIndex = False Then GoTo ErrExit

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Computes an adaptive moving average. Its smoothing constant slides between the fast and slow
    ''' EMA constants according to an efficiency ratio over nEffPeriods. The volatility term comes
    ''' from indMovingSum over the absolute price changes.
    ''' </summary>
    Public Overrides Function indMovingAverageAdaptive(nStartRec As Integer, nNumRec As Integer, ByRef afPrice() As Single, nFastPeriods As Integer, nSlowPeriods As Integer, nEffPeriods As Integer, ByRef afMovAvgAdapt() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim fMAMultiplier As Single
        Dim fEfficiencyRatio As Single
        Dim fFastSC As Single
        Dim fSlowSC As Single
        Dim nIndex As Integer
        Dim afMASum() As Single
        Dim afChangeSum() As Single
        Dim bReturn As Boolean

        Try
            If nNumRec <= 0 Then GoTo ErrExit
            If nFastPeriods < 1 Then GoTo ErrExit
            If nSlowPeriods < 1 Then GoTo ErrExit

            ReDim afMASum(nStartRec + nNumRec - 1)
            ReDim afChangeSum(nStartRec + nNumRec - 1)

            ' Calculate the period to period change in afPrice, put in afChangeSum
            For nIndex = nStartRec + 1 To (nStartRec + nNumRec - 1)
                afChangeSum(nIndex) = CSng(Math.Abs(afPrice(nIndex) - afPrice(nIndex - 1)))
            Next

            ' Sum the change in price over the lookback period; afMASum will hold the summation values.
            bReturn = indMovingSum(nStartRec, nNumRec, afChangeSum, nEffPeriods, afMASum)
            If bReturn = False Then GoTo ErrExit

            ' Example: fast 2 gives 2 / 3 = 0.667, and slow 30 gives 2 / 31 = 0.0645.
            fFastSC = 2 / (nFastPeriods + 1) ' Computing the SC for the fastest EMA.
            fSlowSC = 2 / (nSlowPeriods + 1) ' Computing the SC for the slowest EMA.

            ReDim Preserve afMovAvgAdapt(nStartRec + nNumRec - 1)

            ' Assign garbage output area with floor.  Other indicators may get confused otherwise.
            For nIndex = nStartRec To (nStartRec + nEffPeriods - 1)
                afMovAvgAdapt(nIndex) = FLT_FLOOR
            Next

            ' The last warm-up slot is overwritten with the raw price, which seeds the recursion
            ' below.
            afMovAvgAdapt((nStartRec + nEffPeriods - 1)) = afPrice((nStartRec + nEffPeriods - 1))

            For nIndex = (nStartRec + nEffPeriods) To (nStartRec + nNumRec - 1)
                If (afMASum(nIndex) <> 0) Then
                    ' This is the net move over nEffPeriods divided by the summed absolute steps
                    ' covering the same span. It is at most 1, since the net move cannot exceed
                    ' the steps it spans, and near 0 when the price chops back and forth.
                    fEfficiencyRatio = Math.Abs(afPrice(nIndex) - afPrice(nIndex - nEffPeriods)) / afMASum(nIndex)
                Else
                    ' A zero sum means a flat window, so the ratio becomes 0 and the slow constant
                    ' applies. At index 0 the ratio keeps its previous value.
                    If (nIndex > 0) Then
                        fEfficiencyRatio = 0
                    End If
                End If
                ' Worked values with fast 2 and slow 30: ratio 1 gives 0.667² = 0.444; ratio 0.5
                ' gives 0.3656² = 0.134; ratio 0 gives 0.0645² = 0.0042.
                fMAMultiplier = (fEfficiencyRatio * (fFastSC - fSlowSC) + fSlowSC)
                fMAMultiplier = fMAMultiplier * fMAMultiplier ' Squared.
                ' Each value moves from the previous one by the multiplier times the gap to the
                ' price; previous 100, price 110 and multiplier 0.134 give 101.34.
                afMovAvgAdapt(nIndex) = afMovAvgAdapt(nIndex - 1) + fMAMultiplier * (afPrice(nIndex) - afMovAvgAdapt(nIndex - 1))
            Next

            indMovingAverageAdaptive = True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Builds upper and lower envelopes from simple moving averages of high and low. The averages
    ''' are scaled by the percentages and shifted by nOffset, with FLT_FLOOR wherever the shifted
    ''' source has no full window.
    ''' </summary>
    Public Overrides Function indMovingAverageEnvelope(nStartRec As Integer, nNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, nMAPeriods As Integer, nOffset As Integer, fPctAbove As Single, fPctBelow As Single, ByRef afEnvHigh() As Single, ByRef afEnvLow() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim bReturn As Boolean
        Dim fEnvHighMult As Single
        Dim fEnvLowMult As Single
        Dim afTempUpper() As Single
        Dim afTempLower() As Single
        Dim nIndex As Integer

        Try
            ' Percentages become multipliers; 5 above and 5 below give 1.05 and 0.95.
            fEnvHighMult = CSng(1 + fPctAbove / 100)
            fEnvLowMult = CSng(1 - fPctBelow / 100)

            ' Only an offset greater than the record count is rejected, so negative offsets pass
            ' and shift the other way.
            If nOffset > nNumRec Then
                indMovingAverageEnvelope = False
                GoTo ErrExit
            End If

            If nMAPeriods < 1 Then
                indMovingAverageEnvelope = False
                GoTo ErrExit
            End If

            bReturn = indSimpleMovAvg(nStartRec, nNumRec, afHigh, nMAPeriods, afTempUpper)
            If bReturn = False Then GoTo ErrExit
            bReturn = indSimpleMovAvg(nStartRec, nNumRec, afLow, nMAPeriods, afTempLower)
            If bReturn = False Then GoTo ErrExit

            ' Multiply moving averages by constants to get UpperEnvelope and LowerEnvelope arrays
            For nIndex = nStartRec + nMAPeriods - 1 To nStartRec + nNumRec - 1
                afTempUpper(nIndex) = afTempUpper(nIndex) * fEnvHighMult
                afTempLower(nIndex) = afTempLower(nIndex) * fEnvLowMult
            Next

            ' Position the envelopes properly, according to offset specified by nOffset
            ReDim afEnvLow(nStartRec + nNumRec - 1)
            ReDim afEnvHigh(nStartRec + nNumRec - 1)

            ' Find the starting record for the real data, based on offset.
            For nIndex = nStartRec To (nStartRec + nNumRec - 1)
                ' Output index i takes source i - nOffset. With start 0, count 10, MA 3 and offset
                ' 2, valid sources are 2 through 9, so indices 0 to 3 are floored and 4 to 9 take
                ' sources 2 to 7.
                If (nIndex - nOffset > (nStartRec + nNumRec - 1)) Or (nIndex - nOffset < (nStartRec + nMAPeriods - 1)) Then
                    ' Assign floor so nothing is plotted.
                    afEnvHigh(nIndex) = FLT_FLOOR
                    afEnvLow(nIndex) = FLT_FLOOR
                Else
                    afEnvHigh(nIndex) = afTempUpper(nIndex - nOffset)
                    afEnvLow(nIndex) = afTempLower(nIndex - nOffset)
                End If
            Next

            ' bReturn is True here, since both averages succeeded.
            indMovingAverageEnvelope = bReturn

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Keeps a running sum over nPeriods records. Before the first full window, each entry is a
    ''' partial sum of the records so far. An FLT_FLOOR input is replaced by an estimate from the
    ''' average so far.
    ''' </summary>
    Public Overrides Function indMovingSum(nStartRec As Integer, nNumRec As Integer, ByRef afData() As Single, nPeriods As Integer, ByRef afMovingSum() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim nIndex As Integer
        Dim fSum As Single

        Try
            If nNumRec <= 0 Then GoTo ErrExit

            ' A window longer than the number of records is rejected.
            If nPeriods > nNumRec Then GoTo ErrExit
            ReDim Preserve afMovingSum(nStartRec + nNumRec - 1)

            For nIndex = nStartRec To (nStartRec + nNumRec - 1)
                If nIndex >= (nStartRec + nPeriods) Then
                    If afData(nIndex - nPeriods) <> FLT_FLOOR Then
                        fSum = fSum - afData(nIndex - nPeriods)
                    ElseIf nPeriods > 1 Then
                        ' A floored departing element never contributed a real value, so its
                        ' estimated share is taken as the sum recorded at its index divided by
                        ' nPeriods.
                        fSum = fSum - afMovingSum(nIndex - nPeriods) / nPeriods
                    End If
                End If
                ' Example with nPeriods 3 and data 1, 2, FLOOR, 4: the sums are 1, then 3, then 3
                ' + 3 / 2 = 4.5, then 4.5 - 1 + 4 = 7.5. With nPeriods 1, a floored value neither
                ' adds nor subtracts anything.
                If afData(nIndex) <> FLT_FLOOR Then
                    fSum = fSum + afData(nIndex)
                ElseIf nPeriods > 1 Then
                    ' In the absence of input data, add in the average so far
                    ' to approximate what the sum will become.
                    fSum = fSum + fSum / (nPeriods - 1)
                End If
                afMovingSum(nIndex) = fSum
            Next

            indMovingSum = True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Computes the negative volume index with indNegVolIndexCPP from close and volume. The output
    ''' is sized to the last index first.
    ''' </summary>
    Public Overrides Function indNegVolumeIndexExp(lStartRec As Integer, lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afNegVolume() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim bRetCode As Boolean

        Try
            If lNumRec <= 0 Then GoTo ErrExit

            ReDim Preserve afNegVolume(lStartRec + lNumRec - 1)

            ' The routine reads each series from lStartRec with lNumRec as the
            ' count; a False return ends with False.
            bRetCode = indNegVolIndexCPP(afClose, afVolume, afNegVolume, lNumRec, lStartRec)
            indNegVolumeIndexExp = (bRetCode <> False)
            If indNegVolumeIndexExp = False Then GoTo ErrExit

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Computes the positive volume index with indPosVolIndexCPP, using the same shape and Boolean
    ''' handling as the negative index.
    ''' </summary>
    Public Overrides Function indPosVolumeIndexExp(lStartRec As Integer, lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afPosVolume() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim bRetCode As Boolean

        Try
            If lNumRec <= 0 Then GoTo ErrExit

            ReDim Preserve afPosVolume(lStartRec + lNumRec - 1)

            bRetCode = indPosVolIndexCPP(afClose, afVolume, afPosVolume, lNumRec, lStartRec)
            indPosVolumeIndexExp = (bRetCode <> False)
            If indPosVolumeIndexExp = False Then GoTo ErrExit

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Builds price envelopes by scaling exponential averages of high and low by one shared
    ''' percentage. fPercent 10 gives the multipliers 1.1 and 0.9.
    ''' </summary>
    Public Overrides Function indPriceEnvelopes(nStartRec As Integer, nNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, nPeriods As Integer, fPercent As Single, ByRef afHighResult() As Single, ByRef afLowResult() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim fEnvHighMult As Single
        Dim fEnvLowMult As Single
        Dim nIndex As Integer
        Dim bRetCode As Boolean

        Try
            If (nNumRec <= 0) Or (nPeriods < 1) Then GoTo ErrExit

            fEnvHighMult = CSng(1 + fPercent / 100)
            fEnvLowMult = CSng(1 - fPercent / 100)

            ' indExpMovAvg applies its own period and length checks and sizes the result arrays,
            ' so a rejection there ends here with False.
            bRetCode = indExpMovAvg(nStartRec, nNumRec, afHigh, nPeriods, afHighResult)
            If bRetCode = False Then GoTo ErrExit

            bRetCode = indExpMovAvg(nStartRec, nNumRec, afLow, nPeriods, afLowResult)
            If bRetCode = False Then GoTo ErrExit

            ' Scaling begins at start + nPeriods, so entries before that index keep the unscaled
            ' average.
            For nIndex = (nStartRec + nPeriods) To (nStartRec + nNumRec - 1)
                afHighResult(nIndex) = afHighResult(nIndex) * fEnvHighMult
                afLowResult(nIndex) = afLowResult(nIndex) * fEnvLowMult
            Next


            indPriceEnvelopes = bRetCode

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Computes on-balance volume with indOnBalanceVolCPP from close and volume. It follows the
    ''' same sizing and Boolean pattern as the volume index wrappers.
    ''' </summary>
    Public Overrides Function indOnBalanceVol(lStartRec As Integer, lNumRec As Integer, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOBVolume() As Single) As Boolean

        Dim sThisProcedure As String = String.Empty
        Dim bRetCode As Boolean

        Try
            If lNumRec <= 0 Then GoTo ErrExit

            ReDim Preserve afOBVolume(lStartRec + lNumRec - 1)

            bRetCode = indOnBalanceVolCPP(afClose, afVolume, afOBVolume, lNumRec, lStartRec)
            indOnBalanceVol = (bRetCode <> False)
            If indOnBalanceVol = False Then GoTo ErrExit

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisProcedure)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisProcedure, False)
        End Try

ErrExit:
        Exit Function

    End Function

End Class
