' Computes the Klinger volume oscillator, a time series forecast, and several seasonality profiles
' for the indicator class. Results are written into ByRef arrays, and each function returns a
' Boolean that is True on success. The Klinger oscillator chains its volume-force calculation into
' three indExpMovAvg calls. The forecast adds the two outputs of indLinearRegressionSlope. For
' seasonality, SeasonalityPerDay averages one-bar rate of change by record position within each
' calendar year, optionally minus a reference series; Seasonality maps that profile back onto
' every record, and Seasonality2 averages date-keyed segments over a floating window. Exceptions
' accepted by the native-exception filter are logged rather than rethrown.
Option Strict Off
Option Explicit On

Imports System
Imports System.Math
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports ZenveLor
Imports VelnoMex

Partial Public Class CIndicatorLib
    Inherits CIndicatorLibBase
    '*******************************************************************************
    'To avoid underflow errors when a series value was extremely small. 
    '     -3.4028235E+38 only replaces the extremelysmall value, not propagate it
    ' to neighbours.
    '*******************************************************************************

    '*************************************************************************
    'ABSTRACT             : This procedure calculates Klinger volume oscillator as the difference between two,
    '                       independently calculated exponential moving averages.
    'INPUT PARAMS         : nStartBar = Start bar
    '                       nEndBar   = End bar
    '                       nPeriods  = Number of period
    '                       afHigh() = Array containing high price values
    '                       afLow()  = Array containing low price values
    '                       afClose()  = Array containing close price values
    '                       afVolume() = Array containing volume values
    'OUTPUT PARAMS        : afKlingerOscillator = Contains Klinger Volume Oscillator, calculated for each bar
    '                       afTrigger = Contains Triger values
    Public Overrides Function indKlingerOscillator(ByVal nStartBar As Integer, _
                            ByVal nEndBar As Integer, _
                            ByVal nPeriods As Integer, _
                            ByRef afHigh() As Single, _
                            ByRef afLow() As Single, _
                            ByRef afClose() As Single, _
                            ByRef afVolume() As Single, _
                            ByRef afKlingerOscillator() As Single, _
                            ByRef afTrigger() As Single) As Boolean

        ' Handed to the exception filter in the Catch clause; whatever it then holds is appended
        ' to the logged stack text.
        Dim nErrCode As String = String.Empty
        Try
            Dim lBar As Integer
            Dim lBar2 As Integer
            Dim afSum() As Single        'Sum of high, low, close
            Dim afHLRange() As Single    'High-low range
            Dim afCMRange() As Single    'Cumulative measurement values of afHLRange
            Dim anTrend() As Integer     'Measurement of high-low sum difference
            Dim afVF() As Single
            Dim afSignal() As Single
            Dim afMac() As Single
            indKlingerOscillator = False

            ' The locals start as Nothing, so ReDim Preserve just allocates zero-filled arrays of
            ' nEndBar + 1 elements, while the two ByRef outputs keep existing values up to that
            ' size. This runs before validation, so the outputs are resized even when the call
            ' then exits with False.
            ReDim Preserve afSum(nEndBar)
            ReDim Preserve anTrend(nEndBar)
            ReDim Preserve afHLRange(nEndBar)
            ReDim Preserve afCMRange(nEndBar)
            ReDim Preserve afVF(nEndBar)
            ReDim Preserve afSignal(nEndBar)
            ReDim Preserve afMac(nEndBar)
            ReDim Preserve afKlingerOscillator(nEndBar)
            ReDim Preserve afTrigger(nEndBar)


            '****************************************************
            'Validate Startbar and Endbar.
            '****************************************************
            If (nStartBar < 0 Or nStartBar > nEndBar) Then
                Exit Function
            End If
            If (nEndBar < 0) Then
                Exit Function
            End If
            If (nEndBar > UBound(afHigh)) Then
                Exit Function
            End If
            ' A period of 0 still passes; nPeriods is used only by the trigger EMA.
            If nPeriods < 0 Then        'check #"no many array elements"
                Exit Function
            End If

            ' Starts one bar after nStartBar because each bar is compared with the previous one;
            ' afSum, anTrend and afCMRange at nStartBar are not filled here and keep 0.
            For lBar = nStartBar + 1 To nEndBar
                afSum(lBar) = afHigh(lBar) + afLow(lBar) + afClose(lBar)

                ' Trend is +1 when the high+low+close sum rises, -1 when it falls, and carries the
                ' previous trend on a tie.
                If afSum(lBar) > afSum(lBar - 1) Then
                    anTrend(lBar) = 1
                ElseIf afSum(lBar) < afSum(lBar - 1) Then
                    anTrend(lBar) = -1
                Else
                    anTrend(lBar) = anTrend(lBar - 1)
                End If

                afHLRange(lBar) = afHigh(lBar) - afLow(lBar)

                ' On a trend flip the cumulative range restarts as today's range plus yesterday's;
                ' otherwise today's range is added. Example: a flip on a bar with range 3 after
                ' range 2 gives 5, and a following bar of range 1 without a flip gives 6.
                If anTrend(lBar) <> anTrend(lBar - 1) Then
                    afCMRange(lBar) = afHLRange(lBar) + afHLRange(lBar - 1)
                ElseIf anTrend(lBar) = anTrend(lBar - 1) Then
                    afCMRange(lBar) = afCMRange(lBar - 1) + afHLRange(lBar)
                End If
                ' A zero cumulative range would divide by zero, so that bar's volume force stays
                ' 0. Otherwise VF = volume × |2·HL/CM − 1| × trend × 100; e.g. volume 1000, HL 2,
                ' CM 8 and trend −1 give 1000 × 0.5 × −1 × 100 = −50000.
                If afCMRange(lBar) <> 0 Then
                    afVF(lBar) = afVolume(lBar) * Abs((2 * (afHLRange(lBar) / afCMRange(lBar))) - 1) * anTrend(lBar) * 100
                End If

            Next
            'calculate 34, 55period exponential moving average of the volume force
            If (indExpMovAvg(nStartBar + 1, nEndBar - (nStartBar + 1) + 1, afVF, 34, afSignal) And _
                indExpMovAvg(nStartBar + 1, nEndBar - (nStartBar + 1) + 1, afVF, 55, afMac)) Then

                'calculate the difference between 34, 55period exponential moving average
                For lBar2 = nStartBar + 1 To nEndBar
                    ' The oscillator is the 34-bar EMA minus the 55-bar EMA of volume force, both
                    ' taken over the nEndBar − nStartBar bars after nStartBar. The And in the
                    ' condition evaluates both EMA calls even when the first one fails.
                    afKlingerOscillator(lBar2) = afSignal(lBar2) - afMac(lBar2)
                Next

                ' The trigger is an EMA of the oscillator over nPeriods. When this call fails,
                ' False is returned.
                If Not (indExpMovAvg(nStartBar + 1, nEndBar - (nStartBar + 1) + 1, afKlingerOscillator, _
                                                                nPeriods, afTrigger)) Then
                    Exit Function
                End If

                ' Reached only when all three EMA calls succeeded.
                indKlingerOscillator = True
            Else
                indKlingerOscillator = False
                Exit Function
            End If
            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nErrCode)
            ' Only exceptions the filter accepts reach this point; after logging, the function
            ' returns its current result value, which is False unless success was already set.
            modOTError.LogError(ex, Err.Number, Err.Description, _
            ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nErrCode, False)
        End Try

    End Function

    ''' <summary>
    ''' Fills nStartBar..nEndBar with the bar-by-bar sum of the two arrays that
    ''' indLinearRegressionSlope produces for the same range and period. Returns False on bad bounds
    ''' or when that helper fails.
    ''' </summary>
    Public Overrides Function indTimeSeriesForecast(ByVal nStartBar As Integer, _
                    ByVal nEndBar As Integer, _
                    ByVal nPeriods As Integer, _
                    ByRef afClose() As Single, _
                    ByRef afTimeSeriesForecast() As Single) As Boolean

        Dim nErrCode As String = String.Empty
        Try
            Dim lBar As Integer
            Dim nLength As Integer
            Dim afSlope() As Single
            Dim afDeviation() As Single
            '**************************************************
            'ValidateStartbar and Endbar
            '**************************************************
            nLength = nEndBar - nStartBar + 1
            ' nLength counts the bars in the range inclusively, so bars 10 to 19 give 10. The
            ' arrays are resized before the checks below, and the output keeps its existing values
            ' up to nEndBar.
            ReDim Preserve afTimeSeriesForecast(nEndBar)
            ReDim Preserve afSlope(nEndBar)
            ReDim Preserve afDeviation(nEndBar)


            indTimeSeriesForecast = False
            'check for unreasonable parameters; if found, bypass calculations
            If nStartBar < 0 Or nStartBar > nEndBar Then
                Exit Function
            End If
            If nEndBar < 0 Then
                Exit Function
            End If
            If nEndBar > UBound(afClose) Then
                Exit Function
            End If
            If nPeriods < 0 Then        'check #"no many array elements"
                Exit Function
            End If
            ' The helper takes a start bar and a count rather than an end bar.
            If indLinearRegressionSlope(nStartBar, nLength, nPeriods, afClose, afSlope, afDeviation) Then
                For lBar = nStartBar To nEndBar
                    afTimeSeriesForecast(lBar) = afDeviation(lBar) + afSlope(lBar)
                Next
                indTimeSeriesForecast = True
            Else
                indTimeSeriesForecast = False
                Exit Function
            End If

            Exit Function
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nErrCode)
            modOTError.LogError(ex, Err.Number, Err.Description, _
            ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nErrCode, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the per-day profile of oDP minus that of oDPReference over the years both series
    ''' cover. Example: oDP spans 2005–2020 and the reference 2010–2023, so a request for 2000–2030
    ''' is narrowed to 2010–2020 before both profiles are built by the single-series overload.
    ''' </summary>
    Public Function SeasonalityPerDay(ByVal oDP As CNSDPBase, _
                                      ByVal oDPReference As CNSDPBase, _
                                      ByVal nStartYear As Integer, _
                                      ByVal nEndYear As Integer, _
                                      ByRef afSeasonalityPerDay() As Single) As Boolean

        Dim nErrCode As String = String.Empty
        Try
            Dim i As Integer, bCalc As Boolean
            Dim afSeasonalityPerDayRef() As Single
            SeasonalityPerDay = False
            'check for unreasonable parameters; if found, bypass calculations
            If oDP.NumRec <= 1 Then
                Exit Function
            End If
            If oDPReference.NumRec <= 1 Then
                Exit Function
            End If
            If nStartYear < Math.Max(oDP.Date(0).Year, oDPReference.Date(0).Year) Then
                nStartYear = Math.Max(oDP.Date(0).Year, oDPReference.Date(0).Year)
            End If
            If nEndYear > Math.Min(oDP.Date(oDP.NumRec - 1).Year, oDPReference.Date(oDPReference.NumRec - 1).Year) Then
                nEndYear = Math.Min(oDP.Date(oDP.NumRec - 1).Year, oDPReference.Date(oDPReference.NumRec - 1).Year)
            End If

            ' AndAlso skips the reference when oDP fails. The reference array is allocated inside
            ' the single-series overload, which also returns False when the narrowed year range is
            ' empty.
            bCalc = SeasonalityPerDay(oDP, nStartYear, nEndYear, afSeasonalityPerDay) AndAlso _
                SeasonalityPerDay(oDPReference, nStartYear, nEndYear, afSeasonalityPerDayRef)

            SeasonalityPerDay = bCalc
            If Not bCalc Then
                Exit Function
            End If
            ' singles seasonality
            For i = 0 To Math.Min(afSeasonalityPerDay.Length, afSeasonalityPerDayRef.Length) - 1
                ' Only the common length is subtracted. Each profile's length comes from its own
                ' series' trade period for the current year, so the lengths can differ, and any
                ' extra tail of oDP's profile is left unadjusted.
                afSeasonalityPerDay(i) = afSeasonalityPerDay(i) - afSeasonalityPerDayRef(i)
            Next
            Exit Function
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nErrCode)
            modOTError.LogError(ex, Err.Number, Err.Description, _
            ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nErrCode, False)
        End Try
    End Function

    ''' <summary>
    ''' Averages the one-bar percent change of a daily, uncompressed series by each record's
    ''' position within its calendar year, so slot k holds the mean change on the k-th record of the
    ''' year across nStartYear..nEndYear. Records are aligned by their count within the year, not by
    ''' calendar date.
    ''' </summary>
    Public Function SeasonalityPerDay(ByVal oDP As CNSDPBase, _
                                      ByVal nStartYear As Integer, _
                                      ByVal nEndYear As Integer, _
                                      ByRef afSeasonalityPerDay() As Single) As Boolean

        Dim nErrCode As String = String.Empty
        Try
            Dim i As Integer, bCalc As Boolean = False
            Dim nLength As Integer, nRecStart As Integer, nRecEnd As Integer, nSum() As Integer
            Dim afROC() As Single, adDates() As Date, nRecYear As Integer
            SeasonalityPerDay = False

            'check for unreasonable parameters; if found, bypass calculations
            If oDP.NumRec <= 1 Then
                Exit Function
            End If

            ' Only daily bars with compression 1 qualify, because the profile has one slot per
            ' daily record.
            If oDP.Periodicity <> enuPeriodicity.enuPeriodDaily OrElse oDP.Compression <> 1 Then
                Exit Function
            End If

            ' The rate of change is taken over one bar, from bar 0 across all NumRec records, and
            ' is passed through CleanData before use.
            If Not indPriceRateOfChange(0, oDP.NumRec, oDP.ArrClose, 1, afROC) Then
                Exit Function
            Else
                CleanData(afROC, False)
            End If

            If nStartYear < oDP.Date(0).Year Then
                nStartYear = oDP.Date(0).Year
            End If

            If nEndYear > oDP.Date(oDP.NumRec - 1).Year Then
                nEndYear = oDP.Date(oDP.NumRec - 1).Year
            End If

            If nStartYear > nEndYear Then
                Exit Function
            End If

            ' The profile length is the difference the trade period reports between 1 January of
            ' the current year, taken from the system clock, and 1 January of the next year. It
            ' does not depend on the requested years.
            nLength = (CType(oDP, COTDPBase).TradePeriodPC.ConvertDateToTBO(New Date(Now.Year + 1, 1, 1)) - CType(oDP, COTDPBase).TradePeriodPC.ConvertDateToTBO(New Date(Now.Year, 1, 1)))
            ReDim afSeasonalityPerDay(nLength - 1)
            ReDim nSum(nLength - 1)
            ' Bar 0 has no earlier close, so its change is cleared before it can enter an average.
            afROC(0) = 0 ' null the first element

            adDates = oDP.ArrDate

            For nRecYear = nStartYear To nEndYear
                ' keep calculation over the number of years in the period
                nRecStart = Array.BinarySearch(adDates, New Date(nRecYear, 1, 1))

                ' When the exact date is missing, BinarySearch returns the bitwise complement of
                ' the insertion point, so Not gives the first record on or after 1 January.
                If nRecStart < 0 Then
                    nRecStart = Not nRecStart
                End If

                ' A year whose first record is record 0 is skipped, which leaves out the opening
                ' year of the series. The end search uses the year of the record found, which is
                ' the next year with data if nRecYear has none.
                If nRecStart > 0 Then
                    nRecEnd = Array.BinarySearch(adDates, New Date(adDates(nRecStart).Year, 12, 31, 23, 59, 59))

                    ' Searching for 31 December 23:59:59 and stepping back one from the insertion
                    ' point gives the last record of that year; e.g. insertion point 260 yields
                    ' record 259.
                    If nRecEnd < 0 Then
                        nRecEnd = (Not nRecEnd) - 1
                    End If

                    If nRecEnd >= oDP.NumRec Then
                        nRecEnd = oDP.NumRec - 1
                    End If

                    For i = nRecStart To nRecEnd
                        ' include each day of the year in the calculation
                        If afROC(i) = FLT_FLOOR Then
                            afROC(i) = 0
                        End If

                        ' Offsets past the profile length are dropped. In the additive branch each
                        ' offset accumulates the plain sum of its changes, and nSum counts how
                        ' many years contributed to it.
                        If (i - nRecStart) < nLength Then
                            If bCalc Then
                                If afSeasonalityPerDay(i - nRecStart) = 0 Then
                                    afSeasonalityPerDay(i - nRecStart) = 1
                                End If
                                afSeasonalityPerDay(i - nRecStart) *= (1 + (afROC(i) / 100))
                            Else
                                afSeasonalityPerDay(i - nRecStart) += afROC(i)
                            End If
                            nSum(i - nRecStart) += 1
                        End If
                    Next
                End If
            Next

            ' Each slot becomes the mean of its contributing years; e.g. +1.0 and −0.5 on the
            ' third record of two years give 0.25. Slots that no year reached are set to 0.
            For i = 0 To nLength - 1
                If nSum(i) > 0 Then
                    If bCalc Then
                        afSeasonalityPerDay(i) = 100 * ((afSeasonalityPerDay(i) ^ (1 / nSum(i))) - 1)
                    Else
                        afSeasonalityPerDay(i) /= nSum(i)
                    End If
                Else
                    afSeasonalityPerDay(i) = 0
                End If
            Next

            SeasonalityPerDay = True

            Exit Function
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nErrCode)
            modOTError.LogError(ex, Err.Number, Err.Description, _
            ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nErrCode, False)
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload below, with Nothing as the reference so only oDP's own per-day profile
    ''' is used.
    ''' </summary>
    Public Function Seasonality(ByVal oDP As CNSDPBase, _
                            ByVal nStartYear As Integer, _
                            ByVal nEndYear As Integer, _
                            ByVal bResetEachYear As Boolean, _
                            ByVal bCumul As Boolean, _
                            ByRef afSeasonality() As Single) As Boolean
        ' Average yearly return over a number of years.
        Dim nErrCode As String = String.Empty
        Try
            Seasonality = Seasonality(oDP, Nothing, nStartYear, nEndYear, bResetEachYear, bCumul, afSeasonality)

            Exit Function
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nErrCode)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + _
                                "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nErrCode, False)
        End Try
    End Function

    ''' <summary>
    ''' Projects the per-day profile back onto every record of oDP. Each record takes the profile
    ''' value at its position within its calendar year, either as it is or compounded into a running
    ''' percent.
    ''' </summary>
    Public Function Seasonality(ByVal oDP As CNSDPBase, _
                            ByVal oDPReference As CNSDPBase, _
                            ByVal nStartYear As Integer, _
                            ByVal nEndYear As Integer, _
                            ByVal bResetEachYear As Boolean, _
                            ByVal bCumul As Boolean, _
                            ByRef afSeasonality() As Single) As Boolean

        Dim nErrCode As String = String.Empty
        Try
            Dim dClose As Single
            Dim nInc As Integer, nRecStart As Integer, nRecEnd As Integer, nRecYear As Integer
            Dim adDates() As Date, afROC() As Single, dPrevClose As Single
            Seasonality = False

            ' The output is sized to NumRec before validation, so a failed call still leaves a
            ' zero-filled array of that size.
            ReDim afSeasonality(oDP.NumRec - 1)

            'check for unreasonable parameters; if found, bypass calculations
            If oDP.NumRec <= 1 Then
                Exit Function
            End If
            If oDPReference Is Nothing Then
                If Not SeasonalityPerDay(oDP, nStartYear, nEndYear, afROC) Then
                    Exit Function
                End If
            Else
                If Not SeasonalityPerDay(oDP, oDPReference, nStartYear, nEndYear, afROC) Then
                    Exit Function
                End If
            End If
            ' goes through the period and calculates the growth for increasing periods
            adDates = oDP.ArrDate
            dClose = 1

            ' Starts one year after the first record, so the records of the opening year keep 0.
            For nRecYear = adDates(0).Year + 1 To adDates(oDP.NumRec - 1).Year
                ' Without a reset, compounding carries across year boundaries; with a reset, each
                ' year starts again from 1.
                If bResetEachYear Then
                    dClose = 1
                End If

                nRecStart = Array.BinarySearch(adDates, New Date(nRecYear, 1, 1))

                If nRecStart < 0 Then
                    nRecStart = Not nRecStart
                End If

                nRecEnd = Array.BinarySearch(adDates, New Date(adDates(nRecStart).Year, 12, 31, 23, 59, 59))

                If nRecEnd < 0 Then
                    nRecEnd = (Not nRecEnd) - 1
                End If

                If nRecEnd >= oDP.NumRec Then
                    nRecEnd = oDP.NumRec - 1
                End If

                For nInc = nRecStart To nRecEnd
                    ' Records past the profile length keep dPrevClose from the previous record, so
                    ' the last value repeats.
                    If (nInc - nRecStart) < afROC.Length Then
                        ' Cumulative mode compounds each day's average and reports the percent
                        ' gain since the last reset. Example: 0.5 then 1.0 give factors 1.005 and
                        ' 1.01505, written as 0.5 and 1.505. Non-cumulative mode writes the
                        ' profile value as it is.
                        If bCumul Then
                            dClose *= 1 + ((afROC(nInc - nRecStart) / 100))
                            dPrevClose = 100 * (dClose - 1)
                        Else
                            dPrevClose = afROC(nInc - nRecStart)
                        End If
                    Else
                        ' numerical error
                    End If
                    afSeasonality(nInc) = dPrevClose
                Next
            Next


            Seasonality = True

            Exit Function
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nErrCode)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + _
                                "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nErrCode, False)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the full overload with no reference series.
    ''' </summary>
    Public Function Seasonality2(ByVal oDP As CNSDPBase, _
                               ByVal nPeriod As enuSeasonalityFloatingPeriod, _
                               ByVal nAlignPeriod As enuPeriodicity, _
                               ByVal nAlignCompression As Short, _
                               ByVal nFloatingPeriodsSize As Integer, _
                               ByVal dStart As Date, _
                               ByVal dEnd As Date, _
                               ByVal bResetEachPeriod As Boolean, _
                               ByVal bCumul As Boolean, _
                               ByRef afSeasonality() As Single) As Boolean
        Dim nErrCode As String = String.Empty
        Try
            Seasonality2 = Seasonality2(oDP, Nothing, nPeriod, nAlignPeriod, nAlignCompression, nFloatingPeriodsSize, dStart, dEnd, _
                                        bResetEachPeriod, bCumul, afSeasonality)

            Exit Function
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nErrCode)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + _
                                "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nErrCode, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds a seasonality series from date-keyed performance segments made by
    ''' BuildSeasonalitySegments. For each segment it averages earlier segments and writes that
    ''' average onto oDP's records from the segment's date onward. nFloatingSize picks the window: 0
    ''' uses all earlier segments, a positive value uses the latest nFloatingSize, and a negative
    ''' value places one average of every segment after the last key.
    ''' </summary>
    Public Function Seasonality2(ByVal oDP As CNSDPBase, _
                            ByVal oDPReference As CNSDPBase, _
                            ByVal nPeriod As enuSeasonalityFloatingPeriod, _
                            ByVal nAlignPeriod As enuPeriodicity, _
                            ByVal nAlignCompression As Short, _
                            ByVal nFloatingSize As Integer, _
                            ByVal dStart As Date, _
                            ByVal dEnd As Date, _
                            ByVal bResetEachYear As Boolean, _
                            ByVal bCumul As Boolean, _
                            ByRef afSeasonality() As Single) As Boolean

        Dim nErrCode As String = String.Empty
        Try
            Dim nRecEnd As Integer, nRecStart As Integer
            Dim nInc As Integer, nIncInner As Integer, afSeasonality2() As Single, oTP As INSTradePeriodPC
            Dim osdSegments As SortedList(Of Date, Single()), i As Integer, nAccum As Single, abPeriodStart() As Boolean

            Seasonality2 = False

            If Not oDP.Period.TimeBased Then
                Exit Function
            End If

            If oDP.NumRec < 0 Then
                Exit Function
            End If

            ' A trade period is looked up only for minute alignment; otherwise oTP is passed to
            ' the segment builder as Nothing.
            If nAlignPeriod = enuPeriodicity.enuPeriodMinutes Then
                oTP = oDP.TradePeriod(nAlignPeriod, nAlignCompression)
            End If

            ' Build the segments of performance to be analysed
            If Not BuildSeasonalitySegments(oDP, oDPReference, nPeriod, oTP, dStart, dEnd, True, False, nFloatingSize < 0, osdSegments) Then
                Exit Function
            End If

            ' The outputs are sized after the segments are built, so an exit here for no segments,
            ' or too few of them, returns False with zero-filled arrays; e.g. nFloatingSize 5 with
            ' 4 segments exits.
            ReDim afSeasonality(oDP.NumRec - 1)
            ReDim abPeriodStart(oDP.NumRec - 1)
            If osdSegments.Count = 0 OrElse (nFloatingSize > 0 AndAlso osdSegments.Count < nFloatingSize) Then
                Exit Function
            End If

            ' With a negative size, one average of every segment is written from the record that
            ' matches the last segment's date. The result is set to True before placement, so a
            ' date with no matching record still returns True with zeros.
            If nFloatingSize < 0 Then
                Seasonality2 = True
                AverageSeasonalitySegments(osdSegments, 0, osdSegments.Count - 1, afSeasonality2)
                nRecEnd = oDP.FindRecordByDate(osdSegments.Keys(osdSegments.Count - 1))
                If nRecEnd < 0 OrElse nRecEnd > oDP.NumRec - 1 Then
                    Exit Function
                End If
                For i = 0 To afSeasonality2.Length - 1
                    If (nRecEnd + i) >= afSeasonality.Length Then
                        Exit For
                    End If

                    afSeasonality(nRecEnd + i) = afSeasonality2(i)
                Next
                Exit Function
            End If

            ' Segment 0 has no earlier segments, so placement starts at 1. For a positive size the
            ' window runs from segment nInc − nFloatingSize to nInc − 1; e.g. size 3 at nInc 5
            ' averages segments 2–4, and values of nInc below the size are skipped.
            For nInc = 1 To osdSegments.Count - 1
                If nFloatingSize = 0 Then
                    nRecStart = 0
                Else
                    nRecStart = nInc - nFloatingSize
                    If nRecStart < 0 Then
                        Continue For
                    End If
                End If

                AverageSeasonalitySegments(osdSegments, nRecStart, nInc - 1, afSeasonality2)
                ' The average lands at the record found for this segment's date. A later segment
                ' overwrites any overlap, and abPeriodStart marks where each segment begins for
                ' the reset below.
                nRecEnd = oDP.FindRecordByDate(osdSegments.Keys(nInc))

                If nRecEnd < 0 OrElse nRecEnd > oDP.NumRec - 1 Then
                    Continue For
                End If

                abPeriodStart(nRecEnd) = True

                For nIncInner = 0 To afSeasonality2.Length - 1
                    If (nRecEnd + nIncInner) >= afSeasonality.Length Then
                        Exit For
                    End If

                    afSeasonality(nRecEnd + nIncInner) = afSeasonality2(nIncInner)
                Next
            Next

            ' CUMULATIVE
            If bCumul Then
                ' Cumulative
                ReDim afSeasonality2(afSeasonality.Length - 1)

                nAccum = 1

                ' Compounding turns percentages into growth factors: 2, 0, −1 become 1.02, 1.02,
                ' 1.0098. Zero or NaN entries repeat the previous factor, a leading zero stays 0,
                ' and bResetEachYear restarts at each marked segment start rather than at each
                ' calendar year.
                For nInc = 0 To afSeasonality2.Length - 1
                    If bResetEachYear AndAlso abPeriodStart(nInc) Then
                        nAccum = 1
                    End If
                    If afSeasonality(nInc) <> 0 AndAlso Not Single.IsNaN(afSeasonality(nInc)) Then
                        nAccum *= (1 + (afSeasonality(nInc) / 100))
                        afSeasonality2(nInc) = nAccum
                    ElseIf nInc > 0 Then
                        afSeasonality2(nInc) = afSeasonality2(nInc - 1)
                    Else
                        afSeasonality2(nInc) = 0
                    End If
                Next

                afSeasonality = afSeasonality2
            Else
                ' Singles seasonality already into percentages
                afSeasonality = afSeasonality
            End If

            Seasonality2 = True
            Exit Function
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nErrCode)
            modOTError.LogError(ex, Err.Number, Err.Description, _
            ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + nErrCode, False)
        End Try
    End Function

End Class
