Option Strict Off
Option Explicit On
Imports System.Math
Imports System.Runtime.CompilerServices

Imports ZenveLor
Imports VelnoMex
Imports VTIndicators110.VTIUtility110

Partial Public Class CIndicatorLib
    Inherits CIndicatorLibBase

    '===============================================================================
    'CLASS:             CIndicatorLib
    '
    'DESCRIPTION:       Class that implements the IVTIndicator110 COM interface
    '                   (via the VTIndicatorBase110 class), which provides
    '                   batch-mode computation of the following top-level
    '                   "Indicators" technical analysis indicators:
    '
    '                       -Median Price
    '                       -Typical Price
    '                       -Percentage Volume Oscillator
    '                       -Price Oscillator
    '                       -Relative Volatility Index
    '                       -Swing Index
    '                       -Trading Channel Index
    '                       -Trading Range
    '                       -Trading Range To Close
    '                       -Trend Intensity Index
    '                       -Triangular Moving Average
    '
    '===============================================================================


    '====================
    '=== Median Price ===
    '====================

    Public Overrides Function indMedianPrice(ByVal lStartRec As Integer, _
                                             ByVal lNumRec As Integer, _
                                             ByRef afHigh() As Single, _
                                             ByRef afLow() As Single, _
                                             ByRef afMedianPrice() As Single) _
                                             As Boolean

    '*************************************************************************
    'PURPOSE: Computes the median price

    'PARAMETERS:
    '        -Start record index to compute
    '        -Number of records to compute
    '        -Array to store High price data
    '        -Array to store Low price data
    '        -Array to store Median Price data

    'NOTES: -The function returns the number of records computed;
    '        a zero value indicates a calculation error
    '       -Data is returned in the MedianPrice array
    '*************************************************************************

    Dim sTmp As String
    sTmp = String.Empty
    Try

        Dim lEndRec As Integer      'last record index to compute
        Dim i As Integer            'loop counter

        'Check for errors
        lEndRec = lStartRec + lNumRec - 1
        ' Leaving here returns the default False: no records, or the range ends before index 0.
        If (lNumRec <= 0) Or (lEndRec < 0) Then Exit Function
        
        ' ReDim Preserve keeps values outside the computed range. It runs before the bounds check,
        ' so the output is resized even when an input is too short and the call returns False.
        ReDim Preserve afMedianPrice(lEndRec)

        If (lEndRec > UBound(afHigh)) Or (lEndRec > UBound(afLow)) Then Exit Function

        'Loop through each record and calculate the median
        For i = lStartRec To lEndRec
            ' Example: high 10.5 and low 9.5 give 10.0.
            afMedianPrice(i) = (afHigh(i) + afLow(i)) / 2
        Next i

        indMedianPrice = True

    Catch ex As System.Exception When _
        modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
        ' Only exceptions for which FilterNativeException returns True are caught; the function
        ' then returns False. Other exceptions pass to the caller.
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
    End Try

    End Function

    '================================================
    'Percentage Volume Oscillator (Bernstein)
    '================================================
    Public Overrides Function indPercentageVolumeOscillator(ByVal lStartRec As Integer, _
                                                            ByVal lNumRec As Integer, _
                                                            ByRef afVolume() As Single, _
                                                            ByVal lPeriod1 As Integer, _
                                                            ByVal lPeriod2 As Integer, _
                                                            ByRef afPercentageVolOsc() As Single) _
                                                            As Boolean

        '*************************************************************************
        'PURPOSE: Computes the percentage volume oscillator indicator


        'PARAMETERS:
        '           -Start record index to compute
        '           -Number of records to compute
        '           -Array of volume data
        '           -First lookback period
        '           -Second lookback period
        '           -Returns an array containing volume data

        'NOTES: -The function returns the number of records computed;
        '        a zero value indicates a calculation error
        '       -Data is returned in the PercentageVolOsc array
        '*************************************************************************

        Dim sTmp As String
        sTmp = String.Empty
        Try

            Dim lEndRec As Integer              'last record index to compute
            Dim i As Integer                    'Loop counter

            'Check for bad arguments
            If lNumRec <= 0 Then Exit Function
            If (lPeriod1 <= 0) Or (lPeriod2 <= 0) Then Exit Function
            ' Each average needs a full lookback inside the requested range, so lNumRec must be at
            ' least the longer period.
            If (lNumRec < lPeriod1) Or (lNumRec < lPeriod2) Then Exit Function

            lEndRec = lStartRec + lNumRec - 1
            If (lEndRec < 0) Or (lEndRec > UBound(afVolume)) Then Exit Function
            ' The periods are also checked against the absolute end index. With lStartRec = 0 and
            ' a period of 10, the call needs at least 11 records, although the check above would
            ' allow 10.
            If (lPeriod1 > lEndRec) Or (lPeriod2 > lEndRec) Then Exit Function

            Dim afEma1(lEndRec) As Single
            Dim afEma2(lEndRec) As Single
            ' ReDim without Preserve clears the array, so indices below lStartRec come back as 0.
            ReDim afPercentageVolOsc(lEndRec)

            'Calculate Exponential Moving Averages (EMA)
            Dim b1 As Boolean                     'success/failure result
            Dim b2 As Boolean                     'success/failure result
            b1 = indExpMovAvg(lStartRec, lNumRec, afVolume, lPeriod1, afEma1)
            b2 = indExpMovAvg(lStartRec, lNumRec, afVolume, lPeriod2, afEma2)

            'Calculate the percentage volume oscillator
            If (b1 And b2) Then

                For i = lStartRec To (lStartRec + lNumRec - 1)
                    ' A zero first average, for example from no volume, gives 0 instead of a
                    ' divide-by-zero.
                    If (afEma1(i) = 0) Then
                        afPercentageVolOsc(i) = 0
                    Else
                        ' The result is relative to the lPeriod1 average. Example: EMA1 200 and
                        ' EMA2 150 give (50 / 200) * 100 = 25.
                        afPercentageVolOsc(i) = ((afEma1(i) - afEma2(i)) / afEma1(i)) * 100
                    End If
                Next i

                indPercentageVolumeOscillator = True
            End If

        Catch ex As System.Exception When _
    modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try

    End Function

    '================================================
    'Price Oscillator (Bernstein)
    '================================================
    Public Overrides Function indPriceOscillator(ByVal lStartRec As Integer, _
                                                 ByVal lNumRec As Integer, _
                                                 ByRef afClose() As Single, _
                                                 ByVal lPeriodsShort As Integer, _
                                                 ByVal lPeriodsLong As Integer, _
                                                 ByRef afPriceOscillator() As Single) _
                                                 As Boolean

        '*************************************************************************
        'PURPOSE: Computes the price oscillator indicator as a percentage of the 
        '       short-term Simple Moving Average

        'PARAMETERS:
        '        -Start record index to compute
        '        -Number of records to compute
        '        -Array to store Close price data
        '        -short-term lookback period
        '        -long-term lookback period
        '        -Returns the price oscillator

        'NOTES: -The function returns the number of records computed;
        '        a zero value indicates a calculation error
        '       -Data is returned in the PriceOscillator array
        '*************************************************************************

        Dim sTmp As String
        sTmp = String.Empty
        Try

            Dim lEndRec As Integer      'last record index to compute
            Dim lCalcStart As Integer
            Dim i As Integer            'loop increment
            Dim bSuccess As Boolean

            'Check for errors
            If lNumRec <= 0 Then Exit Function

            lEndRec = lStartRec + lNumRec - 1
            If lEndRec < 0 Then Exit Function
            If lEndRec > UBound(afClose) Then Exit Function
            If lPeriodsShort <= 0 Or lPeriodsLong <= 0 Then Exit Function
            ' The short period must not exceed the long one. Equal periods are allowed and give an
            ' oscillator of 0.
            If lPeriodsShort > lPeriodsLong Then Exit Function
            ' This compares against the absolute end index, so when lStartRec is 0 the range must
            ' hold at least lPeriodsLong + 1 records.
            If (lPeriodsShort > lEndRec) Or (lPeriodsLong > lEndRec) Then Exit Function

            ' Preserve keeps values outside the range; every entry inside it is rewritten by the
            ' loop below.
            ReDim Preserve afPriceOscillator(lEndRec)

            Dim afSMAShort() As Single
            Dim afSMALong() As Single
            ReDim afSMAShort(lEndRec)
            ReDim afSMALong(lEndRec)

            'Calculate short-term simple moving average
            bSuccess = indSimpleMovAvg(lStartRec, lNumRec, afClose, lPeriodsShort, afSMAShort)
            If Not bSuccess Then Exit Function
            bSuccess = indSimpleMovAvg(lStartRec, lNumRec, afClose, lPeriodsLong, afSMALong)
            If Not bSuccess Then Exit Function

            'Calcualtes the price oscillator for each record
            If lPeriodsLong > lPeriodsShort Then
                lCalcStart = lPeriodsLong
            Else
                lCalcStart = lPeriodsShort
            End If

            For i = lStartRec To (lStartRec + lNumRec - 1)
                afPriceOscillator(i) = 0
                ' Records before lStartRec + lCalcStart - 1 lack a full long window and stay 0.
                ' Example: lStartRec 100 with a long period of 20 gives the first value at 119.
                If i >= (lStartRec + lCalcStart - 1) Then
                    ' Example: short SMA 50 and long SMA 48 give (2 * 100) / 50 = 4. A zero short
                    ' SMA leaves 0.
                    If afSMAShort(i) <> 0 Then afPriceOscillator(i) = ((afSMAShort(i) - afSMALong(i)) * 100) / afSMAShort(i)
                End If
            Next i

            indPriceOscillator = True

        Catch ex As System.Exception When _
    modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try

    End Function


    '================================
    'Relative Volatility Index
    '================================

    Public Overrides Function indRelativeVolatilityIndex(ByVal nStartRec As Integer, _
                                                         ByVal nNumRec As Integer, _
                                                         ByRef afClose() As Single, _
                                                         ByVal nPeriods As Integer, _
                                                         ByVal nStdDevPeriods As Integer, _
                                                         ByRef afRVI() As Single) _
                                                         As Boolean

    '*************************************************************************
    'PURPOSE: Computes the Relative Volatility Index

    'PARAMETERS:
    '       -Start record index to compute
    '       -Number of records to compute
    '       -Array to store Close price data
    '       -Time periods for moving average
    '       -Time periods for sttdard deviation

    'NOTES: -The function returns the number of records computed;
    '        a zero value indicates a calculation error
    '       -Data is returned in the RVI array
    '*************************************************************************

        Dim sTmp As String
        sTmp = String.Empty
        Try

            Dim nEndRec As Integer      'last record index to compute
            Dim i As Integer            'loop counter
            Dim bSuccess As Boolean
            ' Locals start at 0, so both smoothed sums begin empty.
            Dim sngAvgGain As Single
            Dim sngAvgLoss As Single
            Dim sngAvgFactor As Single

            'Check for errors
            If nNumRec <= 0 Then Exit Function
            If nPeriods <= 0 Then Exit Function
            If nStdDevPeriods <= 0 Then Exit Function

            ' Preserve keeps earlier values outside the requested range.
            ReDim Preserve afRVI(nStartRec + nNumRec - 1)

            'Calculate the rolling standard deviation of closing prices
            Dim afStdDev() As Single = Nothing
            bSuccess = indStdDev(nStartRec, nNumRec, afClose, nStdDevPeriods, afStdDev)
            If Not bSuccess Then Exit Function

            ' Min clips the seed range so that it never runs past the last requested record when
            ' nNumRec <= nStdDevPeriods.
            nEndRec = Min(nStartRec + nStdDevPeriods - 1, nStartRec + nNumRec - 1)

            'Set values at beginning of requested range to FLT_FLOOR

            For i = nStartRec To nEndRec
                ' FLT_FLOOR marks records that have no value yet.
                afRVI(i) = FLT_FLOOR
            Next

            ' VB's / is floating-point division, so nPeriods 14 gives 13/14 ≈ 0.9286 rather than
            ' 0. Each step keeps that share of the prior sum. nPeriods 1 gives 0, which keeps no
            ' history.
            sngAvgFactor = (nPeriods - 1) / nPeriods

            For i = (nStartRec + nStdDevPeriods) To (nStartRec + nNumRec - 1)
                ' A lower close adds the deviation to sngAvgGain and a higher close adds it to
                ' sngAvgLoss; the output below is the sngAvgLoss share, so it rises when
                ' volatility comes on up-closes.
                If (afClose(i) < afClose(i - 1)) Then
                    sngAvgGain = (sngAvgGain * sngAvgFactor) + afStdDev(i)
                    sngAvgLoss = (sngAvgLoss * sngAvgFactor)
                Else
                    If (afClose(i) > afClose(i - 1)) Then
                        sngAvgGain = sngAvgGain * sngAvgFactor
                        sngAvgLoss = (sngAvgLoss * sngAvgFactor) + afStdDev(i)
                    Else
                        sngAvgGain = sngAvgGain * sngAvgFactor
                        sngAvgLoss = sngAvgLoss * sngAvgFactor
                    End If
                End If

                If (sngAvgLoss + sngAvgGain) <> 0 Then
                    ' Example: sngAvgLoss 3 and sngAvgGain 1 give 300 / 4 = 75.
                    afRVI(i) = (100 * sngAvgLoss) / (sngAvgLoss + sngAvgGain)
                Else
                    ' When both sums are 0 the previous value is carried forward. On the first
                    ' computed record that is the FLT_FLOOR seed, so a flat price run at the start
                    ' keeps the flag.
                    afRVI(i) = afRVI(i - 1)
                End If
            Next i

            indRelativeVolatilityIndex = True

        Catch ex As System.Exception When _
    modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try

    End Function

    '=================================================
    'Swing Index
    '=================================================

    Public Overrides Function indSwingIndex(ByVal lStartRec As Integer, _
                                             ByVal lNumRec As Integer, _
                                             ByRef afOpen() As Single, _
                                             ByRef afHigh() As Single, _
                                             ByRef afLow() As Single, _
                                             ByRef afClose() As Single, _
                                             ByVal fLimitMove As Single, _
                                             ByRef afSwingIndex() As Single) _
                                             As Boolean

    '*************************************************************************
    'PURPOSE: Computes the swing index

    'PARAMETERS:
    '           -Start record index to compute
    '           -Number of records to compute
    '           -Array to store Open price data
    '           -Array to store High price data
    '           -Array to store Low price data
    '           -Array to store Close price data
    '           -Limit move value
    '           -Array to receive calculated results

    'NOTES: -The function returns True if no error occurs
    '       -Data is returned in the SwingIndex array
    '*************************************************************************

        Dim sTmp As String
        sTmp = String.Empty
        Try

            Dim R As Single
            Dim A As Single
            Dim B As Single
            Dim C As Single
            Dim K As Single
            Dim lCalcStart As Integer
            Dim lEndRec As Integer
            Dim i As Integer            'Loop counter

            'Check for bad arguments
            If (lNumRec <= 0) Then Exit Function

            lEndRec = (lStartRec + lNumRec - 1)
            If (lEndRec < 0) Then Exit Function
            ' ReDim without Preserve clears the array. This runs before the limit and bounds
            ' checks, so a failed call still leaves a zeroed array of lEndRec + 1 entries.
            ReDim afSwingIndex(lEndRec)
            ' A negative limit move is rejected. A limit of 0 is accepted and yields all-zero
            ' output through the test below.
            If (fLimitMove < 0) Then Exit Function

            If ((lEndRec > UBound(afOpen)) Or (lEndRec > UBound(afClose)) Or _
                (lEndRec > UBound(afHigh)) Or (lEndRec > UBound(afLow))) Then Exit Function

            'Calculate SwingIndex
            If lStartRec >= 1 Then
                lCalcStart = lStartRec
            Else
                lCalcStart = 1
            End If

            For i = lCalcStart To lEndRec
                'if( Abs(H-C1) > Abs(L-C1) ) K = Abs( H - C1 )
                'else K = Abs( L - C1 )
                If (Abs(afHigh(i) - afClose(i - 1)) > Abs(afLow(i) - afClose(i - 1))) Then
                    K = Abs(afHigh(i) - afClose(i - 1))
                Else
                    K = Abs(afLow(i) - afClose(i - 1))
                End If

                'R  = Abs( High - Close )
                R = Abs(afHigh(i) - afClose(i - 1))

                'A  = Abs( Low  - Close )
                A = Abs(afLow(i) - afClose(i - 1))

                'B  = Abs( High - Low )
                B = Abs(afHigh(i) - afLow(i))

                'if( R > A & R > B )	 X  = R - .5 * A + .25 * Abs( Close - Open )
                If ((R > A) And (R > B)) Then
                    C = R - 0.5 * A + 0.25 * Abs(afClose(i - 1) - afOpen(i - 1))
                Else

                    'else if( A > B & A > R )	 X  = A - .5 * R + .25 * Abs( Close - Open )
                    If ((A > B) And (A > R)) Then
                        C = A - 0.5 * R + 0.25 * Abs(afClose(i - 1) - afOpen(i - 1))

                    Else
                        'else X  = B + .25 * Abs( Close - Open )
                        C = Abs(afHigh(i) - afLow(i)) + 0.25 * Abs(afClose(i - 1) - afOpen(i - 1))
                    End If
                End If

                'if( X == 0 | Limit == 0 ) SI = 0
                If (C = 0 Or fLimitMove = 0 Or afClose(i) = FLT_FLOOR) Then
                    ' A zero C, a zero limit move or a close flagged FLT_FLOOR gives 0 instead of
                    ' dividing.
                    afSwingIndex(i) = 0
                Else
                    'else SI = 50 * (C1 - C + .5 * (C1 - COP1) + .25 * (C - COP)) / X * K / Limit
                    afSwingIndex(i) = 50 * (afClose(i - 1) - afClose(i) + 0.5 * (afClose(i - 1) - afOpen(i - 1)) + 0.25 * (afClose(i) - afOpen(i))) / C * K / fLimitMove

                End If

            Next

            indSwingIndex = True

        Catch ex As System.Exception When _
    modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try

    End Function


    '=============================================
    'Trading Channel Index
    '=============================================

    Public Overrides Function indTradingChannelIndex(ByVal lStartRec As Integer, _
                                                     ByVal lNumRec As Integer, _
                                                     ByRef afHigh() As Single, _
                                                     ByRef afLow() As Single, _
                                                     ByRef afClose() As Single, _
                                                     ByVal lPeriod1 As Integer, _
                                                     ByVal lPeriod2 As Integer, _
                                                     ByRef afTCI() As Single) _
                                                     As Boolean

    '*************************************************************************
    'PURPOSE: Computes the Trading Channel Index (TCI)

    'PARAMETERS:
    '       -Start record index to compute
    '       -Number of records to compute
    '       -Array to store High price data
    '       -Array to store Low price data
    '       -Array to store Close price data
    '       -First lookback period
    '       -Second lookback period
    '       -Array to receive computed results

    'NOTES: -The TCI indicator is computed as an exponential moving average of the values
    '        obtained by subtracting the exponential moving average of the typical price
    '        from the typical price value.  The result is divided by 0.015 times the mean
    '        of the absolute value of the deviation which is calculated as the exponential
    '        moving average of the deviations from the ealier calculated exponential average 
    '       -The function returns the number of records computed;
    '        a zero value indicates a calculation error
    '       -Data is returned in the TCI() array
    '*************************************************************************

        Dim sTmp As String
        sTmp = String.Empty
        Try

            Dim CP() As Single          'typical price
            Dim MT() As Single          'subtract typical average from typical price
            Dim ATP() As Single         'average of the typical price
            Dim D() As Single           'subtract typical average from typical price
            Dim Md() As Single          'mean deviation
            Dim RATIO() As Single       'Typical price - average typical price / mean deviation
            Dim k As Integer            'loop counter
            Dim lEndRec As Integer
            Dim bSuccess As Boolean

            'Check for errors
            If (lNumRec <= 0) Then GoTo EarlyExit
            If (lPeriod1 <= 0) Or (lPeriod2 <= 0) Then GoTo EarlyExit
            ' Both periods must fit within the absolute end index. This check runs before lEndRec
            ' is assigned, so it uses the same expression.
            If (lPeriod1 > lStartRec + lNumRec - 1) Or (lPeriod2 > lStartRec + lNumRec - 1) Then GoTo EarlyExit
            lEndRec = lStartRec + lNumRec - 1
            If (lEndRec < 0) Then GoTo EarlyExit

            If ((lEndRec > UBound(afClose)) Or (lEndRec > UBound(afHigh)) Or (lEndRec > UBound(afLow))) Then GoTo EarlyExit

            ' ReDim clears the array. The loops below start at lStartRec + 1, so entries up to
            ' lStartRec stay 0.
            ReDim afTCI(lEndRec)

            'Allocate memory for working arrays
            ReDim CP(lEndRec)
            ReDim MT(lEndRec)
            ReDim ATP(lEndRec)
            ReDim D(lEndRec)
            ReDim Md(lEndRec)
            ReDim RATIO(lEndRec)

            'Calculate typical prices
            bSuccess = indTypicalPrice(lStartRec, lNumRec, afClose, afHigh, afLow, CP)
            If Not bSuccess Then GoTo EarlyExit

            'Calculate average typical prices
            bSuccess = indExpMovAvg(lStartRec, lNumRec, CP, lPeriod1, ATP)
            If Not bSuccess Then GoTo EarlyExit

            'Calculate typical average prices
            For k = (lStartRec + 1) To (lStartRec + lNumRec - 1)
                ' k is compared with lPeriod1 as an absolute index, not as an offset from
                ' lStartRec. Records below index lPeriod1 get 0.
                If k >= lPeriod1 Then
                    MT(k) = ATP(k) + ATP(k - 1)
                Else
                    MT(k) = 0
                End If
            Next

            'Calculate D values
            For k = (lStartRec + 1) To (lStartRec + lNumRec - 1)
                D(k) = CP(k) - MT(k)
            Next

            'Calculate mean deviations
            bSuccess = indExpMovAvg(lStartRec + 1, lNumRec - 1, D, lPeriod1, Md)
            If Not bSuccess Then GoTo EarlyExit
            For k = (lStartRec + 1) To (lStartRec + lNumRec - 1)
                If k >= lPeriod1 Then
                    D(k) = Md(k) + Md(k - 1)
                Else
                    D(k) = 0
                End If
            Next

            'Calculate RATIO values
            For k = (lStartRec + 1) To (lStartRec + lNumRec - 1)
                ' A zero deviation gives 0 instead of dividing.
                If (D(k) = 0) Then
                    RATIO(k) = 0
                Else
                    ' Example: CP - MT of 3 with D of 200 gives 3 / (0.015 * 200) = 1.
                    RATIO(k) = (CP(k) - MT(k)) / (0.015 * D(k))
                End If
            Next

            'Calculate Trading Channel Index
            bSuccess = indExpMovAvg(lStartRec + 1, lNumRec - 1, RATIO, lPeriod2, Md)
            If Not bSuccess Then GoTo EarlyExit

            For k = (lStartRec + 1) To (lStartRec + lNumRec - 1)
                If k >= lPeriod2 Then
                    afTCI(k) = Md(k) + Md(k - 1)
                Else
                    afTCI(k) = 0
                End If
            Next

            indTradingChannelIndex = True


        Catch ex As System.Exception When _
    modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try

        Exit Function
