Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modConstants
Imports ZenveLor.modDeclares
Imports ZenveLor.modGlobals
Imports ZenveLor.modOTError

Partial Public Class CIndicatorLib
    Inherits ZenveLor.CIndicatorLibBase
    '+-------------------------------------------------------------------------------------------+
    '| NOTE: Do not modify any functionality within this region using the code editor.          |
    '+-------------------------------------------------------------------------------------------+
#Region "VTrader Custom Indicator Wizard Generated Code - Do not modify"

#End Region

#Region "Public method indUltimateOscillator"
    '*
    '* PURPOSE:
    '*     This function calculates and outputs in a given array the Ultimate Oscillator
    '*
    '* PARAMETERS:
    '*     lStartRec         - indicates the start record in data series
    '*     lNumRec           - the number of records to be taken into calculation
    '*     afHigh            - array containing the high price item
    '*     afLow             - array containing the low price item
    '*     afClose           - array containing the close price item
    '*     lPeriod1          - The first period
    '*     lPeriod2          - The second period
    '*     lPeriod3          - The third period
    '*     afUltimateOsc     - Array to store the ultimate oscillator
    '*
    '* RETURNED VALUES:
    '*     True   -   The function has been successfuly completed
    '*     False  -   An error has occured during the execution of the function
    '*
    '* EXTERNAL FUNCTIONS:
    '*     ATR
    '*
    '* REVISION HISTORY:
    '*    16 Jul 2004  - Initial Revision
    '*
    Public Overrides Function indUltimateOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriod1 As Integer, ByVal lPeriod2 As Integer, ByVal lPeriod3 As Integer, ByRef afUltimateOsc() As Single) As Boolean
        Dim sNativeErrDesc As String = String.Empty

        ' The Catch runs only when FilterNativeException returns True. Any other exception leaves
        ' the function, and every early exit returns the default False.
        Try
            Dim afBP() As Single, afTR() As Single
            Dim fEqSum1 As Single, fSum1 As Single
            Dim fEqSum2 As Single, fSum2 As Single
            Dim fEqSum3 As Single, fSum3 As Single
            Dim lLastRec As Integer
            Dim i As Integer, j As Integer

            ' Exit Function here returns False, the Boolean default.
            If (lNumRec <= 0) Then
                Exit Function
            End If

            If (lPeriod1 <= 0) Or (lPeriod2 <= 0) Or (lPeriod3 <= 0) Then
                Exit Function
            End If

            ' Start 5 with 10 records gives a last index of 14.
            lLastRec = lStartRec + lNumRec - 1
            If (lLastRec < 0) Then Exit Function

            ' Resize the output buffer
            ReDim afUltimateOsc(lLastRec)

            If (lLastRec > UBound(afClose)) Or (lLastRec > UBound(afHigh)) Or (lLastRec > UBound(afLow)) Then
                Exit Function
            End If

            ' A period may not exceed the last record index.
            If (lPeriod1 > lLastRec) Or (lPeriod2 > lLastRec) Or (lPeriod3 > lLastRec) Then
                Exit Function
            End If

            ReDim afTR(lLastRec)
            ReDim afBP(lLastRec)
            ' Record 0 has no previous close, so its true range is just high minus low and its
            ' buying-pressure base is its low.
            afTR(0) = System.Math.Abs(afHigh(0) - afLow(0))
            afBP(0) = afLow(0)
            ' Both series are built from record 0, not from lStartRec, because the period windows
            ' reach back before the start record.
            For i = 1 To lLastRec
                afTR(i) = ATR(afHigh(i), afLow(i), afClose(i - 1))
                ' The buying-pressure base is the lower of this low and the previous close.
                If (afLow(i) < afClose(i - 1)) Then
                    afBP(i) = afLow(i)
                Else
                    afBP(i) = afClose(i - 1)
                End If
            Next i

            ' loop over records
            For i = lStartRec To lLastRec

                ' Sums are reset per record. A period whose window does not yet fit leaves its
                ' sums at zero, which forces the output to 0 below.
                fEqSum1 = 0
                fSum1 = 0
                fEqSum2 = 0
                fSum2 = 0
                fEqSum3 = 0
                fSum3 = 0

                ' Calculate sum for the first period
                If (i >= lPeriod1 - 1) Then
                    For j = (i - lPeriod1 + 1) To i
                        fEqSum1 = fEqSum1 + (afClose(j) - afBP(j))
                        fSum1 = fSum1 + afTR(j)
                    Next j
                    ' Dividing both sums by the same period leaves their ratio unchanged.
                    fEqSum1 = fEqSum1 / lPeriod1
                    fSum1 = fSum1 / lPeriod1
                End If

                ' Calculate sum for the second period
                If (i >= lPeriod2 - 1) Then
                    For j = (i - lPeriod2 + 1) To i
                        fEqSum2 = fEqSum2 + (afClose(j) - afBP(j))
                        fSum2 = fSum2 + afTR(j)
                    Next j
                    fEqSum2 = fEqSum2 / lPeriod2
                    fSum2 = fSum2 / lPeriod2
                End If

                ' Calculate sum for the third period
                If (i >= lPeriod3 - 1) Then
                    For j = (i - lPeriod3 + 1) To i
                        fEqSum3 = fEqSum3 + (afClose(j) - afBP(j))
                        fSum3 = fSum3 + afTR(j)
                    Next j
                    fEqSum3 = fEqSum3 / lPeriod3
                    fSum3 = fSum3 / lPeriod3
                End If

                ' Zero is written while any window is incomplete or any true-range sum is zero.
                If fSum1 = 0 Or fSum2 = 0 Or fSum3 = 0 Then
                    afUltimateOsc(i) = 0
                Else
                    ' Calculate Ultimate oscillator
                    afUltimateOsc(i) = ((fEqSum1 / fSum1 * 4 + fEqSum2 / fSum2 * 2 + fEqSum3 / fSum3) / 7) * 100
                End If
            Next i

            indUltimateOscillator = True
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function

