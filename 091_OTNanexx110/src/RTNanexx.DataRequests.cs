/*
 * Turns bar-data replies from the vendor feed into either daily statistics, published as symbol
 * fields, or history bars handed to a data request, and it also queues the requests that produce
 * those replies. Requests live in mlistDataRequests, keyed by an incrementing id and guarded by
 * mlistDataRequestsLock. A reply finds its request through the id carried in its header's
 * UserData1, while symbol lookups go through four symbol maps guarded by mlistSymbolsLock. The
 * handle-based QueueDataRequest either queues one request or, for a continuous contract, fans out
 * into internal per-contract requests subscribed back to that contract. A history reply can chain
 * a follow-up request through RequestNanexxData, and the history is published only once the
 * request is completed, while HandleConnect empties every map.
 */
using System;
using System.Collections.Generic;
using VelnoMex;
using ZenveLor;
using VTVendorUtils110;
using NanexxTypes;

public partial class RTNanexx : ZenveLor.IOTRealTimeV2
{
    #region Server Interface

    #region Callback Handlers

    /// <summary>
    /// Reads Header.NumBars records straight from the unmanaged Data pointer, so the method must
    /// run as unsafe code and treats NumBars as the record count. Stats replies fill parallel
    /// field/value arrays, publish them and mark the symbol's stats as done. History replies are
    /// compacted into arrays, added to the request, and then either chained to another request or
    /// published. Any exception is logged and marks the request completed without publishing.
    /// </summary>
    private unsafe void ProcessBarData(NEXX_BType_BarData barData)
    {
        // UserData1 carries the id that the inner QueueDataRequest assigned; a reply whose request
        // was already removed, or cleared by HandleConnect, is dropped here.
        DataRequest dataRequest = GetDataRequestObject(barData.Header.UserData1);
        if ( dataRequest == null )
            return;//should not happen			

        int nNumRecs = 0;

        try
        {
            //if this was a request for symbol statistics
            if (dataRequest.UsedForStats == true)
            {
                // The exchange is stored before any early return, so it is kept even when the
                // reply carries no bars.
                dataRequest.Symbol.ServerExchange = (enuExchanges)barData.CompInfo.Exchange;
                // A stats request counts as completed as soon as any reply arrives; only the
                // symbol's StatsCompleted/StatsPending flags are reported either way, so success
                // is not distinguished there.
                dataRequest.Completed = true;

                nNumRecs = (int)barData.Header.NumBars;

                //if we don't have records, there's not much more we can do
                if (nNumRecs <= 0)
                {
                    dataRequest.Symbol.StatsCompleted = true;
                    dataRequest.Symbol.StatsPending = false;
                    modUtilityMain.goRTTracing.TraceInfo("{0} ({1}) {2}-{3}: ProcessBarData - No daily stats received",
                        dataRequest.Symbol.SymbolId, dataRequest.Symbol.VendorSymbolId,
                        dataRequest.ServerStartDate, dataRequest.ServerEndDate);
                    return;
                }

                //if we don't have the data there's not much more we can do
                if (barData.Data == IntPtr.Zero)
                {
                    dataRequest.Symbol.StatsCompleted = true;
                    dataRequest.Symbol.StatsPending = false;
                    RTUtils.Log("{0} ({1}) {2}-{3}: ProcessBarData - No daily stats received - NULL DATA POINTER",
                        dataRequest.Symbol.SymbolId, dataRequest.Symbol.VendorSymbolId,
                        dataRequest.ServerStartDate, dataRequest.ServerEndDate);
                    return;
                }

                // nCurDay and nPrevDay index the record array; an nPrevDay of -1 means the
                // previous close stays at CompInfo.PrevClose.
                int nCurDay = 0;
                int nPrevDay = 0;

                short nField = 0;
                bool bOpenPriceBad = false;
                bool bAllPricesBad = false;

                // Replaced only in the overnight case, and only when a bar exists before the
                // chosen current bar.
                double dPrevDayPrice = barData.CompInfo.PrevClose;
                // The two arrays share one index, so slot n holds a field id and its boxed value,
                // and nField counts the filled slots given to PublishFields. Up to 11 slots are
                // written (6 price, 3 always, 2 net), so the array length must be at least 11.
                enuField[] aeSymbolFields = new enuField[OMNIDATA_VENDOR_ID];
                object[] aoSymbolFieldVals = new object[OMNIDATA_VENDOR_ID];

                NEXX_BType_BarRecordUnmanaged* barRecords = (NEXX_BType_BarRecordUnmanaged*)barData.Data.ToPointer();
                // Example: with 5 bars and a zero close on the last one, nCurDay=3 and nPrevDay=2,
                // so bar 3 supplies OHLCV and bar 2's close becomes the previous close. With 2
                // bars, nCurDay=0 and nPrevDay=-1, so CompInfo.PrevClose stays. With 1 bar,
                // nCurDay=-1 and every price is treated as bad.
                if (barRecords[nNumRecs - 1].Close == 0)
                {
                    //if the last bar has zero price, it's the "current session prelim" record
                    //received during the overnight period... use the previous record instead
                    bOpenPriceBad = true;
                    // bOpenPriceBad later makes ServerSymbol.OpenPriceSet false, although the open
                    // of the chosen bar is still stored.
                    nCurDay = nNumRecs - 2;
                    nPrevDay = nNumRecs - 3;

                    modUtilityMain.goRTTracing.TraceInfo("{0} ({1}) ProcessBarData - Overnight flag set, NumBars={2}, CurDay={3}, PrevDay={4}",
                        dataRequest.Symbol.SymbolId, dataRequest.Symbol.VendorSymbolId,
                        nNumRecs, nCurDay, nPrevDay);

                    // Keeps the index at 0 or above when fewer than three bars arrived.
                    if (nPrevDay >= 0)
                    {
                        dPrevDayPrice = barRecords[nPrevDay].Close;
                    }
                }
                else
                {
                    // The last bar is taken as the current session, so the previous close comes
                    // only from CompInfo.
                    nCurDay = nNumRecs - 1;
                    nPrevDay = -1;

                    modUtilityMain.goRTTracing.TraceInfo("{0} ({1}) ProcessBarData - Overnight NOT SET, NumBars={2}, CurDay={3}, PrevDay={4}",
                        dataRequest.Symbol.SymbolId, dataRequest.Symbol.VendorSymbolId,
                        nNumRecs, nCurDay, nPrevDay);
                }

                //old code iterates per-field, may be bad if close price (key field) bad
                if (nCurDay < 0 || barRecords[nCurDay].Close == 0)
                {
                    // A missing or zero-close current bar skips all six price fields; only the
                    // previous close and the 52-week range get published.
                    bAllPricesBad = true;
                }
                else
                {
                    // Slots 0 to 5 have fixed meanings that are read back by index when
                    // ServerSymbol is filled in below (0 open, 1 high, 2 low, 3 close, 5 volume),
                    // so reordering them breaks those casts. Last reuses the close value.
                    aeSymbolFields[0] = enuField.enuFieldOpen;
                    aoSymbolFieldVals[0] = barRecords[nCurDay].Open;

                    aeSymbolFields[1] = enuField.enuFieldHigh;
                    aoSymbolFieldVals[1] = barRecords[nCurDay].High;

                    aeSymbolFields[2] = enuField.enuFieldLow;
                    aoSymbolFieldVals[2] = barRecords[nCurDay].Low;

                    aeSymbolFields[3] = enuField.enuFieldClose;
                    aoSymbolFieldVals[3] = barRecords[nCurDay].Close;

                    aeSymbolFields[4] = enuField.enuFieldLast;
                    aoSymbolFieldVals[4] = barRecords[nCurDay].Close;

                    aeSymbolFields[5] = enuField.enuFieldVolume;
                    aoSymbolFieldVals[5] = barRecords[nCurDay].Volume;
                }

                if (bAllPricesBad)
                {
                    modUtilityMain.goRTTracing.TraceInfo("{0} ({1}) {2}-{3}: ProcessBarData - ZERO close price, daily stats not set",
                        dataRequest.Symbol.SymbolId, dataRequest.Symbol.VendorSymbolId,
                        dataRequest.ServerStartDate, dataRequest.ServerEndDate);
                    // Without price fields, the always-sent fields start at slot 0.
                    nField = 0;
                }
                else
                {
                    nField = 6;	//after the price fields set above
                }

                // The previous close and the 52-week low and high are written in both cases, so a
                // stats reply with bars always publishes at least these three fields.
                aeSymbolFields[nField] = enuField.enuFieldPrevClose;
                aoSymbolFieldVals[nField] = dPrevDayPrice;
                nField++;

                aeSymbolFields[nField] = enuField.enuField52WeekLow;
                aoSymbolFieldVals[nField] = barData.CompInfo.Low52;
                nField++;

                aeSymbolFields[nField] = enuField.enuField52WeekHigh;
                aoSymbolFieldVals[nField] = barData.CompInfo.High52;
                nField++;

                // Without a ServerSymbol, Net and NetPct are not added, but the fields already
                // collected are still published below.
                if (dataRequest.Symbol.ServerSymbol == null)
                {
                    RTUtils.Log("{0} ({1}): ProcessBarData - Server symbol object not set.",
                        dataRequest.Symbol.SymbolId, dataRequest.Symbol.VendorSymbolId);
                }
                else
                {
                    //set up the server symbol object now, instead of when other price
                    //updates come in, because we need accurate "InitialHi/Lo".  We also
                    //set all the other prices, at the same time, to be sure they're
                    //internally consistent if anyone asks for them later
                    if (!bAllPricesBad)
                    {
                        dataRequest.Symbol.ServerSymbol.OpenPriceSet = !bOpenPriceBad;
                        // Unboxing requires the exact boxed type; volume is unboxed as long and
                        // then narrowed to uint.
                        dataRequest.Symbol.ServerSymbol.OpenPrice = (double)aoSymbolFieldVals[0];
                        dataRequest.Symbol.ServerSymbol.HighPrice = (double)aoSymbolFieldVals[1];
                        dataRequest.Symbol.ServerSymbol.LowPrice = (double)aoSymbolFieldVals[2];
                        dataRequest.Symbol.ServerSymbol.LastPrice = (double)aoSymbolFieldVals[3];
                        dataRequest.Symbol.ServerSymbol.ClosePrice = (double)aoSymbolFieldVals[3];
                        // Forex volume is forced to 0 regardless of the bar value.
                        if (dataRequest.Symbol.Type == enuSymbolType.enuSymbolTypeForex)
                            dataRequest.Symbol.ServerSymbol.Volume = 0; //Nanexx appears to always send 0
                        else
                            dataRequest.Symbol.ServerSymbol.Volume = (uint)(long)aoSymbolFieldVals[5]; //cast is correct, silly value marshaling..
                        dataRequest.Symbol.ServerSymbol.PrevPrice = dPrevDayPrice;
                        // Net and NetPct are read from ServerSymbol only after this call, using
                        // the close as the current price and the PrevPrice set just above.
                        dataRequest.Symbol.ServerSymbol.CalcNetChange((double)aoSymbolFieldVals[3]);

                        modUtilityMain.goRTTracing.TraceInfo("{0} ({1}) ProcessBarData - OHLC SET. OpenPriceSet={2}, Open={3}, High={4}, Low={5}, Last={6}, Close={7}, PrevClose={8}, Volume={9}",
                            dataRequest.Symbol.SymbolId, dataRequest.Symbol.VendorSymbolId,
                            dataRequest.Symbol.ServerSymbol.OpenPriceSet, dataRequest.Symbol.ServerSymbol.OpenPrice,
                            dataRequest.Symbol.ServerSymbol.HighPrice, dataRequest.Symbol.ServerSymbol.LowPrice,
                            dataRequest.Symbol.ServerSymbol.LastPrice, dataRequest.Symbol.ServerSymbol.ClosePrice,
                            dataRequest.Symbol.ServerSymbol.PrevPrice, dataRequest.Symbol.ServerSymbol.Volume);

                        // These two slots exist only when the prices are valid and a ServerSymbol
                        // is present, which makes 11 the highest possible nField.
                        aeSymbolFields[nField] = enuField.enuFieldNet;
                        aoSymbolFieldVals[nField] = dataRequest.Symbol.ServerSymbol.Net;
                        nField++;

                        aeSymbolFields[nField] = enuField.enuFieldNetPct;
                        aoSymbolFieldVals[nField] = dataRequest.Symbol.ServerSymbol.NetPct;
                        nField++;
                    }
                }
                // Sends exactly nField slots to the client identified by the symbol's ClientId.
                dataRequest.Symbol.PublishFields(moClient, dataRequest.Symbol.ClientId, nField, aeSymbolFields, aoSymbolFieldVals, false);

                // The flags are cleared only after publishing succeeds; if PublishFields throws,
                // the catch completes the request and leaves StatsPending unchanged.
                dataRequest.Symbol.StatsCompleted = true;
                dataRequest.Symbol.StatsPending = false;
            }
            else
            {
                //if we don't have the data there's not much more we can do
                if (barData.Data == IntPtr.Zero)
                {
                    // Ends the request with no bars added and no history published.
                    dataRequest.Completed = true;
                    RTUtils.Log("{0} ({1}) {2}-{3}: ProcessBarData - No HISTORY RECEIVED - NULL DATA POINTER",
                        dataRequest.Symbol.SymbolId, dataRequest.Symbol.VendorSymbolId,
                        dataRequest.ServerStartDate, dataRequest.ServerEndDate);
                    return;
                }

                // nNumRecs is still 0 on this path and serves as the write cursor. The arrays are
                // sized for every record, but skipped bars leave unused slots at the end, and only
                // the first nNumRecs entries are passed on.
                DateTime[] arDates = new DateTime[barData.Header.NumBars];
                DateTime[] arDateTimes = new DateTime[barData.Header.NumBars];
                float[] arOpens = new float[barData.Header.NumBars];
                float[] arHighs = new float[barData.Header.NumBars];
                float[] arLows = new float[barData.Header.NumBars];
                float[] arCloses = new float[barData.Header.NumBars];
                float[] arVolumes = new float[barData.Header.NumBars];

                // Holds the converted time of the current record; its initial value is overwritten
                // before any use.
                DateTime oDateTime = DateTime.Now;
                NEXX_BType_BarRecordUnmanaged* barRecords = (NEXX_BType_BarRecordUnmanaged*)barData.Data.ToPointer();
                for (int i = 0; i < barData.Header.NumBars; i++)
                {
                    // Records with a zero year are skipped without touching any array.
                    if (barRecords[i].Date.Year != 0)
                    {
                        // Built from the record's date plus Hour and Min, with seconds always 0,
                        // and kept in server time for the filter below.
                        DateTime dateTime = new DateTime(barRecords[i].Date.Year, barRecords[i].Date.Month,
                            barRecords[i].Date.Day, barRecords[i].Hour, barRecords[i].Min, 0);

                        // Minute bars, and daily-or-longer forex bars, are converted from server
                        // time to local time. Other bars keep the server date unchanged. The forex
                        // test depends on the enum order placing the longer periodicities at or
                        // after Daily.
                        if (dataRequest.Periodicity == enuPeriodicity.enuPeriodMinutes ||
                            (dataRequest.Symbol.Type == enuSymbolType.enuSymbolTypeForex && dataRequest.Periodicity >= enuPeriodicity.enuPeriodDaily))
                        {
                            oDateTime = DateTimeToLocal( dateTime );
                        }
                        else
                        {
                            oDateTime = dateTime;
                        }

                        // Written at the cursor before the checks below, so a skipped bar is
                        // overwritten by the next kept one. arDates[0] therefore ends up holding
                        // the first kept bar's time.
                        arDates[nNumRecs] = oDateTime;

                        // Bars whose four prices are all zero are dropped.
                        if (!(barRecords[i].Open == 0
                            && barRecords[i].High == 0
                            && barRecords[i].Low == 0
                            && barRecords[i].Close == 0)) //for /ES spy contract was invalid until 3/15/2004
                        {
                            //Weekly and Daily history is complicated with MYRA, and NY timezones, so the dates we tell server on weekly and daily history 
                            //only filter to the hour level right now, rather than filtering to the day.  Because of this, we could end up getting 
                            //more data then we need.  We filter any extra data out here.
                            if (!dataRequest.InternalUse && ((mbFilterBeforeStartDate && dateTime < dataRequest.ServerStartDate) || (mbFilterAfterEndDate && dateTime > dataRequest.ServerEndDate)))
                            {
                                //skip this bar
                            }
                            else
                            {
                                // Reaching this point means the bar passed the date filter. That
                                // filter applies only to requests without InternalUse, only when
                                // mbFilterBeforeStartDate or mbFilterAfterEndDate is set, and
                                // compares the unconverted server-time value.
                                arDateTimes[nNumRecs] = oDateTime;
                                //OmniData converts from double to float, hopefully no overflows.
                                arOpens[nNumRecs] = (float)barRecords[i].Open;
                                arHighs[nNumRecs] = (float)barRecords[i].High;
                                arLows[nNumRecs] = (float)barRecords[i].Low;
                                arCloses[nNumRecs] = (float)barRecords[i].Close;
                                //for weekly history, use value from SYMBOL_UPDATE, if present
                                if (dataRequest.Periodicity == enuPeriodicity.enuPeriodWeekly &&
                                    i == barData.Header.NumBars - 1 && arCloses[nNumRecs] == 0.0)
                                {
                                    // Only the final weekly record with a zero close borrows
                                    // ServerSymbol.ClosePrice, and it stays 0 when that price is
                                    // unknown or zero.
                                    if (dataRequest.Symbol.ServerSymbol != null &&
                                        dataRequest.Symbol.ServerSymbol.ClosePrice != 0.0)
                                    {
                                        arCloses[nNumRecs] = (float)(dataRequest.Symbol.ServerSymbol.ClosePrice);
                                    }
                                }
                                //no volume for forex bars above intraday periodicity
                                if (dataRequest.Symbol.Type == enuSymbolType.enuSymbolTypeForex && dataRequest.Periodicity != enuPeriodicity.enuPeriodMinutes && dataRequest.Periodicity != enuPeriodicity.enuPeriodTicks)
                                {
                                    // Tick and minute periodicities keep the record's volume;
                                    // every other forex periodicity gets 0.
                                    arVolumes[nNumRecs] = 0;
                                }
                                else
                                {
                                    arVolumes[nNumRecs] = barRecords[i].Volume;
                                }
                                //if this is an index and there is no O/H/L, then set it to close.
                                if (dataRequest.Periodicity != enuPeriodicity.enuPeriodMinutes && barData.Header.Symbol.StartsWith("/") && (arOpens[nNumRecs] == 0 && arHighs[nNumRecs] == 0 && arLows[nNumRecs] == 0))
                                {
                                    // Example: an open, high and low of 0 with a close of 105.5
                                    // set all four values to 105.5. This applies to non-minute
                                    // bars whose header symbol starts with "/".
                                    arOpens[nNumRecs] = arLows[nNumRecs] = arHighs[nNumRecs] = arCloses[nNumRecs];
                                }
                                // The cursor advances only for kept bars, so the arrays stay
                                // packed from index 0.
                                nNumRecs += 1;
                            }
                        }
                    }
                }

                // Descending weekly data is reversed to ascending order, but only within the
                // filled range. arDates is reversed with the bars, so arDates[0] holds the oldest
                // date, which the follow-up request below ends at.
                if (nNumRecs > 0 && dataRequest.Periodicity == enuPeriodicity.enuPeriodWeekly && mHistorySettings.WeeklyDataDesc)
                {
                    // Only the filled range [0, nNumRecs) is reversed, so the unused tail is left
                    // where it was.
                    Array.Reverse(arDates, 0, nNumRecs);
                    Array.Reverse(arDateTimes, 0, nNumRecs);
                    Array.Reverse(arOpens, 0, nNumRecs);
                    Array.Reverse(arHighs, 0, nNumRecs);
                    Array.Reverse(arLows, 0, nNumRecs);
                    Array.Reverse(arCloses, 0, nNumRecs);
                    Array.Reverse(arVolumes, 0, nNumRecs);
                }
                // AddBars gets the packed arrays and the count, and its result decides whether a
                // follow-up request may be sent.
                bool bAddBarsStatus = dataRequest.AddBars(nNumRecs, arDateTimes, arOpens, arHighs, arLows, arCloses, arVolumes);

                // A follow-up is sent when the request is not count-based, at least one bar was
                // kept, AddBars succeeded, and the earliest received bar is still later than the
                // requested server start. In that case the reply did not reach back far enough, so
                // another request is sent to end near that earliest bar.
                if (dataRequest.UseNumBarsRequested == false && nNumRecs > 0 && bAddBarsStatus && dataRequest.ServerStartDate < arDates[0])
                {
                    DateTime dt;
                    //for forex/omniquote data, the request needs to end at exactly the time of the first bar (because it will come from the RT feed).
                    if (dataRequest.Symbol.Type == enuSymbolType.enuSymbolTypeForex && dataRequest.Periodicity >= enuPeriodicity.enuPeriodDaily)
                    {
                        // Example: a first bar at 16:00 gives an end of 16:30.
                        dt = arDates[0].AddMinutes(-30).AddHours(1);
                    }
                    else
                    {
                        //if we didn't already have this bar, request until AFTER the first bar BUT no later then 1 hr into the actual time.
                        //we want to be sure we get this new bar but we don't want to request an entire year of data
                        //just in case OmniData changes their updateseconds... figure that EOD will never
                        //catch any bars before, say, 3pm for even the nastiest futures market...
                        dt = (dataRequest.Periodicity == enuPeriodicity.enuPeriodMinutes) ? arDates[0].AddMinutes(-dataRequest.DownloadCompression).AddHours(1) : arDates[0];
                    }
                    // When the follow-up is sent, Completed stays false and publishing waits for a
                    // later reply that completes the request. If it cannot be sent, the request
                    // completes with the bars it has so far.
                    if (!RequestNanexxData(dataRequest, dt, true))
                    {
                        dataRequest.Completed = true;
                    }
                }
                else
                {
                    dataRequest.Completed = true;
                }
                if (dataRequest.Completed)
                {
                    // The zero check keeps the Date[NumBarsReceived - 1] index in range in the
                    // other trace.
                    if (dataRequest.NumBarsReceived == 0)
                        modUtilityMain.goRTTracing.TraceInfo("{0} {1}/{2} {3}-{4} request completed (no data)",
                            dataRequest.Symbol.SymbolId, dataRequest.Periodicity, dataRequest.Compression, dataRequest.ServerStartDate, dataRequest.ServerEndDate);
                    else
                        modUtilityMain.goRTTracing.TraceInfo("{0} {1}/{2} {3}-{4} ({5}-{6}) request completed",
                            dataRequest.Symbol.SymbolId, dataRequest.Periodicity, dataRequest.Compression, dataRequest.ServerStartDate, dataRequest.ServerEndDate, dataRequest.Date[0], dataRequest.Date[dataRequest.NumBarsReceived - 1]);
                    // History is published only for a completed request, so a chained request
                    // publishes once, from its final reply.
                    dataRequest.PublishHistory(moClient, dataRequest);
                }
            }
        }
        catch (Exception ex)
        {
            // Only the Completed flag is set here; no history and no error are published to the
            // client.
            RTUtils.LogException(ex, true);
            dataRequest.Completed = true;
        }
    }

