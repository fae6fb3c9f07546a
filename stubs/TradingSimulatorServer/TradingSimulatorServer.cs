// Stand-in for the vendor's classroom trading simulator server (not here), which 101's
// TradingSimulatorAPI signs in to over net.tcp (ITradingSimulatorService, a duplex contract), and
// its pages that take and give a session's data. It listens on 127.0.0.1: a login without a user
// name is refused; a named user gets a customer number. An instructor's session is the zip the
// instructor posted last to the upload page (stored under the upload folder) with the name, bars
// and start date given; starting a name that another instructor runs is refused. A student joins
// by the session's id or name and gets the address of the session's data; the instructor's trading
// date and the session's stop are passed on to its students. It trades nothing.
// A refusal comes back as a fault, not inside a result (Mono cannot write a FaultException
// there), and with its text (which Mono sends only with IncludeExceptionDetailInFaults).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using TradingSimulator;

namespace TradingSimulatorServerStandIn
{
    /// <summary>The server's side of ITradingSimulatorService: the same operations, answered at once.</summary>
    [ServiceContract(Name = "ITradingSimulatorService", SessionMode = SessionMode.Required, CallbackContract = typeof(ITradingSimulatorServiceCallback))]
    public interface ITradingSimulatorStandIn
    {
        [OperationContract] LoginResult Login(byte[] anDalrizaID, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sProtocolVersion, string sOSVersion, string sSettings);
        [OperationContract] StartSessionResult StartTradingSession(string sessionName, string sessionDataURL, int periodicity, int compression, DateTime tradingStartDate, bool enforceInstructorSettings, string eliteAccountName, bool createEliteAccount);
        [OperationContract] TradingSimulatorResult StopTradingSession(string sessionName);
        [OperationContract] TradingSessionResult SubscribeToTradingSession(string sessionId, string eliteAccountName, bool createEliteAccount);
        [OperationContract] TradingSimulatorResult SetTradingDate(DateTime tradingDate);
        [OperationContract] void ImAlive();
        [OperationContract] bool Disconnect();
    }

