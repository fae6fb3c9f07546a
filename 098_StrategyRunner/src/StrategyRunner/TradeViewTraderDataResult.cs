/*
 * Service result that returns a trader's Score text together with chat and trading DataTables and
 * an XML string. The constructors only forward the success flag and fault to TELDARELResult and
 * leave all data members for the caller to fill.
 */
using System.Data;
using System.Runtime.Serialization;


namespace StrategyRunner
{
    [DataContract]
    public class TradeViewTraderDataResult : TELDAREL.TELDARELResult
    {
        [DataMember]
        public string Score;

        [DataMember]
        public DataTable ChatData;

        [DataMember]
        public DataTable TradingData;

        [DataMember]
        public string DataXML;

        #region Constructors

        public TradeViewTraderDataResult()
        {
        } // ctor()

        public TradeViewTraderDataResult(bool bSucceeded, System.ServiceModel.FaultException oException)
            : base(bSucceeded, oException)
        {
        } // ctor()

        #endregion

    } // class TradeViewTraderDataResult
} // namespace StrategyRunner
