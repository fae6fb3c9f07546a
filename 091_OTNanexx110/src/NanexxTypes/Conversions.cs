/*
 * Declares the numeric codes and marshalled record layouts for exchanging bar data with a native
 * feed: history error and sub-message codes, request flags, stream message codes, and the header,
 * composite and bar records. NEXX_BType_BarData bundles a header and a composite record with a raw
 * pointer, so the bars themselves are not copied by the marshaller.
 */
using System;
using System.Runtime.InteropServices;
using NanexxTypes;
using VelnoMex;
using ZenveLor;


/// <summary>
/// All values are negative except NEXX_BD_BARDATALIMITERROR. subMsgHistory repeats the same names
/// and values, so casting a value between the two enums keeps its name.
/// </summary>
public enum historyError : int
{
    NEXX_BD_SYMBOLERROR = -1,
    NEXX_BD_INVALIDDATESEQUENCE = -4,
    NEXX_BD_NOTIMESPECIFIED = -5,
    NEXX_BD_INVALIDSTARTTIME = -6,
    NEXX_BD_INVALIDSTOPTIME = -7,
    NEXX_BD_NOVALIDWEEKLYSTART = -8,
    NEXX_BD_NOVALIDMONTHLYSTART = -9,
    NEXX_BD_MEMORYALLOCATIONERROR = -10,
    NEXX_BD_BARDATALIMITERROR = 115
}
/// <summary>
/// Values are distinct powers of two, so they combine with |. For example, SPLITADJUST |
/// CARRYDATAONZERO gives 3. The header's RequestFlags field is UInt32, so the combined value needs
/// a cast to be stored there.
/// </summary>
public enum historyFlags : int
{
    NEXX_BARFLAG_SPLITADJUST = 1,
    NEXX_BARFLAG_CARRYDATAONZERO = 2,
    NEXX_BARFLAG_NODATAUNCOMPRESS = 4
    
}

/// <summary>
/// Codes are not contiguous: 1 to 5, then 28, then 50 to 61. Code that switches on them must allow
/// for the gaps rather than index an array by value.
/// </summary>
public enum subMsgStream : int
{
    NEXX_SS_STREAM_MMQUOTE = 1,
    NEXX_SS_STREAM_QUOTE = 2,
    NEXX_SS_STREAM_BBOQUOTE = 3,
    NEXX_SS_STREAM_TRADE = 4,
    NEXX_SS_STREAM_BBOFALLBACK = 5,
    NEXX_SS_SYMRESET = 28,
    NEXX_SS_INTERESTSET = 50,
    NEXX_SS_INTERESTDEL = 51,
    NEXX_SS_INTERESTSETERROR = 52,
    NEXX_SS_INTERESTDELERROR = 53,
    NEXX_SS_INTERESTSETLIMITERROR = 54,
    NEXX_SS_INTERESTSETINC = 55,
    NEXX_SS_INTERESTDELDEC = 56,
    NEXX_SS_SIMSYMLIMITERROR = 57,
    NEXX_SS_MEMERROR_SYMALLOC = 58,
    NEXX_SS_MEMERROR_SYMREALLOC = 59,
    NEXX_SS_MEMERROR_INSTACKREALLOC = 60,
    NEXX_SS_MEMERROR_OUTSTACKREALLOC = 61
    
}
public enum subMsgHistory : int
{
    // Messages for both one time history requests and bar data requests
    NEXX_BD_BARDATAINFO = 0x01,
    NEXX_BD_MINUTETICK = 0x02,
    /// <summary>
    /// The negative values here mirror historyError one for one.
    /// </summary>
    NEXX_BD_SYMBOLERROR = -1, 
    NEXX_BD_INVALIDDATESEQUENCE = -4,
    NEXX_BD_NOTIMESPECIFIED = -5,
    NEXX_BD_INVALIDSTARTTIME     = -6,
    NEXX_BD_INVALIDSTOPTIME   = -7,
    NEXX_BD_NOVALIDWEEKLYSTART   = -8,
    NEXX_BD_NOVALIDMONTHLYSTART  = -9,
    NEXX_BD_MEMORYALLOCATIONERROR = -10,
    NEXX_BD_BARDATALIMITERROR = 115
}
namespace NanexxTypes
{
    /// <summary>
    /// ByValTStr makes each string an inline fixed buffer whose SizeConst includes the terminating
    /// null. Description therefore holds at most 63 characters, and longer text is truncated when
    /// marshalled.
    /// </summary>
    public struct NEXX_BType_BarCompositeRecord
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
        public string Description;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 24)]
        public string CUSIP;
        public ushort Exchange;
        public double High52;
        public double Low52;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 6)]
        public string Alignment;
    }
}

    /// <summary>
    /// This global-namespace record adds PrevClose, PrevDate and SysDateTime between Low52 and
    /// Alignment, which moves Alignment's offset. Code in the global namespace that names this type
    /// gets this version, because the enclosing namespace takes precedence over the one imported
    /// with using.
    /// </summary>
    public struct NEXX_BType_BarCompositeRecord
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
        public string Description;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 24)]
        public string CUSIP;
        public ushort Exchange;
        public double High52;
        public double Low52;
        public double PrevClose;
        public NEXX_NXXType_SmallDate PrevDate;
        public NEXX_NXXType_LargeDate SysDateTime;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 6)]
        public string Alignment;
    }

    /// <summary>
    /// Structs default to sequential layout, so the field order here is the native layout.
    /// Reordering fields, or changing tickVolume from 32 to 64 bits, would misread every bar.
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
        public Int64 Volume;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2)]
        public string Alignment;
    }
    /// <summary>
    /// Symbol holds at most 31 characters and MinutePeriod at most 4. Start and stop are each split
    /// into a date plus separate hour and minute bytes.
    /// </summary>
    public struct NEXX_BType_BarDataHeader
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string Symbol;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)]
        public string MinutePeriod;
        public UInt32 RequestFlags;
        public UInt32 NumBarsRequested;
        public NEXX_NXXType_SmallDate StartDate;
        public NEXX_NXXType_SmallDate StopDate;
        public byte StartHour;
        public byte StartMin;
        public byte StopHour;
        public byte StopMin;
        public UInt32 NumBars;
        public byte LastHour;
        public byte LastMin;
        public Int32 UserData1;
        public byte DocID;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)]
        public string Alignment;  // 4 places for word allign

    }
    /// <summary>
    /// CompInfo resolves to the global composite record. Data is only an address, so whatever it
    /// points at must be read from unmanaged memory separately.
    /// </summary>
    public struct NEXX_BType_BarData
    {
        public NEXX_BType_BarDataHeader Header;
        public NEXX_BType_BarCompositeRecord CompInfo;
        public System.IntPtr Data;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)]
        public string Alignment;
    }
