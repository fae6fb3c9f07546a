// Part of the NeXX API stand-in (see NxClient.cs): the records the API hands its callback, in the
// layouts the feed reads them in (091 NanexxTypes and the bar records of Conversions.cs).
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace NeXXAPI
{
    [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
    struct SmallDate
    {
        public byte Day, Month;
        public ushort Year;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)] public string Alignment;
    }

    struct LargeDateRecord
    {
        public byte Day, Month;
        public ushort Year;
        public byte DayOfWeek, IsHoliday, Hour, Min, Sec;
        public ushort Milli;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)] public string Alignment;
    }

    struct SymTime
    {
        public ushort ReportingExg;
        public byte Hour, Min, Sec;
        public ushort MSec;
        public byte Alignment;
    }

    struct TradeRecord
    {
        public SymTime Header;
        public double Price;
        public byte PriceFlags, TradeCondition, ConditionFlags, VolumeType, BATECode;
        public uint ExgSequence, Size;
        public ulong TotalVolume;
        public double Tick;
        public uint TickVolume;
        public double Last, Netchange;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)] public string Alignment;
    }

    struct BBOQuoteRecord
    {
        public SymTime Header;
        public double Bid, Ask;
        public int Bidsize, Asksize;
        public byte Refresh, BidCondition, AskCondition;
        public ushort BBOBidExg, BBOAskExg;
        public byte BBOFlags;
    }

    struct BarDataHeader
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)] public string Symbol;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)] public string MinutePeriod;
        public uint RequestFlags, NumBarsRequested;
        public SmallDate StartDate, StopDate;
        public byte StartHour, StartMin, StopHour, StopMin;
        public uint NumBars;
        public byte LastHour, LastMin;
        public int UserData1;
        public byte DocID;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)] public string Alignment;
    }

    struct BarCompositeRecord
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)] public string Description;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 24)] public string CUSIP;
        public ushort Exchange;
        public double High52, Low52, PrevClose;
        public SmallDate PrevDate;
        public LargeDateRecord SysDateTime;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 6)] public string Alignment;
    }

    struct BarDataRecord
    {
        public BarDataHeader Header;
        public BarCompositeRecord CompInfo;
        public IntPtr Data;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)] public string Alignment;
    }

    /// <summary>One bar, as the feed reads it straight from native memory.</summary>
    struct BarRecord
    {
        public byte Day, Month;
        public ushort Year;
        public uint DateAlignment;
        public byte Hour, Min;
        public double Open, High, Low, Close;
        public int TickVolume;
        public long Volume;
        public short Alignment;
    }

    static class NxWire
    {
        static SmallDate Small(DateTime d) { return new SmallDate { Day = (byte)d.Day, Month = (byte)d.Month, Year = (ushort)d.Year, Alignment = "" }; }

        public static LargeDateRecord LargeDate(DateTime d)
        {
            return new LargeDateRecord { Day = (byte)d.Day, Month = (byte)d.Month, Year = (ushort)d.Year, DayOfWeek = (byte)d.DayOfWeek, Hour = (byte)d.Hour, Min = (byte)d.Minute, Sec = (byte)d.Second, Milli = (ushort)d.Millisecond, Alignment = "" };
        }

        /// <summary>The bars as an array of records in native memory (the caller frees it).</summary>
        public static IntPtr Bars(List<NxMarket.Bar> colBars)
        {
            int nSize = Marshal.SizeOf(typeof(BarRecord));
            IntPtr p = Marshal.AllocHGlobal(Math.Max(1, colBars.Count * nSize));
            for (int i = 0; i < colBars.Count; i++)
            {
                NxMarket.Bar o = colBars[i];
                Marshal.StructureToPtr(new BarRecord { Day = (byte)o.Date.Day, Month = (byte)o.Date.Month, Year = (ushort)o.Date.Year, Hour = (byte)o.Date.Hour, Min = (byte)o.Date.Minute, Open = o.Open, High = o.High, Low = o.Low, Close = o.Close, Volume = o.Volume }, p + i * nSize, false);
            }
            return p;
        }

        /// <summary>The answer to a bar request: the request, the symbol's year (52-week range,
        /// previous close) and the bars.</summary>
        public static BarDataRecord BarData(string sSymbol, string sPeriod, uint nFlags, uint nNumBars, DateTime dStart, DateTime dStop, int nUserData1, List<NxMarket.Bar> colBars, IntPtr pBars)
        {
            List<NxMarket.Bar> colYear = NxMarket.Bars(sSymbol, "D", dStop.AddDays(-365), dStop);
            var oInfo = new BarCompositeRecord { Description = sSymbol, CUSIP = "", High52 = double.MinValue, Low52 = double.MaxValue, Alignment = "", SysDateTime = LargeDate(NxMarket.Now()) };
            foreach (NxMarket.Bar o in colYear) { oInfo.High52 = Math.Max(oInfo.High52, o.High); oInfo.Low52 = Math.Min(oInfo.Low52, o.Low); }
            if (colYear.Count > 1) { oInfo.PrevClose = colYear[colYear.Count - 2].Close; oInfo.PrevDate = Small(colYear[colYear.Count - 2].Date); }
            else oInfo.PrevDate = Small(DateTime.MinValue);
            DateTime dLast = colBars.Count > 0 ? colBars[colBars.Count - 1].Date : dStop;
            return new BarDataRecord
            {
                Header = new BarDataHeader
                {
                    Symbol = sSymbol, MinutePeriod = sPeriod, RequestFlags = nFlags, NumBarsRequested = nNumBars, StartDate = Small(dStart), StopDate = Small(dStop),
                    StartHour = (byte)dStart.Hour, StartMin = (byte)dStart.Minute, StopHour = (byte)dStop.Hour, StopMin = (byte)dStop.Minute,
                    NumBars = (uint)colBars.Count, LastHour = (byte)dLast.Hour, LastMin = (byte)dLast.Minute, UserData1 = nUserData1, Alignment = ""
                },
                CompInfo = oInfo, Data = pBars, Alignment = ""
            };
        }
    }
}
