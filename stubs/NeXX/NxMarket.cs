// Part of the NeXX API stand-in (see NxClient.cs): the servers' market, made for a few symbols.
// A price is a function of the time (server time, US Eastern), so that the streamed trades and
// the bars of any time frame agree; sessions are weekdays from 9:30 to 16:00.
using System;
using System.Collections.Generic;

namespace NeXXAPI
{
    static class NxMarket
    {
        public struct Bar
        {
            public DateTime Date;
            public double Open, High, Low, Close;
            public long Volume;
        }

        static readonly Dictionary<string, double> Bases = new Dictionary<string, double>(StringComparer.OrdinalIgnoreCase) { { "IBM", 150 }, { "MSFT", 400 }, { "AAPL", 190 }, { "SPY", 500 } };
        static readonly TimeZoneInfo Eastern = TimeZoneInfo.FindSystemTimeZoneById(Environment.OSVersion.Platform == PlatformID.Unix ? "America/New_York" : "Eastern Standard Time");
        static readonly DateTime Epoch = new DateTime(2000, 1, 1);
        const int OPEN = 570, CLOSE = 960;

        public static bool Has(string sSymbol) { return Bases.ContainsKey(sSymbol); }

        public static DateTime Now() { return TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, Eastern); }

        public static double Price(string sSymbol, DateTime dTime)
        {
            double m = (dTime - Epoch).TotalMinutes, b = Bases[sSymbol];
            return Math.Round(b * (1 + 0.08 * Math.Sin(m / 33120 + b) + 0.01 * Math.Sin(m / 17)), 2);
        }

        /// <summary>The bar of the minutes after dFrom up to dTo, stamped dStamp.</summary>
        static Bar Make(string sSymbol, DateTime dFrom, DateTime dTo, DateTime dStamp)
        {
            var oBar = new Bar { Date = dStamp, Open = Price(sSymbol, dFrom), Close = Price(sSymbol, dTo) };
            oBar.High = Math.Max(oBar.Open, oBar.Close);
            oBar.Low = Math.Min(oBar.Open, oBar.Close);
            for (DateTime d = dFrom.AddMinutes(1); d <= dTo; d = d.AddMinutes(1))
            {
                double dPrice = Price(sSymbol, d);
                oBar.High = Math.Max(oBar.High, dPrice);
                oBar.Low = Math.Min(oBar.Low, dPrice);
                oBar.Volume += 500 + ((long)(d - Epoch).TotalMinutes * 7919 + sSymbol.Length * 104729) % 1000;
            }
            return oBar;
        }

        /// <summary>The bars from dStart to dStop of sPeriod: "D", "W", "M" (stamped with their last
        /// day, dStop's day included) or minutes (stamped with their end). The server keeps 60 days
        /// of minute bars and ten years of days.</summary>
        public static List<Bar> Bars(string sSymbol, string sPeriod, DateTime dStart, DateTime dStop)
        {
            int nMinutes;
            bool bIntraday = int.TryParse(sPeriod, out nMinutes) && nMinutes > 0;
            DateTime dFirst = dStop.Date.AddDays(bIntraday ? -60 : -3650);
            if (dStart < dFirst) dStart = dFirst;
            var colBars = new List<Bar>();
            for (DateTime d = dStart.Date; d <= dStop.Date; d = d.AddDays(1))
            {
                if (d.DayOfWeek == DayOfWeek.Saturday || d.DayOfWeek == DayOfWeek.Sunday) continue;
                if (bIntraday)
                {
                    for (int m = OPEN + nMinutes; m - nMinutes < CLOSE; m += nMinutes)
                    {
                        DateTime dEnd = d.AddMinutes(Math.Min(m, CLOSE));
                        if (dEnd > dStop) break;
                        if (dEnd >= dStart) colBars.Add(Make(sSymbol, d.AddMinutes(m - nMinutes), dEnd, dEnd));
                    }
                    continue;
                }
                DateTime dClose = d.AddMinutes(CLOSE) < Now() ? d.AddMinutes(CLOSE) : Now();
                if (dClose <= d.AddMinutes(OPEN)) continue;
                Bar oDay = Make(sSymbol, d.AddMinutes(OPEN), dClose, d);
                int n = colBars.Count - 1;
                if (n >= 0 && (sPeriod == "W" && d.AddDays(-((int)d.DayOfWeek + 6) % 7) <= colBars[n].Date || sPeriod == "M" && d.Month == colBars[n].Date.Month && d.Year == colBars[n].Date.Year))
                {
                    Bar oBar = colBars[n];
                    colBars[n] = new Bar { Date = d, Open = oBar.Open, High = Math.Max(oBar.High, oDay.High), Low = Math.Min(oBar.Low, oDay.Low), Close = oDay.Close, Volume = oBar.Volume + oDay.Volume };
                }
                else colBars.Add(oDay);
            }
            return colBars;
        }

        /// <summary>The close of the last session before dDay.</summary>
        public static double PrevClose(string sSymbol, DateTime dDay)
        {
            List<Bar> colBars = Bars(sSymbol, "D", dDay.AddDays(-7), dDay.AddDays(-1).AddMinutes(CLOSE));
            return colBars[colBars.Count - 1].Close;
        }
    }
}
