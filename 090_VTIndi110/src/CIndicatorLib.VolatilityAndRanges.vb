Imports System.Runtime.InteropServices
Imports ZenveLor.modCalendar
Imports ZenveLor.modDec
Imports ZenveLor.modOTError
Imports ZenveLor.modTASCError

Partial Public Class CIndicatorLib
    Inherits ZenveLor.CIndicatorLibBase

#Region "Local Constants and Data Structures"

    '   Constants

#End Region 'Local Constants and Data Structures

#Region "Volatility Indicators"

    ' =================================================================================
    '   Volatility Breakout Range
    '
    '   Inputs:     nStartRec   - start index for calculation
    '               nNumRec     - number of records to process
    '               afHigh      - contains the high input data
    '               afLow       - contains the low input data 
    '               afClose     - contains the close input data
    '               nPeriods    - number of days for EMA
    '               fRange      - a float from which to calculate the band
    '
    '   Outputs:    afUpper     - contains the Upper output data
    '               afLower     - contains the Lower output data
    '               afATR       - contains the Average True Range

    Public Overrides Function indVolatilityBreakoutRange(ByVal nStartRec As Integer, _
                                                         ByVal nNumRec As Integer, _
                                                         ByRef afHigh() As Single, _
                                                         ByRef afLow() As Single, _
                                                         ByRef afClose() As Single, _
                                                         ByVal nPeriods As Integer, _
                                                         ByVal fRange As Single, _
                                                         ByRef afUpper() As Single, _
                                                         ByRef afLower() As Single, _
                                                         ByRef afATR() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim nEndRec As Integer
        Dim fSum As Single
        Dim fMA As Single
        Dim i As Integer
        Dim j As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            '-- check for proper number of periods
            If nNumRec <= 0 Then
                fcRetVal = False
                GoTo EarlyExit
            End If
            nEndRec = nStartRec + nNumRec - 1

            ' The period is checked against the end index, not against nNumRec.
            If nPeriods >= nEndRec Or nPeriods <= 0 Then
                fcRetVal = False
                GoTo EarlyExit
            End If

            '-- resize output arrays
            ReDim afUpper(0 To nEndRec)
            ReDim afLower(0 To nEndRec)
            ReDim afATR(0 To nEndRec)

            ' fRange is a percentage of the average true range. fRange 50 with an average of 2.0
            ' puts each band 1.0 from the previous close.
            fRange = fRange / 100

            '-- Cacluate first ma setting upper and lower to FLT_FLOOR
            fSum = 0
            ' FLT_FLOOR marks records with no value. The bands start at nStartRec + nPeriods.
            afUpper(nStartRec) = FLT_FLOOR
            afLower(nStartRec) = FLT_FLOOR
            ' The loop starts one past nStartRec because each true range reads the previous close.
            ' afATR(nStartRec) stays 0 from the ReDim, so the first average divides nPeriods - 1
            ' ranges plus that 0 by nPeriods. The main loop later drops that same 0 first.
            For i = nStartRec + 1 To nStartRec + nPeriods - 1
                '-- first calculate true range
                afATR(i) = ATR(afHigh(i), afLow(i), afClose(i - 1))
                '-- calculate sum of true range's
                fSum = fSum + afATR(i)
                '-- set output values to FLT_FLOOR
                afUpper(i) = FLT_FLOOR
                afLower(i) = FLT_FLOOR
            Next i
            '-- first ma value
            fMA = fSum / nPeriods

            '-- cacluate the rest of the ma, bands and atr
            For j = nStartRec + nPeriods To nEndRec
                '-- upper and lower bands
                afUpper(j) = afClose(j - 1) + fMA * fRange
                ' Both bands use the previous close and the average as it stands before record j's
                ' true range is added, so a record's own range never widens its own band. The
                ' update that follows keeps fMA the mean of the latest nPeriods true ranges. With
                ' nPeriods 3, a mean of 2 over ranges 1, 2 and 3, and a new range of 6, dropping
                ' the 1 gives 2 + (6 - 1) / 3 = 3.67, the mean of 2, 3 and 6.
                afLower(j) = afClose(j - 1) - fMA * fRange
                '-- average true range
                afATR(j) = ATR(afHigh(j), afLow(j), afClose(j - 1))
                '-- ema
                fMA = fMA + (afATR(j) - afATR(j - nPeriods)) / nPeriods
            Next j

            fcRetVal = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Reached only when FilterNativeException accepts the exception. A filter runs before
            ' the stack unwinds, so Marshal.GetExceptionPointers still describes the live
            ' exception. Exceptions the filter rejects pass to the caller. A caught exception
            ' returns False, because fcRetVal is set only as the last step.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

' Every failed check jumps here with fcRetVal still False. Any output not yet resized keeps the
' caller's previous contents.
EarlyExit:

        indVolatilityBreakoutRange = fcRetVal

    End Function

    ' =================================================================================
    '   Accumulation Swing Index
    '
    '   Inputs:     lStartRec       - start index for calculation
    '               lNumRec         - number of records to return
    '               afOpen          - contains open input data
    '               afHigh          - contains high input data
    '               afLow           - contains low input data
    '               afClose         - contains close input data
    '               lPeriods        - number of periods in the moving total
    '               fLimitMove      - limit move (Read the docs to select a value)
    '
    '
    '   Outputs:    afAccSwingIndex - contains the Swing Index
    Public Overrides Function indAccumulationSwingIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                                        ByRef afOpen() As Single, ByRef afHigh() As Single, _
                                                        ByRef afLow() As Single, ByRef afClose() As Single, _
                                                        ByVal lPeriods As Integer, ByVal fLimitMove As Single, _
                                                        ByRef afAccSwingIndex() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim lEndRec As Integer
        Dim afSwingIndex() As Single
        Dim blnOK As Boolean
        Dim lAccumIndex As Integer
        Dim fTotalIndex As Single
        Dim lTotalIndex As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            '-- check for proper number of records
            If lNumRec <= 0 Then
                GoTo EarlyExit
            End If

            '-- check for proper fLimitMove
            If fLimitMove < 0 Then
                GoTo EarlyExit
            End If

            '-- check for proper periods
            If lPeriods <= 0 Then
                GoTo EarlyExit
            End If

            '-- check for proper number of periods
            If lPeriods > lStartRec + lNumRec - 1 Then
                ' lPeriods is compared with the end index, so it may exceed lNumRec when lStartRec
                ' is large.
                GoTo EarlyExit
            End If

            lEndRec = lStartRec + lNumRec - 1

            '-- check that lEndRec makes sense
            If lEndRec < 0 Then
                GoTo EarlyExit
            End If

            '-- resize output array
            ReDim afAccSwingIndex(0 To lEndRec)

            '-- check that the array bounds are satisfied
            If lEndRec > UBound(afOpen) Or lEndRec > UBound(afClose) _
                    Or lEndRec > UBound(afHigh) Or lEndRec > UBound(afLow) Then
                ' The output has already been replaced by a zero-filled array, so a failed bounds
                ' check returns False without the caller's earlier values.
                GoTo EarlyExit
            End If

            '-- resize swing index
            ReDim afSwingIndex(0 To lEndRec)

            '-- calculate the swing index
            blnOK = indSwingIndex(lStartRec, lNumRec, afOpen, afHigh, afLow, afClose, fLimitMove, afSwingIndex)

            If Not blnOK Then GoTo EarlyExit

            '-- accumulation swing index calculation
            For lAccumIndex = lStartRec To lStartRec + lNumRec - 1
                fTotalIndex = 0
                ' Records before index lPeriods - 1 have no full window and stay 0. Each total is
                ' summed afresh, so with lPeriods 3, record 5 sums the swing index of records 3, 4
                ' and 5.
                If lAccumIndex >= lPeriods - 1 Then
                    For lTotalIndex = (lAccumIndex - lPeriods + 1) To lAccumIndex
                        fTotalIndex = fTotalIndex + afSwingIndex(lTotalIndex)
                    Next lTotalIndex
                End If
                afAccSwingIndex(lAccumIndex) = fTotalIndex
            Next lAccumIndex

            fcRetVal = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

EarlyExit:

        indAccumulationSwingIndex = fcRetVal

    End Function

    ' =================================================================================
    '   Aroon Oscillator
    '
    '   Inputs:     lStartRec    As Integer  - start index for calculation
    '               lNumRec     As Integer   - number of records to return
    '               afClose()    As Single   - contains the input data 
    '               lPeriods    As Integer   - number of periods in aroon oscillator
    '
    '   Outputs:    afAroonUp()  As single  - contains the Aroon up 
    '               afAroonDown()  As single - contains the Aroon down
    '               afAroonOsc()  As single  - contains the Aroon oscillator
    Public Overrides Function indAroonOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                      ByRef afClose() As Single, ByVal lPeriods As Integer, _
                                      ByRef afAroonUp() As Single, _
                                      ByRef afAroonDown() As Single, _
                                      ByRef afAroonOsc() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim lIndex As Integer
        Dim lLowInd As Integer
        Dim lHighInd As Integer
        Dim lLookBack As Integer
        Dim fHighest As Single
        Dim fLowest As Single

        Dim sNativeInfo As String = String.Empty

        Try
            '-- check for prpoer number of records
            If lNumRec <= 0 Then
                GoTo EarlyExit
            End If

            '-- check that lEndRec is not negative
            If lStartRec + lNumRec - 1 < 0 Then
                GoTo EarlyExit
            End If

            '-- check that lEndRec and lPeriods do not exceed the array bounds
            If lStartRec + lNumRec - 1 > UBound(afClose) Then
                GoTo EarlyExit
            End If
            If lPeriods > lStartRec + lNumRec - 1 Or lPeriods <= 0 Then
                GoTo EarlyExit
            End If

            '-- resize output arrays
            ReDim afAroonUp(0 To lStartRec + lNumRec - 1)
            ReDim afAroonDown(0 To lStartRec + lNumRec - 1)
            ReDim afAroonOsc(0 To lStartRec + lNumRec - 1)

            '-- loop for calculations
            For lIndex = lStartRec To lStartRec + lNumRec - 1
                '-- calculate for lIndex >= lPeriods
                If lIndex >= lPeriods Then
                    '-- initialize lookback to current
                    lHighInd = lIndex - lPeriods
                    ' The window runs from lIndex - lPeriods to lIndex inclusive, which is
                    ' lPeriods + 1 closes. Each extreme can therefore sit anywhere from 0 to
                    ' lPeriods records back.
                    lLowInd = lIndex - lPeriods

                    fHighest = afClose(lHighInd)
                    fLowest = afClose(lLowInd)

                    '-- find the higest and lowest for the lookback period
                    For lLookBack = lHighInd To lIndex
                        ' Strict comparisons keep the earliest of equal extremes, so a repeated
                        ' high or low counts from its first occurrence and gives a lower Aroon
                        ' value. Because of the ElseIf, a value that sets a new high is never
                        ' tested as a low. Both extremes start from the same close, so such a
                        ' value cannot be below the low.
                        If afClose(lLookBack) > fHighest Then
                            lHighInd = lLookBack
                            fHighest = afClose(lLookBack)
                        ElseIf (afClose(lLookBack) < fLowest) Then
                            lLowInd = lLookBack
                            fLowest = afClose(lLookBack)
                        End If
                    Next lLookBack
                    '-- calculate the aroon values
                    afAroonUp(lIndex) = ((lPeriods - (lIndex - lHighInd)) / lPeriods) * 100#
                    ' An extreme lPeriods back scores 0 and one at lIndex scores 100. With
                    ' lPeriods 10 and the high 2 records back, Aroon up is (10 - 2) / 10 * 100 =
                    ' 80. The oscillator therefore ranges from -100 to 100.
                    afAroonDown(lIndex) = ((lPeriods - (lIndex - lLowInd)) / lPeriods) * 100#
                    afAroonOsc(lIndex) = afAroonUp(lIndex) - afAroonDown(lIndex)
                Else
                    '-- Store the minimum values for the record within the lookback period
                    afAroonUp(lIndex) = FLT_FLOOR
                    ' Records below index lPeriods lack a full window. The test uses the absolute
                    ' index, so this branch also applies to records past lStartRec when lStartRec
                    ' is less than lPeriods.
                    afAroonDown(lIndex) = FLT_FLOOR
                    afAroonOsc(lIndex) = FLT_FLOOR
                End If
            Next lIndex

            fcRetVal = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

EarlyExit:

        indAroonOscillator = fcRetVal

    End Function

#End Region 'Volatility Indicators

#Region "Other Indicators"

    ' =================================================================================
    '   Balance Of Power
    '
    '   Inputs:     lStartRec   As Integer    - start index for calculation
    '               lNumRec     As Integer    - number of records to return
    '               afOpen()    As Single     - contains the input data 
    '               afHigh()    As Single     - contains the input data 
    '               afLow()     As Single     - contains the input data 
    '               afClose()   As Single     - contains the input data 
    '               lPeriods    As Integer    - number of days for SMA
    '
    '   Outputs:    afBOP() As Single         - contains the output data

    Public Overrides Function indBalanceOfPower(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                      ByRef afOpen() As Single, ByRef afHigh() As Single, _
                                      ByRef afLow() As Single, ByRef afClose() As Single, _
                                      ByVal lPeriods As Integer, ByRef afBOP() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim alTemp() As Single
        Dim blnOK As Boolean
        Dim lEndRec As Integer
        Dim i As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            '-- check for proper number of records and periods
            If lNumRec <= 0 Then
                GoTo EarlyExit
            End If

            If lPeriods > lStartRec + lNumRec - 1 _
                            Or lPeriods <= 0 Then
                GoTo EarlyExit
            End If

            '-- check lEndRec makes sense
            lEndRec = lStartRec + lNumRec - 1

            If lEndRec < 0 Then
                GoTo EarlyExit
            End If

            '-- resize output array
            ReDim afBOP(0 To lEndRec)

            '-- check that arrays bounds are within limits
            If lEndRec > UBound(afOpen) Or lEndRec > UBound(afClose) _
            Or lEndRec > UBound(afHigh) Or lEndRec > UBound(afLow) Then
                GoTo EarlyExit
            End If

            '-- temporary array
            ReDim alTemp(0 To lEndRec)

            '-- calculate bop and load it into alTemp
            For i = lStartRec To lEndRec
                If afHigh(i) - afLow(i) = 0 Then
                    ' A bar with no range scores 0 instead of dividing by zero.
                    alTemp(i) = 0
                Else
                    ' When open and close lie inside the bar, the value stays between -1 and 1.
                    ' Open 10, close 12, high 14 and low 9 give 2 / 5 = 0.4.
                    alTemp(i) = (afClose(i) - afOpen(i)) / (afHigh(i) - afLow(i))
                End If
            Next

            '-- calculate the Simple Moving Average
            blnOK = indSimpleMovAvg(lStartRec, lNumRec, alTemp, lPeriods, afBOP)

            ' The result is whatever indSimpleMovAvg reports. afBOP has already been resized
            ' either way.
            fcRetVal = blnOK

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

EarlyExit:

        indBalanceOfPower = fcRetVal

    End Function


    ' =================================================================================
    '   Chaikin Volatility 
    '
    '   Inputs:     lStartRec                    As Integer    - start index for calculation
    '               lNumRec - number of records  As Integer    - number of records to return
    '               afHigh()                     As Single    - contains the input data 
    '               afLow()                      As Single    - contains the input data
    '               lPeriods - number of periods as Integer    - number of periods to calculate
    '
    '
    '   Outputs:    afChaikinVolatility()       as Single     - contains the output data
    '

    Public Overrides Function indChaikinVolatility(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                                    ByRef afHigh() As Single, ByRef afLow() As Single, _
                                                    ByVal lPeriods As Integer, _
                                                    ByRef afChaikinVolatility() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim lEndRec As Integer
        Dim alTemp() As Single
        Dim afBuff() As Single
        Dim blnOK As Boolean
        Dim i As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            '-- ckeck for invalid NumRecs
            If lNumRec <= 0 Then
                GoTo EarlyExit
            End If

            lEndRec = lStartRec + lNumRec - 1

            '-- check for proper bounds
            If lEndRec < 0 Then
                GoTo EarlyExit
            End If

            '-- resize output array
            ReDim afChaikinVolatility(0 To lEndRec)

            '-- check that arrays bounds are within limits
            If lEndRec > UBound(afHigh) Or lEndRec > UBound(afLow) _
            Then
                GoTo EarlyExit
            End If

            '-- check for proper periods
            If lPeriods <= 0 Or lPeriods > lEndRec Then
                ' These checks come after the output is resized, so failing them returns False
                ' with a zero-filled output. The period is compared with the end index, not with
                ' lNumRec.
                GoTo EarlyExit
            End If

            '-- resize array for the exponential moving average
            ReDim alTemp(0 To lEndRec)
            ReDim afBuff(0 To lEndRec)

            '-- high minus low
            For i = lStartRec To lEndRec
                alTemp(i) = afHigh(i) - afLow(i)
            Next

            '-- find the exponential moving average
            blnOK = indExpMovAvg(lStartRec, lNumRec, alTemp, lPeriods, afBuff)

            '-- Chikin Volattiliy Calulation
            If blnOK Then
                For i = lStartRec To lEndRec
                    afChaikinVolatility(i) = 0.0# 'default value for records less than lPeriod
                    If i >= lPeriods Then
                        ' A zero past EMA leaves the default 0 instead of dividing by zero.
                        If afBuff(i - lPeriods) <> 0 Then
                            ' This is the percent change of the high-low EMA over lPeriods
                            ' records. An EMA of 3 now against 2 lPeriods ago gives (3 - 2) / 2 *
                            ' 100 = 50.
                            afChaikinVolatility(i) = ((afBuff(i) - afBuff(i - lPeriods)) / afBuff(i - lPeriods)) * 100
                        End If
                    End If
                Next i
                ' When indExpMovAvg fails, True is never set and the output stays zero-filled.
                fcRetVal = True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

EarlyExit:

        indChaikinVolatility = fcRetVal

    End Function


    ' =================================================================================
    '   Detrended Price Oscillator
    '
    '   Inputs:     lStartRec   As Integer    - start index for calculation
    '               lNumRec     As Integer    - number of records to return
    '               afClose()   As Single     - contains the input data 
    '               lPeriods    As Integer    - number of periods for Simple Moving Average
    '
    '   Outputs:    afDPO()     As Single     - contains the output data


    Public Overrides Function indDetrendedPriceOscillator(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                          ByRef afClose() As Single, ByVal lPeriods As Integer, _
                                          ByRef afDPO() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim alTemp() As Single
        Dim blnOK As Boolean
        Dim lMAOffSet As Integer
        Dim i As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            '-- check for proper number of records and periods
            If lNumRec <= 0 Then
                GoTo EarlyExit
            End If

            If lPeriods <= 0 Then
                GoTo EarlyExit
            End If

            If lPeriods > lStartRec + lNumRec - 1 Then
                GoTo EarlyExit
            End If

            '-- check that the lEndRec, within the bounds
            If (lStartRec + lNumRec - 1) < 0 Then
                GoTo EarlyExit
            End If
            If lStartRec + lNumRec - 1 > UBound(afClose) Then
                GoTo EarlyExit
            End If

            '-- resize output arrays
            ReDim alTemp(0 To lStartRec + lNumRec - 1)
            ReDim afDPO(0 To lStartRec + lNumRec - 1)

            ' This is half the period rounded down, plus one. lPeriods 20 and lPeriods 21 both
            ' give 11.
            lMAOffSet = CInt(Int(lPeriods / 2)) + 1

            '-- calculate the aiverage and return in alTemp
            blnOK = indSimpleMovAvg(lStartRec, lNumRec, afClose, lPeriods, alTemp)

            If blnOK Then
                For i = lStartRec To lStartRec + lNumRec - 1
                    ' Output starts once i - lMAOffSet reaches lPeriods - 1. With lPeriods 20 the
                    ' first value is at record 30, and it subtracts the moving average stored at
                    ' record 19 from close 30.
                    If i >= lPeriods + lMAOffSet - 1 Then
                        afDPO(i) = afClose(i) - alTemp(i - lMAOffSet)
                    Else
                        ' Earlier records get 0 here, not FLT_FLOOR.
                        afDPO(i) = 0#
                    End If
                Next i
                fcRetVal = True

            End If

            afDPO = afDPO

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

EarlyExit:

        indDetrendedPriceOscillator = fcRetVal

    End Function

    ' =================================================================================
    '   Donchian Channels 
    '
    '   Inputs:     nStartRec  As Integer    - start index for calculation
    '               nNumRec    As Integer    - number of Records      
    '               afHigh()   As Single     - contains the input data 
    '               afLow()    As Single     - contains the input data
    '               nPeriods   As Integer    - number of periods to calculate
    '               nOffset    As Integer    - number of periods to offset 
    '
    '   Outputs:    afHighResult() As Single - contains the highest High 
    '               afLowResult() As Single  - contains the lowest Low

    Public Overrides Function indDonchianChannels(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                       ByRef afHigh() As Single, ByRef afLow() As Single, _
                                       ByVal nPeriods As Integer, ByVal nOffset As Integer _
                                       , ByRef afHighResult() As Single, ByRef afLowResult() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim blnOK As Boolean
        Dim i As Integer
        Dim lEndOffset As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            '-- check for proper number of records and periods
            If nNumRec <= 0 Then
                fcRetVal = False
                GoTo EarlyExit
            End If

            If nPeriods < 1 Then
                fcRetVal = False
                GoTo EarlyExit
            End If

            If nOffset < 0 Then
                fcRetVal = False
                GoTo EarlyExit
            End If

            '-- highest high
            blnOK = indHighestHigh(nStartRec, nNumRec, afHigh, nPeriods, afHighResult)

            ' If the highest high fails, the low output is left untouched.
            If Not blnOK Then
                fcRetVal = False
                GoTo EarlyExit
            End If

            '-- lowest low
            blnOK = indLowestLow(nStartRec, nNumRec, afLow, nPeriods, afLowResult)

            ' If the lowest low fails, afHighResult has already been filled even though the
            ' function returns False.
            If Not blnOK Then
                GoTo EarlyExit
            End If

            '-- shift results for offset if neccessary
            If nOffset > 0 Then

                '-- shift results
                For i = nStartRec + nNumRec - 1 To nStartRec + nOffset Step -1
                    ' The shift runs from the last record down, so each source nOffset records
                    ' back is read before it is overwritten. A forward pass would copy already
                    ' shifted values again. With nOffset 2, record 10 takes record 8, then 9 takes
                    ' 7, and so on down to nStartRec + 2.
                    afHighResult(i) = afHighResult(i - nOffset)
                    afLowResult(i) = afLowResult(i - nOffset)
                Next i

                ' Min keeps the fill inside the range when nOffset is at least nNumRec. In that
                ' case the shift loop never runs and every record becomes FLT_FLOOR. With nNumRec
                ' 3 and nOffset 5 the fill stops at nStartRec + 2.
                lEndOffset = System.Math.Min(nStartRec + nOffset - 1, nStartRec + nNumRec - 1)
                For i = nStartRec To lEndOffset
                    afHighResult(i) = FLT_FLOOR
                    afLowResult(i) = FLT_FLOOR
                Next i

            End If

            fcRetVal = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

EarlyExit:

        indDonchianChannels = fcRetVal

    End Function


    ' =================================================================================
    '   Fibonacci retracements
    '
    '   Purpose:    Take the outputs of Flibonacci TimeZone ,and determines the
    '               retracements
    '
    '
    '   Inputs:     lStartRec    As Integer    - start index for calculation
    '               lNumRec      As Integer    - number of Records   
    '               afHigh()     As Single     - contains the input data
    '               afLow()      As Single     - contains the input data 
    '               anPeaks()    As Integer    - contains the indexes from fibonacci time zones
    '                                            (contains index to the Peaks)
    '               anValleys()  As Integer    - contains the indexes from fibonacci time zones 
    '                                            (contains index to the Valleys)
    '
    '   Outputs:    afUpperLevel() As Single   - contains the highest level 
    '               afLowerLevel() As Single   - contains the lowest level
    '               afThreeEights() As Single  - contains the result 3/8
    '               afFourEights() As Single   - contains the result 4/8
    '               afFiveEights() As Single   - contains the result 5/8
    Public Overrides Function indFibonacciRetracements(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                        ByRef afHigh() As Single, ByRef afLow() As Single, _
                                        ByRef anPeaks() As Integer, ByRef anValleys() As Integer, _
                                        ByRef afUpperlevel() As Single, ByRef afLowerLevel() As Single, _
                                        ByRef afThreeEights() As Single, ByRef afFourEights() As Single, _
                                        ByRef afFiveEights() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim fDiff As Single
        Dim lIndex As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            '-- check for proper index
            If lNumRec <= 0 Then
                GoTo EarlyExit
            End If

            '-- check that lEndRec make sense
            If lStartRec + lNumRec - 1 < 0 Then
                GoTo EarlyExit
            End If

            '-- resize output arrays
            ReDim afUpperlevel(0 To lStartRec + lNumRec - 1)
            ReDim afLowerLevel(0 To lStartRec + lNumRec - 1)
            ReDim afThreeEights(0 To lStartRec + lNumRec - 1)
            ReDim afFourEights(0 To lStartRec + lNumRec - 1)
            ReDim afFiveEights(0 To lStartRec + lNumRec - 1)

            '-- find the levels using the levels function
            If Not GetLevels(afHigh, afLow, anPeaks, anValleys, afUpperlevel, afLowerLevel) Then
                ' The five outputs were resized above, so a failure here still returns them
                ' replaced.
                GoTo EarlyExit
            End If

            '-- find the differences
            For lIndex = lStartRec To lStartRec + lNumRec - 1
                fDiff = afUpperlevel(lIndex) - afLowerLevel(lIndex)
                '-- calculate retracements
                afThreeEights(lIndex) = afLowerLevel(lIndex) + 0.375 * fDiff
                afFourEights(lIndex) = afLowerLevel(lIndex) + 0.5 * fDiff
                afFiveEights(lIndex) = afLowerLevel(lIndex) + 0.625 * fDiff

            Next lIndex

            fcRetVal = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

EarlyExit:

        indFibonacciRetracements = fcRetVal

    End Function


    ' =================================================================================
    '   Force Index
    '
    '   Inputs:     lStartRec        - start index for calculation
    '               lNumRec          - number of records
    '               afClose          - contains the close input data 
    '               afVolume         - contains the volume data
    '
    '   Outputs:    afForceIndex     - contains the Force Index output data

    Public Overrides Function indForceIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                                        ByRef afClose() As Single, ByRef afVolume() As Single, _
                                                        ByRef afForceIndex() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim i As Integer
        Dim lStartIndex As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            '-- check for proper index
            If lNumRec <= 0 Then
                GoTo EarlyExit
            End If

            '-- check lEndRec makes sense
            If lStartRec + lNumRec - 1 < 0 Then
                GoTo EarlyExit
            End If

            '-- check that the array bounds are within limits
            If lStartRec + lNumRec - 1 > UBound(afClose) _
                                    Or lStartRec + lNumRec - 1 > UBound(afVolume) Then
                GoTo EarlyExit
            End If

            '-- resize output array
            ReDim afForceIndex(0 To lStartRec + lNumRec - 1)

            '-- calculating the force index
            If lStartRec >= 1 Then
                lStartIndex = lStartRec
            Else
                ' Record 0 has no previous close, so the loop starts at 1 at the earliest and
                ' record 0 stays 0.
                lStartIndex = 1
            End If

            For i = lStartIndex To lStartRec + lNumRec - 1
                '-- check for the non calculated data
                If afClose(i) = FLT_FLOOR Then
                    ' A close of FLT_FLOOR marks a record with no computed value, and it gives 0
                    ' here instead of a huge difference.
                    afForceIndex(i) = 0
                Else
                    ' A close moving from 50 to 51 on volume 1000 gives 1000. Falling closes give
                    ' a negative force.
                    afForceIndex(i) = (afClose(i) - afClose(i - 1)) * afVolume(i)
                End If
            Next i

            fcRetVal = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

EarlyExit:

        indForceIndex = fcRetVal

    End Function


    ' =================================================================================
    '   Highest High
    '
    '   Purpose:    Scans the input array and returns to the user a value representing
    '               the highest price value found in the last N entries in that array,
    '               where N is defined by the user.
    '
    '
    '   Inputs:     nStartRec       As Integer  - Index of record which marks the
    '                                             start of the look-back period
    '               nNumRec         As Integer  - number of valid records to process
    '                                             in afHighestHigh
    '               afHigh          As Single() - array containing the input data
    '               nPeriods        As Integer  - number of periods to look back
    '               afHighestHigh   As Single() - OPTIONAL array to store highest high
    '                                             values in
    '   Outputs:    afHighestHigh   As Single() -OPTIONAL contains the input data with
    '                                             infinite lookback
    Public Overrides Function indHighestHigh(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                   ByRef afHigh() As Single, ByVal nPeriods As Integer, _
                                   ByRef afHighestHigh() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim fHigh As Single
        Dim nIndex As Integer
        Dim i As Integer

        '-- number of records in the first lookback scan
        Dim nUpperBound As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            nUpperBound = System.Math.Min(nPeriods, nNumRec)

            ' Failing any check returns False before the output is touched. After this, ReDim
            ' Preserve keeps values already stored below nStartRec and cuts a longer array down to
            ' the range end.
            If (nNumRec <= 0) Or (nPeriods < 1) Or (nStartRec < 0) Then
                GoTo EarlyExit
            End If

            '-- expand output array to fit input range
            ReDim Preserve afHighestHigh(0 To nStartRec + nNumRec - 1)

            '-- use known highest high values for first scan lookback (since it's quicker)
            '-- find the initial highest high
            fHigh = afHigh(nStartRec)
            ' The first nUpperBound records get a running high over a partial window. With
            ' nPeriods 5, record nStartRec + 2 holds the highest of the first three highs.
            For nIndex = nStartRec To (nStartRec + nUpperBound - 1)
                If (afHigh(nIndex) > fHigh) Then
                    fHigh = afHigh(nIndex)
                End If
                '-- store the highest value so far for the record within the lookback period
                afHighestHigh(nIndex) = fHigh
            Next


            ' From here the window for nIndex runs from nIndex - nPeriods + 1 to nIndex. The
            ' current high is searched for again only when the value leaving the window equals it;
            ' otherwise the high is still inside. A leaving value that merely equals the high also
            ' triggers the rescan, which gives the same result. When nPeriods exceeds nNumRec this
            ' loop does not run, and every record keeps the running high from the first scan.
            For nIndex = (nStartRec + nPeriods) To nStartRec + nNumRec - 1
                '-- If current highest high is no longer in the look back period, then find a new highest high
                If (afHigh(nIndex - nPeriods) = fHigh) Then
                    ' The rescan starts at the oldest record still in the window and stops before
                    ' nIndex, which is compared next.
                    fHigh = afHigh(nIndex - nPeriods + 1)
                    For i = nIndex - nPeriods + 2 To nIndex - 1
                        If (afHigh(i) > fHigh) Then
                            fHigh = afHigh(i)
                        End If
                    Next
                End If

                '-- check new high value
                If (afHigh(nIndex) > fHigh) Then fHigh = afHigh(nIndex)
                afHighestHigh(nIndex) = fHigh
            Next


            fcRetVal = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

EarlyExit:

        indHighestHigh = fcRetVal

    End Function

    ' =================================================================================
    '   Historical Volatility
    '
    '   Inputs:     nStartRec As Integer       - start index for calculation
    '               nEndRec As Integer         - end index for calculation
    '               afClose() As Single        - contains the input data
    '
    '   Output:     afHistoricalVolatility()   - contains the annualized output data
    '
    Public Overrides Function indHistoricalVolatility(ByVal nStartRec As Integer, _
                                             ByVal nEndRec As Integer, _
                                             ByRef afClose() As Single, _
                                             ByRef afHistoricalVolatility() As Single) As Boolean

        Dim fcRetVal As Boolean

        Dim afTemp() As Single
        Dim fAnnfactor As Single
        Dim lIndex As Integer
        Dim lStdDevIndex As Integer
        Dim lIdx1 As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            '-- check that the start and end record makes sense
            If nEndRec < nStartRec Then
                ' nEndRec equal to nStartRec is allowed, and the output is resized to nEndRec + 1
                ' records.
                fcRetVal = False
                GoTo EarlyExit
            End If

            '-- resize output array
            ReDim afHistoricalVolatility(0 To nEndRec)
            ReDim afTemp(0 To nEndRec)

            '-- calculate the price rate of change and load it into the array of afTemp
            If Not indPriceRateOfChange(0, nEndRec + 1, afClose, 1, afTemp) Then
                fcRetVal = False
                GoTo EarlyExit
            End If

            '-- convert the price rate of change to the decimal equivalents
            For lIndex = 0 To nEndRec
                ' Dividing by 100 turns a 2 percent change into 0.02.
                afTemp(lIndex) = afTemp(lIndex) / 100
            Next lIndex

            '-- start index of standard deviation when elements left in output is 10 or greater
            '-- the standard deviation is taken over 10 elements while the output array is 10
            '-- element back from the end. when there are ten elements or more, we do 10 back
            '-- and take the standard deviation of the next 10. when there are less than 10
            '-- elements left over, we just set it to the beginning (recalculate the complete
            '-- standard deviation). we dont calculate when there are less then 10 elements
            '-- left over, we want the first output value to be the moving standard deviation.
            lStdDevIndex = System.Math.Max(nStartRec - 10, 0)

            '-- calculate the the standard deviation
            If Not indStdDev(lStdDevIndex, nEndRec - lStdDevIndex + 1, afTemp, 10, afHistoricalVolatility) Then
                fcRetVal = False
                GoTo EarlyExit
            End If

            '-- calculate the annual factor
            fAnnfactor = CSng(System.Math.Sqrt(260))

            '-- convert the standard deviation to an annualized output
            For lIdx1 = nStartRec To nEndRec
                ' This scales by the square root of 260 periods a year, about 16.12, so a
                ' per-record standard deviation of 0.01 becomes about 0.161. Only nStartRec to
                ' nEndRec are scaled. Records from the standard deviation start up to nStartRec
                ' keep unscaled values.
                afHistoricalVolatility(lIdx1) = afHistoricalVolatility(lIdx1) * fAnnfactor
            Next lIdx1

            fcRetVal = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

EarlyExit:

        indHistoricalVolatility = fcRetVal

    End Function

#End Region 'Other Indicators

End Class
