/*
 * Holds a portfolio's id, name, allocation and strategies as a data contract whose four public
 * fields are all serialized.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace OmniVest
{
    [DataContract]
    public class PortfolioInfo
    {
        [DataMember]
        public string Name;
        [DataMember]
        public int Id;
        [DataMember]
        public double Allocation;
        [DataMember]
        public List<StrategyInfo> Strategies;

        /// <summary>
        /// Strategies starts as an empty list so callers can add strategies directly after
        /// construction.
        /// </summary>
        public PortfolioInfo(int id, string name, double allocation)
        {
            try
            {
                this.Id = id;
                this.Name = name;
                this.Allocation = allocation;
                this.Strategies = new List<StrategyInfo>();
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }
    }
}
