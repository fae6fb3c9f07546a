#region using directives

using System;
using System.Data;
using System.Runtime.Serialization;

using ZenveLor;

using TELDAREL;

#endregion

/**
	\mainpage Order information for internal and external use


	<img src='OrderInfo.png'>	

**/

namespace StrategyRunner
{
	/// <summary>
	///		\brief Order info.
	///		
	///   		Can be used as DTO
	/// 
	///			Data Transfer Object (DTO) class for performance purposes.
	///			It must be possible to serialize the order information from the server to the clients and 
	///			from the client to the server.
	/// 
	///			Clients append new orders to their CSV order files, and 
	///			every now and a then the clients upload their order files to the server.
	///			The server can then consataneted all the new files with the current order files.
	///			Accidentially added duplicate orders will be ignored.	
	/// 
	/// </summary>
	[DataContract]
	public class OrderInfo: IComparable
	{
		public OrderInfo()
		{
		}

		/// <summary>
		/// Create a new OrderInfo object.
		/// </summary>
		/// <param name="strategyId">Strategy Id</param>
		/// <param name="symbol">Symbol</param>
		public OrderInfo(int strategyId, SymbolInfo symbol)
		{
			try
			{
				Symbol = symbol;

				StrategyId = strategyId;
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }
		}

		/// <summary>
		/// Create a new OrderInfo object.
		/// </summary>
		/// <param name="order">Order data as a DataRow</param>
		/// <param name="systems">Data row contains system orders (with a SystemId field).</param>
		public OrderInfo(DataRow order, bool systems)
		{
			m_orderDate = DateTime.MinValue;
			m_key = string.Empty;

			try
			{
				// The Type column is read as a byte and cast to enuSymbolType, so the column must
				// hold a byte; any other column type makes Field<byte> throw, the catch logs it,
				// and the rest of the fields stay at their defaults with an empty key.
				Symbol = new SymbolInfo(order.Field<string>("Symbol"), order.Field<string>("Country"), order.Field<string>("Exchange"), (enuSymbolType)order.Field<byte>("Type")); // Type could be varchar in DB, so GetField will fail.

				// System rows carry SystemId and a ManualOrder flag; strategy rows carry
				// StrategyId and are always treated as non-manual.
				if (systems)
				{
					StrategyId = order.Field<int>("SystemId");
					ManualOrder = order.Field<bool>("ManualOrder");
				}
				else
				{
					StrategyId = order.Field<int>("StrategyId");
					ManualOrder = false;
				}

				// Field<T> throws on a DBNull for a value type, so every numeric, date and bool
				// column read here must be non-null in the row.
				PositionId = order.Field<string>("PositionId");
				Index = order.Field<int>("OrderIndex");
				Date = order.Field<DateTime>("OrderDate");
				ExecutionDate = order.Field<DateTime>("ExecutionDate");
				ExecutionPrice = order.Field<decimal>("ExecutionPrice");
				StopPrice = order.Field<decimal>("StopPrice");
				LimitPrice = order.Field<decimal>("LimitPrice");
				Action = (IOrder.enuOrderAction)order.Field<byte>("OrderAction");
				Type = (IOrder.enuOrderType)order.Field<byte>("OrderType");
				Event = (IOrder.enuOrderEvent)order.Field<byte>("OrderEvent");
				TIF = (IOrder.enuTimeInForce)order.Field<byte>("TIF");
				FundingStyle = order.Field<byte>("FundingStyle");
				Action = (IOrder.enuOrderAction)order.Field<byte>("OrderAction");
				Quantity = order.Field<int>("Quantity");
				QuantityPerc = order.Field<double>("QuantityPerc");
				Equity = order.Field<decimal>("Equity");
				// ClosingOrder is always the inverse of OpeningOrder for orders loaded from a row.
				OpeningOrder = order.Field<bool>("OpeningOrder");
				ClosingOrder = !OpeningOrder;
				LastPrice = order.Field<decimal>("LastPrice");

				// Symbol, StrategyId and Date are all set by this point, so the key is complete.
				// The Date setter has already built a key once, and this call rebuilds it after
				// the remaining fields.
				BuildKey();
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }
		}