    /// <summary>
    /// Copies the request list under a reader lock, so PublishError runs without holding the lock.
    /// Every request whose vendor symbol matches, ignoring case, gets an error, so all pending
    /// requests for one symbol fail together.
    /// </summary>
    private void ProcessBarDataError(subMsgHistory nSubMsgHistory, string sSymbol)
    {
        DataRequest[] arRequests = null;

        mlistDataRequestsLock.AcquireReaderLock();
        try
        {
            if (mlistDataRequests.Count == 0)
            {
                return;
            }
            arRequests = new DataRequest[mlistDataRequests.Count];
            mlistDataRequests.Values.CopyTo(arRequests, 0);
        }
        finally
        {
            mlistDataRequestsLock.ReleaseReaderLock();
        }
        // A leading 'x' marks a missing entitlement and is stripped before matching, so requests
        // are compared against the bare symbol.
        if (sSymbol[0] == 'x')
        {
            sSymbol = sSymbol.Substring(1);
            RTUtils.Log("{0}: not entitled for bar data ({1}).",
                sSymbol, nSubMsgHistory);
        }
        else
        {
            RTUtils.Log("{0}: bar data error ({1}).", sSymbol, nSubMsgHistory);
        }
        foreach (DataRequest nRequest in arRequests)
        {
            if (String.Compare(nRequest.Symbol.VendorSymbolId, sSymbol, true) == 0)
            {
                nRequest.PublishError(moClient);
            }
        }
    }