    /// <summary>A running session: its instructor, data and bars, and its students' channels.</summary>
    public sealed class Session
    {
        public int Number, Instructor, Periodicity, Compression;
        public string Id, Name, DataFile;
        public DateTime TradingDate;
        public List<ITradingSimulatorServiceCallback> Students = new List<ITradingSimulatorServiceCallback>();
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple, IncludeExceptionDetailInFaults = true)]
    public sealed class TradingSimulatorService : ITradingSimulatorStandIn
    {
        readonly object moLock = new object();
        readonly string msDataURL;
        readonly Dictionary<string, int> moCustomers = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, int> moLogins = new Dictionary<string, int>();
        readonly Dictionary<int, string> moUploads = new Dictionary<int, string>();
        readonly List<Session> moSessions = new List<Session>();

        /// <summary>sDataURL: the address of the upload folder (its files by customer/file name).</summary>
        public TradingSimulatorService(string sDataURL)
        {
            msDataURL = sDataURL;
        }

        /// <summary>The upload page stored an instructor's session data.</summary>
        public void FileUploaded(int nCustomer, string sPath)
        {
            lock (moLock)
                moUploads[nCustomer] = sPath;
        }

        int Customer
        {
            get
            {
                lock (moLock)
                {
                    int nCustomer;
                    if (!moLogins.TryGetValue(OperationContext.Current.SessionId, out nCustomer))
                        throw new FaultException("Not logged in.");
                    return nCustomer;
                }
            }
        }

        public LoginResult Login(byte[] anDalrizaID, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sProtocolVersion, string sOSVersion, string sSettings)
        {
            string sUser = VelnoMex.modCommGlobal.DecryptTripleDES(anDalrizaID);
            if (sUser.Length == 0)
                throw new FaultException("Invalid user name or password.");
            lock (moLock)
            {
                int nCustomer;
                if (!moCustomers.TryGetValue(sUser, out nCustomer))
                    moCustomers.Add(sUser, nCustomer = 1000 + moCustomers.Count + 1);
                moLogins[OperationContext.Current.SessionId] = nCustomer;
                return new LoginResult { ServerVersion = sProtocolVersion, CustNum = nCustomer, Entitlements = string.Empty };
            }
        }

        public StartSessionResult StartTradingSession(string sessionName, string sessionDataURL, int periodicity, int compression, DateTime tradingStartDate, bool enforceInstructorSettings, string eliteAccountName, bool createEliteAccount)
        {
            int nCustomer = Customer;
            lock (moLock)
            {
                string sData;
                if (!moUploads.TryGetValue(nCustomer, out sData))
                    throw new FaultException("No trading session data was uploaded.");
                Session oSession = moSessions.FirstOrDefault(o => string.Equals(o.Name, sessionName, StringComparison.OrdinalIgnoreCase));
                if (oSession != null && oSession.Instructor != nCustomer)
                    throw new FaultException("Another instructor has started the session " + sessionName + ".");
                moSessions.Remove(oSession);
                oSession = new Session
                {
                    Number = moSessions.Count == 0 ? 1 : moSessions.Max(o => o.Number) + 1,
                    Id = Guid.NewGuid().ToString(), Name = sessionName, Instructor = nCustomer, DataFile = sData,
                    Periodicity = periodicity, Compression = compression, TradingDate = tradingStartDate,
                };
                moSessions.Add(oSession);
                return new StartSessionResult(true, null) { EliteTraderSystemId = oSession.Number, EliteTraderSystemName = sessionName, Settings = string.Empty };
            }
        }

        public TradingSimulatorResult StopTradingSession(string sessionName)
        {
            int nCustomer = Customer;
            Session oSession;
            lock (moLock)
            {
                oSession = moSessions.FirstOrDefault(o => o.Instructor == nCustomer && string.Equals(o.Name, sessionName, StringComparison.OrdinalIgnoreCase));
                if (oSession == null)
                    throw new FaultException("No session " + sessionName + " of yours is running.");
                moSessions.Remove(oSession);
            }
            Tell(oSession, o => o.TradingSessionStopped(oSession.Name));
            return new TradingSimulatorResult(true, null);
        }

        public TradingSessionResult SubscribeToTradingSession(string sessionId, string eliteAccountName, bool createEliteAccount)
        {
            _ = Customer;
            lock (moLock)
            {
                Session oSession = moSessions.FirstOrDefault(o => o.Id == sessionId || string.Equals(o.Name, sessionId, StringComparison.OrdinalIgnoreCase));
                if (oSession == null)
                    throw new FaultException("No trading session " + sessionId + " has been started.");
                oSession.Students.Add(OperationContext.Current.GetCallbackChannel<ITradingSimulatorServiceCallback>());
                return new TradingSessionResult(true, null)
                {
                    SessionName = oSession.Name, SessionId = oSession.Id,
                    TradingSessionDataURL = msDataURL + oSession.Instructor + "/" + Path.GetFileName(oSession.DataFile),
                    Periodicity = oSession.Periodicity, Compression = oSession.Compression, TradingStartDate = oSession.TradingDate,
                    EliteTraderSystemId = oSession.Number, EliteTraderSystemName = oSession.Name,
                };
            }
        }

        public TradingSimulatorResult SetTradingDate(DateTime tradingDate)
        {
            int nCustomer = Customer;
            Session oSession;
            lock (moLock)
            {
                oSession = moSessions.FirstOrDefault(o => o.Instructor == nCustomer);
                if (oSession == null)
                    throw new FaultException("No session of yours is running.");
                oSession.TradingDate = tradingDate;
            }
            Tell(oSession, o => o.SetTradingDate(tradingDate));
            return new TradingSimulatorResult(true, null);
        }

        public void ImAlive()
        {
        }

        public bool Disconnect()
        {
            lock (moLock)
                moLogins.Remove(OperationContext.Current.SessionId);
            return true;
        }

        /// <summary>Calls each student of the session back; a student gone is dropped.</summary>
        void Tell(Session oSession, Action<ITradingSimulatorServiceCallback> fnCall)
        {
            ITradingSimulatorServiceCallback[] aoStudents;
            lock (moLock)
                aoStudents = oSession.Students.ToArray();
            foreach (var oStudent in aoStudents)
            {
                try
                {
                    fnCall(oStudent);
                }
                catch (Exception)
                {
                    lock (moLock)
                        oSession.Students.Remove(oStudent);
                }
            }
        }
    }

    public sealed class TradingSimulatorServerHost : IDisposable
    {
        readonly ServiceHost moHost;
        readonly UploadListener moUploads;

        /// <summary>
        /// Listens at net.tcp://127.0.0.1:nPort/TradingSimulatorService/tcp, where the client looks
        /// (ServerRouting.ini [TradingSimulator] ForceServer or VTWeb.INI [TradingGameServer]
        /// Server1), and takes and gives session data at http://127.0.0.1:nDataPort/ (VTWeb.INI
        /// [TradingSimulatorServer] UploadTradingSimulatorURL), stored under sDataDir.
        /// </summary>
        public TradingSimulatorServerHost(int nPort, int nDataPort, string sDataDir)
        {
            var oService = new TradingSimulatorService("http://127.0.0.1:" + nDataPort + "/");
            moUploads = new UploadListener(nDataPort, sDataDir);
            moUploads.FileReceived += oService.FileUploaded;
            moHost = new ServiceHost(oService);
            moHost.AddServiceEndpoint(typeof(ITradingSimulatorStandIn), new NetTcpBinding(SecurityMode.None), "net.tcp://127.0.0.1:" + nPort + "/TradingSimulatorService/tcp");
            moHost.Open();
        }

        public void Dispose()
        {
            moHost.Abort();
            moUploads.Dispose();
        }

        static void Main(string[] asArgs)
        {
            int nPort = asArgs.Length > 0 ? int.Parse(asArgs[0]) : 7718;
            int nDataPort = asArgs.Length > 1 ? int.Parse(asArgs[1]) : 7719;
            string sDir = asArgs.Length > 2 ? asArgs[2] : "TradingSimulatorData";
            using (new TradingSimulatorServerHost(nPort, nDataPort, sDir))
            {
                Console.WriteLine("Trading simulator server on 127.0.0.1:{0}, session data on http://127.0.0.1:{1}/ in {2}.", nPort, nDataPort, Path.GetFullPath(sDir));
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
