/*
 * Enumerations used by the service types. enuFieldId names the market-data fields carried in
 * DataFieldUpdate, and enuScanDataType lists data types, with Unknown as its fallback.
 */
using System;

namespace TELDAREL
{
    /// <summary>
    /// Backed by short, so every value must fit in 16 bits. The numbers have gaps, so code must not
    /// assume every value in a range is defined.
    /// </summary>
    public enum enuFieldId : short
    {
        enuAsk = 1,
        enuBid = 4,
        enuChange = 15,
        enuChangePct = 16,
        enuClose = 17,
        enuHigh = 34,
        enuLast = 35,
        enuLow = 36,
        enuName = 42,
        enuOpen = 46,
        enuPrevClose = 75,
        enuSymbol = 97,
        enuTradeTime = 98,
        enuVolume = 99,
        /// <summary>
        /// From 100 to 123 the pattern fields come in groups of four: name, direction, strength and
        /// date. One group is defined for each timeframe, in the order 1M, 5M, 15M, 30M, 60M and
        /// Daily.
        /// </summary>
        enuPatName1M = 100,
        enuPatDir1M = 101,
        enuPatStr1M = 102,
        enuPatDate1M = 103,
        enuPatName5M = 104,
        enuPatDir5M = 105,
        enuPatStr5M = 106,
        enuPatDate5M = 107,
        enuPatName15M = 108,
        enuPatDir15M = 109,
        enuPatStr15M = 110,
        enuPatDate15M = 111,
        enuPatName30M = 112,
        enuPatDir30M = 113,
        enuPatStr30M = 114,
        enuPatDate30M = 115,
        enuPatName60M = 116,
        enuPatDir60M = 117,
        enuPatStr60M = 118,
        enuPatDate60M = 119,
        enuPatNameDaily = 120,
        enuPatDirDaily = 121,
        enuPatStrDaily = 122,
        enuPatDateDaily = 123,
        enuTodayChangePct = 124,
    }

    public enum enuScanDataType
    {
        /// <summary>
        /// Unknown is -1 and the known types start at 1, so default(enuScanDataType) is 0, which
        /// matches no member.
        /// </summary>
        Unknown = -1,
        /// <summary>
        /// 1
        /// </summary>
        Bit = 1,
        /// <summary>
        /// 8 Bits
        /// </summary>
        Byte = 2,
        /// <summary>
        /// 8 Bits
        /// </summary>
        Boolean = 3,
        /// <summary>
        /// 16 Bits
        /// </summary>
        Int16 = 4,
        /// <summary>
        /// 32 Bits
        /// </summary>
        Int32 = 5,
        /// <summary>
        /// 64 Bit
        /// </summary>
        Int64 = 6,
        Float = 7,
        Double = 8,
        Decimal = 9,
        String = 10,
        DateTime = 11
    }
}
