// Stand-in for the NeXX data API: the vendor's native client libraries (a stream client and a
// history client) and the data servers they connect to, which can't be had here. The feed (091
// RTNanexx) calls it where it would call the native library, and gets its answers the native way:
// through a callback on the client's own thread, with the records in native memory (the layouts of
// NxWire.cs). The servers are in this process and answer only on this machine (127.0.0.1 or
// localhost, with or without a port); their prices are made (NxMarket.cs), for a few symbols.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net;
using System.Runtime.InteropServices;
using System.Threading;

namespace NeXXAPI
{
    /// <summary>The callback a client answers through: main and sub message, the server's symbol
    /// id, the symbol(s), their count, the record (native memory, valid during the call), document id.</summary>
    public delegate int NxCallback(int nMainMsg, int nSubMsg, uint nSymbolId, string sSymbols, int nSymCount, IntPtr pData, byte bDocId);

    /// <summary>What both clients share: the connection and the thread that calls back.</summary>
    public abstract class NxClient
    {
        // main messages and the admin sub messages the servers send
        internal const int STREAM = 1, ADMIN = 3, BARDATA = 6;
        internal const int READY = 1, DISCONNECT = 2, NOCONNECTION = 8;
        const int SOCKETERROR = 1;

        public const string Version = "NeXX API stand-in 1.0";

        NxCallback moCallback;
        BlockingCollection<Action> moQueue;

        /// <summary>Connects to sServer and logs in; 0, or NOCONNECTION for a server that is not
        /// this machine. READY follows through the callback.</summary>
        public int Connect(string sServer, string sUser, string sPassword, NxCallback oCallback)
        {
            string sHost = sServer.Split(':')[0].Trim();
            IPAddress oAddress;
            if (!(string.Equals(sHost, "localhost", StringComparison.OrdinalIgnoreCase) || (IPAddress.TryParse(sHost, out oAddress) && IPAddress.IsLoopback(oAddress))))
                return NOCONNECTION;
            moCallback = oCallback;
            moQueue = new BlockingCollection<Action>();
            var oQueue = moQueue;
            new Thread(() => { foreach (Action oAction in oQueue.GetConsumingEnumerable()) oAction(); }) { IsBackground = true, Name = GetType().Name }.Start();
            Post(() => Call(ADMIN, READY, 0, "", IntPtr.Zero));
            OnConnected();
            return 0;
        }

        /// <summary>Logs out; DISCONNECT is the last callback.</summary>
        public void Disconnect()
        {
            if (moQueue == null) return;
            OnDisconnecting();
            Post(() => Call(ADMIN, DISCONNECT, 0, "", IntPtr.Zero));
            moQueue.CompleteAdding();
            moQueue = null;
        }

        internal virtual void OnConnected() { }
        internal virtual void OnDisconnecting() { }

        internal int Post(Action oAction)
        {
            var oQueue = moQueue;
            if (oQueue == null || oQueue.IsAddingCompleted) return SOCKETERROR;
            try { oQueue.Add(oAction); } catch (InvalidOperationException) { return SOCKETERROR; }
            return 0;
        }

        internal void Call(int nMain, int nSub, uint nSymbolId, string sSymbol, IntPtr pData)
        {
            moCallback(nMain, nSub, nSymbolId, sSymbol, sSymbol.Length == 0 ? 0 : 1, pData, 0);
        }