    #endregion

    #region Misc Functions

    private DateTime DateTimeToLocal(DateTime serverDateTime)
    {
        // Converts with the server and local time-zone objects; the inner QueueDataRequest
        // performs the opposite conversion.
        return moServerTimeZone.ConvertDateTo(serverDateTime, this.moLocalTimeZone, true);
    }

    /// <summary>
    /// Returns null when the id is unknown; the finally block releases the reader lock on both
    /// return paths.
    /// </summary>
    private ServerSymbol GetServerSymbolByServerId(int serverId)
    {
        mlistSymbolsLock.AcquireReaderLock();
        try
        {
            ServerSymbol serverSymbol;
            if (!mlistServerSymbolsByServerId.TryGetValue(serverId, out serverSymbol))
            {
                return null;
            }
            return serverSymbol;
        }
        finally
        {
            mlistSymbolsLock.ReleaseReaderLock();
        }
    }

    /// <summary>
    /// Maps a client handle to its Symbol, or returns null, under the symbol reader lock.
    /// </summary>
    private Symbol GetSymbolObject(int clientHandle)
    {
        mlistSymbolsLock.AcquireReaderLock();
        try
        {
            Symbol symbolObject;
            if (!mlistSymbolsByHandle.TryGetValue(clientHandle, out symbolObject))
            {
                return null;
            }
            return symbolObject;
        }
        finally
        {
            mlistSymbolsLock.ReleaseReaderLock();
        }
    }

