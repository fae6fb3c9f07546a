// Stand-in for the TWS API's wire format (not the real one): the client stand-in (EClientSocket)
// and the TWS stand-in (stubs/TWS) exchange one message a line, its fields split by the
// unit-separator character. Both sides compile this file.
using System;
using System.Globalization;
using System.IO;
using System.Text;

namespace com.ib.client
{
    internal static class EMessage
    {
        internal const char SEP = '\u001f';

        /// <summary>Fields of a contract on the wire: conId, symbol, secType, expiry, strike, right,
        /// multiplier, exchange, primaryExch, currency, localSymbol, comboLegs.</summary>
        internal const int CONTRACT_FIELDS = 12;

        /// <summary>Fields of an order on the wire: action, totalQuantity, orderType, lmtPrice,
        /// auxPrice, tif, account, goodAfterTime, outsideRth, allOrNone, faGroup, faMethod,
        /// faPercentage, faProfile, clearingIntent, transmit.</summary>
        internal const int ORDER_FIELDS = 16;

        internal static string Text(object o)
        {
            if (o == null) return "";
            if (o is bool) return (bool)o ? "1" : "0";
            if (o is double) return ((double)o).ToString("R", CultureInfo.InvariantCulture);
            return Convert.ToString(o, CultureInfo.InvariantCulture).Replace('\r', ' ').Replace('\n', ' ').Replace(SEP, ' ');
        }

        internal static void Write(TextWriter w, params object[] fields)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < fields.Length; i++)
            {
                if (i > 0) sb.Append(SEP);
                if (fields[i] is string[])
                    sb.Append(string.Join(SEP.ToString(), (string[])fields[i]));
                else
                    sb.Append(Text(fields[i]));
            }
            lock (w) { w.Write(sb.Append('\n').ToString()); w.Flush(); }
        }

        internal static string[] Read(TextReader r)
        {
            string line = r.ReadLine();
            return line == null ? null : line.Split(SEP);
        }

        internal static string[] Slice(string[] f, int start, int count)
        {
            var a = new string[count];
            Array.Copy(f, start, a, 0, count);
            return a;
        }

        internal static int Int(string s) { int n; int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out n); return n; }
        internal static double Dbl(string s) { double d; double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out d); return d; }
        internal static bool Bool(string s) { return s == "1"; }
    }
}
