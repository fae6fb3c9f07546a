/*
 * Builds one continuous futures price series from the histories of several contract months and
 * sends it to a real-time client. Each history request is registered with AddDataRequest. As each
 * request finishes, NotifyHistory or NotifyHistoryError reaches DataRequestCompleted, and only
 * when no request is left pending does BuildContinuousContractData stitch the stored histories
 * together. The build walks Contracts in list order and rolls from each contract to the next one
 * that has data. At each roll it back-adjusts earlier prices, and GetDateIndex finds the matching
 * bars in the next contract.
 */
using System;
using System.Collections.Generic;

using ZenveLor;
using VelnoMex;

namespace VTServer110
{
    class ContinuousContractData
    {
        /// <summary>
        /// Bars dated before this are left out of the output, and a single month's history is
        /// stored only if it reaches past this date.
        /// </summary>
        DateTime mdStartDate;
        DateTime mdEndDate;

        List<FutureContractInfo> mlistContracts;

        /// <summary>
        /// Requests still outstanding, keyed by request id; the series is built only once this is
        /// empty.
        /// </summary>
        Dictionary<int, DataRequest> mlistDataRequests;
        CNSLock mDataRequestsLock;

        /// <summary>
        /// Received histories keyed by symbol id, at most one per symbol; a later history for the
        /// same symbol replaces the earlier one.
        /// </summary>
        private Dictionary<string, DataRequest> mlistContractsData;
        /// <summary>
        /// Working bar buffer, 500 slots at first and grown by 500 whenever full; it lives across
        /// builds and each build writes it again from index 0, so slots past the current count can
        /// still hold bars from an earlier build.
        /// </summary>
        private TypeBarInfo[] matBars;
        private int mnNumBars;
        private CNSLock mBarsLock;

        /// <summary>
        /// The series goes out with the periodicity and compression of whichever request completes
        /// last, as read in DataRequestCompleted.
        /// </summary>
        public ContinuousContractData(enuPeriodicity nPeriodicity, int nCompression, DateTime dStartDate, DateTime dEndDate)
        {
            mdStartDate = dStartDate;
            mdEndDate = dEndDate;

            mlistContracts = new List<FutureContractInfo>();

            mlistDataRequests = new Dictionary<int, DataRequest>();
            mlistContractsData = new Dictionary<string, DataRequest>();
            mDataRequestsLock = new CNSLock("", "DataRequestsLock", 10000);

            matBars = new TypeBarInfo[500];
            mBarsLock = new CNSLock("", "BarsLock", 10000);
        }

        /// <summary>
        /// Both dates stay at DateTime.MinValue, so no bar is ever dropped for falling before the
        /// start date.
        /// </summary>
        public ContinuousContractData(enuPeriodicity nPeriodicity, int nCompression)
        {
            mlistContracts = new List<FutureContractInfo>();

            mlistDataRequests = new Dictionary<int, DataRequest>();
            mlistContractsData = new Dictionary<string, DataRequest>();
            mDataRequestsLock = new CNSLock("", "DataRequestsLock", 10000);

            matBars = new TypeBarInfo[500];
            mBarsLock = new CNSLock("", "BarsLock", 10000);
        }

        public DateTime StartDate
        {
            get { return mdStartDate; }
            set { mdStartDate = value; }
        }

        public DateTime EndDate
        {
            get { return mdEndDate; }
            set { mdEndDate = value; }
        }

        public List<FutureContractInfo> Contracts
        {
            get { return mlistContracts; }
            set { mlistContracts = value; }
        }

        /// <summary>
        /// Every request must be added here before any of them completes; Dictionary.Add throws on
        /// a repeated request id, and the finally block releases the writer lock even then.
        /// </summary>
        public void AddDataRequest(DataRequest request)
        {
            mDataRequestsLock.AcquireWriterLock();
            try
            {
                mlistDataRequests.Add(request.Id, request);
            }
            finally
            {
                mDataRequestsLock.ReleaseWriterLock();
            }
        }