		/// <summary>
		/// Copies every field, including the private key, onto an existing instance. AccountId,
		/// PortfolioId and DataXML are not copied. Symbol is assigned by reference, so both orders
		/// share one SymbolInfo.
		/// </summary>
		public void CopyTo(OrderInfo orderTo)
		{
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
				// The key is copied directly, so the target keeps the source key even though its
				// Date setter rebuilt one from the target's own Symbol.
				orderTo.m_key = m_key;
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }
		}

		/// <summary>
		/// Key built from the order date, symbol, and strategy Id
		/// </summary>
		public string Key
		{
			// An empty key means BuildKey never ran with a non-null Symbol. Such an order must not
			// be used where a key is needed, so this throws instead of returning an empty string.
			get
			{
				if (m_key == string.Empty)
					throw new Exception(ShortDescription() + ": Empty order key.");

				return (m_key);
			}
		}

		/// <summary>
		/// Security symbol
		/// </summary>
		[DataMember]
		public SymbolInfo Symbol { get; set; }
		/// <summary>
		/// ID of the position
		/// </summary>
		public string PositionId { get; set; }
		/// <summary>
		/// ID of the trading system
		/// </summary>
		[DataMember]
		public int StrategyId { get; set; }
		/// <summary>
		/// True for manual orders.
		/// </summary>
		public bool ManualOrder { get; set; }
		/// <summary>
		/// ID of the account on which to trade
		/// </summary>
		public int AccountId { get; set; }
		/// <summary>
		/// ID of the portfolio on which to trade
		/// </summary>
		public int PortfolioId { get; set; }
		/// <summary>
		/// Non-unique sequence order number for orders on the same day, which can only arrive at once (such as from pyramiding)
		/// </summary>
		public int Index { get; set; }
		/// <summary>
		/// This order opens a new position
		/// </summary>
		public bool OpeningOrder { get; set; }
		/// <summary>
		/// This order closes a position
		/// </summary>
		public bool ClosingOrder { get; set; }
		/// <summary>
		/// Order date and time to accommodate for intraday data
		/// </summary>
		[DataMember]
		public DateTime Date
		{
            get { return m_orderDate; }
			// Each assignment rebuilds the key. An order created with a null Symbol keeps an empty
			// key until Date is set again after Symbol.
			set { m_orderDate = value; BuildKey(); }
		}
		/// <summary>
		/// Order execution date as reported by the brokerage. The .NET date should always have a zero time value because execution is assumed at the open
		/// </summary>
		[DataMember]
		public DateTime ExecutionDate { get; set; }
		/// <summary>
		/// Execution price as reported by the brokerage
		/// </summary>
		public decimal ExecutionPrice { get; set; }
        /// <summary>
        /// The latest price of the security
        /// </summary>
        public decimal LastPrice { get; set; }
		/// <summary>
		/// If a stop order, such as StopMkt or LimitIfTouched, this is the trigger price
		/// </summary>
		public decimal StopPrice { get; set; }
		/// <summary>
		/// The limit price in case of a Limit order
		/// </summary>
		public decimal LimitPrice { get; set; }
		/// <summary>
		/// What kind of the order to place
		/// </summary>
		[DataMember]
		public IOrder.enuOrderAction Action { get; set; }
		/// <summary>
		/// Whether this is a Limit or Market order.
		/// </summary>
		[DataMember]
		public IOrder.enuOrderType Type { get; set; }
		/// <summary>
		/// Whether this is a Market, Scale In, Stop Loss or Profit Target order.
		/// </summary>
		[DataMember]
		public IOrder.enuOrderEvent Event { get; set; }
		/// <summary>
		/// Time in Force of the order.
		/// </summary>
		public IOrder.enuTimeInForce TIF { get; set; }
        /// <summary>
        /// Order quantity
        /// </summary>
        public int Quantity { get; set; }
		/// <summary>
		/// Position quantity as percentage of the equity.
		/// </summary>
		public double QuantityPerc { get; set; }
		/// <summary>
		/// If and which collateral should be locked for this order (type CashTransactionsType in OTModel2), if any
		/// </summary>
		public byte FundingStyle { get; set; }
        /// <summary>
        /// For reports.
        /// </summary>
        public decimal Equity { get; set; }
		/// <summary>
		/// In XML format
		/// </summary>
		[DataMember]
		public string DataXML { get; set; }

		/// <summary>
		/// True only for Buy and SellShort. Every other action counts as a non-entry order.
		/// </summary>
		public bool EntryOrder
		{
			get
			{
				return (Action == IOrder.enuOrderAction.enuBuy || Action == IOrder.enuOrderAction.enuSellShort);
			}
		}

