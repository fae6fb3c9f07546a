// Stand-in for the vendor's OmniVest and OmniVest publisher servers (not here), which 094's
// OmniVestAPI and OmniVestPublisherAPI sign in to over net.tcp (IOmniVestServer and
// IOmniVestPublisherServer, duplex contracts) after the gateway names them. One program serves
// both on 127.0.0.1, at the two addresses the clients build on the same host and port: Connect
// answers the server's version and the lowest client version it takes (11.3.36.0, or the one given
// at the start); a login without a user name is refused; a named user gets a customer number and
// one trading account of its name, with the strategies it follows and the open positions and orders
// OmniVestServer.xml lists for the user (beside the program; none when not listed), as the file
// has them at each request (the account changes while the server runs). It publishes nothing.
// A refusal comes back as a fault, not inside a result (Mono cannot write a FaultException
// there), and with its text (which Mono sends only with IncludeExceptionDetailInFaults).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using System.Xml.Linq;
using OmniVest;
using TELDAREL;
using ZenveLor;

namespace OmniVestServerStandIn
{
    /// <summary>The server's side of IOmniVestServer: the operations that it answers, at once.</summary>
    [ServiceContract(Name = "IOmniVestServer", SessionMode = SessionMode.Required, CallbackContract = typeof(IOmniVestServerCallback))]
    public interface IOmniVestService
    {
        [OperationContract] bool Connect(out string latestAPIVersion, out string requiredAPIVersion);
        [OperationContract] void ImAlive();
        [OperationContract] LoginResult Login(byte[] anSelvaTo, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sProtocolVersion, string sOSVersion, string sReserved);
        [OperationContract] bool Disconnect();
        [OperationContract] OpenOrdersResult GetOpenOrders();
        [OperationContract] OpenPositionsResult GetOpenPositions();
    }