        public void NotifyHistory(IOTRealTimeClient client, int nClientId, DataRequest request)
        {
            // A continuous-contract history is always stored, replacing any earlier one for that
            // symbol.
            if (modFuturesUtils.IsContinuousContract(request.Symbol.SymbolId) == true)
            {
                if (mlistContractsData.ContainsKey(request.Symbol.SymbolId) == true)
                {
                    mlistContractsData.Remove(request.Symbol.SymbolId);
                }

                mlistContractsData.Add(request.Symbol.SymbolId, request);
            }
            else
            {
                // A single month is stored only if it has bars and reaches the start date. With a
                // start of 1 Jan, bars from 1 Dec to 15 Jan are kept because the last bar is
                // later, while bars ending 31 Dec are not stored, though the request still counts
                // as completed below.
                if (request.NumBarsReceived > 0 && (request.Date[0] >= mdStartDate || request.Date[request.NumBarsReceived - 1] > mdStartDate))
                {
                    if (mlistContractsData.ContainsKey(request.Symbol.SymbolId) == true)
                    {
                        mlistContractsData.Remove(request.Symbol.SymbolId);
                    }

                    mlistContractsData.Add(request.Symbol.SymbolId, request);
                }
            }

            DataRequestCompleted(client, nClientId, request);
        }

        /// <summary>
        /// A failed request stores nothing but still counts as completed, so the build goes ahead
        /// with whatever histories did arrive.
        /// </summary>
        public void NotifyHistoryError(IOTRealTimeClient client, int nClientId, DataRequest request)
        {
            DataRequestCompleted(client, nClientId, request);
        }

        /// <summary>
        /// Only the call that removes the last pending request builds and sends the series; every
        /// earlier call returns inside the lock.
        /// </summary>
        private void DataRequestCompleted(IOTRealTimeClient client, int nClientId, DataRequest request)
        {
            double[] adDate = null;
            float[] afOpen = null;
            float[] afHigh = null;
            float[] afLow = null;
            float[] afClose = null;
            float[] afVolume = null;
            float[] afOpenInt = null;
            int nNumBars = 0;

            mDataRequestsLock.AcquireWriterLock();
            try
            {
                // Removing an id that was never added does nothing, so the build still runs if the
                // set is already empty.
                mlistDataRequests.Remove(request.Id);

                if (mlistDataRequests.Count != 0)
                {
                    return;
                }
            }
            finally
            {
                mDataRequestsLock.ReleaseWriterLock();
            }

            // Runs outside the requests lock; the arrays start null and are allocated by the
            // build, and nNumBars comes back as the number of bars on or after the start date.
            BuildContinuousContractData(ref adDate, ref afOpen, ref afHigh, ref afLow, ref afClose, ref afVolume, ref afOpenInt, ref nNumBars);

            // The arrays are sized before the start-date filter, so they can be longer than
            // nNumBars; only the first nNumBars entries are filled.
            client.OnDataChange(nClientId, request.Periodicity, request.Compression,
                                                nNumBars, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, true, false);
        }

