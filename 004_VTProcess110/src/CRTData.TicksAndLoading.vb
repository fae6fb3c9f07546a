' Collects real-time quote and trade fields for one symbol, appends trades to per-periodicity tick
' buffers, loads stored bars into data-period objects, and tells the subscribers in mcolNotify
' about ticks, status changes and bar counts. ProcessTicks is the live path: it fills member
' fields from a batch, hands each complete trade to AddTrades, and notifies subscribers.
' LoadRTData is the history path: it takes bars from an existing DP or from the load-save store
' and trims them by date. It also applies the price modifier and pushes the bars into the DP. Both
' paths share mfPriceModifier, set lazily by AdjustPrice and the CheckPriceAdjustment functions.
' Every subscriber loop locks mcolNotify.
Option Compare Text
Option Explicit On
Imports ZenveLor
Imports VelnoMex
Imports System.Runtime.InteropServices
Imports VTWeb110
Imports QuariVex
Imports VTVotingEngine110
Imports VTRTManager110

Partial Public Class CRTData
    Implements IOTRTData, IOTDataNotify
    ''' <summary>
    ''' Applies one batch of parallel field/value pairs, the first nNumFields entries of narrFields
    ''' and varrValues, to the member fields. It returns whether a visual update was raised.
    ''' nDataChanged collects bits: Open 1, High 2, Low 4, Volume 128, Close 4194304. A batch that
    ''' carries only Volume gives 128 and so asks for a visual update on its own. The caller owns
    ''' afLast and adTimes and must size them to hold one more entry at index nNumTrades. Fixed-date
    ''' and test profiles return False before any field is touched.
    ''' </summary>
    Private Function ProcessTicks(ByVal nNumFields As Integer, ByRef narrFields() As enuField, ByRef varrValues() As Object, ByVal bCorrection As Boolean, ByVal bLastTick As Boolean, ByRef nNumTrades As Integer, ByRef afLast() As Single, ByRef adTimes() As Date) As Boolean
        Dim bHaveTrade As Boolean, bHaveQuote As Boolean, bHaveTradeData As Boolean, bUpdateVisual As Boolean
        Dim fPrevClose As Double, sngStart As Single
        Dim n As Integer, nDataChanged As Integer, bValidTrade As Boolean, bValidQuote As Boolean
        Dim notifyVal As IOTDataNotify
        Dim mbEnum As IEnumerator
        Dim bAddTick As Boolean
        Dim fSavedClose As Double

        bUpdateVisual = False

        'If this is a fixed day session, don't add any new tick data
        If Not goProfile Is Nothing Then
            If goProfile.FixedMarketDate OrElse goProfile.IsTestProfile Then
                Return False
            End If
        End If

        ' Fields not listed in the Select are skipped, so unknown fields in a batch do nothing.
        For n = 0 To nNumFields - 1
            Select Case narrFields(n)
                Case enuField.enuFieldOpen                                  'Open
                    mfFieldOpen = AdjustPrice(varrValues(n), True)
                    nDataChanged = nDataChanged Or 1
                Case enuField.enuFieldHigh                                  'High
                    mfFieldHigh = AdjustPrice(varrValues(n), True)
                    nDataChanged = nDataChanged Or 2
                Case enuField.enuFieldLow                                   'Low
                    mfFieldLow = AdjustPrice(varrValues(n), True)
                    nDataChanged = nDataChanged Or 4
                Case enuField.enuFieldClose                                 'Close
                    mfFieldClose = varrValues(n)
                    nDataChanged = nDataChanged Or 4194304
                Case enuField.enuFieldLast                                  'Last
                    ' Keeps the previous Last before it is overwritten, so the traced bad-tick
                    ' check below can compare the new price with it.
                    fSavedClose = mfFieldLast
                    mfFieldLast = AdjustPrice(varrValues(n), True)
                    bHaveTrade = True
                Case enuField.enuFieldPrevClose                             'Previous Close
                    mfFieldPrevClose = AdjustPrice(varrValues(n), True)
                Case enuField.enuFieldBid                                   'Bid
                    mfFieldBid = AdjustPrice(varrValues(n), True)
                    ' A Bid or Ask in the batch stamps the quote time. Trades are stamped
                    ' separately, in mdLastTradeAt.
                    mdLastQuoteAt = Now()
                Case enuField.enuFieldAsk                                   'Ask
                    mfFieldAsk = AdjustPrice(varrValues(n), True)
                    mdLastQuoteAt = Now()
                Case enuField.enuField52WeekHigh                       '52WeekHigh
                    mfField52WeekHigh = AdjustPrice(varrValues(n), False)
                Case enuField.enuField52WeekLow                        '52WeekLow
                    mfField52WeekLow = AdjustPrice(varrValues(n), False)
                Case enuField.enuFieldNet                                   'Net
                    mfFieldNet = AdjustPrice(varrValues(n), False)
                Case enuField.enuFieldNetPct                                'Net%
                    mfFieldNetPct = varrValues(n)
                Case enuField.enuFieldVolume                                'Volume
                    mfFieldVolume = varrValues(n)
                    nDataChanged = nDataChanged Or 128
                Case enuField.enuFieldOpenInt                              'OpenInterest
                    mfFieldOpenInt = varrValues(n)
                Case enuField.enuFieldTradeSize                             'TradeSize
                    mfFieldTradeSize = varrValues(n)
                    ' bValidTrade starts False, so a batch with no TradeSize field never adds a
                    ' tick. Non-index symbols always pass. An index with size 0 is dropped, while
                    ' an index with size 5 is kept.
                    bValidTrade = (mnSymbolType <> enuSymbolType.enuSymbolTypeIndex) Or (mfFieldTradeSize > 0)  'This is only needed for
                    'indices which are currently flagged to have volume data... most of the time these do not have volume data, so just discard a
                    'zero volume data trade
                Case enuField.enuFieldBidSize                               'BidSize
                    mfFieldBidSize = varrValues(n)
                Case enuField.enuFieldAskSize                               'AskSize
                    mfFieldAskSize = varrValues(n)
                Case enuField.enuFieldBidExchange                           'BidExchange
                    msFieldBidExchange = varrValues(n)
                Case enuField.enuFieldAskExchange                           'AskExchange
                    msFieldAskExchange = varrValues(n)
                Case enuField.enuFieldTradeTime                             'Last Trade Time
                    mdFieldTradeTime = varrValues(n)
                    bHaveTradeData = True
                Case enuField.enuFieldBidIndicator 'Bid Indicator
                    msFieldBidIndicator = varrValues(n)
                Case enuField.enuFieldExLast
            End Select
        Next


        ' A tick is recorded only when Last, TradeTime and a valid TradeSize all arrive in the
        ' same batch.
        bAddTick = bHaveTradeData And bHaveTrade And bValidTrade

        If bAddTick Then
            mdLastTradeAt = Now()
            ' Writes into the caller's arrays at the running count, so calls sharing the same
            ' arrays and counter build up one list of trades.
            afLast(nNumTrades) = mfFieldLast
            adTimes(nNumTrades) = mdFieldTradeTime
            nNumTrades += 1

            If gtsDebugRealTime.TraceInfo Then
                ' Skipped when the previous Last was still 0, so the first trade of a session is
                ' never compared with a missing price.
                If fSavedClose <> 0 Then
                    IsBadTick(mdFieldTradeTime, mfFieldLast, fSavedClose, enuField.enuFieldLast)
                End If
            End If

            ' Copies the now-current Last, trade time and size into every periodicity's tick
            ' buffer.
            AddTrades()

        End If

        ' OmniScan symbols never raise a visual update. When the OmniData feed is selected,
        ' bUpdateVisual keeps its initial False. In both cases only bLastTick can trigger the
        ' notification below.
        If Not mnSymbolType = enuSymbolType.enuOmniScan Then
            If Not (goGlobals.OmniDataFeedSelected) Then
                bUpdateVisual = (nDataChanged = BAR_MASK) OrElse (nDataChanged = OHLC_MASK) OrElse (nDataChanged = 128)
            End If
        Else
            bUpdateVisual = False
        End If

        If (bLastTick Or bUpdateVisual) Then
            ' The helper's result replaces the flag, so a requested update can still turn into no
            ' update.
            bUpdateVisual = UpdateDPAndNotifyClients(bLastTick, nDataChanged, bUpdateVisual)

            If bUpdateVisual Then
                CUtility.CalculateNetChange(GetNetChangeDP(), -1, mfFieldNet, mfFieldNetPct)
            End If

            'Moved after calculating the net change above so that the 1MIN notify will have current net values
            SyncLock mcolNotify
                ' Holding the same lock that the other notification loops use keeps the collection
                ' stable while it is enumerated. Nothing entries are skipped.
                For Each notifyVal In mcolNotify
                    If Not notifyVal Is Nothing Then
                        If goGlobals.DebugStats Then
                            ' Timer() counts seconds since midnight. The difference is logged in
                            ' milliseconds to one decimal, so 0.0123 s prints as 12.3.
                            sngStart = Timer()
                        End If

                        ' A trade of this batch counts, also when a quote came after it.
                        notifyVal.NotifyTick(Me, nNumTrades > 0, bLastTick)

                        If goGlobals.DebugStats Then
                            Call Log(notifyVal.Name & " - " & msSymbol & " tick: " & Format((Timer() - sngStart) * 1000, "0.0"))
                        End If

                    End If
                Next
            End SyncLock
        End If

        ' Returns the flag as set by UpdateDPAndNotifyClients. If that call is not made, the value
        ' decided from the field bits stands.
        Return bUpdateVisual
    End Function
    ''' <summary>
    ''' Convenience overload that raises no DPChanged notice.
    ''' </summary>
    Private Sub NotifyForHistoricalUpdates(ByVal nIndex As Integer, ByVal bEndOfData As Boolean)
        NotifyForHistoricalUpdates(nIndex, bEndOfData, False)

    End Sub
    ''' <summary>
    ''' Updates the loading flags of one periodicity after a historical batch, then notifies
    ''' subscribers. StatusChanged is sent when the overall DataLoadDone flips, StatusChangedPC and
    ''' DPChanged are sent in the cases below, and NotifyBars is always sent with the DP's current
    ''' record count.
    ''' </summary>
    Private Sub NotifyForHistoricalUpdates(ByVal nIndex As Integer, ByVal bEndOfData As Boolean, ByVal bDPChange As Boolean)
        Dim notifyVal As IOTDataNotify
        Dim bOldDataLoadDone As Boolean
        Dim bOldDataLoadIsPending As Boolean

        ' Read before the period's flags change, so the check below sees only a transition caused
        ' by this call.
        bOldDataLoadDone = DataLoadDone
        With maryPCS(nIndex)
            bOldDataLoadIsPending = Not .DataLoadIsPending  'Set to opposite so that we force a notify change
            ' Pending is only ever cleared here, never set, and only when bEndOfData is True.
            ' DataOutdated stays True while more data is expected.
            .DataLoadIsPending = .DataLoadIsPending And Not bEndOfData
            .DataOutdated = Not bEndOfData

            ' Once loading completes, the data server's timeout for this object is removed, so
            ' CheckTimeOut-driven re-requests stop for it.
            If bOldDataLoadDone <> DataLoadDone Then
                If DataLoadDone Then
                    goDataServer.RemoveTimeout(Me)
                End If
                SyncLock mcolNotify
                    For Each notifyVal In mcolNotify
                        If Not notifyVal Is Nothing Then
                            notifyVal.NotifyChange(Me, enuDataChangedType.enuRTData_StatusChanged, 0, 0)
                        End If
                    Next
                End SyncLock
            End If

            'Forget check.  We need to notify these guys always during historial updates as they could be called during the middle of a large historical update.
            If bOldDataLoadIsPending <> Not .DataLoadIsPending Then
                SyncLock mcolNotify
                    For Each notifyVal In mcolNotify
                        If Not notifyVal Is Nothing Then
                            notifyVal.NotifyChange(Me, enuDataChangedType.enuRTData_StatusChangedPC, .oPeriod.Periodicity, .oPeriod.Compression)
                        End If
                    Next
                End SyncLock
            End If

            If bDPChange Then
                SyncLock mcolNotify
                    For Each notifyVal In mcolNotify
                        If Not notifyVal Is Nothing Then
                            notifyVal.NotifyChange(Me, enuDataChangedType.enuRTData_DPChanged, .oPeriod.Periodicity, .oPeriod.Compression)
                        End If
                    Next
                End SyncLock
            End If

            SyncLock mcolNotify
                For Each notifyVal In mcolNotify
                    If Not notifyVal Is Nothing Then
                        notifyVal.NotifyBars(Me, .oPeriod.Periodicity, .oPeriod.Compression, .oDP.NumRec)
                    End If
                Next
            End SyncLock

            ' Seconds since midnight from Timer(), stamping when this periodicity last changed.
            .fLastUpdated = Timer()
        End With

    End Sub
    ''' <summary>
    ''' Appends the current trade to the tick buffers of every periodicity in maryPCS. Each buffer
    ''' grows on demand, and nTicks counts the filled entries.
    ''' </summary>
    Private Sub AddTrades()
        Dim n As Integer
        Dim nP As Integer
        'This routine updates one minute data only
        For nP = 0 To mnPCCount - 1
            With maryPCS(nP)
                If (.nTicks >= .nMaxTicks) Then
                    ' Growth is 2n+1, so capacity goes 0, 1, 3, 7, 15. The arrays therefore never
                    ' need a starting size and the cost of appending stays low.
                    .nMaxTicks = 2 * .nMaxTicks + 1
                    ReDim Preserve .adTimes(.nMaxTicks)
                    ReDim Preserve .afPrices(.nMaxTicks)
                    ReDim Preserve .afVolume(.nMaxTicks)
                End If

                .adTimes(.nTicks) = mdFieldTradeTime
                .afPrices(.nTicks) = mfFieldLast
                .afVolume(.nTicks) = mfFieldTradeSize
                ' For OmniScan, non-tick periods get zero volume. Tick periods count a zero-size
                ' trade as 1, so each tick still adds volume.
                If mnSymbolType = enuSymbolType.enuOmniScan Then
                    If .oPeriod.Periodicity <> enuPeriodicity.enuPeriodTicks Then
                        .afVolume(.nTicks) = 0
                    Else
                        If .afVolume(.nTicks) = 0 Then
                            .afVolume(.nTicks) = 1
                        End If
                    End If
                End If
                .nTicks += 1
            End With
        Next
    End Sub
    ''' <summary>
    ''' Promotes the data status to RealTime or Delayed from the last trade time. Once RealTime, the
    ''' status is never changed here, and nothing happens in end-of-day mode.
    ''' </summary>
    Private Sub SetDataStatus()
        If Not mnDataStatus = enuDataStatus.enuRealTime Then
            If Not goDataServer.EOD Then
                ' Acts only when the trade time is later than the trade date that the period
                ' manager builds for the current time at tick periodicity.
                If mdFieldTradeTime > goTradePeriodMgr.MakeTradeDate(msCountry, msExchange, goGlobals.OT_Now, enuPeriodicity.enuPeriodTicks, 1) Then
                    ' The status is RealTime if the trade is less than 10 minutes old. For a trade
                    ' at 10:00, a check at 10:05 gives RealTime and a check at 10:15 gives
                    ' Delayed.
                    mnDataStatus = IIf(goGlobals.OT_Now < mdFieldTradeTime.AddMinutes(10), enuDataStatus.enuRealTime, enuDataStatus.enuDelayed)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Called repeatedly to watch outstanding history requests. Each periodicity that is still
    ''' pending past its timeout, measured from dRequested, is requested again. The result is True
    ''' if any periodicity was requested and pending when checked.
    ''' </summary>
    Public Function CheckTimeOut() As Boolean
        Dim n As Integer
        Dim sStack As String
        Dim bPending As Boolean
        Dim bWasPending As Boolean

        sStack = ""
        Try

            For n = 0 To mnPCCount - 1
                With maryPCS(n)

                    ' Computed before any re-request, so the result reflects the state found at
                    ' entry.
                    bWasPending = bWasPending Or (.bDataRequested And .DataLoadIsPending)
                    If (.bDataRequested And .DataLoadIsPending And (goGlobals.OT_Now >= .dRequested.AddSeconds(GetRequestTimeout(n)))) Then
                        Call RequestIntradayDataByIndex(n)
                    End If

                End With
            Next

            CheckTimeOut = bWasPending

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Public teardown that runs the interface Dispose under the same native-exception logging
    ''' guard used elsewhere in this class.
    ''' </summary>
    Public Sub Destroy()
        Dim sStack As String

        sStack = ""
        Try

            Call IOTRTData_Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Loads stored bars for one periodicity into oDP, trims them by date, then processes and
    ''' reduces the DP. bDirty reports whether records were cut away. dLastUpdated starts at
    ''' 1/1/1900 as a default, and both it and dStartDateRequested are passed on to LoadData.
    ''' </summary>
    Private Sub LoadRTData(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dStartDate As Date, _
                           ByVal nNumRecsToLoad As Integer, ByVal oDP As CDP, ByVal sExchange As String, ByVal bLoadFromLowerTimeframes As Boolean, _
                           ByRef bDirty As Boolean, ByRef dLastUpdated As Date, ByRef dStartDateRequested As Date)
        Dim nNumRecs As Integer
        Dim x As Integer, nRecords As Integer, nCutOffIndex As Integer
        Dim arydDate() As Date, afOpen() As Single, afClose() As Single, afHigh() As Single, afLow() As Single, afVolume() As Single
        Dim dCurTime As Date
        Dim nStartRec As Integer
        Dim nLastRec As Integer, afOpenInt() As Single, bDoIt As Boolean
        Dim nLoadMethod As Int32

        dCurTime = Now
        bDirty = False
        dLastUpdated = #1/1/1900#

        ' News symbols return before any loading, so their DP is neither filled nor processed.
        If (mnSymbolType = enuSymbolType.enuSymbolTypeOmniNews) Then
            'Don't load real-time data for news symbols... we use our separate news sqlite db for this
            Exit Sub
        End If

        If (mnSymbolType = enuSymbolType.enuSymbolTypeOmniEvents) Then
        End If

        Dim smLS As INSLoadSave
        Dim enuMode As enuProfileMode

        smLS = moLoadSave
        ' For the OmniData source and periodicities ordered after minutes, the record count is
        ' replaced by the number of one-minute trading bars between the start date and now.
        If String.Compare(msDataSource, "OmniData", True) = 0 Then
            If nPeriodicity > enuPeriodicity.enuPeriodMinutes Then
                Dim tpTP As INSTradePeriodPC
                tpTP = goTradePeriodMgr.GetReference(msSymbol, msCountry, msExchange, enuPeriodicity.enuPeriodMinutes, 1, enuNSTimeZone.enuTZSystem, Nothing)
                nNumRecsToLoad = tpTP.NumTradeBarsBetween(dStartDate, goGlobals.OT_Now)
            End If
        End If
        If Not smLS Is Nothing Then
            ' With Option Compare Text in effect this comparison ignores case. The progress text
            ' is set for every source except "Dalriza".
            bDoIt = StrComp(msDataSource, "Dalriza") <> 0
            If bDoIt Then
                goProcess.ProcessMajor = TL("%1: Loading Data...", msSymbol)
            End If
            enuMode = enuProfileMode.enuRT

            ' Only non-time-based periods try the existing DP first. Time-based periods, and any
            ' period where the cache gives no records, fall through to the load-save store.
            If Not oDP.Period.TimeBased Then
                nRecords = LoadCachedData(nPeriodicity, nCompression, arydDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            End If

            If nRecords = 0 Then
                nRecords = smLS.LoadData(msSymbol, msCountry, sExchange, mnSymbolType, msDataPath, enuMode, nNumRecsToLoad, dCurTime, _
                        nPeriodicity, nCompression, arydDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, dLastUpdated, dStartDateRequested)
            End If

            If (nRecords > 0) Then
                'Support for price adjusted symbols....
                AdjustDPDataWithPriceModifier(True, 0, nRecords, afOpen, afHigh, afLow, afClose)

                'WARNING:  Modifying this logic (i.e. this function and AAF.cls) can have horrible consequences with respect to the startdate problem of symbols having the wrong start date when logging into the app!
                If (bLoadFromLowerTimeframes) OrElse (Not goProfile Is Nothing AndAlso goProfile.FixedMarketDate) Then
                    'Check to see if real-time data contains data beyond the user's live market date
                    If arydDate(nRecords - 1) > goGlobals.OT_Now Then
                        'Found a date beyond the live OT_Now date... remove it

                        nCutOffIndex = BinarySearchDate(arydDate, nRecords, goGlobals.OT_Now, True)
                        ' Records 0 through nCutOffIndex are kept. With 10 records and a cutoff of
                        ' 6, nRecords becomes 7 and the arrays are resized to upper bound 6. A
                        ' cutoff of 0 resizes to -1, which leaves empty arrays.
                        If nCutOffIndex >= 0 Then
                            bDirty = True
                            If nCutOffIndex = 0 Then
                                nRecords = 0
                                nLastRec = -1
                            Else
                                nRecords = nCutOffIndex + 1
                                nLastRec = IIf(nRecords > 0, nRecords - 1, 0)
                            End If
                            ReDim Preserve arydDate(nLastRec)
                            ReDim Preserve afOpen(nLastRec)
                            ReDim Preserve afHigh(nLastRec)
                            ReDim Preserve afLow(nLastRec)
                            ReDim Preserve afClose(nLastRec)
                            ReDim Preserve afVolume(nLastRec)
                            ReDim Preserve afOpenInt(nLastRec)
                        End If
                    End If
                Else
                    ' If even the newest record is older than dStartDate, the cutoff equals
                    ' nRecords and every record is discarded.
                    If arydDate(nRecords - 1) < dStartDate Then
                        nCutOffIndex = nRecords
                    Else
                        nCutOffIndex = BinarySearchDate(arydDate, nRecords, dStartDate, True)
                    End If
                    If nCutOffIndex >= 0 Then
                        bDirty = True
                        ' Shifts the kept records to the front. With 10 records and a cutoff of 3,
                        ' records 3 to 9 become 0 to 6 and 7 remain.
                        nRecords = nRecords - nCutOffIndex
                        For x = 0 To nRecords - 1
                            arydDate(x) = arydDate(x + nCutOffIndex)
                            afOpen(x) = afOpen(x + nCutOffIndex)
                            afHigh(x) = afHigh(x + nCutOffIndex)
                            afLow(x) = afLow(x + nCutOffIndex)
                            afClose(x) = afClose(x + nCutOffIndex)
                            afVolume(x) = afVolume(x + nCutOffIndex)
                            afOpenInt(x) = afOpenInt(x + nCutOffIndex)

                        Next
                        ' When nothing remains, the arrays keep one element, but nRecords is 0, so
                        ' nothing is added to the DP below.
                        nLastRec = IIf(nRecords > 0, nRecords - 1, 0)
                        ReDim Preserve arydDate(nLastRec)
                        ReDim Preserve afOpen(nLastRec)
                        ReDim Preserve afHigh(nLastRec)
                        ReDim Preserve afLow(nLastRec)
                        ReDim Preserve afClose(nLastRec)
                        ReDim Preserve afVolume(nLastRec)
                        ReDim Preserve afOpenInt(nLastRec)
                    End If
                End If

                If (nRecords > 0) Then
                    ' The flag passed after afOpenInt is False only for OmniScan symbols.
                    oDP.AddBarsToDP(nRecords, afOpen, afHigh, afLow, afClose, afVolume, arydDate, afOpenInt, (mnSymbolType <> enuSymbolType.enuOmniScan), False)
                End If
            End If

            ' Processing runs even when no bars were loaded. If ReduceData reports that it trimmed
            ' the DP to nNumRecsToLoad, the DP is processed again.
            oDP.ProcessDP(True, False, 0, gbTraceData)

            If (oDP.ReduceData(nNumRecsToLoad) = True) Then
                oDP.ProcessDP(False, False, 0, gbTraceData)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the bars already held in this object's DP for the given periodicity, handing its
    ''' arrays back through the ByRef parameters. The result is 0 when the periodicity is not
    ''' registered, has no DP, or has no records, and the arrays are then left untouched.
    ''' </summary>
    Private Function LoadCachedData(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                    ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single) As Integer
        Dim nIndex As Integer
        Dim oDP As IOTDP

        nIndex = PCRecordIndex(nPeriodicity, nCompression)
        If nIndex < 0 Then
            Return 0
        End If

        oDP = DPObject(nPeriodicity, nCompression)
        If oDP Is Nothing Then
            Return 0
        ElseIf oDP.NumRec = 0 Then
            Return 0
        End If

        adDate = oDP.ArrDate
        afOpen = oDP.ArrOpen
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow
        afClose = oDP.ArrClose
        afVolume = oDP.ArrVolume
        afOpenInt = oDP.ArrOpenInt

        Return oDP.NumRec
    End Function
    ''' <summary>
    ''' Multiplies open, high, low and close from nStartRec up to nNumRec-1 by a price modifier.
    ''' Volume is not changed. The modifier is chosen from the last close, using the saved-data or
    ''' the data-feed variant.
    ''' </summary>
    Private Sub AdjustDPDataWithPriceModifier(ByVal bSaved As Boolean, ByVal nStartRec As Integer, _
                                              ByVal nNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, _
                                              ByRef afLow() As Single, ByRef afClose() As Single)
        Dim x As Integer
        Dim fAdjustPrice As Single

        If nNumRec <= 0 Then Exit Sub

        If bSaved Then
            fAdjustPrice = CheckPriceAdjustment_Saved(afClose(nNumRec - 1))
        Else
            fAdjustPrice = CheckPriceAdjustment_DataFeed(afClose(nNumRec - 1))
        End If

        If fAdjustPrice <> 0 Then
            ' A modifier of 0 or 1 leaves the bars as they are. With a modifier of 0.01, a close
            ' of 2500 becomes 25.
            If fAdjustPrice = 1 Then Exit Sub
            For x = nStartRec To nNumRec - 1
                'Profit code means if mfPriceModifier is 1 or 0 then skip.
                'a 1:1 price modifier probably is not worth it though except that
                'adds are calculate the price modifier on every add... so you
                'can end up with 3600 calculations wasted that always come out to be 1.
                'A visual inefficiency not a performance one.
                afOpen(x) = afOpen(x) * fAdjustPrice
                afHigh(x) = afHigh(x) * fAdjustPrice
                afLow(x) = afLow(x) * fAdjustPrice
                afClose(x) = afClose(x) * fAdjustPrice
            Next
        End If

    End Sub
    ''' <summary>
    ''' Scales a feed price by mfPriceModifier. When bCalculateFactor is True, the first such call
    ''' fixes the modifier from this price. With a modifier of 0.5, a price of 150 returns 75. Calls
    ''' with False apply whatever modifier is already set and never compute one.
    ''' </summary>
    Private Function AdjustPrice(ByVal fPrice As Double, ByVal bCalculateFactor As Boolean) As Double
        'Faster code
        If bCalculateFactor Then
            CheckPriceAdjustment_DataFeed(fPrice)
        End If
        If mfPriceModifier = 0 OrElse mfPriceModifier = 1 Then  'No change necessary... Save time
            Return fPrice
        Else
            Return fPrice * mfPriceModifier
        End If

    End Function
    ''' <summary>
    ''' Caches the modifier for stored bars, where 0 means not yet computed. Non-option symbols are
    ''' fixed at 1. If the calculation returns 0, it is tried again on the next call.
    ''' </summary>
    Private Function CheckPriceAdjustment_Saved(ByVal fClose As Double) As Single
        If mfSavedPriceModifier = 0 Then
            If mnSymbolType = enuSymbolType.enuSymbolTypeOption Then
                mfSavedPriceModifier = CheckPriceAdjustment(fClose)
            Else
                mfSavedPriceModifier = 1
            End If
        End If
        Return mfSavedPriceModifier
    End Function
    ''' <summary>
    ''' Caches the feed modifier the same way. The price that triggers the first computation decides
    ''' the modifier for every later feed price.
    ''' </summary>
    Private Function CheckPriceAdjustment_DataFeed(ByVal fClose As Double) As Single
        If mfPriceModifier = 0 Then
            mfPriceModifier = CheckPriceAdjustment(fClose)
        End If
        Return mfPriceModifier
    End Function
    ''' <summary>
    ''' Options compute the modifier from the symbol's typical price and the given close. The
    ''' temporary symbol is disposed in Finally even if the calculation throws. Other symbol types
    ''' take the PriceModifier of the one-minute trade period and do not use fClose.
    ''' </summary>
    Private Function CheckPriceAdjustment(ByVal fClose As Double) As Single
        Dim oStockData As INSSymbol
        Dim oProfitData As CProfitData
        Dim oTP As INSTradePeriodPC

        If mnSymbolType = enuSymbolType.enuSymbolTypeOption Then
            oStockData = New CSymbol
            Try
                oStockData.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, "CRTData.CheckPriceAdjustment")

                oProfitData = New CProfitData()
                Return oProfitData.CalculatePriceAdjustment(oStockData.TypicalPrice, fClose)
            Finally
                oStockData.Dispose()
            End Try
        Else
            oTP = goTradePeriodMgr.GetReference(msSymbol, msCountry, msExchange, enuPeriodicity.enuPeriodMinutes, 1, enuNSTimeZone.enuTZSystem, Nothing)
            Return oTP.PriceModifier
        End If

    End Function
    ''' <summary>
    ''' Makes sure every periodicity in maryPCS has a DP, creating and initializing any that are
    ''' missing. The start index that ValidateDP returns is not needed here.
    ''' </summary>
    Public Sub CreateEmptyDPs()
        Dim n As Integer
        Dim sStack As String

        sStack = ""
        Try

            For n = 0 To mnPCCount - 1
                Call ValidateDP(n, 0, DataNow)
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Creates the periodicity's DP if it is missing and returns the index where records from
    ''' dStartDate onward begin. The result is 0 for a new or empty DP, or when no record is found
    ''' for the date.
    ''' </summary>
    Private Function ValidateDP(ByVal nIndex As Integer, ByVal nNumRecs As Integer, ByVal dStartDate As Date) As Integer
        Dim nStart As Integer
        Dim adates() As Date

        With maryPCS(nIndex)
            If .oDP Is Nothing Then
                .oDP = New CDP
                InitializeDP(.oDP, .oPeriod)
                nStart = 0
            ElseIf .oDP.NumRec <= 0 Then
                nStart = 0
            Else
                'Seek Start:
                nStart = .oDP.FindRecordByDate(dStartDate)

                If nStart >= 0 Then
                    adates = .oDP.ArrDate
                    ' Steps past a found record that is earlier than dStartDate. With bars at
                    ' 9:30, 9:31 and 9:32 and a start of 9:31:30, a returned index of 1 becomes 2.
                    If dStartDate > adates(nStart) Then
                        nStart += 1

                    End If
                Else
                    nStart = 0
                End If
            End If
        End With

        ValidateDP = nStart

    End Function
End Class
