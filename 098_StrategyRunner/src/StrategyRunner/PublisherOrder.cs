/*
 * Represents one order for a strategy and symbol, with every stored property except ManualOrder
 * serialized as a DataMember. It offers text and CSV renderings plus three comparisons against
 * OrderInfo. CompareTo accepts an OrderInfo or another PublisherOrder, which it first turns into
 * an OrderInfo through CopyTo; CompareTo_BasicInfo and CompareTo_Key take OrderInfo only.
 * CompareTo_BasicInfo relaxes the match by rounding prices, truncating execution times to the
 * minute and optionally comparing order dates by day. The public methods log caught exceptions
 * through modOTError.LogError and return "" or 0 instead of throwing.
 */
#region Using directives

using System;
using System.Runtime.Serialization;
using TELDAREL;
using ZenveLor;


#endregion

namespace StrategyRunner
{
	/// <summary>
	/// Summary description for PublisherOrder.
	/// </summary>
	 [DataContract]
	public class PublisherOrder
		: IComparable
	{
		#region Contructors

		/// <summary>
		/// Leaves Symbol null: Key throws, and the guarded methods log and return "" or 0 until
		/// Symbol is set.
		/// </summary>
		public PublisherOrder()
		{
		}

		
		/// <summary>
		/// Sets strategy and symbol only. Dates stay DateTime.MinValue, and the enums stay at their
		/// zero value.
		/// </summary>
		public PublisherOrder( int strategyId, SymbolInfo symbol )
		{
			try
			{
				Symbol = symbol;
				StrategyId = strategyId;
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
			}

		}

		

		/// <summary>
		/// Copies the values of the members of this object into another object.
		/// </summary>
		/// <param name="orderTo"></param>
		public void CopyTo( OrderInfo orderTo )
		{
			// Writes every property except DataXML into an OrderInfo. CompareTo relies on this to
			// compare a PublisherOrder argument through the OrderInfo fields. A null target
			// throws, the error is logged, and nothing is copied.
			try
			{
				orderTo.StrategyId = StrategyId;
				orderTo.PositionId = PositionId;
				orderTo.Symbol = Symbol;
				orderTo.Index = Index;
				orderTo.Date = Date;
				orderTo.ExecutionDate = ExecutionDate;
				orderTo.ExecutionPrice = ExecutionPrice;
				orderTo.StopPrice = StopPrice;
				orderTo.LimitPrice = LimitPrice;
				orderTo.Action = Action;
				orderTo.Type = Type;
				orderTo.Event = Event;
				orderTo.TIF = TIF;
				orderTo.FundingStyle = FundingStyle;
				orderTo.Action = Action;
				orderTo.Quantity = Quantity;
				orderTo.QuantityPerc = QuantityPerc;
				orderTo.Equity = Equity;
				orderTo.OpeningOrder = OpeningOrder;
				orderTo.ClosingOrder = ClosingOrder;
				orderTo.LastPrice = LastPrice;
				orderTo.ManualOrder = ManualOrder;
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
			}
		}

		#endregion
		
		#region Public Properties

		/// <summary>
		/// Get the unique key for this object. 
		/// </summary>
		public string Key
		{
			get
			{
				// Strategy first, then Symbol.Key, then Date to the millisecond, for example
				// "7;<Symbol.Key>;<yyyyMMddHHmmss>.250". Two orders of one strategy and symbol in
				// the same millisecond share a key. The field order differs from PositionInfo.Key,
				// and there is no try block.
				return StrategyId.ToString("0") + ";" + Symbol.Key + ";" + Date.ToString("yyyyMMddHHmmss.fff");
			}
		}

		[DataMember]
		public SymbolInfo Symbol { get; set; }

		[DataMember]
		public string PositionId { get; set; }

		[DataMember]
		public int StrategyId { get; set; }
		
		/// <summary>
		/// The only stored property without DataMember, so it is not serialized, though CopyTo
		/// still copies it.
		/// </summary>
		public bool ManualOrder { get; set; }

		/// <summary>
		/// Used by all three comparisons: right after StrategyId in CompareTo and
		/// CompareTo_BasicInfo, and last in CompareTo_Key.
		/// </summary>
		[DataMember]
		public int Index { get; set; }
		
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

		// This is used by the Systems
		[DataMember]
		public string DataXML { get; set; }
		
		#endregion

		#region Public Methods
		/// <summary>
		/// Gets whether this is an OpenLong or OpenShort order.
		/// </summary>
		public bool EntryOrder
		{
			get
			{
				// True only for enuBuy and enuSellShort; every other action gives false. It does
				// not look at OpeningOrder or ClosingOrder.
				return this.Action == IOrder.enuOrderAction.enuBuy ||
					this.Action == IOrder.enuOrderAction.enuSellShort;
			}
		}

		/// <summary>
		/// Returns a short description of this object. 
		/// </summary>
		/// <returns></returns>
		public string VeryShortDescription()
		{
			try
			{
				// Produces "StrategyId;Symbol;Action;Date", with Action printed by its enum name.
				return string.Format("{0};{1};{2};{3}",
					this.StrategyId, this.Symbol.Symbol.ToString(), this.Action, this.Date);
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
				// Date is printed as OrderDate before Action, although the constructor parameters
				// and properties list them in another order.
				return string.Format(
					"StrategyId={0},Symbol={1},OrderDate={2},Action={3},ExecutionDate={4}",
					this.StrategyId, this.Symbol.Symbol.ToString(), this.Date,
					this.Action, this.ExecutionDate);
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
		public string ShortDescriptionNoStrategy()
		{
			try
			{
				// Substring(3) drops the first three characters of the action name, so enuBuy
				// prints "Buy" and enuSellShort prints "SellShort", for example "<symbol>, <local
				// time>, Buy 100 Shares". ToLocalTime treats a date of Unspecified kind as UTC.
				return string.Format(
					"{0}, {1}, {2} {3} Shares",
					Symbol.Symbol.ToString(), Date.ToLocalTime(), Action.ToString().Substring(3), Quantity);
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
				// Prints the whole Symbol through its ToString, where ShortDescription prints only
				// Symbol.Symbol.
				return string.Format(
					"StrategyId={0},StrategyName={1},Symbol={2},OrderDate={3},Action={4},ExecutionDate={5}",
					this.StrategyId, strategyName, this.Symbol.ToString(), this.Date,
					this.Action, this.ExecutionDate);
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
				// Lists nineteen values; ClosingOrder, ManualOrder and DataXML are left out.
				return String.Format(
					"StrategyId={0},{1},Date={2},Index={3},PositionId={4},OpeningOrder={5},ExecutionDate={6},ExecutionPrice={7},LastPrice={8},StopPrice={9},LimitPrice={10},Action={11},Type={12},Event={13},TIF={14},Quantity={15},QuantityPerc={16},FundingStyle={17},Equity={18}",
					StrategyId, Symbol.ToString(), Date, Index, PositionId, OpeningOrder, ExecutionDate, ExecutionPrice, LastPrice, StopPrice, LimitPrice, Action, Type, Event, TIF, Quantity, QuantityPerc, FundingStyle, Equity);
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
				// The quote character wrapped around PositionId; it becomes empty when the
				// separator is a tab.
				string sep = (separator == '\t' ? string.Empty : "\"");
				// Passes the same separator into Symbol.ToCSV, so the symbol's own columns use it
				// too. The columns run StrategyId, symbol, Date, Index, quoted PositionId,
				// OpeningOrder, ExecutionDate, the four prices, the four enums, Quantity,
				// QuantityPerc, FundingStyle and Equity. ClosingOrder is not written.
				return String.Format(
					"{2}{0}{3}{0}{4}{0}{5}{0}{1}{6}{1}{0}{7}{0}{8}{0}{9}{0}{10}{0}{11}{0}{12}{0}{13}{0}{14}{0}{15}{0}{16}{0}{17}{0}{18}{0}{19}{0}{20}",
					separator, sep, StrategyId, Symbol.ToCSV(separator), Date, Index, PositionId, OpeningOrder, ExecutionDate, ExecutionPrice, LastPrice, StopPrice, LimitPrice, Action, Type, Event, TIF, Quantity, QuantityPerc, FundingStyle, Equity);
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
				return ToCSV(',');
			}
			catch (Exception e)
			{
				modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace,true);
				return "";
			}
		}


		/// <summary>
		/// Compares this order with an <see cref="OrderInfo"/> or another <see cref="PublisherOrder"/>.
		/// </summary>
		/// <param name="obj"></param>
		/// <returns></returns>
		public int CompareTo( Object obj )
		{
			try
			{
				// A PublisherOrder is copied into an OrderInfo first; any other type throws, is
				// logged, and the method reports 0 (equal).
				OrderInfo objInfo = obj as OrderInfo;
				if ( objInfo == null )
				{
					objInfo = new OrderInfo();
					( (PublisherOrder) obj ).CopyTo( objInfo );
				}

				// Priority order is Symbol, StrategyId, Index, Date, ExecutionDate, exact prices,
				// the order enums, FundingStyle, quantities, Equity, the opening and closing
				// flags, then LastPrice. PositionId and ManualOrder never affect the result.
				int result = Symbol.CompareTo( objInfo.Symbol );
				if ( result != 0 )
				{
					return result;
				}
				result = StrategyId.CompareTo( objInfo.StrategyId );
				if ( result != 0 )
				{
					return result;
				}
				result = Index.CompareTo( objInfo.Index );
				if ( result != 0 )
				{
					return result;
				}
				result = Date.CompareTo( objInfo.Date );
				if ( result != 0 )
				{
					return result;
				}
				result = ExecutionDate.CompareTo( objInfo.ExecutionDate );
				if ( result != 0 )
				{
					return result;
				}
				result = ExecutionPrice.CompareTo( objInfo.ExecutionPrice );
				if ( result != 0 )
				{
					return result;
				}
				result = StopPrice.CompareTo( objInfo.StopPrice );
				if ( result != 0 )
				{
					return result;
				}
				result = LimitPrice.CompareTo( objInfo.LimitPrice );
				if ( result != 0 )
				{
					return result;
				}
				result = Action.CompareTo( objInfo.Action );
				if ( result != 0 )
				{
					return result;
				}
				result = Type.CompareTo( objInfo.Type );
				if ( result != 0 )
				{
					return result;
				}
				result = Event.CompareTo( objInfo.Event );
				if ( result != 0 )
				{
					return result;
				}
				result = TIF.CompareTo( objInfo.TIF );
				if ( result != 0 )
				{
					return result;
				}
				result = FundingStyle.CompareTo( objInfo.FundingStyle );
				if ( result != 0 )
				{
					return result;
				}
				result = Action.CompareTo( objInfo.Action );
				if ( result != 0 )
				{
					return result;
				}
				result = Quantity.CompareTo( objInfo.Quantity );
				if ( result != 0 )
				{
					return result;
				}
				result = QuantityPerc.CompareTo( objInfo.QuantityPerc );
				if ( result != 0 )
				{
					return result;
				}
				result = Equity.CompareTo( objInfo.Equity );
				if ( result != 0 )
				{
					return result;
				}
                // Boolean.CompareTo places false before true, so when every earlier field ties, a
                // non-opening order sorts first.
                result = OpeningOrder.CompareTo(objInfo.OpeningOrder);
                if (result != 0)
                {
                    return result;
                }
                result = ClosingOrder.CompareTo(objInfo.ClosingOrder);
                if (result != 0)
                {
                    return result;
                }
                result = LastPrice.CompareTo(objInfo.LastPrice);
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
		/// Compares two <see cref="OrderInfo"/> objects just comparing key fields.
		/// </summary>
		/// <param name="obj"></param>
		/// <returns></returns>
		public int CompareTo_BasicInfo(Object obj, bool daily, int numDecimals)
		{
			try
			{
				// Accepts only an OrderInfo. A PublisherOrder argument throws
				// InvalidCastException, is logged and reported as 0. The parameters are (daily,
				// numDecimals), the reverse of PositionInfo.CompareTo_BasicInfo.
				OrderInfo objInfo = (OrderInfo)obj;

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
				result = Index.CompareTo(objInfo.Index);
				if (result != 0)
				{
					return result;
				}
				// With daily true, only the calendar day of Date counts, so orders at 09:31 and
				// 15:59 on one day tie here.
				if (daily)
				{
					result = Date.Date.CompareTo(objInfo.Date.Date);
					if (result != 0)
					{
						return result;
					}
				}
				else
				{
					result = Date.CompareTo(objInfo.Date);
					if (result != 0)
					{
						return result;
					}
				}
				// Execution times are truncated to the minute, not rounded: 10:15:02 and
				// 10:15:59.9 tie, while 10:15:59 and 10:16:00 differ.
				result = RoundDateToMinute(ExecutionDate).CompareTo(RoundDateToMinute(objInfo.ExecutionDate));
				if (result != 0)
				{
					return result;
				}
				// Prices are rounded to numDecimals with ties away from zero. With 2, values of
				// 25.005 and 25.01 tie, and a numDecimals outside 0 to 28 throws, is logged and
				// yields 0.
				result = Math.Round(ExecutionPrice, numDecimals, MidpointRounding.AwayFromZero).CompareTo(Math.Round(objInfo.ExecutionPrice, numDecimals, MidpointRounding.AwayFromZero));
				if (result != 0)
				{
					return result;
				}
				result = Math.Round(StopPrice, numDecimals, MidpointRounding.AwayFromZero).CompareTo(Math.Round(objInfo.StopPrice, numDecimals, MidpointRounding.AwayFromZero));
				if (result != 0)
				{
					return result;
				}
				result = Math.Round(LimitPrice, numDecimals, MidpointRounding.AwayFromZero).CompareTo(Math.Round(objInfo.LimitPrice, numDecimals, MidpointRounding.AwayFromZero));
				if (result != 0)
				{
					return result;
				}
				result = Action.CompareTo(objInfo.Action);
				if (result != 0)
				{
					return result;
				}
				result = Type.CompareTo(objInfo.Type);
				if (result != 0)
				{
					return result;
				}
				result = Event.CompareTo(objInfo.Event);
				if (result != 0)
				{
					return result;
				}
				result = TIF.CompareTo(objInfo.TIF);
				if (result != 0)
				{
					return result;
				}
				result = FundingStyle.CompareTo(objInfo.FundingStyle);
				if (result != 0)
				{
					return result;
				}
				result = Action.CompareTo(objInfo.Action);
				if (result != 0)
				{
					return result;
				}
				// Quantity is compared exactly. QuantityPerc, Equity, LastPrice and the opening
				// and closing flags are not checked here.
				result = Quantity.CompareTo(objInfo.Quantity);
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
		/// Compares two <see cref="OrderInfo"/> objects using the key fields
		/// </summary>
		/// <param name="obj"></param>
		/// <returns></returns>
		public int CompareTo_Key(Object obj)
		{
			try
			{
				// Identity-only order: StrategyId, Symbol, Date and Index. It leads with the same
				// fields as Key, but compares Date to the tick where Key stops at milliseconds,
				// and it adds Index.
				OrderInfo objInfo = (OrderInfo)obj;
				int result;
				result = StrategyId.CompareTo(objInfo.StrategyId);
				if (result != 0)
				{
					return result;
				}
				result = Symbol.CompareTo(objInfo.Symbol);
				if (result != 0)
				{
					return result;
				}
				result = Date.CompareTo(objInfo.Date);
				if (result != 0)
				{
					return result;
				}
				result = Index.CompareTo(objInfo.Index);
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

		#region Private Functions

		private DateTime RoundDateToMinute(DateTime date)
		{
			// Seconds and sub-second parts are dropped. The result has DateTimeKind.Unspecified,
			// which DateTime.CompareTo ignores since it compares ticks only.
			return new DateTime(date.Year, date.Month, date.Day, date.Hour, date.Minute, 0);
		}
		#endregion
	}
}
