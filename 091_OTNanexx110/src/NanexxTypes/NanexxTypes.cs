/*
 * Declares managed copies of native structures, a native callback signature and the enumerations
 * stored in their fields, so that data can be marshalled across a native boundary. C# structs use
 * sequential layout by default, so field order and field types fix every offset: reordering,
 * inserting or widening a field changes what Marshal.PtrToStructure reads. The callback hands over
 * an untyped pointer, and the handler has to choose which struct to read from it.
 */
namespace NanexxTypes
{
	using System;
	using System.Runtime.InteropServices;
	
	public struct NEXX_BType_BarData
	{
		/// <summary>
		/// Header and CompInfo are embedded by value, so their whole marshalled size lies inline
		/// before Data.
		/// </summary>
		public NEXX_BType_BarDataHeader Header;

		public NEXX_BType_BarCompositeRecord CompInfo;

		/// <summary>
		/// Only the address is marshalled here, not the memory it points to. Anything behind it
		/// must be read separately through Marshal.
		/// </summary>
		public System.IntPtr Data;

		/// <summary>
		/// ByValTStr with SizeConst=4 reserves four inline characters. Removing this field changes
		/// Marshal.SizeOf for the struct and every offset that follows it.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=4)]
		public string Alignment;
	}
	
	public struct NEXX_BType_BarDataHeader
	{
		/// <summary>
		/// ByValTStr keeps one of the 32 slots for a terminating null, so at most 31 characters
		/// survive marshalling to native code.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=32)]
		public string Symbol;
		
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=5)]
		public string MinutePeriod;
		
		public uint RequestFlags;
		
		public uint NumBarsRequested;
		
		public NEXX_NXXType_SmallDate StartDate;
		
		public NEXX_NXXType_SmallDate StopDate;
		
		public byte StartHour;
		
		public byte StartMin;
		
		public byte StopHour;
		
		public byte StopMin;
		
		public uint NumBars;
		
		public byte LastHour;
		
		public byte LastMin;
		
		public int UserData1;
		
		public byte DocID;
		
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=4)]
		public string Alignment;
	}
	
	/// <summary>
	/// The string Alignment field makes this struct non-blittable, so every read through the
	/// marshaller converts that field.
	/// </summary>
	public struct NEXX_BType_BarRecord
	{
		public NEXX_NXXType_SmallDate Date;
		
		public byte Hour;
		
		public byte Min;
		
		public double Open;
		
		public double High;
		
		public double Low;
		
		public double Close;
		
		public int tickVolume;
		
		public long Volume;
		
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=2)]
		public string Alignment;
	}

    /// <summary>
    /// Same fields as NEXX_BType_BarRecord, but the date is NEXX_NXXType_SmallDateUnmanaged and
    /// padding is a short instead of a string. With only primitive fields, the struct is blittable
    /// and can be read without string conversion.
    /// </summary>
    public struct NEXX_BType_BarRecordUnmanaged
    {
        public NEXX_NXXType_SmallDateUnmanaged Date;

        public byte Hour;

        public byte Min;

        public double Open;

        public double High;

        public double Low;

        public double Close;

        public int tickVolume;

        public long Volume;
        
        public short Alignment;
    }
    
    public struct NEXX_NXXType_LargeDate
	{
		public byte Day;
		
		public byte Month;
		
		public ushort Year;
		
		public byte DayOfWeek;
		
		public byte IsHoliday;
		
		public byte Hour;
		
		public byte Min;
		
		public byte Sec;
		
		public ushort Milli;
		
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=5)]
		public string Alignment;
	}

    /// <summary>
    /// Day, Month and Year take four bytes. The uint Alignment brings the struct to eight bytes.
    /// </summary>
    public struct NEXX_NXXType_SmallDateUnmanaged
    {
        public byte Day;
        
        public byte Month;
        
        public ushort Year;

        public uint Alignment;
    }

    /// <summary>
    /// Every field is a primitive integer, so the struct is blittable. Reserved1 through Reserved3
    /// still count toward its size.
    /// </summary>
    public struct NEXX_NXXType_LimitStats
	{
		public uint LimitsFlag;
		
		public ushort CompositeRequests;
		
		public ushort OptionChainRequests;
		
		public ushort MontageRequests;
		
		public ushort Level2Requests;
		
		public ushort BarDataRequests;
		
		public ushort TotalViewRequests;
		
		public uint RTSimInterests;
		
		public uint RTInterests;
		
		public ushort Reserved1;
		
		public ushort Reserved2;
		
		public uint Reserved3;
	}
	
	public struct NEXX_SType_BBOQuote
	{
		public NEXX_SType_SymTimeStruct Header;
		
		public double Bid;
		
		public double Ask;
		
		public int Bidsize;
		
		public int Asksize;
		
		public byte Refresh;
		
		public byte BidCondition;
		
		public byte AskCondition;
		
		public ushort BBOBidExg;
		
		public ushort BBOAskExg;
		
        /// <summary>
        /// qteQuoteFlags is declared as byte, so this field takes one byte, like the byte fields
        /// before it.
        /// </summary>
        public qteQuoteFlags BBOFlags;
	}
	
	public struct NEXX_SType_Quote
	{
		public NEXX_SType_SymTimeStruct Header;
		
		public double Bid;
		
		public double Ask;
		
		public int Bidsize;
		
		public int Asksize;
		
		public byte Refresh;
		
		public byte QuoteCondition;
		
		public byte NasdaqBidTick;
		
		public byte BBOFlags;
		
        public qteQuoteFlags QuoteFlags;

		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=3)]
		public string Alignment;
	}
	
	/// <summary>
	/// Sequential layout puts ReportingExg at offset 0, Hour at 2, Min at 3, Sec at 4, one pad byte
	/// at 5, MSec at 6 and Alignment at 8. The size is then rounded to 10.
	/// </summary>
	public struct NEXX_SType_SymTimeStruct
	{
		public ushort ReportingExg;
		
		public byte Hour;
		
		public byte Min;
		
		public byte Sec;
		
		public ushort MSec;
		
		public byte Alignment;
	}
	
	/// <summary>
	/// PriceFlags, TradeCondition, ConditionFlags and VolumeType all have byte underlying types, so
	/// each takes one byte. Changing an enum's underlying type would shift ExgSequence and every
	/// later field.
	/// </summary>
	public struct NEXX_SType_Trade
	{
		public NEXX_SType_SymTimeStruct Header;
		
		public double Price;

        public priceFlags PriceFlags;
        
		public enuTradeCondition TradeCondition;
		
        public conditionFlags ConditionFlags;

        public volumeType VolumeType;

        public byte BATECode;
		
		public uint ExgSequence;
		
		public uint Size;
		
		public ulong TotalVolume;
		
		public double Tick;
		
		public uint TickVolume;
		
		public double Last;
		
		public double Netchange;
		
		[MarshalAs(UnmanagedType.ByValTStr, SizeConst=7)]
		public string Alignment;
	}

    /// <summary>
    /// Cdecl must match the native caller's convention. A reference to the delegate instance must
    /// stay alive for as long as native code may call it, or the garbage collector can reclaim it.
    /// sSymbols is marshalled from a null-terminated ANSI string.
    /// </summary>
    [UnmanagedFunctionPointerAttribute(CallingConvention.Cdecl)]
    public delegate int NanexxCallback([System.Runtime.InteropServices.In()] mainMsg nMainMsg, [System.Runtime.InteropServices.In()] int nSubMsg, [System.Runtime.InteropServices.In()] uint nSymbolId, [System.Runtime.InteropServices.In()] [MarshalAs(UnmanagedType.LPStr)] string sSymbols, [System.Runtime.InteropServices.In()] int nSymCount, [System.Runtime.InteropServices.In()] System.IntPtr pData, byte bDocId);

	/// <summary>
	/// The values are distinct bits and can be combined with OR: NOHIGH|NOLOW is 6.
	/// </summary>
	public enum conditionFlags : byte
	{

        NEXX_TFLAG_NOLAST = ((byte)(1)),

        NEXX_TFLAG_NOHIGH = ((byte)(2)),

        NEXX_TFLAG_NOLOW = ((byte)(4)),
    }

    public enum enuExchangeSubset
	{
        enuEMini = 1,

		enuAll = 255,
	}
	
	/// <summary>
	/// Values run 1 through 65 without gaps, then jump to 201–203. A range check on 1..65 alone
	/// would therefore reject the last three.
	/// </summary>
	public enum enuExchanges
	{
		enuInvalid = 0,
		
		enuNASD = 1,
		
		enuNADF = 2,
		
		enuNYSE = 3,
		
		enuAMEX = 4,
		
		enuCBOE = 5,
		
		enuISE = 6,
		
		enuPAC = 7,
		
		enuCINC = 8,
		
		enuPHILY = 9,
		
		enuOPRA = 10,
		
		enuBOX = 11,
		
		enuNMS = 12,
		
		enuNSC = 13,
		
		enuNBB = 14,
		
		enuNOTC = 15,
		
		enuNAQ = 16,
		
		enuCSE = 17,
		
		enuTSE = 18,
		
		enuCVE = 19,
		
		enuCME = 20,
		
		enuNYBOT = 21,
		
		enuNYTA = 22,
		
		enuCOMEX = 23,
		
		enuCBOT = 24,
		
		enuNYME = 25,
		
		enuKCBOT = 26,
		
		enuMGE = 27,
		
		enuWCE = 28,
		
		enuOCE = 29,
		
		enuDJI = 30,
		
		enuNANX = 31,
		
		enuSIME = 32,
		
		enuLSE = 33,
		
		enuEUREX = 34,
		
		enuENEXT = 35,
		
		enuDTN = 36,
		
		enuLMEM = 37,
		
		enuLMET = 38,
		
		enuIPE = 39,
		
		enuMTE = 40,
		
		enuWSE = 41,
		
		enuBRUT = 42,
		
		enuMACE = 43,
		
		enuNYMEX = 44,
		
		enuBARC = 45,
		
		enuTULLT = 46,
		
		enuCQT = 47,
		
		enuHSEUS = 48,
		
		enuEURUS = 49,
		
		enuEUREU = 50,
		
		enuEUROC = 51,
		
		enuEUROI = 52,
		
		enuEUROR = 53,
		
		enuCBOEF = 54,
		
		enuPBT = 55,
		
		enuWTBE = 56,
		
		enuNQNX = 57,
		
		enuBTRF = 58,
		
		enuNTRF = 59,
		
		enuBATS = 60,
		
		enuNYLF = 61,
		
		enuPINK = 62,
		
		enuBATY = 63,
		
		enuEDGE = 64,
		
		enuEDGX = 65,
		
		enuCME_EMini = 201,
		
		enuCBOT_EMini = 202,
		
		enuNYMEX_EMini = 203,
	}
	
	public enum enuTradeCondition : byte
	{
		enuRegular = 0,
		
		enuFormT = 1,
	}
	
	public enum errorCodeInit
	{
		
		NEXX_NXX_NOERROR = 0,
		
		NEXX_SOCKETERROR = 1,
		
		NEXX_MEMORYERROR = 2,
	}
	
    /// <summary>
    /// Each member is a single bit, so several can be OR-ed into one byte. For example,
    /// LEVEL1TRADES|LEVEL1QUOTES is 3.
    /// </summary>
    public enum listenFlag : byte
	{

        FWXR_RTLISTEN_LEVEL1TRADES = ((byte)(1)),

        FWXR_RTLISTEN_LEVEL1QUOTES = ((byte)(2)),

        FWXR_RTLISTEN_LEVEL1BBOQUOTES = ((byte)(4)),

        FWXR_RTLISTEN_LEVEL2QUOTES = ((byte)(8)),

        FWXR_RTLISTEN_BBOFALLBACK = ((byte)(16)),
    }

    public enum mainMsg
	{
		NEXX_NXX_STREAM = 1,
		
		NEXX_NXX_SNAPSHOT = 2,
		
        NEXX_NXX_ADMIN = 3,
		
        NEXX_NXX_HEARTBEAT = 4,
		
        NEXX_NXX_TTSTREAM = 5,
		
        NEXX_NXX_BARDATA = 6,
	}
	
	/// <summary>
	/// INTERESTERROR has the same value, 17, as subMsgAdmin.NEXX_NXX_INTERESTERROR, so the two
	/// compare equal after casting to int.
	/// </summary>
	public enum nanexxStatus
	{
		
		NEXX_NXX_NOERROR = 0,
		
		NEXX_NXX_INTERESTERROR = 17,
	}
	
    /// <summary>
    /// The seven members use bits 1 through 64, and bit 128 is unassigned. SETLAST|SETHIGH|SETLOW
    /// gives 7.
    /// </summary>
    public enum priceFlags : byte
	{

        NEXX_PFLAG_SETLAST = ((byte)(1)),

        NEXX_PFLAG_SETHIGH = ((byte)(2)),

        NEXX_PFLAG_SETLOW = ((byte)(4)),

        NEXX_PFLAG_SETOPEN = ((byte)(8)),

        NEXX_PFLAG_EXGINSERT = ((byte)(16)),

        NEXX_PFLAG_EXGCANCEL = ((byte)(32)),

        NEXX_PFLAG_SETTLEMENT = ((byte)(64)),
    }

    /// <summary>
    /// BOTHSIDES (3) equals BIDSIDEONLY|ASKSIDEONLY, so each side can be tested with a bitwise AND
    /// even though the enum has no Flags attribute.
    /// </summary>
    public enum qteQuoteFlags : byte
	{
		
		NEXX_SSQUOTE_NOBIDASK = 0,
		
        NEXX_SSQUOTE_BIDSIDEONLY = 1,

        NEXX_SSQUOTE_ASKSIDEONLY = 2,

        NEXX_SSQUOTE_BOTHSIDES = 3,
	}
	
	public enum qteRefresh : byte
	{
		
		NxQTE_REFRESH_SOURCE = 1,
		
		NxQTE_REFRESH_MISMATCH = 2,
		
		NxQTE_REFRESH_SYNCHRONIZE = 3,
	}
	
	public enum subMsgAdmin
	{
		
		NEXX_NXX_READY = 1,
		
		NEXX_NXX_DISCONNECT = 2,
		
		NEXX_NXX_BADLOGIN = 3,
		
		NEXX_NXX_BADUSER = 4,
		
		NEXX_NXX_DUPUSERNOTALLOWED = 5,
		
		NEXX_NXX_BADPRODUCTID = 6,
		
		NEXX_NXX_ACCOUNTEXPIRED = 7,
		
		NEXX_NXX_NOCONNECTION = 8,
		
		NEXX_NXX_CONNECTIONLOST = 9,
		
		NEXX_NXX_NOPERMISSION = 10,
		
		NEXX_NXX_CONNECTIONESTABLISH = 11,
		
		NEXX_NXX_CONNECTIONERROR = 12,
		
		NEXX_NXX_FORMATERROR = 13,
		
		NEXX_NXX_CRCERROR = 14,
		
		NEXX_NXX_DATALENERROR = 15,
		
		NEXX_NXX_DROPPACKETERROR = 16,
		
		NEXX_NXX_INTERESTERROR = 17,
		
		NEXX_NXX_DROPREQUESTOUTERROR = 18,
		
		NEXX_NXX_DROPREQUESTINERROR = 19,
		
		NEXX_NXX_SLAVERETRYCONNECTION = 20,
		
		NEXX_NXX_SLAVERECONNECT = 21,
		
		NEXX_NXX_SLAVEMEMORYFAIL = 22,
		
		NEXX_NXX_SERVERFULL = 23,
		
		NEXX_NXX_STACKFULL = 24,
		
		NEXX_NXX_INITSPIN = 25,
		
		NEXX_NXX_CORESTART = 26,
		
		NEXX_NXX_CORESTOP = 27,
		
		NEXX_NXX_MIDNIGHTROLL = 28,
	}
	
	/// <summary>
	/// These values are sequential codes, not bits, and must be compared for equality rather than
	/// combined.
	/// </summary>
	public enum volumeType : byte
	{
		
		NEXX_VTYPE_INCRVOL = 0,
		
		NEXX_VTYPE_NONINCRVOL = 1,
		
		NEXX_VTYPE_TOTALVOL = 2,
		
		NEXX_VTYPE_TOTALVOLx100 = 3,
	}
}
