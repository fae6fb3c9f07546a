/*
 * Holds the order data types exchanged by the service, a login reply contract, a file CRC helper
 * and the protocol version constants. OrderInfo can be built for sending or rebuilt from a
 * database row, copied onto another instance, rendered as log text or CSV, and ordered three ways.
 * Those are all fields, a tolerant subset that truncates execution time to the minute and rounds
 * prices to four decimals, or the identity fields that also make up Key. Order adds a strategy
 * name to OrderInfo. Nearly every method catches its own exceptions, logs them through
 * modOTError.LogError and returns an empty string or 0 instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Runtime.Serialization;
using TELDAREL;
using ZenveLor;

namespace OmniVest
{
    #region OrderInfo
    /// <summary>
    /// Order record whose DataMember properties travel over WCF; Key, EntryOrder and the comparison
    /// methods derive values from those properties.
    /// </summary>
    [DataContract]
    public class OrderInfo : IComparable
    {
        /// <summary>
        /// Leaves every property at its default, which makes an instance usable as a blank target
        /// for CopyTo.
        /// </summary>
        public OrderInfo() { }

        // Constructor to use when sending an order over the wire.
        public OrderInfo(int strategyId, SymbolInfo symbol)
        {
            // Only Symbol and StrategyId are set; every other property keeps its default (0,
            // false, DateTime.MinValue, null PositionId, enum value 0) until the caller fills it.
            try
            {
                this.Symbol = symbol;
                this.StrategyId = strategyId;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }

        // Constructor to use when recovering an order from a db row.
        public OrderInfo(DataRow order)
        {
            // Each column is read with DataRowExtensions.Field<T>; a DBNull in a value-type column
            // or a column absent from the row throws, and the catch logs it, leaving properties
            // assigned before the failing column set and the rest at their defaults.
            try
            {

                // Byte columns are cast straight to the enum types here and below, so a stored
                // number with no matching member still becomes that enum value without error.
                this.Symbol = new SymbolInfo(order.Field<string>("Symbol"), order.Field<string>("Country"), "", (enuSymbolType) order.Field<byte>("Type"));
                this.StrategyId = order.Field<int>("StrategyId");
                // PositionId is a string, so a DBNull in this column gives null instead of
                // throwing.
                this.PositionId = order.Field<string>("PositionId");
                this.Index = order.Field<int>("OrderIndex");
                this.Date = order.Field<DateTime>("OrderDate");
                this.ExecutionDate = order.Field<DateTime>("ExecutionDate");
                this.ExecutionPrice = order.Field<decimal>("ExecutionPrice");
                this.StopPrice = order.Field<decimal>("StopPrice");
                this.LimitPrice = order.Field<decimal>("LimitPrice");
                this.Action = (IOrder.enuOrderAction)order.Field<byte>("OrderAction");
                this.Type = (IOrder.enuOrderType)order.Field<byte>("OrderType");
                this.Event = (IOrder.enuOrderEvent)order.Field<byte>("OrderEvent");
                this.TIF = (IOrder.enuTimeInForce)order.Field<byte>("TIF");
                this.FundingStyle = order.Field<byte>("FundingStyle");
                this.Action = (IOrder.enuOrderAction)order.Field<byte>("OrderAction");
                this.Quantity = order.Field<int>("Quantity");
                this.QuantityPerc = order.Field<double>("QuantityPerc");
                this.Equity = order.Field<decimal>("Equity");
                this.OpeningOrder = order.Field<bool>("OpeningOrder");
                // ClosingOrder is not read from the row; it is set as the opposite of
                // OpeningOrder, so a row-built order always has exactly one of the two flags true.
                this.ClosingOrder = !this.OpeningOrder;
                this.LastPrice = order.Field<decimal>("LastPrice");
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }

        /// <summary>
        /// Overwrites the target's order properties with this instance's values; AccountId and
        /// PortfolioId are not among them, so the target keeps its own.
        /// </summary>
        public void CopyTo(OrderInfo orderTo)
        {
            try
            {
                orderTo.StrategyId = this.StrategyId;
                orderTo.PositionId = this.PositionId;
                orderTo.Symbol = this.Symbol;
                orderTo.Index = this.Index;
                orderTo.Date = this.Date;
                orderTo.ExecutionDate = this.ExecutionDate;
                orderTo.ExecutionPrice = this.ExecutionPrice;
                orderTo.StopPrice = this.StopPrice;
                orderTo.LimitPrice = this.LimitPrice;
                orderTo.Action = this.Action;
                orderTo.Type = this.Type;
                orderTo.Event = this.Event;
                orderTo.TIF = this.TIF;
                orderTo.FundingStyle = this.FundingStyle;
                orderTo.Action = this.Action;
                orderTo.Quantity = this.Quantity;
                orderTo.QuantityPerc = this.QuantityPerc;
                orderTo.Equity = this.Equity;
                orderTo.OpeningOrder = this.OpeningOrder;
                orderTo.ClosingOrder = this.ClosingOrder;
                orderTo.LastPrice = this.LastPrice;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }

        /// <summary>
        /// Identity string of StrategyId, symbol key, order date to the second and index, e.g.
        /// StrategyId 12, Date 2 Jan 2013 09:30:00 and Index 3 give 12;&lt;symbol
        /// key&gt;;20130102093000;3. Milliseconds are dropped, so orders differing only below one
        /// second share a key. The getter has no catch, so a null Symbol throws to the caller.
        /// </summary>
        public string Key
        {
            get
            {
                return this.StrategyId.ToString("0") + ";" + this.Symbol.Key + ";" + this.Date.ToString("yyyyMMddHHmmss") + ";" + this.Index.ToString("0");
            }
        }

        #region Public Fields

        [DataMember]
        public SymbolInfo Symbol { get; set; }

        [DataMember]
        public string PositionId { get; set; }

        [DataMember]
        public int StrategyId { get; set; }

        [DataMember]
        public int AccountId { get; set; }

        [DataMember]
        public int PortfolioId { get; set; }

        [DataMember]
        public int Index { get; set; }

        /// <summary>
        /// Set independently of ClosingOrder by the wire constructor and by CopyTo; only the row
        /// constructor ties the two flags together.
        /// </summary>
        [DataMember]
        public bool OpeningOrder { get; set; }

        [DataMember]
        public bool ClosingOrder { get; set; }

        [DataMember]
        public DateTime Date { get; set; }

        [DataMember]
        public DateTime ExecutionDate { get; set; }

        [DataMember]
        public decimal ExecutionPrice { get; set; }

        [DataMember]
        public decimal LastPrice { get; set; }

        [DataMember]
        public decimal StopPrice { get; set; }

        [DataMember]
        public decimal LimitPrice { get; set; }

        [DataMember]
        public IOrder.enuOrderAction Action { get; set; }

        [DataMember]
        public IOrder.enuOrderType Type { get; set; }

        [DataMember]
        public IOrder.enuOrderEvent Event { get; set; }

        [DataMember]
        public IOrder.enuTimeInForce TIF { get; set; }

        [DataMember]
        public int Quantity { get; set; }

        [DataMember]
        public double QuantityPerc { get; set; }

        [DataMember]
        public byte FundingStyle { get; set; }

        [DataMember]
        public decimal Equity { get; set; }

        #endregion

        /// <summary>
        /// True only for the buy and sell-short actions, the two actions that enter a position;
        /// every other action gives false.
        /// </summary>
        public bool EntryOrder
        {
            get
            {
                return this.Action == IOrder.enuOrderAction.enuBuy || this.Action == IOrder.enuOrderAction.enuSellShort;
            }
        }

        #region Public Methods

        #region ShortDescription Methods

        /// <summary>
        /// Semicolon-joined StrategyId, symbol, Action and order Date; like the other description
        /// methods it logs and returns an empty string if formatting fails, for example on a null
        /// Symbol.
        /// </summary>
        public string VeryShortDescription()
        {
            string s;
            try
            {
                s = String.Format("{0};{1};{2};{3}", this.StrategyId, this.Symbol.Symbol.ToString(), this.Action, this.Date);
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                s = "";
            }
            return s;
        }

        public string ShortDescription()
        {
            string s;
            try
            {
                s = String.Format("StrategyId={0},Symbol={1},OrderDate={2},Action={3},ExecutionDate={4}", this.StrategyId, this.Symbol.Symbol.ToString(), this.Date, this.Action, this.ExecutionDate);
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                s = "";
            }
            return s;
        }

        /// <summary>
        /// Uses Symbol.ToString() rather than Symbol.Symbol, so the symbol part follows
        /// SymbolInfo's own text form; a null strategyName prints as empty.
        /// </summary>
        public string ShortDescription(string strategyName)
        {
            string s;
            try
            {
                s = String.Format("StrategyId={0},StrategyName={1},Symbol={2},OrderDate={3},Action={4},ExecutionDate={5}", this.StrategyId, strategyName, this.Symbol.ToString(), this.Date, this.Action, this.ExecutionDate);
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                s = "";
            }
            return s;
        }

        /// <summary>
        /// Lists every data member except AccountId, PortfolioId and ClosingOrder, in the same
        /// order as ToCSV; the symbol part carries no label and is whatever SymbolInfo.ToString
        /// returns.
        /// </summary>
        public override string ToString()
        {
            string s;
            try
            {
                s = String.Format("StrategyId={0},{1},Date={2},Index={3},PositionId={4},OpeningOrder={5},ExecutionDate={6},ExecutionPrice={7},LastPrice={8},StopPrice={9},LimitPrice={10},Action={11},Type={12},Event={13},TIF={14},Quantity={15},QuantityPerc={16},FundingStyle={17},Equity={18}",
                            this.StrategyId, this.Symbol.ToString(), this.Date, this.Index, this.PositionId, this.OpeningOrder, this.ExecutionDate, this.ExecutionPrice, this.LastPrice, this.StopPrice, this.LimitPrice, this.Action, this.Type, this.Event, this.TIF, this.Quantity, this.QuantityPerc, this.FundingStyle, this.Equity);
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                s = "";
            }
            return s;
        }

        public string ToCSV(char separator)
        {
            string s;
            try
            {
                // Only PositionId is wrapped in the text delimiter, and only when the separator is
                // not a tab, e.g. with ',' a line reads 7,<symbol columns>,<date>,0,"P1",True,...
                // ending in Equity; dates and numbers use the current culture's default
                // formatting.
                string textDelimiter = separator == '\t' ? string.Empty : "\"";
                 
                // Format slot 0 is the separator and slot 1 the text delimiter, so data starts at
                // {2}; Symbol.ToCSV(separator) may itself contribute several columns.
                s = String.Format("{2}{0}{3}{0}{4}{0}{5}{0}{1}{6}{1}{0}{7}{0}{8}{0}{9}{0}{10}{0}{11}{0}{12}{0}{13}{0}{14}{0}{15}{0}{16}{0}{17}{0}{18}{0}{19}{0}{20}",
                            separator, textDelimiter, this.StrategyId, this.Symbol.ToCSV(separator), this.Date, this.Index, this.PositionId, this.OpeningOrder, 
                            this.ExecutionDate, this.ExecutionPrice, this.LastPrice, this.StopPrice, this.LimitPrice, this.Action, this.Type, this.Event, this.TIF, 
                            this.Quantity, this.QuantityPerc, this.FundingStyle, this.Equity);
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                s = "";
            }
            return s;
        }

        /// <summary>
        /// Comma-separated form, so PositionId appears in double quotes.
        /// </summary>
        public string ToCSV()
        {
            try
            {
                return ToCSV(',');
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                return "";
            }
        }

        #endregion

        /// <summary>
        /// Compares two orders instances member fields.
        /// </summary>
        /// <param name="obj">Another instance of the OrderInfo class.</param>
        /// <returns>An integer to indicate if this instance precedes, follows or occurs in the same position as the other one.</returns>
        public int CompareTo(object obj)
        {
            try
            {
                // Sorts by Symbol, then StrategyId, Index, Date, then each remaining field down to
                // LastPrice, returning the first nonzero result; bools order false before true. A
                // null or non-OrderInfo argument throws inside the try, is logged, and the method
                // returns 0 as if equal.
                OrderInfo oTherOrder = (OrderInfo)obj;

                int result;

                result = this.Symbol.CompareTo(oTherOrder.Symbol);
                if (result != 0)
                    return result;

                result = this.StrategyId.CompareTo(oTherOrder.StrategyId);
                if (result != 0)
                    return result;

                result = this.Index.CompareTo(oTherOrder.Index);
                if (result != 0)
                    return result;

                result = this.Date.CompareTo(oTherOrder.Date);
                if (result != 0)
                    return result;

                result = this.ExecutionDate.CompareTo(oTherOrder.ExecutionDate);
                if (result != 0)
                    return result;

                result = this.ExecutionPrice.CompareTo(oTherOrder.ExecutionPrice);
                if (result != 0)
                    return result;

                result = this.StopPrice.CompareTo(oTherOrder.StopPrice);
                if (result != 0)
                    return result;

                result = this.LimitPrice.CompareTo(oTherOrder.LimitPrice);
                if (result != 0)
                    return result;

                result = this.Action.CompareTo(oTherOrder.Action);
                if (result != 0)
                    return result;

                result = this.Type.CompareTo(oTherOrder.Type);
                if (result != 0)
                    return result;

                result = this.Event.CompareTo(oTherOrder.Event);
                if (result != 0)
                    return result;

                result = this.TIF.CompareTo(oTherOrder.TIF);
                if (result != 0)
                    return result;

                result = this.FundingStyle.CompareTo(oTherOrder.FundingStyle);
                if (result != 0)
                    return result;

                result = this.Action.CompareTo(oTherOrder.Action);
                if (result != 0)
                    return result;

                result = this.Quantity.CompareTo(oTherOrder.Quantity);
                if (result != 0)
                    return result;

                result = this.QuantityPerc.CompareTo(oTherOrder.QuantityPerc);
                if (result != 0)
                    return result;

                result = this.Equity.CompareTo(oTherOrder.Equity);
                if (result != 0)
                    return result;

                result = this.OpeningOrder.CompareTo(oTherOrder.OpeningOrder);
                if (result != 0)
                    return result;

                result = this.ClosingOrder.CompareTo(oTherOrder.ClosingOrder);
                if (result != 0)
                    return result;

                result = this.LastPrice.CompareTo(oTherOrder.LastPrice);
                if (result != 0)
                    return result;
                
                return 0;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                return 0;
            }
        }

        public int CompareTo_BasicInfo(object obj)
        {
            // Looser match: execution dates compare only to the minute, prices only after rounding
            // to four decimals, and QuantityPerc, Equity, the opening and closing flags and
            // LastPrice are not compared at all.
            try
            {
                OrderInfo oTherOrder = (OrderInfo)obj;

                int result;

                result = this.Symbol.CompareTo(oTherOrder.Symbol);
                if (result != 0)
                    return result;

                result = this.StrategyId.CompareTo(oTherOrder.StrategyId);
                if (result != 0)
                    return result;

                result = this.Index.CompareTo(oTherOrder.Index);
                if (result != 0)
                    return result;

                result = this.Date.CompareTo(oTherOrder.Date);
                if (result != 0)
                    return result;

                // Both sides are truncated, e.g. 10:15:02 and 10:15:59 on the same day both become
                // 10:15:00 and compare equal, while 10:15:59 and 10:16:00 differ.
                result = this.RoundDateToMinute(this.ExecutionDate).CompareTo(this.RoundDateToMinute(oTherOrder.ExecutionDate));
                if (result != 0)
                    return result;

                // Math.Round on decimal uses banker's rounding, so 1.23455 becomes 1.2346 but
                // 1.23445 becomes 1.2344.
                result = Math.Round(this.ExecutionPrice, 4).CompareTo(Math.Round(oTherOrder.ExecutionPrice, 4));
                if (result != 0)
                    return result;

                result = Math.Round(this.StopPrice, 4).CompareTo(Math.Round(oTherOrder.StopPrice, 4));
                if (result != 0)
                    return result;

                result = Math.Round(this.LimitPrice, 4).CompareTo(Math.Round(oTherOrder.LimitPrice, 4));
                if (result != 0)
                    return result;

                result = this.Action.CompareTo(oTherOrder.Action);
                if (result != 0)
                    return result;

                result = this.Type.CompareTo(oTherOrder.Type);
                if (result != 0)
                    return result;

                result = this.Event.CompareTo(oTherOrder.Event);
                if (result != 0)
                    return result;

                result = this.TIF.CompareTo(oTherOrder.TIF);
                if (result != 0)
                    return result;

                result = this.FundingStyle.CompareTo(oTherOrder.FundingStyle);
                if (result != 0)
                    return result;

                result = this.Action.CompareTo(oTherOrder.Action);
                if (result != 0)
                    return result;

                result = this.Quantity.CompareTo(oTherOrder.Quantity);
                if (result != 0)
                    return result;

                return 0;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                return 0;
            }
        }

        public int CompareTo_Key(object obj)
        {
            // Compares the fields that build Key in Key's order: StrategyId, Symbol, Date, Index.
            // Unlike Key it uses full Date precision and SymbolInfo.CompareTo rather than the
            // symbol key text.
            try
            {
                OrderInfo oTherOrder = (OrderInfo)obj;

                int result;

                result = this.StrategyId.CompareTo(oTherOrder.StrategyId);
                if (result != 0)
                    return result;

                result = this.Symbol.CompareTo(oTherOrder.Symbol);
                if (result != 0)
                    return result;

                result = this.Date.CompareTo(oTherOrder.Date);
                if (result != 0)
                    return result;

                result = this.Index.CompareTo(oTherOrder.Index);
                if (result != 0)
                    return result;

                return 0;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                return 0;
            }
        }
        #endregion

        #region Private Methods
        private DateTime RoundDateToMinute(DateTime date)
        {
            // Truncates rather than rounds: seconds and fractions are dropped, so 10:15:59.9 gives
            // 10:15:00, and the result's Kind is Unspecified whatever the input's was.
            return new DateTime(date.Year, date.Month, date.Day, date.Hour, date.Minute, 0);
        }
        #endregion
    }
    #endregion

    #region Order
    /// <summary>
    /// OrderInfo plus a StrategyName string that travels as a data member and appears in this
    /// class's descriptions.
    /// </summary>
    [DataContract]
    public class Order : OrderInfo
    {
        #region Public Fields
        [DataMember]
        public string StrategyName;
        #endregion
        public Order(int strategyId, string strategyName, SymbolInfo symbol) : base(strategyId, symbol)
        {
            try
            {
                this.StrategyName = strategyName;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }

        /// <summary>
        /// The row is parsed first by the OrderInfo row constructor; StrategyName comes from the
        /// caller, not from the row.
        /// </summary>
        public Order(string strategyName, DataRow OrderRow) : base(OrderRow)
        {
            try
            {
                this.StrategyName = strategyName;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }

        #region Public Methods

        #region ShortDescription Methods

        /// <summary>
        /// Declared without override, so it hides OrderInfo.VeryShortDescription: a call through an
        /// OrderInfo reference prints the version without StrategyName.
        /// </summary>
        public string VeryShortDescription()
        {
            string s;
            try
            {
                s = String.Format("{0};{1};{2};{3};{4}", this.StrategyId, this.StrategyName, this.Symbol.Symbol.ToString(), this.Action, this.Date);
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                s = "";
            }
            return s;
        }

        /// <summary>
        /// Also hides the base method rather than overriding it; here Action is printed before
        /// OrderDate.
        /// </summary>
        public string ShortDescription()
        {
            string s;
            try
            {
                s = String.Format("StrategyId={0},StrategyName={1},Symbol={2},Action={3},OrderDate={4},ExecutionDate={5}", this.StrategyId, this.StrategyName, this.Symbol.Symbol.ToString(), this.Action, this.Date, this.ExecutionDate);
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                s = "";
            }
            return s;
        }

        #endregion
        #endregion
    }
    #endregion

    #region Login
    /// <summary>
    /// Login reply carrying server version, customer number, entitlement text, strategy lists and
    /// accounts; with no constructor, the lists are null unless the sender filled them.
    /// </summary>
    [DataContract]
    public class LoginResult : OmniVestResult
    {
        [DataMember]
        public string ServerVersion;

        [DataMember]
        public int CustNum;

        [DataMember]
        public string Entitlements;

        [DataMember]
        public List<StrategyInfo> StrategiesSubscribed;

        [DataMember]
        public List<StrategyInfo> StrategiesOwned;

        [DataMember]
        public List<AccountInfo> Accounts;

        [DataMember]
        public string Reserved;
    }
    #endregion
    
    #region Tools
    public class OmniVestUtils
    {
        /// <summary>
        /// Reads the file in 4096-byte blocks with shared read access and returns the CRC register
        /// as hex text. If the file cannot be opened, the error is logged and an empty string
        /// returned; an exception during table building or hashing instead returns that exception's
        /// message as the result, unlogged.
        /// </summary>
        public static string CalculateCRC32(string file)
        {
            try
            {
                using (System.IO.FileStream stream = new System.IO.FileStream(file, System.IO.FileMode.Open,
                    System.IO.FileAccess.Read, System.IO.FileShare.Read, 8192))
                {
                    // The register starts with its 32 low bits set and is held in a long; the
                    // masks in the hashing loop keep it within 32 bits.
                    long result = 0xffffffff; 
                    byte[] buffer = new byte[4096 + 1];
                    int readSize = 4096; 
                    // The first block is read before hashing starts; an empty file gives cnt 0,
                    // the loop never runs, and the initial register is returned as ffffffff.
                    int cnt = stream.Read(buffer, 0, readSize);
                    long[] crcTable = new long[256 + 1];
                    // Standard CRC-32 polynomial in bit-reversed form, matching the
                    // least-significant-bit-first shifts in the table builder.
                    uint polynomial = 0xedb88320;
                    long crc = 0,tempVar = 0;

                    try
                    {
                        crc = CreateCRC32Table(crcTable, polynomial, crc);
                        return CalculateCRCHashValue(stream, ref result, buffer, readSize, ref cnt, crcTable, ref tempVar);
                    }
                    catch (Exception e)
                    {
                        return e.Message;
                    }
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                return "";
            }
        }
        #region CRC32

        private static string CalculateCRCHashValue(System.IO.FileStream stream, ref long result, byte[] buffer, int readSize, ref int cnt, long[] crcTable, ref long tempVar)
        {
            // For each byte, the register's low byte XOR the data byte selects a table entry from
            // 0 to 255, the register shifts right by eight, and the entry is XORed in; the next
            // block is then read until Read returns 0.
            while (cnt > 0)
            {
                for (int i = 0; i <= cnt - 1; i++)
                {
                    tempVar = (long)((result & 0xff) ^ buffer[i]);
                    // Masking with 0xffffff00, dividing by 256 and masking with 0xffffff is a
                    // logical right shift by 8 on a 32-bit value, e.g. 0x12345678 becomes
                    // 0x123456.
                    result = (result & 0xffffff00) / 0x100 & 0xffffff;
                    result = result ^ crcTable[tempVar];
                }
                cnt = stream.Read(buffer, 0, readSize);
            }
            // The x2 format guarantees only two hex digits, so a register with leading zero digits
            // prints shorter than eight characters, e.g. 0x00000abc prints as abc.
            return string.Format("{0:x2}", result);
        }

        /// <summary>
        /// Builds the lookup table: each index is shifted right eight times, XORing in the
        /// polynomial whenever the bit shifted out is 1. Index 0 stays 0 because every step leaves
        /// it at 0. The returned value is the last entry computed, for index 255.
        /// </summary>
        private static long CreateCRC32Table(long[] crcTable, uint polynomial, long crc)
        {
            for (int i = 0; i <= 255; i++)
            {
                crc = i;
                for (int j = 8; j >= 1; j += -1)
                {
                    if ((crc & 1) == 1)
                    {
                        // Clearing bit 0, halving and masking to 31 bits is a logical right shift
                        // by one, e.g. 3 becomes 1 before the polynomial is XORed in.
                        crc = (crc & 0xfffffffe) / 0x2 & 0x7fffffff;
                        crc = crc ^ polynomial;
                    }
                    else
                    {
                        crc = (crc & 0xfffffffe) / 0x2 & 0x7fffffff;
                    }
                }
                crcTable[i] = crc;
            }
            return crc;
        }
        #endregion
    }
    #endregion

    #region Communication utilities

    /// <summary>
    /// Reports on the communication protocol used between the client and service. 
    /// The service uses this information to decide whether the client is compatible or can be upgraded
    /// </summary>
    public static class ProtocolInfo
    {
        /// <summary>
        /// System.Version compares component by component, so 2013.1.1 orders after 2012.1.2.
        /// </summary>
        public static Version Version1 = new Version(2012, 1, 1);
        public static Version Version2 = new Version(2012, 1, 2);
        public static Version Version3 = new Version(2013, 1, 1);
        public static Version Version4 = new Version(2013, 1, 2);

        /// <summary>
        /// Static field initializers run in textual order, so Version4 is already set when
        /// CurrentVersion takes it; placing this line above Version4 would leave CurrentVersion
        /// null.
        /// </summary>
        public static Version CurrentVersion = Version4;
    }
    #endregion
}