        /// <summary>Calls back with oRecord in native memory, freed when the call returns.</summary>
        internal void Call<T>(int nMain, int nSub, uint nSymbolId, string sSymbol, T oRecord)
        {
            IntPtr p = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(T)));
            try
            {
                Marshal.StructureToPtr(oRecord, p, false);
                Call(nMain, nSub, nSymbolId, sSymbol, p);
                Marshal.DestroyStructure(p, typeof(T));
            }
            finally { Marshal.FreeHGlobal(p); }
        }
    }

    /// <summary>The stream client: interest per symbol (1 trades, 2 and 4 quotes), then trades and
    /// best bid/offer quotes every quarter second for each symbol of interest.</summary>
    public sealed class NxStream : NxClient
    {
        const int STREAM_BBOQUOTE = 3, STREAM_TRADE = 4, INTERESTSET = 50, INTERESTDEL = 51, INTERESTSETERROR = 52;
        const byte SETLAST = 1, SETHIGH = 2, SETLOW = 4, SETOPEN = 8;

        class Interest
        {
            public uint Id;
            public byte Flags;
            public double Last, High, Low;
            public ulong Volume;
            public int Count;
        }

        static int snLastId;
        readonly Dictionary<string, Interest> mcolInterest = new Dictionary<string, Interest>(StringComparer.OrdinalIgnoreCase);
        Timer moTimer;

        internal override void OnConnected() { moTimer = new Timer(o => Post(Tick), null, 250, 250); }
        internal override void OnDisconnecting() { moTimer.Dispose(); }

        /// <summary>Asks for a symbol's data: INTERESTSET with the server's id for it, or
        /// INTERESTSETERROR for a symbol the server doesn't carry.</summary>
        public int SetInterest(string sSymbol, byte nInterest)
        {
            return Post(() =>
            {
                Interest oInterest;
                if (!NxMarket.Has(sSymbol)) { Call(STREAM, INTERESTSETERROR, 0, sSymbol, IntPtr.Zero); return; }
                if (!mcolInterest.TryGetValue(sSymbol, out oInterest))
                    mcolInterest.Add(sSymbol, oInterest = new Interest { Id = (uint)Interlocked.Increment(ref snLastId) });
                oInterest.Flags = nInterest;
                Call(STREAM, INTERESTSET, oInterest.Id, sSymbol, IntPtr.Zero);
            });
        }

        public int DelInterest(string sSymbol)
        {
            return Post(() =>
            {
                Interest oInterest;
                if (!mcolInterest.TryGetValue(sSymbol, out oInterest)) return;
                mcolInterest.Remove(sSymbol);
                Call(STREAM, INTERESTDEL, oInterest.Id, sSymbol, IntPtr.Zero);
            });
        }

        void Tick()
        {
            DateTime dNow = NxMarket.Now();
            var tTime = new SymTime { Hour = (byte)dNow.Hour, Min = (byte)dNow.Minute, Sec = (byte)dNow.Second, MSec = (ushort)dNow.Millisecond };
            foreach (var o in mcolInterest)
            {
                Interest oInterest = o.Value;
                double dPrice = NxMarket.Price(o.Key, dNow);
                oInterest.Count++;
                if ((oInterest.Flags & 1) != 0)
                {
                    byte nFlags = SETLAST;
                    if (oInterest.Count == 1) { nFlags |= SETOPEN | SETHIGH | SETLOW; oInterest.High = oInterest.Low = dPrice; }
                    if (dPrice > oInterest.High) { nFlags |= SETHIGH; oInterest.High = dPrice; }
                    if (dPrice < oInterest.Low) { nFlags |= SETLOW; oInterest.Low = dPrice; }
                    uint nSize = (uint)(100 * (1 + oInterest.Count % 5));
                    oInterest.Volume += nSize;
                    Call(STREAM, STREAM_TRADE, oInterest.Id, o.Key, new TradeRecord
                    {
                        Header = tTime, Price = dPrice, PriceFlags = nFlags, Size = nSize, TotalVolume = oInterest.Volume,
                        Tick = dPrice - (oInterest.Last == 0 ? dPrice : oInterest.Last), TickVolume = nSize, Last = dPrice,
                        Netchange = dPrice - NxMarket.PrevClose(o.Key, dNow.Date), ExgSequence = (uint)oInterest.Count
                    });
                    oInterest.Last = dPrice;
                }
                if ((oInterest.Flags & 6) != 0)
                    Call(STREAM, STREAM_BBOQUOTE, oInterest.Id, o.Key, new BBOQuoteRecord
                    {
                        Header = tTime, Bid = dPrice - 0.01, Ask = dPrice + 0.01, Bidsize = 100 * (1 + oInterest.Count % 9),
                        Asksize = 100 * (1 + oInterest.Count % 7), BBOFlags = 3
                    });
            }
        }
    }

    /// <summary>The history client: bar requests, answered with the server's bars, and a tick with
    /// the server's time at log-in and every minute.</summary>
    public sealed class NxHistory : NxClient
    {
        const int BARDATAINFO = 1, MINUTETICK = 2, SYMBOLERROR = -1, INVALIDDATESEQUENCE = -4;
        Timer moTimer;

        internal override void OnConnected() { moTimer = new Timer(o => Post(MinuteTick), null, 0, 60000); }
        internal override void OnDisconnecting() { moTimer.Dispose(); }

        void MinuteTick()
        {
            Call(BARDATA, MINUTETICK, 0, "", NxWire.LargeDate(NxMarket.Now()));
        }

        /// <summary>Asks for sSymbol's bars of sPeriod ("D", "W", "M" or a number of minutes) from
        /// dStart to dStop (server time; MinValue: no limit), the last nNumBars of them if not 0.
        /// The answer, BARDATAINFO, carries nUserData1 and at most 5000 bars, the latest.</summary>
        public int RequestBars(string sSymbol, string sPeriod, uint nFlags, uint nNumBars, DateTime dStart, DateTime dStop, int nUserData1)
        {
            return Post(() =>
            {
                DateTime dNow = NxMarket.Now();
                if (dStop == DateTime.MinValue || dStop > dNow) dStop = dNow;
                if (!NxMarket.Has(sSymbol)) { Call(BARDATA, SYMBOLERROR, 0, sSymbol, IntPtr.Zero); return; }
                if (dStart > dStop) { Call(BARDATA, INVALIDDATESEQUENCE, 0, sSymbol, IntPtr.Zero); return; }
                List<NxMarket.Bar> colBars = NxMarket.Bars(sSymbol, sPeriod, dStart, dStop);
                int nSkip = Math.Max(0, colBars.Count - (nNumBars > 0 ? (int)Math.Min(nNumBars, 5000) : 5000));
                colBars.RemoveRange(0, nSkip);
                IntPtr pBars = NxWire.Bars(colBars);
                try
                {
                    Call(BARDATA, BARDATAINFO, 0, sSymbol, NxWire.BarData(sSymbol, sPeriod, nFlags, nNumBars, dStart, dStop, nUserData1, colBars, pBars));
                }
                finally { Marshal.FreeHGlobal(pBars); }
            });
        }
    }
}