        /// <summary>
        /// Fills matBars in three stages: first the root symbol's continuous history, then each
        /// month in list order with rolls to the next month, and last a sort and start-date filter
        /// into new output arrays. nNumBars must be 0 on entry because it serves as the write
        /// position.
        /// </summary>
        private void BuildContinuousContractData(ref double[] adDate, ref float[] afOpen, ref float[] afHigh, ref float[] afLow, ref float[] afClose, ref float[] afVolume, ref float[] afOpenInt, ref int nNumBars)
        {
            int i, j;
            int nTmpIndex = 0;
            DataRequest data;
            DataRequest nextdata = null;
            FutureContractInfo contractinfo;
            FutureContractInfo nextcontractinfo;
            bool bseen = false;
            string sSymbolId;
            DateTime dRolloverDate;
            int nInc = 0;

            mBarsLock.AcquireReaderLock();
            try
            {
                // The root is the first contract's symbol minus its last two characters, so XYZH5
                // gives XYZ, whose continuous history is stored under XYZ..; an empty Contracts
                // list throws here.
                string curmonthsym = mlistContracts[0].Symbol.Substring(0, mlistContracts[0].Symbol.Length - 2);
                if (mlistContractsData.ContainsKey(curmonthsym + "..") == true)
                {
                    data = mlistContractsData[curmonthsym + ".."];
                    for (i = 0; i < data.NumBarsReceived; ++i)
                    {
                        if (nNumBars >= matBars.Length)
                        {
                            Array.Resize<TypeBarInfo>(ref matBars, nNumBars + 500);
                        }

                        matBars[nNumBars].dDate = data.Date[i];
                        matBars[nNumBars].tQuote.fOpen = data.Open[i];
                        matBars[nNumBars].tQuote.fHigh = data.High[i];
                        matBars[nNumBars].tQuote.fLow = data.Low[i];
                        matBars[nNumBars].tQuote.fClose = data.Close[i];
                        matBars[nNumBars].tQuote.fVolume = data.Volume[i];

                        ++nNumBars;
                    }
                }
                
                for (j = 0; j < mlistContracts.Count; ++j)
                {
                    sSymbolId = mlistContracts[j].Symbol;
                    if (mlistContractsData.ContainsKey(sSymbolId) == false)
                    {
                        continue;
                    }

                    bseen = false;
                    nInc = 0;

                    contractinfo = mlistContracts[j];
                    data = mlistContractsData[sSymbolId];

                    // For every month but the last, look ahead past months without data; if j+1
                    // has none but j+2 does, nInc ends at 2, and if no later month has data
                    // nextcontractinfo becomes null.
                    if (j < (mlistContracts.Count - 1))
                    {
                        nextcontractinfo = mlistContracts[j + 1];
                        nInc = 1;
                        while (mlistContractsData.ContainsKey(nextcontractinfo.Symbol) == false)
                        {
                            ++nInc;
                            if ((j + nInc) >= mlistContracts.Count)
                            {
                                nextcontractinfo = null;
                                break;
                            }

                            nextcontractinfo = mlistContracts[j + nInc];
                        }

                        if (nextcontractinfo != null)
                            nextdata = mlistContractsData[nextcontractinfo.Symbol];
                    }

                    // The roll window opens at the earlier of the stored rollover date and seven
                    // days before first notice: with first notice on the 30th and a stored
                    // rollover on the 25th, it opens on the 23rd.
                    if (contractinfo.RolloverDate < contractinfo.FirstNotice.AddDays(-7))
                        dRolloverDate = contractinfo.RolloverDate;
                    else
                        dRolloverDate = contractinfo.FirstNotice.AddDays(-7);

                    for (i = 0; i < data.NumBarsReceived; ++i)
                    {
                        // Sometimes the historical data server sends dates that are too far back
                        if (nNumBars > 1 && data.Date[i] <= matBars[nNumBars - 1].dDate)
                            continue;

                        if (nNumBars >= matBars.Length)
                        {
                            Array.Resize<TypeBarInfo>(ref matBars, nNumBars + 500);
                        }

                        if (data.Date[i] < dRolloverDate)
                        {
                            matBars[nNumBars].dDate = data.Date[i];
                            matBars[nNumBars].tQuote.fOpen = data.Open[i];
                            matBars[nNumBars].tQuote.fHigh = data.High[i];
                            matBars[nNumBars].tQuote.fLow = data.Low[i];
                            matBars[nNumBars].tQuote.fClose = data.Close[i];
                            matBars[nNumBars].tQuote.fVolume = data.Volume[i];
                        }
                        else if (bseen == false && data.Date[i] <= contractinfo.FirstNotice && j < (mlistContracts.Count - 1))
                        {
                            // Inside the window and up to first notice, the roll happens on the
                            // first day the next month's matching volume is higher, or on first
                            // notice at the latest. The search of the next month starts at its
                            // first bar and takes the nearest earlier bar when no date matches.
                            nTmpIndex = GetDateIndex(data.Date[i], nextdata, 0, true);
                            if (nTmpIndex >= 0 && (data.Date[i] == contractinfo.FirstNotice || data.Volume[i] < nextdata.Volume[nTmpIndex]))
                            {
                                // The roll date is written back into the FutureContractInfo kept
                                // in Contracts, so a later build computes its window from it.
                                contractinfo.RolloverDate = data.Date[i];

                                // Every bar already in the buffer is scaled by the ratio of the
                                // two closes at the roll: a next close of 102 against 100
                                // multiplies earlier prices by 1.02. A zero close here skips the
                                // scaling.
                                if (data.Close[i] != 0)
                                    AdjustHistoryPrices(nextdata.Close[nTmpIndex] / data.Close[i]);

                                // The roll bar keeps this month's date but carries the next
                                // month's prices.
                                matBars[nNumBars].dDate = data.Date[i];
                                matBars[nNumBars].tQuote.fOpen = nextdata.Open[nTmpIndex];
                                matBars[nNumBars].tQuote.fHigh = nextdata.High[nTmpIndex];
                                matBars[nNumBars].tQuote.fLow = nextdata.Low[nTmpIndex];
                                matBars[nNumBars].tQuote.fClose = nextdata.Close[nTmpIndex];
                                matBars[nNumBars].tQuote.fVolume = nextdata.Volume[nTmpIndex];

                                bseen = true;
                            }
                            else
                            {
                                matBars[nNumBars].dDate = data.Date[i];
                                matBars[nNumBars].tQuote.fOpen = data.Open[i];
                                matBars[nNumBars].tQuote.fHigh = data.High[i];
                                matBars[nNumBars].tQuote.fLow = data.Low[i];
                                matBars[nNumBars].tQuote.fClose = data.Close[i];
                                matBars[nNumBars].tQuote.fVolume = data.Volume[i];
                            }
                        }
                        else if (nextdata != null && (bseen == true || data.Date[i] > contractinfo.FirstNotice) && data.Date[i] <= contractinfo.ExpirationDate)
                        {
                            // After the roll or past first notice, up to expiry, the next month's
                            // bar at or just before this date is used, searching on from the last
                            // index found; if there is none, this month's own bar is kept.
                            nTmpIndex = GetDateIndex(data.Date[i], nextdata, nTmpIndex, true);
                            if (nTmpIndex < 0)
                            {
                                matBars[nNumBars].dDate = data.Date[i];
                                matBars[nNumBars].tQuote.fOpen = data.Open[i];
                                matBars[nNumBars].tQuote.fHigh = data.High[i];
                                matBars[nNumBars].tQuote.fLow = data.Low[i];
                                matBars[nNumBars].tQuote.fClose = data.Close[i];
                                matBars[nNumBars].tQuote.fVolume = data.Volume[i];
                            }
                            else
                            {
                                matBars[nNumBars].dDate = data.Date[i];
                                matBars[nNumBars].tQuote.fOpen = nextdata.Open[nTmpIndex];
                                matBars[nNumBars].tQuote.fHigh = nextdata.High[nTmpIndex];
                                matBars[nNumBars].tQuote.fLow = nextdata.Low[nTmpIndex];
                                matBars[nNumBars].tQuote.fClose = nextdata.Close[nTmpIndex];
                                matBars[nNumBars].tQuote.fVolume = nextdata.Volume[nTmpIndex];
                            }
                        }
                        else if (bseen == false && j == (mlistContracts.Count - 1))
                        {
                            matBars[nNumBars].dDate = data.Date[i];
                            matBars[nNumBars].tQuote.fOpen = data.Open[i];
                            matBars[nNumBars].tQuote.fHigh = data.High[i];
                            matBars[nNumBars].tQuote.fLow = data.Low[i];
                            matBars[nNumBars].tQuote.fClose = data.Close[i];
                            matBars[nNumBars].tQuote.fVolume = data.Volume[i];
                        }
                        else if (data.Date[i] > contractinfo.ExpirationDate)
                        {
                            // Past expiry only the next month's bar can be used, and dates without
                            // one are dropped.
                            nTmpIndex = GetDateIndex(data.Date[i], nextdata, nTmpIndex, true);
                            if (nTmpIndex >= 0)
                            {
                                matBars[nNumBars].dDate = data.Date[i];
                                matBars[nNumBars].tQuote.fOpen = nextdata.Open[nTmpIndex];
                                matBars[nNumBars].tQuote.fHigh = nextdata.High[nTmpIndex];
                                matBars[nNumBars].tQuote.fLow = nextdata.Low[nTmpIndex];
                                matBars[nNumBars].tQuote.fClose = nextdata.Close[nTmpIndex];
                                matBars[nNumBars].tQuote.fVolume = nextdata.Volume[nTmpIndex];
                            }
                            else
                                continue;
                        }
                        else
                            continue;

                        ++nNumBars;
                    }
                }

                // mnNumBars keeps the full count, and nNumBars is reset so it can serve as the
                // output write position.
                mnNumBars = nNumBars;
                nNumBars = 0;

                adDate = new double[mnNumBars];
                afOpen = new float[mnNumBars];
                afHigh = new float[mnNumBars];
                afLow = new float[mnNumBars];
                afClose = new float[mnNumBars];
                afVolume = new float[mnNumBars];
                afOpenInt = new float[mnNumBars]; // we never need this value so it's always 0

                // Only the filled slots are sorted, using TypeBarInfo's default ordering, so stale
                // slots from earlier builds stay out.
                Array.Sort(matBars, 0, mnNumBars);

                for (i = 0; i < mnNumBars; ++i)
                {
                    // Bars before mdStartDate are dropped here, and dates are turned into OLE
                    // Automation values by ToOADate.
                    if (matBars[i].dDate >= mdStartDate)
                    {
                        adDate[nNumBars] = matBars[i].dDate.ToOADate();
                        afOpen[nNumBars] = matBars[i].tQuote.fOpen;
                        afHigh[nNumBars] = matBars[i].tQuote.fHigh;
                        afLow[nNumBars] = matBars[i].tQuote.fLow;
                        afClose[nNumBars] = matBars[i].tQuote.fClose;
                        afVolume[nNumBars] = matBars[i].tQuote.fVolume;
                        ++nNumBars;
                    }
                }
            }
            finally
            {
                mBarsLock.ReleaseReaderLock();
            }
        }

