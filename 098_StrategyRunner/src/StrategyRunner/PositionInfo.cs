/*
 * Represents one trading position for a strategy and symbol. It is filled from a DataRow through
 * SetFromDataRow or copied from another instance, then used for keys, text and CSV output, and
 * ordering. CompareTo orders on nearly every stored value exactly, while CompareTo_BasicInfo
 * checks fewer fields and rounds prices. ConstructId builds a position id string from strategy,
 * symbol, date and direction. The methods catch their own exceptions and log them through
 * modOTError.LogError, then return an empty string or 0 where they return a value; the Key getter
 * has no such guard.
 */
#region Using directives

using System;
using System.Runtime.Serialization;
using TELDAREL;
using System.Data;
using ZenveLor;

#endregion

namespace StrategyRunner
{
    /// <summary>
    /// Summary description for Position.
    /// </summary>
    [DataContract]
    public class PositionInfo
        : IComparable
    {
        /// <summary>
        /// A public field without DataMember, so data-contract serialization skips it.
        /// SetFromDataRow reads it from the row, but CopyTo does not carry it over, and the
        /// parameterless constructor leaves it null.
        /// </summary>
        public string TradePlanName;

        #region Contructors

        /// <summary>
        /// Leaves Symbol null and every number at zero; only Id is set, to empty. Until Symbol is
        /// assigned, Key throws, and the guarded methods log the error and return "" or 0.
        /// </summary>
        public PositionInfo()
        {
            try
            {
                Id = String.Empty;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }



        /// <summary>
        /// Sets identity only: dates stay DateTime.MinValue, and prices, quantities and P/L stay
        /// zero until they are assigned.
        /// </summary>
        public PositionInfo(int strategyId, SymbolInfo symbol)
        {
            try
            {
                Symbol = symbol;
                StrategyId = strategyId;
                Id = String.Empty;
                TradePlanName = string.Empty;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }

        /// <summary>
        /// Delegates to SetFromDataRow, so the systems flag decides which id column is read.
        /// </summary>
        public PositionInfo(DataRow positionRow, bool systems)
        {
            try
            {
                SetFromDataRow(positionRow, systems);
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Each column is read with a direct unboxing cast, so its stored type must match exactly
        /// (Quantity an int, QuantityPerc a double, prices decimal), and a DBNull value throws
        /// InvalidCastException. On any failure the exception is logged and the method returns,
        /// leaving earlier fields updated and later ones at their previous values. AccountId,
        /// PortfolioId and LastExecutionPrice are not read here.
        /// </summary>
        public void SetFromDataRow(DataRow position, bool systems)
        {
            try
            {
                // Type is unboxed as a byte and only then converted to enuSymbolType, so the
                // column must hold a byte value.
                Symbol = new SymbolInfo((string)position["Symbol"],((string) position["Country"]), ((string)position["Exchange"]), (enuSymbolType)((byte)position["Type"]));
                // With systems true, the id comes from the SystemId column and ManualPosition from
                // the row. Otherwise the StrategyId column is used and ManualPosition is forced to
                // false, so non-systems rows need no ManualPosition column.
                if (systems)
                {
                    StrategyId = (int)position["SystemId"];
                    this.ManualPosition = ((bool)position["ManualPosition"]);
                }
                else
                {
                    StrategyId = (int)position["StrategyId"];
                    this.ManualPosition = false;
                }
                EntryDate = (DateTime)position["EntryDate"];
                Id = (string)position["Id"];
                EntryPrice = (decimal)position["EntryPrice"];
                Quantity = (int)position["Quantity"];
                QuantityPerc = (double)position["QuantityPerc"];
                CloseableQuantity = (int)position["CloseableQuantity"];
                CloseableQuantityPerc = (double)position["CloseableQuantityPerc"];
                ExitDate = (DateTime)position["ExitDate"];
                ExitPrice = (decimal)position["ExitPrice"];
                LastPrice = (decimal)position["LastPrice"];
                CurrentPL = (decimal)position["CurrentPL"];
                CurrentPLPerc = (double)position["CurrentPLPerc"];
                RealizedPL = (decimal)position["RealizedPL"];
                RealizedPLPerc = (double)position["RealizedPLPerc"];
                Equity = (decimal)position["Equity"];
                FundingStyle = (byte)position["FundingStyle"];
                // Read last: a row without a TradePlanName column makes the DataRow indexer throw
                // ArgumentException after every other field has already been set.
                this.TradePlanName = (string)position["TradePlanName"];
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }


        /// <summary>
        /// Copies the values of the members of this object into another object.
        /// </summary>
        /// <param name="positionTo"></param>
        public void CopyTo(PositionInfo positionTo)
        {
            // Overwrites the target's properties with this object's values, except DataXML and the
            // TradePlanName field. A null target throws on the first assignment, the error is
            // logged, and nothing is copied.
            try
            {
                positionTo.Symbol = Symbol;
                positionTo.StrategyId = StrategyId;
                positionTo.AccountId = AccountId;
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
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Returns a unique key for this object. 
        /// </summary>
        public string Key
        {
            get
            {
                // Joins Symbol.Key, EntryDate to the second and StrategyId with semicolons. For
                // example, strategy 7 entered at 14:05:09 gives "<Symbol.Key>;<yyyyMMdd>140509;7".
                // Milliseconds are dropped, so two entries in the same second for one symbol and
                // strategy share a key. There is no try block, so a null Symbol throws to the
                // caller.
                return Symbol.Key + ";" + EntryDate.ToString("yyyyMMddHHmmss") + ";" +
                    StrategyId.ToString("0");
            }
        }

        /// <summary>
        /// Because the class is a [DataContract], only Symbol, StrategyId, CloseableQuantity and
        /// DataXML are serialized. All other properties arrive at their default values on the
        /// receiving side.
        /// </summary>
        [DataMember]
        public SymbolInfo Symbol { get; set; }

        /// <summary>
        /// Empty after either non-row constructor. ToCSV writes it inside quote characters unless
        /// the separator is a tab.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Taken from the row only when SetFromDataRow runs with systems true; otherwise it is
        /// false.
        /// </summary>
        public bool ManualPosition { get; set; }

        [DataMember]
        public Int32 StrategyId { get; set; }

        /// <summary>
        /// Not read by SetFromDataRow; set only by direct assignment or CopyTo.
        /// </summary>
        public Int32 AccountId { get; set; }

        /// <summary>
        /// Like AccountId, filled only by assignment or CopyTo.
        /// </summary>
        public Int32 PortfolioId { get; set; }

        public DateTime EntryDate { get; set; }

        public decimal EntryPrice { get; set; }

        public DateTime ExitDate { get; set; }

        public decimal ExitPrice { get; set; }

        public Int32 Quantity { get; set; }

        public double QuantityPerc { get; set; }

        [DataMember]
        public Int32 CloseableQuantity { get; set; }

        public double CloseableQuantityPerc { get; set; }

        /// <summary>
        /// Not read from the row and not written by ToCSV, but copied by CopyTo and printed by
        /// ToString.
        /// </summary>
        public decimal LastExecutionPrice { get; set; }

        public decimal LastPrice { get; set; }

        public decimal CurrentPL { get; set; }

        public double CurrentPLPerc { get; set; }

        public decimal RealizedPL { get; set; }

        public double RealizedPLPerc { get; set; }

        public decimal Equity { get; set; }

        public Byte FundingStyle { get; set; }

        // This is used by the Systems
        [DataMember]
        public string DataXML { get; set; }

        #endregion

        #region Public Methods


        /// <summary>
		/// Returns a short description of this object. 
		/// </summary>
		/// <returns></returns>
		public string VeryShortDescription()
		{
			try
			{
				// Produces "StrategyId;Symbol;EntryDate;Quantity", with EntryDate in the current
				// culture's default date format.
				return string.Format("{0};{1};{2};{3}",
					this.StrategyId, this.Symbol.Symbol.ToString(), this.EntryDate, this.Quantity);
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
				return "";
			}
		}


		/// <summary>
		/// Returns a short description of this object. 
		/// </summary>
		/// <returns></returns>
		public string ShortDescription()
		{
			try
			{
				// Labeled, comma-separated fields. A null Symbol throws inside the try, so the
				// caller gets "".
				return string.Format(
					"StrategyId={0},Symbol={1},EntryDate={2},ExitDate{3},Quantity={4}",
					StrategyId, Symbol.Symbol, EntryDate, ExitDate, Quantity);
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
				return "";
			}
		}


		/// <summary>
		/// Returns a short description of this object. 
		/// </summary>
		/// <returns></returns>
		public string ShortDescription(string strategyName)
		{
			try
			{
				// Same as ShortDescription, with strategyName inserted after StrategyId.
				// String.Format prints a null strategyName as empty text.
				return string.Format(
					"StrategyId={0},StrategyName={1},Symbol={2},EntryDate={3},ExitDate{4},Quantity={5}",
					this.StrategyId, strategyName, this.Symbol.Symbol, this.EntryDate, this.ExitDate, this.Quantity);
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
				return "";
			}
		}


		/// <summary>
		/// Serializes the object into a human readable format. 
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			try
			{
				// Lists sixteen values, with the Symbol unlabeled through its own ToString. Id,
				// ManualPosition, AccountId, PortfolioId, CurrentPLPerc, RealizedPLPerc, DataXML
				// and TradePlanName are left out.
				return String.Format(
					"StrategyId={0},{1},EntryDate={2},EntryPrice={3},ExitDate={4},ExitPrice={5},Quantity={6},QuantityPerc={7},CloseableQuantity={8},CloseableQuantityPerc={9},LastExecutionPrice={10},LastPrice={11},CurrentPL={12},RealizedPL={13},FundingStyle={14},Equity={15}",
					StrategyId, Symbol.ToString(), EntryDate, EntryPrice, ExitDate, ExitPrice, Quantity, QuantityPerc, CloseableQuantity, CloseableQuantityPerc, LastExecutionPrice, LastPrice, CurrentPL, RealizedPL, FundingStyle, Equity);
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
				return "";
			}
		}


		/// <summary>
		/// Serializes the object into a csv string
		/// </summary>
		/// <param name="separator"></param>
		/// <returns></returns>
		public string ToCSV(char separator)
		{
			try
			{
				// The quote character wrapped around Id; it becomes empty when the separator is a
				// tab.
				string sep = (separator == '\t' ? string.Empty : "\"");
				// Column order is StrategyId, Symbol.ToCSV() (called with no separator),
				// EntryDate, quoted Id, Quantity, QuantityPerc, CloseableQuantity,
				// CloseableQuantityPerc, Equity, EntryPrice, ExitDate, ExitPrice, LastPrice,
				// RealizedPL, RealizedPLPerc, CurrentPL, CurrentPLPerc and FundingStyle. The final
				// column is always the literal 0. With ',' and Id abc, the fourth column reads
				// "abc" with its quotes.
				return String.Format(
					  "{2}{0}{3}{0}{4}{0}{1}{5}{1}{0}{6}{0}{7}{0}{8}{0}{9}{0}{10}{0}{11}{0}{12}{0}{13}{0}{14}{0}{15}{0}{16}{0}{17}{0}{18}{0}{19}{0}{20}",
                    separator, sep, StrategyId, Symbol.ToCSV(), EntryDate, Id,
					Quantity, QuantityPerc, CloseableQuantity, CloseableQuantityPerc, Equity, EntryPrice, ExitDate, ExitPrice, 
					LastPrice, RealizedPL, RealizedPLPerc, CurrentPL, CurrentPLPerc, FundingStyle,
					0);
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
				return "";
			}
		}


		/// <summary>
		/// Serializes the object into a csv string
		/// </summary>
		public string ToCSV()
		{
			try
			{
				// Comma is the default separator, so Id comes out quoted.
				return ToCSV(',');
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
				return "";
			}
		}

		/// <summary>
		/// Constructs a unique ID. 
		/// </summary>
		/// <param name="openingOrderDate"></param>
		/// <param name="direction"></param>
		/// <param name="keepTimestamp">If true, then keeps the original timestamp of the order, otherwise it is set to d 09:30</param>
		/// <returns></returns>
		public string ConstructId(DateTime openingOrderDate, int direction, bool keepTimestamp)
		{
			try
			{
				// The instance form supplies this object's StrategyId and Symbol to the static
				// builder.
				return ConstructId(this.StrategyId, this.Symbol, openingOrderDate, direction, keepTimestamp);
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
				return "";
			}
		}

		/// <summary>
		/// Constructs a unique ID. 
		/// </summary>
		/// <param name="openingOrderDate"></param>
		/// <param name="direction"></param>
		/// <param name="keepTimestamp">If true, then keeps the original timestamp of the order, otherwise it is set to d 09:30</param>
		/// <returns></returns>
		public static string ConstructId(int strategyId, SymbolInfo symbol, DateTime openingOrderDate, int direction, bool keepTimestamp)
		{
            try
            {
                // With keepTimestamp false, an order at 15:42:10 is moved to 09:30:00 of the same
                // day. Every opening that day for one strategy, symbol and direction then gets the
                // same id; with true, 15:42:10 is kept.
                DateTime openingDateTime = openingOrderDate;
                if (!keepTimestamp)
                {
                    openingDateTime = openingOrderDate.Date.Add(new TimeSpan(9, 30, 0));
                }
                // The sign of direction picks L (positive), S (negative) or U (zero). For example,
                // strategy 7 with direction -2 and no timestamp kept gives
                // "<yyyyMMdd>093000;S;<Country>;<type byte>;<Symbol>;7". Milliseconds are dropped.
                // A null symbol throws; the error is logged and "" is returned.
                string posId = openingDateTime.ToString("yyyyMMddHHmmss") + ";" +
                    (direction > 0 ? "L" : (direction < 0 ? "S" : "U")) + ";" +
                    symbol.Country + ";" + ((byte)symbol.Type) + ";" + symbol.Symbol + ";" +
                    strategyId.ToString("0");
                return posId;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                return "";
            }
		}

		/// <summary>
		/// Compares two <see cref="PositionInfo"/> objects.
		/// </summary>
		/// <param name="obj"></param>
		/// <returns></returns>
		public int CompareTo(Object obj)
		{
			try
			{
				// A non-PositionInfo argument throws InvalidCastException, and a null one throws
				// at objInfo.Symbol. Both are logged and reported as 0, meaning equal.
				PositionInfo objInfo = (PositionInfo)obj;
				
				// Priority order is Symbol, StrategyId, EntryDate, then exact prices, closeable
				// quantities, exit data, P/L, quantities, Equity and LastPrice. So a sort groups
				// positions by symbol first, then by strategy and entry time. Id, FundingStyle,
				// ManualPosition, AccountId, PortfolioId, LastExecutionPrice and TradePlanName
				// never affect the result.
				int result = Symbol.CompareTo(objInfo.Symbol);
				if (result != 0)
				{
					return result;
				}
				result = StrategyId.CompareTo(objInfo.StrategyId);
				if (result != 0)
				{
					return result;
				}
				result = EntryDate.CompareTo(objInfo.EntryDate);
				if (result != 0)
				{
					return result;
				}
				result = EntryPrice.CompareTo(objInfo.EntryPrice);
				if (result != 0)
				{
					return result;
				}
				
				result = CloseableQuantity.CompareTo(objInfo.CloseableQuantity);
				if (result != 0)
				{
					return result;
				}
				result = CloseableQuantityPerc.CompareTo(objInfo.CloseableQuantityPerc);
				if (result != 0)
				{
					return result;
				}
				result = ExitDate.CompareTo(objInfo.ExitDate);
				if (result != 0)
				{
					return result;
				}
				result = ExitPrice.CompareTo(objInfo.ExitPrice);
				if (result != 0)
				{
					return result;
				}

				result = CurrentPL.CompareTo(objInfo.CurrentPL);
				if (result != 0)
				{
					return result;
				}
				result = CurrentPLPerc.CompareTo(objInfo.CurrentPLPerc);
				if (result != 0)
				{
					return result;
				}
				result = RealizedPL.CompareTo(objInfo.RealizedPL);
				if (result != 0)
				{
					return result;
				}
				result = RealizedPLPerc.CompareTo(objInfo.RealizedPLPerc);
				if (result != 0)
				{
					return result;
				}
				result = Quantity.CompareTo(objInfo.Quantity);
				if (result != 0)
				{
					return result;
				}
				result = QuantityPerc.CompareTo(objInfo.QuantityPerc);
				if (result != 0)
				{
					return result;
				}
								
				result = Equity.CompareTo(objInfo.Equity);
				if (result != 0)
				{
					return result;
				}
				
                result = this.LastPrice.CompareTo(objInfo.LastPrice);
                if (result != 0)
                {
                    return result;
                }

				return 0;
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
				return 0;
			}
		}

        /// <summary>
        /// Compares two <see cref="PositionInfo"/> objects just comparing the key fields.
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public int CompareTo_BasicInfo(Object obj, int numDecimals, bool daily)
        {
            try
            {
                // Checks a subset: Symbol, StrategyId, EntryDate, EntryPrice, CloseableQuantity,
                // ExitDate, ExitPrice, RealizedPL and Quantity. Note that the parameters come as
                // (numDecimals, daily), the reverse of PublisherOrder.CompareTo_BasicInfo.
                PositionInfo objInfo = (PositionInfo)obj;

                int result = Symbol.CompareTo(objInfo.Symbol);
                if (result != 0)
                {
                    return result;
                }
                result = StrategyId.CompareTo(objInfo.StrategyId);
                if (result != 0)
                {
                    return result;
                }
                result = EntryDate.CompareTo(objInfo.EntryDate);
                if (result != 0)
                {
                    return result;
                }
                // Both sides are rounded to numDecimals, with ties away from zero. With 2, values
                // of 10.125 and 10.13 both become 10.13 and tie, while 10.124 becomes 10.12 and
                // sorts lower. A numDecimals outside 0 to 28 makes Math.Round throw; the error is
                // logged and 0 is returned.
                result = Math.Round(EntryPrice, numDecimals,MidpointRounding.AwayFromZero).CompareTo(
                    Math.Round(objInfo.EntryPrice, numDecimals, MidpointRounding.AwayFromZero));
                if (result != 0)
                {
                    return result;
                }
                // Quantities and dates are compared exactly; the percentages and CurrentPL play no
                // part here.
                result = CloseableQuantity.CompareTo(objInfo.CloseableQuantity);
                if (result != 0)
                {
                    return result;
                }
                result = ExitDate.CompareTo(objInfo.ExitDate);
                if (result != 0)
                {
                    return result;
                }
                result = Math.Round(ExitPrice, numDecimals, MidpointRounding.AwayFromZero).CompareTo(
                    Math.Round(objInfo.ExitPrice, numDecimals, MidpointRounding.AwayFromZero));
                if (result != 0)
                {
                    return result;
                }
                result = Math.Round(RealizedPL, numDecimals, MidpointRounding.AwayFromZero).CompareTo(
                    Math.Round(objInfo.RealizedPL, numDecimals, MidpointRounding.AwayFromZero));
                if (result != 0)
                {
                    return result;
                }
                result = Quantity.CompareTo(objInfo.Quantity);
                if (result != 0)
                {
                    return result;
                }
                return 0;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                return 0;
            }
        }


        #endregion
    }
}