    /// <summary>
    /// Symbols that begin with '.' have every space removed before lookup, so ". AB C" is looked up
    /// as ".ABC"; other strings are used unchanged.
    /// </summary>
    private ServerSymbol GetServerSymbolBySymbolString(string sServerSymbol)
    {
        mlistSymbolsLock.AcquireReaderLock();
        try
        {
            ServerSymbol serverSymbol;

            //normalize...
            if (sServerSymbol[0] == '.')
                sServerSymbol = sServerSymbol.Replace(" ", "");

            if (!mlistServerSymbolsByServerSymbol.TryGetValue(sServerSymbol, out serverSymbol))
            {
                return null;
            }
            return serverSymbol;
        }
        finally
        {
            mlistSymbolsLock.ReleaseReaderLock();
        }
    }

    /// <summary>
    /// Used by ProcessBarData to resolve the id carried in a reply's UserData1.
    /// </summary>
    private DataRequest GetDataRequestObject(int requestId)
    {
        mlistDataRequestsLock.AcquireReaderLock();
        try
        {
            DataRequest dataRequest;
            if (!mlistDataRequests.TryGetValue(requestId, out dataRequest))
            {
                return null;
            }
            return dataRequest;
        }
        finally
        {
            mlistDataRequestsLock.ReleaseReaderLock();
        }
    }