' Every GoTo EarlyExit lands here and leaves the return value at its default False.
EarlyExit:
    End Function

    '==================================
    'Trading Range
    '==================================

    Public Overrides Function indTradingRange(ByVal nStartRec As Integer, _
                                               ByVal nNumRec As Integer, _
                                               ByRef afHigh() As Single, _
                                               ByRef afLow() As Single, _
                                               ByRef afTradingRange() As Single) _
                                               As Boolean
    '*************************************************************************
    'PURPOSE: Computes the Trading Range For one Time Period from the High and
    '       Low Values

    'PARAMETERS:
    '       -Start record index to compute
    '       -Number of records to calculate
    '       -Array containing high price data
    '       -Array containing low price data
    '       -Array to receive calculated results

    'NOTES: -The function returns the number of records computed;
    '        a zero value indicates a calculation error
    '       -Data is returned in the TradingRange array
    '*************************************************************************

        Dim sTmp As String
        sTmp = String.Empty
        Try

            Dim nIndex As Integer       'Loop counter
            Dim nEndRec As Integer

            'Check for errors
            If nNumRec <= 1 Then GoTo EarlyExit
            ' ReDim without Preserve clears the array before it is seeded.
            ReDim afTradingRange(nStartRec + nNumRec - 1)

            'Set values at beginning of requested range to FLT_FLOOR
            For nIndex = 0 To nStartRec + 1
                afTradingRange(nIndex) = FLT_FLOOR
            Next

            nEndRec = nStartRec + nNumRec - 1

            'Calculate Trading Range
            For nIndex = (nStartRec + 1) To nEndRec
                ' A zero previous range leaves the entry as it was.
                If (afHigh(nIndex - 1) - afLow(nIndex - 1)) <> 0 Then
                    ' Example: today's range 2 and yesterday's range 4 give 50.
                    afTradingRange(nIndex) = ((afHigh(nIndex) - afLow(nIndex)) / (afHigh(nIndex - 1) - afLow(nIndex - 1))) * 100
                End If
            Next

            indTradingRange = True

        Catch ex As System.Exception When _
    modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try

