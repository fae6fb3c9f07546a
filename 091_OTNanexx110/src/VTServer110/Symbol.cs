/*
 * Holds one market symbol's identity, its link to a server-side symbol, its request and statistics
 * state, and the subscribers that get its trade fields. ServerId, CurrentInterest, StatsPending
 * and StatsCompleted are read and written under a per-symbol reader/writer lock, which Lock also
 * exposes; the other properties are plain fields with no lock. MakeKey builds the lookup key from
 * symbol, country, exchange and type. PublishFields forwards each field update to the client first
 * and then to every registered subscriber.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;


using ZenveLor;
using VelnoMex;
using VTVendorUtils110;
using NanexxTypes;

namespace VTServer110
{
    internal class Symbol
    {
        private int mnClientId;

        private int mnServerId;
        private ServerSymbol moServerSymbol;

        private string msKey;
        private string msSymbolId;
        private enuSymbolType mnType;
        private string msCountry;
        private string msExchange;
        private string msVendorSymbolId;
        private string msOmniDataSymbolId;

        private enuExchanges mnServerExchange;

        private int mnRequestFieldsMask;
        private bool mbInvalid;

        private byte mbyCurrentInterest;

        private bool mbStatsPending;
        private bool mbStatsCompleted;

        private TimeSpan mtSessionOpen;
        private TimeSpan mtSessionClose;

        /// <summary>
        /// Stays at DateTime.MinValue until set through InterestDeletedTime.
        /// </summary>
        private DateTime mdInterestDeletedTime;
        private bool mbGeneratedServerReconnect;

        /// <summary>
        /// Subscribers keyed by caller-chosen id; each one gets every update passed to
        /// PublishFields.
        /// </summary>
        private Dictionary<int, ILastSaleSubscriber> mlistSubscribers;

        private CNSLock mlockData;

        /// <summary>
        /// A new symbol starts with no server exchange (enuInvalid), a session from 00:00 to 23:59,
        /// no subscribers, and not marked invalid.
        /// </summary>
        public Symbol(int nClientId, string sKey, string sSymbolId, string sVendorSymbolId,
            string sOmniDataSymbolId, string sCountry, string sExchange, enuSymbolType nSymbolType)
        {
            msKey = sKey;
            msSymbolId = sSymbolId;
            mnType = nSymbolType;
            msCountry = sCountry;
            msExchange = sExchange;
            msVendorSymbolId = sVendorSymbolId;
            msOmniDataSymbolId = sOmniDataSymbolId;
            mnServerExchange = enuExchanges.enuInvalid;
            mnClientId = nClientId;
            mbInvalid = false;

            mtSessionOpen = new TimeSpan(0, 0, 0);
            mtSessionClose = new TimeSpan(23, 59, 0);
            mdInterestDeletedTime = DateTime.MinValue;

            // The lock name carries the symbol id, and the four locked properties share this one
            // lock.
            mlockData = new CNSLock("", "DataLock_" + sSymbolId, 10000);

            mlistSubscribers = new Dictionary<int, ILastSaleSubscriber>();
        }

        public int ClientId
        {
            get { return mnClientId; }
        }

        public string Key
        {
            get { return msKey; }
        }

        public string SymbolId
        {
            get { return msSymbolId; }
        }

        public string Exchange
        {
            get { return msExchange; }
        }

        public string Country
        {
            get { return msCountry; }
        }

        public enuSymbolType Type
        {
            get { return mnType; }
        }

        public string VendorSymbolId
        {
            get { return msVendorSymbolId; }
        }

        public string OmniDataSymbolId
        {
            get { return msOmniDataSymbolId; }
        }

        /// <summary>
        /// Guarded by the symbol's lock, like CurrentInterest and the two statistics flags, with
        /// readers sharing it and writers taking it alone.
        /// </summary>
        public int ServerId
        {
            get
            {
                mlockData.AcquireReaderLock();
                try
                {
                    return mnServerId;
                }
                finally
                {
                    mlockData.ReleaseReaderLock();
                }
            }
            set
            {
                mlockData.AcquireWriterLock();
                try
                {
                    mnServerId = value;
                }
                finally
                {
                    mlockData.ReleaseWriterLock();
                }
            }
        }

        public ServerSymbol ServerSymbol
        {
            get { return moServerSymbol; }
            set { moServerSymbol = value; }
        }

        public enuExchanges ServerExchange
        {
            get { return mnServerExchange; }
            set { mnServerExchange = value; }
        }

        public byte CurrentInterest
        {
            get
            {
                mlockData.AcquireReaderLock();
                try
                {
                    return mbyCurrentInterest;
                }
                finally
                {
                    mlockData.ReleaseReaderLock();
                }
            }
            set
            {
                mlockData.AcquireWriterLock();
                try
                {
                    mbyCurrentInterest = value;
                }
                finally
                {
                    mlockData.ReleaseWriterLock();
                }
            }
        }

        public bool Invalid
        {
            get { return mbInvalid; }
            set { mbInvalid = value; }
        }

        public int RequestFieldsMask
        {
            get { return mnRequestFieldsMask; }
            set { mnRequestFieldsMask = value; }
        }

        public bool GeneratedServerReconnect
        {
            get { return mbGeneratedServerReconnect; }
            set { mbGeneratedServerReconnect = value; }
        }

        public bool StatsPending
        {
            get
            {
                mlockData.AcquireReaderLock();
                try
                {
                    return mbStatsPending;
                }
                finally
                {
                    mlockData.ReleaseReaderLock();
                }
            }
            set
            {
                mlockData.AcquireWriterLock();
                try
                {
                    mbStatsPending = value;
                }
                finally
                {
                    mlockData.ReleaseWriterLock();
                }
            }
        }

        public bool StatsCompleted
        {
            get
            {
                mlockData.AcquireReaderLock();
                try
                {
                    return mbStatsCompleted;
                }
                finally
                {
                    mlockData.ReleaseReaderLock();
                }
            }
            set
            {
                mlockData.AcquireWriterLock();
                try
                {
                    mbStatsCompleted = value;
                }
                finally
                {
                    mlockData.ReleaseWriterLock();
                }
            }
        }

        public TimeSpan SessionOpen
        {
            get { return mtSessionOpen; }
            set { mtSessionOpen = value; }
        }

        public TimeSpan SessionClose
        {
            get { return mtSessionClose; }
            set { mtSessionClose = value; }
        }

        public DateTime InterestDeletedTime
        {
            get { return mdInterestDeletedTime; }
            set { mdInterestDeletedTime = value; }
        }

        /// <summary>
        /// Hands callers the same lock that guards the four locked properties, so they can group
        /// several steps under it.
        /// </summary>
        public CNSLock Lock
        {
            get { return mlockData; }
        }

        /// <summary>
        /// Joins the parts with semicolons and writes the type as its integer value, so (ABC, US,
        /// EX, type 2) gives ABC;US;EX;2. A semicolon inside a part lets two different inputs give
        /// the same key: A;B with C and A with B;C both start A;B;C.
        /// </summary>
        public static string MakeKey(string sSymbol, string sCountry, string sExchange, enuSymbolType nSymbolType)
        {
            return sSymbol + ";" + sCountry + ";" + sExchange + ";" + ((int)nSymbolType).ToString();
        }

        /// <summary>
        /// Ids must be unique, because Dictionary.Add throws on a repeated id.
        /// </summary>
        public void AddSubscriber(int nId, ILastSaleSubscriber subscriber)
        {
            mlistSubscribers.Add(nId, subscriber);
        }

        /// <summary>
        /// Removing an id that is not present is ignored.
        /// </summary>
        public void RemoveSubscriber(int nId)
        {
            mlistSubscribers.Remove(nId);
        }

        /// <summary>
        /// When oClient is null nothing is published, not even to subscribers. Otherwise the client
        /// gets the update first, tagged with nSymbolId, and then each subscriber gets the same
        /// arrays along with the client, but not the id.
        /// </summary>
        public void PublishFields(IOTRealTimeClient oClient, int nSymbolId, short nNumFields, enuField[] anTradeFieldIds, object[] aoTradeFieldValues, bool bCorrection)
        {
            ILastSaleSubscriber subscriber;

            if (oClient == null)
                return;

            oClient.OnFieldChange(nSymbolId,
                                  nNumFields,
                                  anTradeFieldIds,
                                  aoTradeFieldValues,
                                  bCorrection);

            // Adding or removing a subscriber from inside NotifyFields would change the dictionary
            // during this loop and make the enumeration throw.
            foreach (ILastSaleSubscriber it in mlistSubscribers.Values)
            {
                subscriber = it;
                subscriber.NotifyFields(oClient, nNumFields, anTradeFieldIds, aoTradeFieldValues, bCorrection);
            }
        }
    }
}