    /// <summary>
    /// Does nothing when the id is not present.
    /// </summary>
    private void RemoveDataRequest(int requestId)
    {
        mlistDataRequestsLock.AcquireWriterLock();
        try
        {
            DataRequest dataRequest;
            if (mlistDataRequests.TryGetValue(requestId, out dataRequest))
            {
                mlistDataRequests.Remove(requestId);
            }
        }
        finally
        {
            mlistDataRequestsLock.ReleaseWriterLock();
        }
    }

    /// <summary>
    /// Calls Cancel on every request whose symbol has the given ClientId, while holding the writer
    /// lock. The requests stay in the map, and only their Cancel method runs.
    /// </summary>
    private void CancelDataRequests(int nSymbolClientId)
    {
        List<DataRequest> alRequests = new List<DataRequest>(10);

        mlistDataRequestsLock.AcquireWriterLock();
        try
        {
            foreach (DataRequest nDataRequest in mlistDataRequests.Values)
            {
                if (nDataRequest.Symbol.ClientId == nSymbolClientId)
                {
                    nDataRequest.Cancel();
                }
            }
        }
        finally
        {
            mlistDataRequestsLock.ReleaseWriterLock();
        }
    }

    /// <summary>
    /// Maps Daily, Weekly and Monthly to "D", "W" and "M", ignoring the compression. Minutes become
    /// the compression as a decimal string, so 5 gives "5". Every other periodicity, ticks
    /// included, throws ApplicationException.
    /// </summary>
    private string TimeFrameToNanexx(enuPeriodicity nPeriod, short nCompression)
    {
        switch (nPeriod)
        {
            case enuPeriodicity.enuPeriodDaily:
                return "D"; // dlDaily
            case enuPeriodicity.enuPeriodWeekly:
                return "W"; // dlWeekly
            case enuPeriodicity.enuPeriodMonthly:
                return "M"; // dlMonthly
            case enuPeriodicity.enuPeriodMinutes:
                return nCompression.ToString();
            default:
                throw new ApplicationException(string.Format("Timeframe not supported: {0}/{1}", nPeriod, nCompression));
        }
    }