		/// <summary>
		/// Short description
		/// </summary>
		public string VeryShortDescription()
		{
			try
			{
				// If Symbol is null, this throws inside the try, the error is logged, and an empty
				// string is returned.
				return (string.Format("{0};{1};{2};{3}", StrategyId, Symbol.Symbol.ToString(), Action, Date));
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (""); }
		}

		/// <summary>
		/// Short description
		/// </summary>
		public string ShortDescription()
		{
			try
			{
				return (string.Format("StrategyId={0},Symbol={1},OrderDate={2},Action={3},ExecutionDate={4}", StrategyId, Symbol.Symbol.ToString(), Date, Action, ExecutionDate));
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (""); }
		}

		/// <summary>
		/// Short description
		/// </summary>
		public string ShortDescription(string strategyName)
		{
			try
			{
				return (string.Format("StrategyId={0},StrategyName={1},Symbol={2},OrderDate={3},Action={4},ExecutionDate={5}", StrategyId, strategyName, Symbol.ToString(), Date, Action, ExecutionDate));
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (""); }
		}

		/// <summary>
		/// Dump
		/// </summary>
		/// <returns>String of message</returns>
		public override string ToString()
		{
			try
			{
				return (string.Format("StrategyId={0},{1},Date={2},Index={3},PositionId={4},OpeningOrder={5},ExecutionDate={6},ExecutionPrice={7},LastPrice={8},StopPrice={9},LimitPrice={10},Action={11},Type={12},Event={13},TIF={14},Quantity={15},QuantityPerc={16},FundingStyle={17},Equity={18}", StrategyId, Symbol.ToString(), Date, Index, PositionId, OpeningOrder, ExecutionDate, ExecutionPrice, LastPrice, StopPrice, LimitPrice, Action, Type, Event, TIF, Quantity, QuantityPerc, FundingStyle, Equity));
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (""); }
		}

		/// <summary>
		/// Returns a comma separated list of the order
		/// </summary>
		/// <returns></returns>
		public string ToCSV(char separator)
		{
			try
			{
				// Tab-separated output leaves PositionId unquoted. Any other separator wraps
				// PositionId in double quotes, because it is free text and may contain the
				// separator.
				string strDoubleQuote = (separator == '\t') ? string.Empty : "\"";

				// Field order: StrategyId, the symbol fields, Date, Index, quoted PositionId,
				// OpeningOrder, ExecutionDate, prices, enums, Quantity, QuantityPerc,
				// FundingStyle, Equity. A reader of these files depends on this order.
				return (string.Format("{2}{0}{3}{0}{4}{0}{5}{0}{1}{6}{1}{0}{7}{0}{8}{0}{9}{0}{10}{0}{11}{0}{12}{0}{13}{0}{14}{0}{15}{0}{16}{0}{17}{0}{18}{0}{19}{0}{20}", separator, strDoubleQuote, StrategyId, Symbol.ToCSV(separator), Date, Index, PositionId, OpeningOrder, ExecutionDate, ExecutionPrice, LastPrice, StopPrice, LimitPrice, Action, Type, Event, TIF, Quantity, QuantityPerc, FundingStyle, Equity));
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (""); }
		}

		/// <summary>
		/// Returns a comma separated list of the order
		/// </summary>
		/// <returns></returns>
		public string ToCSV()
		{
			try
			{
				return (this.ToCSV(','));
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (""); }
		}