EarlyExit:
    End Function

    '=================================
    'Trading Range To Close
    '=================================
    Public Overrides Function indTradingRangeToClose(ByVal nStartRec As Integer, _
                                                     ByVal nNumRec As Integer, _
                                                     ByRef afHigh() As Single, _
                                                     ByRef afLow() As Single, _
                                                     ByRef afClose() As Single, _
                                                     ByRef afTradingRange() As Single) _
                                                     As Boolean

    '*************************************************************************
    'PURPOSE: Computes the Trading Range - Close

    'INPUT: -StartRec: start record index to compute
    '       -NumRec: number of records to calculate
    '       -High: array containing high price data
    '       -Low: array containing low price data
    '       -Close: array containing close price data

    'RETURNS: Number of records computed; a zero value indicates a calculation error

    'OUTPUT: -TradingRange containing calculated results
    '*************************************************************************

        Dim sTmp As String
        sTmp = String.Empty
        Try

            Dim nIndex As Integer       'Loop counter

            ' ReDim clears the array. The loop starts at nStartRec + 1, so the entry at nStartRec
            ' stays 0.
            ReDim afTradingRange(nStartRec + nNumRec - 1)

            'Calculate Trading Range
            For nIndex = (nStartRec + 1) To (nStartRec + nNumRec - 1)
                ' A zero range leaves the entry at 0.
                If (afHigh(nIndex) - afLow(nIndex)) <> 0 Then
                    ' Example: high 12, low 10 and close 11.5 give (0.5 / 2) * 100 = 25. A close
                    ' at the high gives 0 and a close at the low gives 100.
                    afTradingRange(nIndex) = ((afHigh(nIndex) - afClose(nIndex)) / (afHigh(nIndex) - afLow(nIndex))) * 100
                End If
            Next

            indTradingRangeToClose = True

        Catch ex As System.Exception When _
    modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try

