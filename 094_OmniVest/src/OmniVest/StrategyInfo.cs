/*
 * Holds one strategy's identity, allocation, opening orders, closing orders and open positions,
 * built from explicit values or from a database row. The id/name/allocation and DataRow
 * constructors derive FileName from the name, while the id/name constructor does not and fixes
 * Allocation at 1.0. Only members marked DataMember are serialized, so the auto-properties stay
 * local to the process that set them. Every constructor and formatter logs and swallows its
 * exceptions, so a failure yields a partly filled object or an empty string rather than an error.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Data;

namespace OmniVest
{
    [DataContract]
    public class StrategyInfo
    {
        [DataMember]
        public string Name;
        [DataMember]
        public int Id;
        [DataMember]
        public double Allocation;
        [DataMember]
        public List<OrderInfo> OpeningOrders;
        [DataMember]
        public List<OrderInfo> ClosingOrders;
        [DataMember]
        public List<PositionInfo> OpenPositions;

        public StrategyInfo(int id, string name, double allocation)
        {
            try
            {
                this.Name = name;
                // FileName is the part of the name before the first dash, so "Trend-Daily-2" gives
                // "Trend", and a name with no dash is used whole. A null name throws here and is
                // logged, which leaves the three lists and the later fields unset.
                int firstDashIndex = name.IndexOf('-');
                if (firstDashIndex >= 0)
                {
                    this.FileName = name.Substring(0, firstDashIndex);
                }
                else
                {
                    this.FileName = name;
                }
                this.Id = id;
                this.Allocation = allocation;
                this.OpeningOrders = new List<OrderInfo>();
                this.ClosingOrders = new List<OrderInfo>();
                this.OpenPositions = new List<PositionInfo>();
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// Unlike the other constructors, this one leaves FileName null and sets Allocation to 1.0.
        /// </summary>
        public StrategyInfo(int id, string name)
        {
            try
            {
                this.Name = name;
                this.Id = id;
                this.Allocation = 1.0;
                this.OpeningOrders = new List<OrderInfo>();
                this.ClosingOrders = new List<OrderInfo>();
                this.OpenPositions = new List<PositionInfo>();
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        public StrategyInfo(DataRow strategyRow)
        {
            try
            {
                this.OpeningOrders = new List<OrderInfo>();
                this.ClosingOrders = new List<OrderInfo>();
                this.OpenPositions = new List<PositionInfo>();
                // Field<int> throws on a null StrategyId, and the catch then leaves every later
                // field at its default. The nullable columns below fall back to 0 or
                // DateTime.MinValue instead of throwing.
                this.Id = strategyRow.Field<int>("StrategyId");
                this.Name = strategyRow.Field<string>("StrategyName");
                this.RunListId = strategyRow.Field<int?>("RunListId") ?? default(int);
                this.BaseListId = strategyRow.Field<int?>("BaseListId") ?? default(int);
                this.LastOrderDate = strategyRow.Field<DateTime?>("LastOrderDate") ?? default(DateTime);
                this.Profile = strategyRow.Field<string>("Profile");
                int firstDashIndex = Name.IndexOf('-');
                if (firstDashIndex >= 0)
                {
                    this.FileName = Name.Substring(0, firstDashIndex);
                }
                else
                {
                    this.FileName = Name;
                }
                // The order and position lists are created empty at the start of this path.
                this.Allocation = 1.0;
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        /// <summary>
        /// No constructor here sets MarketDate or RealTime, and, lacking DataMember, they are not
        /// serialized, like the other auto-properties.
        /// </summary>
        public DateTime MarketDate
        {
            get;
            set;
        }

        public DateTime LastOrderDate
        {
            get;
            set;
        }

        public int BaseListId
        {
            get;
            set;
        }

        public int RunListId
        {
            get;
            set;
        }

        public bool RealTime
        {
            get;
            set;
        }

        public string FileName
        {
            get;
            set;
        }

        public string Profile
        {
            get;
            set;
        }

        public override string ToString()
        {
            try
            {
                return String.Format("Id={0},Name={1},Allocation={2}", this.Id, this.Name, this.Allocation);
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }

        /// <summary>
        /// Joins id, name and allocation with pipes: id 7, name "Trend" and allocation 0.5 give
        /// "7|Trend|0.5". The allocation is formatted with the current culture's number format.
        /// </summary>
        public string ToCSV()
        {
            try
            {
                return String.Format("{0}|{1}|{2}", this.Id, this.Name, this.Allocation);
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
                return "";
            }
        }
    }
}
