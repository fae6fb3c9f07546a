/*
 * Defines three WCF data contracts. The first is a portfolio-setting result that holds positions
 * with their opening and closing orders. The second is an account-loading result that carries an
 * XML string. The third is a position type that adds a trade-plan name to the base position. Each
 * constructor wraps its assignments in try/catch and reports failures through modOTError.LogError
 * rather than throwing, so construction still yields an object. PublisherPosition extends the base
 * class's comparisons and adds text descriptions, using the trade-plan name as the final
 * tie-break.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Data;
using ZenveLor;

namespace OmniVest
{
    #region Set Portfolio
    /// <summary>
    /// Carries positions together with the orders that open and close them, each list serialized as
    /// a data member.
    /// </summary>
    [DataContract]
    public class SetClientOpenPositionsResult : OmniVestResult
    {
        [DataMember]
        public List<Position> Positions { get; set; }
        
        [DataMember]
        public List<Order> OpeningOrders { get; set; }

        [DataMember]
        public List<Order> ClosingOrders { get; set; }

        /// <summary>
        /// Starts all three lists empty so code building a result can add to them without null
        /// checks; DataContractSerializer does not run constructors when deserializing, so a
        /// received instance holds only what the payload carried.
        /// </summary>
        public SetClientOpenPositionsResult()
        {
            try
            {
                this.Positions = new List<Position>();
                this.OpeningOrders = new List<Order>();
                this.ClosingOrders = new List<Order>();
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }

        }
    }
    #endregion

    #region Load Account
    [DataContract]
    public class LoadAccountResult : OmniVestResult
    {
        /// <summary>
        /// Account data as XML text; the parameterless constructor leaves it as an empty string,
        /// while the other constructor stores whatever it is given, null included.
        /// </summary>
        [DataMember]
        public string Xml;

        public LoadAccountResult()
        {
            try
            {
                this.Xml = string.Empty;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }

        public LoadAccountResult(string sXml)
        {
            try
            {
                this.Xml = sXml;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }
    }
    #endregion

    #region Publisher Position

    [DataContract]
    public class PublisherPosition : Position, IComparable
    {
        #region Public Fields

        [DataMember]
        public string TradePlanName;

        #endregion

        #region Public Methods

        #region Constructors

        /// <summary>
        /// Builds a position from a database row: the base receives an empty strategy name, and
        /// TradePlanName is read from the row's TradePlanName column, which yields null when that
        /// column holds DBNull.
        /// </summary>
        public PublisherPosition(DataRow positionRow)
            : base("", positionRow)
        {
            try
            {
                this.TradePlanName = positionRow.Field<string>("TradePlanName");
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }

        public PublisherPosition(int strategyId, string strategyName, string tradePlanName, TELDAREL.SymbolInfo symbol)
            : base(strategyId, strategyName, symbol)
        {
            try
            {
                this.TradePlanName = tradePlanName;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }

        /// <summary>
        /// Unlike the row-only constructor, the trade-plan name here comes from the caller and is
        /// not read from the row.
        /// </summary>
        public PublisherPosition(string strategyName, string tradePlanName, DataRow positionRow) : base(strategyName, positionRow)
        {
            try
            {
                this.TradePlanName = tradePlanName;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
            }
        }
        #endregion


        /// <summary>
        /// Semicolon-joined StrategyId, TradePlanName, symbol, EntryDate and Quantity, e.g.
        /// 5;PlanX;&lt;symbol&gt;;&lt;entry date&gt;;100; a failure such as a null Symbol is logged
        /// and yields an empty string.
        /// </summary>
        public string VeryShortDescription()
        {
            string s;
            try
            {
                s = String.Format("{0};{1};{2};{3};{4}", this.StrategyId, this.TradePlanName, this.Symbol.Symbol.ToString(), this.EntryDate, this.Quantity);
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                s = "";
            }

            return s;
        }

        /// <summary>
        /// Labelled form of the same values plus ExitDate; the text printed after StrategyName= is
        /// the TradePlanName field, and errors give an empty string.
        /// </summary>
        public string ShortDescription()
        {
            string s;
            try
            {
                s = String.Format("StrategyId={0},StrategyName={1},Symbol={2},EntryDate={3},ExitDate{4},Quantity={5}", this.StrategyId, this.TradePlanName, this.Symbol.Symbol.ToString(), this.EntryDate, this.ExitDate, this.Quantity);
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
                s = "";
            }
            return s;
        }

        /// <summary>
        /// Compares two positions instances member fields.
        /// </summary>
        /// <param name="obj">Another instance of the PublisherPosition class.</param>
        /// <returns>An integer to indicate if this instance precedes, follows or occurs in the same position as the other one.</returns>
        public int CompareTo(object obj)
        {
            try
            {
                // The base Position ordering decides first; TradePlanName only breaks ties,
                // compared ignoring case, and string.Compare places a null name before any
                // non-null one.
                int result = base.CompareTo(obj);
                if (result != 0)
                    return result;

                // A null or non-PublisherPosition argument throws here or earlier inside the try,
                // is logged, and the method reports 0, the same as equal.
                PublisherPosition oTherPosition = (PublisherPosition)obj;
                result = string.Compare(this.TradePlanName, oTherPosition.TradePlanName, true);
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
            try
            {
                // Same tie-break on TradePlanName, but layered over the base class's looser
                // CompareTo_BasicInfo, so which fields are checked before the name is decided by
                // that base method.
                int result = base.CompareTo_BasicInfo(obj);
                if (result != 0)
                    return result;

                PublisherPosition oTherPosition = (PublisherPosition)obj;
                result = string.Compare(this.TradePlanName, oTherPosition.TradePlanName, true);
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
    }
    #endregion
}