#End Region

#Region "Public method indVerticalHorizontalFilter"
    '*
    '* PURPOSE:
    '*     This function calculates the Vertical Horizontal Filter and
    '*     returns this information in the supplied output vector.
    '*
    '* PARAMETERS:
    '*     nStartRec         - indicates the start record in data series
    '*     nNumRec           - the number of records to be taken into calculation
    '*     nPeriods          - The number of periods
    '*     afClose           - array containing the close price item
    '*     afVHF           - Array to store output VHF data
    '*
    '* RETURNED VALUES:
    '*     True   -   The function has been successfuly completed
    '*     False  -   An error has occured during the execution of the function
    '*
    '* EXTERNAL FUNCTIONS:
    '*     indHighestHigh
    '*     indLowestLow
    '*     indMovingSum
    '*
    '* REVISION HISTORY:
    '*    19 Jul 2004  - Initial Revision
    '*
    Public Overrides Function indVerticalHorizontalFilter(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef afClose() As Single, ByVal nPeriods As Integer, ByRef afVHF() As Single) As Boolean
        Dim sNativeErrDesc As String = String.Empty

        Try
            Dim bbOK As Boolean
            Dim anDiff() As Single
            Dim afMaxMinDiff() As Single
            Dim afHHLine() As Single
            Dim afLLLine() As Single
            Dim nRec As Integer
            Dim nLastRec As Integer

            If (nNumRec <= 0) Then
                indVerticalHorizontalFilter = False
                Exit Function
            End If

            ' A period below 2 is rejected.
            If (nPeriods <= 1) Then
                indVerticalHorizontalFilter = False
                Exit Function
            End If

            ' ReDim Preserve keeps the caller's existing values, so slots this function does not
            ' write keep whatever they held before.
            ReDim Preserve afVHF(nStartRec + nNumRec - 1)

            ' Calculate highest high line for the given period
            bbOK = indHighestHigh(nStartRec, nNumRec, afClose, nPeriods, afHHLine)
            If (Not (bbOK)) Then
                indVerticalHorizontalFilter = False
                Exit Function
            End If

            ' Calculate lowest low line for the given period
            bbOK = indLowestLow(nStartRec, nNumRec, afClose, nPeriods, afLLLine)
            If (Not (bbOK)) Then
                indVerticalHorizontalFilter = False
                Exit Function
            End If

            ' This array holds absolute close-to-close changes. Index nStartRec stays 0 because it
            ' has no previous close in range.
            ReDim afMaxMinDiff(nStartRec + nNumRec - 1)
            ' Calculate absolute value of the difference between the current and the previous close
            For nRec = nStartRec + 1 To nStartRec + nNumRec - 1
                ' A close of 10.5 after 10.2 stores 0.3. The Double result is narrowed back to
                ' Single on assignment.
                afMaxMinDiff(nRec) = Math.Abs(CDbl(afClose(nRec) - afClose(nRec - 1)))
            Next

            ' Calculate moving sum of the single period difference
            bbOK = indMovingSum(nStartRec, nNumRec, afMaxMinDiff, nPeriods, anDiff)
            If (Not (bbOK)) Then
                indVerticalHorizontalFilter = False
                Exit Function
            End If

            nLastRec = nStartRec + nNumRec - 1
            ' Output starts nPeriods records after nStartRec, so every change in the sum lies
            ' inside the computed range.
            For nRec = nStartRec + nPeriods To nLastRec
                ' Calculate VHF
                ' VHF = (HH - LL) / sum (Abs(Close - Close])
                If (anDiff(nRec) <> 0) Then
                    ' A highest close of 12, a lowest close of 10 and a change sum of 4 give 0.5.
                    afVHF(nRec) = (afHHLine(nRec) - afLLLine(nRec)) / anDiff(nRec)
                Else
                    afVHF(nRec) = afVHF(nRec - 1)
                End If
            Next

            indVerticalHorizontalFilter = True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function

