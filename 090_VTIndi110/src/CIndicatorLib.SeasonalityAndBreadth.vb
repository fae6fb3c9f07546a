' Builds seasonality profiles from a time-based price series and loads market breadth index closes
' aligned to a series' dates, plus a few simple per-bar array indicators. For seasonality,
' BuildSeasonalitySegments cuts the records into cycles, calls SeasonalityPerDay2 for each cycle's
' per-bar rate of change (optionally minus a reference series), and optionally compounds it. It
' collects the results in a date-keyed SortedList that AverageSeasonalitySegments can collapse
' into one mean profile. For market breadth, indMarketBreadth builds an index symbol, loads it,
' and hands it to GetCloseArrays, which uses FindOverlappingDateRange to align closes by date.
' Most public methods log a filtered exception and then return the default False.
Option Strict On

Imports ZenveLor
Imports VelnoMex.modUtility
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Math
Imports ZenveLor.CIndicatorLibBase

Partial Public Class CIndicatorLib
    Inherits CIndicatorLibBase

#Region "Variable Declaration"

#End Region 'Variable Declaration

#Region "Seasonality/MarketBreadth"

    'SEASONALITY ************************
#Region "Seasonality"

    ''' <summary>
    ''' Produces one Single() per cycle, keyed by the cycle's start date, for cycles whose start is
    ''' not before dStart; dEnd either stops the scan (bExitOnEnd) or truncates the last cycle.
    ''' </summary>
    Private Function BuildSeasonalitySegments(ByVal oDP As CNSDPBase, _
                                              ByVal oDPReference As CNSDPBase, _
                                              ByVal nPeriod As enuSeasonalityFloatingPeriod, _
                                              ByVal oAlignTP As INSTradePeriodPC, _
                                              ByVal dStart As Date, _
                                              ByVal dEnd As Date, _
                                              ByVal bResetEachYear As Boolean, _
                                              ByVal bCumul As Boolean, _
                                              ByVal bExitOnEnd As Boolean, _
                                              ByRef colSeasonality As SortedList(Of Date, Single())) As Boolean

        ' Assigned before any check, so an early False still leaves the caller an empty list; a
        ' later False leaves the segments built so far.
        colSeasonality = New SortedList(Of Date, Single())

        'arrValue contains the seasonality value of type specified
        Dim arrDates() As Date, arrValue() As Single
        Dim dStartFormula As Date
        Dim dStartCycle As Date, dEndCycle As Date
        Dim nStartCycleIndex As Integer, nEndCycleIndex As Integer
        Dim nStartFormulaIndex As Integer
        Dim oTPCycle As INSTradePeriodPC
        Dim nValue As Single, dAnchor As Single

        ' At least two records are needed for a rate of change, and the cycle logic only works on
        ' a time-based period.
        If oDP.NumRec <= 1 Then Return False
        If Not oDP.Period.TimeBased Then Return False

        ' Trade period one unit of the chosen floating period wide; it defines where each cycle
        ' starts and where the next one begins.
        oTPCycle = oDP.TradePeriod(GetSeasonalityFloatingPeriod(nPeriod), 1)
        arrDates = oDP.ArrDate()
        ' Compounding base: 1.0 means 0% accumulated; without bResetEachYear it carries across
        ' segments.
        dAnchor = 1.0!
        For nCycleIndex As Integer = 0 To oDP.NumRec - 1
            If arrDates(nCycleIndex) < dStart Then
                'no need to show the seasonality for the first date if it is outside of the start range
                Continue For
            End If

            ' Applied at each segment start, so cumulative values restart at 0% per cycle.
            If bResetEachYear Then dAnchor = 1.0!
            ' Snaps the current bar's date to its cycle start; cycles that start before dStart are
            ' skipped even if the bar itself is inside the range.
            dStartCycle = oTPCycle.MakeTradeDate(arrDates(nCycleIndex))
            If dStartCycle < dStart Then Continue For
            ' When the exact date is absent, the bitwise complement of the negative result is the
            ' index of the first record after it.
            nStartCycleIndex = Array.BinarySearch(arrDates, dStartCycle)
            If nStartCycleIndex < 0 Then nStartCycleIndex = Not nStartCycleIndex
            'next cycle matching
            dEndCycle = CType(oDP, COTDPBase).TradePeriodPC.PrevTradeDate(oTPCycle.NextTradeDate(dStartCycle))
            ' dEndCycle is the bar-period trade date just before the next cycle starts, i.e. the
            ' cycle's last bar; this cast requires oDP to be a COTDPBase.
            If dEndCycle > dEnd Then
                If bExitOnEnd Then
                    Exit For
                Else
                    'last pattern might be truncated, so adjust the end cycle
                    dEndCycle = dEnd
                End If
            End If

            nEndCycleIndex = Array.BinarySearch(arrDates, dEndCycle)
            ' For a missing end date the complement minus one gives the last record before it, so
            ' the segment never includes a bar past the cycle end.
            If nEndCycleIndex < 0 Then nEndCycleIndex = (Not nEndCycleIndex) - 1

            ' Guards the case where the cycle end lies after the last record.
            If nEndCycleIndex >= oDP.NumRec Then nEndCycleIndex = oDP.NumRec - 1

            ' Without a reference series the values are the bar's own rate of change; with one
            ' they are the difference from the reference's.
            If oDPReference Is Nothing Then
                If Not SeasonalityPerDay2(oDP, nStartCycleIndex, nEndCycleIndex, arrValue) Then Return False
            Else
                'calculate the relative seasonality of oDP wrt reference symbol
                If Not SeasonalityPerDay2(oDP, oDPReference, nStartCycleIndex, nEndCycleIndex, arrValue) Then Return False
            End If

            ' One slot per record in the cycle (VB upper bound), enlarged later only when weekly
            ' alignment needs more slots.
            Dim arrSeasonality(nEndCycleIndex - nStartCycleIndex) As Single
            Dim nDebugIndex As Integer = -1

            ' With alignment, slot positions are measured from the aligned start of the cycle's
            ' first bar rather than from the bar count.
            If Not oAlignTP Is Nothing Then
                dStartFormula = oAlignTP.MakeTradeDate(oDP.Date(nStartCycleIndex))
                nStartFormulaIndex = oDP.FindRecordByDate(dStartFormula)
            End If

            For nRateOfChangeIndex As Integer = nStartCycleIndex To nEndCycleIndex
                'create the accumulated seasonality, if required
                If bCumul Then
                    ' Compounds percentages: values 2 and 3 give anchor 1.02 then 1.0506, so
                    ' stored values are 2 and 5.06.
                    dAnchor *= CSng(1 + arrValue(nRateOfChangeIndex - nStartCycleIndex) / 100)
                    nValue = CSng(100 * (dAnchor - 1))
                Else
                    nValue = arrValue(nRateOfChangeIndex - nStartCycleIndex)
                End If

                ' Unaligned, slot = bar position in the cycle; aligned, slot = weekday position,
                ' so missing weekdays leave zero-filled gaps.
                If oAlignTP Is Nothing Then
                    nDebugIndex = nRateOfChangeIndex - nStartCycleIndex
                Else
                    nDebugIndex = GetIndexInSegment(dStartFormula, arrDates(nRateOfChangeIndex), oAlignTP.Periodicity)
                    ' Grows with 10 spare slots to avoid resizing on each bar; the surplus is
                    ' trimmed after the loop.
                    If nDebugIndex >= arrSeasonality.Length Then
                        'only do it if necessary
                        ReDim Preserve arrSeasonality(nDebugIndex + 10)
                    End If
                End If

                arrSeasonality(nDebugIndex) = nValue
            Next

            ' Trims the array so its last element is the last slot written.
            If nDebugIndex <> arrSeasonality.Length - 1 Then ReDim Preserve arrSeasonality(nDebugIndex)

            ' SortedList.Add throws on a duplicate key, so each cycle start must be produced once.
            colSeasonality.Add(dStartCycle, arrSeasonality)

            ' Stops once a segment reaches dEnd; otherwise jumps past this cycle, and the loop's
            ' own Next adds one more, so the next pass starts at nEndCycleIndex + 2.
            If dEndCycle >= dEnd Then
                Exit For
            Else
                nCycleIndex = nEndCycleIndex + 1
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Maps a date to a slot in a 5-slot-per-week grid counted from dAlignDate: aligning on a
    ''' Monday, the Wednesday of the following week gives 2 weeks − 1 = 1, then 1 * 5 + (3 − 1) = 7.
    ''' </summary>
    Private Shared Function GetIndexInSegment(ByVal dAlignDate As Date, ByVal dDate As Date, ByVal nAlignPeriod As enuPeriodicity) As Integer
        ' Only weekly alignment is supported; any other periodicity throws rather than returning a
        ' slot.
        If nAlignPeriod <> enuPeriodicity.enuPeriodWeekly Then
            Throw New ApplicationException("GetIndexInSegment only supported for Weekly alignment")
        End If

        Dim nWeeks As Integer = NumWeeksBetweenDates(dAlignDate, dDate) - 1
        'considers only a 5-day work week    
        Return nWeeks * 5 + (CInt(dDate.DayOfWeek) - 1)
    End Function

    ''' <summary>
    ''' Counts the weeks touched from dDate1 to dDate2 inclusive; it returns 0 when dDate1 is after
    ''' dDate2.
    ''' </summary>
    Private Shared Function NumWeeksBetweenDates(ByVal dDate1 As Date, ByVal dDate2 As Date) As Integer
        If dDate1 > dDate2 Then Return 0

        ' A start from Tuesday to Friday counts its partial week as one; a Monday start is counted
        ' inside the loop instead.
        Dim nCount As Integer = TIIf(dDate1.DayOfWeek > DayOfWeek.Monday AndAlso dDate1.DayOfWeek <= DayOfWeek.Friday, 1, 0)
        While (dDate1 <= dDate2)
            ' Walks day by day until the first Monday, then jumps a week at a time, counting each
            ' Monday reached on or before dDate2.
            If dDate1.DayOfWeek = DayOfWeek.Monday Then
                nCount += 1
                dDate1 = dDate1.AddDays(7)
            Else
                dDate1 = dDate1.AddDays(1)
            End If
        End While
        Return nCount
    End Function

    ''' <summary>
    ''' Relative variant: computes the series' per-bar values and the reference's over the same
    ''' range, then subtracts the reference's values element by element.
    ''' </summary>
    Public Function SeasonalityPerDay2(ByVal oDP As CNSDPBase, _
                                       ByVal oDPReference As CNSDPBase, _
                                       ByVal nRecStart As Integer, ByVal nRecEnd As Integer, _
                                       ByRef afSeasonalityPerDay As Single()) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            If oDP.NumRec <= 1 Then Return False
            If oDPReference.NumRec <= 1 Then Return False

            Dim afReferenceSeasonality() As Single
            ' The same record indexes are applied to both providers, so the two series are paired
            ' by position, not by date.
            Dim bSuccess As Boolean = SeasonalityPerDay2(oDP, nRecStart, nRecEnd, afSeasonalityPerDay) AndAlso _
                                      SeasonalityPerDay2(oDPReference, nRecStart, nRecEnd, afReferenceSeasonality)
            If Not bSuccess Then Return False

            ' Both arrays have nRecEnd − nRecStart + 1 entries, so every element is adjusted.
            For i As Integer = 0 To Min(afSeasonalityPerDay.Length, afReferenceSeasonality.Length) - 1
                afSeasonalityPerDay(i) -= afReferenceSeasonality(i)
            Next

            Return bSuccess
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            ' Reached only when the exception filter accepts the exception; the function then
            ' returns the default False.
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills afSeasonalityPerDay with the 1-bar price rate of change of each record from nRecStart
    ''' to nRecEnd, one slot per record.
    ''' </summary>
    Public Function SeasonalityPerDay2(ByVal oDP As CNSDPBase, _
                                       ByVal nRecStart As Integer, ByVal nRecEnd As Integer, _
                                       ByRef afSeasonalityPerDay As Single()) As Boolean
        Dim afRateOfChange() As Single
        Dim sNativeInfo As String = String.Empty
        Try
            Dim arrDates() As Date
            Dim afCount() As Single
            Dim bGeometric As Boolean = False
            Dim nCount As Integer

            If oDP.NumRec <= 1 Then Return False

            ' The rate of change is computed over the whole series, so nRecEnd must be below
            ' oDP.NumRec.
            If Not indPriceRateOfChange(0, oDP.NumRec, oDP.ArrClose, 1, afRateOfChange) Then Return False

            ' Turns FLT_FLOOR gaps into 0 so they add nothing to the sums.
            CleanData(afRateOfChange, False)

            nCount = nRecEnd - nRecStart + 1
            ReDim afSeasonalityPerDay(nCount - 1)
            ReDim afCount(nCount - 1)
            ' The first bar has no prior close, so its change is forced to 0.
            afRateOfChange(0) = 0
            arrDates = oDP.ArrDate

            ' Each record maps to its own slot, so every afCount entry ends at 1 and the averaging
            ' below leaves each value unchanged.
            For nIndex As Integer = nRecStart To nRecEnd
                If afRateOfChange(nIndex) = FLT_FLOOR Then afRateOfChange(nIndex) = 0

                If nIndex - nRecStart < nCount Then
                    If bGeometric Then
                        If afSeasonalityPerDay(nIndex - nRecStart) = 0 Then afSeasonalityPerDay(nIndex - nRecStart) = 1
                        afSeasonalityPerDay(nIndex - nRecStart) *= (1 + afRateOfChange(nIndex) / 100)
                    Else
                        afSeasonalityPerDay(nIndex - nRecStart) += afRateOfChange(nIndex)
                    End If
                    afCount(nIndex - nRecStart) += 1
                End If
            Next

            'average the accumulated values per day
            For i As Integer = 0 To nCount - 1
                ' Slots with no contributing record are set to 0 rather than divided by zero.
                If afCount(i) > 0 Then
                    If bGeometric Then
                        afSeasonalityPerDay(i) = 100 * (CSng(Pow(afSeasonalityPerDay(i), 1 / afCount(i))) - 1)
                    Else
                        afSeasonalityPerDay(i) = afSeasonalityPerDay(i) / afCount(i)
                    End If
                Else
                    afSeasonalityPerDay(i) = 0
                End If
            Next

            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Averages segments nStart to nEnd of a date-sorted list slot by slot; the list must hold at
    ''' least one segment, since Values(0) sizes the result.
    ''' </summary>
    Private Function AverageSeasonalitySegments(ByVal colSegments As SortedList(Of Date, Single()), _
                                                ByVal nStart As Integer, ByVal nEnd As Integer, _
                                                ByRef afAvg As Single()) As Boolean
        Dim afCurrentSegment() As Single
        ' anCount gets one more element than afAvg because VB array bounds are upper indexes.
        Dim anCount(colSegments.Values(0).Length) As Integer

        ReDim afAvg(colSegments.Values(0).Length - 1)

        For n As Integer = nStart To nEnd
            afCurrentSegment = colSegments.Values(n)

            ' A longer segment enlarges both arrays while keeping the sums already accumulated.
            If afCurrentSegment.Length > afAvg.Length Then
                ReDim Preserve afAvg(afCurrentSegment.Length - 1)
                ReDim Preserve anCount(afCurrentSegment.Length - 1)
            End If

            For i As Integer = 0 To afCurrentSegment.Length - 1
                ' Zero entries are treated as missing, so they affect neither sum nor count:
                ' segments [1,0,3] and [2,4] average to [1.5,4,3].
                If afCurrentSegment(i) <> 0.0! Then
                    'for collapsed segment, reject the values (zeros)
                    afAvg(i) += afCurrentSegment(i)
                    anCount(i) += 1
                End If
            Next
        Next

        'average the values in afAvg()
        For i As Integer = 0 To afAvg.Length - 1
            ' Slots with no non-zero value keep 0.
            If anCount(i) <> 0 Then afAvg(i) /= anCount(i)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Loads the breadth index for the chosen indicator and exchange at oDP's periodicity and
    ''' compression, and returns its closes aligned to oDP's bars.
    ''' </summary>
    Public Overrides Function indMarketBreadth(ByVal nMarketBreadth As CIndicatorLibBase.enuMarketBreadthIndicator, _
                                               ByVal nExchange As CIndicatorLibBase.enuMarketBreadthExchange, _
                                               ByVal oDP As CNSDPBase, _
                                               ByRef afIndicator As Single(), ByRef nOffSet As Integer, ByRef nNumRec As Integer) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oDPMarketBreadth As CNSDPBase, sSymbol As String, sIndexEx As String


            ' Each indicator maps to a fixed symbol stem; any indicator not listed returns False.
            Select Case nMarketBreadth
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuAbove50MA : sSymbol = "50.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuAbove150MA : sSymbol = "150.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuAbove200MA : sSymbol = "200.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enu2W : sSymbol = "2W.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enu4W : sSymbol = "4W.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuAdvanceDecline : sSymbol = "AD.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuTRIN : sSymbol = "AR.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuBullishPercentIndex : sSymbol = "BP.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuMcClellanOscillator : sSymbol = "MO.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuMcClellanSummationIndex : sSymbol = "MI.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuPutCallRatioEquities : sSymbol = "PCRE.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuPutCallRatioIndexes : sSymbol = "PCRI.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuPutCallRatioTotal : sSymbol = "PCRT.N"
                Case CIndicatorLibBase.enuMarketBreadthIndicator.enuVIX
                    ' For VIX the exchange selects a different volatility index.
                    Select Case nExchange
                        Case enuMarketBreadthExchange.enuGlobal : sSymbol = "VIX.N"
                        Case enuMarketBreadthExchange.enuAMEX : sSymbol = "VXO.N"
                        Case enuMarketBreadthExchange.enuNASDAQ : sSymbol = "VXN.N"
                        Case enuMarketBreadthExchange.enuNYSE : sSymbol = "VXD.N"
                        Case Else : Return False 'invalid volatility index source
                    End Select
                    ' Forces the plain "$" prefix below, so NASDAQ VIX becomes "$VXN.N" rather
                    ' than "$NQVXN.N".
                    nExchange = enuMarketBreadthExchange.enuGlobal
                Case Else : Return False 'invalid market breadth indicator
            End Select

            ' Prefix by exchange, e.g. enuAbove50MA on NYSE gives "$NY50.N".
            Select Case nExchange
                Case enuMarketBreadthExchange.enuGlobal : sIndexEx = "$" & sSymbol
                Case enuMarketBreadthExchange.enuNYSE : sIndexEx = "$NY" & sSymbol
                Case enuMarketBreadthExchange.enuNASDAQ : sIndexEx = "$NQ" & sSymbol
                Case enuMarketBreadthExchange.enuAMEX : sIndexEx = "$AX" & sSymbol
                Case Else : sIndexEx = "$" & sSymbol
            End Select

            oDPMarketBreadth = oDP.GetDPEx(sIndexEx, "US", "", enuSymbolType.enuSymbolTypeIndex, oDP.Periodicity, oDP.Compression)

            ' A missing or empty breadth series gives False with no output arrays set.
            If oDPMarketBreadth Is Nothing OrElse oDPMarketBreadth.NumRec <= 0 Then Return False

            ' Seeds nNumRec as the loop bound for GetCloseArrays, which then replaces it with the
            ' count of aligned bars from nOffSet.
            nNumRec = oDP.NumRec

            'returns the oDPMarketBreadth.Close values aligned to oDP dates as afIndicator and the first overlapping record of oDP as nOffSet.
            Return GetCloseArrays(oDP, oDPMarketBreadth, afIndicator, nOffSet, nNumRec)

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Intersects two date ranges by taking the later first date and the earlier last date; both
    ''' arrays must be non-empty and sorted ascending.
    ''' </summary>
    Private Shared Function FindOverlappingDateRange(ByVal arrDates1() As Date, ByVal arrDates2() As Date, _
                                                     ByRef dDateMin As Date, ByRef dDateMax As Date) As Boolean
        Dim dDateMin1 As Date = arrDates1(0)
        Dim dDateMax1 As Date = arrDates1(arrDates1.Length - 1)
        Dim dDateMin2 As Date = arrDates2(0)
        Dim dDateMax2 As Date = arrDates2(arrDates2.Length - 1)

        If dDateMin2 < dDateMin1 Then dDateMin = dDateMin1 Else dDateMin = dDateMin2
        If dDateMax2 > dDateMax1 Then dDateMax = dDateMax1 Else dDateMax = dDateMax2

        If dDateMax < dDateMin Then
            'no overlap range, reference symbol data does not fall within oDP date range
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds one reference close per oDP bar, matching bars by date inside the overlap range and
    ''' marking bars outside it with FLT_FLOOR.
    ''' </summary>
    Private Shared Function GetCloseArrays(ByVal oDP As CNSDPBase, _
                                           ByVal oReferenceSymbol As CNSDPBase, _
                                           ByRef afReferenceClose() As Single, ByRef nOffset As Integer, ByRef nNumRec As Integer) As Boolean
        Dim nRelatedIndex As Integer, dMinDate As Date, dMaxDate As Date
        Dim bReturn As Boolean
        Dim i As Integer

        ' A fresh zero-filled array sized to oDP.
        ReDim afReferenceClose(oDP.NumRec - 1)

        bReturn = FindOverlappingDateRange(oDP.ArrDate, oReferenceSymbol.ArrDate, dMinDate, dMaxDate)
        If Not bReturn Then Return False

        ' First oDP bar of the overlap; later counts are measured from here.
        nOffset = oDP.FindRecordByDate(dMinDate)

        For i = 0 To nNumRec - 1
            ' Both comparisons run, since And does not short-circuit.
            bReturn = oDP.Date(i) >= dMinDate And oDP.Date(i) <= dMaxDate
            If bReturn Then
                nRelatedIndex = oReferenceSymbol.FindRecordByDate(oDP.Date(i))
                ' A date absent from the reference leaves the slot at its freshly allocated 0.
                If nRelatedIndex >= 0 Then 'note when related index returns (-1) then symbol data is not existing for the same date. Use the same symbol data.  When index is equal or >0 then related custom symbol data is existing based on its equivalent date
                    afReferenceClose(i) = oReferenceSymbol.Close(nRelatedIndex)
                End If
            Else
                'oDP date lies outside the reference symbol date range
                afReferenceClose(i) = FLT_FLOOR

                ' Past the overlap end no further bar can match, so the scan stops: with 100 bars
                ' and overlap covering bars 10 to 79, i = 80 gives nNumRec = 70.
                If oDP.Date(i) > dMaxDate Then
                    'Reference symbol date max is before oDP max date
                    nNumRec = i - nOffset
                    Return True
                End If
            End If
        Next i

        ' After a full loop i equals the original nNumRec, so the count is the bars from nOffset
        ' to the end.
        nNumRec = i - nOffset
        Return True

    End Function

    ''' <summary>
    ''' In-place cleaning that sets every FLT_FLOOR value to 0.
    ''' </summary>
    Public Shared Function CleanData(ByVal afIndicator() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Return CleanData(afIndicator, False)
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Replaces FLT_FLOOR entries in place; the array is shared with the caller, so the caller sees
    ''' the changes.
    ''' </summary>
    Public Shared Function CleanData(ByVal afIndicator() As Single, ByVal bUsePrevisousValue As Boolean) As Boolean
        Dim bReturn As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If afIndicator Is Nothing Then Return False
            For i As Integer = 0 To afIndicator.Length - 1
                If afIndicator(i) = FLT_FLOOR Then
                    ' The previous entry has already been cleaned, so a run of gaps repeats the
                    ' last valid value; a gap at index 0 always becomes 0.
                    If bUsePrevisousValue AndAlso i > 0 Then     'clean data using the former data
                        afIndicator(i) = afIndicator(i - 1)     'use the previous valid data to fill the blank
                    Else    'clean data
                        afIndicator(i) = 0
                    End If
                Else
                    ' The result is True only if at least one entry was a real value; Nothing, an
                    ' empty array or all gaps give False.
                    bReturn = True
                End If
            Next

            Return bReturn

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#End Region 'Seasonality

#Region "Added Indicators"

    ''' <summary>
    ''' Rolling sum of the last nPeriods values, written from bar nStartBar + nPeriods − 1 on;
    ''' earlier bars keep their previous contents.
    ''' </summary>
    Public Overrides Function indSummation(ByVal nStartBar As Integer, ByVal nEndBar As Integer, _
                            ByVal nPeriods As Integer, _
                            ByRef afData() As Single, ByRef afSummation() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nBar As Integer
            Dim fSum As Single

            ' Resized before validation, so the output array is resized even when the function
            ' then exits with False.
            ReDim Preserve afSummation(nEndBar)
            indSummation = False
            If nStartBar < 0 Or nStartBar > nEndBar Then Exit Function
            If nEndBar < 0 Then Exit Function
            If (nPeriods <= 0) Then Exit Function

            For nBar = nStartBar To nEndBar
                fSum += afData(nBar)                       '  Sum the next entries
                ' With nPeriods 3 and data 1,2,3,4 from bar 0: bar 2 stores 6 and drops 1, leaving
                ' 5; bar 3 then stores 9.
                If nBar >= nStartBar + nPeriods - 1 Then   '  Accumulated enough days
                    afSummation(nBar) = fSum                 '    save the values
                    fSum -= afData(nBar - (nPeriods - 1)) '  Drop off first value
                End If                                     '  End if have started
            Next

            indSummation = True
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'indSummation

    ''' <summary>
    ''' Running total from nStartBar to nEndBar; bars before nStartBar keep their previous contents.
    ''' </summary>
    Public Overrides Function indCumulativeSum(ByVal nStartBar As Integer, ByVal nEndBar As Integer, _
                        ByRef afData() As Single, ByRef afCumuSum() As Single) As Boolean
        Dim nBar As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' An invalid range exits with the default False before the output is resized.
            If nStartBar < 0 Or nStartBar > nEndBar Then Exit Function
            If nEndBar < 0 Then Exit Function
            ReDim Preserve afCumuSum(nEndBar)

            indCumulativeSum = False            '  Assume an error
            ' Seeds the total with the first bar's own value, so each later bar adds only its own
            ' value.
            afCumuSum(nStartBar) = afData(nStartBar)   '  Set the first entry
            For nBar = nStartBar + 1 To nEndBar      '  For every bar to end 
                afCumuSum(nBar) = afCumuSum(nBar - 1) + afData(nBar)  '  Sum next entry into array
            Next                                '  End for every bar
            indCumulativeSum = True             '  ok to here.

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'indCumulativeSum

    ''' <summary>
    ''' Keeps only the fractional part of each bar; VB Mod keeps the dividend's sign, so -2.75 gives
    ''' -0.75.
    ''' </summary>
    Public Overrides Function indFracPortion(ByVal nStartBar As Integer, ByVal nEndBar As Integer, _
                       ByRef afData() As Single, ByRef afFraction() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nBar As Integer
            'Assume there is an error
            indFracPortion = False
            ' Ranges are checked before resizing, so invalid input leaves afFraction untouched.
            If nStartBar < 0 Or nStartBar > nEndBar Then Exit Function
            If nEndBar < 0 Then Exit Function
            'Assume bad data for the whole array
            ReDim Preserve afFraction(nEndBar)
            'Go through each bar in the date range
            For nBar = nStartBar To nEndBar
                'Fraction is the data remainder 
                afFraction(nBar) = afData(nBar) Mod 1.0!
            Next

            indFracPortion = True

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'indFracPortion

    ''' <summary>
    ''' Truncates each bar toward zero with Fix, so -2.75 gives -2; CInt throws OverflowException
    ''' for values outside the Integer range.
    ''' </summary>
    Public Overrides Function indInteger(ByVal nStartBar As Integer, ByVal nEndBar As Integer, _
                       ByRef afData() As Single, ByRef anInteger() As Integer) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nBar As Integer
            'Assume there is an error
            indInteger = False
            If nStartBar < 0 Or nStartBar > nEndBar Then Exit Function
            If nEndBar < 0 Then Exit Function
            'Assume bad data for the whole array
            ReDim Preserve anInteger(nEndBar)
            'Go through each bar in the date range
            For nBar = nStartBar To nEndBar
                'Integer is the whole number 
                anInteger(nBar) = CInt(Fix(afData(nBar)))
            Next

            indInteger = True
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'indInteger

    ''' <summary>
    ''' Natural logarithm per bar; by Math.Log, 0 gives negative infinity and negative inputs give
    ''' NaN, both kept as Single.
    ''' </summary>
    Public Overrides Function indLog(ByVal nStartBar As Integer, ByVal nEndBar As Integer, _
                        ByRef afData() As Single, ByRef afLog() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nBar As Integer
            'Assume bad data on every one
            indLog = False
            If nStartBar < 0 Or nStartBar > nEndBar Then Exit Function
            If nEndBar < 0 Then Exit Function
            ' Existing values outside nStartBar..nEndBar are preserved by the resize.
            ReDim Preserve afLog(nEndBar)
            'Walk bar by bar
            For nBar = nStartBar To nEndBar
                'Get log of data
                afLog(nBar) = CSng(Log(afData(nBar)))
            Next

            indLog = True
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'indLog

#End Region 'Added Indicators
#End Region 'Seasonality/MarketBreadth

End Class 'CIndicatorLib