    /// <summary>
    /// Reverses the mapping: "D", "W" and "M" always return compression 1, so Daily/3 written out
    /// and read back becomes Daily/1. Any other string is parsed as minutes, so "15" gives
    /// Minutes/15, while a non-numeric string makes short.Parse throw FormatException.
    /// </summary>
    private void TimeFrameFromNanexx(string sNanexxTimeframe, out enuPeriodicity nPeriod, out short nCompression)
    {
        switch (sNanexxTimeframe)
        {
            case "D":
                nPeriod = enuPeriodicity.enuPeriodDaily;
                nCompression = 1;
                break;
            case "W":
                nPeriod = enuPeriodicity.enuPeriodWeekly;
                nCompression = 1;
                break;
            case "M":
                nPeriod = enuPeriodicity.enuPeriodMonthly;
                nCompression = 1;
                break;
            default:
                nPeriod = enuPeriodicity.enuPeriodMinutes;
                nCompression = short.Parse(sNanexxTimeframe);
                break;
        }
    }

    /// <summary>
    /// Clears the request map and then all four symbol maps, taking each writer lock in turn rather
    /// than both at once. Replies for older request ids then find nothing and return.
    /// mnLastDataRequestId and mnLastSymbolHandle are not reset here, so later ids keep counting
    /// upward.
    /// </summary>
    private void HandleConnect()
    {
        mbFirstInitialize = false;

        mlistDataRequestsLock.AcquireWriterLock();
        try
        {
            mlistDataRequests.Clear();
        }
        finally
        {
            mlistDataRequestsLock.ReleaseWriterLock();
        }
        mlistSymbolsLock.AcquireWriterLock();
        try
        {
            mlistSymbolsByHandle.Clear();
            mlistHandlesBySymbolKey.Clear();
            mlistServerSymbolsByServerSymbol.Clear();
            mlistServerSymbolsByServerId.Clear();
        }
        finally
        {
            mlistSymbolsLock.ReleaseWriterLock();
        }
    }

    #endregion

    #region NanexxUtils.ISymbolServer2 Members