#End Region

#Region "Public method indVolatilityRatio"
    '*
    '* PURPOSE:
    '*     This function calculates the Volatility Ratio
    '*
    '* PARAMETERS:
    '*     lStartRec         - indicates the start record in data series
    '*     lNumRec           - the number of records to be taken into calculation
    '*     afHigh            - array containing the high price item
    '*     afLow             - array containing the low price item
    '*     afClose           - array containing the close price item
    '*     lPeriods          - The period for the average true range
    '*     afVolatilityRatio - Array to store the output volatility ratio
    '*
    '* RETURNED VALUES:
    '*     True   -   The function has been successfuly completed
    '*     False  -   An error has occured during the execution of the function
    '*
    '* EXTERNAL FUNCTIONS:
    '*     ATR
    '*
    '* REVISION HISTORY:
    '*    19 Jul 2004  - Initial Revision
    '*
    Public Overrides Function indVolatilityRatio(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afVolatilityRatio() As Single) As Boolean
        Dim sNativeErrDesc As String = String.Empty

        Try
            Dim afTR() As Single, fSum As Single
            Dim i As Integer, j As Integer
            Dim lLastRec As Integer

            If (lNumRec <= 0) Then
                Exit Function
            End If
            lLastRec = lStartRec + lNumRec - 1
            If (lLastRec < 0) Then Exit Function

            ' Resize the output buffer
            ReDim afVolatilityRatio(lLastRec)

            If (lLastRec > UBound(afClose)) Or (lLastRec > UBound(afHigh)) Or (lLastRec > UBound(afLow)) Then
                Exit Function
            End If

            ' The period may not exceed the last record index.
            If (lPeriods <= 0) Or (lPeriods > lLastRec) Then
                Exit Function
            End If

            ReDim afTR(lLastRec)
            afTR(0) = System.Math.Abs(afHigh(0) - afLow(0))
            For i = 1 To lLastRec
                afTR(i) = Me.ATR(afHigh(i), afLow(i), afClose(i - 1))
            Next i
            ' loop at records
            For i = lStartRec To lLastRec
                ' Assign lowest number
                afVolatilityRatio(i) = FLT_FLOOR
                ' Records whose window would start before index 0 keep FLT_FLOOR.
                If (i >= lPeriods - 1) Then
                    fSum = 0
                    For j = i - lPeriods + 1 To i
                        fSum = fSum + afTR(j)
                    Next j
                    fSum = fSum / lPeriods
                    ' A zero average leaves FLT_FLOOR. A true range of 3 against an average of 2
                    ' gives 1.5.
                    If (fSum <> 0) Then
                        afVolatilityRatio(i) = afTR(i) / fSum
                    End If
                End If
            Next i

            indVolatilityRatio = True
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function

#End Region