        // Get the index into the DataRequest based on the date. Have it set to return the closest match if the date requested falls between two bars
        private int GetDateIndex(DateTime dDate, DataRequest request, int nStart, bool bGetClosestIndex)
        {
            int i;

            // A negative start, such as the -1 left by an earlier failed search, is treated as 0.
            if (nStart < 0)
                nStart = 0;

            // Need to watch for case where the date passed is lower then the start date then send back -1
            if (request.Date[nStart] > dDate)
                return -1;

            // Search forward for the date
            for (i = nStart; i < request.NumBarsReceived; ++i)
            {
                // if exact match - awesome
                if (dDate == request.Date[i])
                    return i;
            }

            // With dates 1, 3, 5 and a target of 4, the exact scan fails and this loop returns
            // index 1 for date 3; a target of 6, past the last bar, still returns -1.
            if (bGetClosestIndex == true)
            {
                // Else no exact match, get the closest match below the requested date
                for (i = nStart; i < request.NumBarsReceived; ++i)
                {
                    if (i > 0 && dDate < request.Date[i] && dDate > request.Date[i - 1])
                        return i - 1;
                }
            }

            return -1;
        }

        /// <summary>
        /// Multiplies open, high, low and close by fRatio in every slot of matBars except the last,
        /// including slots beyond the bars filled so far; volume is left unchanged.
        /// </summary>
        private void AdjustHistoryPrices(float fRatio)
        {
            for (int i = 0; i < (matBars.Length - 1); ++i)
            {
                matBars[i].tQuote.fClose = matBars[i].tQuote.fClose * fRatio;
                matBars[i].tQuote.fLow = matBars[i].tQuote.fLow * fRatio;
                matBars[i].tQuote.fOpen = matBars[i].tQuote.fOpen * fRatio;
                matBars[i].tQuote.fHigh = matBars[i].tQuote.fHigh * fRatio;
            }
        }
    }
}
