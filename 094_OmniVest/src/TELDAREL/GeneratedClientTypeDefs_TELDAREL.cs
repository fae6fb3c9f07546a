/*
 * Defines numeric codes for market data fields and for scan value types. Each member's value is
 * set explicitly, so renumbering one changes the integer it converts to and from.
 */
namespace TELDAREL {
    
    /// <summary>
    /// Backed by short, with sparse values, so casting an arbitrary short can yield a value with no
    /// named member.
    /// </summary>
    public enum enuFieldId : short {
        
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
        /// Codes 100 to 123 come in groups of four (name, direction, strength, date), one group for
        /// each of six timeframes from one minute to daily.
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
    
    /// <summary>
    /// Unknown is -1 and the named types run from 1 to 11, so 0, the default of an unset field,
    /// matches no member.
    /// </summary>
    public enum enuScanDataType : int {
        
        Unknown = -1,
        
        Bit = 1,
        
        Byte = 2,
        
        Boolean = 3,
        
        Int16 = 4,
        
        Int32 = 5,
        
        Int64 = 6,
        
        Float = 7,
        
        Double = 8,
        
        Decimal = 9,
        
        String = 10,
        
        DateTime = 11,
    }
}