EarlyExit:
    End Function


    '================================
    'Trend Intensity Index
    '================================
    Public Overrides Function indTrendIntensityIndex(ByVal nStartRec As Integer, _
                                                     ByVal nNumRec As Integer, _
                                                     ByRef afClose() As Single, _
                                                     ByVal nMajorPeriod As Integer, _
                                                     ByVal nMinorPeriod As Integer, _
                                                     ByRef afTII() As Single) _
                                                     As Boolean

    '*************************************************************************
    'PURPOSE: Computes the trend intensity index

    'PARAMETERS:
    '       -Start record index to compute
    '       -Number of records to compute
    '       -Array to store Close price data
    '       -Major lookback period
    '       -Minor lookback period
    '       -Array to receive calculated results

    'NOTES: -The function returns the number of records computed;
    '        a zero value indicates a calculation error
    '       -Data is returned in the TII() array
    '*************************************************************************

        Dim sTmp As String
        sTmp = String.Empty
        Try

            Dim f() As Single
            ' Double accumulators keep the drift from repeated adding and subtracting smaller than
            ' Single would.
            Dim s As Double
            Dim d As Double
            Dim i As Integer
            Dim bSuccess As Boolean

            'Check for errors
            If (nNumRec <= (nMajorPeriod + nMinorPeriod)) Then GoTo EarlyExit
            If nMinorPeriod <= 0 Or nMajorPeriod <= 0 Then GoTo EarlyExit

            'Find simple moving average
            bSuccess = indSimpleMovAvg(nStartRec, nNumRec, afClose, nMajorPeriod, f)
            If Not bSuccess Then
                indTrendIntensityIndex = False
                GoTo EarlyExit
            End If

            'Starting values
            ReDim afTII(nStartRec + nNumRec - 1)
            ' The seed window is the nMinorPeriod records that follow the first nMajorPeriod
            ' records. d sums the distances of closes above the SMA and s sums the distances of
            ' closes at or below it.
            For i = nStartRec + nMajorPeriod To (nStartRec + nMajorPeriod + nMinorPeriod - 1)
                If afClose(i) > f(i) Then
                    d = d + (afClose(i) - f(i))
                Else
                    s = s + (f(i) - afClose(i))
                End If
            Next

            ' This is a sliding window. The record leaving the nMinorPeriod window is removed from
            ' its sum and the new record is added, so d and s always cover the last nMinorPeriod
            ' records.
            For i = (nStartRec + nMajorPeriod + nMinorPeriod) To (nStartRec + nNumRec - 1)
                If afClose(i - nMinorPeriod) > f(i - nMinorPeriod) Then
                    d = d - (afClose(i - nMinorPeriod) - f(i - nMinorPeriod))
                Else
                    s = s - (f(i - nMinorPeriod) - afClose(i - nMinorPeriod))
                End If

                ' A close equal to the SMA takes the s branch and adds 0.
                If afClose(i) > f(i) Then
                    d = d + (afClose(i) - f(i))
                Else
                    s = s + (f(i) - afClose(i))
                End If

                If (d + s) <> 0 Then
                    ' Example: d 6 and s 2 give 100 * 6 / 8 = 75.
                    afTII(i) = 100 * (d / (d + s))
                Else
                    ' When both sums are 0 the previous value is carried forward; on the first
                    ' computed record that value is 0 from the ReDim.
                    afTII(i) = afTII(i - 1)
                End If
            Next

            indTrendIntensityIndex = True

        Catch ex As System.Exception When _
    modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try

