' Builds the price series of a composite symbol from the price series of its member CRTData
' objects. An ordinary composite averages its members' bars onto the composite's own trade-bar
' grid. A pair trader instead gets a spread or ratio series made from its first two members.
' CompositeCreateDP checks that every member has loaded its data. It then reinitialises the
' period's DP, runs CompositeAverageDPs over the whole history and sends the historical-update
' notification. CompositeAverageDPs hands pair traders to UpdatePairTraderSpread, which rebuilds
' the whole pair series, while UpdatePairTraderLastBar recomputes only its last bar. All of them
' work on the shared maryPCS slot chosen by nIndex, on mcolRTData, and for pairs on
' mtRatioSettings and mafRatios.
Option Compare Text
Option Strict On
Option Explicit On

#Region "Imports"
Imports System.Math
Imports ZenveLor
Imports VelnoMex
#End Region 'Imports

Partial Public Class CRTData
    Implements IOTRTData
    Implements IOTDataNotify

#Region "Composite Creation Routines"
    '-------------------------------------------------------------------------------
    'calculate composite dp for specified periodicity and compression
    'this composite dp will be calculated from all the non-separated
    'members of this composite.
    '-------------------------------------------------------------------------------
    Private Sub CompositeCreateDP(ByVal nPeriodicity As enuPeriodicity, _
                                  ByVal nCompression As Short)
        Dim nIndex As Integer
        Dim bNewDBar As Boolean
        Dim oRTData As CRTData


        ' With no members there is nothing to average, so the existing DP is left untouched.
        If mcolRTData.Count <= 0 Then Exit Sub

        'Make sure that initial data has been loaded for
        'all members
        For Each oRTData In mcolRTData.Values
            ' One member without its initial data is enough to stop. The composite then keeps its
            ' previous DP, because building now would average over only part of the members.
            If Not oRTData.InitialDataLoadedPC(nPeriodicity, nCompression) Then
                'this member's collection not loaded yet - must exit
                Exit Sub
            End If
        Next oRTData

        'find index of nPeriodicity
        nIndex = PCRecord(nPeriodicity, nCompression)

        With maryPCS(nIndex)
            If Not (.oDP Is Nothing) Then
                ' The old DP is disposed before InitializeDP sets up the slot again, so the
                ' rebuild below starts from an empty series rather than adding onto old bars.
                .oDP.Dispose()
            End If

            InitializeDP(.oDP, .oPeriod)
        End With

        'indicates that a new bar has been added to the dp
        bNewDBar = True
        'calculate aggregate average for period from its members
        CompositeAverageDPs(nIndex, Date.MinValue, "N/A")

        ' The averaging call above passes Date.MinValue, which makes CompositeAverageDPs start at
        ' the earliest member bar, and "N/A", which is used only in its error log. The
        ' notification is sent after the series has been rebuilt.
        NotifyForHistoricalUpdates(nIndex, True, bNewDBar)
    End Sub

    '''' <summary>
    '''' calculates aggregate (composite) average for passed in period
    '''' </summary>
    '''' <param name="nIndex">periodicity index for aggregate average calculation</param>
    '''' <param name="dStartDate">calculate from this date, set to minDate if calculate for whole array</param>
    Private Sub CompositeAverageDPs(ByVal nIndex As Integer, ByVal dStartDate As Date, _
            ByVal sMemberSymbol As String)
        Dim nFieldsContributing As Integer
        Dim nIndex2 As Integer
        ' Counts the members included in the average, whether or not they have bars. It is the
        ' divisor for the real-time open and previous-close fields.
        Dim nMemberRTData As Integer
        ' Counts the included members that have at least one bar. It is the divisor for the bar
        ' prices, so members with no data do not pull the average down.
        Dim nMembersWithBars As Integer
        Dim oDP As VTVotingEngine110.CDP
        Dim oRTData As CRTData
        ' These one-element arrays are placeholders; on the time-based path they are replaced by
        ' the DP's own arrays after it is resized.
        Dim aryOpen() As Single = New Single(0) {}
        Dim aryHigh() As Single = New Single(0) {}
        Dim aryLow() As Single = New Single(0) {}
        Dim aryClose() As Single = New Single(0) {}
        Dim aryVolume() As Single = New Single(0) {}
        Dim aryDate() As Date = New Date(0) {}
        Dim aryOpenInt() As Single = New Single(0) {}
        Dim aryMemberOpen() As Single
        Dim aryMemberHigh() As Single
        Dim aryMemberLow() As Single
        Dim aryMemberClose() As Single
        Dim aryMemberVolume() As Single
        Dim dDate As Datetime
        Dim nEndAddIndex As Integer
        Dim nCurrentIndex As Integer
        Dim nCurrentTBO As Integer
        Dim nStartIndex As Integer
        Dim aryTBO() As Integer
        Dim nOldNumRec As Integer
        Dim nOffset As Integer

        Dim bError As Boolean
        'needed for member date getprices
        Dim nMemberIndex As Integer

        Dim bHasMixedData As Boolean

        With maryPCS(nIndex)

            ' bHasMixedData becomes True as soon as one member is not YieldCurveSpot. From then
            ' on, YieldCurveSpot members are left out of both loops below. If every member is
            ' YieldCurveSpot, all of them are included.
            For Each oRTData In mcolRTData.Values
                If oRTData.SymbolType <> enuSymbolType.YieldCurveSpot Then
                    bHasMixedData = True
                    Exit For
                End If
            Next oRTData

            ' Pair traders skip averaging entirely; their series is a weighted spread or price
            ' ratio built by UpdatePairTraderSpread.
            If mbPairTrader Then
                UpdatePairTraderSpread(nIndex)
                Exit Sub
            End If

            ' A calculated period is rebuilt from the DP of its base periodicity and compression.
            ' The record count is set to zero first, so AddBarsToDP replaces every bar instead of
            ' appending. dStartDate plays no part on this path.
            If .oPeriod.Calculated Then
                Dim oDPD As CNSDPBase
                oDPD = .oDP.GetDP(Nothing, .oDP.Period.BasePeriodicity, .oDP.Period.BaseCompression)
                ' An empty base series leaves the calculated DP as it was.
                If oDPD.NumRec = 0 Then
                    Exit Sub
                End If
                .oDP.SetNumRec(0)
                .oDP.AddBarsToDP(oDPD.NumRec, oDPD.ArrOpen, oDPD.ArrHigh, oDPD.ArrLow, _
                     oDPD.ArrClose, oDPD.ArrVolume, oDPD.ArrDate, oDPD.ArrOpenInt, _
                                 mnSymbolType <> enuSymbolType.YieldCurve, False)
            ElseIf .oPeriod.TimeBased Then

                ' nIndex2 is the first composite bar to recompute. A start date at or past the end
                ' means nothing to redo. A negative result is clamped to 0, so the recompute
                ' covers the whole array.
                nIndex2 = .oDP.FindRecordByDate(dStartDate)
                If nIndex2 >= .oDP.NumRec Then
                    Exit Sub
                ElseIf nIndex2 < 0 Then
                    nIndex2 = 0
                End If

                'get start and end dates
                Dim dCompStartDate As Datetime = Date.MaxValue
                ' These start values are chosen so that any real member date replaces them; if
                ' either survives the loop, no included member had bars.
                Dim dCompEndDate As Datetime = Date.MinValue
                ' The composite spans from the earliest first bar to the latest last bar over the
                ' included members, which are counted with and without bars for the averages below.
                For Each oRTData In mcolRTData.Values
                    If bHasMixedData = False OrElse _
                      oRTData.SymbolType <> enuSymbolType.YieldCurveSpot Then
                        nMemberRTData = nMemberRTData + 1
                        ' Each member's DP is taken for the same periodicity and compression as
                        ' this composite slot.
                        oDP = CType(oRTData.DPObject(maryPCS(nIndex).oPeriod.Periodicity, _
                            maryPCS(nIndex).oPeriod.Compression), VTVotingEngine110.CDP)
                        If oDP.NumRec > 0 Then
                            nMembersWithBars = nMembersWithBars + 1
                            If oDP.Date(oDP.NumRec - 1) > dCompEndDate Then
                                dCompEndDate = oDP.Date(oDP.NumRec - 1)
                            End If

                            If oDP.Date(0) < dCompStartDate Then
                                dCompStartDate = oDP.Date(0)
                            End If
                        End If
                    End If
                Next oRTData

                ' No included member has bars, so the composite is left unchanged.
                If dCompEndDate = Date.MinValue Then Exit Sub
                If dCompStartDate = Date.MaxValue Then Exit Sub

                ' A Date.MinValue start, as sent by CompositeCreateDP, is replaced by the earliest
                ' first-bar date among the included members.
                If dStartDate = Date.MinValue Then
                    dStartDate = dCompStartDate
                End If

                'get last bar date and add the trade bars up to the composite end date
                nEndAddIndex = .oDP.NumRec - 1
                ' With existing bars, extension starts from the last bar, which already has a
                ' slot, so the offset is 0. With an empty DP, nEndAddIndex is -1 and the offset is
                ' 1. If N trade bars lie between dStartDate and the end, the last index becomes -1
                ' + N + 1 = N.
                If nEndAddIndex >= 0 Then
                    dDate = .oDP.Date(nEndAddIndex)
                    nOffset = 0
                Else
                    dDate = dStartDate
                    nOffset = 1
                End If
                ' The series grows only when some member reaches past the composite's current last
                ' date; otherwise nEndAddIndex stays at the last existing index.
                If dCompEndDate > dDate Then
                    nEndAddIndex += .oDP.TradePeriodPC.NumTradeBarsBetween(dDate, dCompEndDate) + nOffset
                End If

                'set array size
                nOldNumRec = .oDP.NumRec
                ' nOldNumRec is kept so the record count can be restored when the TBO check fails
                ' or no member contributes.
                .oDP.SetNumRec(nEndAddIndex + 1)

                'point dp arrays to newly set arrays
                aryOpen = .oDP.ArrOpen
                ' The arrays are fetched after SetNumRec so they reflect the resized DP;
                ' everything below writes into them directly.
                aryHigh = .oDP.ArrHigh
                aryLow = .oDP.ArrLow
                aryClose = .oDP.ArrClose
                aryVolume = .oDP.ArrVolume
                aryDate = .oDP.ArrDate
                aryTBO = .oDP.ArrTBO

                'replace all what was calculated before on bars that are being aggregated
                nCurrentTBO = .oDP.TradePeriodPC.ConvertDateToTBO(dStartDate)
                ' Every bar from nIndex2 to the end is cleared and given consecutive TBOs counted
                ' from dStartDate's TBO, with the date converted back from that TBO. Bar nIndex2
                ' is therefore taken to fall at dStartDate. Open interest is not cleared.
                For nCurrentIndex = nIndex2 To nEndAddIndex
                    aryOpen(nCurrentIndex) = 0
                    aryHigh(nCurrentIndex) = 0
                    aryLow(nCurrentIndex) = 0
                    aryClose(nCurrentIndex) = 0
                    aryVolume(nCurrentIndex) = 0
                    aryDate(nCurrentIndex) = .oTradePeriodPC.ConvertTBOToDate(nCurrentTBO)
                    aryTBO(nCurrentIndex) = nCurrentTBO
                    nCurrentTBO = nCurrentTBO + 1
                Next nCurrentIndex

                'check if tbo is calculated properly
                For nCurrentIndex = 0 To nEndAddIndex
                    ' A TBO of 0 anywhere in the series, including bars before nIndex2, counts as
                    ' invalid. It is logged together with the symbol, member and period.
                    If aryTBO(nCurrentIndex) = 0 Then

                        modOTError.Log("{0} - {1}, {2}/{3}: CompositeAverageDPs ended up with invalid TBOs", _
                            .oDP.Symbol, sMemberSymbol, .oPeriod.Periodicity, .oPeriod.Compression)

                        bError = True
                        Exit For
                    End If
                Next nCurrentIndex

                ' On a TBO error the previous record count is restored and nothing further is
                ' averaged or processed.
                If bError = True Then
                    'there was TBO calculation error, do not update composite
                    .oDP.SetNumRec(nOldNumRec)
                    Exit Sub
                End If
                '---------------------------------------------------------
                'nFieldsContributing has count of how many members actually
                'contributed to the bars
                '---------------------------------------------------------

                'get prices and time
                'if there is no price data for one member, skip its bars

                mfFieldOpen = 0.0
                ' The real-time open and previous-close averages are rebuilt from zero on each
                ' call, so they cover the current set of included members.
                mfFieldPrevClose = 0.0

                For Each oRTData In mcolRTData.Values
                    If bHasMixedData = False OrElse _
                       oRTData.SymbolType <> enuSymbolType.YieldCurveSpot Then

                        oDP = CType(oRTData.DPObject(maryPCS(nIndex).oPeriod.Periodicity, _
                            maryPCS(nIndex).oPeriod.Compression), VTVotingEngine110.CDP)
                        'if there is no data, skip this member's bars
                        If oDP.NumRec > 0 Then

                            ' nFieldsContributing decides at the end whether the averaged arrays
                            ' are written back.
                            nFieldsContributing = nFieldsContributing + 1
                            aryMemberOpen = oDP.ArrOpen
                            aryMemberHigh = oDP.ArrHigh
                            aryMemberLow = oDP.ArrLow
                            aryMemberClose = oDP.ArrClose
                            aryMemberVolume = oDP.ArrVolume
                            ' Starting at 0 means that composite bars dated before a member's
                            ' first bar use that member's first bar.
                            nMemberIndex = 0 'This is the index in member dp of the latest matching bar
                            'add price breaks for all fields to calculate average on
                            'each bar that has bars in collection
                            For nCurrentIndex = nIndex2 To nEndAddIndex
                                ' If the member has no bar at this composite date, nMemberIndex
                                ' keeps the last match, so the member's latest known bar is
                                ' carried forward. Example: a member with bars on days 1 and 3
                                ' contributes its day-1 bar to the day-2 composite bar.
                                nStartIndex = oDP.FindRecordByDate(aryDate(nCurrentIndex))
                                If nStartIndex >= 0 Then
                                    nMemberIndex = nStartIndex
                                End If
                                ' Each price is divided by nMembersWithBars, the count of included
                                ' members that have bars. Volume is summed, not averaged. Example:
                                ' three included members closing 10, 20 and 30 give 20.
                                aryOpen(nCurrentIndex) = aryOpen(nCurrentIndex) + aryMemberOpen(nMemberIndex) / nMembersWithBars
                                aryHigh(nCurrentIndex) = aryHigh(nCurrentIndex) + aryMemberHigh(nMemberIndex) / nMembersWithBars
                                aryLow(nCurrentIndex) = aryLow(nCurrentIndex) + aryMemberLow(nMemberIndex) / nMembersWithBars
                                aryClose(nCurrentIndex) = aryClose(nCurrentIndex) + aryMemberClose(nMemberIndex) / nMembersWithBars
                                ' Volume uses the same carried-forward member bar as the prices.
                                aryVolume(nCurrentIndex) = aryVolume(nCurrentIndex) + aryMemberVolume(nMemberIndex)
                            Next
                        End If

                        ' Real-time open and previous close are averaged over every included
                        ' member, also those that contributed no bars.
                        mfFieldOpen = mfFieldOpen + oRTData.GetRTFieldDouble(enuField.enuFieldOpen) / nMemberRTData
                        ' Both real-time fields are divided by nMemberRTData, not
                        ' nMembersWithBars. Example: two included members with opens 10 and 20
                        ' give 15 even if one of them has no bars.
                        mfFieldPrevClose = mfFieldPrevClose + oRTData.GetRTFieldDouble(enuField.enuFieldPrevClose) / nMemberRTData
                    End If
                Next oRTData

                ' At least one member's bars were added, so the averaged arrays and the TBOs are
                ' written back to the DP. Otherwise the old record count is restored.
                If nFieldsContributing > 0 Then
                    'did get bars for at least one member
                    .oDP.SetPriceArr(.oDP.NumRec, aryOpen, aryHigh, aryLow, _
                            aryClose, aryVolume, aryDate, .oDP.ArrOpenInt)
                    .oDP.SetArrTBO(aryTBO)
                Else
                    'did get bars for no members so far
                    .oDP.SetNumRec(nOldNumRec)
                End If

                ' Processing starts at nIndex2, the first bar that was rebuilt, so earlier bars
                ' are not recomputed.
                .oDP.ProcessDP(True, True, nIndex2, gbTraceData)
            End If
        End With

    End Sub
    ''' <summary>
    ''' Recomputes only the last bar of the pair trader's DP and its right-edge weights from copies
    ''' of the first two members' DPs, using the same weighting as UpdatePairTraderSpread. It also
    ''' resets the pair ratio array, filling it with the constant weight unless detrend or Current
    ''' ratios are in use.
    ''' </summary>
    Private Sub UpdatePairTraderLastBar(ByVal nIndex As Integer)
        Dim bSym1 As Boolean
        Dim dStartDate As Date
        Dim dDate As Date
        Dim fOpen As Single
        Dim fHigh As Single
        Dim fLow As Single
        Dim fClose As Single
        Dim fVolume As Single
        Dim fNewRatioDetrender As Single = 0
        Dim fOptionFactor1 As Single
        Dim fOptionFactor2 As Single
        Dim nDetrendIndex As Integer
        Dim mnRatios As Single() = Nothing
        Dim fNewRatioLastBar As Single = 0
        Dim mnDetrendRatios As Single() = Nothing

        If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse _
               mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread Then

            With maryPCS(nIndex)
                Dim oDP As VTVotingEngine110.CDP = .oDP
                Dim nMinRecs As Integer = .MinRecs
                Dim bIsTimeBased As Boolean

                ' Both pair routines set IsPairTrader on the DP before they write into it.
                oDP.IsPairTrader = True
                Dim nLastIndex As Integer
                Dim nCurrentNumRec As Integer

                nCurrentNumRec = oDP.NumRec
                nLastIndex = nCurrentNumRec - 1

                ' An empty pair DP has no last bar to update.
                If nLastIndex < 0 Then
                    Exit Sub
                End If

                ' The member whose symbol matches sSym1 (compared according to Option Compare
                ' Text) gets +fWt1, and the other gets -fWt2. Example: fWt1 = 1 and fWt2 = 0.5
                ' give factors 1 and -0.5 when the first member matches, and -0.5 and 1 when it
                ' does not. bSym1 records which of the two cases applied.
                If StrComp(mcolRTData.Values(0).Symbol, mtRatioSettings.sSym1) = 0 Then
                    fOptionFactor1 = mtRatioSettings.fWt1
                    fOptionFactor2 = -mtRatioSettings.fWt2
                    bSym1 = True
                Else
                    fOptionFactor1 = -mtRatioSettings.fWt2
                    fOptionFactor2 = mtRatioSettings.fWt1
                    bSym1 = False
                End If

                Dim oDP3 As VTVotingEngine110.CDP
                Dim oDP4 As VTVotingEngine110.CDP
                ' The ratio preparation and pricing work on the Copy() results, not on the
                ' members' own DPs.
                oDP3 = CType(mcolRTData.Values(0).DPObject(maryPCS(nIndex).oPeriod.Periodicity, _
                   maryPCS(nIndex).oPeriod.Compression).Copy(), VTVotingEngine110.CDP)
                oDP4 = CType(mcolRTData.Values(1).DPObject(maryPCS(nIndex).oPeriod.Periodicity, _
                   maryPCS(nIndex).oPeriod.Compression).Copy(), VTVotingEngine110.CDP)

                'apply pricefactor
                Dim fPriceFactor1 As Single
                Dim fPriceFactor2 As Single

                If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread Then
                    fPriceFactor1 = CType(oDP3.ProfitData.PriceFactor, Single)
                    fPriceFactor2 = CType(oDP4.ProfitData.PriceFactor, Single)
                Else
                    fPriceFactor1 = 1
                    fPriceFactor2 = 1
                End If

                ' mafRatios is grown, keeping its contents, until it has a slot for the last
                ' index.
                If mafRatios.Length < oDP.NumRec Then
                    ReDim Preserve mafRatios(nLastIndex)
                End If

                Dim oDP1 As VTVotingEngine110.CDP = Nothing
                Dim dStartDateR As DateTime
                If bSym1 = True Then
                    ' The sSym1 member's DP always goes first, and the other symbol's absolute
                    ' weight is passed in. The call returns the ratio array, the index used for
                    ' the latest detrend ratio, and dStartDate, the date whose bars become the
                    ' last bar.
                    PraprePairTraderRatioCalculation(oDP3, oDP4, mtRatioSettings, mnRatios, oDP1, _
                                Math.Abs(fOptionFactor2), nDetrendIndex, dStartDateR, dStartDate, bIsTimeBased)
                Else 'reverse them
                    PraprePairTraderRatioCalculation(oDP4, oDP3, mtRatioSettings, mnRatios, oDP1, _
                                Math.Abs(fOptionFactor1), nDetrendIndex, dStartDateR, dStartDate, bIsTimeBased)
                End If

                Dim nRecord1 As Integer
                Dim nRecord2 As Integer
                ' The same dStartDate is looked up in both copies, and the last bar takes its date
                ' from the first copy.
                nRecord1 = oDP3.FindRecordByDate(dStartDate)
                nRecord2 = oDP4.FindRecordByDate(dStartDate)

                dDate = oDP3.Date(nRecord1)

                ' PriceRatio divides the sSym1 member's price by the other member's, with price
                ' factors applied as written, and ignores the weights.
                If mtRatioSettings.RatioMethod = enuSymPairRatioMethod.PriceRatio Then

                    If bSym1 = True Then
                        fOpen = (oDP3.Open(nRecord1) * fPriceFactor1) / oDP4.Open(nRecord2) * fPriceFactor2
                        fClose = (oDP3.Close(nRecord1) * fPriceFactor1) / oDP4.Close(nRecord2) * fPriceFactor2
                    Else
                        fOpen = (oDP4.Open(nRecord2) * fPriceFactor2) / oDP3.Open(nRecord1) * fPriceFactor1
                        fClose = (oDP4.Close(nRecord2) * fPriceFactor2) / oDP3.Close(nRecord1) * fPriceFactor1
                    End If
                Else
                    ' In detrend or Current mode, the sSym1 side keeps its fixed weight and the
                    ' other side is weighted by the negated latest ratio, mnRatios(nDetrendIndex -
                    ' 1). Example: bSym1 True, weight 1, ratio 0.8, prices 100 and 50 with price
                    ' factors 1 give 100 - 40 = 60.
                    If mtRatioSettings.UseDetrend OrElse mtRatioSettings.RatioType = enuPairRatioDateType.Current Then
                        fOpen = (oDP3.Open(nRecord1) * TIIf(bSym1, fOptionFactor1, -mnRatios(nDetrendIndex - 1)) * fPriceFactor1) + _
                                   (oDP4.Open(nRecord2) * TIIf(Not bSym1, fOptionFactor2, -mnRatios(nDetrendIndex - 1)) * fPriceFactor2)
                        fClose = (oDP3.Close(nRecord1) * TIIf(bSym1, fOptionFactor1, -mnRatios(nDetrendIndex - 1)) * fPriceFactor1) + _
                                     (oDP4.Close(nRecord2) * TIIf(Not bSym1, fOptionFactor2, -mnRatios(nDetrendIndex - 1)) * fPriceFactor2)
                    Else

                        ' Fixed-weight spread. Example: factors 1 and -0.5 with prices 100 and 50
                        ' give 100 - 25 = 75.
                        fOpen = oDP3.Open(nRecord1) * fOptionFactor1 * fPriceFactor1 + oDP4.Open(nRecord2) * fOptionFactor2 * fPriceFactor2
                        fClose = oDP3.Close(nRecord1) * fOptionFactor1 * fPriceFactor1 + oDP4.Close(nRecord2) * fOptionFactor2 * fPriceFactor2
                    End If
                End If

                ' Member highs and lows are not used; the pair bar's high and low are just the
                ' larger and smaller of its open and close. Volume is the mean of the two members'
                ' volumes.
                fLow = Min(fOpen, fClose)
                fHigh = Max(fOpen, fClose)
                fVolume = (oDP3.Volume(nRecord1) + oDP4.Volume(nRecord2)) / 2


                ' The last existing slot is overwritten in place; no bar is added.
                oDP.SetPrice(nLastIndex, fOpen, fHigh, fLow, fClose, fVolume, 0)

                ' In detrend mode weight 2 is the negated last detrend ratio, as the full build
                ' sets it; otherwise it is the other symbol's signed weight.
                If bSym1 = True Then
                    oDP.RightEdgePairWeight1 = fOptionFactor1
                    If mtRatioSettings.UseDetrend OrElse _
                        mtRatioSettings.RatioType = enuPairRatioDateType.Current Then
                        oDP.RightEdgePairWeight2 = -mnRatios(nDetrendIndex - 1)
                    Else
                        oDP.RightEdgePairWeight2 = fOptionFactor2
                    End If
                Else
                    oDP.RightEdgePairWeight1 = fOptionFactor2
                    If mtRatioSettings.UseDetrend OrElse _
                        mtRatioSettings.RatioType = enuPairRatioDateType.Current Then
                        oDP.RightEdgePairWeight2 = -mnRatios(nDetrendIndex - 1)
                    Else
                        oDP.RightEdgePairWeight2 = fOptionFactor1
                    End If
                End If

                ' Without detrend or Current ratios, the ratio array gets one constant entry per
                ' bar: the absolute weight of the non-sSym1 symbol, for example 0.5 when fWt2 is
                ' 0.5.
                If mtRatioSettings.UseDetrend = False AndAlso _
                    mtRatioSettings.RatioType <> enuPairRatioDateType.Current Then
                    ReDim mnRatios(oDP.NumRec - 1)

                    For nRatioIndex As Integer = 0 To mnRatios.Length - 1
                        mnRatios(nRatioIndex) = Math.Abs(TIIf(bSym1, fOptionFactor2, fOptionFactor1))
                    Next
                End If

                ' The ratio array built or returned above is handed to the DP.
                oDP.SetArrPairRatio(mnRatios)
            End With
        End If
    End Sub

    '-------------------------------------------------------------------------------
    'update spreadpair's dp with latest data
    '-------------------------------------------------------------------------------
    Private Sub UpdatePairTraderSpread(ByVal nIndex As Integer)
        ' When bUseDate2 is set, bars from the two symbols are matched by calendar day only;
        ' otherwise the full timestamps must be equal.
        Dim bUseDate2 As Boolean
        Dim dStartDate As DateTime
        Dim dStartDate2 As Date

        Dim fNewRatioLastBar As Single = 0
        Dim mnRatios As Single() = Nothing
        Dim fNewRatio As Single = 0
        Dim mnDetrendRatios As Single() = Nothing
        Dim mnRightEdgeRatios As Single() = Nothing
        Dim nOutIndex As Integer
        Dim nRecordSym1 As Integer
        Dim nRecordSym2 As Integer
        Dim nStartRecord As Integer
        Dim nStartRecord2 As Integer
        Dim nEndRecord As Integer
        Dim nEndRecord2 As Integer

        Dim nNumRecords As Integer
        Dim aryOpen() As Single
        Dim aryHigh() As Single
        Dim aryLow() As Single
        Dim aryClose() As Single
        Dim aryVolume() As Single
        Dim aryOpenInt() As Single
        Dim aryDate() As Date
        Dim aryTBO() As Integer

        Dim fOptionFactor1 As Single
        Dim fOptionFactor2 As Single
        Dim bSym1Used As Boolean
        Dim nNumPairRecs As Integer
        Dim fPriceFactor2 As Single
        Dim fPriceFactor1 As Single
        Dim nMinRecs As Integer
        ' mlCount counts loop steps, so that ATRRatio can drop the first DetrendPeriod paired
        ' bars.
        Dim mlCount As Int32 = 0

        If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse _
               mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread Then

            With maryPCS(nIndex)
                Dim oDP As VTVotingEngine110.CDP = .oDP
                nMinRecs = .MinRecs
                oDP.IsPairTrader = True
                ' The spread operation is set to DivisionAB whatever RatioMethod is chosen.
                oDP.SpreadOperation = enuSpreadOperation.DivisionAB

                Dim oDP1 As CRTData
                Dim oDP2 As CRTData

                ' The pair is the first two members in mcolRTData, so at least two members are
                ' required.
                oDP1 = mcolRTData.Values(0)
                oDP2 = mcolRTData.Values(1)

                If StrComp(oDP1.Symbol, mtRatioSettings.sSym1) = 0 Then
                    fOptionFactor1 = mtRatioSettings.fWt1
                    fOptionFactor2 = -mtRatioSettings.fWt2
                    bSym1Used = True
                Else
                    fOptionFactor1 = -mtRatioSettings.fWt2
                    fOptionFactor2 = mtRatioSettings.fWt1
                    bSym1Used = False
                End If

                Dim oDP3 As VTVotingEngine110.CDP
                Dim oDP4 As VTVotingEngine110.CDP
                oDP3 = CType(oDP1.DPObject(maryPCS(nIndex).oPeriod.Periodicity, _
                   maryPCS(nIndex).oPeriod.Compression), VTVotingEngine110.CDP)
                oDP4 = CType(oDP2.DPObject(maryPCS(nIndex).oPeriod.Periodicity, _
                   maryPCS(nIndex).oPeriod.Compression), VTVotingEngine110.CDP)

                ' If either member has no bars, the pair DP keeps its current contents.
                If oDP3.NumRec = 0 Then
                    Exit Sub
                ElseIf oDP4.NumRec = 0 Then
                    Exit Sub
                Else
                    ' The copies are priced here and later stored as PairDP1 and PairDP2.
                    oDP3 = CType(oDP3.Copy, VTVotingEngine110.CDP)
                    oDP4 = CType(oDP4.Copy, VTVotingEngine110.CDP)
                End If

                'apply pricefactor

                If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread Then
                    fPriceFactor1 = CType(oDP3.ProfitData.PriceFactor, Single)
                    fPriceFactor2 = CType(oDP4.ProfitData.PriceFactor, Single)
                Else
                    fPriceFactor1 = 1
                    fPriceFactor2 = 1
                End If

                Dim oDP1R As VTVotingEngine110.CDP = Nothing
                If bSym1Used = True Then
                    ' A failed preparation leaves the pair DP unchanged. On success it supplies
                    ' the ratios, the start and end dates dStartDate and dStartDate2, the output
                    ' size nNumPairRecs and the bUseDate2 matching mode.
                    If Not PraprePairTraderRatioCalculation(oDP3, oDP4, mtRatioSettings, mnRatios, oDP1R, _
                                Math.Abs(fOptionFactor2), nNumPairRecs, dStartDate, dStartDate2, bUseDate2) Then
                        Exit Sub
                    End If
                Else 'reverse them
                    If Not PraprePairTraderRatioCalculation(oDP4, oDP3, mtRatioSettings, mnRatios, oDP1R, _
                                Math.Abs(fOptionFactor1), nNumPairRecs, dStartDate, dStartDate2, bUseDate2) Then
                        Exit Sub
                    End If
                End If

                ' Both symbols must have a bar matching dStartDate under the chosen matching mode,
                ' or the rebuild is abandoned.
                nRecordSym1 = oDP3.FindRecordByDate(dStartDate)
                nRecordSym2 = oDP4.FindRecordByDate(dStartDate)
                If bUseDate2 Then
                    If oDP3.Date(nRecordSym1).Date <> oDP4.Date(nRecordSym2).Date Then
                        Exit Sub
                    Else
                        nStartRecord = nRecordSym1
                        nStartRecord2 = nRecordSym2
                    End If
                Else
                    If oDP3.Date(nRecordSym1) <> oDP4.Date(nRecordSym2) Then
                        Exit Sub
                    Else
                        nStartRecord = nRecordSym1
                        nStartRecord2 = nRecordSym2
                    End If
                End If

                nRecordSym1 = oDP3.NumRec - 1
                nRecordSym2 = oDP4.NumRec - 1
                ' The end bars are found at dStartDate2. They must match each other and must not
                ' come before their start bars.
                nRecordSym1 = oDP3.FindRecordByDate(dStartDate2)
                nRecordSym2 = oDP4.FindRecordByDate(dStartDate2)
                If bUseDate2 Then
                    If oDP3.Date(nRecordSym1).Date <> oDP4.Date(nRecordSym2).Date OrElse _
                           nRecordSym1 < nStartRecord OrElse nRecordSym2 < nStartRecord2 Then
                        Exit Sub
                    Else
                        nEndRecord = nRecordSym1
                        nEndRecord2 = nRecordSym2
                    End If
                Else
                    If oDP3.Date(nRecordSym1) <> oDP4.Date(nRecordSym2) OrElse _
                            nRecordSym1 < nStartRecord OrElse nRecordSym2 < nStartRecord2 Then
                        Exit Sub
                    Else
                        nEndRecord = nRecordSym1
                        nEndRecord2 = nRecordSym2
                    End If
                End If

                ' The DP is sized to the count from the preparation call, and a zero count leaves
                ' without writing anything.
                oDP.SetNumRec(nNumPairRecs)

                If oDP.NumRec = 0 Then
                    Exit Sub
                Else
                    nNumRecords = oDP.NumRec
                    ' Fresh output arrays are allocated, so the rebuild never reads the DP's
                    ' previous bars.
                    ReDim aryOpen(nNumRecords - 1)
                    ReDim aryHigh(nNumRecords - 1)
                    ReDim aryLow(nNumRecords - 1)
                    ReDim aryClose(nNumRecords - 1)
                    ReDim aryVolume(nNumRecords - 1)
                    ReDim aryOpenInt(nNumRecords - 1)
                    ReDim aryDate(nNumRecords - 1)
                    ReDim aryTBO(nNumRecords - 1)
                End If

                nOutIndex = 0
                nRecordSym1 = nStartRecord
                nRecordSym2 = nStartRecord2

                ' Both symbols are walked in step. When the dates differ, the side that is behind
                ' skips forward until the dates meet. Example: with dates 1,2,3,4 and 1,3,4, the
                ' first walk pairs 1/1, skips its day 2, then pairs 3/3 and 4/4.
                While nRecordSym1 <= nEndRecord AndAlso nRecordSym2 <= nEndRecord2
                    'this can happen when one symbol doesn't get prices for a while
                    If bUseDate2 Then
                        If oDP3.Date(nRecordSym1).Date <> oDP4.Date(nRecordSym2).Date Then
                            If oDP3.Date(nRecordSym1).Date < oDP4.Date(nRecordSym2).Date Then
                                While oDP3.Date(nRecordSym1).Date < oDP4.Date(nRecordSym2).Date AndAlso nRecordSym1 <= nEndRecord
                                    nRecordSym1 += 1
                                End While
                            Else
                                While oDP3.Date(nRecordSym1).Date > oDP4.Date(nRecordSym2).Date AndAlso nRecordSym2 <= nEndRecord2
                                    nRecordSym2 += 1
                                End While
                            End If
                        End If
                    Else
                        If oDP3.Date(nRecordSym1) <> oDP4.Date(nRecordSym2) Then
                            If oDP3.Date(nRecordSym1) < oDP4.Date(nRecordSym2) Then
                                While oDP3.Date(nRecordSym1) < oDP4.Date(nRecordSym2) AndAlso nRecordSym1 <= nEndRecord
                                    nRecordSym1 += 1
                                End While
                            Else
                                While oDP3.Date(nRecordSym1) > oDP4.Date(nRecordSym2) AndAlso nRecordSym2 <= nEndRecord2
                                    nRecordSym2 += 1
                                End While
                            End If
                        End If
                    End If

                    'sometimes due to timezone difference index can go over one period,
                    If nOutIndex < oDP.NumRec Then

                        ' PriceRatio writes a bar for every matched step while there is room in
                        ' the output arrays.
                        If mtRatioSettings.RatioMethod = enuSymPairRatioMethod.PriceRatio Then
                            aryDate(nOutIndex) = oDP3.Date(nRecordSym1)

                            If bSym1Used = True Then
                                aryOpen(nOutIndex) = (oDP3.Open(nRecordSym1) * fPriceFactor1) / oDP4.Open(nRecordSym2) * fPriceFactor2
                                aryClose(nOutIndex) = (oDP3.Close(nRecordSym1) * fPriceFactor1) / oDP4.Close(nRecordSym2) * fPriceFactor2
                            Else
                                aryOpen(nOutIndex) = (oDP4.Open(nRecordSym2) * fPriceFactor2) / oDP3.Open(nRecordSym1) * fPriceFactor1
                                aryClose(nOutIndex) = (oDP4.Close(nRecordSym2) * fPriceFactor2) / oDP3.Close(nRecordSym1) * fPriceFactor1
                            End If

                            aryHigh(nOutIndex) = Max(aryOpen(nOutIndex), aryClose(nOutIndex))
                            aryLow(nOutIndex) = Min(aryOpen(nOutIndex), aryClose(nOutIndex))
                            aryVolume(nOutIndex) = (oDP3.Volume(nRecordSym1) + oDP4.Volume(nRecordSym2)) / 2
                            aryTBO(nOutIndex) = oDP3.TBO(nRecordSym1)
                            nOutIndex += 1

                        ElseIf mtRatioSettings.RatioMethod <> enuSymPairRatioMethod.ATRRatio OrElse _
                            (mtRatioSettings.RatioMethod = enuSymPairRatioMethod.ATRRatio AndAlso _
                            mlCount >= mtRatioSettings.DetrendPeriod) Then

                            ' Reached for every method except PriceRatio. With ATRRatio it is
                            ' reached only once mlCount reaches DetrendPeriod, so the first
                            ' DetrendPeriod steps produce no bar.
                            aryDate(nOutIndex) = oDP3.Date(nRecordSym1)

                            If mtRatioSettings.UseDetrend OrElse mtRatioSettings.RatioType = enuPairRatioDateType.Current Then
                                ' In detrend or Current mode, each output bar uses its own ratio,
                                ' mnRatios(nOutIndex), on the non-sSym1 side. The arithmetic is
                                ' the same as in the last-bar example in UpdatePairTraderLastBar.
                                aryOpen(nOutIndex) = oDP3.Open(nRecordSym1) * TIIf(bSym1Used, fOptionFactor1, -mnRatios(nOutIndex)) * fPriceFactor1 + _
                                        oDP4.Open(nRecordSym2) * TIIf(Not bSym1Used, fOptionFactor2, -mnRatios(nOutIndex)) * fPriceFactor2

                                aryClose(nOutIndex) = oDP3.Close(nRecordSym1) * TIIf(bSym1Used, fOptionFactor1, -mnRatios(nOutIndex)) * fPriceFactor1 + _
                                        oDP4.Close(nRecordSym2) * TIIf(Not bSym1Used, fOptionFactor2, -mnRatios(nOutIndex)) * fPriceFactor2
                            Else
                                aryOpen(nOutIndex) = oDP3.Open(nRecordSym1) * fOptionFactor1 * fPriceFactor1 + oDP4.Open(nRecordSym2) * fOptionFactor2 * fPriceFactor2
                                aryClose(nOutIndex) = oDP3.Close(nRecordSym1) * fOptionFactor1 * fPriceFactor1 + oDP4.Close(nRecordSym2) * fOptionFactor2 * fPriceFactor2
                            End If

                            aryHigh(nOutIndex) = Max(aryOpen(nOutIndex), aryClose(nOutIndex))
                            aryLow(nOutIndex) = Min(aryOpen(nOutIndex), aryClose(nOutIndex))
                            aryVolume(nOutIndex) = (oDP3.Volume(nRecordSym1) + oDP4.Volume(nRecordSym2)) / 2
                            ' A pair bar takes its date and TBO from the first member's copy.
                            aryTBO(nOutIndex) = oDP3.TBO(nRecordSym1)
                            nOutIndex += 1
                        End If
                    End If

                    ' After each step, both indexes move forward together, and the date check at
                    ' the top of the loop realigns them when needed.
                    mlCount += 1
                    nRecordSym1 += 1
                    nRecordSym2 += 1
                End While

                ' The right-edge weights match the pricing above: the sSym1 weight, then either
                ' the negated last ratio or the other fixed weight. PairDP1 holds the copy that
                ' went first into the preparation call, and PairDP2 holds the other.
                If bSym1Used = True Then
                    oDP.RightEdgePairWeight1 = fOptionFactor1
                    If mtRatioSettings.UseDetrend OrElse _
                        mtRatioSettings.RatioType = enuPairRatioDateType.Current Then
                        oDP.RightEdgePairWeight2 = -mnRatios(mnRatios.Length - 1)
                    Else
                        oDP.RightEdgePairWeight2 = fOptionFactor2
                    End If
                    oDP.PairDP1 = CType(oDP3, IOTDP)
                    oDP.PairDP2 = CType(oDP4, IOTDP)
                Else
                    oDP.RightEdgePairWeight1 = fOptionFactor2
                    If mtRatioSettings.UseDetrend OrElse _
                        mtRatioSettings.RatioType = enuPairRatioDateType.Current Then
                        oDP.RightEdgePairWeight2 = -mnRatios(mnRatios.Length - 1)
                    Else
                        oDP.RightEdgePairWeight2 = fOptionFactor1
                    End If
                    oDP.PairDP1 = CType(oDP4, IOTDP)
                    oDP.PairDP2 = CType(oDP3, IOTDP)
                End If


                'if fewer bars were filled than the dp holds, trim the arrays
                If nOutIndex < oDP.NumRec Then
                    ' When fewer bars were produced than nNumPairRecs, for example after ATR
                    ' warm-up or skipped dates, every array is cut to nOutIndex entries.
                    ReDim Preserve aryDate(nOutIndex - 1)
                    ReDim Preserve aryOpen(nOutIndex - 1)
                    ReDim Preserve aryHigh(nOutIndex - 1)
                    ReDim Preserve aryLow(nOutIndex - 1)
                    ReDim Preserve aryClose(nOutIndex - 1)
                    ReDim Preserve aryVolume(nOutIndex - 1)
                    ReDim Preserve aryTBO(nOutIndex - 1)
                    ReDim Preserve aryOpenInt(nOutIndex - 1)
                    If mtRatioSettings.RatioMethod = enuSymPairRatioMethod.ATRRatio Then
                        If Not mnRatios Is Nothing Then
                            ' For ATRRatio, the ratios are shifted down by DetrendPeriod so that
                            ' entry 0 lines up with the first bar produced. Example: with
                            ' DetrendPeriod 14, mnRatios(14) becomes mnRatios(0).
                            System.Array.Copy(mnRatios, mtRatioSettings.DetrendPeriod, mnRatios, 0, nOutIndex)
                            ReDim Preserve mnRatios(nOutIndex - 1)
                        End If
                    End If
                    oDP.SetNumRec(nOutIndex)
                End If

                If mtRatioSettings.UseDetrend = False AndAlso _
                    mtRatioSettings.RatioType <> enuPairRatioDateType.Current Then
                    ' Without detrend or Current ratios, the ratio array is resized to the output
                    ' length and filled with the constant absolute weight of the non-sSym1 symbol.
                    ReDim Preserve mnRatios(nOutIndex - 1)

                    Dim fValue As Single = Math.Abs(TIIf(bSym1Used, fOptionFactor2, fOptionFactor1))
                    Dim nIndexR As Integer
                    For nIndexR = 0 To nOutIndex - 1
                        mnRatios(nIndexR) = fValue
                    Next
                End If

                ' mafRatios refers to the same array that is handed to the DP, and
                ' UpdatePairTraderLastBar later grows it.
                mafRatios = mnRatios

                oDP.SetArrPairRatio(mnRatios)
                ' The record count passed here is taken from the length of the date array, which
                ' follows any trimming above.
                oDP.SetPriceArr(aryDate.Length, aryOpen, aryHigh, aryLow, aryClose, aryVolume, aryDate, aryOpenInt)
                oDP.SetArrTBO(aryTBO)

                ' Every bar was rebuilt, so processing starts at index 0.
                oDP.ProcessDP(True, True, 0, gbTraceData)
            End With
        End If
    End Sub

#End Region 'Composite Creation Routines
 End Class 'CRTData
