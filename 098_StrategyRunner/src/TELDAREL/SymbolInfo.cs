/*
 * Identifies a tradable instrument by symbol, country, exchange and type, and gives it a key, text
 * and CSV forms and an ordering. Key and CompareTo both use symbol, country and type and leave
 * Exchange out. CompareTo ignores case while Key keeps it, so two symbols can compare equal yet
 * produce different keys.
 */
using System;

using System.Runtime.Serialization;

using ZenveLor;

namespace TELDAREL
{
    [DataContract]
    public class SymbolInfo : IComparable 
    {
        [DataMember]
        public string Symbol;
        [DataMember]
        public string Country;
        [DataMember]
        public string Exchange;
        [DataMember]
        public enuSymbolType Type;
        [DataMember]
        public string DataXML;

        public SymbolInfo(string symbol, string country, string exchange, enuSymbolType type)
        {
            try
            {
                Symbol = symbol;
                Country = country;
                Exchange = exchange;
                Type = type;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        public string Key
        {
            get
            {
            // Type is written as its integer value, e.g. ABC;US;1; Exchange is omitted.
            return Symbol + ";" + Country + ";" + (int)Type;
            }
        }

        public override string ToString()
        {
            try
            {
                return string.Format("Symbol={0},Country={1},Exchange={2},Type={3}",
                Symbol, Country, Exchange, Type);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        /// <summary>
        /// ToCSV()
        /// </summary>
        public string ToCSV(char separator)
        {
            try
            {
                // With a tab separator the fields are unquoted. With any other separator the three
                // text fields are quoted and the numeric type never is, e.g. ',' gives
                // "ABC","US","EX",1.
                string quote = (separator == '\t') ? string.Empty : "\""; //if separator is a tab, don't quote

                return string.Format("{1}{2}{1}{0}{1}{3}{1}{0}{1}{4}{1}{0}{5}", 
                    separator,
                    quote,
                    Symbol,
                    Country,
                    Exchange,
                    (int)Type);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        /// <summary>
        /// ToCSV()
        /// </summary>
        public string ToCSV() // default is a comma separator
        {
            try
            {
                return ToCSV(',');
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }


        /// <summary>
        /// CompareTo()
        /// </summary>
        public int CompareTo(object obj)
        {
            try
            {
                SymbolInfo symbolInfo = (SymbolInfo)obj;
                int cmp;

                // string.Compare with ignoreCase true compares using the current culture.
                cmp = string.Compare(Symbol, symbolInfo.Symbol, true); // ignore case
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = string.Compare(Country, symbolInfo.Country, true); // ignore case
                if (cmp != 0)
                {
                    return cmp;
                }
                // Type is compared by its underlying enum value.
                cmp = Type.CompareTo(symbolInfo.Type);
                if (cmp != 0)
                {
                    return cmp;
                }
                return 0;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return 0;
            }
        }

    }
}