    /// <summary>
    /// Returns false when the handle is unknown or when a continuous contract has no contracts in
    /// range. A continuous contract otherwise returns true, even if no sub-request is queued. A
    /// plain symbol returns whether its single request was created.
    /// </summary>
    private bool QueueDataRequest(int nSymbolHandle, DateTime dStartDate, DateTime dEndDate,
                                   int nNumRecs, enuPeriodicity nPeriodicity, short nCompression, short nDownloadCompression, bool bDownloadPrePostMarketData, bool bUsedForStats, bool bUseNumBarsRequested, bool bUseEndDate)
    {
        Symbol requestSymbol = GetSymbolObject(nSymbolHandle);
        if (requestSymbol == null)
        {
            return false;
        }

        // Daily option requests are logged through the error log; all other requests only go to
        // the trace.
        if (requestSymbol.Type == enuSymbolType.enuSymbolTypeOption && nPeriodicity == enuPeriodicity.enuPeriodDaily)
            modOTError.Log("{0} {1}-{2} Queing option data request...", requestSymbol.SymbolId,
                dStartDate, dEndDate);
        else
            modUtilityMain.goRTTracing.TraceInfo("{0} {1}/{2} {3}-{4} Queing OmniData RT data request...",
                requestSymbol.SymbolId, nPeriodicity, nCompression, dStartDate, dEndDate);

        // The exact type test means subclasses of ContinuousContract, and every stats request,
        // take the single-request path at the end.
        if (!bUsedForStats && requestSymbol.GetType() == typeof(ContinuousContract))
        {
            ContinuousContract continuousContract = (ContinuousContract)requestSymbol;
            DateTime dContinuousStartDate = dStartDate;
            // Clamps the start to the earliest futures date for the periodicity; dStartDate itself
            // stays unclamped for SetRequestInfo and the requests below.
            if (nPeriodicity == enuPeriodicity.enuPeriodMinutes)
            {
                if (dContinuousStartDate < mHistorySettings.EarliestFuturesDateIntraday)
                {
                    dContinuousStartDate = mHistorySettings.EarliestFuturesDateIntraday;
                }
            }
            else
            {
                if (dContinuousStartDate < mHistorySettings.EarliestFuturesDateDaily)
                {
                    dContinuousStartDate = mHistorySettings.EarliestFuturesDateDaily;
                }
            }
            // This daily trade-period reference feeds contract selection and the rollover offsets
            // used for minute requests.
            INSTradePeriodPC tpContinuousTP = moTradePeriodMgr.GetReference(requestSymbol.SymbolId, requestSymbol.Country, requestSymbol.Exchange, enuPeriodicity.enuPeriodDaily, 1, enuNSTimeZone.enuTZSystem, null);
            // Contracts are chosen over a widened window, from 10 business days before the clamped
            // start to 45 business days after the end.
            List<FutureContractInfo> necContractSet = RTUtils.GetNecessaryContracts(modFuturesUtils.GetContinuousContractBase(requestSymbol.SymbolId), continuousContract.TradingMonths, continuousContract.ContractExpirationRule, continuousContract.ContractRolloverRule, continuousContract.ContractFirstNoticeRule, tpContinuousTP, CUtility.NextBusinessDate(dContinuousStartDate, -10), CUtility.NextBusinessDate(dEndDate, 45));
            if (necContractSet == null || necContractSet.Count == 0)
            {
                RTUtils.Log("{0}: No future contracts for continuous contract.",
                    requestSymbol.SymbolId);
                return false;
            }
            continuousContract.SetRequestInfo(nPeriodicity, nCompression, necContractSet, dStartDate, dEndDate);

            DateTime dBackAdjustedEnd;
            if (nPeriodicity != enuPeriodicity.enuPeriodMinutes)
            {
                // For non-minute requests starting less than six months after
                // EarliestFuturesDateDaily, an extra request for the continuous symbol itself
                // covers the span from the start to that six-month mark.
                dBackAdjustedEnd = mHistorySettings.EarliestFuturesDateDaily.AddMonths(6);
                if (dStartDate < dBackAdjustedEnd)
                {
                    DataRequest dataRequest1 = QueueDataRequest(continuousContract, dStartDate, dBackAdjustedEnd, nNumRecs, nPeriodicity, nCompression, nDownloadCompression, bDownloadPrePostMarketData, bUsedForStats, bUseNumBarsRequested, bUseEndDate);
                    dataRequest1.InternalUse = true;
                    if (dataRequest1 != null)
                    {
                        continuousContract.AddDataRequest(dataRequest1);
                        dataRequest1.AddSubscriber(requestSymbol.ClientId, continuousContract);
                    }
                }
            }
            for (int nContractIndex = 0; nContractIndex < necContractSet.Count; nContractIndex++)
            {
                FutureContractInfo fciNext = necContractSet[nContractIndex];

                DateTime dContractEndDate = fciNext.ExpirationDate;
                // Minute requests never ask for data later than one hour from now.
                if (nPeriodicity == enuPeriodicity.enuPeriodMinutes && dContractEndDate > DateTime.Now.AddHours(1))
                {
                    dContractEndDate = DateTime.Now.AddHours(1);
                }
                // Contracts whose end falls before the earliest futures date for the periodicity
                // get no request.
                if ((nPeriodicity == enuPeriodicity.enuPeriodMinutes && dContractEndDate >= mHistorySettings.EarliestFuturesDateIntraday) || (nPeriodicity != enuPeriodicity.enuPeriodMinutes && dContractEndDate >= mHistorySettings.EarliestFuturesDateDaily))
                {
                    string sListViewKey = Symbol.MakeKey(fciNext.Symbol, requestSymbol.Country, requestSymbol.Exchange, requestSymbol.Type);
                    string sVendorSymbol = moVendorUtils.VendorSymbol(RTNanexx.NANEXX_ID, RTNanexx.NANEXX_NAME, fciNext.Symbol, requestSymbol.Country, requestSymbol.Exchange, requestSymbol.Type);
                    // Removes the two characters that sit just before the last two, then inserts
                    // the contract year minus 2000, zero-padded to two digits, before the final
                    // character. For example, "ABCDE" becomes "ABE" and then "AB" + yy + "E".
                    if (sVendorSymbol.Length > 3)
                    {
                        sVendorSymbol = sVendorSymbol.Remove(sVendorSymbol.Length - 3, 2);
                        sVendorSymbol = sVendorSymbol.Insert(sVendorSymbol.Length - 1, (fciNext.ContractDate.Year - 2000).ToString("00"));
                    }
                    // Each contract gets a fresh handle from the shared counter; the new
                    // FutureContract is not added to the symbol maps here.
                    mnLastSymbolHandle++;
                    Symbol requestContractSymbol = new FutureContract(mnLastSymbolHandle, sListViewKey, fciNext.Symbol, sVendorSymbol, requestSymbol.Country, requestSymbol.Exchange, enuSymbolType.enuSymbolTypeFuture, fciNext.Commodity, fciNext.ExpirationDate);
                    DateTime dContractStartDate = dStartDate;
                    if (nPeriodicity == enuPeriodicity.enuPeriodMinutes)
                    {
                        if (nContractIndex > 0)
                        {
                            // For minute bars, each contract after the first starts 10 bars of the
                            // daily trade period before the previous contract's rollover. If that
                            // point is not before dEndDate, the contract uses the full dStartDate
                            // instead.
                            DateTime dStart = tpContinuousTP.DateBarsAfter(necContractSet[nContractIndex - 1].RolloverDate, -10).Date;
                            dContractStartDate = (dStart < dEndDate) ? dStart : dStartDate;
                        }
                    }
                    if (dContractEndDate >= dContractStartDate)
                    {
                        // Sub-requests are flagged InternalUse and subscribed to the continuous
                        // contract under the original client id, so their bars skip the date
                        // filter in ProcessBarData.
                        DataRequest dataRequest2 = QueueDataRequest(requestContractSymbol, dContractStartDate, dContractEndDate, nNumRecs, nPeriodicity, nCompression, nDownloadCompression, bDownloadPrePostMarketData, bUsedForStats, bUseNumBarsRequested, bUseEndDate);
                        dataRequest2.InternalUse = true;
                        if (dataRequest2 != null)
                        {
                            continuousContract.AddDataRequest(dataRequest2);
                            dataRequest2.AddSubscriber(requestSymbol.ClientId, continuousContract);
                        }
                    }
                    else
                    {
                        // A contract whose end precedes its start is traced and gets no request.
                        modUtilityMain.goRTTracing.TraceWarning("{0} {1}/{2} {3}-{4} invalid date sequence", fciNext.Symbol, nPeriodicity, nCompression, dContractStartDate, dContractEndDate);
                    }
                }
            }
            return true;
        }
        return (QueueDataRequest(requestSymbol, dStartDate, dEndDate, nNumRecs, nPeriodicity, nCompression, nDownloadCompression, bDownloadPrePostMarketData, bUsedForStats, bUseNumBarsRequested, bUseEndDate) != null);
    }

