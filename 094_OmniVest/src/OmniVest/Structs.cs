/*
 * Defines the WCF data contracts for operation results and positions. OmniVestResult carries a
 * success flag and a FaultException, and OpenPositionsResult adds a PositionInfo list that
 * AddPosition fills. PositionInfo can be built empty, from a strategy and symbol, or from a
 * DataRow. It offers copying, string keys and ids, text and CSV output, and two field-by-field
 * orderings. Position adds a strategy name and its own descriptions. Most members catch
 * exceptions, pass them to modOTError.LogError, and return an empty string, 0 or a partly filled
 * object rather than throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.ServiceModel;
using System.Runtime.Serialization;

using ZenveLor;
using TELDAREL;

namespace OmniVest
{
   /// <summary>
   /// Base result for service operations. Succeeded starts false, so a result reports failure
   /// unless a caller sets it.
   /// </summary>
   [DataContractAttribute]
   public class OmniVestResult
   {
      [DataMemberAttribute]
      public bool Succeeded;
      /// <summary>
      /// This is serialized as part of the result, so a fault can reach the client inside a
      /// returned object rather than as a thrown exception.
      /// </summary>
      [DataMemberAttribute]
      public FaultException Exception;

      public OmniVestResult()      
      {
         try
         {
            this.Succeeded = false;
            this.Exception = null;
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }
      /// <summary>
      /// Stores both values exactly as given, with no check that the flag and the exception agree.
      /// </summary>
      public OmniVestResult(bool bSucceeded, FaultException oException)
      {
         try
         {
            this.Succeeded = bSucceeded;
            this.Exception = oException;
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }
   }

   /// <summary>
   /// Result of an open-positions query. Its constructor implicitly calls base(), which leaves
   /// Succeeded false.
   /// </summary>
   [DataContractAttribute]
   public class OpenPositionsResult: OmniVestResult
   {
      [DataMemberAttribute]
      public List<PositionInfo> Positions { get; set; }

      /// <summary>
      /// The capacity only presizes the list. A negative value makes the List constructor throw;
      /// the catch handles it and leaves Positions null, so later AddPosition calls fail inside
      /// their own catch.
      /// </summary>
      public OpenPositionsResult(int capacity)
      {
         try
         {
            this.Positions = new List<PositionInfo>(capacity);
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }

      /// <summary>
      /// Appends in call order with no duplicate check.
      /// </summary>
      public void AddPosition(PositionInfo Position)
      {
         try
         {
            this.Positions.Add(Position);
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }
   }
   
   /// <summary>
   /// One position of a strategy in a symbol, with entry and exit data, quantities, P&amp;L and
   /// equity. IComparable lets a list of positions be sorted through CompareTo.
   /// </summary>
   [DataContractAttribute]
   public class PositionInfo : IComparable
   {
      [DataMemberAttribute]
      public SymbolInfo Symbol { get; set; }
		[DataMemberAttribute]
      public string Id { get; set; }
      [DataMemberAttribute]
      public int StrategyId { get; set; }
      [DataMemberAttribute]
      public int AccountId { get; set; }
		[DataMemberAttribute]
		public int PortfolioId { get; set; }
      [DataMemberAttribute]
      public DateTime EntryDate { get; set; }
      [DataMemberAttribute]
      public decimal EntryPrice { get; set; }
      [DataMemberAttribute]
      public DateTime ExitDate { get; set; }
      [DataMemberAttribute]
      public decimal ExitPrice { get; set; }
      [DataMemberAttribute]
      public int Quantity { get; set; }
      [DataMemberAttribute]
      public double QuantityPerc { get; set; }
      [DataMemberAttribute]
      public int CloseableQuantity { get; set; }
      [DataMemberAttribute]
      public double CloseableQuantityPerc { get; set; }
      [DataMemberAttribute]
      public decimal LastExecutionPrice { get; set; }
      [DataMemberAttribute]
      public decimal LastPrice { get; set; }
      [DataMemberAttribute]
      public decimal CurrentPL { get; set; }
      [DataMemberAttribute]
      public double CurrentPLPerc { get; set; }
      [DataMemberAttribute]
      public decimal RealizedPL { get; set; }
      [DataMemberAttribute]
      public double RealizedPLPerc { get; set; }
      [DataMemberAttribute]
      public decimal Equity { get; set; }
      [DataMemberAttribute]
      public byte FundingStyle { get; set; }

      /// <summary>
      /// Leaves every field at its default except Id, which becomes empty so string operations on
      /// it do not meet null.
      /// </summary>
      public PositionInfo()
      {
         try
         {
			   this.Id = String.Empty;
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }
      public PositionInfo(int strategyId, SymbolInfo symbol)
      {
         try
         {
            this.Symbol = symbol;
            this.StrategyId = strategyId;
            this.Id = String.Empty;
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }
      /// <summary>
      /// Maps columns by name. Field&lt;T&gt; throws when a value-type column is DBNull or has a
      /// different type, and the catch stops the copy there, leaving that field and all later ones
      /// at their defaults. A DBNull Id column gives a null Id. AccountId, PortfolioId and
      /// LastExecutionPrice are not read from the row.
      /// </summary>
      public PositionInfo(DataRow position)
      {
         try
         {
            // The Type column must hold a byte, because Field<byte> cannot unbox an int; the byte
            // is then cast to enuSymbolType. The third SymbolInfo argument is passed as an empty
            // string.
            this.Symbol = new SymbolInfo(position.Field<string>("Symbol"), position.Field<string>("Country"), "", (enuSymbolType)position.Field<byte>("Type"));
            this.StrategyId = position.Field<int>("StrategyId");
            this.EntryDate = position.Field<DateTime>("EntryDate");
				this.Id = position.Field<string>("Id");
            this.EntryPrice = position.Field<decimal>("EntryPrice");
            this.Quantity = position.Field<int>("Quantity");
            this.QuantityPerc = position.Field<double>("QuantityPerc");
            this.CloseableQuantity = position.Field<int>("CloseableQuantity");
            this.CloseableQuantityPerc = position.Field<double>("CloseableQuantityPerc");
            this.ExitDate = position.Field<DateTime>("ExitDate");
            this.ExitPrice = position.Field<decimal>("ExitPrice");
            this.LastPrice = position.Field<decimal>("LastPrice");
            this.CurrentPL = position.Field<decimal>("CurrentPL");
            this.CurrentPLPerc = position.Field<double>("CurrentPLPerc");
            this.RealizedPL = position.Field<decimal>("RealizedPL");
            this.RealizedPLPerc = position.Field<double>("RealizedPLPerc");
            this.Equity = position.Field<decimal>("Equity");
            this.FundingStyle = position.Field<byte>("FundingStyle");
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }

      /// <summary>
      /// Copies every property onto an existing instance, one field at a time, assigning Symbol as
      /// it is rather than rebuilding it. A null target throws on the first assignment; the catch
      /// handles it and nothing is copied.
      /// </summary>
      public void CopyTo(PositionInfo positionTo)
      {
         try
         {
            positionTo.Symbol = this.Symbol;
            positionTo.StrategyId = this.StrategyId;
            positionTo.AccountId = this.AccountId;
				positionTo.PortfolioId = this.PortfolioId;
            positionTo.EntryDate = this.EntryDate;
				positionTo.Id = this.Id;
            positionTo.EntryPrice = this.EntryPrice;
            positionTo.Quantity = this.Quantity;
            positionTo.QuantityPerc = this.QuantityPerc;
            positionTo.CloseableQuantity = this.CloseableQuantity;
            positionTo.CloseableQuantityPerc = this.CloseableQuantityPerc;
            positionTo.ExitDate = this.ExitDate;
            positionTo.ExitPrice = this.ExitPrice;
            positionTo.LastPrice = this.LastPrice;
            positionTo.CurrentPL = this.CurrentPL;
            positionTo.CurrentPLPerc = this.CurrentPLPerc;
            positionTo.RealizedPL = this.RealizedPL;
            positionTo.RealizedPLPerc = this.RealizedPLPerc;
            positionTo.Equity = this.Equity;
            positionTo.FundingStyle = this.FundingStyle;
            positionTo.LastExecutionPrice = this.LastExecutionPrice;
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }

      /// <summary>
      /// Joins the symbol key, the entry time to the second and the strategy id with semicolons, so
      /// strategy 7 ends the key with ";7". There is no try/catch, so a null Symbol throws to the
      /// caller. Two positions that differ only below one second of entry time share a key.
      /// </summary>
      public string Key
      {
         get
         {
            return Symbol.Key + ";" + 
                   this.EntryDate.ToString("yyyyMMddHHmmss") + ";" +
                   StrategyId.ToString("0");
         }
      }

      /// <summary>
      /// Gives strategy id, symbol, entry date and quantity, separated by semicolons. The date uses
      /// the current culture's default format because String.Format is given no format for it.
      /// </summary>
      public string VeryShortDescription()
      {
         try
         {
            return String.Format("{0};{1};{2};{3}", 
                                 this.StrategyId, Symbol.Symbol.ToString(), this.EntryDate, this.Quantity);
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
            return String.Format("StrategyId={0},Symbol={1},EntryDate={2},ExitDate{3},Quantity={4}",
                                 this.StrategyId, Symbol.Symbol, this.EntryDate, this.ExitDate, this.Quantity);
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
            return String.Format("StrategyId={0},StrategyName={1},Symbol={2},EntryDate={3},ExitDate{4},Quantity={5}",
                                 this.StrategyId, strategyName, Symbol.Symbol, this.EntryDate, this.ExitDate, this.Quantity);
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            return "";
         }
      }
      /// <summary>
      /// Full one-line dump of the position. A null Symbol throws on ToString; the catch handles it
      /// and the method returns an empty string.
      /// </summary>
      public override string ToString()
      {
         try
         {
            return String.Format("StrategyId={0},{1},EntryDate={2},EntryPrice={3},ExitDate={4},ExitPrice={5},Quantity={6},QuantityPerc={7},CloseableQuantity={8},CloseableQuantityPerc={9},LastExecutionPrice={10},LastPrice={11},CurrentPL={12},RealizedPL={13},FundingStyle={14},Equity={15}", 
                                 this.StrategyId, this.Symbol.ToString(), 
                                 this.EntryDate, this.EntryPrice, this.ExitDate, this.ExitPrice, 
                                 this.Quantity, this.QuantityPerc,
                                 this.CloseableQuantity, this.CloseableQuantityPerc,
                                 this.LastExecutionPrice, this.LastPrice,
                                 this.CurrentPL, this.RealizedPL, 
                                 this.FundingStyle, this.Equity);
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            return "";
         }
      }
      /// <summary>
      /// Columns in order: StrategyId, the symbol's own CSV, EntryDate, Id, Quantity, QuantityPerc,
      /// CloseableQuantity, CloseableQuantityPerc, Equity, EntryPrice, ExitDate, ExitPrice,
      /// LastPrice, RealizedPL, RealizedPLPerc, CurrentPL, CurrentPLPerc, FundingStyle and a
      /// constant 0. Placeholders 0 and 1 are the separator and the quote, so the columns start at
      /// argument 2.
      /// </summary>
      public string ToCSV(char separator)
      {
         try
         {
            // Only Id is wrapped in this quote. With ',' an id A;B is written as "A;B", while with
            // '\t' it is written bare.
            string Bar = (separator != '\t') ? "\"" : String.Empty;
            
            return String.Format("{2}{0}{3}{0}{4}{0}{1}{5}{1}{0}{6}{0}{7}{0}{8}{0}{9}{0}{10}{0}{11}{0}{12}{0}{13}{0}{14}{0}{15}{0}{16}{0}{17}{0}{18}{0}{19}{0}{20}",
                                 separator, Bar,
                                 this.StrategyId, this.Symbol.ToCSV(), 
                                 this.EntryDate, this.Id,
                                 this.Quantity, this.QuantityPerc, 
                                 this.CloseableQuantity, this.CloseableQuantityPerc, 
                                 this.Equity,
                                 this.EntryPrice, this.ExitDate, this.ExitPrice, this.LastPrice, this.RealizedPL, this.RealizedPLPerc, 
                                 this.CurrentPL, this.CurrentPLPerc, 
                                 this.FundingStyle, 0);
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            return "";
         }
      }
      /// <summary>
      /// Comma-separated form of ToCSV(char).
      /// </summary>
      public string ToCSV()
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
     /// Builds an id from this position's strategy and symbol plus the given opening time and
     /// direction. It does not assign the result to Id.
     /// </summary>
     public string ConstructId(DateTime openingOrderDate, int direction)
     {
        try
        {
           return ConstructId(this.StrategyId, this.Symbol, openingOrderDate, direction);
        }
        catch (Exception ex)
        {
           modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
           return "";
        }
     }
     /// <summary>
     /// Joins six parts with semicolons: the opening time as yyyyMMddHHmmss, the side, the symbol
     /// country, the symbol type as a number, the symbol, and the strategy id. Direction 3 gives L,
     /// -2 gives S and 0 gives U. A null symbol throws; the catch handles it and the method returns
     /// an empty string.
     /// </summary>
     public static string ConstructId(int strategyId, SymbolInfo symbol, DateTime openingOrderDate, int direction)
     {
        try
        {
           return openingOrderDate.ToString("yyyyMMddHHmmss") + ";" + 
                  ((direction > 0) ? "L" : ((direction < 0) ? "S" : "U")) + ";" +
                  symbol.Country + ";" +
                  ((byte)symbol.Type) + ";" +
                  symbol.Symbol + ";" +
                  strategyId.ToString("0"); 
        }
        catch (Exception ex)
        {
           modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
           return "";
        }
     }

      /// <summary>
      /// Compares, in turn, Symbol, StrategyId, EntryDate, EntryPrice, closeable quantity and its
      /// percent, exit date and price, current and realized P&amp;L with their percents, Quantity,
      /// QuantityPerc, Equity and LastPrice, and returns the first nonzero result. Id, AccountId,
      /// PortfolioId, FundingStyle and LastExecutionPrice do not affect the order. An argument that
      /// is null or not a PositionInfo, or a null Symbol, throws inside the try, so such pairs
      /// compare as equal (0).
      /// </summary>
      public int CompareTo(object obj)
      {
         try
         {
            PositionInfo position = (PositionInfo) obj;
            
            int Result = this.Symbol.CompareTo(position.Symbol);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.StrategyId.CompareTo(position.StrategyId);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.EntryDate.CompareTo(position.EntryDate);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.EntryPrice.CompareTo(position.EntryPrice);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.CloseableQuantity.CompareTo(position.CloseableQuantity);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.CloseableQuantityPerc.CompareTo(position.CloseableQuantityPerc);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.ExitDate.CompareTo(position.ExitDate);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.ExitPrice.CompareTo(position.ExitPrice);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.CurrentPL.CompareTo(position.CurrentPL);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.CurrentPLPerc.CompareTo(position.CurrentPLPerc);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.RealizedPL.CompareTo(position.RealizedPL);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.RealizedPLPerc.CompareTo(position.RealizedPLPerc);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.Quantity.CompareTo(position.Quantity);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.QuantityPerc.CompareTo(position.QuantityPerc);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.Equity.CompareTo(position.Equity);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.LastPrice.CompareTo(position.LastPrice);
            if (Result != 0)
            {
               return Result;
            }
            return 0;
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            return 0;
         }
      }

      /// <summary>
      /// Looser comparison over a subset of fields: symbol, strategy, entry date, entry price,
      /// closeable quantity, exit date, exit price, realized P&amp;L and quantity. Percentages,
      /// current P&amp;L, equity and last price are ignored. Errors return 0, as in CompareTo.
      /// </summary>
      public int CompareTo_BasicInfo(object obj)
      {
         try
         {
            PositionInfo position = (PositionInfo)obj;

            int Result = this.Symbol.CompareTo(position.Symbol);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.StrategyId.CompareTo(position.StrategyId);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.EntryDate.CompareTo(position.EntryDate);
            if (Result != 0)
            {
               return Result;
            }
            // Rounds to 4 decimals before comparing, so 10.12341 and 10.12344 both become 10.1234
            // and compare equal. Math.Round on a decimal rounds midpoints to even, so 1.00005
            // becomes 1.0000.
            Result = Math.Round(this.EntryPrice, 4).CompareTo(Math.Round(position.EntryPrice, 4));
            if (Result != 0)
            {
               return Result;
            }
            Result = this.CloseableQuantity.CompareTo(position.CloseableQuantity);
            if (Result != 0)
            {
               return Result;
            }
            Result = this.ExitDate.CompareTo(position.ExitDate);
            if (Result != 0)
            {
               return Result;
            }
            Result = Math.Round(this.ExitPrice, 4).CompareTo(Math.Round(position.ExitPrice, 4));
            if (Result != 0)
            {
               return Result;
            }
            // Realized P&L gets the same 4-decimal rounding as the prices.
            Result = Math.Round(this.RealizedPL, 4).CompareTo(Math.Round(position.RealizedPL, 4));
            if (Result != 0)
            {
               return Result;
            }
            Result = this.Quantity.CompareTo(position.Quantity);
            if (Result != 0)
            {
               return Result;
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
   /// A PositionInfo that also carries the name of its strategy for display.
   /// </summary>
   [DataContractAttribute]
   public class Position : PositionInfo
   {
      [DataMemberAttribute]
      public string StrategyName;

      /// <summary>
      /// The base constructor sets the symbol, the strategy id and an empty Id before the name is
      /// stored.
      /// </summary>
      public Position(int strategyId, string strategyName, SymbolInfo symbol)
         : base(strategyId, symbol)
      {
         try
         {
            this.StrategyName = strategyName;
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }
      /// <summary>
      /// The base constructor fills the row fields first. If it stopped on an error, the name is
      /// still stored here.
      /// </summary>
      public Position(string strategyName, DataRow positionRow) : base(positionRow)
      {
         try
         {
            this.StrategyName = strategyName;
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
         }
      }

      /// <summary>
      /// This hides the base method rather than overriding it, so a Position held in a PositionInfo
      /// variable uses the base version, which has no name.
      /// </summary>
      public string VeryShortDescription()
      {
         try
         {
            return String.Format("{0};{1};{2};{3};{4}", 
                                 this.StrategyId, StrategyName, Symbol.Symbol.ToString(), this.EntryDate, this.Quantity);
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            return "";
         }
      }
      /// <summary>
      /// Also hides the base method. It formats like the base ShortDescription(string) but takes
      /// the name from StrategyName.
      /// </summary>
      public string ShortDescription()
      {
         try
         {
            return String.Format("StrategyId={0},StrategyName={1},Symbol={2},EntryDate={3},ExitDate{4},Quantity={5}",
                                 this.StrategyId, this.StrategyName, Symbol.Symbol.ToString(), this.EntryDate, this.ExitDate, this.Quantity);
         }
         catch (Exception ex)
         {
            modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            return "";
         }
      }
   }
}   
