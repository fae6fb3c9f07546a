// Stand-in for the vendor's Elite broker server (not here): it serves the SWLiveBase duplex
// contract over TCP on 127.0.0.1 (text-encoded messages: Mono's binary session encoding loses
// its dictionary when a callback crosses a pending call) so that 034's CSWLiveEliteBrokerAPI
// can run its calls. It
// signs in any trader that gives an ID, keeps the accounts and orders of the run in memory,
// numbers them, accepts every order and reports the changes through the client's callbacks. No
// market, fills or positions: that engine is not rebuilt.
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using SWLiveBase;

namespace EliteBrokerServer
{
    /// <summary>The server's side of ISWLiveEliteBroker: the same operations, answered at once.</summary>
    [ServiceContract(Name = "ISWLiveEliteBroker", SessionMode = SessionMode.Required, CallbackContract = typeof(ISWLiveEliteBrokerClient))]
    public interface IEliteBrokerService
    {
        [OperationContract] void Connect();
        [OperationContract] void Disconnect();
        [OperationContract] void ImAlive();
        [OperationContract] CSWLiveResult Login(byte[] abDalrizaID, byte[] abPassword, string sClientVersion, string sProtocolVersion, string sOSVersion);
        [OperationContract] CCreateAccountResult CreateAccount(ISWLiveEliteAccount oAccount);
        [OperationContract] CSWLiveResult DeleteAccount(long lAccountID);
        [OperationContract] COrderTokenResult GetOrderToken();
        [OperationContract] CPlaceOrderResult PlaceOrder(ISWLiveEliteOrder oOrder);
        [OperationContract] CSWLiveResult ReplaceOrder(long lOrderID, double dStopPrice, double dLimitPrice, double dTrailOffset, bool bTimeTrigger, DateTime dTriggerTime);
        [OperationContract] CSWLiveResult CancelOrder(long lOrderID);
        [OperationContract] CSWLiveResult CancelOrders(long lAccountID);
        [OperationContract] CSWLiveResult GetAccounts();
        [OperationContract] CSWLiveResult GetOpenPositions();
        [OperationContract] CSWLiveResult GetHistoricalPositions();
        [OperationContract] CSWLiveResult GetOpenOrders();
        [OperationContract] CSWLiveResult GetHistoricalOrders();
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerSession, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class CEliteBrokerService : IEliteBrokerService
    {
        static readonly object oLock = new object();
        static readonly List<ISWLiveEliteAccount> aoAccounts = new List<ISWLiveEliteAccount>();
        static readonly List<ISWLiveEliteOrder> aoOpenOrders = new List<ISWLiveEliteOrder>();
        static readonly List<ISWLiveEliteOrder> aoHistOrders = new List<ISWLiveEliteOrder>();
        static long lLastID;

        bool bLoggedIn;
        ISWLiveEliteBrokerClient Client { get { return OperationContext.Current.GetCallbackChannel<ISWLiveEliteBrokerClient>(); } }

        public void Connect() { }
        public void Disconnect() { bLoggedIn = false; }
        public void ImAlive() { }

        public CSWLiveResult Login(byte[] abDalrizaID, byte[] abPassword, string sClientVersion, string sProtocolVersion, string sOSVersion)
        {
            if (abDalrizaID == null || abDalrizaID.Length == 0) return new CSWLiveResult("Invalid login.");
            bLoggedIn = true;
            Console.WriteLine("Login from client {0}, protocol {1}", sClientVersion, sProtocolVersion);
            return new CSWLiveResult();
        }

        public CCreateAccountResult CreateAccount(ISWLiveEliteAccount oAccount)
        {
            if (!bLoggedIn) return new CCreateAccountResult { Succeeded = false, ErrorMessage = "Not logged in." };
            var oNew = new ISWLiveEliteAccount { CurrentEquity = oAccount.CurrentEquity, CurrentBP = oAccount.CurrentEquity };
            lock (oLock) { oNew.ID = ++lLastID; aoAccounts.Add(oNew); }
            Client.AccountUpdated(oNew);
            return new CCreateAccountResult { AccountID = oNew.ID, CurrentEquity = oNew.CurrentEquity, CurrentBP = oNew.CurrentBP };
        }

        public CSWLiveResult DeleteAccount(long lAccountID)
        {
            ISWLiveEliteAccount oAccount;
            lock (oLock)
            {
                oAccount = aoAccounts.FirstOrDefault(a => a.ID == lAccountID);
                if (oAccount == null) return new CSWLiveResult("Unknown account " + lAccountID + ".");
                aoAccounts.Remove(oAccount);
            }
            Client.AccountRemoved(oAccount);
            return new CSWLiveResult();
        }

        public COrderTokenResult GetOrderToken()
        {
            if (!bLoggedIn) return new COrderTokenResult { Succeeded = false, ErrorMessage = "Not logged in." };
            return new COrderTokenResult { OrderToken = Guid.NewGuid().ToString("N") };
        }

        public CPlaceOrderResult PlaceOrder(ISWLiveEliteOrder oOrder)
        {
            if (!bLoggedIn) return new CPlaceOrderResult { Succeeded = false, ErrorMessage = "Not logged in." };
            var oNew = new ISWLiveEliteOrder();
            lock (oLock) { oNew.ID = ++lLastID; aoOpenOrders.Add(oNew); }
            Client.OrderUpdated(oNew);
            return new CPlaceOrderResult { OrderID = oNew.ID };
        }

        public CSWLiveResult ReplaceOrder(long lOrderID, double dStopPrice, double dLimitPrice, double dTrailOffset, bool bTimeTrigger, DateTime dTriggerTime)
        {
            ISWLiveEliteOrder oOrder;
            lock (oLock) oOrder = aoOpenOrders.FirstOrDefault(o => o.ID == lOrderID);
            if (oOrder == null) return new CSWLiveResult("Unknown order " + lOrderID + ".");
            Client.OrderUpdated(oOrder);
            return new CSWLiveResult();
        }

        public CSWLiveResult CancelOrder(long lOrderID)
        {
            ISWLiveEliteOrder oOrder;
            lock (oLock)
            {
                oOrder = aoOpenOrders.FirstOrDefault(o => o.ID == lOrderID);
                if (oOrder == null) return new CSWLiveResult("Unknown order " + lOrderID + ".");
                aoOpenOrders.Remove(oOrder);
                aoHistOrders.Add(oOrder);
            }
            Client.OrderUpdated(oOrder);
            return new CSWLiveResult();
        }

        public CSWLiveResult CancelOrders(long lAccountID)
        {
            lock (oLock)
            {
                if (!aoAccounts.Any(a => a.ID == lAccountID)) return new CSWLiveResult("Unknown account " + lAccountID + ".");
                aoHistOrders.AddRange(aoOpenOrders);
                aoOpenOrders.Clear();
            }
            return new CSWLiveResult();
        }

        public CSWLiveResult GetAccounts()
        {
            ISWLiveEliteAccount[] ao;
            lock (oLock) ao = aoAccounts.ToArray();
            Client.GetAccountsProgress(100, ao, true);
            return new CSWLiveResult();
        }

        public CSWLiveResult GetOpenPositions() { Client.GetOpenPositionsProgress(100, new ISWLiveElitePosition[0], true); return new CSWLiveResult(); }
        public CSWLiveResult GetHistoricalPositions() { Client.GetHistoricalPositionsProgress(100, new ISWLiveElitePosition[0], true); return new CSWLiveResult(); }

        public CSWLiveResult GetOpenOrders()
        {
            ISWLiveEliteOrder[] ao;
            lock (oLock) ao = aoOpenOrders.ToArray();
            Client.GetOpenOrdersProgress(100, ao, true);
            return new CSWLiveResult();
        }

        public CSWLiveResult GetHistoricalOrders()
        {
            ISWLiveEliteOrder[] ao;
            lock (oLock) ao = aoHistOrders.ToArray();
            Client.GetHistoricalOrdersProgress(100, ao, true);
            return new CSWLiveResult();
        }
    }

    public static class Program
    {
        /// <summary>Hosts the service on net.tcp://127.0.0.1:port/EliteBroker.</summary>
        public static ServiceHost Start(int nPort)
        {
            var oHost = new ServiceHost(typeof(CEliteBrokerService));
            oHost.Description.Behaviors.Find<System.ServiceModel.Description.ServiceDebugBehavior>().IncludeExceptionDetailInFaults = true;
            oHost.AddServiceEndpoint(typeof(IEliteBrokerService), new System.ServiceModel.Channels.CustomBinding(new System.ServiceModel.Channels.TextMessageEncodingBindingElement(), new System.ServiceModel.Channels.TcpTransportBindingElement()), "net.tcp://127.0.0.1:" + nPort + "/EliteBroker");
            oHost.Open();
            return oHost;
        }

        public static void Main(string[] args)
        {
            int nPort = args.Length > 0 ? int.Parse(args[0]) : 8741;
            var oHost = Start(nPort);
            Console.WriteLine("Elite broker stand-in on net.tcp://127.0.0.1:{0}/EliteBroker", nPort);
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
        }
    }
}