#Region "Public method indVolatilityPriceRatio"
    '*
    '* PURPOSE:
    '*     This function calculates and outputs in a given array the Volatility Price Ratio
    '*
    '* PARAMETERS:
    '*     lStartRec               - indicates the start record in data series
    '*     lNumRec                 - the number of records to be taken into calculation
    '*     afHigh                  - array containing the high price item
    '*     afLow                   - array containing the low price item
    '*     afClose                 - array containing the close price item
    '*     lVolPeriods             - The volatility periods
    '*     lMAPeriods              - The moving average periods
    '*     afVolatilityPriceRatio  - Array to store the output values
    '*
    '* RETURNED VALUES:
    '*     True   -   The function has been successfuly completed
    '*     False  -   An error has occured during the execution of the function
    '*
    '* EXTERNAL FUNCTIONS:
    '*     indWildersVolatility
    '*     indSimpleMovAvg
    '*
    '* REVISION HISTORY:
    '*    20 Jul 2004  - Initial Revision
    '*
    Public Overrides Function indVolatilityPriceRatio(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lVolPeriods As Integer, ByVal lMAPeriods As Integer, ByRef afVolatilityPriceRatio() As Single) As Boolean
        Dim sNativeErrDesc As String = String.Empty

        Try
            Dim afWVI() As Single, afVPR() As Single
            Dim lLastRec As Integer
            Dim bOK As Boolean
            Dim i As Integer

            ' A request with no records is rejected.
            If (lNumRec <= 0) Then
                Exit Function
            End If

            lLastRec = lStartRec + lNumRec - 1

            ' Entries before lStartRec stay 0 and are passed to the moving average as is.
            ReDim afVPR(lLastRec)

            ' lVolPeriods is validated by indWildersVolatility, whose output stays 0 before record
            ' lPeriods - 1.
            bOK = indWildersVolatility(lStartRec, lNumRec, afHigh, afLow, afClose, lVolPeriods, afWVI)
            If (Not bOK) Then Exit Function

            For i = lStartRec To lLastRec
                ' A non-positive close gives 0 instead of a division. A volatility of 2 on a close
                ' of 50 gives 0.04.
                If afClose(i) > 0 Then
                    afVPR(i) = afWVI(i) / afClose(i)
                Else
                    afVPR(i) = 0
                End If
            Next i

            ' lMAPeriods is validated only by indSimpleMovAvg.
            bOK = indSimpleMovAvg(lStartRec, lNumRec, afVPR, lMAPeriods, afVolatilityPriceRatio)
            If (Not bOK) Then Exit Function

            indVolatilityPriceRatio = True
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function

#End Region


#Region "Public method indWildersVolatility"
    '*
    '* PURPOSE:
    '*     This function calculates and outputs in a given array the Waldes Volatility
    '*
    '* PARAMETERS:
    '*     lStartRec         - indicates the start record in data series
    '*     lNumRec           - the number of records to be taken into calculation
    '*     afHigh            - array containing the high price item
    '*     afLow             - array containing the low price item
    '*     afClose           - array containing the close price item
    '*     lPeriods          - The periods
    '*     afWVI             - Array to store the output indicator
    '*
    '* RETURNED VALUES:
    '*     True   -   The function has been successfuly completed
    '*     False  -   An error has occured during the execution of the function
    '*
    '* EXTERNAL FUNCTIONS:
    '*     ATR
    '*
    '* REVISION HISTORY:
    '*    20 Jul 2004  - Initial Revision
    '*
    Public Overrides Function indWildersVolatility(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afWVI() As Single) As Boolean
        Dim sNativeErrDesc As String = String.Empty

        Try
            Dim afTR() As Single, fSum As Single
            Dim i As Integer
            Dim lLastRec As Integer

            If (lNumRec <= 0) Then
                Exit Function
            End If
            lLastRec = lStartRec + lNumRec - 1
            If (lLastRec < 0) Then Exit Function

            ' Resize the output buffer
            ReDim afTR(lLastRec)
            ReDim afWVI(lLastRec)

            If (lLastRec > UBound(afClose)) Or (lLastRec > UBound(afHigh)) Or (lLastRec > UBound(afLow)) Then
                Exit Function
            End If

            If (lPeriods <= 0) Or (lPeriods > lLastRec) Then
                Exit Function
            End If

            ' Calculate TR(i)
            afTR(0) = System.Math.Abs(afHigh(0) - afLow(0))
            fSum = afTR(0)
            ' This loop only fills the seed window. The records after it get their true range in
            ' the smoothing loop.
            For i = 1 To lPeriods - 1
                afTR(i) = Me.ATR(afHigh(i), afLow(i), afClose(i - 1))
                fSum = fSum + afTR(i)
            Next i

            ' Calculate initial WVI
            afWVI(lPeriods - 1) = fSum / lPeriods

            ' Calculate WVI series
            For i = lPeriods To lLastRec
                afTR(i) = Me.ATR(afHigh(i), afLow(i), afClose(i - 1))
                ' Previous 3, true range 6 and period 3 give (2 * 3 + 6) / 3 = 4.
                afWVI(i) = ((lPeriods - 1) * afWVI(i - 1) + afTR(i)) / lPeriods
            Next i

            indWildersVolatility = True
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function

#End Region