    /// <summary>
    /// Takes the next id under the writer lock, computes the server-time bounds, and registers the
    /// request under that id for ProcessBarData to find. The method only creates and registers the
    /// request.
    /// </summary>
    private DataRequest QueueDataRequest(Symbol symbol, DateTime dStartDate, DateTime dEndDate, int nNumRecs, enuPeriodicity nPeriodicity, short nCompression, short nDownloadCompression, bool bDownloadPrePostMarketData, bool bUsedForStats, bool bUseNumBarsRequested, bool bUseEndDate)
    {
        mlistDataRequestsLock.AcquireWriterLock();
        DataRequest dataRequest;

        try
        {
            mnLastDataRequestId++;
            DateTime dtServerStartDate;
            if (dStartDate != DateTime.MinValue)
            {
                // DateTime.MinValue is kept as is and means there is no bound. Minute requests
                // convert local time to server time.
                dtServerStartDate = moServerTimeZone.ConvertDateFrom(dStartDate, moLocalTimeZone, true);
                if (nPeriodicity != enuPeriodicity.enuPeriodMinutes)
                {
                    // For other periodicities, the conversion is discarded and the local date at
                    // midnight is used, so a 14:30 start becomes 00:00 of the same day.
                    dtServerStartDate = dStartDate.Date;
                }
            }
            else
            {
                dtServerStartDate = DateTime.MinValue;
            }
            DateTime dtServerEndDate;
            if (dEndDate != DateTime.MinValue)
            {
                dtServerEndDate = moServerTimeZone.ConvertDateFrom(dEndDate, moLocalTimeZone, true);
                if (nPeriodicity != enuPeriodicity.enuPeriodMinutes)
                {
                    dtServerEndDate = dEndDate.Date;
                }
            }
            else
            {
                dtServerEndDate = DateTime.MinValue;
            }
            dataRequest = new DataRequest(mnLastDataRequestId, symbol, null, dStartDate, dtServerStartDate, dEndDate, dtServerEndDate, nNumRecs, nPeriodicity, nCompression, nDownloadCompression, bDownloadPrePostMarketData, bUsedForStats, bUseNumBarsRequested, bUseEndDate);

            mlistDataRequests.Add(mnLastDataRequestId, dataRequest);
            foreach (DataRequest drNext in mlistDataRequests.Values)
            {
                // Every pending request's LastChecked is refreshed whenever a new request is
                // queued, not just the new one.
                drNext.LastChecked = DateTime.Now;
            }
        }
        finally
        {
            mlistDataRequestsLock.ReleaseWriterLock();
        }
        return dataRequest;
    }

    #endregion

    #endregion

}
