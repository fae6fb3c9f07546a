Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.CGlobals
Imports ZenveLor.CTypes
Imports ZenveLor.IOTFramework
Imports VelnoMex.modGlobals
Imports VelnoMex.modPattern
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modSeasonal
Imports VTVotingEngine110.modEnum
Imports VTVotingEngine110.modParamStructs
Imports VTVotingEngine110.modVotingEngine
Imports VTVotingEngine110.modIndicator_Base
Imports VelnoMex.CBarMgr
Imports VelnoMex.CDPEntries
Imports ZenveLor.CNSDPSnapshot
Imports VelnoMex.CNSPersistent
Imports ZenveLor.CNSTimeZone.nsTimeZone
Imports ZenveLor.CSymbol
Imports ZenveLor.CGateway
Imports ZenveLor.modOTError
Imports VTWeb110.CWAFDataDownload.nsWAFData.CWAFData
Imports QuariVex.modPrilaVik
Imports System
Imports VelnoMex.CPeriod
Imports ZenveLor.CNSTradePeriodPC
Imports VelnoMex.modTypes
Imports VelnoMex.modTradePeriod
Imports ZenveLor.GDR
Imports VTWeb110.CWAFQuoteDownload.nsCookieJar.CCookieJar
Imports VTPatternEngine110.modPEnum
Imports VTPatternEngine110.CPatternEvent
Imports VTPatternEngine110.CBarEvent
Imports VTWeb110
Imports VTWeb110.CGRuntimeData.nsGRData.cGRData
Imports VTWeb110.nsQuoteDownload.qbEnum
Imports VTWeb110.CWAFInstrumentData.nsInstrumentData.CInstrumentData
Imports VTGateway110.nsGateway110
Imports VTGateway110.nsGatewayEnum
Imports VTVotingEngine110.modConsensusIntf
Imports VTVotingEngine110.modMasterStudy
Imports VelnoMex.modTradePeriodPC
Imports VTVotingEngine110.modStrategies
Imports VelnoMex.modTypes.enuTacticID
Imports VTVotingEngine110.modLicenseEnum
Imports VTVotingEngine110.modStrategyBacktester


