// Stand-in for the vendor's signals (StrategyRunner) server (not here), which 098's
// StrategyRunnerAPI signs in to over net.tcp (IStrategyRunnerServer, a duplex contract) after the
// gateway names it, and whose upload page takes a strategy's files. It listens on 127.0.0.1 and
// keeps, per customer, the strategies it owns: a login without a user name is refused; a named
// user gets a customer number and one account holding the strategies it has uploaded. An upload
// is the zip posted to the upload page (stored under the upload folder) and then the strategy's
// XML; finalizing it adds the strategy to the account and tells the client (StrategyAdded),
// cancelling drops it. A strategy's data is its stored StrategyInfo. It runs no strategy and
// publishes no signals.
// A refusal comes back as a fault, not inside a result (Mono cannot write a FaultException
// there), and with its text (which Mono sends only with IncludeExceptionDetailInFaults).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using StrategyRunner;

namespace StrategyRunnerServerStandIn
{
    /// <summary>The server's side of IStrategyRunnerServer: the operations that it answers, at once.</summary>
    [ServiceContract(Name = "IStrategyRunnerServer", SessionMode = SessionMode.Required, CallbackContract = typeof(IStrategyRunnerServerCallback))]
    public interface IStrategyRunnerService
    {
        [OperationContract] LoginResult Login(byte[] anDalrizaID, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sAPIVersion, string sProtocolVersion, string sOSVersion, bool fillStrategyData, string sReserved);
        [OperationContract] void Logout();
        [OperationContract] void ImAlive();
        [OperationContract] bool Disconnect();
        [OperationContract] StrategyRunnerResult UploadStrategy(string xmlStrategyInfo, string symbols);
        [OperationContract] StrategyRunnerResult FinalizeStrategyUpload(int strategyId, string ovStrategyName, string ovPortfolioName, bool cancel);
        [OperationContract] StrategyDataResult GetStrategyData(int strategyId, DateTime lastUpdated, bool subscribeToUpdates, string reserved);
        [OperationContract] StrategyRunnerResult SubscribeToStrategiesUpdates(List<int> strategies, string reserved);
        [OperationContract] StrategyRunnerResult UnsubscribeFromStrategiesUpdates(List<int> strategies);
    }

