using System;
using System.Runtime.Serialization;

using ZenveLor;

namespace TELDAREL
{
    /// <summary>
    /// Symbol information required by API for actions using symbols
    /// </summary>
    [DataContract]
    public class SymbolInfo : IComparable
    {
        [DataMember]
        public String Symbol;
        [DataMember]
        public String Country;
        [DataMember]
        public String Exchange;
        [DataMember]
        public enuSymbolType Type;

        public SymbolInfo(String symbol, String country, String exchange, enuSymbolType type)
        {
            try
            {
                this.Symbol = symbol;
                this.Country = country;
                this.Exchange = exchange;
                this.Type = type;
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// Key so this symbol info can be used in a dictionary as a key uniquely
        /// </summary>
        public String Key
        {
            get
            {
                // Exchange is left out, so the same symbol, country and type on two exchanges give
                // the same key. The type is written as its number, for example "ABC;US;1".
                return Symbol + ";" + Country + ";" + (int)Type; 
            }
        }

        /// <summary>
        /// Converts the object to a representative string
        /// </summary>
        public override string ToString()
        {
            try
            {
                return String.Format("Symbol={0},Country={1},Exchange={2},Type={3}", this.Symbol, this.Country, this.Exchange, this.Type);
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        /// <summary>
        /// Formats the value as a delimited string for CSV file output
        /// </summary>
        /// <param name="separator"> the delimiter to be used to separate fields (use '\t' for tab delimited) </param>
        public String ToCSV(Char separator)
        {
            try
            {
                // Quotes wrap the text fields only when the separator is not a tab. The numeric
                // type is never quoted, and quotes inside values are not escaped.
                String strQuote = (separator == '\t') ? String.Empty : "\"";

                // The field order is symbol, country, exchange, type, for example
                // "ABC","US","NYSE",1 with a comma separator.
                return String.Format("{1}{2}{1}{0}{1}{3}{1}{0}{1}{4}{1}{0}{5}",
                    separator,
                    strQuote,
                    this.Symbol,
                    this.Country,
                    this.Exchange,
                    (int)this.Type);
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        /// <summary>
        /// Formats the value as a comma delimited string for CSV file output
        /// </summary>
        public String ToCSV()
        {
            try
            {
                return this.ToCSV(',');
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        #region IComparable Members

        /// <summary>
        /// Ordering ignores case on symbol and country, then uses the type. Exchange is not
        /// compared, which matches Key. A null or non-SymbolInfo argument throws; the catch logs it
        /// and returns 0, so it is reported as equal.
        /// </summary>
        public int CompareTo(object obj)
        {
            try
            {
                SymbolInfo other = (SymbolInfo)obj;
                Int32 cmpSymbol = String.Compare(this.Symbol, other.Symbol, true);
                if (cmpSymbol != 0)
                {
                    return cmpSymbol;
                }

                Int32 cmpCountry = String.Compare(this.Country, other.Country, true);
                if (cmpCountry != 0)
                {
                    return cmpCountry;
                }

                Int32 cmpType = this.Type.CompareTo(other.Type);
                if (cmpType != 0)
                {
                    return cmpType;
                }

                return 0;
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return 0;
            }
        }

        #endregion
    }
}