		/// <summary>
		/// Implementation of the IComparable interface
		/// </summary>
		/// <param name="obj"></param>
		/// <returns></returns>
		public int CompareTo(object obj)
		{
			// This is a full value comparison, so two orders compare equal only if all listed
			// fields match. A non-OrderInfo argument, or a null Symbol, is logged and reported as
			// equal (0).
			try
			{
				OrderInfo oi = (OrderInfo) obj;
				int res;

				// Sorting starts with Symbol and then StrategyId. CompareTo_Key uses the opposite
				// order.
				res = Symbol.CompareTo(oi.Symbol);
				if (res != 0)
					return (res);

				res = StrategyId.CompareTo(oi.StrategyId);
				if (res != 0)
					return (res);

				res = Date.CompareTo(oi.Date);
				if (res != 0)
					return (res);

				res = ExecutionDate.CompareTo(oi.ExecutionDate);
				if (res != 0)
					return (res);

				res = ExecutionPrice.CompareTo(oi.ExecutionPrice);
				if (res != 0)
					return (res);

				res = StopPrice.CompareTo(oi.StopPrice);
				if (res != 0)
					return (res);

				res = LimitPrice.CompareTo(oi.LimitPrice);
				if (res != 0)
					return (res);

				res = Action.CompareTo(oi.Action);
				if (res != 0)
					return (res);

				res = Type.CompareTo(oi.Type);
				if (res != 0)
					return (res);

				res = Event.CompareTo(oi.Event);
				if (res != 0)
					return (res);

				res = TIF.CompareTo(oi.TIF);
				if (res != 0)
					return (res);

				res = FundingStyle.CompareTo(oi.FundingStyle);
				if (res != 0)
					return (res);

				res = Action.CompareTo(oi.Action);
				if (res != 0)
					return (res);

				res = Quantity.CompareTo(oi.Quantity);
				if (res != 0)
					return (res);

				res = QuantityPerc.CompareTo(oi.QuantityPerc);
				if (res != 0)
					return (res);

				res = Equity.CompareTo(oi.Equity);
				if (res != 0)
					return (res);

				res = OpeningOrder.CompareTo(oi.OpeningOrder);
				if (res != 0)
					return (res);

				res = ClosingOrder.CompareTo(oi.ClosingOrder);
				if (res != 0)
					return (res);

				res = LastPrice.CompareTo(oi.LastPrice);
				if (res != 0)
					return (res);

				return (0);
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (0); }
		}

		/// <summary>
		/// Implementation of the IComparable interface
		/// </summary>
		/// <param name="obj"></param>
		/// <returns></returns>
		public int CompareTo_BasicInfo(object obj, bool daily, int numDecimals)
		{
			// This is a looser match used to spot the same order arriving twice. It ignores
			// Equity, QuantityPerc, flags and LastPrice. It compares Date by calendar day when
			// daily is true, ExecutionDate to the minute, and prices after rounding.
			try
			{
				OrderInfo oi = (OrderInfo) obj;
				int res;

				res = Symbol.CompareTo(oi.Symbol);
				if (res != 0)
					return (res);

				res = StrategyId.CompareTo(oi.StrategyId);
				if (res != 0)
					return (res);

				res = Index.CompareTo(oi.Index);
				if (res != 0)
					return (res);

				if (daily)
				{
					// Only the day part is compared here, so 10:15 and 16:00 on the same day are
					// treated as equal.
					res = Date.Date.CompareTo(oi.Date.Date);
					if (res != 0)
						return (res);
				}
				else
				{
					res = Date.CompareTo(oi.Date);
					if (res != 0)
						return (res);
				}

				// Seconds and milliseconds are dropped, so 09:30:59 and 09:30:01 count as the same
				// minute.
				res = RoundDateToMinute(ExecutionDate).CompareTo(RoundDateToMinute(oi.ExecutionDate));
				if (res != 0)
					return (res);

				// Prices are rounded half away from zero to numDecimals places. With numDecimals
				// 2, 10.125 becomes 10.13 and 10.124 becomes 10.12.
				res = Math.Round(ExecutionPrice, numDecimals, MidpointRounding.AwayFromZero).CompareTo(Math.Round(oi.ExecutionPrice, numDecimals, MidpointRounding.AwayFromZero));
				if (res != 0)
					return (res);

				res = Math.Round(StopPrice, numDecimals, MidpointRounding.AwayFromZero).CompareTo(Math.Round(oi.StopPrice, numDecimals, MidpointRounding.AwayFromZero));
				if (res != 0)
					return (res);

				res = Math.Round(LimitPrice, numDecimals, MidpointRounding.AwayFromZero).CompareTo(Math.Round(oi.LimitPrice, numDecimals, MidpointRounding.AwayFromZero));
				if (res != 0)
					return (res);

				res = Action.CompareTo(oi.Action);
				if (res != 0)
					return (res);

				res = Type.CompareTo(oi.Type);
				if (res != 0)
					return (res);

				res = Event.CompareTo(oi.Event);
				if (res != 0)
					return (res);

				res = TIF.CompareTo(oi.TIF);
				if (res != 0)
					return (res);

				res = FundingStyle.CompareTo(oi.FundingStyle);
				if (res != 0)
					return (res);

				res = Action.CompareTo(oi.Action);
				if (res != 0)
					return (res);

				res = Quantity.CompareTo(oi.Quantity);
				if (res != 0)
					return (res);

				return (0);
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (0); }
		}