    /// <summary>The server's side of IOmniVestPublisherServer, the same operations.</summary>
    [ServiceContract(Name = "IOmniVestPublisherServer", SessionMode = SessionMode.Required, CallbackContract = typeof(IOmniVestPublisherServerCallback))]
    public interface IOmniVestPublisherService
    {
        [OperationContract] bool Connect(out string latestAPIVersion, out string requiredAPIVersion);
        [OperationContract] void ImAlive();
        [OperationContract] LoginResult Login(byte[] anSelvaTo, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sProtocolVersion, string sOSVersion, string sReserved);
        [OperationContract] bool Disconnect();
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple, IncludeExceptionDetailInFaults = true)]
    public sealed class OmniVestService : IOmniVestService, IOmniVestPublisherService
    {
        const string SERVER_VERSION = "11.3.36.0";

        readonly string msRequiredVersion;
        readonly string msDataFile;
        readonly Dictionary<string, int> moCustomers = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, string> moLogins = new Dictionary<string, string>();

        /// <summary>sDataFile: the accounts' data (OmniVestServer.xml); none when it is missing.</summary>
        public OmniVestService(string sRequiredVersion, string sDataFile)
        {
            msRequiredVersion = sRequiredVersion;
            msDataFile = sDataFile;
        }

        /// <summary>The data of the signed-in user's account, as the file has it now.</summary>
        IEnumerable<XElement> Account(string sElement)
        {
            string sUser;
            lock (moLogins)
                if (!moLogins.TryGetValue(OperationContext.Current.SessionId, out sUser))
                    throw new FaultException("Not logged in.");
            XElement oData = File.Exists(msDataFile) ? XElement.Load(msDataFile) : new XElement("OmniVestServer");
            return oData.Elements("Account").Where(o => string.Equals((string)o.Attribute("User"), sUser, StringComparison.OrdinalIgnoreCase)).Elements(sElement);
        }

        static SymbolInfo Symbol(XElement oItem)
        {
            return new SymbolInfo((string)oItem.Attribute("Symbol"), "US", string.Empty, enuSymbolType.enuSymbolTypeStock);
        }

        public bool Connect(out string latestAPIVersion, out string requiredAPIVersion)
        {
            latestAPIVersion = SERVER_VERSION;
            requiredAPIVersion = msRequiredVersion;
            return true;
        }

        public void ImAlive()
        {
        }

        public LoginResult Login(byte[] anSelvaTo, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sProtocolVersion, string sOSVersion, string sReserved)
        {
            string sUser = VelnoMex.modCommGlobal.DecryptTripleDES(anSelvaTo);
            if (sUser.Length == 0)
                throw new FaultException("Invalid user name or password.");
            int nCustomer;
            lock (moCustomers)
                if (!moCustomers.TryGetValue(sUser, out nCustomer))
                    moCustomers.Add(sUser, nCustomer = 1000 + moCustomers.Count + 1);
            lock (moLogins)
                moLogins[OperationContext.Current.SessionId] = sUser;
            var oAccount = new AccountInfo(nCustomer, sUser, 100);
            oAccount.Strategies.AddRange(Account("Strategy").Select(o => new StrategyInfo((int)o.Attribute("Id"), (string)o.Attribute("Name"))));
            return new LoginResult
            {
                Succeeded = true,
                ServerVersion = SERVER_VERSION,
                CustNum = nCustomer,
                Entitlements = string.Empty,
                StrategiesOwned = new List<StrategyInfo>(),
                StrategiesSubscribed = oAccount.Strategies.ToList(),
                Accounts = new List<AccountInfo> { oAccount },
            };
        }

        public bool Disconnect()
        {
            return true;
        }

        public OpenOrdersResult GetOpenOrders()
        {
            var oResult = new OpenOrdersResult(0) { Succeeded = true };
            foreach (XElement oOrder in Account("Order"))
                oResult.AddOrder(new OrderInfo((int)oOrder.Attribute("Strategy"), Symbol(oOrder))
                {
                    Action = (IOrder.enuOrderAction)Enum.Parse(typeof(IOrder.enuOrderAction), "enu" + (string)oOrder.Attribute("Action")),
                    Quantity = (int)oOrder.Attribute("Quantity"),
                });
            return oResult;
        }

        public OpenPositionsResult GetOpenPositions()
        {
            var oResult = new OpenPositionsResult(0) { Succeeded = true };
            foreach (XElement oPosition in Account("Position"))
                oResult.AddPosition(new PositionInfo((int)oPosition.Attribute("Strategy"), Symbol(oPosition))
                {
                    Quantity = (int)oPosition.Attribute("Quantity"),
                    EntryPrice = (decimal)oPosition.Attribute("EntryPrice"),
                });
            return oResult;
        }
    }

    public sealed class OmniVestServerHost : IDisposable
    {
        readonly ServiceHost moHost;

        /// <summary>
        /// Listens at net.tcp://127.0.0.1:nPort/OmniVest/tcp and /OmniVestPublisher/tcp, where the
        /// clients look (ServerRouting.ini [OmniVest] ForceServer, or the gateway's OmniVest list).
        /// </summary>
        public OmniVestServerHost(int nPort, string sRequiredVersion)
        {
            moHost = new ServiceHost(new OmniVestService(sRequiredVersion, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OmniVestServer.xml")));
            // One listener for both addresses (Mono opens one per listen address and binding).
            var oListenUri = new Uri("net.tcp://127.0.0.1:" + nPort + "/");
            var oBinding = new NetTcpBinding(SecurityMode.None);
            moHost.AddServiceEndpoint(typeof(IOmniVestService), oBinding, "net.tcp://127.0.0.1:" + nPort + "/OmniVest/tcp", oListenUri);
            moHost.AddServiceEndpoint(typeof(IOmniVestPublisherService), oBinding, "net.tcp://127.0.0.1:" + nPort + "/OmniVestPublisher/tcp", oListenUri);
            moHost.Open();
        }

        public void Dispose()
        {
            moHost.Abort();
        }

        static void Main(string[] asArgs)
        {
            int nPort = asArgs.Length > 0 ? int.Parse(asArgs[0]) : 7714;
            string sRequiredVersion = asArgs.Length > 1 ? asArgs[1] : "11.3.36.0";
            using (new OmniVestServerHost(nPort, sRequiredVersion))
            {
                Console.WriteLine("OmniVest server on 127.0.0.1:{0}.", nPort);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
