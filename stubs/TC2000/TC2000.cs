// Stand-in for the TC2000 charting program's COM servers, which CLSTC2000 creates by ProgID
// (TC2000Dev.cTC2000: stocks and indexes, TC2000DevFunds.cTC2000: mutual funds) and calls late
// bound. TC2000 is an outside program with its own price database, which this machine doesn't
// have: the stand-in answers as a running TC2000 that holds no chart lists, knows no symbol and has
// no prices. Its arrays are 1-based as the program's (the upper bound is the count), so an empty
// one has the single unused slot 0. Only the members CLSTC2000Wrapper calls.
using System;

namespace TC2000Dev
{
    public class cTC2000
    {
        public bool TCEnabled { get { return true; } }

        public void GetAllChartLists(ref object aChartListNames, ref object aListType)
        {
            aChartListNames = new string[1];
            aListType = new int[1];
        }

        public int WordenNumFromSymbol(string sSymbol) { return 0; }

        public bool StockIsActive(int lWordenNum) { return false; }

        public string CompanyName(int lWordenNum) { return ""; }

        public int Exchange(int lWordenNum) { return 0; }

        public int Category(int lWordenNum) { return 0; }

        public void GetPrices(int lWordenNumber, ref object afOpen, ref object afHigh, ref object afLow, ref object afClose,
                              ref object alVolume, ref object alDate, int lNumRec)
        {
            afOpen = new float[1]; afHigh = new float[1]; afLow = new float[1]; afClose = new float[1];
            alVolume = new int[1]; alDate = new int[1];
        }

        public void GetSymbolsForChartListEX(int lListIndex, ref object aSymbols, ref object aWordenNumbers, ref object aNames,
                                             ref object aStartDates, ref object sEndDate)
        {
            aSymbols = new string[1]; aWordenNumbers = new int[1]; aNames = new string[1]; aStartDates = new int[1];
            sEndDate = "";
        }
    }
}

namespace TC2000DevFunds
{
    public class cTC2000 : TC2000Dev.cTC2000
    {
    }
}