		/// <summary>
		/// Compares only the fields that identify an order: StrategyId, Symbol, Date and Index. Two
		/// orders that differ only in prices or quantities compare equal.
		/// </summary>
		public int CompareTo_Key(object obj)
		{
			try
			{
				OrderInfo oi = (OrderInfo) obj;
				int res;

				// By Id first as this is the key
				res = StrategyId.CompareTo(oi.StrategyId);
				if (res != 0)
					return (res);

				// Than symbol
				res = Symbol.CompareTo(oi.Symbol);
				if (res != 0)
					return (res);

				// Than Date
				res = Date.CompareTo(oi.Date);
				if (res != 0)
					return (res);

				// Than Index for when orders follow each other, like pyramiding, from the same system
				res = Index.CompareTo(oi.Index);
				if (res != 0)
					return (res);

				return (0);
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (0); }
		}

		/// <summary>
		/// Round the date and time to whole minutes
		/// </summary>
		/// <param name="date"></param>
		/// <returns></returns>
		private DateTime RoundDateToMinute(DateTime date)
		{
			// The time is truncated rather than rounded, and Kind is not carried over. For
			// example, 09:30:59.900 becomes 09:30:00.
			return (new DateTime(date.Year, date.Month, date.Day, date.Hour, date.Minute, 0));
		}

		/// <summary>
		/// Key format is StrategyId;SymbolKey;yyyyMMddHHmmss.fff. For example, 7, key X and
		/// 2:05:09.5 pm give "7;X;20..._140509.500" with the date digits in front. When Symbol is
		/// null, the previous key is kept.
		/// </summary>
		private void BuildKey()
		{
			if (Symbol != null)
				m_key = (StrategyId.ToString("0") + ";" + Symbol.Key + ";" + Date.ToString("yyyyMMddHHmmss.fff"));
		}

		[OnDeserialized]
		private void OnDeserialized(StreamingContext context)
		{
			if (m_key == null)
				m_key = string.Empty;
			BuildKey();
		}
		#region Private

		/// <summary>
		/// Initialised here as well as in the row constructor, because the parameterless and
		/// (strategyId, symbol) constructors do not set it.
		/// </summary>
		private DateTime m_orderDate = DateTime.MinValue;
        private string m_key = string.Empty;

		#endregion
	}

	/// <summary>
	///		\brief Order info.
	///		
	/// Can be used as DTO
	/// 
	/// </summary>
	[DataContract]
	public class Order: OrderInfo
	{
		/// <summary>
		/// When the order came from a system, this will by default not be set.
		/// To be able to write a proper CSV file, in the form of "Name" or "Id", 
		/// this must be set.
		/// </summary>
		[DataMember]
		public string StrategyName;

		/// <summary>
		/// Create a new Order object.
		/// </summary>
		public Order(int strategyId, string strategyName, SymbolInfo symbol)
			: base(strategyId, symbol)
		{
			try
			{
				StrategyName = strategyName;
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }
		}

		/// <summary>
		/// Create a new Order object.
		/// </summary>
		/// <param name="strategyName">Positon source name</param>
		/// <param name="orderRow">Order data as a DataRow</param>
		/// <param name="systems">Data row contains system orders (with a SystemId field).</param>
		public Order(string strategyName, DataRow orderRow, bool systems)
			: base(orderRow, systems)
		{
			try
			{
				StrategyName = strategyName;
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }
		}

		#region Functions

		/// <summary>
		/// Short description
		/// </summary>
		new public string VeryShortDescription()
		{
			try
			{
				return (string.Format("{0};{1};{2};{3};{4}", StrategyId, StrategyName, Symbol.Symbol.ToString(), Action, Date));
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (""); }
		}

		/// <summary>
		/// Short description
		/// </summary>
		new public string ShortDescription()
		{
			try
			{
				return (string.Format("StrategyId={0},StrategyName={1},Symbol={2},Action={3},OrderDate={4},ExecutionDate={5}", StrategyId, StrategyName, Symbol.Symbol.ToString(), Action, Date, ExecutionDate));
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); return (""); }
		}
		#endregion
	}
}
