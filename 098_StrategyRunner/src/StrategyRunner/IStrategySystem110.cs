using System;
using System.Runtime.Serialization;
using System.ServiceModel;

using TELDAREL;
using System.Xml.Serialization;
using StrategyRunner;

namespace StrategyRunner
{
    #region TradeViewSessionResult

    /// <summary>
    /// A result class to be returned by methods in <see cref="IAutoTradeSession110"/>
    /// returning eliteTrader strategy session information.
    /// </summary>
    [DataContract]
    public class TradeViewSessionResult : TELDARELResult
    {
        #region Declarations

        /// <summary>
        /// The id of the eliteTrader strategy.
        /// </summary>
        [DataMember]
        public int EliteTraderSystemId;

        /// <summary>
        /// The name of the eliteTrader strategy.
        /// </summary>
        [DataMember]
        public string EliteTraderSystemName;

        /// <summary>
        /// Holds Settings for the eliteTrader strategy (Alert settings) in xml format.
        /// </summary>
        [DataMember]
        public string Settings;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a <see cref="TradeViewSessionResult"/>.
        /// </summary>
        public TradeViewSessionResult()
            : base()
        {
        }

        /// <summary>
        /// Initializes a <see cref="TradeViewSessionResult"/>.
        /// </summary>
        /// <param name="bSucceeded">A Boolean indicating whether the operation succeeded.</param>
        /// <param name="oException">An Exception encapsulating the contextual information behind a failed operation.</param>
        public TradeViewSessionResult(bool bSucceeded, FaultException oException)
            : base(bSucceeded, oException)
        {
        }
        #endregion
    }
    #endregion

    #region ForcedUpgradeException

    /// <summary>
    /// Exception encapsulating a forced upgrade.
    /// </summary>
    public class ForcedUpgradeException : ApplicationException
    {
        #region Constructors

        /// <summary>
        /// Initializes a <see cref="ForcedUpgradeException"/>.
        /// </summary>
        /// <param name="message">The message to embed in the exception.</param>
        public ForcedUpgradeException(String message)
            : base(message)
        {
        }
        #endregion
    }
    #endregion
}