''' <summary>
''' Realtime data object managed by CDataServer
''' </summary>
Partial Public Class CRTData
  Implements ZenveLor.IOTRTData, ZenveLor.IOTDataNotify

  ''' <summary>
  ''' Merges downloaded bars into the DP of record nIndex and stamps the request time.
  ''' </summary>
  Private Function UpdateDPWithBars(ByVal nIndex As Integer, _
                                    ByVal nNumRecs As Integer, _
                                    ByVal nStartRec As Integer, _
                                    ByVal dMaxDate As DateTime, _
                                    ByRef adDateTime() As DateTime, _
                                    ByRef afOpen() As Single, _
                                    ByRef afHigh() As Single, _
                                    ByRef afLow() As Single, _
                                    ByRef afClose() As Single, _
                                    ByRef afVolume() As Single, _
                                    ByRef afOpenInt() As Single) As Integer

    Dim nNumReplaced As Integer, nNumAdded As Integer

    With maryPCS(nIndex)
      .dRequested = Now()
      ' Only the first incoming bar is compared with the last stored bar. A match drops the stored
      ' bar so the incoming one replaces it rather than duplicating it. Intraday and forex bars
      ' compare raw timestamps.
      If nNumRecs > 0 And .oDP.NumRec > 0 Then
        'An overnight session does not affect the date of the first bar of a 1d/30min chart, 
        'The session is registered by the trading session and the data source close price
        Dim dNewDate As DateTime
        If Not (IsIntradayPeriodicity(.oPeriod.BasePeriodicity)) AndAlso (mnSymbolType <> enuSymbolType.enuSymbolTypeForex) Then
          If .oTradePeriodPC.HasOvernightSessions Then
            ' 23 * 60 + 59 = 1439 minutes moves the bar to 23:59 of its own day, so the
            ' overnight-session adjustment sees the end of the calendar day rather than the bar's
            ' stamped time.
            .oTradePeriodPC.AdjustDailyDate(adDateTime(0).Date.AddMinutes(23 * 60 + 59), False, dNewDate)
          Else
            .oTradePeriodPC.AdjustDailyDate(adDateTime(0), False, dNewDate)
          End If
        Else
          dNewDate = adDateTime(0)
        End If

        'Remove the last record in our DP if the dates are the same
        If DateTime.Compare(dNewDate, .oDP.Date(.oDP.NumRec - 1)) = 0 Then
          .oDP.DeleteData(.oDP.NumRec - 1)
        End If
      ' The first update into an empty DP marks the series as loaded.
      ElseIf .oDP.NumRec = 0 AndAlso Not (.InitialDataLoaded) Then
        .InitialDataLoaded = True
      End If

      nNumAdded = .oDP.AddBarsToDP(nNumRecs, afOpen, afHigh, afLow, afClose, afVolume, adDateTime, _
                                  afOpenInt, mnSymbolType <> enuSymbolType.enuSymbolTypeForex, False)

      If DateTime.Compare(dMaxDate, DateTime.MaxValue) <> 0 Then
        Dim nDateIndex As Integer
        'If a max date is specified, look for this record and delete everything after it
        nDateIndex = .oDP.FindRecordByDate(dMaxDate)
        If nDateIndex >= 0 Then .oDP.DeleteData(nDateIndex)
        ' With a max date the result is the full record count after trimming, not the count added.
        ' With DateTime.MaxValue it is the AddBarsToDP count.
        nNumReplaced = .oDP.NumRec
      Else
        nNumReplaced = nNumAdded
      End If
    End With
    UpdateDPWithBars = nNumReplaced
  End Function


  Private Sub SaveDP(ByVal oDP As ZenveLor.IOTDP, _
                       ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                       ByVal nCompression As Short, _
                       ByVal nNumBars As Integer, _
                       ByVal dStartDateRequested As DateTime)
    Dim objLS As ZenveLor.INSLoadSave

    'Don't save 1mcash
    If mnSymbolType = enuSymbolType.enuCashEq Then Exit Sub


    Dim nMaxBars = nNumBars
    ' At least MaxBarsSaved bars are kept. Asking for 500 with MaxBarsSaved at 2000 saves up to
    ' 2000. Asking for 3000 saves up to 3000.
    If nMaxBars < goDataServer.MaxBarsSaved Then nMaxBars = goDataServer.MaxBarsSaved

    objLS = moLoadSave
    If Not objLS Is Nothing And oDP.NumRec > 0 Then
      If Not objLS.ReadOnly Then
        objLS.SaveData(msSymbol, msCountry, oDP.TradePeriodPC.Exchange, mnSymbolType, msSymbol, _
                         msDataPath, enuProfileMode.enuEOD, nPeriodicity, nCompression, False, _
                         oDP.NumRec, oDP.ArrDate, oDP.ArrOpen, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, _
                         oDP.ArrVolume, oDP.ArrOpenInt, nMaxBars, dStartDateRequested)
      End If
    End If
  End Sub

  Private Sub CreateDP_RT(ByVal nIndex As Integer, ByVal bLoadFromLowerTimeframes As Boolean, ByVal bNotify As Boolean)
    Dim bDataDelayed As Boolean
    Dim dEndDateRequested As DateTime, dStartDateRequested As DateTime, dStartDateAdjusted As DateTime
    Dim nCompression As Short
    Dim nSavedPeriodicity As ZenveLor.enuPeriodicity
    Dim nBasePCInfo As Integer '1m or Tick
    Dim oBasePeriodPC As ZenveLor.INSTradePeriodPC
    Dim objRTMgr As ZenveLor.IOTDataNotify
    Dim nMinRecs As Integer

    With maryPCS(nIndex)
      'If we are creating 1m or tick real-time data from scratch, use Tick or 1m as our base
      'If we are trying to calculate this from tick or 1m data, use 1 second or 1 minute as our base
      If .oPeriod.BasePeriodicity = enuPeriodicity.enuPeriodInvalid Then
        nSavedPeriodicity = enuPeriodicity.enuPeriodMinutes
        nCompression = 1
      Else
        nSavedPeriodicity = .oPeriod.BasePeriodicity
        nCompression = .oPeriod.BaseCompression
      End If

      If .oPeriod.Calculated AndAlso .oPeriod.BasePeriodicity <> enuPeriodicity.enuPeriodInvalid Then
        nBasePCInfo = PCRecordIndex(nSavedPeriodicity, nCompression)
        ' Without a base record this exits before loading, creating a DP or notifying, so
        ' InitialDataLoaded keeps its earlier value.
        If nBasePCInfo < 0 Then Exit Sub
        oBasePeriodPC = maryPCS(nBasePCInfo).oTradePeriodPC
        nMinRecs = maryPCS(nBasePCInfo).MinRecs
      Else
        If .oPeriod.TimeBased Then
          oBasePeriodPC = maryPCS(nIndex).oTradePeriodPC
          nMinRecs = maryPCS(nIndex).MinRecs
        Else
          oBasePeriodPC = goTradePeriodMgr.GetReference(msSymbol, msCountry, msExchange, nSavedPeriodicity, nCompression, enuNSTimeZone.enuTZSystem, Nothing)
          nMinRecs = maryPCS(nIndex).MinRecs
        End If
      End If


      'We want to init the DP with a lot more data than we need so that our DP is ensured to meet our
      'lowest historical requirement. Even though we don't save this much data, the DP will start with
      'the maximumn lookback to ensure full data. So, we use our maximum non-test lookback for this
      'In some cases, we really don't need this much but we will resave in this case
      dEndDateRequested = DataNow()
      ' The load window starts nMinRecs bars of the base trade period back from now.
      dStartDateRequested = oBasePeriodPC.DateBarsAfter(dEndDateRequested, -nMinRecs)

      'Only load data if our base is not the Tick or real-time
      If .oPeriod.BasePeriodicity <> enuPeriodicity.enuPeriodInvalid Then
        LoadRTData(nSavedPeriodicity, nCompression, dStartDateRequested, .MinRecs, .oDP, _
                     .oTradePeriodPC.Exchange, bLoadFromLowerTimeframes, bDataDelayed, _
                     .dLastSaved, .dStartDateRequested)
      End If

      .bDataSavedUpToDate = Not bDataDelayed

      'If our database is not big enough, we need to create a new DP and start with a fresh slate
      'This might be the data object created above
      'This is important to maintain data integrity, in case a bunch of old data was added in between runs
      If .oDP.NumRec > 0 Then
        ' A saved series whose last bar is older than the load window is discarded, so no gap is
        ' left between stored and downloaded bars. Test profiles keep old data.
        If Not goWorld.IsTestProfile AndAlso (.oDP.Date(.oDP.NumRec - 1) < dStartDateRequested) Then
          .oDP = New VTVotingEngine110.CDP
          InitializeDP(.oDP, .oPeriod)
        End If
      Else
        .oDP = New VTVotingEngine110.CDP
        InitializeDP(.oDP, .oPeriod)
      End If
      If .oDP Is Nothing Then
        .oDP = New VTVotingEngine110.CDP
        InitializeDP(.oDP, .oPeriod)
      End If

      ' Currencies never wait for a download.
      If mnSymbolType = enuSymbolType.enuSymbolTypeForex Then
        .DataLoadIsPending = False
      ElseIf .oDP.NumRec <= 0 Then
        .DataLoadIsPending = True
      ElseIf Not goSecurity.AuthorizedRT Then
        ' Without real-time authorization the pending flag is cleared only once the last bar
        ' reaches today's trade date. Otherwise it keeps its earlier value.
        If .oDP.Date(.oDP.NumRec - 1) >= oBasePeriodPC.MakeTradeDate(dEndDateRequested) Then
          .DataLoadIsPending = False
        End If
      Else

        'Here's an alternate way to do this except that
        'we always download data going backwards from now with the assumption that 
        'if the first bar is not here then the data source is in error OR it is delayed.
        dStartDateRequested = oBasePeriodPC.DateBarsAfter(dEndDateRequested, -.MinRecs + 1)
        ' dStartDateAdjusted keeps the window start before AdjustStartDate and is used only in the
        ' trace below.
        dStartDateAdjusted = dStartDateRequested

        'Are we in time based mode?
        Dim dTemp As DateTime
        ' Cutoff for the pending test is 15 minutes past now for intraday data, otherwise the
        ' trade date of now.
        dTemp = TIIf(nSavedPeriodicity = enuPeriodicity.enuPeriodMinutes, dEndDateRequested.AddMinutes(15), oBasePeriodPC.MakeTradeDate(dEndDateRequested))

        'Adjust the start date so that we can saved the most recent data plus a couple of days to compensate for missing data

        If DateTime.Compare(.dLastSaved, #1/1/1900#) <> 0 Then
          dStartDateRequested = AdjustStartDate(.oDP.Date(.oDP.NumRec - 1), .dLastSaved, oBasePeriodPC)
        End If

        ' Only the Dalriza source waits for a download, and only while the start still falls on or
        ' before the cutoff. Every other source uses the saved data as is.
        If StrComp(msDataSource, "Dalriza", vbTextCompare) = 0 Then
          .DataLoadIsPending = (DateTime.Compare(dStartDateRequested, dTemp) <= 0)
        Else
          .DataLoadIsPending = False
        End If

        If Not .DataLoadIsPending Then
          TraceInfo _
              ("{0}:{1} {2}/{3}: CreateDP_RT - Saved data up-to-date. Now={4}, " & _
              "StartDate={5}, StartDateAdjusted={6}, LastSaved={7}", _
              msExchange, msSymbol, CInt(.oPeriod.Periodicity), .oPeriod.Compression, dEndDateRequested, _
              dStartDateRequested, dStartDateAdjusted, .dLastSaved)
        End If
      End If

      'Attach existing trend line (if any) to DP
      AttachTrendLineToDP(.oDP)


      ' Set before notifying so clients receiving DataInitialised see the series as loaded.
      .InitialDataLoaded = True

      If bNotify Then
        'Now notify all objects clients of our initial load...
        SyncLock mcolNotify
          For Each objRTMgr In mcolNotify
            If Not objRTMgr Is Nothing Then
              objRTMgr.NotifyChange(Me, enuDataChangedType.DataInitialised, .oPeriod.Periodicity, .oPeriod.Compression)
            End If
          Next
        End SyncLock
      End If
    End With
  End Sub

  ''' <summary>
  ''' An end-of-day series: the period's bars as the symbol's data source keeps them (the
  ''' program's end-of-day load) go into the record's data object, with the symbol's first and
  ''' last dates and profit data; the clients are told as CreateDP_RT tells them.
  ''' </summary>
  Private Sub CreateDP_EOD(ByVal nIndex As Integer, ByVal bNotify As Boolean)
    Dim oSymbol As New CSymbol, bAdjustNumRec As Boolean, dStartDate As DateTime
    With maryPCS(nIndex)
      CType(oSymbol, INSSymbol).Initialize(msSymbol, msCountry, msExchange, mnSymbolType, "CRTData.CreateDP_EOD")
      Dim oLoaded As IOTDP = goOTProcessCallback.LoadOTDataNET(oSymbol, DataNow(), mnSymbolType, .oPeriod, bAdjustNumRec, dStartDate)
      If Not oLoaded Is Nothing Then SetWeeklyDPFromLoadOTData(CType(oLoaded, VTVotingEngine110.CDP), .oDP)
      SetWeeklyDPFields(.oDP, .oDP.GetDPMgr, oSymbol, bAdjustNumRec, dStartDate)
      .InitialDataLoaded = True
      If bNotify Then
        SyncLock mcolNotify
          For Each objRTMgr As ZenveLor.IOTDataNotify In mcolNotify
            If Not objRTMgr Is Nothing Then objRTMgr.NotifyChange(Me, enuDataChangedType.DataInitialised, .oPeriod.Periodicity, .oPeriod.Compression)
          Next
        End SyncLock
      End If
    End With
  End Sub

  Private Sub SetWeeklyDPFields(ByRef oDp As VTVotingEngine110.CDP, _
                                ByVal oDPMgr As ZenveLor.IOTDPMgr, _
                                ByVal oSymbol As CSymbol, _
                                ByVal bAdjustNumRec As Boolean, _
                                ByVal dStartDate As DateTime)

    Dim nNumRec As Integer
    Dim dStartDP As DateTime, dEndDP As DateTime

    nNumRec = oDp.NumRec
    If nNumRec = 0 Then Exit Sub

    ' A symbol mismatch is logged and leaves the Start and End fields unset.
    If StrComp(oSymbol.Symbol, oDp.Symbol, CompareMethod.Text) <> 0 Then
      Log("Symbols don't match for DP and Symbol object")
      Exit Sub
    End If

    If nNumRec > 0 Then
      dStartDP = oDp.Date(0)
      ' Start and End are stored at midnight, dropping the bar time.
      dStartDP = DateSerial(Year(dStartDP), Month(dStartDP), Day(dStartDP))
      dEndDP = oDp.Date(nNumRec - 1)
      dEndDP = DateSerial(Year(dEndDP), Month(dEndDP), Day(dEndDP))
    End If
    oSymbol.SetField("Start", IIf(nNumRec > 0, dStartDP, Nothing))
    oSymbol.SetField("End", IIf(nNumRec > 0, dEndDP, Nothing))

    If nNumRec > 0 Then
      SetDPWithProfitDataNET(False, oDp, oSymbol.SymType, oDp.TradePeriodPC, oDPMgr)
      If bAdjustNumRec Then AdjustDPStartDate(oDp, dStartDate)
    End If
  End Sub

  Private Sub AdjustDPStartDate(ByRef oDP As VTVotingEngine110.CDP, _
                                ByVal dStartDate As DateTime)

    ' The DP is reprocessed only when trimming reports a change.
    If oDP.ReduceDataByStartDate(dStartDate) Then
      oDP.ProcessDP(True, True, 0, False)
    End If
  End Sub

  Private Sub SetWeeklyDPFromLoadOTData(ByVal oDPD As VTVotingEngine110.CDP, _
                                        ByRef oDPW As VTVotingEngine110.CDP)

    ' An empty daily DP leaves the weekly DP untouched, including its seasonality, COT and option
    ' data.
    If oDPD.NumRec > 0 Then
      oDPW.AddBarsToDP(oDPD.NumRec, oDPD.ArrOpen, oDPD.ArrHigh, oDPD.ArrLow, oDPD.ArrClose, _
                       oDPD.ArrVolume, oDPD.ArrDate, oDPD.ArrOpenInt, mnSymbolType <> enuSymbolType.enuSymbolTypeForex, False)
      oDPW.SetSeasonalityData(oDPD.SeasonalityData)
      oDPW.SetCOTCmdtyData(oDPD.COTCmdtyData)
      oDPW.OptionData = oDPD.OptionData
    End If
  End Sub

  Private Sub SetWeeklySpreadDp(ByVal oDpD As VTVotingEngine110.CDP, ByRef oDPW As VTVotingEngine110.CDP)

    Dim oRT As CRTData
    Dim oDP1 As VTVotingEngine110.CDP, oDPW1 As VTVotingEngine110.CDP
    Dim oDP2 As VTVotingEngine110.CDP, oDPW2 As VTVotingEngine110.CDP

    ' Each leg's weekly DP is filled from that leg's daily data and the two are then combined.
    ' Non-spread DPs are left untouched.
    If oDpD.SymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse oDpD.SymbolType = enuSymbolType.enuSymbolTypeFutureSpread Then
      oDP1 = oDpD.PairDP1
      If oDP1 Is Nothing Then Exit Sub
      oRT = goDataServer.GetReference(oDP1.Symbol, oDP1.Country, oDP1.Exchange, oDP1.SymbolType, Nothing)
      oDPW1 = oRT.DPObject(oDPW.Periodicity, oDPW.Compression)
      goDataServer.FreeReference(oRT, Nothing)
      oDP2 = oDpD.PairDP2
      If oDP2 Is Nothing Then Exit Sub
      oRT = goDataServer.GetReference(oDP2.Symbol, oDP2.Country, oDP2.Exchange, oDP2.SymbolType, Nothing)
      oDPW2 = oRT.DPObject(oDPW.Periodicity, oDPW.Compression)
      goDataServer.FreeReference(oRT, Nothing)

      ' If either leg has no daily bars, the caller's weekly DP is left unchanged.
      If oDP1 Is Nothing OrElse oDP2 Is Nothing Then Exit Sub
      If oDP1.NumRec = 0 Then Exit Sub
      If oDP2.NumRec = 0 Then Exit Sub

      SetWeeklyDPFromLoadOTData(oDP1, oDPW1)
      SetWeeklyDPFromLoadOTData(oDP2, oDPW2)

      ' oDPW is ByRef, so the caller's reference now points to the newly created spread DP.
      oDPW = VTVotingEngine110.CDP.CreateSpreadDP(oDPW1, oDPW2, oDpD.Symbol, oDpD.SymbolType, oDPW.Periodicity, CInt(oDpD.SpreadOperation), oDpD.RightEdgePairWeight1, oDpD.RightEdgePairWeight2, oDpD.GetDPMgr)
      oDPW.SetSeasonalityData(oDpD.SeasonalityData)
      oDPW.SetCOTCmdtyData(oDpD.COTCmdtyData)
      oDPW.ProfitData = oDpD.ProfitData

    End If
  End Sub

  Private Sub SetWeeklyDPByDPW(ByRef oDPW As VTVotingEngine110.CDP)

    Dim oDpD As VTVotingEngine110.CDP
    Dim nRecnum As Integer

    'Sets this week's data from the daily data that is loaded
    nRecnum = PCRecord(enuPeriodicity.enuPeriodDaily, 1)
    oDpD = maryPCS(nRecnum).oDP

    If oDpD.SymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse oDpD.SymbolType = enuSymbolType.enuSymbolTypeFutureSpread Then
      SetWeeklySpreadDp(oDpD, oDPW)
    Else
      SetWeeklyDPFromLoadOTData(oDpD, oDPW)
    End If

  End Sub

  Private Sub SetWeeklyDPByDPD(ByVal oDPD As VTVotingEngine110.CDP)

    Dim nRecnum As Integer, oDPW As VTVotingEngine110.CDP

    nRecnum = PCRecord(enuPeriodicity.enuPeriodWeekly, 1)
    oDPW = maryPCS(nRecnum).oDP

    SetWeeklyDPFromLoadOTData(oDPD, oDPW)

  End Sub
  '
  '
  'Calculate the date of the previous close when given a date for any compression of Daily, Weekly data
  '
  Private Function GetPreviousCloseDate(ByVal dStartDate As DateTime, ByVal oTradePeriodPC As ZenveLor.INSTradePeriodPC) As DateTime

    Dim dNewOpen As DateTime, dNewClose As DateTime

    ' Any date before the 1970 cutoff, at input or at any step, gives Nothing, which for a
    ' DateTime is DateTime.MinValue.
    If DateTime.Compare(dStartDate, #1/2/1970#) < 0 Then
      Return Nothing
    End If

    dNewOpen = oTradePeriodPC.MakeOpenDate(dStartDate)
    If DateTime.Compare(dNewOpen, #1/2/1970#) < 0 Then
      Return Nothing
    End If

    dNewClose = oTradePeriodPC.MakeCloseDate(dNewOpen)

    If DateTime.Compare(dNewClose, #1/2/1970#) < 0 Then
      Return Nothing
    End If

    ' If the close of the period containing the start lies after it, that period has not closed
    ' yet, so the close of the previous trade period is used.
    If (DateTime.Compare(dNewClose, dStartDate) > 0) Then
      dNewClose = oTradePeriodPC.PrevTradeDate(dNewOpen)

      If DateTime.Compare(dNewClose, #1/2/1970#) < 0 Then
        Return Nothing
      End If

      dNewClose = oTradePeriodPC.MakeCloseDate(dNewClose)

      If DateTime.Compare(dNewClose, #1/2/1970#) < 0 Then
        Return Nothing
      End If

    End If

    Return dNewClose
  End Function

  '
  'Key routine to detect new trading periods and signal notifications
  '
  'This routine is responsible for notification of
  'new bar formations, not for new TICK DATA RECEIPT
  '
  Private Function UpdateDPAndNotifyClients(ByVal bLastTick As Boolean, _
                                            ByVal nDailyFields As Integer, _
                                            ByVal bUpdateDaily As Boolean) As Boolean

    Dim bNewPeriodCreated As Boolean, bDataDelayed As Boolean, bNewPriorBar As Boolean, bNewFormingBar As Boolean
    Dim nDailyStartPCRec As Integer, nOldNumRec As Integer, nNewBars As Integer, bDependentDataDelayed As Boolean
    Dim nRecnum As Integer

    bDataDelayed = False
    nDailyStartPCRec = 0    'This is the index of the bar we are currently updating based upon new daily bars
    For nRecnum = nDailyStartPCRec To mnPCCount - 1
      nNewBars = 0
      bNewPriorBar = False
      bNewFormingBar = False
      With maryPCS(nRecnum)
        If (Not .oPeriod.TimeBased) AndAlso .oPeriod.BasePeriodicity <> enuPeriodicity.enuPeriodInvalid Then
          Dim nBaseRecord As Integer = PCRecordIndex(.oPeriod.BasePeriodicity, .oPeriod.BaseCompression)

          If nBaseRecord >= 0 Then
            ' A calculated, non-time-based series waits while either its own load or its base
            ' series' load is pending, since its bars are built from the base.
            bDependentDataDelayed = (.DataLoadIsPending OrElse maryPCS(PCRecord(.oPeriod.BasePeriodicity, .oPeriod.BaseCompression)).DataLoadIsPending)
          Else
            bDependentDataDelayed = .DataLoadIsPending
          End If
        Else
          bDependentDataDelayed = .DataLoadIsPending
        End If

        If (Not (.oDP Is Nothing)) And ((.nTicks > 0) Or (bUpdateDaily)) Then
          If Not bDependentDataDelayed Then
            'Record our number of records just before the update to see if anything has changed
            nOldNumRec = .oDP.NumRec

            '.nTicks is the number of real-time updates stored in the arrays at the beginning of the object, not the data object
            'NOTE: All real-time updates post data backwards in time with the latest posting in .adTimes(0)
            If .nTicks > 0 Then
              nNewBars = .oDP.ProcessTicks(.adTimes, .afPrices, .afVolume, .nTicks)

              ' The buffer shrinks only after a successful update with fewer than 10 ticks into a
              ' buffer of 100 or more.
              If (nNewBars >= 0) AndAlso _
                  (.nTicks < 10 And .nMaxTicks >= 100) Then
                'If we have a a whole bunch of change ticks, shrink our buffer
                'If we have a few change ticks, but we have a really big change tick buffer
                .nMaxTicks = 25
                ' Bounds are 0 To nMaxTicks, so each buffer holds 26 entries after shrinking.
                ReDim Preserve .adTimes(0 To .nMaxTicks)
                ReDim Preserve .afPrices(0 To .nMaxTicks)
                ReDim Preserve .afVolume(0 To .nMaxTicks)
              End If

            End If

            'We'll notify of a DP update if we either updated the bar or made a new bar
            If (bUpdateDaily And ((.oPeriod.Periodicity = enuPeriodicity.enuPeriodDaily) Or (.oPeriod.Periodicity = enuPeriodicity.enuPeriodWeekly))) Then
              bNewPriorBar = UpdateDailyBar(nRecnum, nDailyFields)
              ' For daily and weekly records, a failed tick update counts as no change when the
              ' daily bar update did not complete a prior bar.
              If (Not bNewPriorBar) And (nNewBars < 0) Then
                nNewBars = 0
              End If
            End If

            'We are not synced up if there are any failed updates BEFORE or AFTER notification
            .bDataSavedUpToDate = (nNewBars < 0)
            bDataDelayed = (bDataDelayed OrElse (Not .bDataSavedUpToDate))

            If .oDP.NumRec > 0 Then
              If bLastTick AndAlso (.nTicks > 0) Then
                .dLastTick = .adTimes(.nTicks - 1)
                ' The first tick seeds the notified time. Both MustNotify checks return False
                ' while it is still Date.MinValue, so forming and prior-bar notices can start only
                ' from the next update.
                If DateTime.Compare(.dLastTickNotified, Date.MinValue) = 0 Then .dLastTickNotified = .dLastTick
                .dNextBar = .oTradePeriodPC.NextTradeDate(.oDP.Date(.oDP.NumRec - 1))

                ' Forming and prior-bar checks run only on the last tick of a batch and only when
                ' no bars were added. Added bars are notified anyway.
                If nNewBars = 0 Then
                  bNewFormingBar = MustNotifyFormingBars(nRecnum, .oPeriod.Periodicity, .oPeriod.Compression)
                  bNewPriorBar = MustNotifyPriorBarCompletion(nRecnum, .oPeriod.Periodicity, .oPeriod.Compression)
                End If
              End If
            End If

            'On change to previous bar say a weekly bar, the other weeklies are compute saying 122 were added, 121 were replaced
            If (nNewBars > 0) AndAlso (nOldNumRec = .oDP.NumRec) Then nNewBars = 0

            If (nNewBars > 0) OrElse (bNewFormingBar) OrElse (bNewPriorBar) Then
              SetDataStatus()

              'This is the actual call that notifies clients
              NotifyBarsByIndex(nRecnum, nNewBars)
              ' Recording the notified tick and the time of day makes both MustNotify checks wait
              ' for a newer tick, and the forming-bar check also wait out its interval.
              maryPCS(nRecnum).dLastTickNotified = maryPCS(nRecnum).dLastTick
              maryPCS(nRecnum).fLastUpdated = Timer()
              If bNewPriorBar Then
                SetPriorBarCompletionStats(nRecnum, .oPeriod.Periodicity, .oPeriod.Compression)
              End If
            End If
          End If
        End If

        ' The tick count is cleared for every record on each pass, including records skipped
        ' because the DP is Nothing or data is still pending, so ticks buffered for those records
        ' are dropped rather than processed later.
        .nTicks = 0
      End With
    Next

    Return (bDataDelayed)
  End Function

  Private Function GetNetChangeDP() As ZenveLor.CNSDPBase
    Dim nRecnum As Integer
    Dim oDP As ZenveLor.CNSDPBase
    Dim oPCS As t_PCInfo

    ' With no records the result is Nothing. Without a Daily DP the first record's DP is returned,
    ' and it may itself be Nothing.
    If mnPCCount = 0 Then Return Nothing
    oDP = maryPCS(0).oDP

    For nRecnum = 0 To mnPCCount - 1
      oPCS = maryPCS(nRecnum)
      With oPCS
        If Not (.oDP Is Nothing) AndAlso .oPeriod.Periodicity = enuPeriodicity.enuPeriodDaily Then
          oDP = .oDP
          Exit For
        End If
      End With
    Next

    GetNetChangeDP = oDP
  End Function

  ''' <summary>
  ''' Have we seen a new FORMING BAR notification update for this frame?
  ''' </summary>
  ''' <param name="nIndex">Index of the bar record or -1 if we need to look it up</param>
  ''' <remarks>Intraday Only</remarks>
  Public Function MustNotifyFormingBars(ByVal nIndex As Integer, _
                                        ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                        ByVal nCompression As Short) As Boolean

    Dim nNumRec As Integer, fTicksWithinTimeFrame As Single
    Dim sNativeInfo As String = String.Empty

    Try
      'Exit if no profile set for us to analyze Cash Markets
      If goProfile Is Nothing Then Exit Function
      If Not goProfile.AnalyzeFormingBars Then Exit Function

      'Look up the index if necessary
      If nIndex < 0 Then
        nIndex = PCRecord(nPeriodicity, nCompression)
      End If

      With maryPCS(nIndex)
        'Exit if we are not positioned on the right bar or don't have data currently
        If (Not .oDP Is Nothing) And (Not .DataLoadIsPending) Then

          nNumRec = .oDP.NumRec
          If nNumRec = 0 Then Exit Function

          'Only Notify once per update
          If DateTime.Compare(.dLastTickNotified, .dLastTick) = 0 Then Exit Function
          If DateTime.Compare(.dLastTickNotified, Date.MinValue) = 0 Then Exit Function

          ' Minimum seconds between forming-bar notices is a third of an intraday bar: 15-minute
          ' bars give 15 * 60 / 3 = 300 seconds. Every other periodicity uses 1800 seconds.
          ' Timer() and fLastUpdated are both seconds since midnight.
          fTicksWithinTimeFrame = IIf(.oPeriod.Periodicity = enuPeriodicity.enuPeriodMinutes, (.oPeriod.Compression * 60) / 3, 1800)
          MustNotifyFormingBars = ((Timer() - .fLastUpdated) >= fTicksWithinTimeFrame)
        End If
      End With
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function
  Public Sub SetFormingBarsStats(ByVal nIndex As Integer, _
                                ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                ByVal nCompression As Short)

    Dim sNativeInfo As String = String.Empty

    Try
      If nIndex < 0 Then
        nIndex = PCRecord(nPeriodicity, nCompression)
      End If

      maryPCS(nIndex).dLastTickNotified = maryPCS(nIndex).dLastTick
      maryPCS(nIndex).fLastUpdated = Timer()
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub
  ''' <summary>
  ''' Have we seen a new [PRIOR BAR COMPLETION] notification on a new bar.
  ''' </summary>
  ''' <param name="nIndex">Index of the bar record or -1 if we need to look it up</param>
  ''' <remarks>Any frequency</remarks>
  Public Function MustNotifyPriorBarCompletion(ByVal nIndex As Integer, _
                                               ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                               ByVal nCompression As Short) As Boolean

    Dim bNewBarFormed As Boolean
    Dim sNativeInfo As String = String.Empty

    Try
      'Exit if no profile set for us to analyze Cash Markets
      If goProfile Is Nothing Then Exit Function
      If Not goProfile.AnalyzePriorBarCompletion Then Exit Function

      'Look up the index if necessary
      If nIndex < 0 Then
        nIndex = PCRecord(nPeriodicity, nCompression)
      End If

      With maryPCS(nIndex)
        'Exit if we are not positioned on the right bar or don't have data currently
        If (Not .oDP Is Nothing) And (Not .DataLoadIsPending) Then

          If .oDP.NumRec = 0 Then Exit Function

          If DateTime.Compare(.dLastTickNotified, .dLastTick) = 0 Then Exit Function
          If DateTime.Compare(.dLastTickNotified, Date.MinValue) = 0 Then Exit Function

          ' Early completion is tested only while the next bar start differs from the one last
          ' notified. A last tick on a different day of the month counts as formed. Otherwise,
          ' with SecondsPriorBarCompletion at 30, a last tick 20 seconds before the next bar start
          ' gives 20 <= 30 and reports completion early.
          If DateTime.Compare(.dNextBar, .dNextBarNotified) <> 0 Then

            'if last tick's day is the next day itself, return true
            If Day(.dLastTick) <> Day(.dNextBar) Then
              bNewBarFormed = True
            Else
              'Another way of doing it now to test before price increases 
              bNewBarFormed = (DateDiff("s", .dLastTick, .dNextBar) <= goProfile.SecondsPriorBarCompletion)
            End If

          End If

          ' Once the last tick reaches the next bar start the result is True, whatever was already
          ' notified.
          MustNotifyPriorBarCompletion = (.dLastTick >= .dNextBar) OrElse bNewBarFormed

        End If
      End With
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function
  ''' <summary>
  ''' Set the current statistics for a bar
  ''' </summary>
  ''' <param name="nIndex">Index of the bar record or -1 if we need to look it up</param>
  ''' <remarks>Any frequency</remarks>
  Public Sub SetPriorBarCompletionStats(ByVal nIndex As Integer, _
                                       ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                       ByVal nCompression As Short)

    Dim sNativeInfo As String = String.Empty

    Try
      If nIndex < 0 Then
        nIndex = PCRecord(nPeriodicity, nCompression)
      End If

      maryPCS(nIndex).dLastTickNotified = maryPCS(nIndex).dLastTick
      maryPCS(nIndex).fLastUpdated = Timer()
      ' Recording dNextBarNotified stops the early-completion test from firing again until
      ' dNextBar moves.
      maryPCS(nIndex).dNextBarNotified = maryPCS(nIndex).dNextBar
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub
  Private Sub NotifyBarsByIndex(ByVal nIndex As Integer, ByVal nNumBars As Integer)

    Dim objRTMgr As ZenveLor.IOTDataNotify

    With maryPCS(nIndex)
      SyncLock mcolNotify
        ' Nothing entries are skipped. nNumBars can be 0 when the call reports a forming bar or
        ' prior-bar completion rather than new bars.
        For Each objRTMgr In mcolNotify
          If Not objRTMgr Is Nothing Then
            objRTMgr.NotifyBars(Me, .oPeriod.Periodicity, .oPeriod.Compression, nNumBars)
          End If
        Next
      End SyncLock
    End With
  End Sub


End Class