    /// <summary>A customer: its strategies, those it follows, its uploads.</summary>
    public sealed class Customer
    {
        public int Number;
        public List<StrategyInfo> Owned = new List<StrategyInfo>();
        public List<int> Subscribed = new List<int>();
        /// <summary>The last zip posted to the upload page, not yet claimed by an upload.</summary>
        public string UploadedZip;
        /// <summary>Uploaded strategies waiting for FinalizeStrategyUpload, with their zips.</summary>
        public Dictionary<int, KeyValuePair<StrategyInfo, string>> Pending = new Dictionary<int, KeyValuePair<StrategyInfo, string>>();
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple, IncludeExceptionDetailInFaults = true)]
    public sealed class StrategyRunnerService : IStrategyRunnerService
    {
        readonly object moLock = new object();
        readonly Dictionary<string, Customer> moCustomers = new Dictionary<string, Customer>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, Customer> moSessions = new Dictionary<string, Customer>();
        int mnLastStrategyId;

        /// <summary>The strategies registered, by id, with the zips they came in.</summary>
        public readonly Dictionary<int, string> StrategyFiles = new Dictionary<int, string>();

        /// <summary>The upload page stores a customer's zip: the next UploadStrategy of that customer claims it.</summary>
        public void FileUploaded(int nCustomer, string sPath)
        {
            lock (moLock)
                foreach (Customer oCustomer in moCustomers.Values.Where(o => o.Number == nCustomer))
                    oCustomer.UploadedZip = sPath;
        }

        Customer Current
        {
            get
            {
                lock (moLock)
                {
                    Customer oCustomer;
                    if (!moSessions.TryGetValue(OperationContext.Current.SessionId, out oCustomer))
                        throw new FaultException("Not logged in.");
                    return oCustomer;
                }
            }
        }

        public LoginResult Login(byte[] anDalrizaID, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sAPIVersion, string sProtocolVersion, string sOSVersion, bool fillStrategyData, string sReserved)
        {
            string sUser = VelnoMex.modCommGlobal.DecryptTripleDES(anDalrizaID);
            if (sUser.Length == 0)
                throw new FaultException("Invalid user name or password.");
            lock (moLock)
            {
                Customer oCustomer;
                if (!moCustomers.TryGetValue(sUser, out oCustomer))
                    moCustomers.Add(sUser, oCustomer = new Customer { Number = 1000 + moCustomers.Count + 1 });
                moSessions[OperationContext.Current.SessionId] = oCustomer;

                var oAccount = new AccountInfo(1, sUser, 100);
                oAccount.Strategies.AddRange(oCustomer.Owned);
                return new LoginResult
                {
                    ServerVersion = sProtocolVersion,
                    CustNum = oCustomer.Number,
                    Entitlements = string.Empty,
                    StrategiesOwned = oCustomer.Owned.ToList(),
                    StrategiesSubscribed = oCustomer.Subscribed.Select(Find).Where(o => o != null).ToList(),
                    Accounts = new List<AccountInfo> { oAccount },
                };
            }
        }

        public void Logout()
        {
            lock (moLock)
                moSessions.Remove(OperationContext.Current.SessionId);
        }

        public void ImAlive()
        {
        }

        public bool Disconnect()
        {
            Logout();
            return true;
        }

        public StrategyRunnerResult UploadStrategy(string xmlStrategyInfo, string symbols)
        {
            Customer oCustomer = Current;
            lock (moLock)
            {
                if (oCustomer.UploadedZip == null)
                    throw new FaultException("No strategy files were uploaded.");
                var oStrategy = new StrategyInfo(xmlStrategyInfo);
                if (string.IsNullOrEmpty(oStrategy.Name) || oStrategy.Name == "N/A")
                    throw new FaultException("The strategy has no name.");
                oStrategy.Id = ++mnLastStrategyId;
                oStrategy.LastPublished = DateTime.UtcNow;
                oCustomer.Pending[oStrategy.Id] = new KeyValuePair<StrategyInfo, string>(oStrategy, oCustomer.UploadedZip);
                oCustomer.UploadedZip = null;
                return new StrategyRunnerResult(true, null) { DataXML = "<StrategyUploadDetails SystemId=\"" + oStrategy.Id + "\"/>" };
            }
        }

        public StrategyRunnerResult FinalizeStrategyUpload(int strategyId, string ovStrategyName, string ovPortfolioName, bool cancel)
        {
            Customer oCustomer = Current;
            KeyValuePair<StrategyInfo, string> oPending;
            lock (moLock)
            {
                if (!oCustomer.Pending.TryGetValue(strategyId, out oPending))
                    throw new FaultException("No uploaded strategy " + strategyId + ".");
                oCustomer.Pending.Remove(strategyId);
                if (cancel)
                {
                    File.Delete(oPending.Value);
                    return new StrategyRunnerResult(true, null);
                }
                oCustomer.Owned.Add(oPending.Key);
                StrategyFiles[strategyId] = oPending.Value;
            }
            OperationContext.Current.GetCallbackChannel<IStrategyRunnerServerCallback>().StrategyAdded(oPending.Key);
            return new StrategyRunnerResult(true, null);
        }

        public StrategyDataResult GetStrategyData(int strategyId, DateTime lastUpdated, bool subscribeToUpdates, string reserved)
        {
            Customer oCustomer = Current;
            lock (moLock)
            {
                StrategyInfo oStrategy = Find(strategyId);
                if (oStrategy == null)
                    throw new FaultException("No strategy " + strategyId + ".");
                if (subscribeToUpdates && !oCustomer.Subscribed.Contains(strategyId))
                    oCustomer.Subscribed.Add(strategyId);
                return new StrategyDataResult(true, null) { Strategy = oStrategy, NoData = oStrategy.LastPublished <= lastUpdated };
            }
        }

        public StrategyRunnerResult SubscribeToStrategiesUpdates(List<int> strategies, string reserved)
        {
            Customer oCustomer = Current;
            lock (moLock)
            {
                int nUnknown = strategies.FirstOrDefault(n => Find(n) == null);
                if (nUnknown != 0)
                    throw new FaultException("No strategy " + nUnknown + ".");
                oCustomer.Subscribed.AddRange(strategies.Except(oCustomer.Subscribed).ToList());
                return new StrategyRunnerResult(true, null);
            }
        }

        public StrategyRunnerResult UnsubscribeFromStrategiesUpdates(List<int> strategies)
        {
            Customer oCustomer = Current;
            lock (moLock)
                oCustomer.Subscribed.RemoveAll(strategies.Contains);
            return new StrategyRunnerResult(true, null);
        }

        StrategyInfo Find(int nId)
        {
            return moCustomers.Values.SelectMany(o => o.Owned).FirstOrDefault(o => o.Id == nId);
        }
    }

    public sealed class StrategyRunnerServerHost : IDisposable
    {
        public readonly StrategyRunnerService Service = new StrategyRunnerService();
        readonly ServiceHost moHost;
        readonly UploadListener moUploads;

        /// <summary>
        /// Listens at net.tcp://127.0.0.1:nPort/StrategyRunner/tcp, where the client looks, and takes
        /// uploads at http://127.0.0.1:nUploadPort/ (VTWeb.INI [SignalsServer] UploadStrategyURL),
        /// stored under sUploadDir.
        /// </summary>
        public StrategyRunnerServerHost(int nPort, int nUploadPort, string sUploadDir)
        {
            moUploads = new UploadListener(nUploadPort, sUploadDir);
            moUploads.FileReceived += Service.FileUploaded;
            moHost = new ServiceHost(Service);
            moHost.AddServiceEndpoint(typeof(IStrategyRunnerService), new NetTcpBinding(SecurityMode.None), "net.tcp://127.0.0.1:" + nPort + "/StrategyRunner/tcp");
            moHost.Open();
        }

        public void Dispose()
        {
            moHost.Abort();
            moUploads.Dispose();
        }

        static void Main(string[] asArgs)
        {
            int nPort = asArgs.Length > 0 ? int.Parse(asArgs[0]) : 7716;
            int nUploadPort = asArgs.Length > 1 ? int.Parse(asArgs[1]) : 7717;
            string sDir = asArgs.Length > 2 ? asArgs[2] : "StrategyRunnerUploads";
            using (new StrategyRunnerServerHost(nPort, nUploadPort, sDir))
            {
                Console.WriteLine("StrategyRunner server on 127.0.0.1:{0}, uploads on http://127.0.0.1:{1}/ into {2}.", nPort, nUploadPort, Path.GetFullPath(sDir));
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