#Region "Public method indZeroLagExponentialMovingAverage"
    '*
    '* PURPOSE:
    '*     This function calculates the Zero-Lag Exponential Moving Average.
    '*     The calculated data is returned in the supplied output vector. The
    '*     algorithm requires additional records before the start of the
    '*     calculation to warm-up the exponential moving average.
    '*
    '* PARAMETERS:
    '*     lStartRec         - indicates the start record in data series
    '*     lNumRec           - the number of records to be taken into calculation
    '*     afPrice             - array containing the data item
    '*     lPeriods          - The number of periods
    '*     afZEMA            - Array to store output Zero-Lag values
    '*
    '* RETURNED VALUES:
    '*     True   -   The function has been successfuly completed
    '*     False  -   An error has occured during the execution of the function
    '*
    '* EXTERNAL FUNCTIONS:
    '*     indExpMovAvg
    '*
    '* REVISION HISTORY:
    '*    21 Jul 2004  - Initial Revision
    '*
    Public Overrides Function indZeroLagExponentialMovingAverage(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afPrice() As Single, ByVal lPeriods As Integer, ByRef afZEMA() As Single) As Boolean
        Dim sNativeErrDesc As String = String.Empty

        Try
            Dim bbOK As Boolean
            Dim k As Single
            Dim nStart, nDiff As Integer
            Dim nRec As Integer
            Dim afEMA() As Single

            If (lNumRec <= 0) Then
                Exit Function
            End If

            If (lPeriods <= 0) Then
                Exit Function
            End If

            ' The period may not exceed the last record index.
            If (lPeriods > lStartRec + lNumRec - 1) Then
                Exit Function
            End If

            ' Maximum index needed is lEndRec
            If (lStartRec + lNumRec - 1 < 0) Then
                Exit Function
            End If

            ' Check if the requested End Index is valid
            If (lStartRec + lNumRec - 1 > UBound(afPrice)) Then
                Exit Function
            End If

            ReDim afEMA(lStartRec + lNumRec - 1)
            ReDim afZEMA(lStartRec + lNumRec - 1)

            ' Set array below lookback to lowest possible value
            ' since the output array was not reset before use
            ' and take into account the lookback period
            If (lStartRec >= 1) Then
                nStart = lStartRec
            Else
                nStart = 1
                afZEMA(0) = FLT_FLOOR
            End If

            ' Calculate the EMA multiplier
            ' Formula: 2/(N+1)
            k = CDbl(2) / CDbl((lPeriods + 1))
            ' CInt rounds the Double (lPeriods - 1) / 2 half to even, and an odd result is then
            ' raised by one, so nDiff is always even. Period 6 gives 2.5 then 2, period 7 gives 3
            ' then 4, period 8 gives 3.5 then 4.
            nDiff = CInt((lPeriods - 1) / 2)
            'Set nDiff to the nearest whole number evenly divisible by 2
            If ((nDiff Mod 2) = 1) Then
                nDiff = nDiff + 1
            End If

            bbOK = Me.indExpMovAvg(lStartRec, lNumRec, afPrice, lPeriods, afEMA)

            If (bbOK) Then
                'Calculate the Zero-Lag exponential moving average
                'Formula: ZEMAt=(k)x(2xPt-Pt-nDiff)+(1-k)xZEMAt-1
                For nRec = nStart To lStartRec + lNumRec - 1
                    'Set all values before record lOptInTimePeriod-1 to FLT_FLOOR.
                    afZEMA(nRec) = FLT_FLOOR
                    ' nDiff never exceeds lPeriods - 1, so from this record on nRec - nDiff stays
                    ' at or above zero.
                    If (nRec >= lPeriods - 1) Then
                        ' The previous term is the prior ZEMA output. The first computed record
                        ' has none, so it is seeded from afEMA at nRec - 1.
                        If (nRec - 1 >= nStart) And (nRec - 1 >= lPeriods - 1) Then
                            afZEMA(nRec) = k * (2 * afPrice(nRec) - afPrice(nRec - nDiff)) + (1 - k) * afZEMA(nRec - 1)
                        Else
                            afZEMA(nRec) = k * (2 * afPrice(nRec) - afPrice(nRec - nDiff)) + (1 - k) * afEMA(nRec - 1)
                        End If
                    End If
                Next

                ' True only when indExpMovAvg succeeded. Otherwise afZEMA stays zero-filled apart
                ' from any FLT_FLOOR at index 0.
                indZeroLagExponentialMovingAverage = True
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function

#End Region

