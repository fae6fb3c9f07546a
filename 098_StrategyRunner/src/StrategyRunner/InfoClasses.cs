/*
 * Data-contract types that carry strategy positions, signals, account data and service results
 * between the runner and its callers. Position extends PositionInfo with a strategy name and a
 * trade-plan name. PublisherPosition is a standalone flat record, filled from a DataRow or a
 * constructor, and CopyTo copies it into any PositionInfo. PublisherPosition and SignalInfo build
 * string keys and order themselves field by field with Symbol first, so lists of them can be
 * sorted or matched. Most methods catch their own exceptions, log them through modOTError.LogError
 * and return an empty string, false or 0 instead of throwing.
 */
using System;
using System.Collections.Generic;

using System.Runtime.Serialization;
using System.Data;

using TELDAREL;
using ZenveLor;

namespace StrategyRunner
{
    /// <summary>
    /// Adds a strategy name and a trade-plan name to the fields held by PositionInfo. Each of its
    /// two constructors forwards to a matching base constructor: one takes an id and a symbol, the
    /// other a data row.
    /// </summary>
    [DataContract]
    public class Position : PositionInfo
    {
        [DataMember]
        public string StrategyName;
        [DataMember]
        public string TradePlanName;

        /// <summary>
        /// Passes strategyId and symbol to the base class and keeps both names as given.
        /// </summary>
        public Position(
            int strategyId, 
            string strategyName,
            string tradePlanName, 
            SymbolInfo symbol) : base(strategyId, symbol)
        {
            try
            {
                StrategyName = strategyName;
                TradePlanName = tradePlanName;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// Builds the position from a database row through the base class and sets only
        /// StrategyName. TradePlanName is declared in this class, so it stays null until a caller
        /// assigns it.
        /// </summary>
        public Position(string strategyName, DataRow positionRow, bool systems)
            : base(positionRow, systems)
        {
            try
            {
                StrategyName = strategyName;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// VeryShortDescription()
        /// </summary> 
        public string VeryShortDescription()
        {
            try
            {
                // Produces five semicolon-separated fields, e.g. 7;Trend;ABC;<entry date>;100.
                // EntryDate is formatted with the current culture and is not converted to local
                // time, unlike the PublisherPosition version. A null Symbol throws; the exception
                // is logged and the result is an empty string.
                return string.Format("{0};{1};{2};{3};{4}",
                    StrategyId,
                    StrategyName,
                    Symbol.Symbol.ToString(),
                    EntryDate,
                    Quantity);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        public string ShortDescription()
        {
            try
            {
                // Always includes ExitDate and the full Quantity, unlike the PublisherPosition
                // version, which picks its format by CloseableQuantity.
                return string.Format("StrategyId={0},StrategyName={1},Symbol={2},EntryDate={3},ExitDate{4},Quantity={5}",
                    StrategyId,
                    StrategyName,
                    Symbol.Symbol.ToString(),
                    EntryDate,
                    ExitDate,
                    Quantity);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

    }

    /// <summary>
    /// PublisherPosition is a flat copy of a position for publishing; its CompareTo accepts a
    /// PositionInfo or another PublisherPosition, which is first copied into a Position.
    /// </summary>
    [DataContract]
    public class PublisherPosition : IComparable
    {
        [DataMember]
        public SymbolInfo Symbol { get; set; }

        /// <summary>
        /// The id-based constructor sets this to an empty string; SetFromDataRow reads it from the
        /// Id column.
        /// </summary>
        [DataMember]
        public string Id { get; set; }
        /// <summary>
        /// Has no DataMember attribute, so the data-contract serializer does not transmit it. It is
        /// read from the row only when systems is true, and CopyTo passes it on.
        /// </summary>
        public bool ManualPosition { get; set; }

        [DataMember]
        public int StrategyId { get; set; }
        [DataMember]
        public string TradePlanName;
        [DataMember]
        public string StrategyName;
        /// <summary>
        /// SetFromDataRow does not read this, so it keeps its default of 0 unless a caller sets it;
        /// CopyTo still copies it.
        /// </summary>
        [DataMember]
        public int PortfolioId { get; set; }

        [DataMember]
        public DateTime EntryDate{ get; set; }
        [DataMember]
        public decimal EntryPrice { get; set; }
        [DataMember]
        public DateTime ExitDate{ get; set; }
        [DataMember]
        public decimal ExitPrice { get; set; }

        [DataMember]
        public int Quantity { get; set; }
        [DataMember]
        public double QuantityPerc { get; set; }
        [DataMember]
        public int CloseableQuantity { get; set; }
        [DataMember]
        public double CloseableQuantityPerc { get; set; }

        /// <summary>
        /// Not read by SetFromDataRow, so it stays 0 unless set directly; CopyTo copies it anyway.
        /// </summary>
        [DataMember]
        public decimal LastExecutionPrice { get; set; }
        [DataMember]
        public decimal LastPrice { get; set; }

        [DataMember]
        public decimal CurrentPL { get; set; }
        [DataMember]
        public double CurrentPLPerc { get; set; }
        [DataMember]
        public decimal RealizedPL { get; set; }
        [DataMember]
        public double RealizedPLPerc { get; set; }

        [DataMember]
        public decimal Equity { get; set; }
        [DataMember]
        public byte FundingStyle { get; set; }

        /// <summary>
        /// PublisherPosition()
        /// Constructor
        /// </summary>
        public PublisherPosition(int strategyId, string strategyName, string tradePlanName, SymbolInfo symbol)
        {
            // Sets only symbol, strategy, names and an empty Id. Numeric fields stay 0 and dates
            // stay DateTime.MinValue until the caller fills them.
            try
            {
                Symbol = symbol;
                StrategyId = strategyId;
                Id = string.Empty;
                StrategyName = strategyName;
                TradePlanName = tradePlanName;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// PublisherPosition()
        /// Constructor
        /// </summary>
        public PublisherPosition(DataRow positionRow, bool systems)
        {
            // Delegates to SetFromDataRow, which logs its own failures. A bad row therefore yields
            // a partly filled object rather than an exception.
            try
            {
                SetFromDataRow(positionRow, systems);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// SetFromDataRow()
        /// </summary>
        public void SetFromDataRow(DataRow position, bool systems)
        {
            try
            {
                // Field<T> throws if a column is missing, if its type differs from T, or if a null
                // meets a non-nullable T. The catch then leaves every field after the failing one
                // at its previous value.
                Symbol = new SymbolInfo(
                    position.Field<string>("Symbol"),
                    position.Field<string>("Country"),
                    position.Field<string>("Exchange"),
                    (enuSymbolType)position.Field<byte>("Type"));

                // systems selects the row layout. Rows read with systems true take their id from
                // SystemId and also carry ManualPosition; other rows use StrategyId and are always
                // treated as non-manual.
                if (systems)
                {
                    StrategyId = position.Field<int>("SystemId");
                    ManualPosition = position.Field<bool>("ManualPosition");
                }
                else
                {
                    StrategyId = position.Field<int>("StrategyId");
                    ManualPosition = false;
                }
                EntryDate = position.Field<DateTime>("EntryDate");
                Id = position.Field<string>("Id");
                EntryPrice = position.Field<decimal>("EntryPrice");
                Quantity = position.Field<int>("Quantity");
                QuantityPerc = position.Field<double>("QuantityPerc");
                CloseableQuantity = position.Field<int>("CloseableQuantity");
                CloseableQuantityPerc = position.Field<double>("CloseableQuantityPerc");
                ExitDate = position.Field<DateTime>("ExitDate");
                ExitPrice = position.Field<decimal>("ExitPrice");
                LastPrice = position.Field<decimal>("LastPrice");
                CurrentPL = position.Field<decimal>("CurrentPL");
                CurrentPLPerc = position.Field<double>("CurrentPLPerc");
                RealizedPL = position.Field<decimal>("RealizedPL");
                RealizedPLPerc = position.Field<double>("RealizedPLPerc");
                Equity = position.Field<decimal>("Equity");
                FundingStyle = position.Field<byte>("FundingStyle");
                // TradePlanName is the last column read, so any earlier failure leaves it unset.
                // StrategyName is never read from the row.
                TradePlanName = position.Field<string>("TradePlanName");
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// CopyTo()
        /// </summary>
        /// <param name="positionTo"></param>
        public void CopyTo(PositionInfo positionTo)
        {
            // Copies every member except StrategyName and TradePlanName, so a Position target
            // keeps the names given to its constructor. A null target throws; the exception is
            // logged and nothing is copied.
            try
            {
                positionTo.Symbol = Symbol;
                positionTo.StrategyId = StrategyId;
                positionTo.PortfolioId = PortfolioId;
                positionTo.EntryDate = EntryDate;
                positionTo.Id = Id;
                positionTo.EntryPrice = EntryPrice;
                positionTo.Quantity = Quantity;
                positionTo.QuantityPerc = QuantityPerc;
                positionTo.CloseableQuantity = CloseableQuantity;
                positionTo.CloseableQuantityPerc = CloseableQuantityPerc;
                positionTo.ExitDate = ExitDate;
                positionTo.ExitPrice = ExitPrice;
                positionTo.LastPrice = LastPrice;
                positionTo.CurrentPL = CurrentPL;
                positionTo.CurrentPLPerc = CurrentPLPerc;
                positionTo.RealizedPL = RealizedPL;
                positionTo.RealizedPLPerc = RealizedPLPerc;
                positionTo.Equity = Equity;
                positionTo.FundingStyle = FundingStyle;
                positionTo.LastExecutionPrice = LastExecutionPrice;
                positionTo.ManualPosition = ManualPosition;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// ConstructId()
        /// </summary>
        public string ConstructId(DateTime openingOrderDate, int direction)
        {
            // Uses this position's StrategyId and Symbol; the static overload defines the layout.
            try
            {
                return ConstructId(StrategyId, Symbol, openingOrderDate, direction);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        /// <summary>
        /// ConstructId()
        /// </summary>
        public static string ConstructId(int strategyId, SymbolInfo symbol, DateTime openingOrderDate, int direction)
        {
            try
            {
                // Layout is the opening time to the second, a direction letter, country, numeric
                // symbol type, symbol and strategy id. Only the sign of direction counts: positive
                // gives L, negative S, zero U. Example: direction -3, country US, type 1, symbol
                // ABC and strategy 42 give <yyyyMMddHHmmss>;S;US;1;ABC;42. Exchange is not part of
                // the id.
                return openingOrderDate.ToString("yyyyMMddHHmmss")
                    + ";" + ((direction > 0) ? "L" : ((direction < 0) ? "S" : "U"))
                    + ";" + symbol.Country
                    + ";" + ((byte)symbol.Type).ToString()
                    + ";" + symbol.Symbol
                    + ";" + strategyId.ToString("0");
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        /// <summary>
        /// Joins Symbol.Key (symbol;country;type), the entry time to the second and the strategy
        /// id. Two positions of one strategy and symbol opened in the same second therefore share a
        /// key. Unlike ConstructId, the key carries no direction.
        /// </summary>
        public string Key
        {
            get
            {
                return Symbol.Key + ";" +
                EntryDate.ToString("yyyyMMddHHmmss") + ";" +
                StrategyId.ToString("0");
            }
        }
        /// <summary>
        /// VeryShortDescription()
        /// Very Short version of info not including the strategy name
        /// </summary>
        public string VeryShortDescription()
        {
            try
            {
                // The second field is TradePlanName rather than a strategy name. ToLocalTime
                // treats a date whose Kind is Unspecified as UTC, as the other descriptions here
                // do.
                return string.Format("{0};{1};{2};{3};{4}",
                    StrategyId,
                    TradePlanName,
                    Symbol.Symbol.ToString(),
                    EntryDate.ToLocalTime(),
                    Quantity);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        /// <summary>
        /// ShortDescriptionNoStrategy()
        /// </summary>
        public string ShortDescriptionNoStrategy()
        {
            try
            {
                // A nonzero CloseableQuantity selects the short format, which prints that quantity
                // and no exit date. Zero selects the format that prints the exit date and the full
                // Quantity. Example: CloseableQuantity 40 and Quantity 100 print Quantity=40;
                // CloseableQuantity 0 prints Quantity=100.
                if (CloseableQuantity != 0)
                {
                    return string.Format("Symbol={0},EntryDate={1},Quantity={2}",
                        Symbol.Symbol.ToString(),
                        EntryDate.ToLocalTime(),
                        CloseableQuantity);
                }
                else
                {
                    return string.Format("Symbol={0},EntryDate={1},ExitDate={2},Quantity={3}",
                        Symbol.Symbol.ToString(),
                        EntryDate.ToLocalTime(),
                        ExitDate.ToLocalTime(),
                        Quantity);
                }
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        /// <summary>
        /// ShortDescription()
        /// </summary>
        public string ShortDescription()
        {
            try
            {
                if (CloseableQuantity != 0)
                {
                    // The StrategyName label carries TradePlanName; the choice of branch follows
                    // the same rule as ShortDescriptionNoStrategy.
                    return string.Format("StrategyId={0},StrategyName={1},Symbol={2},EntryDate={3},Quantity={4}",
                        StrategyId,
                        TradePlanName,
                        Symbol.Symbol.ToString(),
                        EntryDate.ToLocalTime(),
                        CloseableQuantity);
                }
                else
                {
                    return string.Format("StrategyId={0},StrategyName={1},Symbol={2},EntryDate={3},ExitDate={4},Quantity={5}",
                        StrategyId,
                        TradePlanName,
                        Symbol.Symbol.ToString(),
                        EntryDate.ToLocalTime(),
                        ExitDate.ToLocalTime(),
                        Quantity);
                }
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        /// <summary>
        /// ShortDescription()
        /// </summary>
        public string ShortDescription(string strategyName)
        {
            try
            {
                // Uses the caller-supplied name and always prints both dates and the full
                // Quantity, whatever CloseableQuantity is.
                return string.Format("StrategyId={0},StrategyName={1},Symbol={2},EntryDate={3},ExitDate{4},Quantity={5}",
                   StrategyId,
                   strategyName,
                   Symbol.Symbol,
                   EntryDate.ToLocalTime(),
                   ExitDate.ToLocalTime(),
                   Quantity);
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
                // A PublisherPosition is copied into a Position first. The cast throws
                // InvalidCastException for anything else that is not a PositionInfo;
                // that is logged and 0 is returned, so mismatched objects compare as equal.
                PositionInfo positionInfo;
                PublisherPosition other = obj as PublisherPosition;
                if (other != null)
                {
                    // Builds a temporary Position so that the comparison below reads every field
                    // through a single PositionInfo reference.
                    positionInfo = new Position(other.StrategyId, other.StrategyName, other.TradePlanName, other.Symbol);
                    other.CopyTo(positionInfo);
                }
                else
                {
                    positionInfo = (PositionInfo)obj;
                }

                // Fields are compared in a fixed order, each only when all earlier ones are equal,
                // so the first difference decides the sign. Symbol comes first and compares
                // symbol, country and type; strategy, dates, prices, quantities, P/L, equity and
                // last price follow.
                int cmp = Symbol.CompareTo(positionInfo.Symbol);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = StrategyId.CompareTo(positionInfo.StrategyId);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = EntryDate.CompareTo(positionInfo.EntryDate);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = EntryPrice.CompareTo(positionInfo.EntryPrice);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = CloseableQuantity.CompareTo(positionInfo.CloseableQuantity);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = CloseableQuantityPerc.CompareTo(positionInfo.CloseableQuantityPerc);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = ExitDate.CompareTo(positionInfo.ExitDate);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = ExitPrice.CompareTo(positionInfo.ExitPrice);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = CurrentPL.CompareTo(positionInfo.CurrentPL);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = CurrentPLPerc.CompareTo(positionInfo.CurrentPLPerc);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = RealizedPL.CompareTo(positionInfo.RealizedPL);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = RealizedPLPerc.CompareTo(positionInfo.RealizedPLPerc);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = Quantity.CompareTo(positionInfo.Quantity);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = QuantityPerc.CompareTo(positionInfo.QuantityPerc);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = Equity.CompareTo(positionInfo.Equity);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = LastPrice.CompareTo(positionInfo.LastPrice);
                if (cmp != 0)
                {
                    return cmp;
                }
                // All compared fields are equal. Id, ManualPosition, PortfolioId, FundingStyle,
                // LastExecutionPrice and the names are never compared, so positions that differ
                // only in these compare as 0.
                return 0;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return 0;
            }
        }

        /// <summary>
        /// CompareTo_BasicInfo()
        /// </summary>
        public int CompareTo_BasicInfo(object obj, int numDecimals, bool daily)
        {
            try
            {
                // Accepts only a PositionInfo, so a PublisherPosition argument fails the cast and
                // ends in a logged 0. Compared to CompareTo, this skips percentages, current P/L,
                // equity and last price.
                PositionInfo positionInfo = (PositionInfo)obj;

                int cmp = Symbol.CompareTo(positionInfo.Symbol);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = StrategyId.CompareTo(positionInfo.StrategyId);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = EntryDate.CompareTo(positionInfo.EntryDate);
                if (cmp != 0)
                {
                    return cmp;
                }
                // Prices and realized P/L are rounded away from zero to numDecimals before
                // comparing. With numDecimals 2, 10.125 and 10.13 are equal (both round to 10.13),
                // while 10.124 and 10.13 differ. A numDecimals outside 0..28 makes Math.Round
                // throw, which ends in a logged 0.
                cmp = Math.Round(EntryPrice, numDecimals, MidpointRounding.AwayFromZero).CompareTo(Math.Round(positionInfo.EntryPrice, numDecimals, MidpointRounding.AwayFromZero));
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = CloseableQuantity.CompareTo(positionInfo.CloseableQuantity);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = ExitDate.CompareTo(positionInfo.ExitDate);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = Math.Round(ExitPrice, numDecimals, MidpointRounding.AwayFromZero).CompareTo(Math.Round(positionInfo.ExitPrice, numDecimals, MidpointRounding.AwayFromZero));
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = Math.Round(RealizedPL, numDecimals, MidpointRounding.AwayFromZero).CompareTo(Math.Round(positionInfo.RealizedPL, numDecimals, MidpointRounding.AwayFromZero));
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = Quantity.CompareTo(positionInfo.Quantity);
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

    /// <summary>
    /// Account record holding an id, a name, a MaxBPPercent value and the strategies attached to
    /// the account.
    /// </summary>
    [DataContract]
    public class AccountInfo
    {
        [DataMember]
        public int Id;
        [DataMember]
        public string Name;
        [DataMember]
        public double MaxBPPercent;

        [DataMember]
        public List<StrategyInfo> Strategies;

        [DataMember]
        public string DataXML;

        public AccountInfo(int id, string name, double maxBPPercent)
        {
            try
            {
                Id = id;
                Name = name;
                MaxBPPercent = maxBPPercent;

                // Starts empty so that ContainsStrategy can iterate at once. Deserialization does
                // not run this constructor, so Strategies can arrive null; ContainsStrategy then
                // logs the exception and reports false.
                Strategies = new List<StrategyInfo>();
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// Scans linearly by StrategyInfo.Id and returns true at the first match. An empty list
        /// gives false.
        /// </summary>
        public bool ContainsStrategy(int id)
        {
            try
            {
                foreach (StrategyInfo strategy in Strategies)
                {
                    if (strategy.Id == id)
                    {
                        return true;
                    }
                }
                return false;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return false;
            }
        }
    }

    /// <summary>
    /// Service result carrying a DataTable, its XML form and a RefreshInterval. The two-argument
    /// constructor only forwards the success flag and fault to TELDARELResult.
    /// </summary>
    [DataContract]
    public class TradeViewTradersResult : TELDARELResult
    {
        [DataMember]
        public DataTable Data;

        [DataMember]
        public string DataXML;

        [DataMember]
        public short RefreshInterval;

        public TradeViewTradersResult()
        {
        }

        public TradeViewTradersResult(bool bSucceeded, System.ServiceModel.FaultException oException)
            : base(bSucceeded, oException)
        {
        }
    }

    /// <summary>
    /// Same shape as TradeViewTradersResult but without RefreshInterval.
    /// </summary>
    [DataContract]
    public class TradeViewActivityResult : TELDARELResult
    {
        [DataMember]
        public DataTable Data;

        [DataMember]
        public string DataXML;

        public TradeViewActivityResult()
        {
        }

        public TradeViewActivityResult(bool bSucceeded, System.ServiceModel.FaultException oException)
            : base(bSucceeded, oException)
        {
        }
    }

    /// <summary>
    /// A strategy's signal value for one symbol at one date, with a string key and a field-by-field
    /// ordering.
    /// </summary>
    [DataContract]
    public class SignalInfo : IComparable
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public SignalInfo()
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public SignalInfo(int strategyId, SymbolInfo symbol)
        {
            try
            {
                Symbol = symbol;
                StrategyId = strategyId;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public SignalInfo(DataRow order)
        {
            // Reads the Symbol, Country, Exchange, Type, StrategyId, SignalDate and Signal
            // columns. A failure is logged and leaves the later fields at their defaults.
            try
            {
                Symbol = new SymbolInfo(
                    order.Field<string>("Symbol"),
                    order.Field<string>("Country"),
                    order.Field<string>("Exchange"),
                    (enuSymbolType)order.Field<byte>("Type"));
                StrategyId = order.Field<int>("StrategyId");
                Date = order.Field<DateTime>("SignalDate");
                Signal = order.Field<int>("Signal");
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }


        /// <summary>
        /// CopyTo()
        /// </summary>
        /// <param name="signalTo"></param>
        public void CopyTo(SignalInfo signalTo)
        {
            try
            {
                // Date is not copied, so the target keeps its own Date and therefore its own Key.
                signalTo.Symbol = Symbol;
                signalTo.StrategyId = StrategyId;
                signalTo.Signal = Signal;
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
                // The order differs from PublisherPosition.Key: strategy id first, then
                // Symbol.Key, then the date to the second, e.g. 42;ABC;US;1;<yyyyMMddHHmmss>.
                return StrategyId.ToString("0") + ";" +
                    Symbol.Key + ";" +
                    Date.ToString("yyyyMMddHHmmss");
            }
        }

        [DataMember]
        public SymbolInfo Symbol { get; set; }

        [DataMember]
        public int StrategyId { get; set; }
        [DataMember]
        public DateTime Date { get; set; }
        [DataMember]
        public int Signal { get; set; }
        [DataMember]
        public string DataXML { get; set; }


        public string ShortDescription()
        {
            try
            {
                // Prints only the symbol text, whereas the named overload and ToString print the
                // full SymbolInfo text. Date is formatted with the current culture and is not
                // converted to local time.
                return string.Format("StrategyId={0},Symbol={1},Date={2},Signal={3}",
                    StrategyId,
                    Symbol.Symbol.ToString(),
                    Date,
                    Signal);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        public string ShortDescription(string strategyName)
        {
            try
            {
                return string.Format("StrategyId={0},StrategyName={1},Symbol={2},Date={3},Signal={4}",
                    StrategyId,
                    strategyName,
                    Symbol.ToString(),
                    Date,
                    Signal);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        public override string ToString()
        {
            try
            {
                return string.Format("StrategyId={0},Symbol={1},Date={2},Signal={3}",
                    StrategyId,
                    Symbol.ToString(),
                    Date,
                    Signal);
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
                // Orders by symbol, then strategy, then date, then signal value. A non-SignalInfo
                // argument fails the cast, and a null argument fails on its Symbol; both end in a
                // logged 0.
                SignalInfo signalInfo = (SignalInfo)obj;

                int cmp = Symbol.CompareTo(signalInfo.Symbol);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = StrategyId.CompareTo(signalInfo.StrategyId);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = Date.CompareTo(signalInfo.Date);
                if (cmp != 0)
                {
                    return cmp;
                }
                cmp = Signal.CompareTo(signalInfo.Signal);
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

    [DataContract]
    public class TradeViewException
    {
        #region Constructors

        public TradeViewException()
        {
        }

        #endregion
    }

    /// <summary>
    /// Result holding raw VoteLineData bytes, a HasData flag and an XML string. Neither constructor
    /// sets these; callers fill them.
    /// </summary>
    [DataContract]
    public class VoteLineResult : TELDARELResult
    {
        [DataMember]
        public byte[] VoteLineData;

        [DataMember]
        public bool HasData;

        [DataMember]
        public string DataXML;

        public VoteLineResult()
        {
        }

        public VoteLineResult(bool cucceeded, System.ServiceModel.FaultException exception)
            : base(cucceeded, exception)
        {
        }
    }

}
