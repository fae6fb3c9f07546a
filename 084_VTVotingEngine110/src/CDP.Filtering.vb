' Cleans, filters and reshapes the parallel price arrays of a CDP (open, high, low, close, volume,
' date, close date, TBO, open interest), all indexed by record and counted by mlNumRec. FilterData
' takes the writer lock and hands the bars to one of two filters picked by a global setting; the
' filters repair or, in one mode, delete bars with NukeDay, and FilterData then shrinks the arrays
' with ResizeArrays. CreateChildDP and CreateChildDPWeekly build a new CDP at another period from
' this one's bars, and CalcDPOffset works out the bar offset that a child's trade-period reference
' is created with. FindTBO and FindDate look up records by binary search behind a one-slot cache
' and guard the arrays with moDataLock.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ZenveLor
Imports VelnoMex

Partial Public Class CDP
    Inherits COTDPBase


    ''' <summary>
    ''' Returns how far dAlignToDate lies into its bar of oAlignPeriod, counted in base units of oDP
    ''' (oDP bars times oDP's compression). With bUpperInterval set, the result is moved one oDP bar
    ''' further and wraps to 0 at the end of the align bar. CreateChildDP's upper-interval branch
    ''' steps the same way but backwards. If an exception is accepted by the native-exception
    ''' filter, it is logged and the function returns the default 0.
    ''' </summary>
    Public Shared Function CalcDPOffset(ByVal oDP As CDP, ByVal dAlignToDate As Date, ByVal oAlignPeriod As CPeriod, ByVal bUpperInterval As Boolean) As Integer
        Dim sEH As String = "24155|CDP.cls|CalcDPOffset|"
        Dim lRetVal As Integer
        Dim lDateDiff As Integer
        Dim dStartDateDelta As Date
        Dim dEndDateDelta As Date
        Dim lBarDiff As Integer
        Dim oTradePeriodPC As INSTradePeriodPC
        Dim lDeltaOffset As Integer
        Dim lOverallDeltaOffset As Integer
        Dim lMaxOverallDeltaOffset As Integer
        
        Try
            
            ' With no valid base periodicity, the align reference is requested as daily with
            ' compression 1. lDeltaOffset still holds its default zero when it is passed here.
            If oAlignPeriod.BasePeriodicity = enuPeriodicity.enuPeriodInvalid Then
                oTradePeriodPC = goTradePeriodMgr.GetReferenceEx( _
                        oDP.Symbol, _
                        oDP.Country, _
                        oDP.Exchange, _
                        enuPeriodicity.enuPeriodDaily, _
                        1, _
                        oAlignPeriod.BasePeriodicity, _
                        oAlignPeriod.BaseCompression, _
                        enuNSTimeZone.enuTZInvalid, _
                        lDeltaOffset, _
                        oDP.Periodicity, True, Nothing)
            Else
                oTradePeriodPC = goTradePeriodMgr.GetReferenceEx( _
                        oDP.Symbol, _
                        oDP.Country, _
                        oDP.Exchange, _
                        oAlignPeriod.Periodicity, _
                        oAlignPeriod.Compression, _
                        oAlignPeriod.BasePeriodicity, _
                        oAlignPeriod.BaseCompression, _
                        enuNSTimeZone.enuTZInvalid, _
                        lDeltaOffset, _
                        oDP.Periodicity, True, Nothing)
            End If

            ' Snaps the date back to the start of the align bar that contains it. The number of
            ' oDP bars from that start up to the date is how far the date is into the bar, for
            ' example 3 bars of a 5-unit series give an offset of 15.
            dStartDateDelta = oTradePeriodPC.MakeTradeDate(dAlignToDate)
            lDeltaOffset = oDP.TradePeriodPC.NumTradeBarsBetween(dStartDateDelta, dAlignToDate)
            lOverallDeltaOffset = (lDeltaOffset * oDP.Compression)

            '''' Adjust for the sourceDP's offset first by simpling move the 
            '''' the target date up by the source DP offset * compression.
            If oAlignPeriod.Periodicity = enuPeriodicity.enuPeriodMonthly AndAlso _
                    oAlignPeriod.Compression = 1 AndAlso _
                    oDP.Periodicity = enuPeriodicity.enuPeriodWeekly AndAlso _
                            oDP.Compression = 1 Then
                ' Weekly bars into a monthly bar: the offset counts weeks, and stepping up wraps
                ' after the fifth week, so 4 becomes 5 and then 0.
                lRetVal = lOverallDeltaOffset
                If bUpperInterval Then
                    lRetVal = lRetVal + 1
                    If lRetVal >= 5 Then lRetVal = 0
                End If
            ElseIf oAlignPeriod.Periodicity = oDP.Periodicity Then
                ' Same periodicity, different compression: stepping up adds one oDP bar and wraps
                ' at the align compression. For a 5-unit series aligned to 15, offset 10 becomes
                ' 15 and then wraps to 0.
                lRetVal = lOverallDeltaOffset
                If bUpperInterval Then
                    lRetVal = lOverallDeltaOffset + oDP.Compression
                    If lRetVal >= oAlignPeriod.Compression Then
                        lRetVal = 0
                    End If
                End If
            ElseIf bUpperInterval Then

                ' For other periodicity pairs, the wrap point is measured on the align bar that
                ' holds oDP's last record: that bar's length in oDP bars, times oDP's compression.
                ' oDP must hold at least one record.
                dStartDateDelta = oTradePeriodPC.MakeTradeDate(oDP.Date(oDP.NumRec - 1))
                dEndDateDelta = oTradePeriodPC.NextTradeDate(dStartDateDelta)
                lMaxOverallDeltaOffset = (oDP.TradePeriodPC.NumTradeBarsBetween(dStartDateDelta, dEndDateDelta) * oDP.Compression)


                ' Offset 10 on a 5-unit series whose align bar spans 15 units gives 15, which
                ' reaches the span and wraps to 0.
                lRetVal = lOverallDeltaOffset + oDP.Compression
                If lRetVal >= lMaxOverallDeltaOffset Then
                    lRetVal = 0
                End If
            Else
                lRetVal = lOverallDeltaOffset
            End If

            CalcDPOffset = lRetVal

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            ' Reached only for exceptions the native-exception filter accepts. CalcDPOffset is
            ' never assigned on this path, so it returns 0.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sEH, False)
            Err.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Builds a CDP at nPeriodicity/nCompression that shares this series' symbol data and gets
    ''' copies of its bar arrays, with a trade-period reference set nOffset units in. When
    ''' bDatesToUpperInterval is set, each child date is moved to the next trade date of a reference
    ''' that sits one source bar earlier. That date is the end of the enclosing bar rather than its
    ''' start.
    ''' </summary>
    Private Function CreateChildDP(ByVal nPeriodicity As enuPeriodicity, _
                                        ByVal nCompression As Short, _
                                        ByVal nBasePeriodicity As enuPeriodicity, _
                                        ByVal nBaseCompression As Short, _
                                        ByVal nOffset As Integer, _
                                        ByVal bDatesToUpperInterval As Boolean) As CDP
        Dim nCount As Integer
        Dim oChildDP As CDP
        Dim oTradePeriodPC As INSTradePeriodPC
        Dim nOS As Integer
        Dim nEndOffset As Integer
        Dim lTemp As Integer
        Dim nChildOffset As Integer

        Dim oChildsBarDates As INSTradePeriodPC
        Dim dStartDate As Date
        Dim dEndDate As Date
        Dim lChildsNumTradeBarsBetween As Integer
        Dim lSubLengthDailyBars As Integer

        oChildDP = New CDP()

        nChildOffset = nOffset

        ' A negative offset is clamped only for the main reference. The upper-interval step below
        ' works from the raw nOffset, so -1 there falls straight into its wrap branch.
        If nChildOffset < 0 Then nChildOffset = 0

        oTradePeriodPC = goTradePeriodMgr.GetReferenceEx(msSymbol, _
                                                        msCountry, _
                                                        msExchange, _
                                                        nPeriodicity, _
                                                        nCompression, _
                                                        nBasePeriodicity, _
                                                        nBaseCompression, _
                                                        enuNSTimeZone.enuTZInvalid, _
                                                        nChildOffset, _
                                                        moPeriod.Periodicity, False, Nothing)

        Call oChildDP.Initialize(msSymbol, _
                                    msCountry, _
                                    msExchange, _
                                    mnSymbolType, _
                                    mdTickSize, _
                                    New CPeriod(nPeriodicity, nCompression), _
                                    oTradePeriodPC, _
                                    moDPMgr, _
                                    moCOTCmdtyData, _
                                    moSeasonalityData, _
                                    True)
        oChildDP.ProfitData = ProfitData
        oChildDP.OptionData = OptionData
        ' Clones hand the child its own copies of the arrays, so later filtering or resizing of
        ' either series does not touch the other.
        oChildDP.AddBarsToDP(mlNumRec, mafOpen.Clone(), mafHigh.Clone(), mafLow.Clone(), mafClose.Clone(), mafVolume.Clone(), madDate.Clone(), mafOpenInt.Clone, mbAdjustDailyData, False)

        ' Trims the child's capacity to exactly the record count it received.
        Call oChildDP.ResizeArrays(True, oChildDP.NumRec)

        If bDatesToUpperInterval Then

            ' Mirrors CalcDPOffset's upper-interval step in reverse: the offset moves back one
            ' source bar and wraps to the last slot of the enclosing bar. Weekly to monthly wraps
            ' 0 to 4.
            If nPeriodicity = enuPeriodicity.enuPeriodMonthly And _
                    nCompression = 1 And _
                moPeriod.Periodicity = enuPeriodicity.enuPeriodWeekly And _
                        moPeriod.Compression = 1 Then
                lTemp = nOffset - 1
                If lTemp < 0 Then lTemp = 4
            ElseIf nPeriodicity = moPeriod.Periodicity Then
                ' Same periodicity: nOffset 0, child compression 15 and source compression 5 give
                ' -5, which wraps to 15 - 5 = 10.
                lTemp = nOffset - moPeriod.Compression
                If lTemp < 0 Then lTemp = nCompression - moPeriod.Compression
            Else
                lTemp = nOffset - moPeriod.Compression
                If lTemp < 0 Then

                    ' For other pairs, the wrap slot comes from the child bar holding the last
                    ' record: its length in source bars times the source compression, minus one
                    ' source bar.
                    dStartDate = oChildDP.Date(oChildDP.NumRec - 1)
                    dEndDate = oTradePeriodPC.NextTradeDate(dStartDate)
                    lChildsNumTradeBarsBetween = moTradePeriodPC.NumTradeBarsBetween(dStartDate, dEndDate)
                    lSubLengthDailyBars = (lChildsNumTradeBarsBetween * moPeriod.Compression)
                    lTemp = lSubLengthDailyBars - moPeriod.Compression
                End If
            End If

            oChildsBarDates = goTradePeriodMgr.GetReferenceEx(msSymbol, _
                                                            msCountry, _
                                                            msExchange, _
                                                            nPeriodicity, _
                                                            nCompression, _
                                                            nBasePeriodicity, _
                                                            nBaseCompression, _
                                                            enuNSTimeZone.enuTZInvalid, _
                                                            lTemp, _
                                                            moPeriod.Periodicity, False, Nothing)

            ' NextTradeDate is applied to every record in place, so each child date ends up as a
            ' bar end under the lTemp-offset reference.
            For nCount = 0 To oChildDP.NumRec - 1

                Call oChildDP.SetDate(nCount, oChildsBarDates.NextTradeDate(oChildDP.Date(nCount)))

            Next

        End If

        Return (oChildDP)

    End Function

    ''' <summary>
    ''' Folds weekly bars into monthly bars, one child bar for each run of consecutive source bars
    ''' that fall in the same monthly trade period. Any other pair of periods returns Nothing. A
    ''' child bar takes its date and TBO from the last source bar in its run, and open interest is
    ''' written as 0.
    ''' </summary>
    Private Function CreateChildDPWeekly(ByVal nPeriodicity As enuPeriodicity, _
                                        ByVal nCompression As Short, _
                                        ByVal dAlignToDate As Date) As CDP
        Dim nCount As Integer

        Dim oChildDP As CDP
        Dim oTradePeriodPC As INSTradePeriodPC
        Dim dOpen As Single = Single.NaN
        Dim dHigh As Single
        Dim dLow As Single
        Dim dClose As Single
        Dim fVolume As Single
        Dim lCount As Integer


        If moPeriod.Periodicity <> enuPeriodicity.enuPeriodWeekly Then Return Nothing
        If nPeriodicity <> enuPeriodicity.enuPeriodMonthly Then Return Nothing

        oChildDP = New CDP()

        ' The monthly reference here comes from the DP manager with no offset, unlike the offset
        ' references CreateChildDP asks for.
        oTradePeriodPC = moDPMgr.GetTradePeriod(msSymbol, _
                                            msCountry, _
                                            msExchange, _
                                            nPeriodicity, _
                                            nCompression)


        Call oChildDP.Initialize(msSymbol, _
                                    msCountry, _
                                    msExchange, _
                                    mnSymbolType, _
                                    mdTickSize, _
                                    New CPeriod(nPeriodicity, nCompression), _
                                    oTradePeriodPC, _
                                    moDPMgr, _
                                    moCOTCmdtyData, _
                                    moSeasonalityData, _
                                    True)
        oChildDP.ProfitData = ProfitData
        oChildDP.OptionData = OptionData

        For lCount = 0 To mlNumRec - 1
            ' A NaN open is used as the marker for "no child bar in progress". The first source
            ' bar, and each bar after a closed child bar, therefore seeds open, high, low and
            ' volume.
            If Single.IsNaN(dOpen) Then
                '''' Starting a new child bar
                dOpen = mafOpen(lCount)
                dHigh = mafHigh(lCount)
                dLow = mafLow(lCount)
                fVolume = mafVolume(lCount)
            Else
                '''' Adding onto an existing child bar
                If mafHigh(lCount) > dHigh Then
                    dHigh = mafHigh(lCount)
                End If
                If mafLow(lCount) < dLow Then
                    dLow = mafLow(lCount)
                End If
                fVolume = fVolume + mafVolume(lCount)
            End If

            ' The close is overwritten on every bar, so the last one wins. A bar ends the child
            ' bar when a next bar exists and falls in a different period of oTradePeriodPC.
            dClose = mafClose(lCount)

            '''' Determine if the current bar (lCount) is the last bar of the child period.
            If lCount < mlNumRec - 1 AndAlso _
                oTradePeriodPC.MakeTradeDate(madDate(lCount + 1)) <> oTradePeriodPC.MakeTradeDate(madDate(lCount)) Then
                '''' Last bar of week
                Call oChildDP.AddBar(madDate(lCount), malTBO(lCount), dOpen, dHigh, dLow, dClose, fVolume, 0, False)
                ' Resets the marker so the next source bar starts a new child bar.
                dOpen = Single.NaN
            End If

        Next lCount

        ' The last source bar can never close a child bar inside the loop, so the final run is
        ' flushed here. On exit the loop index equals mlNumRec, so lCount - 1 is the last record.
        ' With no records, dOpen is still NaN and nothing is added.
        If Not Single.IsNaN(dOpen) Then
            ''''' Last week was not completed
            '''' Last bar of week
            Call oChildDP.AddBar(madDate(lCount - 1), malTBO(lCount - 1), dOpen, dHigh, dLow, dClose, fVolume, 0, False)
        End If

        ' Drops spare capacity so the arrays match the number of child bars actually added.
        Call oChildDP.ResizeArrays(True, oChildDP.NumRec)

        Return (oChildDP)

    End Function

    ''' <summary>
    ''' Joins offset, periodicity (as its integer value) and compression with semicolons. Offset 2
    ''' and compression 5 give "2;&lt;periodicity&gt;;5", so two keys match only when all three
    ''' parts do.
    ''' </summary>
    Private Function PCKey(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOffset As Integer) As String


        PCKey = nOffset.ToString & ";" & CInt(nPeriodicity).ToString & ";" & nCompression.ToString


    End Function

    ''' <summary>
    ''' Resizes every per-record array to nSize under the writer lock and records nSize as
    ''' mnCapacity. The close-date array is touched only when a period is set and it is not time
    ''' based, so it may keep its old length otherwise.
    ''' </summary>
    Private Sub ResizeArrays(ByVal bPreserve As Boolean, ByVal nSize As Integer)

        '''' Lets make sure nobody is messing with our arrays
        moDataLock.AcquireWriterLock(TIMEOUT)

        Try
            ' Only a positive size keeps existing values. Otherwise the arrays are rebuilt empty
            ' or zero-filled, and a size of 0 gives arrays with no elements, since ReDim x(-1)
            ' makes an empty array.
            If (bPreserve And nSize > 0) Then
                ReDim Preserve mafOpen(nSize - 1)
                ReDim Preserve mafHigh(nSize - 1)
                ReDim Preserve mafLow(nSize - 1)
                ReDim Preserve mafClose(nSize - 1)
                ReDim Preserve mafVolume(nSize - 1)
                ReDim Preserve madDate(nSize - 1)
                If Not moPeriod Is Nothing Then
                    If Not moPeriod.TimeBased Then
                        ReDim Preserve madCloseDate(nSize - 1)
                    End If
                End If
                ReDim Preserve malTBO(nSize - 1)
                ReDim Preserve mafOpenInt(nSize - 1)
            Else
                ReDim mafOpen(nSize - 1)
                ReDim mafHigh(nSize - 1)
                ReDim mafLow(nSize - 1)
                ReDim mafClose(nSize - 1)
                ReDim mafVolume(nSize - 1)
                ReDim madDate(nSize - 1)
                If Not moPeriod Is Nothing Then
                    If Not moPeriod.TimeBased Then
                        ReDim madCloseDate(nSize - 1)
                    End If
                End If
                ReDim malTBO(nSize - 1)
                ReDim mafOpenInt(nSize - 1)
            End If

            mnCapacity = nSize

        Finally
            '''' Let others have a shot at the arrays
            moDataLock.ReleaseWriterLock()

        End Try

        Return

    End Sub

    ''' <summary>
    ''' Returns the index of the record whose TBO equals lTBO. Without a match it returns the index
    ''' of the last record with a smaller TBO, or -1 if lTBO precedes them all. malTBO must be
    ''' sorted ascending.
    ''' </summary>
    Private Function FindTBO(ByVal lTBO As Integer) As Integer
        ' A Static local in an instance method keeps one value per CDP instance across calls. It
        ' remembers the last index found, so sequential lookups need no search.
        Static mlFindTBOCacheIndex As Integer

        '''' Lets make sure nobody is messing with our arrays
        moDataLock.AcquireWriterLock(TIMEOUT)

        Try
        ' The cached slot is tried first, then the slot right after it, which covers walking
        ' forward one record at a time.
        If (mlFindTBOCacheIndex > 0 And mlFindTBOCacheIndex <= mlNumRec - 1 AndAlso malTBO(mlFindTBOCacheIndex) = lTBO) Then
            Return mlFindTBOCacheIndex
        End If

        If (mlFindTBOCacheIndex > 0 And mlFindTBOCacheIndex + 1 <= mlNumRec - 1 AndAlso malTBO(mlFindTBOCacheIndex + 1) = lTBO) Then
            mlFindTBOCacheIndex = mlFindTBOCacheIndex + 1
            Return mlFindTBOCacheIndex

        End If

        ' The writer lock is held because the cache is updated. The nested search takes the reader
        ' lock, which ReaderWriterLock grants to a thread already holding the writer lock.
        mlFindTBOCacheIndex = FindTBOBinarySearch(lTBO, 0, mlNumRec - 1, False)

        Return mlFindTBOCacheIndex
        Finally
            '''' Let others have a shot at the arrays
            moDataLock.ReleaseWriterLock()

        End Try

    End Function

    ''' <summary>
    ''' Recursive binary search over malTBO between nStart and nEnd inclusive. Tracing {10, 20, 30}
    ''' for 25: index 1 holds 20 (less), then index 2 holds 30 (greater), then the range empties
    ''' with nStart 2. The non-exact result is therefore 1, and -1 in exact mode.
    ''' </summary>
    Private Function FindTBOBinarySearch(ByVal lTBO As Integer, ByVal nStart As Integer, ByVal nEnd As Integer, ByVal bExactMatch As Boolean) As Integer
        Dim lPos As Integer

        moDataLock.AcquireReaderLock(TIMEOUT)

        Try

            If (nEnd < nStart) Then
                Return IIf(bExactMatch = True, -1, nStart - 1)
            End If

            ' The / operator yields a Double, which rounds to the nearest even integer when stored
            ' in an Integer. (0+3)/2 gives 2 and (0+1)/2 gives 0, so lPos always stays inside the
            ' range.
            lPos = (nEnd + nStart) / 2

            If (lTBO < malTBO(lPos)) Then
                Return FindTBOBinarySearch(lTBO, nStart, lPos - 1, bExactMatch)
            ElseIf (lTBO > malTBO(lPos)) Then
                Return FindTBOBinarySearch(lTBO, lPos + 1, nEnd, bExactMatch)
            Else
                Return lPos
            End If

        Finally
            moDataLock.ReleaseReaderLock()
        End Try

    End Function

    ''' <summary>
    ''' Same search over a caller-supplied date array. Dates count as equal when their OLE
    ''' automation values differ by less than DATE_EPSILON, so near-identical timestamps still
    ''' match.
    ''' </summary>
    Private Function FindDateBinarySearch(ByVal adDate() As Date, ByVal dDate As Date, ByVal lStart As Integer, ByVal lEnd As Integer, ByVal bExactMatch As Boolean) As Integer
        Dim lPos As Integer

        moDataLock.AcquireReaderLock(TIMEOUT)

        Try

            If (lEnd < lStart) Then
                Return IIf(bExactMatch = True, -1, lStart - 1)
            End If

            lPos = (lEnd + lStart) / 2

            If (Math.Abs(dDate.ToOADate() - adDate(lPos).ToOADate()) < DATE_EPSILON) Then
                Return lPos
            ElseIf (dDate < adDate(lPos)) Then
                Return FindDateBinarySearch(adDate, dDate, lStart, lPos - 1, bExactMatch)
            ElseIf (dDate > adDate(lPos)) Then
                Return FindDateBinarySearch(adDate, dDate, lPos + 1, lEnd, bExactMatch)
            End If

        Finally
            moDataLock.ReleaseReaderLock()

        End Try

    End Function

    ''' <summary>
    ''' Date version of FindTBO with the same per-instance forward cache. The cache checks use exact
    ''' equality, while the fallback binary search tolerates DATE_EPSILON. The search spans mlNumRec
    ''' records, so adDate must be at least that long.
    ''' </summary>
    Private Function FindDate(ByVal adDate() As Date, ByVal dDate As Date) As Integer
        Static mlFindDateCacheIndex As Integer

        '''' Lets make sure nobody is messing with our arrays
        moDataLock.AcquireWriterLock(TIMEOUT)

        Try

            If (mlFindDateCacheIndex > 0 And mlFindDateCacheIndex <= mlNumRec - 1 AndAlso adDate(mlFindDateCacheIndex) = dDate) Then
                Return mlFindDateCacheIndex
            End If

            If (mlFindDateCacheIndex > 0 And mlFindDateCacheIndex + 1 <= mlNumRec - 1 AndAlso adDate(mlFindDateCacheIndex + 1) = dDate) Then
                mlFindDateCacheIndex = mlFindDateCacheIndex + 1

                Return mlFindDateCacheIndex
            End If

            mlFindDateCacheIndex = FindDateBinarySearch(adDate, dDate, 0, mlNumRec - 1, False)

            Return mlFindDateCacheIndex

        Finally
            '''' Let others have a shot at the arrays
            moDataLock.ReleaseWriterLock()

        End Try

    End Function

    ''' <summary>
    ''' Entry point for bad-tick filtering from lStartRec onward, done under the writer lock. The
    ''' selected filter may remove records, and if the count changed the arrays are shrunk to match.
    ''' Nested lock calls in the helpers are permitted because ReaderWriterLock lets the same thread
    ''' re-acquire.
    ''' </summary>
    Private Sub FilterData(ByVal lStartRec As Integer)
        Dim lOldNum As Integer

        '''' Lets make sure nobody is messing with our arrays
        moDataLock.AcquireWriterLock(TIMEOUT)

        Try

            lOldNum = mlNumRec

            ' Both filters judge a bar against the one before it, so record 0 has no predecessor.
            ' It is checked on its own by ValidateBar, and filtering resumes at record 1.
            If lStartRec <= 0 Then
                lStartRec = 1
                If mlNumRec > 0 Then
                    Call ValidateBar(mafOpen(0), mafHigh(0), mafLow(0), mafClose(0))
                End If
            End If

            ' Any setting other than these three leaves the data unfiltered.
            Select Case goGlobals.BadTicksFilter
                Case enuBadTicksFilter.enuDefault
                    Call FilterDataDefault(lStartRec, False)
                Case enuBadTicksFilter.enuVT7
                    Call FilterDataDefault(lStartRec, True)
                Case enuBadTicksFilter.enuOT2008
                    Call FilterDataOT2008(lStartRec)
            End Select

            If mlNumRec <> lOldNum Then
                Call ResizeArrays(True, mlNumRec)
            End If

        Finally
            '''' Let others have a shot at the arrays
            moDataLock.ReleaseWriterLock()
        End Try

    End Sub

    ''' <summary>
    ''' Replaces any price outside 5% to 2000% of the bar's four-price average with that average,
    ''' then widens low and high to cover open, close and each other. With O=10, H=12, L=9, C=1000,
    ''' the average is 257.75 and the floor is 12.89. O, H and L become 257.75, so the bar ends with
    ''' L=257.75 and H=1000. An average of exactly zero leaves the bar untouched.
    ''' </summary>
    Private Sub ValidateBar(ByRef fOpen As Single, ByRef fHigh As Single, ByRef fLow As Single, ByRef fClose As Single)
        Dim fTemp As Single
        Dim fFloor As Single
        Dim fCeiling As Single

        fTemp = (fOpen + fHigh + fLow + fClose) / 4
        If fTemp = 0 Then Exit Sub

        fFloor = fTemp * 0.05F

        fCeiling = fTemp * 20

        If fOpen < fFloor OrElse fOpen > fCeiling Then fOpen = fTemp
        If fHigh < fFloor OrElse fHigh > fCeiling Then fHigh = fTemp
        If fLow < fFloor OrElse fLow > fCeiling Then fLow = fTemp
        If fClose < fFloor OrElse fClose > fCeiling Then fClose = fTemp

        If fOpen < fLow Then fLow = fOpen
        If fClose < fLow Then fLow = fClose
        If fHigh < fLow Then fLow = fHigh

        If fOpen > fHigh Then fHigh = fOpen
        If fClose > fHigh Then fHigh = fClose
        If fLow > fHigh Then fHigh = fLow

    End Sub

    ''' <summary>
    ''' Repairs bars in place without removing any. Open and close are clamped into the bar's range,
    ''' a zero close takes the open, and with mbFilterBadTicks a price outside a band built from the
    ''' previous bar is replaced. High and low are then rebuilt as the max and min of the four
    ''' prices. bVT selects a much wider band for non-daily data.
    ''' </summary>
    Private Sub FilterDataDefault(ByVal lStartRec As Integer, ByVal bVT As Boolean)
        Dim lRecNum As Integer
        Dim oldHigh As Single
        Dim oldLow As Single
        Dim originalOpen As Single
        Dim originalHigh As Single
        Dim originalLow As Single
        Dim originalClose As Single
        Dim bAltered As Boolean
        Dim fPossibleNewHigh As Single
        Dim fPossibleNewLow As Single


        If lStartRec <= 0 Then lStartRec = 1

        '''' defaults based on old VT which only checked upside, but not
        '''' higher frequency, ie they didn't check the down side at all.
        fPossibleNewHigh = 1.5
        fPossibleNewLow = 0.5

        If bVT Then
            '''' bVT is a specific flag to indicate we really want to handle
            '''' the original high/low percentages, high frequency
            '''' which were not checked on the upside at all.
            If Periodicity <> enuPeriodicity.enuPeriodDaily Then
                fPossibleNewLow = 0.02
                fPossibleNewHigh = 50
            End If
        End If

        ' Stops one short of the last record because the spike test reads the next bar. The last
        ' record is handled after the loop.
        For lRecNum = lStartRec To mlNumRec - 2
            originalOpen = mafOpen(lRecNum)
            originalHigh = mafHigh(lRecNum)
            originalLow = mafLow(lRecNum)
            originalClose = mafClose(lRecNum)
            bAltered = False

            ' Band from the previous bar. A previous bar with H=100 and L=90 allows prices from 45
            ' to 150 by default, or 1.8 to 5000 in the wide band.
            oldHigh = mafHigh(lRecNum - 1) * fPossibleNewHigh
            oldLow = mafLow(lRecNum - 1) * fPossibleNewLow

            '''' Check for nuts between records that were created by associating
            '''' the far month/nearby in several commodities in the past.
            '''' The old code simply assigned nearest by volume which was crude
            '''' and often switched to the back month before expiration.
            '''' NOTE: necessary to protect our older data from very old bad
            '''' ticks that can't be fixed.
            If mafOpen(lRecNum) <> 0 Then
                ' A zero open or close is taken as missing and is not clamped.
                If mafOpen(lRecNum) > mafHigh(lRecNum) Then
                    mafOpen(lRecNum) = mafHigh(lRecNum)
                End If
            End If
            If mafOpen(lRecNum) <> 0 Then
                If mafOpen(lRecNum) < mafLow(lRecNum) Then
                    mafOpen(lRecNum) = mafLow(lRecNum)
                End If
            End If
            If mafClose(lRecNum) <> 0 Then
                If mafClose(lRecNum) > mafHigh(lRecNum) Then
                    mafClose(lRecNum) = mafHigh(lRecNum)
                End If
            End If

            If mafClose(lRecNum) <> 0 Then
                If mafClose(lRecNum) < mafLow(lRecNum) Then
                    mafClose(lRecNum) = mafLow(lRecNum)
                End If
            Else
                '''' Fix the fact that dumb objects don't put in a price
                '''' when trades didn't occur.
                mafClose(lRecNum) = mafOpen(lRecNum)
            End If

            ' A price is treated as a one-bar spike only when the next bar's same price is back
            ' inside the band, so a lasting move is left alone. With a band of 45 to 150, a high
            ' of 400 followed by 110 becomes the previous high 100.
            If mbFilterBadTicks Then
                '''' Ensure that the highs and lows are within the filter parameters.
                If mafOpen(lRecNum) > oldHigh Or mafOpen(lRecNum) < oldLow Then
                    If mafOpen(lRecNum + 1) < oldHigh And mafOpen(lRecNum + 1) > oldLow Then
                        mafOpen(lRecNum) = mafClose(lRecNum - 1)
                        bAltered = True
                    End If
                End If

                If mafHigh(lRecNum) > oldHigh Or mafHigh(lRecNum) < oldLow Then
                    If mafHigh(lRecNum + 1) < oldHigh And mafHigh(lRecNum + 1) > oldLow Then
                        mafHigh(lRecNum) = mafHigh(lRecNum - 1)
                        bAltered = True
                    End If
                End If

                If mafLow(lRecNum) > oldHigh Or mafLow(lRecNum) < oldLow Then
                    If mafLow(lRecNum + 1) < oldHigh And mafLow(lRecNum + 1) > oldLow Then
                        mafLow(lRecNum) = mafLow(lRecNum - 1)
                        bAltered = True
                    End If
                End If

                If mafClose(lRecNum) > oldHigh Or mafClose(lRecNum) < oldLow Then
                    If mafClose(lRecNum + 1) < oldHigh And mafClose(lRecNum + 1) > oldLow Then
                        ' The close falls back to this bar's open, which may already have been
                        ' corrected above.
                        mafClose(lRecNum) = mafOpen(lRecNum)
                        bAltered = True
                    End If
                End If
            End If

            ' Rebuilding high and low from all four prices guarantees low <= open, close <= high
            ' after the corrections.
            mafHigh(lRecNum) = fMax(mafLow(lRecNum), fMax(mafClose(lRecNum), fMax(mafHigh(lRecNum), mafOpen(lRecNum))))
            mafLow(lRecNum) = fMin(mafLow(lRecNum), fMin(mafClose(lRecNum), fMin(mafHigh(lRecNum), mafOpen(lRecNum))))

            ' A bar is logged when a correction was made or when its high or low changed.
            If Not bAltered AndAlso _
                mafHigh(lRecNum) = originalHigh AndAlso _
                   mafLow(lRecNum) = originalLow Then
            Else
                modOTError.TraceVerbose("{0} {1}/{2}, Possible bad tick on {3}, Original=O:{4} H:{5} L:{6} C:{7}, Corrected=O:{8} H:{9} L:{10} C:{11}", _
                                        New Object() {msSymbol, _
                                            moPeriod.Periodicity, _
                                            moPeriod.Compression, _
                                            madDate(lRecNum), _
                                            originalOpen, _
                                            originalHigh, _
                                            originalLow, _
                                            originalClose, _
                                            mafOpen(lRecNum), _
                                            mafHigh(lRecNum), _
                                            mafLow(lRecNum), _
                                            mafClose(lRecNum)})
            End If

        Next lRecNum

        ' The last record gets only the high/low rebuild, because there is no next bar to confirm
        ' a spike.
        If mlNumRec > 0 Then
            lRecNum = mlNumRec - 1
            originalOpen = mafOpen(lRecNum)
            originalHigh = mafHigh(lRecNum)
            originalLow = mafLow(lRecNum)
            originalClose = mafClose(lRecNum)
            mafHigh(lRecNum) = fMax(mafLow(lRecNum), fMax(mafClose(lRecNum), fMax(mafHigh(lRecNum), mafOpen(lRecNum))))
            mafLow(lRecNum) = fMin(mafLow(lRecNum), fMin(mafClose(lRecNum), fMin(mafHigh(lRecNum), mafOpen(lRecNum))))

            If Not bAltered AndAlso _
                mafHigh(lRecNum) = originalHigh AndAlso _
                   mafLow(lRecNum) = originalLow Then
            Else
                modOTError.TraceVerbose("{0} {1}/{2}, Possible bad tick on {3}, Original=O:{4} H:{5} L:{6} C:{7}, Corrected=O:{8} H:{9} L:{10} C:{11}", _
                                        New Object() {msSymbol, _
                                            moPeriod.Periodicity, _
                                            moPeriod.Compression, _
                                            madDate(lRecNum), _
                                            originalOpen, _
                                            originalHigh, _
                                            originalLow, _
                                            originalClose, _
                                            mafOpen(lRecNum), _
                                            mafHigh(lRecNum), _
                                            mafLow(lRecNum), _
                                            mafClose(lRecNum)})
            End If
        End If

    End Sub

    ''' <summary>
    ''' Cleans each record from nStartRec and deletes those it cannot repair. It removes bars with
    ''' no usable prices, an inverted range, a date out of order or before 1900, or a close far
    ''' outside a reference band. Forex and index symbols are exempt from the band test. Repaired
    ''' prices are built in the original* locals and written back at the end of each pass.
    ''' </summary>
    Private Sub FilterDataOT2008(ByVal nStartRec As Integer)
        Dim nIndex As Integer
        Dim nEmptyCntr As Integer
        Dim bSkipFlag As Boolean = False

        Dim lRecNum As Integer
        Dim originalOpen As Single
        Dim originalHigh As Single
        Dim originalLow As Single
        Dim originalClose As Single
        Dim dtPrevBarDate As Date

        Dim openPC As Single
        Dim highPC As Single
        Dim lowPC As Single
        Dim closePC As Single
        Dim Raise As Single = 0
        Dim Fall As Single = 0

        ' A For loop fixes its upper bound on entry. NukeDay lowers mlNumRec during the loop, so
        ' the next line stops the loop once the index passes the shrunken count.
        For lRecNum = nStartRec To mlNumRec - 1
            If lRecNum > mlNumRec - 1 Then Exit For
            originalOpen = mafOpen(lRecNum)
            originalHigh = mafHigh(lRecNum)
            originalLow = mafLow(lRecNum)
            originalClose = mafClose(lRecNum)
            ' The first record examined has no predecessor in range. MinValue makes the order test
            ' pass for it, leaving only the 1900 bound.
            If lRecNum > nStartRec Then
                dtPrevBarDate = madDate(lRecNum - 1)
            Else
                dtPrevBarDate = Date.MinValue
            End If

            ' Normalize turns NaN, infinite and out-of-scale prices into 0, so they count as empty
            ' in the tally below.
            Normalize(originalOpen)
            Normalize(originalHigh)
            Normalize(originalLow)
            Normalize(originalClose)

            nEmptyCntr = 0
            If originalOpen = 0 Then nEmptyCntr = nEmptyCntr + 1
            If originalHigh = 0 Then nEmptyCntr = nEmptyCntr + 1
            If originalLow = 0 Then nEmptyCntr = nEmptyCntr + 1
            If originalClose = 0 Then nEmptyCntr = nEmptyCntr + 1

            Select Case nEmptyCntr
                ' After NukeDay shifts the next record into this index, the decrement cancels the
                ' loop's increment so that record is examined next.
                Case 4
                    modOTError.Log("{0} {1}/{2}, Bad data (zero prices) on {3}, record removed. O:{4} H:{5} L:{6} C:{7}", _
                                   New Object() {msSymbol, moPeriod.Periodicity, moPeriod.Compression, madDate(lRecNum), mafOpen(lRecNum), mafHigh(lRecNum), mafLow(lRecNum), mafClose(lRecNum)})

                    bSkipFlag = True

                    Call NukeDay(lRecNum)
                    lRecNum = lRecNum - 1
                    Continue For

                ' Two or three missing prices: a known close flattens the bar to that close, and
                ' without a close the bar is removed.
                Case Is > 1
                    If originalClose <> 0 Then
                        originalOpen = originalClose
                        originalHigh = originalClose
                        originalLow = originalClose
                    Else
                        modOTError.Log("{0} {1}/{2}, Bad data (zome zero prices) on {3}, record removed. O:{4} H:{5} L:{6} C:{7}", _
                                       New Object() {msSymbol, moPeriod.Periodicity, moPeriod.Compression, madDate(lRecNum), mafOpen(lRecNum), mafHigh(lRecNum), mafLow(lRecNum), mafClose(lRecNum)})

                        bSkipFlag = True

                        Call NukeDay(lRecNum)
                        lRecNum = lRecNum - 1

                        Continue For
                    End If

                Case Is <> 0
                    ' Exactly one missing price is rebuilt from the others. An open comes from the
                    ' previous close, or from this bar's close for record 0, and is kept inside
                    ' high and low.
                    If originalOpen = 0 Then
                        If lRecNum <> 0 Then
                            originalOpen = mafClose(lRecNum - 1)
                        Else
                            originalOpen = originalClose
                        End If
                        If originalOpen > originalHigh Then originalOpen = originalHigh
                        If originalOpen < originalLow Then originalOpen = originalLow
                    ElseIf originalHigh = 0 Then
                        originalHigh = System.Math.Max(System.Math.Max(originalOpen, originalClose), originalLow)
                    ElseIf originalLow = 0 Then
                        originalLow = System.Math.Min(System.Math.Min(originalOpen, originalClose), originalHigh)
                    ElseIf originalClose = 0 Then
                        originalClose = originalOpen
                    End If

            End Select

            '-----------------Check high/low---------------
            If originalOpen <> 0 Then
                ' Clamps any nonzero open and close into the range. A low still above the high
                ' after this cannot be repaired, so the record is dropped.
                If originalOpen > originalHigh Then originalOpen = originalHigh
                If originalOpen < originalLow Then originalOpen = originalLow
            End If
            If originalClose <> 0 Then
                If originalClose > originalHigh Then originalClose = originalHigh
                If originalClose < originalLow Then originalClose = originalLow
            End If
            If originalLow > originalHigh OrElse originalHigh < originalLow Then

                modOTError.Log("{0} {1}/{2}, Bad data (bad high-low) on {3}, record removed. O:{4} H:{5} L:{6} C:{7}", _
                               New Object() {msSymbol, moPeriod.Periodicity, moPeriod.Compression, madDate(lRecNum), mafOpen(lRecNum), mafHigh(lRecNum), mafLow(lRecNum), mafClose(lRecNum)})

                bSkipFlag = True

                Call NukeDay(lRecNum)
                lRecNum = lRecNum - 1

                Continue For
            End If
            '------------End Check high/low-----------------

            If mafVolume(lRecNum) < 0 Then mafVolume(lRecNum) = 0
            If mafOpenInt(lRecNum) < 0 Then mafOpenInt(lRecNum) = 0

            ' Records must not step back in time from the previous one examined, and dates before
            ' 1900 are rejected.
            If madDate(lRecNum) < dtPrevBarDate OrElse madDate(lRecNum) < #1/1/1900# Then
                modOTError.Log("{0} {1}/{2}, Bad data (wrong date order) on {3} (Previous bar = {4})", _
                               New Object() {msSymbol, moPeriod.Periodicity, moPeriod.Compression, madDate(lRecNum), dtPrevBarDate})

                NukeDay(lRecNum)
                lRecNum = lRecNum - 1
                Continue For
            End If

            If Not bSkipFlag Then
                ' A gap of 10 or more days since the previous record forces the reference band to
                ' be recomputed on this bar.
                If lRecNum > nStartRec AndAlso madDate(lRecNum).Subtract(madDate(lRecNum - 1)).TotalDays >= 10 Then bSkipFlag = True
            End If

            ' The reference close is refreshed on every tenth index, on the first record, and
            ' after a removal or a long gap. For a positive close the band runs from -49 to 51
            ' times it: a close of 2 gives -98 to 102. The sign test flips the bounds for negative
            ' closes.
            If lRecNum Mod 10 = 0 OrElse lRecNum = nStartRec OrElse bSkipFlag Then
                If originalClose >= 0 Then
                    Raise = originalClose + originalClose * 50
                    Fall = originalClose - originalClose * 50
                Else
                    Fall = originalClose + originalClose * 50
                    Raise = originalClose - originalClose * 50
                End If
                bSkipFlag = False
            End If

            ' Between refreshes, a close at or beyond either bound removes the record.
            If mnSymbolType <> enuSymbolType.enuSymbolTypeForex AndAlso mnSymbolType <> enuSymbolType.enuSymbolTypeForex AndAlso mnSymbolType <> enuSymbolType.enuSymbolTypeIndex AndAlso (originalClose >= Raise OrElse originalClose <= Fall) Then
                modOTError.Log("{0} {1}/{2}, Bad data (high percentage change) on {3}, record removed. O:{4} H:{5} L:{6} C:{7}, Ceiling={8}, Floor={9}", _
                               New Object() {msSymbol, moPeriod.Periodicity, moPeriod.Compression, madDate(lRecNum), mafOpen(lRecNum), mafHigh(lRecNum), mafLow(lRecNum), mafClose(lRecNum), Raise, Fall})

                Call NukeDay(lRecNum)
                lRecNum = lRecNum - 1

                Continue For
            End If

            ' The arrays still hold the incoming values and the original* locals hold the cleaned
            ' ones. The message therefore lists the stored prices first and the cleaned prices
            ' second.
            If mafOpen(lRecNum) <> originalOpen OrElse mafHigh(lRecNum) <> originalHigh OrElse mafLow(lRecNum) <> originalLow Then
                modOTError.TraceVerbose("{0} {1}/{2}, Possible bad tick on {3}, Original=O:{4} H:{5} L:{6} C:{7}, Corrected=O:{8} H:{9} L:{10} C:{11}", _
                                        New Object() {msSymbol, _
                                            moPeriod.Periodicity, _
                                            moPeriod.Compression, _
                                            madDate(lRecNum), _
                                            mafOpen(lRecNum), _
                                            mafHigh(lRecNum), _
                                            mafLow(lRecNum), _
                                            mafClose(lRecNum), _
                                            originalOpen, _
                                            originalHigh, _
                                            originalLow, _
                                            originalClose})
            End If

            mafOpen(lRecNum) = originalOpen
            mafHigh(lRecNum) = originalHigh
            mafLow(lRecNum) = originalLow
            mafClose(lRecNum) = originalClose

        Next lRecNum

    End Sub

    ''' <summary>
    ''' Deletes record nRec by shifting every later record down one slot across all parallel arrays
    ''' and decrementing mlNumRec. Capacity is unchanged, and the last slot keeps a stale copy until
    ''' the arrays are resized.
    ''' </summary>
    Private Sub NukeDay(ByVal nRec As Integer)
        Dim nCount As Integer

        ' Assumes the arrays are already filled, including the close-date array when the period is
        ' not time based. Callers here hold the writer lock.
        For nCount = nRec To mlNumRec - 2
            mafOpen(nCount) = mafOpen(nCount + 1)
            mafHigh(nCount) = mafHigh(nCount + 1)
            mafLow(nCount) = mafLow(nCount + 1)
            mafClose(nCount) = mafClose(nCount + 1)
            mafVolume(nCount) = mafVolume(nCount + 1)
            madDate(nCount) = madDate(nCount + 1)
            If Not moPeriod Is Nothing Then
                If Not moPeriod.TimeBased Then
                    madCloseDate(nCount) = madCloseDate(nCount + 1)
                End If
            End If
            mafOpenInt(nCount) = mafOpenInt(nCount + 1)
            malTBO(nCount) = malTBO(nCount + 1)
        Next nCount

        mlNumRec = mlNumRec - 1

    End Sub

    ''' <summary>
    ''' Scales a single price into a usable range in place. NaN and infinity become 0. A value above
    ''' 10,000,000 is divided by 10,000,000, so 25,000,000 becomes 2.5, and it becomes 0 if still
    ''' too large. Below -10,000,000 it becomes 0.
    ''' </summary>
    Private Sub Normalize(ByRef fPrice As Single)

        If Single.IsNaN(fPrice) OrElse Single.IsInfinity(fPrice) Then
            fPrice = 0
        ElseIf fPrice > 10000000 Then
            fPrice = fPrice / 10000000
            If fPrice > 10000000 Then
                ' Assigning Nothing to a Single stores its default value, 0.
                fPrice = Nothing
            End If
        ElseIf fPrice < -10000000 Then
            fPrice = Nothing
        End If

    End Sub

End Class