#Region "Public method indLinearRegressionSlope"
    '*
    '* PURPOSE:
    '*     This function calculates the Slope between past data points
    '*     using a least-squares fit algorithm.  The calculated data is
    '*     returned in the supplied output array.
    '*
    '* PARAMETERS:
    '*     nStartRec     - indicates the start record in data series
    '*     nNumRec       - the number of records to be taken into calculation
    '*     nPeriods      - The number of periods
    '*     afData        - array containing the data item
    '*     afSlope       - Array to store output slope
    '*     afLinRegression - Array to store output line
    '*
    '* RETURNED VALUES:
    '*     True   -   The function has been successfuly completed
    '*     False  -   An error has occured during the execution of the function
    '*
    '* EXTERNAL FUNCTIONS:
    '*     indLeastSquaresFit
    '*
    '* REVISION HISTORY:
    '*    21 Jul 2004  - Initial Revision
    '*
    Public Overrides Function indLinearRegressionSlope(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal nPeriods As Integer, ByRef afData() As Single, ByRef afSlope() As Single, ByRef afLinRegression() As Single) As Boolean
        Dim sNativeErrDesc As String = String.Empty

        Dim afIntercept() As Single

        Try
            Dim nRec As Integer
            Dim bOK As Boolean

            ' The outputs are sized with Preserve before validation, so a rejected call still
            ' leaves arrays of the requested length.
            ReDim Preserve afSlope(nStartRec + nNumRec - 1)
            ReDim Preserve afLinRegression(nStartRec + nNumRec - 1)
            ReDim Preserve afIntercept(nStartRec + nNumRec - 1)

            indLinearRegressionSlope = False

            ' A start record past the last record means nNumRec is below 1.
            If (nStartRec < 0) Or (nStartRec > nStartRec + nNumRec - 1) Then
                Exit Function
            End If

            ' Maximum index needed is lEndRec
            If (nStartRec + nNumRec - 1 < 0) Then
                Exit Function
            End If

            ' Check if the requested End Index is valid
            If (nStartRec + nNumRec - 1 > UBound(afData)) Then
                Exit Function
            End If

            If (nPeriods < 0) Then
                Exit Function
            End If

            'Calculate the slope
            bOK = indLeastSquaresFit(nStartRec, nNumRec, Nothing, afData, nPeriods, afSlope, afIntercept)

            If (bOK) Then
                For nRec = nStartRec To nStartRec + nNumRec - 1
                    ' Records before the first full window get 0 in both outputs.
                    If (nRec >= nStartRec + nPeriods - 1) Then
                        ' The x value is the absolute record index. Slope 0.5, index 20 and
                        ' intercept 3 give 13.
                        afLinRegression(nRec) = afSlope(nRec) * nRec + afIntercept(nRec)
                    Else
                        afLinRegression(nRec) = 0
                        afSlope(nRec) = 0
                    End If
                Next

                indLinearRegressionSlope = True
            Else
                indLinearRegressionSlope = False
                Exit Function
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function

#End Region

