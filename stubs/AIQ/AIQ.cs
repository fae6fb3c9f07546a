// Stand-in for the AIQ program's SDK (AIQSDK.Document), which CLSAIQ creates by ProgID and calls
// late bound. AIQ is an outside program with its own price database, which this machine doesn't
// have: the stand-in answers as an installed AIQ whose master list holds no ticker, so no ticker is
// found and no day has prices. Dates are AIQ's text dates (MM/dd/yy). Only the members
// CLSAIQWrapper calls.
using System;
using System.Globalization;

namespace AIQSDK
{
    public class Document
    {
        public void InstallAIQ() { }

        public bool MasterListGetFirstTicker() { return false; }

        public bool MasterListGetNextTicker() { return false; }

        public string TickerSymbol { get { return ""; } }

        public string TickerDescription { get { return ""; } }

        public string TickerType { get { return ""; } }

        public string TickerLastDataDate { get { return ""; } }

        public bool FindTicker(string sSymbol) { return false; }

        /// <summary>The weekday after sTradeDate.</summary>
        public string GetNextBusinessDate(string sTradeDate)
        {
            DateTime d = DateTime.Parse(sTradeDate, CultureInfo.InvariantCulture).AddDays(1);
            while (d.DayOfWeek == DayOfWeek.Saturday || d.DayOfWeek == DayOfWeek.Sunday) d = d.AddDays(1);
            return d.ToString("MM/dd/yy", CultureInfo.InvariantCulture);
        }

        public bool GetTickerPriceData(string sSymbol, string sTradeDate, ref float fOpen, ref float fHigh, ref float fLow,
                                       ref float fClose, ref int lVolume, ref int lOpenInt)
        {
            return false;
        }
    }
}
