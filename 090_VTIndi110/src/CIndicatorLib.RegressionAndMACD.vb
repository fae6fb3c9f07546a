' Computes a set of chart indicators for the CIndicatorLib class: gap counts, Inertia, Keltner
' channels, linear-regression curve, line, moving average and slope histogram, the MACD histogram,
' a moving-average crossover count, the Market Facilitation Index and the Mass Index. Each
' function works on the record window nStartRec to nStartRec + nNumRec - 1. It sizes its ByRef
' output array to end at that last index and builds on other library indicators such as
' indSimpleMovAvg, indExpMovAvg, indLeastSquaresFit and indMACD. Several functions chain each
' other, so a failure inside one is passed up to its caller as False. A failed guard uses Exit
' Function, and so does the exception filter path, which means the function returns the Boolean
' default, False.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.enuPriceUnit

Partial Public Class CIndicatorLib
   Inherits ZenveLor.CIndicatorLibBase

  
    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Indicator GapCounter
    ''   Input: Gap creation percentage
    ''          Periods for ATR, Units type, GapCounting type
    ''   Output: Counts for periods
    ''
    ''=========================================================================================================
    Public Overrides Function indGapCounter(nStartRec As Integer, nNumRec As Integer, _
                                             ByRef afOpen() As Single, ByRef afHigh() As Single, _
                                             ByRef afLow() As Single, ByRef afClose() As Single, _
                                             nPeriod As Integer, fValue As Single, enuUnits As enuPriceUnit, _
                                             nATRPeriod As Integer, bCountGapUp As Boolean, bCountGapDown As Boolean, _
                                             ByRef afCount() As Single) As Boolean

        Dim sCategory As String = String.Empty
        Dim nRangeEnd As Integer
        Dim abGapUpDown() As Boolean
        Dim afATR() As Single
        Dim fDefaultSetting As Single
        Dim nCounter As Integer
        Dim lBeginCount As Integer
        Dim bRetCode As Boolean

        Try
            ' A failed guard returns False before any array is resized, so afCount keeps its
            ' previous contents.
            If nNumRec <= 0 Then Exit Function
            If nStartRec < 0 Then Exit Function
            If fValue < 0 Then Exit Function
            ' Units must lie in the numeric range from enuPriceUnitATR to enuPriceUnitPoints,
            ' since only the three Select Case branches below fill the gap flags.
            If enuUnits < enuPriceUnitATR Or enuUnits > enuPriceUnitPoints Then Exit Function
            If nPeriod < 1 Or nATRPeriod < 1 Then Exit Function

            ' Preserve keeps any values already in afCount. Only indices from lBeginCount +
            ' nPeriod onward are rewritten below.
            ReDim Preserve afCount(nStartRec + nNumRec - 1)
            ReDim abGapUpDown(nStartRec + nNumRec - 1)
            ReDim afATR(nStartRec + nNumRec - 1)

            ' Counting starts nPeriod records before the window so the first window records
            ' already have a full count. The start is clamped to 1 because every test reads the
            ' previous record at I - 1. For example, nStartRec 5 and nPeriod 10 give -5, which
            ' becomes 1.
            lBeginCount = nStartRec - nPeriod
            If lBeginCount <= 1 Then
                lBeginCount = 1
            End If

            Select Case enuUnits
                Case enuPriceUnitATR
                    ' Fills afATR with the volatility used to scale the gap threshold. If that
                    ' call fails, the whole function returns False.
                    bRetCode = indWildersVolatility(nStartRec, nNumRec, afHigh, afLow, afClose, nATRPeriod, afATR)
                    If bRetCode Then
                        For I = lBeginCount To nStartRec + nNumRec - 1
                            ' The threshold uses the previous record's ATR only when it is
                            ' finite-looking and positive. Otherwise it falls back to fValue *
                            ' 0.01. For example, fValue 0.5 and ATR 2 give a threshold of 1, so a
                            ' gap up needs an open above the prior high + 1.
                            If (afATR(I - 1) > (-1.0E+38)) And (afATR(I - 1) < 1.0E+38) And afATR(I - 1) > 0 Then
                                fDefaultSetting = fValue * afATR(I - 1)
                            Else
                                fDefaultSetting = fValue * 0.01F
                            End If

                            ' A gap up needs bCountGapUp, an open above the prior high plus the
                            ' threshold, and a close still above the prior high. A gap down
                            ' mirrors this against the prior low. When both flags are off, every
                            ' record is False.
                            abGapUpDown(I) = (((bCountGapUp) AndAlso (afOpen(I) > afHigh(I - 1) + fDefaultSetting) And _
                                              (afClose(I) > afHigh(I - 1))) OrElse _
                                             ((bCountGapDown) AndAlso (afOpen(I) < afLow(I - 1) - fDefaultSetting) And _
                                              (afClose(I) < afLow(I - 1))))
                        Next
                    Else
                        Return False
                    End If
                Case enuPriceUnitPercent
                    ' Percent mode turns fValue into a fraction of the prior high or low. For
                    ' example, fValue 2 with a prior high of 50 requires Open - 50 > 1, so the
                    ' open must be above 51.
                    fDefaultSetting = fValue / 100
                    For I = lBeginCount To nStartRec + nNumRec - 1
                        abGapUpDown(I) = (((bCountGapUp) AndAlso _
                                           (afOpen(I) - afHigh(I - 1) > afHigh(I - 1) * fDefaultSetting) And (afClose(I) > afHigh(I - 1))) OrElse _
                                          ((bCountGapDown) AndAlso _
                                           (afLow(I - 1) - afOpen(I) > afLow(I - 1) * fDefaultSetting) And (afClose(I) < afLow(I - 1))))
                    Next
                Case enuPriceUnitPoints
                    ' Points mode uses fValue directly as a price distance above the prior high or
                    ' below the prior low.
                    fDefaultSetting = fValue
                    For I = lBeginCount To nStartRec + nNumRec - 1
                        abGapUpDown(I) = (((bCountGapUp) AndAlso (afOpen(I) > afHigh(I - 1) + fDefaultSetting) And _
                                           (afClose(I) > afHigh(I - 1))) OrElse _
                                          ((bCountGapDown) AndAlso (afOpen(I) < afLow(I - 1) - fDefaultSetting) And _
                                           (afClose(I) < afLow(I - 1))))

                    Next
            End Select

            ' Seeds the running count with the first nPeriod flags from lBeginCount. The seed is
            ' cut short if the data ends first.
            nRangeEnd = Math.Min(lBeginCount + nPeriod, nStartRec + nNumRec - 1)
            For I = lBeginCount To nRangeEnd - 1
                If abGapUpDown(I) = True Then
                    nCounter += 1
                End If
            Next

            ' From here on, each step drops the flag that left the window and adds the new one, so
            ' afCount(I) counts gaps in the nPeriod records ending at I. For example, with nPeriod
            ' 3 and lBeginCount 1, the seed counts flags 1 to 3, and at I = 4 the count covers
            ' flags 2 to 4.
            nRangeEnd = lBeginCount + nPeriod
            For I = nRangeEnd To nStartRec + nNumRec - 1
                ' Not binds looser than =, so this test is simply whether the flag nPeriod records
                ' back is True.
                If Not abGapUpDown(I - nPeriod) = False Then
                    nCounter -= 1
                End If
                If Not abGapUpDown(I) = False Then
                    nCounter += 1
                End If
                ' Records before lBeginCount + nPeriod never get a count and keep their preserved
                ' or zero values.
                afCount(I) = nCounter
            Next
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            ' Only exceptions that FilterNativeException accepts are caught. After logging,
            ' control leaves the Try and the function returns False, and the same pattern holds in
            ' every function below.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)

        End Try
    End Function
    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Indicator Inertia
    ''   Input: High, low, type of RVI, standard deviation length,
    ''          inertia length
    ''   Output: The indicator histogram
    ''=========================================================================================================
    Public Overrides Function indInertia(nStartRec As Integer, nNumRec As Integer, _
                                          ByRef afHigh() As Single, ByRef afLow() As Single, _
                                          nRVIPeriods As Integer, nStdDevs As Integer, nMovAvgPeriods As Integer, _
                                          ByRef afInertia() As Single) As Boolean

        Dim sCategory As String = String.Empty
        Dim nLoopback As Integer
        Dim afRVIH() As Single
        Dim afRVIL() As Single
        Dim afRVI() As Single
        Dim nLoop1 As Integer
        Dim nLoop As Integer

        Try
            If nNumRec <= 0 Then Exit Function
            If nRVIPeriods < 1 Then Exit Function
            If nMovAvgPeriods < 1 Then Exit Function
            If nStdDevs < 1 Then Exit Function

            ' The warm-up length is the larger of nRVIPeriods + 1 and nStdDevs. For example, RVI
            ' 14 and StdDev 10 give 15 records.
            nLoopback = Math.Max(nRVIPeriods + 1, nStdDevs)
            ' The warm-up plus the averaging length must be smaller than nNumRec. With 15 + 20, at
            ' least 36 records are needed.
            If (nLoopback + nMovAvgPeriods) >= nNumRec Then Exit Function

            ' The RVI is computed separately on highs and on lows, and the two results are
            ' averaged below. Either failing aborts with False.
            If Not indRelativeVolatilityIndex(nStartRec, nNumRec, afHigh, nRVIPeriods, nStdDevs, afRVIH) Then Exit Function
            If Not indRelativeVolatilityIndex(nStartRec, nNumRec, afLow, nRVIPeriods, nStdDevs, afRVIL) Then Exit Function

            ReDim afRVI(nStartRec + nNumRec - 1)

            ' Warm-up records are set to FLT_FLOOR rather than averaged. This keeps them out of
            ' the moving average below, which starts after them.
            For nLoop1 = nStartRec To nStartRec + nLoopback - 1
                afRVI(nLoop1) = FLT_FLOOR
            Next

            For nLoop = nStartRec + nLoopback To nStartRec + nNumRec - 1
                afRVI(nLoop) = (afRVIH(nLoop) + afRVIL(nLoop)) / 2
            Next

            ' Smoothing starts at nStartRec + nLoopback with nNumRec - nLoopback records, so it
            ' covers exactly the RVI values computed above. Its output becomes afInertia.
            If Not indSimpleMovAvg(nStartRec + nLoopback, nNumRec - nLoopback, afRVI, nMovAvgPeriods, afInertia) Then Exit Function

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)

        End Try
    End Function

    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Keltner Channel Indicator
    ''   Input: High, Low, Close, periods
    ''   Output: Keltner channels - mean +/- average range
    ''=========================================================================================================
    Public Overrides Function indKeltnerChannel(lStartRec As Integer, lNumRec As Integer, _
                                                 ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, lPeriods As Integer, _
                                                 ByRef afKeltnerChUp() As Single, ByRef afKeltnerChDown() As Single) As Boolean
        Dim sCategory As String = String.Empty
        Dim afRange() As Single, afTypicalPrice() As Single, afkeltnerCh() As Single, afSimpleMovAve() As Single
        Dim bRet As Boolean
        Dim lFinalRec As Integer
        Try
            If lNumRec <= 0 Then Exit Function
            If lPeriods <= 0 Then Exit Function
            lFinalRec = lStartRec + lNumRec - 1
            If lFinalRec < 0 Then Exit Function
            ' The outputs are resized before the bound checks below, so a later early exit still
            ' leaves zero-filled arrays of the right length.
            ReDim afKeltnerChUp(lFinalRec)
            ReDim afKeltnerChDown(lFinalRec)

            ' Every input array must reach lFinalRec, because the range, typical-price and average
            ' steps index up to it.
            If lFinalRec > UBound(afClose) Or lFinalRec > UBound(afHigh) Or lFinalRec > UBound(afLow) Then Exit Function
            If lPeriods > lFinalRec Then Exit Function


            ReDim afTypicalPrice(lFinalRec)
            ReDim afRange(lFinalRec)
            ReDim afkeltnerCh(lFinalRec)
            ReDim afSimpleMovAve(lFinalRec)

            For I = lStartRec To lFinalRec
                ' The per-record high-low range is the band width. Its moving average is added to
                ' and subtracted from the midline.
                afRange(I) = afHigh(I) - afLow(I)
            Next
            bRet = indTypicalPrice(lStartRec, lNumRec, afHigh, afLow, afClose, afTypicalPrice)
            If bRet = False Then Exit Function

            ' The midline is the simple moving average of the typical price over lPeriods.
            bRet = indSimpleMovAvg(lStartRec, lNumRec, afTypicalPrice, lPeriods, afkeltnerCh)
            If bRet = False Then Exit Function

            bRet = indSimpleMovAvg(lStartRec, lNumRec, afRange, lPeriods, afSimpleMovAve)
            If bRet = False Then Exit Function

            For I = lStartRec To lFinalRec
                ' This test uses the absolute index, not the offset from lStartRec. Records before
                ' lPeriods - 1 get FLT_FLOOR in both bands.
                If I >= lPeriods - 1 Then
                    ' Upper band = midline + average range. For example, midline 100 and range
                    ' average 4 give 104 and 96. A non-positive band is replaced by FLT_FLOOR, so
                    ' midline 3 with range 4 gives a lower band of FLT_FLOOR.
                    If (afkeltnerCh(I) + afSimpleMovAve(I)) > 0 Then
                        afKeltnerChUp(I) = afkeltnerCh(I) + afSimpleMovAve(I)
                    Else
                        afKeltnerChUp(I) = FLT_FLOOR
                    End If

                    If (afkeltnerCh(I) - afSimpleMovAve(I)) > 0 Then
                        afKeltnerChDown(I) = afkeltnerCh(I) - afSimpleMovAve(I)
                    Else
                        afKeltnerChDown(I) = FLT_FLOOR
                    End If

                Else
                    afKeltnerChUp(I) = FLT_FLOOR
                    afKeltnerChDown(I) = FLT_FLOOR
                End If
            Next
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)
        End Try

    End Function

    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Linear Regression Curve - Indicator
    ''   Input: Close and nPeriods (default=9), nNumrec, nStartrec
    ''   Output: the Linear regression Data
    ''=========================================================================================================
    Public Overrides Function indLinearRegressionCurve(nStartRec As Integer, nNumRec As Integer, _
                                                        ByRef afData() As Single, nPeriods As Integer, _
                                                        ByRef afIndicator() As Single) As Boolean
        Dim sCategory As String = String.Empty
        Dim afm() As Single 'Slope/Linear coefficients
        Dim afb() As Single 'Intercepts

        Try
            ' The slope and intercept arrays are sized to match the fit output, which gives one
            ' line per record.
            ReDim afm((nStartRec + nNumRec - 1))
            ReDim afb((nStartRec + nNumRec - 1))
            ReDim afIndicator((nStartRec + nNumRec - 1))

            ' The fit gives each record its own slope and intercept. The curve is each record's
            ' line evaluated at that record's absolute index. For example, m 0.5 and b 10 at index
            ' 20 give 20. If the fit fails, the function returns False.
            If indLeastSquaresFit(nStartRec, nNumRec, Nothing, afData, nPeriods, afm, afb) Then
                For lLoopCount = nStartRec To nStartRec + nNumRec - 1
                    'y = mx + b
                    afIndicator(lLoopCount) = (afm(lLoopCount) * lLoopCount) + afb(lLoopCount)
                Next
                Return True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)

        End Try

    End Function
    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Linear Regression Line - Indicator
    ''   Input: Close and nPeriods (default=9), nNumrec, nStartrec
    ''   Output: The Linear Regression Values
    ''=========================================================================================================
    Public Overrides Function indLinearRegressionLine(nStartRec As Integer, nNumRec As Integer, _
                                                       ByRef afData() As Single, _
                                                       nPeriods As Integer, _
                                                       ByRef afIndicator() As Single) As Boolean
        Dim sCategory As String = String.Empty
        Dim afm() As Single 'Slope/Linear coefficients
        Dim afb() As Single 'Intercepts
        Dim m As Single
        Dim b As Single
        Dim lLoopCount As Integer

        Try
            ReDim afm((nStartRec + nNumRec - 1))
            ReDim afb((nStartRec + nNumRec - 1))
            ReDim afIndicator((nStartRec + nNumRec - 1))


            If indLeastSquaresFit(nStartRec, nNumRec, Nothing, afData, nPeriods, afm, afb) Then
                ' Only the fit ending at the last record is used. Its slope and intercept draw one
                ' straight line across the whole window.
                m = afm(nStartRec + nNumRec - 1)
                b = afb(nStartRec + nNumRec - 1)
                For lLoopCount = nStartRec To nStartRec + nNumRec - 1
                    ' The x value is the absolute record index. For example, m 0.5 and b 10 give
                    ' 10 at index 0 and 12 at index 4.
                    afIndicator(lLoopCount) = (m * lLoopCount) + b
                Next
                Return True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)

        End Try

    End Function
    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Linear Regression Moving Average - Indicator
    ''   Input: afData, nPeriods
    ''   Output: Linear Regression Values Moving Average
    ''=========================================================================================================
    Public Overrides Function indLinearRegressionMovingAverage(nStartRec As Integer, _
                                            nNumRec As Integer, ByRef afData() As Single, _
                                            nPeriods As Integer, nMAPeriods As Integer, _
                                            ByRef afLinRegMA() As Single) As Boolean
        Dim sCategory As String = String.Empty
        Dim afIndicator() As Single

        Try
            ' The regression curve is smoothed by a simple moving average over the same window.
            ' The result of that average is returned, and a failed curve returns False.
            If indLinearRegressionCurve(nStartRec, nNumRec, afData, nPeriods, afIndicator) Then
                Return indSimpleMovAvg(nStartRec, nNumRec, afIndicator, nMAPeriods, afLinRegMA)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)

        End Try

    End Function
    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Linear Regression Slope Histogram
    ''   Input:  Data, periods, 2 MA periods (default 9 and 5)
    ''   Output: Slope Histogram
    ''=========================================================================================================
    Public Overrides Function indLinearRegressionSlopeHistogram(nStartRec As Integer, _
                                            nNumRec As Integer, ByRef afData() As Single, _
                                            nPeriods As Integer, nMAPeriods1 As Integer, _
                                            nMAPeriods2 As Integer, _
                                            ByRef afLinRegSlopeHist() As Single) As Boolean
        Dim sCategory As String = String.Empty
        Dim lLoopCount As Integer
        Dim eMovAvg As Boolean
        Dim lMaxPeriod As Integer
        Dim afIndicator() As Single
        Dim afFastMovAvg() As Single
        Dim afSlowMovAvg() As Single

        Try

            ' A start index greater than the record count is rejected outright.
            If (nStartRec > nNumRec) Then Return False

            ' The record count must cover the longest of the regression period and the two
            ' averaging periods.
            If (nNumRec < Math.Max(Math.Max(nPeriods, nMAPeriods1), nMAPeriods2)) Then Return False

            eMovAvg = indLinearRegressionCurve(nStartRec, nNumRec, afData, nPeriods, afIndicator)
            If eMovAvg = False Then Exit Function

            ' The fast EMA starts at record nMAPeriods1 and runs to record nStartRec + nNumRec - 1.
            ' Example: start 0, 100 records and period 9 cover records 9 to 99.
            lMaxPeriod = nStartRec + nNumRec - nMAPeriods1
            eMovAvg = indExpMovAvg(nMAPeriods1, lMaxPeriod, afIndicator, nMAPeriods1, afFastMovAvg)
            If eMovAvg = False Then Exit Function
            ' The second average is an EMA of the fast EMA, not of the curve, so it must start at
            ' the larger of the two periods. For example, periods 9 and 5 with start 0 and 100
            ' records give records 9 to 99.
            lMaxPeriod = nStartRec + nNumRec - Math.Max(nMAPeriods1, nMAPeriods2)
            eMovAvg = indExpMovAvg(Math.Max(nMAPeriods1, nMAPeriods2), lMaxPeriod, afFastMovAvg, nMAPeriods2, afSlowMovAvg)
            If eMovAvg = False Then Exit Function


            ReDim afLinRegSlopeHist(nStartRec + nNumRec - 1)


            For lLoopCount = nStartRec To nStartRec + nNumRec - 1
                ' The histogram is the fast EMA minus the EMA of that fast EMA at each record of
                ' the window.
                afLinRegSlopeHist(lLoopCount) = afFastMovAvg(lLoopCount) - afSlowMovAvg(lLoopCount)
            Next
            ' eMovAvg is True here, because every failed step above has already exited.
            Return eMovAvg

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)

        End Try

    End Function
    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Moving Average Convergence Divergence Histogram - Indicator
    ''   Input: Close , Period1, Period2, Period 3
    ''   Output: Moving Average Convergence Divergence Histogram
    ''=========================================================================================================
    Public Overrides Function indMACDHistogram(lStartRec As Integer, lNumRec As Integer, _
                                               ByRef afClose() As Single, _
                                                        lPeriod1 As Integer, _
                                                        lPeriod2 As Integer, _
                                                        lPeriod3 As Integer, _
                                                        ByRef afMACDValues() As Single) As Boolean
        Dim sCategory As String = String.Empty
        Dim afMACD() As Single
        Dim afSignalValues() As Single

        Dim eMovAvg As Boolean
        Dim lLoopCount As Integer

        Try

            Dim lFinalRec As Integer
            If lNumRec <= 0 Then Return False

            If lPeriod1 <= 0 Or lPeriod2 <= 0 Or lPeriod3 <= 0 Then
                Return False
            End If

            lFinalRec = lStartRec + lNumRec - 1

            If lFinalRec < 0 Then Exit Function
            ' The output is resized before the length check, so a short afClose still leaves a
            ' zero-filled result.
            ReDim afMACDValues(lFinalRec)

            If lFinalRec > UBound(afClose) Then Exit Function

            ' Every period must fit within the data up to lFinalRec.
            If lPeriod1 > lFinalRec Or lPeriod2 > lFinalRec Or lPeriod3 > lFinalRec Then Exit Function
            If lFinalRec < 0 Then Exit Function

            ReDim afMACD(lFinalRec)
            ReDim afSignalValues(lFinalRec)

            ' The MACD line comes from the two EMA periods lPeriod1 and lPeriod2. The signal line
            ' below is the lPeriod3 EMA of that line.
            If Not indMACD(lStartRec, lNumRec, afClose, lPeriod1, lPeriod2, afMACD) Then Exit Function

            eMovAvg = indExpMovAvg(lStartRec, lNumRec, afMACD, lPeriod3, afSignalValues)

            If eMovAvg = False Then Exit Function

            For lLoopCount = lStartRec To lStartRec + lNumRec - 1
                ' Histogram = MACD - signal. For example, MACD 1.2 and signal 0.9 give 0.3.
                afMACDValues(lLoopCount) = afMACD(lLoopCount) - afSignalValues(lLoopCount)
            Next
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)

        End Try

    End Function
    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Moving Average Cross Over Count - Indicator
    ''   Input: Close, nLookBack and nPeriod
    ''   Output: Moving Average Cross Over Count
    ''=========================================================================================================
    Public Overrides Function indMACrossOverCount(nStartRec As Integer, nNumRec As Integer, _
                                                 ByRef afClose() As Single, _
                                                  nPeriod As Integer, nLookBack As Integer, _
                                                  ByRef afMAXOverCountValues() As Single) As Boolean
        Dim sCategory As String = String.Empty
        Dim afMovAvgValues() As Single
        Dim bMACrossUp() As Boolean
        Dim nCrossOverCount() As Integer

        Dim eMovAvg As Boolean
        Dim lLoopCount As Integer

        Try
            ' The EMA always starts at record 0 and runs through record nStartRec + nNumRec - 1.
            eMovAvg = indExpMovAvg(0, nStartRec + nNumRec, afClose, nPeriod, afMovAvgValues)
            ' The EMA's success flag is not tested here. It only becomes the final return value,
            ' so the outputs can be filled even when False is returned.
            If (afMovAvgValues Is Nothing) Or (nPeriod < 2) Or (nLookBack < 2) Then Return False
            ReDim afMAXOverCountValues(nStartRec + nNumRec - 1)
            ReDim nCrossOverCount(nStartRec + nNumRec - 1)
            ReDim bMACrossUp(nStartRec + nNumRec - 1)

            ' The loop starts at index 1 or later because every crossing test reads the previous
            ' record. Counts before nStartRec stay zero, so counting starts fresh at the window.
            For lLoopCount = Math.Max(nStartRec, 1) To nStartRec + nNumRec - 1

                If (lLoopCount < nPeriod) Then nCrossOverCount(lLoopCount) = 0
                'To cross the Moving average we should check that the close 
                'rate for the current day is greater than the moving average 
                'and the close rate of previous day is less than the moving average value
                If (afClose(lLoopCount) > afMovAvgValues(lLoopCount)) And _
                    (afClose(lLoopCount - 1) < afMovAvgValues(lLoopCount - 1)) Then

                    'counts number of times the Close Rate crossed Moving Average only for those days other than lLookBack days before
                    nCrossOverCount(lLoopCount) = nCrossOverCount(lLoopCount - 1) + 1
                    ' A cross up is a close above the EMA after a close below it on the previous
                    ' record. This array marks any crossing, up or down, so the look-back step
                    ' below can remove it.
                    bMACrossUp(lLoopCount) = True

                ElseIf (afClose(lLoopCount) < afMovAvgValues(lLoopCount)) And (afClose(lLoopCount - 1) > afMovAvgValues(lLoopCount - 1)) Then
                    'If the Close Rate is less than Moving average and close rate of previous crosses up the moving average
                    nCrossOverCount(lLoopCount) = nCrossOverCount(lLoopCount - 1) + 1
                    bMACrossUp(lLoopCount) = True
                Else
                    ' With no crossing, the running count carries forward unchanged.
                    nCrossOverCount(lLoopCount) = nCrossOverCount(lLoopCount - 1)
                    bMACrossUp(lLoopCount) = False
                End If
                ' Removing a crossing that lies nLookBack records back makes the count cover only
                ' the last nLookBack records. For example, with a look-back of 3, crossings at 5
                ' and 7 give a count of 2 at record 7, and 1 at record 8 once record 5 drops out.
                If ((lLoopCount > nLookBack) AndAlso (bMACrossUp(lLoopCount - nLookBack) = True)) Then
                    nCrossOverCount(lLoopCount) -= 1
                End If
                If (lLoopCount > nLookBack) Then
                    ' The count is scaled by 50 * nPeriod / nLookBack. For example, nPeriod 10,
                    ' nLookBack 20 and 2 crossings give 50. Records up to nLookBack keep 0.
                    afMAXOverCountValues(lLoopCount) = ((((50 * (nPeriod) * (nCrossOverCount(lLoopCount)))) / (nLookBack)))
                End If
            Next
            Return eMovAvg
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)

        End Try

    End Function
    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Market Facilitation Index
    ''   Input: High, low and volume
    ''   Output: The indicator
    ''=========================================================================================================
    Public Overrides Function indMarketFacilitationIndex(nStartRec As Integer, nNumRec As Integer, _
                                                          ByRef afHigh() As Single, ByRef afLow() As Single, _
                                                          ByRef afVolume() As Single, _
                                                          ByRef afMarketFacIndex() As Single) As Boolean

        Dim sCategory As String = String.Empty
        Dim nLoop As Integer

        Try
            If nNumRec <= 0 Then Exit Function

            ' Preserve keeps values before nStartRec. Only the window is rewritten.
            ReDim Preserve afMarketFacIndex(nStartRec + nNumRec - 1)

            For nLoop = nStartRec To nStartRec + nNumRec - 1
                If Not (afVolume(nLoop) = 0) Then
                    ' The index is the price range per unit of volume. For example, high 12, low
                    ' 10 and volume 400 give 0.005.
                    afMarketFacIndex(nLoop) = (afHigh(nLoop) - afLow(nLoop)) / afVolume(nLoop)
                Else
                    If (nLoop > nStartRec) Then
                        ' Zero volume repeats the previous record's value. On the first window
                        ' record, where there is none, it gives 0.
                        afMarketFacIndex(nLoop) = afMarketFacIndex(nLoop - 1)
                    Else
                        afMarketFacIndex(nLoop) = 0
                    End If

                End If

            Next

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)

        End Try

    End Function
    ''=========================================================================================================
    ''=========================================================================================================
    ''
    ''   Mass Index
    ''   Input: High, low and periods for moving averages and index
    ''   Output: The indicator
    ''=========================================================================================================
    Public Overrides Function indMassIndex( _
                                           nStartRec As Integer, nNumRec As Integer, _
                                           ByRef afHigh() As Single, ByRef afLow() As Single, _
                                           nMAPeriods As Integer, ByVal nMIPeriods As Integer, _
                                           ByRef afMassIndex() As Single) As Boolean


        Dim sCategory As String = String.Empty
        Dim nLoop As Integer
        Dim afSingle() As Single
        Dim afEMA() As Single
        Dim afEMAEMA() As Single
        Dim afRatio() As Single
        Dim bRetCode As Boolean

        Try
            If nNumRec <= 0 Then Exit Function
            If nMAPeriods < 1 Then Exit Function
            If nMIPeriods < 1 Then Exit Function

            ReDim afSingle(nStartRec + nNumRec - 1)

            For nLoop = nStartRec To nStartRec + nNumRec - 1
                ' The Mass Index starts from the high-low range of each record.
                afSingle(nLoop) = afHigh(nLoop) - afLow(nLoop)
            Next

            bRetCode = indExpMovAvg(nStartRec, nNumRec, afSingle, nMAPeriods, afEMA)
            If Not bRetCode Then Exit Function

            ' The second EMA smooths the first one, so the ratio below compares single and double
            ' smoothing of the range.
            bRetCode = indExpMovAvg(nStartRec, nNumRec, afEMA, nMAPeriods, afEMAEMA)
            If Not bRetCode Then Exit Function

            ReDim afRatio(nStartRec + nNumRec - 1)

            For nLoop = nStartRec To nStartRec + nNumRec - 1
                If Not (afEMAEMA(nLoop) = 0) Then
                    afRatio(nLoop) = afEMA(nLoop) / afEMAEMA(nLoop)
                Else
                    ' When the double EMA is zero, the previous ratio is carried forward. At the
                    ' first window record this is 0, because ratios before nStartRec are never
                    ' written.
                    If nLoop > 0 Then
                        afRatio(nLoop) = afRatio(nLoop - 1)
                    End If
                End If
            Next

            ' The Mass Index is the moving sum of the ratios over nMIPeriods. For example, 25
            ' ratios near 1 sum to about 25.
            bRetCode = indMovingSum(nStartRec, nNumRec, afRatio, nMIPeriods, afMassIndex)
            Return bRetCode

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCategory)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCategory, False)

        End Try

    End Function
End Class