#Region "Public method indChaikinMoneyFlow"
    '*
    '* PURPOSE:
    '*     This function calculates the Chaikin Money Flow and
    '*     returns this information in the supplied output vector.
    '*
    '* PARAMETERS:
    '*     nStartRec         - indicates the start record in data series
    '*     nNumRec           - the number of records to be taken into calculation
    '*     nPeriods          - The number of periods
    '*     afHigh            - array containing the high price item
    '*     afLow             - array containing the low price item
    '*     afClose           - array containing the close price item
    '*     afVol             - array containing the volume item
    '*     afChaikinMoney     - Array to store output Chaikin money flow
    '*
    '* RETURNED VALUES:
    '*     True   -   The function has been successfuly completed
    '*     False  -   An error has occured during the execution of the function
    '*
    '* EXTERNAL FUNCTIONS:
    '*
    '* REVISION HISTORY:
    '*    22 Jul 2004  - Initial Revision
    '*
    Public Overrides Function indChaikinMoneyFlow(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal nPeriods As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afChaikinMoney() As Single) As Boolean

        Dim sNativeErrDesc As String = String.Empty

        ' The running sums start at 0 and persist across all records.
        Dim fMoneyFlowVolSum, fVolSum As Single

        Try
            Dim nRec As Integer
            Dim afAdx(), afSum(), afV() As Single

            ReDim afAdx(nStartRec + nNumRec - 1)
            ReDim afSum(nStartRec + nNumRec - 1)
            ReDim afV(nStartRec + nNumRec - 1)
            ReDim afChaikinMoney(nStartRec + nNumRec - 1)

            indChaikinMoneyFlow = False

            If (nStartRec < 0) Or (nStartRec > nStartRec + nNumRec - 1) Then
                Exit Function
            End If

            ' Maximum index needed is lEndRec
            If (nStartRec + nNumRec - 1 < 0) Then
                Exit Function
            End If

            ' Check if the requested End Index is valid
            If (nStartRec + nNumRec - 1 > UBound(afClose)) Then
                Exit Function
            End If
            If (nPeriods <= 0) Then
                Exit Function
            End If

            For nRec = nStartRec To nStartRec + nNumRec - 1
                ' A bar with no range gets FLT_FLOOR and a multiplier of 0, but its volume still
                ' enters and later leaves the window like any other bar.
                If (afHigh(nRec) - afLow(nRec) <> 0) Then
                    ' The multiplier ((C - L) - (H - C)) / (H - L) lies between -1 and 1. With
                    ' high 12, low 10 and close 11.5 it is 0.5, so a volume of 1000 gives 500.
                    afAdx(nRec) = afVol(nRec) * (((afClose(nRec) - afLow(nRec)) - (afHigh(nRec) - afClose(nRec))) / (afHigh(nRec) - afLow(nRec)))
                End If
                fMoneyFlowVolSum += afAdx(nRec)
                fVolSum += afVol(nRec)

                If (nRec >= nStartRec + nPeriods - 1) Then
                    afSum(nRec) = fMoneyFlowVolSum
                    afV(nRec) = fVolSum
                    ' Zero volume over the window gives FLT_FLOOR instead of a division.
                    If (afV(nRec) = 0) Or (afHigh(nRec) - afLow(nRec) = 0) Then
                        afChaikinMoney(nRec) = FLT_FLOOR
                    Else
                        afChaikinMoney(nRec) = afSum(nRec) / afV(nRec)
                    End If
                    ' The oldest record is dropped only after the output is written, so the
                    ' sums carry nPeriods - 1 records into the next pass. With nPeriods 3,
                    ' record 5 uses records 3 to 5, then record 3 is removed before record 6
                    ' is added.
                    fMoneyFlowVolSum -= afAdx(nRec - (nPeriods - 1))
                    fVolSum -= afVol(nRec - (nPeriods - 1))
                Else
                    afChaikinMoney(nRec) = FLT_FLOOR
                End If

            Next
            indChaikinMoneyFlow = True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function

#End Region


#Region "Public method indChandeMomentumOscillator"
    '*
    '* PURPOSE:
    '*    This function calculates the Chande Momentum Oscillator
    '*
    '* PARAMETERS:
    '*     nStartBar       - Indicates the start value of data range for calculating
    '*     nEndBar         - Indicates the end value of data range for calculating
    '*     nPeriods        - The number of the periods
    '*     afClose         - Array containing the data item "Close" from storage
    '*     afChandeMomentumOscillator - Array to keep calculated data
    '*
    '* RETURNED VALUES:
    '*     True   -   The function has been successfuly completed
    '*     False  -   An error occured during function executing
    '*
    '* EXTERNAL FUNCTIONS:
    '*     None
    '*
    '* REVISION HISTORY:
    '*    22 Jul 2004  - Initial Revision
    '*
    Public Overrides Function indChandeMomentumOscillator(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByVal nPeriods As Integer, ByRef afClose() As Single, ByRef afChandeMomentumOscillator() As Single) As Boolean
        Dim sNativeErrDesc As String = String.Empty

        ' Unchanged bars are marked DOWN with a change of 0.
        Dim anDir() As String
        Dim afBarChange() As Single
        Dim fSum1, fSum2 As Single

        Try
            Dim nBar As Integer

            ' Preserve keeps the caller's values in slots this function does not write.
            ReDim Preserve afChandeMomentumOscillator(nEndBar)
            ReDim Preserve afBarChange(nEndBar)
            ReDim Preserve anDir(nEndBar)

            indChandeMomentumOscillator = False

            'Checking of the input parameters
            If (nStartBar < 0) Or (nStartBar > nEndBar) Then
                indChandeMomentumOscillator = False
                Exit Function
            End If  'Can't calculate without any data

            If (nEndBar < 0) Then
                indChandeMomentumOscillator = False
                Exit Function
            End If

            ' Check if the requested End Index is valid
            If (nEndBar > UBound(afClose)) Then
                indChandeMomentumOscillator = False
                Exit Function
            End If

            ' Check if the requested Periods is valid
            If (nPeriods < 0) Then
                indChandeMomentumOscillator = False
                Exit Function
            End If

            'Beginning of calculating
            'Main cycle
            For nBar = nStartBar + 1 To nEndBar
                If afClose(nBar) > afClose(nBar - 1) Then
                    afBarChange(nBar) = afClose(nBar) - afClose(nBar - 1)
                    fSum1 += afBarChange(nBar) 'AFTER sum up
                    anDir(nBar) = "UP"
                Else
                    afBarChange(nBar) = afClose(nBar - 1) - afClose(nBar)
                    fSum2 += afBarChange(nBar)
                    anDir(nBar) = "DOWN"

                End If
                ' The first removal reaches anDir(nStartBar), which is never set, so nothing is
                ' subtracted. The window then holds exactly nPeriods bar changes, and from the
                ' next bar on one change leaves for each one that enters.
                If (nBar >= nStartBar + nPeriods) Then
                    If (anDir(nBar - nPeriods) = "UP") Then
                        fSum1 -= afBarChange(nBar - nPeriods)
                    Else
                        If (anDir(nBar - nPeriods) = "DOWN") Then
                            fSum2 -= afBarChange(nBar - nPeriods)
                        End If
                    End If
                    'AFTER sum up
                    If ((fSum1 + fSum2) <> 0) Then
                        afChandeMomentumOscillator(nBar) = 100 * ((fSum1 - fSum2) / (fSum1 + fSum2))
                    End If
                Else
                    ' Bars before the window fills get 0.
                    afChandeMomentumOscillator(nBar) = 0
                End If
            Next

            indChandeMomentumOscillator = True
            'End of cycle and procedure
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function

