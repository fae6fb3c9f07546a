/*
 * Defines a date record of day, month and year with a fixed four-character ANSI string after them,
 * packed with no padding in sequential order so it can be marshalled to and from native memory.
 */
#define MULTI_SOCKETS

using System.Net.Sockets;
using System.Windows.Forms;
using System.Runtime.InteropServices;

using ZenveLor;
using VelnoMex;
using VTVendorUtils110;

using VTWeb110;

namespace NanexxTypes
{
    [StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
    public struct NEXX_NXXType_SmallDate
    {
        public byte Day;
        public byte Month;
        public ushort Year;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)]
        public string Alignment;

        public NEXX_NXXType_SmallDate(ushort nYear, byte nMonth, byte nDay)
        {
            Year = nYear;
            Month = nMonth;
            Day = nDay;
            Alignment = "";
        }
    }
}