EarlyExit:
    End Function

    '=================================================
    'Triangular Moving Average
    '=================================================

    Public Overrides Function indTriangularMovingAverage(ByVal lStartRec As Integer, _
                                                         ByVal lNumRec As Integer, _
                                                         ByRef afPrice() As Single, _
                                                         ByVal lPeriods As Integer, _
                                                         ByRef afTMA() As Single) _
                                                         As Boolean

    '*************************************************************************
    'PURPOSE: Computes the triangular moving average

    'PARAMETERS:
    '           -Start record index to compute
    '           -Number of records to compute
    '           -Array to store price data
    '           -Time periods for moving average
    '           -Array to receive calculated results

    'NOTES: -The function returns the number of records computed;
    '        a zero value indicates a calculation error
    '       -Data is returned in the TMA array
    '*************************************************************************

        Dim sTmp As String
        sTmp = String.Empty
        Try

            Dim lEndRec As Integer              'last record index to compute
            Dim fTemp() As Single
            Dim bSuccess As Boolean
            Dim Mp As Integer                   'Middle of the period
            Dim lCurrentRec As Integer

            'Check for errors
            If (lNumRec <= 0) Then GoTo EarlyExit
            If (lPeriods <= 0) Then GoTo EarlyExit
            ' The period must fit within the absolute end index, so a range that starts at 0 needs
            ' more than lPeriods records.
            If (lPeriods > (lStartRec + lNumRec - 1)) Then GoTo EarlyExit
            lEndRec = lStartRec + lNumRec - 1
            If (lEndRec < 0) Then GoTo EarlyExit
            If lEndRec > UBound(afPrice) Then GoTo EarlyExit

            ReDim afTMA(lEndRec)
            ReDim fTemp(lEndRec)

            'Calculate simple moving average
            Mp = Int(lPeriods / 2) + 1

            If lPeriods Mod 2 = 1 Then
                bSuccess = indSimpleMovAvg(lStartRec, lNumRec, afPrice, Mp, fTemp)
                If Not bSuccess Then GoTo EarlyExit

            Else
                bSuccess = indSimpleMovAvg(lStartRec, lNumRec, afPrice, Mp - 1, fTemp)
                If Not bSuccess Then GoTo EarlyExit

            End If

            ' The second pass starts Mp records later and reads fTemp, the first-pass averages, so
            ' it smooths the smoothed series.
            bSuccess = indSimpleMovAvg(lStartRec + Mp, lNumRec - Mp, fTemp, Mp, afTMA)
            If Not bSuccess Then GoTo EarlyExit

            'Redefine SMA values to FLT_FLOOR
            For lCurrentRec = lStartRec To Min(lStartRec + lPeriods, lEndRec)
                If afTMA(lCurrentRec) <= 0 Then afTMA(lCurrentRec) = FLT_FLOOR
            Next

            indTriangularMovingAverage = True
        Catch ex As System.Exception When _
    modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try