#End Region

#Region "Public method indForecastOscillator"
    '*
    '* PURPOSE:
    '*     This function calculates the Forecast Oscillator
    '*
    '* PARAMETERS:
    '*     nStartBar         - indicates the start record in data series
    '*     nEndBar           - indicates the end record in data series
    '*     nPeriods1         - The period
    '*     nPeriods2         - The period for the trigger
    '*     afClose           - array containing the close price item
    '*     afForecastOscillator - Array to store output
    '*     afTrigger         - array to store the trigger data
    '*
    '* RETURNED VALUES:
    '*     True   -   The function has been successfuly completed
    '*     False  -   An error has occured during the execution of the function
    '*
    '* EXTERNAL FUNCTIONS:
    '*     indTimeSeriesForecast
    '*
    '* REVISION HISTORY:
    '*    23 Jul 2004  - Initial Revision
    '*
    Public Overrides Function indForecastOscillator(ByVal nStartBar As Integer, ByVal nEndBar As Integer, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByRef afClose() As Single, ByRef afForecastOscillator() As Single, ByRef afTrigger() As Single) As Boolean
        Dim sNativeErrDesc As String = String.Empty

        Dim afTimeForecast() As Single

        Try
            Dim nRec As Integer

            Dim ITimeseries As New CTimeSeriesForecast

            ReDim Preserve afTimeForecast(nEndBar)
            ReDim Preserve afForecastOscillator(nEndBar)
            ReDim Preserve afTrigger(nEndBar)

            indForecastOscillator = False
            If (nStartBar < 0) Or (nStartBar > nEndBar) Then
                Exit Function
            End If

            ' Maximum index needed is lEndRec
            If (nEndBar < 0) Then
                Exit Function
            End If

            ' Check if the requested End Index is valid
            If (nEndBar > UBound(afClose)) Then
                Exit Function
            End If
            If (nPeriods1 < 0) Then
                Exit Function
            End If
            If (nPeriods2 < 0) Then
                Exit Function
            End If

            ' The count nEndBar - nStartBar covers records nStartBar to nEndBar - 1, because the
            ' oscillator at each record reads the forecast made one record earlier. Start 10 and
            ' end 20 forecast records 10 to 19.
            If (indTimeSeriesForecast(nStartBar, nEndBar - (nStartBar + 1) + 1, nPeriods1, afClose, afTimeForecast)) Then
                For nRec = nStartBar + 1 To nEndBar
                    ' Output starts at nStartBar + nPeriods1. Earlier slots keep their previous
                    ' values.
                    If (nRec > (nStartBar + nPeriods1) - 1) Then
                        If (afClose(nRec) <> 0) Then
                            ' A close of 100 against a forecast of 98 gives 2.
                            afForecastOscillator(nRec) = ((afClose(nRec) - afTimeForecast(nRec - 1)) * 100) / afClose(nRec)
                        Else
                            afForecastOscillator(nRec) = 0
                        End If
                    End If

                Next
                'calculate Trigger
                If (indSimpleMovAvg(nStartBar + 1, nEndBar - (nStartBar + 1) + 1, afForecastOscillator, nPeriods2, afTrigger)) Then

                    indForecastOscillator = True

                End If

            Else
                indForecastOscillator = False
                Exit Function
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrDesc)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function
#End Region


End Class
