/*
 * Keeps one ContinuousContractData per periodicity and compression pair for a futures symbol,
 * alongside the contract's trading-month, expiration, first-notice and rollover rule strings.
 * History requests, history notifications and history errors are sent to the data object chosen by
 * the request's periodicity and compression, together with this symbol's client id. Field updates
 * skip that store and go straight to the client. Data creates an entry on first use, so any of
 * these calls may add a pair.
 */
using System;
using System.Collections.Generic;
using ZenveLor;
using VelnoMex;

namespace OTNanexx110
{
    internal class ContinuousContract : Symbol, ILastSaleSubscriber, IHistorySubscriber
    {
        private string msTradingMonths;
        private string msContractExpirationRule;
		private string msContractFirstNoticeRule;
        private string msContractRolloverRule;

        private Dictionary<string, ContinuousContractData> mData;

        private CNSLock mLockData;

        public ContinuousContract(int nClientId, string sKey, string sSymbolId, string sVendorSymbolId,
            string sCountry, string sExchange, enuSymbolType nSymbolType, string sTradingMonths,
            string sContractExpirationRule, string sContractRolloverRule, string sContractFirstNoticeRule)
            : base(nClientId, sKey, sSymbolId, sVendorSymbolId, sVendorSymbolId, sCountry, sExchange, nSymbolType)
        {
            msTradingMonths = sTradingMonths;
            msContractExpirationRule = sContractExpirationRule;
            msContractRolloverRule = sContractRolloverRule;
			msContractFirstNoticeRule = sContractFirstNoticeRule;
            mData = new Dictionary<string, ContinuousContractData>();

            mLockData = new CNSLock("", "DataLock_" + sKey, 10000);
        }

      	public string TradingMonths { get { return msTradingMonths; } }
        public string ContractExpirationRule { get { return msContractExpirationRule; } }
		public string ContractFirstNoticeRule { get { return msContractFirstNoticeRule; } }
        public string ContractRolloverRule { get { return msContractRolloverRule; } }

        /// <summary>
        /// Overwrites the contract list and date range for this pair, creating the pair's entry if
        /// none exists yet.
        /// </summary>
        public void SetRequestInfo(enuPeriodicity nPeriodicity, int nCompression, List<FutureContractInfo> contracts, DateTime dStartDate, DateTime dEndDate)
        {
            ContinuousContractData data = Data(nPeriodicity, nCompression);
            data.Contracts = contracts;
            data.StartDate = dStartDate;
            data.EndDate = dEndDate;
        }

        public void AddDataRequest(DataRequest request)
        {
            Data(request.Periodicity, request.Compression).AddDataRequest(request);
        }

        public void NotifyHistory(IOTRealTimeClient client, DataRequest request)
        {
            Data(request.Periodicity, request.Compression).NotifyHistory(client, ClientId, request);            
        }

        public void NotifyHistoryError(IOTRealTimeClient client, DataRequest request)
        {
            Data(request.Periodicity, request.Compression).NotifyHistoryError(client, ClientId, request);            
        }

        public void NotifyFields(IOTRealTimeClient oClient, short nNumFields, enuField[] anTradeFieldIds, object[] aoTradeFieldValues, bool bCorrection)
        {
            oClient.OnFieldChange(ClientId, nNumFields, anTradeFieldIds, aoTradeFieldValues, bCorrection);
        }

        private ContinuousContractData Data(enuPeriodicity nPeriodicity, int nCompression)
        {
            // A writer lock is taken even for a plain lookup because a miss adds to the
            // dictionary. Two threads asking for the same pair therefore get the same data object
            // instead of racing to add it.
            mLockData.AcquireWriterLock();
            try
            {
                ContinuousContractData data;
                // The key joins the enum's integer value and the compression with a semicolon. For
                // example, an enum value of 2 with compression 5 gives "2;5".
                string sKey = ((int)nPeriodicity).ToString() + ";" + nCompression.ToString();
                if (!mData.TryGetValue(sKey, out data))
                {
                    data = new ContinuousContractData(nPeriodicity, nCompression);
                    mData.Add(sKey, data);
                }
                return data;
            }
            finally
            {
                mLockData.ReleaseWriterLock();
            }
        }
    }
}