EarlyExit:
    End Function

    '================================
    'Typical Price (Formerly "Average Price") 
    '================================

    Public Overrides Function indTypicalPrice(ByVal lStartRec As Integer, _
                                             ByVal lNumRec As Integer, _
                                             ByRef afHigh() As Single, _
                                             ByRef afLow() As Single, _
                                             ByRef afClose() As Single, _
                                             ByRef afTypicalPrice() As Single) _
                                             As Boolean

    '*************************************************************************
    'PURPOSE: Computes the typical price

    'PARAMETERS:
    '        -Start record index to compute
    '        -Number of records to compute
    '        -Array to store High price data
    '        -Array to store Low price data
    '        -Array to store Close price data
    '        -Array to store Typical Price data

    'NOTES: -The function returns the number of records computed;
    '        a zero value indicates a calculation error
    '       -Data is returned in the TypicalPrice array
    '*************************************************************************

        Dim sTmp As String
        sTmp = String.Empty
        Try

            Dim lEndRec As Integer
            Dim i As Integer

            'Check for errors
            If lNumRec <= 0 Then GoTo EarlyExit

            lEndRec = lStartRec + lNumRec - 1
            If lEndRec < 0 Then GoTo EarlyExit
            ' ReDim clears the array before the bounds check, so a failed call still returns
            ' zeroed output.
            ReDim afTypicalPrice(lEndRec)

            If (lEndRec > UBound(afClose)) Or (lEndRec > UBound(afHigh)) Or (lEndRec > UBound(afLow)) Then GoTo EarlyExit

            'Calculate Price
            For i = lStartRec To lEndRec
                ' Example: high 11, low 9 and close 10 give 10.
                afTypicalPrice(i) = (afHigh(i) + afLow(i) + afClose(i)) / 3
            Next i

            indTypicalPrice = True

        Catch ex As System.Exception When _
    modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try

EarlyExit:
    End Function

End Class
