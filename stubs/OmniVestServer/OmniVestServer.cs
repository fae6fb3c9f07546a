// Stand-in for the vendor's OmniVest and OmniVest publisher servers (not here), which 094's
// OmniVestAPI and OmniVestPublisherAPI sign in to over net.tcp (IOmniVestServer and
// IOmniVestPublisherServer, duplex contracts) after the gateway names them. One program serves
// both on 127.0.0.1, at the two addresses the clients build on the same host and port: Connect
// answers the server's version and the lowest client version it takes (11.3.36.0, or the one given
// at the start); a login without a user name is refused; a named user gets a customer number and
// one empty trading account of its name. It holds no orders or positions and publishes nothing.
// A refusal comes back as a fault, not inside a result (Mono cannot write a FaultException
// there), and with its text (which Mono sends only with IncludeExceptionDetailInFaults).
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.Threading;
using OmniVest;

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
        readonly Dictionary<string, int> moCustomers = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

        public OmniVestService(string sRequiredVersion)
        {
            msRequiredVersion = sRequiredVersion;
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
            return new LoginResult
            {
                Succeeded = true,
                ServerVersion = SERVER_VERSION,
                CustNum = nCustomer,
                Entitlements = string.Empty,
                StrategiesOwned = new List<StrategyInfo>(),
                StrategiesSubscribed = new List<StrategyInfo>(),
                Accounts = new List<AccountInfo> { new AccountInfo(nCustomer, sUser, 100) },
            };
        }

        public bool Disconnect()
        {
            return true;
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
            moHost = new ServiceHost(new OmniVestService(sRequiredVersion));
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
