// Stand-in for SWLiveBase, the contract library of the vendor's Elite broker server (not here):
// the WCF duplex contract ISWLiveEliteBroker that 034's CSWLiveEliteBrokerAPI calls, its callback
// contract ISWLiveEliteBrokerClient, the account, order and position types, the results and
// CSWLiveException, with the members the client uses. Written from the client's calls.
using System;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace SWLiveBase
{
    // The account, order and position are data classes under the names the client declares
    // (it reads and sets these members only). Mono's WCF leaves the known types of one-way and
    // other synchronous operations out of their serializers, so interface-typed parts of the
    // callbacks would not pass.
    [DataContract]
    public class ISWLiveEliteAccount
    {
        [DataMember] public long ID { get; set; }
        [DataMember] public double CurrentEquity { get; set; }
        [DataMember] public double CurrentBP { get; set; }
    }

    [DataContract]
    public class ISWLiveEliteOrder
    {
        [DataMember] public long ID { get; set; }
    }

    [DataContract]
    public class ISWLiveElitePosition
    {
    }

    /// <summary>An error the server or the client reports; a result carries its message.</summary>
    [Serializable]
    public class CSWLiveException : Exception
    {
        public CSWLiveException() { }
        public CSWLiveException(string sMessage) : base(sMessage) { }
        protected CSWLiveException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }

    /// <summary>The answer to a request: Succeeded, or the Exception that says why not.</summary>
    [DataContract]
    public class CSWLiveResult
    {
        [DataMember] public bool Succeeded { get; set; }
        [DataMember] public string ErrorMessage { get; set; }

        public CSWLiveResult() { Succeeded = true; }
        public CSWLiveResult(string sError) { Succeeded = false; ErrorMessage = sError; }

        public CSWLiveException Exception { get { return Succeeded ? null : new CSWLiveException(ErrorMessage); } }
    }

    [DataContract]
    public class CCreateAccountResult : CSWLiveResult
    {
        [DataMember] public long AccountID { get; set; }
        [DataMember] public double CurrentEquity { get; set; }
        [DataMember] public double CurrentBP { get; set; }
    }

    [DataContract]
    public class COrderTokenResult : CSWLiveResult
    {
        [DataMember] public string OrderToken { get; set; }
    }

    [DataContract]
    public class CPlaceOrderResult : CSWLiveResult
    {
        [DataMember] public long OrderID { get; set; }
    }

    /// <summary>The server's calls back into the client (CSWLiveEliteBrokerAPI implements it).</summary>
    public interface ISWLiveEliteBrokerClient
    {
        [OperationContract(IsOneWay = true)] void Disconnected(string sReason);
        [OperationContract(IsOneWay = true)] void Heartbeat(DateTime dServerTime);
        [OperationContract(IsOneWay = true)] void AccountUpdated(ISWLiveEliteAccount oAccount);
        [OperationContract(IsOneWay = true)] void AccountRemoved(ISWLiveEliteAccount oAccount);
        [OperationContract(IsOneWay = true)] void PositionUpdated(ISWLiveElitePosition oPosition);
        [OperationContract(IsOneWay = true)] void PositionRemoved(ISWLiveElitePosition oPosition);
        [OperationContract(IsOneWay = true)] void OrderUpdated(ISWLiveEliteOrder oOrder);
        [OperationContract(IsOneWay = true)] void GetAccountsProgress(int nProgress, ISWLiveEliteAccount[] aoAccounts, bool bComplete);
        [OperationContract(IsOneWay = true)] void GetOpenOrdersProgress(int nProgress, ISWLiveEliteOrder[] aoOrders, bool bComplete);
        [OperationContract(IsOneWay = true)] void GetHistoricalOrdersProgress(int nProgress, ISWLiveEliteOrder[] aoOrders, bool bComplete);
        [OperationContract(IsOneWay = true)] void GetOpenPositionsProgress(int nProgress, ISWLiveElitePosition[] aoPositions, bool bComplete);
        [OperationContract(IsOneWay = true)] void GetHistoricalPositionsProgress(int nProgress, ISWLiveElitePosition[] aoPositions, bool bComplete);
    }

    /// <summary>The Elite broker server's contract, called asynchronously (Begin/End) but for the
    /// session calls Connect, Disconnect and ImAlive.</summary>
    [ServiceContract(SessionMode = SessionMode.Required, CallbackContract = typeof(ISWLiveEliteBrokerClient))]
    public interface ISWLiveEliteBroker
    {
        [OperationContract] void Connect();
        [OperationContract] void Disconnect();
        [OperationContract] void ImAlive();

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginLogin(byte[] abDalrizaID, byte[] abPassword, string sClientVersion, string sProtocolVersion, string sOSVersion, AsyncCallback callback, object state);
        CSWLiveResult EndLogin(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginCreateAccount(ISWLiveEliteAccount oAccount, AsyncCallback callback, object state);
        CCreateAccountResult EndCreateAccount(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginDeleteAccount(long lAccountID, AsyncCallback callback, object state);
        CSWLiveResult EndDeleteAccount(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginGetOrderToken(AsyncCallback callback, object state);
        COrderTokenResult EndGetOrderToken(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginPlaceOrder(ISWLiveEliteOrder oOrder, AsyncCallback callback, object state);
        CPlaceOrderResult EndPlaceOrder(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginReplaceOrder(long lOrderID, double dStopPrice, double dLimitPrice, double dTrailOffset, bool bTimeTrigger, DateTime dTriggerTime, AsyncCallback callback, object state);
        CSWLiveResult EndReplaceOrder(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginCancelOrder(long lOrderID, AsyncCallback callback, object state);
        CSWLiveResult EndCancelOrder(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginCancelOrders(long lAccountID, AsyncCallback callback, object state);
        CSWLiveResult EndCancelOrders(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginGetAccounts(AsyncCallback callback, object state);
        CSWLiveResult EndGetAccounts(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginGetOpenPositions(AsyncCallback callback, object state);
        CSWLiveResult EndGetOpenPositions(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginGetHistoricalPositions(AsyncCallback callback, object state);
        CSWLiveResult EndGetHistoricalPositions(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginGetOpenOrders(AsyncCallback callback, object state);
        CSWLiveResult EndGetOpenOrders(IAsyncResult result);

        [OperationContract(AsyncPattern = true)] IAsyncResult BeginGetHistoricalOrders(AsyncCallback callback, object state);
        CSWLiveResult EndGetHistoricalOrders(IAsyncResult result);
    }
}
