/*
 * Provides a COM-visible client for a trading-simulation server, reached over a WCF net.tcp duplex
 * channel whose callbacks land on this same object. Callers construct it, call Initialize, then
 * Connect. Connect runs a worker thread that resolves a server address and logs in while the
 * caller polls with a timeout. A keep-alive thread then pings every five seconds and reports a
 * lost channel through the disconnect callback. Server callbacks are marshalled to the thread that
 * called Initialize and forwarded to subscribers of the public events. Instructors start sessions
 * by masking and uploading a profile; students subscribe by downloading the zipped session data.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Data;
using System.IO;
using System.Net;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using System.Diagnostics;
using ZenveLor;
using VelnoMex;
using TELDAREL;

namespace TradingSimulator
{
    //*************************************************************
    // Trading Simulator API
    //*************************************************************
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [ComSourceInterfaces(typeof(ITradingSimulatorAPIEvents))]
    [GuidAttribute("E5ABDFEA-048D-4803-9ACD-20EF1D9BE649")]
    public class TradingSimulatorAPI : ITradingSimulatorAPI, ITradingSimulatorServiceCallback
    {
        #region Private Fields

        /// <summary>
        /// These five fields hold the bound Handle* methods and serve as BeginInvoke targets when
        /// callbacks are marshalled to the UI thread. They are assigned in Initialize and are
        /// separate from the *Value fields that hold subscribers.
        /// </summary>
        protected DisconnectedDelegate m_delegateDisconnected;
        protected ConnectedDelegate m_delegateConnected;
        protected ServerAlertDelegate m_delegateServerAlert;        
        protected SetTradingDateDelegate m_delegateSetTradingDate;
        protected TradingSessionStoppedDelegate m_delegateTradingSessionStopped;        

        // Set to true when communication has been established with the server
        protected bool mbConnected = false;

        /// <summary>
        /// "Sync" object for executing methods on the UI thread
        /// </summary>
        protected UserControl m_threadSync;

        /// <summary>
        /// The simulation flags are set by StartTradingSimulationSession or
        /// SubscribeToTradingSimulationSession and cleared by Terminate. m_isInstructor is true
        /// only after a successful StartTradingSimulationSession.
        /// </summary>
        protected bool m_inSimulationSession;
        protected bool m_isInstructor;
        /// <summary>
        /// This is the name sent by StopTradingSession. Only StartTradingSimulationSession sets it.
        /// Disconnect, HandleDisconnected and the start of a subscribe clear it, so a student
        /// client sends an empty name.
        /// </summary>
        protected string m_tradingSessionName;
        protected int m_eliteTraderSystemId;
        protected string m_eliteTraderSystemName;
        /// <summary>
        /// Stays DateTime.MinValue until HeartBeat or one of the ServerAlert, SetTradingDate or
        /// TradingSessionStopped callbacks stamps it with local time.
        /// </summary>
        protected DateTime m_lastConnectionActivityTime = DateTime.MinValue;

        /// <summary>
        /// Defaults to 30 seconds in the constructor and is replaced by Initialize. It bounds each
        /// WaitForCompletion and the gateway login, and ConnectInternal allows 2.2 times this value
        /// for the whole connect.
        /// </summary>
        private TimeSpan m_timeout;
        private string m_productName;
        private string m_productVersion;
        /// <summary>
        /// ConnectGateway rebuilds this list on every connect. Each of its successful paths adds
        /// exactly one entry.
        /// </summary>
        private List<string> m_listServers;
        private string m_user;
        private string m_password;
        private int m_customerNumber;
        /// <summary>
        /// The channel event handlers set these flags, ConnectInternal resets them once a channel
        /// is open, and the keep-alive thread reads them to decide that the connection is lost.
        /// </summary>
        private bool mbChannelFaulted;
        private bool mbChannelClosed;
        /// <summary>
        /// Disconnect sets this flag and the next Connect clears it. While it is set, the
        /// keep-alive loop exits and TryReconnect stops between steps.
        /// </summary>
        private bool m_closing;
        /// <summary>
        /// Holds the server that accepted the login; it is used only in the connect-time log line.
        /// </summary>
        private string m_connectedServer = string.Empty;

        /// <summary>
        /// Started in Connect and stopped in StopKeepAliveThread, both under the write lock so
        /// neither sees a half-assigned reference. The thread also clears the field itself when its
        /// loop ends.
        /// </summary>
        private Thread moKeepAliveThread;
        /// <summary>
        /// With NoRecursion, the thread holding the write lock cannot enter it again. Connect
        /// therefore releases the lock from StopKeepAliveThread before taking it again to start the
        /// new thread.
        /// </summary>
        private ReaderWriterLockSlim moKeepAliveThreadLock;
        /// <summary>
        /// A manual-reset event that Connect recreates unsignalled. StopKeepAliveThread sets it,
        /// which wakes the keep-alive wait and makes WaitForCompletion and WaitConnect return
        /// early. It stays signalled until the next Connect replaces it.
        /// </summary>
        private ManualResetEvent moEventTerminate;

        /// <summary>
        /// Subscriber list behind UserDisconnectedEvent, invoked by HandleDisconnected.
        /// </summary>
        private DisconnectedDelegate m_delegateDisconnectedValue;

        /// <summary>
        /// Invoked when the client is disconnected from the server
        /// </summary>
        public event DisconnectedDelegate UserDisconnectedEvent
        {
            // The subscriber is added without a lock. The new list is combined from a snapshot and
            // stored only if the field still equals that snapshot; otherwise the loop retries with
            // the value another thread wrote. If two threads add A and B at once, one swap wins
            // and the other recombines, so neither handler is lost.
            add
            {
                var oldValue = m_delegateDisconnectedValue;
                var assumedValue = oldValue;
                do
                {
                    oldValue = assumedValue;
                    var newValue = (DisconnectedDelegate)Delegate.Combine(oldValue, value);
                    // CompareExchange returns the value that was in the field. When that equals
                    // oldValue the swap happened and the loop ends.
                    assumedValue = System.Threading.Interlocked.CompareExchange(ref m_delegateDisconnectedValue, newValue, oldValue);
                }
                while (assumedValue != oldValue);
            }
            // Uses the same compare-and-swap loop with Delegate.Remove. Removing a handler that is
            // not in the list leaves it unchanged, and removing the last one leaves null.
            remove
            {
                var oldValue = m_delegateDisconnectedValue;
                var assumedValue = oldValue;
                do
                {
                    oldValue = assumedValue;
                    var newValue = (DisconnectedDelegate)Delegate.Remove(oldValue, value);
                    assumedValue = System.Threading.Interlocked.CompareExchange(ref m_delegateDisconnectedValue, newValue, oldValue);
                }
                while (assumedValue != oldValue);
            }
        }

        /// <summary>
        /// Subscriber list behind UserConnectedEvent, invoked by HandleConnected.
        /// </summary>
        private ConnectedDelegate m_delegateConnectedValue;

        /// <summary>
        /// Invoked when the client is reconnected automatically to the server
        /// </summary>
        public event ConnectedDelegate UserConnectedEvent
        {
            // Adds and removes with the same lock-free compare-and-swap loop as
            // UserDisconnectedEvent.
            add
            {
                var oldValue = m_delegateConnectedValue;
                var assumedValue = oldValue;
                do
                {
                    oldValue = assumedValue;
                    var newValue = (ConnectedDelegate)Delegate.Combine(oldValue, value);
                    assumedValue = System.Threading.Interlocked.CompareExchange(ref m_delegateConnectedValue, newValue, oldValue);
                }
                while (assumedValue != oldValue);
            }
            remove
            {
                var oldValue = m_delegateConnectedValue;
                var assumedValue = oldValue;
                do
                {
                    oldValue = assumedValue;
                    var newValue = (ConnectedDelegate)Delegate.Remove(oldValue, value);
                    assumedValue = System.Threading.Interlocked.CompareExchange(ref m_delegateConnectedValue, newValue, oldValue);
                }
                while (assumedValue != oldValue);
            }
        }

        /// <summary>
        /// Subscriber list behind ServerAlertEvent, invoked by HandleServerAlert.
        /// </summary>
        private ServerAlertDelegate m_delegateServerAlertValue;

        /// <summary>
        /// Server Alerts sent by the server
        /// </summary>
        public event ServerAlertDelegate ServerAlertEvent
        {
            // Adds and removes with the same compare-and-swap loop as the other events.
            add
            {
                var oldValue = m_delegateServerAlertValue;
                var assumedValue = oldValue;
                do
                {
                    oldValue = assumedValue;
                    var newValue = (ServerAlertDelegate)Delegate.Combine(oldValue, value);
                    assumedValue = System.Threading.Interlocked.CompareExchange(ref m_delegateServerAlertValue, newValue, oldValue);
                }
                while (assumedValue != oldValue);
            }
            remove
            {
                var oldValue = m_delegateServerAlertValue;
                var assumedValue = oldValue;
                do
                {
                    oldValue = assumedValue;
                    var newValue = (ServerAlertDelegate)Delegate.Remove(oldValue, value);
                    assumedValue = System.Threading.Interlocked.CompareExchange(ref m_delegateServerAlertValue, newValue, oldValue);
                }
                while (assumedValue != oldValue);
            }
        }

        /// <summary>
        /// Subscriber list behind SetTradingDateEvent, invoked by HandleSetTradingDate with a local
        /// time.
        /// </summary>
        private SetTradingDateDelegate m_delegateSetTradingDateValue;

        /// <summary>
        /// This event lets client applications know that the server has changed its 
        /// "current clock time" so that the applications can synch too 
        /// </summary>
        public event SetTradingDateDelegate SetTradingDateEvent
        {
            // Adds and removes with the same compare-and-swap loop as the other events.
            add
            {
                var oldValue = m_delegateSetTradingDateValue;
                var assumedValue = oldValue;
                do
                {
                    oldValue = assumedValue;
                    var newValue = (SetTradingDateDelegate)Delegate.Combine(oldValue, value);
                    assumedValue = System.Threading.Interlocked.CompareExchange(ref m_delegateSetTradingDateValue, newValue, oldValue);
                }
                while (assumedValue != oldValue);
            }
            remove
            {
                var oldValue = m_delegateSetTradingDateValue;
                var assumedValue = oldValue;
                do
                {
                    oldValue = assumedValue;
                    var newValue = (SetTradingDateDelegate)Delegate.Remove(oldValue, value);
                    assumedValue = System.Threading.Interlocked.CompareExchange(ref m_delegateSetTradingDateValue, newValue, oldValue);
                }
                while (assumedValue != oldValue);
            }
        }

        /// <summary>
        /// Subscriber list behind TradingSessionStoppedEvent, invoked by
        /// HandleTradingSessionStopped.
        /// </summary>
        private TradingSessionStoppedDelegate m_delegateTradingSessionStoppedValue;

        /// <summary>
        /// This event lets client applications know that the server has stopped the sessin
        /// </summary>
        public event TradingSessionStoppedDelegate TradingSessionStoppedEvent
        {
            // Adds and removes with the same compare-and-swap loop as the other events.
            add
            {
                var oldValue = m_delegateTradingSessionStoppedValue;
                var assumedValue = oldValue;
                do
                {
                    oldValue = assumedValue;
                    var newValue = (TradingSessionStoppedDelegate)Delegate.Combine(oldValue, value);
                    assumedValue = System.Threading.Interlocked.CompareExchange(ref m_delegateTradingSessionStoppedValue, newValue, oldValue);
                }
                while (assumedValue != oldValue);
            }
            remove
            {
                var oldValue = m_delegateTradingSessionStoppedValue;
                var assumedValue = oldValue;
                do
                {
                    oldValue = assumedValue;
                    var newValue = (TradingSessionStoppedDelegate)Delegate.Remove(oldValue, value);
                    assumedValue = System.Threading.Interlocked.CompareExchange(ref m_delegateTradingSessionStoppedValue, newValue, oldValue);
                }
                while (assumedValue != oldValue);
            }
        }

        /// <summary>
        /// Each server attempt in ConnectTradingSimulator replaces this channel. CloseProxy,
        /// AbortConnection and Disconnect's abort path set it to null, so the keep-alive thread
        /// copies it to a local before use.
        /// </summary>
        private TradingSimulatorServerChannel moProxy = null;

        #endregion

        #region Construction

        //Constructor
        public TradingSimulatorAPI()
        {
            // The default timeout and the lock are created here so that StopKeepAliveThread and
            // Connect can run even before Initialize. Failures are logged and swallowed.
            try
            {
                m_timeout = TimeSpan.FromSeconds(30);
                moKeepAliveThreadLock = new ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion);
                m_tradingSessionName = string.Empty;
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
            }
        }

        /// <summary>
        /// Must run before Connect and before any callback, because Connected and the callbacks
        /// dereference m_threadSync. The timeout is in seconds: 30 gives 30 seconds per call and 66
        /// seconds for a whole connect. Errors are logged, not thrown.
        /// </summary>
        public void Initialize(string user, string password, string productName, string productVersion, int timeout)
        {
            try
            {
                modGatewayMain.Initialize();
                m_user = user;
                m_password = password;
                m_productName = productName;
                m_productVersion = productVersion;
                m_timeout = TimeSpan.FromSeconds(timeout);

                // NOTE: Delegates must be instantiated or BeginInvoke will throw an InvalidOperationException.
                m_delegateDisconnected = HandleDisconnected;
                m_delegateSetTradingDate = HandleSetTradingDate;
                m_delegateServerAlert = HandleServerAlert;
                m_delegateConnected = HandleConnected;
                m_delegateTradingSessionStopped = HandleTradingSessionStopped;

                // The control belongs to the thread that calls Initialize. Callbacks from other
                // threads are posted to that thread, so it needs a running message loop.
                m_threadSync = new System.Windows.Forms.UserControl();
                // Reading Handle forces the window handle to exist. Without a handle,
                // InvokeRequired reports false from any thread and BeginInvoke throws, so
                // callbacks would run on the channel thread.
                IntPtr handle = m_threadSync.Handle;

            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
            }
        }

        /// <summary>
        /// Disconnect has already signalled the terminate event through StopKeepAliveThread.
        /// Dropping the reference here leaves Connect to create a fresh event, and the session
        /// flags are reset so properties report no session.
        /// </summary>
        public void Terminate()
        {
            try
            {
                // If the user has not explicitly disconnected, then do it now.
                Disconnect();

                moEventTerminate = null;
                m_inSimulationSession = false;
                m_isInstructor = false;
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
            }
        }

        #endregion

        #region Private Properties

        /// <summary>
        /// Interval between keep-alive pings. It is also the longest a faulted or closed channel
        /// can go unnoticed before the disconnect is reported.
        /// </summary>
        private TimeSpan KEEP_ALIVE_INTERVAL = new TimeSpan(0, 0, 5);

        #endregion

        #region Public Functions

        /// <summary>
        /// When true, ConnectGateway skips the gateway login and uses one fixed local server
        /// address. It is checked before QAMode.
        /// </summary>
        public bool DebugMode { get; set; }

        /// <summary>
        /// When true and DebugMode is false, QAServer becomes the only server and the gateway login
        /// is skipped.
        /// </summary>
        public bool QAMode { get; set; }

        public string QAServer { get; set; }

        //IsConnected
        public bool IsConnected
        {
            // Login and Connected set this flag; Disconnect, AbortConnection, the keep-alive loss
            // path and the Disconnected callback clear it.
            get { return mbConnected; }
        }

        //Customer Number
        public int CustomerNumber
        {
            // Holds the value from the gateway login, which the TradingSimulator server's login
            // result then overwrites.
            get { return m_customerNumber; }
        }

        public bool InSimulationSession { get { return m_inSimulationSession; } }

        public bool IsInstructor { get { return m_isInstructor; } }

        public int EliteTraderSystemId { get { return m_eliteTraderSystemId; } }

        public string EliteTraderSystemName { get { return m_eliteTraderSystemName; } }

        /// <summary>
        /// Local time of the last HeartBeat or server callback, or DateTime.MinValue if none has
        /// occurred.
        /// </summary>
        public DateTime LastConnectionActivityTime { get { return m_lastConnectionActivityTime; } }

        #endregion

        /// <summary>
        /// Returns true for a CNSException error, or when the exception's exact runtime type is one
        /// of the listed types. The comparison uses GetType() equality, so a subclass counts only
        /// if it is listed itself, and a generic FaultException&lt;T&gt; does not count as
        /// FaultException. If the check throws, it logs and returns false.
        /// </summary>
        public static bool IsCommunicationException(Exception exception)
        {
            try
            {
                // A placeholder that IsNSError fills through the ref argument; the code compares
                // it only in IsBadCredentialsException.
                enuNSError eErrorResult = new enuNSError();

                return CNSException.IsNSError(exception, ref eErrorResult) ||
                    exception.GetType() == typeof(FaultException) ||
                    exception.GetType() == typeof(CommunicationException) ||
                    exception.GetType() == typeof(TimeoutException) ||
                    exception.GetType() == typeof(System.ServiceModel.EndpointNotFoundException) ||
                    exception.GetType() == typeof(System.Net.Sockets.SocketException) ||
                    exception.GetType() == typeof(ForcedUpgradeException);
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
                return false;
            }
        }

        /// <summary>
        /// Returns true for a CNSException error code in the credential or entitlement set, or for
        /// any exception whose upper-cased message contains one of the four fragments. For example,
        /// "Invalid password" becomes "INVALID PASSWORD" and matches PASSWORD, while "ENTITL"
        /// covers both ENTITLED and ENTITLEMENT. Any exception thrown during the check is logged
        /// and gives false.
        /// </summary>
        public static bool IsBadCredentialsException(Exception exception)
        {
            try
            {
                enuNSError eErrorResult = new enuNSError();
                string sMessage = exception.Message.ToUpper();

                return (CNSException.IsNSError(exception, ref eErrorResult) && (
                    eErrorResult == enuNSError.enuInvalidUserPassword ||
                    eErrorResult == enuNSError.enuInvalidUserPassword ||
                    eErrorResult == enuNSError.enuNotEntitled ||
                    eErrorResult == enuNSError.enuAccessDenied)) ||
                    sMessage.Contains("USER") ||
                    sMessage.Contains("PASSWORD") ||
                    sMessage.Contains("ACCOUNT") ||
                    sMessage.Contains("ENTITL");
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
                return false;
            }
        }

        //Connect
        public bool Connect()
        {
            // Clearing m_closing lets the new keep-alive loop and TryReconnect run again. Any
            // previous keep-alive thread is stopped before its event is replaced, because that
            // thread waits on the old event.
            m_closing = false;
            StopKeepAliveThread();
            // The old event is closed only after its thread has stopped. The new event starts
            // unsignalled, so waits run until the next stop request.
            if (moEventTerminate != null)
                moEventTerminate.Close();
            moEventTerminate = new ManualResetEvent(false);

            //Sw start report
            Stopwatch oSw = new Stopwatch();
            oSw.Start();

            //Connect
            try
            {
                // A failure here is logged and shown in a message box, and Connect returns false
                // without starting the keep-alive thread or raising UserConnectedEvent.
                ConnectInternal();
            }
            catch (Exception ex)
            {
                modOTError.LogException(ex);
                MessageBox.Show(ex.Message, "Connect Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            oSw.Stop();
            modOTError.Log("TradingSimulator: The entire connect and login process to {0} took {1}", m_connectedServer, oSw.Elapsed);

            // Start the keep-alive thread
            moKeepAliveThreadLock.EnterWriteLock();
            try
            {
                // Starting the thread under the write lock keeps a concurrent StopKeepAliveThread
                // from reading the field while it is being assigned.
                moKeepAliveThread = new Thread(KeepAliveThread);
                moKeepAliveThread.Start();
            }
            finally
            {
                moKeepAliveThreadLock.ExitWriteLock();
            }

            // Sets mbConnected and raises UserConnectedEvent, posting it to the UI thread when
            // Connect runs elsewhere.
            Connected();

            return true;
        }

        //Disconnect
        public void Disconnect()
        {
            // m_closing is set first so the keep-alive loop exits after it is woken. The proxy is
            // then closed, with a polite server Disconnect call when the channel is open.
            // UserDisconnectedEvent is not raised here.
            try
            {
                m_closing = true;

                StopKeepAliveThread();
                CloseProxy();
            }
            catch (Exception oEx)
            {
                //If the problem is a communication exception, don't log and rethrow it
                //If it's a different issue, then log and don't rethrow it
                if (IsCommunicationException(oEx))
                    modOTError.Log("Disconnect failed (communication exception): " + oEx.Message);
                else
                    modOTError.LogException(oEx);
                // After a failed close, the channel is aborted and dropped so the next Connect
                // starts from a null proxy. An abort failure is only logged.
                try
                {
                    if (moProxy != null)
                    {
                        moProxy.Abort();
                        moProxy = null;
                    }
                }
                catch (Exception ex)
                {
                    modOTError.Log("Proxy abort failed: " + ex.Message);
                }
            }
            // Runs whether or not the close succeeded, so after Disconnect the client always
            // reports not connected and no session name.
            mbConnected = false;
            m_tradingSessionName = string.Empty;
        }

        /// <summary>
        /// Shows a busy cursor, connects if needed, masks the profile, uploads it, then starts the
        /// session on the server and records instructor state. A server fault of type
        /// StartTradingSessionException is shown to the user and returns false. Any other error
        /// resets the cursor, is logged and rethrown.
        /// </summary>
        public bool StartTradingSimulationSession(string sessionName, string profileFile, ZenveLor.enuPeriodicity periodicity, short compression, DateTime tradingStartDate, bool showStrategies, bool showTransform, bool showIndexes, bool showSymbols, bool showGroups, bool showAccount)
        {
            modMain.goMouse.Busy();
            try
            {
                if (!IsConnected && !Connect())
                {
                    modMain.goMouse.Done();
                    return false;
                }

                // PrepareProfileForSimulation edits the caller's profile file in place, and
                // UploadTradingSessionData then copies that file. This order ensures the upload
                // carries the masked symbols and groups.
                PrepareProfileForSimulation(profileFile, showStrategies, showTransform, showIndexes, showSymbols, showGroups, showAccount);
                UploadTradingSessionData(profileFile);

                IAsyncResult oResult = null;
                StartSessionResult startSessionResult = null;
                // The start date goes to the server in UTC. The student side converts the returned
                // date back with ToLocalTime, so both sides see the same instant.
                oResult = moProxy.Server.BeginStartTradingSession(sessionName, profileFile, (int)periodicity, compression, tradingStartDate.ToUniversalTime(), false, string.Empty, true, null, null);
                // If the terminate event fires, WaitForCompletion returns before completion, and
                // the APM End call below then blocks until the server call finishes.
                if (!oResult.CompletedSynchronously)
                    WaitForCompletion(oResult);

                // The server reports failure through Succeeded and Exception rather than a fault,
                // so its exception is rethrown here and handled by the catch blocks below.
                startSessionResult = moProxy.Server.EndStartTradingSession(oResult);
                if (!startSessionResult.Succeeded)
                    throw startSessionResult.Exception;

                // These fields are updated only after the server accepts the start, so a failed
                // start keeps the previous state.
                m_inSimulationSession = true;
                m_isInstructor = true;
                m_tradingSessionName = sessionName;
                m_eliteTraderSystemId = startSessionResult.EliteTraderSystemId;
                m_eliteTraderSystemName = startSessionResult.EliteTraderSystemName;

                modMain.goMouse.Done();
                return true;
            }
            catch (FaultException<StartTradingSessionException>  oEx)
            {
                modMain.goMouse.Done();
                modOTError.LogException(oEx);
                MessageBox.Show(oEx.Message, "Game Start Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            catch (Exception oEx)
            {
                modMain.goMouse.Done();
                modOTError.LogException(oEx);
                throw;
            }
        }

        /// <summary>
        /// Clears the session name, connects if needed, subscribes, downloads and unpacks the
        /// session zip, then returns the profile location and simulation parameters through the ref
        /// arguments. A NoSessionStartedException fault shows a message and returns false; other
        /// errors reset the cursor and are rethrown.
        /// </summary>
        public bool SubscribeToTradingSimulationSession(string sessionId, string eliteAccountName, bool createEliteAccount, ref string profilePath, ref string profileName, ref enuPeriodicity simulationPeriodicity, ref short simulationCompression, ref DateTime simulationStartDate)
        {
            modMain.goMouse.Busy();
            m_tradingSessionName = string.Empty;

            // This check sits outside the try, but Connect catches its own connection errors and
            // returns false, resetting the cursor on the way out.
            if (!IsConnected && !Connect())
            {
                modMain.goMouse.Done();
                return false;
            }

            try
            {
                IAsyncResult oResult = null;
                TradingSessionResult tradingSessionResult = null;
                oResult = moProxy.Server.BeginSubscribeToTradingSession(sessionId, eliteAccountName, createEliteAccount, null, null);
                if (!oResult.CompletedSynchronously)
                    WaitForCompletion(oResult);

                tradingSessionResult = moProxy.Server.EndSubscribeToTradingSession(oResult);
                if (!tradingSessionResult.Succeeded)
                    throw tradingSessionResult.Exception;

                // Sends profilePath and profileName back to the caller as the extracted profile
                // from the downloaded zip.
                DownloadTradingSessionData(tradingSessionResult.TradingSessionDataURL, ref profilePath, ref profileName);
                PrepareProfileForStudent(profilePath);
                // The server works in UTC. Periodicity arrives as an int and is cast to
                // ZenveLor.enuPeriodicity, and compression is narrowed to short.
                simulationStartDate = tradingSessionResult.TradingStartDate.ToLocalTime();
                simulationPeriodicity = (ZenveLor.enuPeriodicity)tradingSessionResult.Periodicity;
                simulationCompression = (short)tradingSessionResult.Compression;

                // A subscriber is never the instructor, and m_tradingSessionName stays empty for
                // it.
                m_inSimulationSession = true;
                m_isInstructor = false;
                m_eliteTraderSystemId = tradingSessionResult.EliteTraderSystemId;
                m_eliteTraderSystemName = tradingSessionResult.EliteTraderSystemName;

                modMain.goMouse.Done();
                return true;
            }
            catch (FaultException<NoSessionStartedException> oEx)
            {
                modMain.goMouse.Done();
                modOTError.LogException(oEx);
                MessageBox.Show(oEx.Message, "No Game Started", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return false;
            }
            catch (Exception oEx)
            {
                modMain.goMouse.Done();
                modOTError.LogException(oEx);
                throw;
            }
        }

        /// <summary>
        /// Connects if needed and sends the date to the server in UTC. The inner catch logs with a
        /// flag that is true only for non-fault exceptions, then rethrows. The outer catch logs
        /// again and swallows the error, so callers never see a failure.
        /// </summary>
        public void SetTradingDate(DateTime tradingDate)
        {
            try
            {
                if (!IsConnected && !Connect())
                    return;

                try
                {
                    IAsyncResult oResult = null;
                    TradingSimulatorResult setTradingDateResult = null;
                    oResult = moProxy.Server.BeginSetTradingDate(tradingDate.ToUniversalTime(), null, null);
                    if (!oResult.CompletedSynchronously)
                        WaitForCompletion(oResult);

                    // A reported server failure becomes an ApplicationException carrying the
                    // server's message, which the catches above then log and swallow.
                    setTradingDateResult = moProxy.Server.EndSetTradingDate(oResult);
                    if (!setTradingDateResult.Succeeded)
                        throw new ApplicationException(setTradingDateResult.Exception.Message);
                }
                catch (Exception oEx)
                {
                    modOTError.LogException(oEx, (oEx is FaultException) == false);
                    throw;
                }
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
            }
        }

        /// <summary>
        /// Sends m_tradingSessionName to the server and uses the same two-level log-then-swallow
        /// handling as SetTradingDate. A student client sends an empty name because subscribing
        /// never sets it.
        /// </summary>
        public void StopTradingSession()
        {
            try
            {
                if (!IsConnected && !Connect())
                    return;

                try
                {
                    IAsyncResult oResult = null;
                    TradingSimulatorResult stopTradingSessionResult = null;
                    oResult = moProxy.Server.BeginStopTradingSession(m_tradingSessionName, null, null);
                    if (!oResult.CompletedSynchronously)
                        WaitForCompletion(oResult);

                    stopTradingSessionResult = moProxy.Server.EndStopTradingSession(oResult);
                    if (!stopTradingSessionResult.Succeeded)
                        throw new ApplicationException(stopTradingSessionResult.Exception.Message);
                }
                catch (Exception oEx)
                {
                    modOTError.LogException(oEx, (oEx is FaultException) == false);
                    throw;
                }
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
            }
        }

        /// <summary>
        /// Shows the instructor settings dialog modally. The start time is editable only for
        /// intraday sessions. If the user cancels, every ref argument keeps its incoming value and
        /// false is returned.
        /// </summary>
        public bool GetGameSettingsInstructor(string defaultSessionName, bool intradaySession, DateTime defaultStartDate, ref string sessionName, ref DateTime sessionStartDate, ref bool showStrategies, ref bool showTransform, ref bool showIndexes, ref bool showSymbols, ref bool showGroups, ref bool showAccount)
        {
            try
            {
                frmGetGameSettingsInstructor gameSettings = new frmGetGameSettingsInstructor();
                gameSettings.SessionName = defaultSessionName;
                gameSettings.SessionStartDate = defaultStartDate;
                gameSettings.SessionStartTime = defaultStartDate;
                gameSettings.SessionStartTimeEnabled = intradaySession;
                if (gameSettings.ShowDialog() != DialogResult.OK)
                    return false;

                sessionName = gameSettings.SessionName;
                // Joins the date part of the picked date with the time of day of the picked time.
                // A date chosen with a time of 09:30 gives that day at 09:30, whatever time the
                // date field carried.
                sessionStartDate = gameSettings.SessionStartDate.Date.Add(gameSettings.SessionStartTime.TimeOfDay);
                showStrategies = gameSettings.ShowStrategies;
                showTransform = gameSettings.ShowTransform;
                showIndexes = gameSettings.ShowIndexes;
                showSymbols = gameSettings.ShowSymbols;
                showGroups = gameSettings.ShowGroups;
                showAccount = gameSettings.ShowAccount;

                return true;
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
                return false;
            }
        }

        /// <summary>
        /// Shows the student dialog modally and copies its two values out only on OK; cancellation
        /// and errors return false.
        /// </summary>
        public bool GetGameSettingsStudent(ref string sessionName, ref bool useInstructorSettings)
        {
            try
            {
                frmGetGameSettingsStudent gameSettings = new frmGetGameSettingsStudent();
                if (gameSettings.ShowDialog() != DialogResult.OK)
                    return false;

                sessionName = gameSettings.SessionName;
                useInstructorSettings = gameSettings.UseInstructorSettings;
                return true;
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
                return false;
            }
        }

        #region Server State

        //CloseProxy
        private void CloseProxy()
        {
            // The channel handlers are unhooked first so that closing the channel on purpose does
            // not set the Closed or Faulted flags that the keep-alive thread treats as a lost
            // connection.
            if (moProxy == null)
                return;

            try
            {
                moProxy.InnerDuplexChannel.Closed -= InnerDuplexChannel_Closed;
                moProxy.InnerDuplexChannel.Faulted -= InnerDuplexChannel_Faulted;

                // The server Disconnect call is attempted only on an open channel, and its failure
                // is just logged so the local close still happens.
                if (moProxy.State == CommunicationState.Opened)
                {
                    try
                    {
                        moProxy.Server.Disconnect();
                    }
                    catch (Exception ex)
                    {
                        modOTError.Log("Disconnect call failed: " + ex.Message);
                    }
                }
                // If Close throws, the channel is aborted instead. The finally block always
                // disposes the inner channel and nulls the field, even when Abort also throws.
                try
                {
                    moProxy.Close();
                }
                catch
                {
                    moProxy.Abort();
                }
                finally
                {
                    moProxy.InnerChannel.Dispose();
                    moProxy = null;
                }
            }
            catch (Exception ex)
            {
                modOTError.Log("Close Proxy failed: " + ex.Message);
            }
        }

        //TryReconnect
        private void TryReconnect()
        {
            // Each step can take seconds, and Disconnect may set m_closing from another thread
            // meanwhile. Checking it between steps stops a reconnect from reopening or announcing
            // a connection the user has just closed.
            if (m_closing)
                return;

            CloseProxy();

            if (m_closing)
                return;

            ConnectInternal();

            if (m_closing)
                return;

            Connected();
        }

        //AbortConnection
        private void AbortConnection()
        {
            // Stops the keep-alive thread and tears down the channel without a server Disconnect
            // call and without setting m_closing. A faulted channel is aborted because Close on a
            // faulted WCF channel throws; any other state is closed.
            try
            {
                StopKeepAliveThread();
                if (moProxy != null)
                {
                    moProxy.InnerDuplexChannel.Closed -= InnerDuplexChannel_Closed;
                    moProxy.InnerDuplexChannel.Faulted -= InnerDuplexChannel_Faulted;
                    if (moProxy.State != CommunicationState.Faulted)
                        moProxy.Close();
                    else
                        moProxy.Abort();
                    moProxy.InnerChannel.Dispose();
                    moProxy = null;
                }
            }
            catch (Exception oEx)
            {
                //If the problem is a communication exception, don't log and rethrow it
                //If it's a different issue, then log and don't rethrow it
                if (IsCommunicationException(oEx))
                    modOTError.Log("Abort failed (communication exception): " + oEx.Message);
                else
                    modOTError.LogException(oEx);
                // Fallback teardown after a failed close: the channel is aborted and dropped.
                // mbConnected is cleared below in every case.
                if (moProxy != null)
                {
                    moProxy.Abort();
                    moProxy = null;
                }
            }
            mbConnected = false;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Waits until it's completed for 30 seconds by default, otherwise it throws a timeout exception. Also returns immediately if Terminate is invoked
        /// </summary>
        /// <param name="oResult"></param>
        private void WaitForCompletion(IAsyncResult oResult)
        {
            // Uses m_timeout, which is 30 seconds unless Initialize supplied another value.
            WaitForCompletion(oResult, m_timeout);
        }

        /// <summary>
        /// Waits until it's completed or times out. Also returns immediately if Terminate is invoked
        /// </summary>
        /// <param name="oResult"></param>
        /// <param name="timeout"></param>
        private void WaitForCompletion(IAsyncResult oResult, TimeSpan timeout)
        {
            // Polls IsCompleted about every 10 ms by waiting on the terminate event. It throws
            // TimeoutException once the elapsed time exceeds the timeout; with 30 seconds that is
            // roughly 3000 polls. If terminate is signalled, it returns without an exception and
            // leaves the call incomplete.
            DateTime dStartTime = DateTime.Now;
            while (!oResult.IsCompleted)
            {
                //If the timeout has passed, then abandon 
                if ((DateTime.Now.Subtract(dStartTime) > timeout))
                    throw new TimeoutException("A timeout has occurred, please try action again later.");

                //If returns true, the connection is going to be terminated
                if (moEventTerminate.WaitOne(10, true))
                    return;
            }
        }

        /// <summary>
        /// Hands the connection thread's exception back to ConnectInternal. The thread writes it
        /// before setting the connect event, and ConnectInternal reads it after the wait.
        /// </summary>
        private Exception m_connectException;

        /// <summary>
        /// Runs the gateway and server logins on a named worker thread while this thread polls for
        /// up to 2.2 times m_timeout. Both logins can each use a full m_timeout, so 30 seconds
        /// becomes 66. It rethrows the worker's exception or fails if the channel is not open. Only
        /// then are the fault flags reset and the channel handlers hooked.
        /// </summary>
        internal void ConnectInternal()
        {
            Thread connectThread = null;

            // Any previous channel is closed first, so its Closed or Faulted events cannot fire
            // into the new connection's state.
            CloseProxy();

            m_connectException = null;
            ManualResetEvent connectEvent = new ManualResetEvent(false);
            connectThread = new Thread(ConnectThread);
            connectThread.Name = "TradingSimulator Connection Thread";
            connectThread.Start(connectEvent);

            try
            {
                WaitConnect(connectEvent, m_timeout.TotalSeconds * 2.2);    // allow more time for connect and login

                if (m_connectException != null)
                    throw m_connectException;
                // Catches the case where the worker ended without error but left the channel in a
                // state other than Opened.
                if (moProxy.State != CommunicationState.Opened)
                    throw new ApplicationException(modLocalize.TL("A connection could not be made to the TradingSimulator server."));
            }
            finally
            {
                // After a timeout the worker may still be running. It gets five seconds to finish
                // and is then aborted, so each connect attempt leaves no thread behind.
                if (!connectThread.Join(5000))
                    connectThread.Abort();
            }

            // The flags are cleared and the handlers attached only after a successful open, so a
            // failure during login never marks the new channel as faulted.
            mbChannelFaulted = false;
            mbChannelClosed = false;
            moProxy.InnerDuplexChannel.Closed += InnerDuplexChannel_Closed;
            moProxy.InnerDuplexChannel.Faulted += InnerDuplexChannel_Faulted;
        }

        /// <summary>
        /// Exceptions are stored rather than thrown, because an unhandled exception on a worker
        /// thread would end the process. The finally block sets the event, so the caller wakes as
        /// soon as the worker fails instead of waiting out the full timeout.
        /// </summary>
        private void ConnectThread(object data)
        {
            ManualResetEvent connectEvent = (ManualResetEvent)data;
            try
            {
                m_connectException = null;
                Stopwatch oSw = new Stopwatch();
                oSw.Start();
                ConnectGateway();
                oSw.Stop();
                modOTError.Log("TradingSimulator: Connect and login to Gateway server took {0}", oSw.Elapsed);
                oSw.Reset();
                oSw.Start();
                ConnectTradingSimulator();
                oSw.Stop();
                modOTError.Log("TradingSimulator: Connect to TradingSimulator distribution server took {0}", oSw.Elapsed);
            }
            catch (Exception oEx)
            {
                m_connectException = oEx;
                modOTError.Log("ConnectThread error: " + oEx.Message);
            }
            finally
            {
                connectEvent.Set();
            }
        }

        /// <summary>
        /// Picks the server list in priority order: DebugMode, then QAMode, then a gateway login
        /// that supplies the customer number. After that it uses the ForceServer entry in
        /// ServerRouting.ini, then Server1 from a freshly refreshed VTWeb.INI, and throws if
        /// neither is set.
        /// </summary>
        private void ConnectGateway()
        {
            CGatewayConn.CLoginResult oLoginResult = null;

            m_listServers = new List<string>();
            //If we are debugging, then set a fake gateway server and return inmediatelly
            if (DebugMode)
            {
                m_listServers.Add("localhost:443");
                return;
            }

            //If we are in QA mode, then get the QA server
            if (QAMode)
            {
                m_listServers.Add(QAServer);
                return;
            }

            CGatewayConn oGatewayConn = new CGatewayConn();

            try
            {
                // Login problems come back in oLoginResult.Exception rather than as a thrown
                // exception, so they are checked explicitly below.
                oGatewayConn.Connect(modCommDataFeed.enuDataMode.eVTNuggets, m_user, m_password, m_timeout, ref oLoginResult);
                try
                {
                    // The gateway error is wrapped with the original as its inner exception. The
                    // nested finally blocks still disconnect and dispose the gateway connection on
                    // this path.
                    if (oLoginResult.Exception != null)
                        throw new ApplicationException(oLoginResult.Exception.Message, oLoginResult.Exception);
                    m_customerNumber = oLoginResult.nCustomerNumber;
                }
                finally
                {
                    //Close connection
                    oGatewayConn.Disconnect();
                }
            }
            finally
            {
                oGatewayConn.Dispose();
            }

            // Get the address of the app server from ServerRouting.ini
            string sServer = CIni.LoadStringFromIni(modAppUtils.AppPath + @"/ServerRouting.ini", "TradingSimulator", "ForceServer", string.Empty);
            // A non-empty ForceServer entry overrides the server list from VTWeb.INI.
            if (sServer != string.Empty)
            {
                m_listServers.Add(sServer);
                return;
            }

            //Try to get the game server list from VTWeb.ini, updating the file from the server first
            if (modUtilityMain.goOTProcessCallback != null)
                modUtilityMain.goOTProcessCallback.DownloadWEBIniFile(false);

            // Read after the optional refresh so the newest file is used. Only the Server1 key is
            // consulted.
            sServer = CIni.LoadStringFromIni(modAppUtils.AppPath + @"/Database/VTWeb.INI", "TradingGameServer", "Server1", string.Empty);
            if (sServer != string.Empty)
            {
                m_listServers.Add(sServer);
                return;
            }

            throw new ApplicationException("Game server(s) not found in VTWeb config file.");
        }

        /// <summary>
        /// Tries each listed server in order. Each attempt builds a duplex channel whose
        /// InstanceContext wraps this object, so server callbacks reach this class's
        /// ITradingSimulatorServiceCallback members. It then logs in, and the first success ends
        /// the loop. With an empty list nothing is tried and nothing is thrown here.
        /// </summary>
        private void ConnectTradingSimulator()
        {
            InstanceContext oInstanceContext = null;

            //Loop through list of servers until there is a successful connection
            m_connectedServer = string.Empty;
            for (int i = 0; i < m_listServers.Count; i++)
            {
                string sServer = m_listServers[i];
                try
                {
                    modOTError.Log("Connecting to TradingSimulator server ({0})...", sServer);

                    // A new context is created per attempt because a failed attempt closes its
                    // context below.
                    oInstanceContext = new InstanceContext(this);
                    string sEndPoint = string.Format("net.tcp://{0}/TradingSimulatorService/tcp", sServer);
                    // No endpoint configuration ships, so the binding is given here.
                    moProxy = new TradingSimulatorServerChannel(oInstanceContext, new NetTcpBinding(SecurityMode.None), new EndpointAddress(sEndPoint));
                    // Login throws on failure, so the lines that record success run only for a
                    // server that accepted the credentials.
                    Login();
                    modOTError.Log("Connect to {0} succeeded.", sServer);
                    m_connectedServer = sServer;
                    break;
                }
                catch (Exception ex)
                {
                    modOTError.Log("Connect to {0} failed: {1}", sServer, ex.Message);
                    // Cleanup errors are ignored so the original connect error is the one
                    // reported.
                    try
                    {
                        if (moProxy != null)
                        {
                            moProxy.Close();
                            moProxy = null;
                        }
                        if (oInstanceContext != null)
                        {
                            oInstanceContext.Close();
                            oInstanceContext = null;
                        }
                    }
                    catch {}
                    // Errors for earlier servers are swallowed so the next server is tried. Only
                    // the last server's error propagates to ConnectThread.
                    if (i == m_listServers.Count - 1)
                        throw;
                }
            }
        }

        //Login
        private void Login()
        {
            // The server receives the credentials through modCommGlobal.EncryptTripleDES along
            // with the plain user name, the product name and version, the protocol version, the OS
            // version and the settings XML. A failure reported in the result is thrown as an
            // ApplicationException. On success, the server's customer number replaces the
            // gateway's and mbConnected is set.
            IAsyncResult oResult = null;
            LoginResult loginResult = null;

            oResult = moProxy.Server.BeginLogin(modCommGlobal.EncryptTripleDES(m_user), modCommGlobal.EncryptTripleDES(m_password), m_user, m_productName, m_productVersion, ProtocolInfo.CurrentVersion.ToString(), Environment.OSVersion.ToString(), BuildXMLSettings(), null, null);
            // Waits with no CompletedSynchronously check; for an already completed call the wait
            // loop simply exits at once.
            WaitForCompletion(oResult);
            loginResult = moProxy.Server.EndLogin(oResult);
            if (!loginResult.Succeeded)
                throw new ApplicationException(loginResult.Exception.Message, loginResult.Exception);

            m_customerNumber = loginResult.CustNum;
            mbConnected = true;
        }

        /// <summary>
        /// Each pass waits up to 10 ms on the connect event and then up to 10 ms on the terminate
        /// event. The timeout is checked in seconds, for example 66. A terminate signal returns
        /// without an exception and leaves ConnectInternal to inspect the channel state.
        /// </summary>
        private void WaitConnect(ManualResetEvent connectEvent, double timeoutSeconds)
        {
            // Wait to see if connect succeeded...
            DateTime dStartTime = default(DateTime);

            dStartTime = DateTime.Now;

            //Wait to see if connect succeeded...
            while (((connectEvent.WaitOne(10, true) == false)))
            {
                //If the timeout has passed, then abandon the connect
                if ((DateTime.Now.Subtract(dStartTime).TotalSeconds > timeoutSeconds))
                {
                    throw new TimeoutException(modLocalize.TL("Connect timeout."));
                }

                //If returns true, the connection is going to be terminated
                if (moEventTerminate.WaitOne(10, true))
                    return;
            }
        }

        //Fault handler
        public void InnerDuplexChannel_Faulted(object sender, System.EventArgs e)
        {
            // Only records the fault, since this handler runs on a WCF thread. The keep-alive
            // thread reports the loss within one KEEP_ALIVE_INTERVAL.
            try
            {
                mbChannelFaulted = true;
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
            }
        }

        //Close Timeout handler
        public void InnerDuplexChannel_Closed(object sender, System.EventArgs e)
        {
            // Only records the close; the keep-alive thread reports it on its next pass.
            try
            {
                mbChannelClosed = true;
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
            }
        }

        //KeepAliveThread
        private void KeepAliveThread(object oState)
        {
            // Loops until m_closing is set or the terminate event fires. Each pass pings an open
            // channel and continues. Any other outcome (no proxy, faulted, closed, a ping error,
            // or a state such as Opening or Closing) picks a reason, raises the disconnect
            // callback once and ends the thread.
            string sReason = null;

            //Loop till termination is scheduled
            while (!m_closing)
            {
                try
                {
                    //Wait for termination or connection keep-alive
                    if (moEventTerminate.WaitOne(KEEP_ALIVE_INTERVAL, true))
                        break;

                    // Takes a snapshot because Disconnect or CloseProxy on another thread can null
                    // moProxy between the checks below.
                    var proxy = moProxy;
                    if (proxy == null)
                        sReason = Application.ProductName + " communication channel not available.";
                    else if (mbChannelFaulted || proxy.State == CommunicationState.Faulted)
                        sReason = Application.ProductName + " communication channel faulted.";
                    else if (mbChannelClosed || proxy.State == CommunicationState.Closed)
                        sReason = Application.ProductName + " communication channel closed.";
                    else if (proxy.State == CommunicationState.Opened)
                    {
                        try
                        {
                            //Send a keep-alive message, indicating that the user is still working with Trading Server
                            proxy.Server.ImAlive();
                            // A successful ping is the only path that keeps the loop running.
                            continue; // Go back to keep alive wait
                        }
                        catch (Exception ex)
                        {
                            sReason = ex.Message;
                            modOTError.LogException(ex, false);
                        }
                    }

                    // States other than Opened, Closed and Faulted reach here without a reason, so
                    // the generic localized message is used.
                    if (string.IsNullOrEmpty(sReason))
                        sReason = modLocalize.TL("The connection to the server has been lost.");

                    // Notify thread and UI that connection has been lost...
                    if (mbConnected)
                    {
                        // Clearing the flag before notifying means a connection already marked as
                        // down is not reported twice. manualReconnect false is passed to
                        // subscribers.
                        mbConnected = false;
                        ((ITradingSimulatorServiceCallback)this).Disconnected(sReason, false);
                    }

                    //Now log the disconnection
                    modOTError.Log("Client disconnected - " + sReason);

                    break; //Terminate thread
                }
                catch (ThreadAbortException ex)
                {
                    // The abort is only logged here.
                    modOTError.Log("KeepAliveThread aborted: " + ex.Message);
                    continue;
                }
                catch (Exception oEx)
                {
                    // Other errors are logged and the loop starts another wait, so a transient
                    // failure does not end keep-alive.
                    modOTError.LogException(oEx, false);
                }
            }
            // The thread clears its own reference on exit, so StopKeepAliveThread finds nothing to
            // join afterwards.
            moKeepAliveThread = null;
        }

        private void StopKeepAliveThread()
        {
            // Signalling the event wakes the keep-alive wait at once, so a normal stop returns
            // quickly. The five-second join with Abort covers a thread blocked inside a ping call.
            moKeepAliveThreadLock.EnterWriteLock();
            try
            {
                if (moEventTerminate != null)
                    moEventTerminate.Set();

                //If there is the thread, wait for it to end
                if (moKeepAliveThread != null)
                {
                    if (!moKeepAliveThread.Join(5000))
                    {
                        modOTError.Log("KeepAliveThread couldn't be terminated gracefully. Aborting it...");
                        moKeepAliveThread.Abort();
                        modOTError.Log("KeepAliveThread aborted.");
                    }
                    moKeepAliveThread = null;
                }
            }
            finally
            {
                moKeepAliveThreadLock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Returns a random number.
        /// </summary>
        /// <param name="min">The minimum integer value to be returned</param>
        /// <param name="max">The maximum integer value (exclusive)</param>
        private int RandomNumber(int min, int max)
        {
            // Random.Next returns min inclusive and max exclusive, and throws
            // ArgumentOutOfRangeException when min is greater than max.
            Random oRandom = new Random();

            return oRandom.Next(min, max);
        }

        // Build an xml string of connection info for the server.  Can contain useful information that 
        // server might want, such as thick client version, etc.
        private string BuildXMLSettings()
        {
            // Writes a single empty Settings element to a UTF-8 memory stream. The writer is
            // flushed so the buffered bytes reach the stream, which is then rewound and read back.
            // The StreamReader skips the UTF-8 byte-order mark, so the result is "<Settings />".
            string sXML;
            using (MemoryStream oStream = new MemoryStream())
            using (System.Xml.XmlTextWriter oXMLWriter = new System.Xml.XmlTextWriter(oStream, Encoding.UTF8))
            {
                oXMLWriter.WriteStartElement("Settings");

                oXMLWriter.WriteEndElement(); // Settings
                oXMLWriter.Flush();
                using (var oReader = new StreamReader(oStream))
                {
                    oStream.Seek(0, SeekOrigin.Begin);
                    sXML = oReader.ReadToEnd();
                }
            }
            return sXML;
        }

        #endregion

        #region ITradingSimulatorServiceCallback Members

        /// <summary>
        /// Runs on the UI thread when posted by Connected. It does nothing when there are no
        /// subscribers.
        /// </summary>
        protected void HandleConnected()
        {
            if (m_delegateConnectedValue != null)
                m_delegateConnectedValue();
        }

        protected void HandleDisconnected(string reason, bool manualReconnect)
        {
            // The session name is cleared before subscribers run, so any of them reading state
            // sees no active session.
            m_tradingSessionName = string.Empty;
            if (m_delegateDisconnectedValue != null)
                m_delegateDisconnectedValue(reason, manualReconnect);
        }

        protected void HandleServerAlert(string subject, string body)
        {
            if (m_delegateServerAlertValue != null)
                m_delegateServerAlertValue(subject, body);
        }

        protected void HandleSetTradingDate(DateTime tradingDate)
        {
            if (m_delegateSetTradingDateValue != null)
                m_delegateSetTradingDateValue(tradingDate);
        }

        protected void HandleTradingSessionStopped(string sessionName)
        {
            if (m_delegateTradingSessionStoppedValue != null)
                m_delegateTradingSessionStoppedValue(sessionName);
        }

        /// <summary>
        /// Called by Connect and TryReconnect on a non-UI thread or the UI thread. BeginInvoke only
        /// queues the handler, so this returns before subscribers run.
        /// </summary>
        private void Connected()
        {
            mbConnected = true;

            if (m_threadSync.InvokeRequired == true)
                m_threadSync.BeginInvoke(m_delegateConnected);
            else
                HandleConnected();
        }

        /// <summary>
        /// Explicit interface member, invoked both by the server through the duplex callback and by
        /// the keep-alive thread when it detects a loss. It clears mbConnected before posting so
        /// IsConnected is already false when subscribers run.
        /// </summary>
        void ITradingSimulatorServiceCallback.Disconnected(string reason, bool manualReconnect)
        {
            modOTError.Log("Disconnected from server: " + reason);
            mbConnected = false;
            if (m_threadSync.InvokeRequired == true)
                m_threadSync.BeginInvoke(m_delegateDisconnected, reason, manualReconnect);
            else
                HandleDisconnected(reason, manualReconnect);
        }

        /// <summary>
        /// The activity time is stamped after the alert is queued, so it is already set when
        /// subscribers run on the UI thread.
        /// </summary>
        void ITradingSimulatorServiceCallback.ServerAlert(string subject, string body)
        {
            if (m_threadSync.InvokeRequired == true)
                m_threadSync.BeginInvoke(m_delegateServerAlert, subject, body);
            else
                HandleServerAlert(subject, body);
            m_lastConnectionActivityTime = DateTime.Now;
        }

        /// <summary>
        /// The server sends UTC, matching the UTC sent by SetTradingDate and
        /// StartTradingSimulationSession, and subscribers always receive local time.
        /// </summary>
        void ITradingSimulatorServiceCallback.SetTradingDate(System.DateTime tradingDate)
        {
            if (m_threadSync.InvokeRequired == true)
                m_threadSync.BeginInvoke(m_delegateSetTradingDate, tradingDate.ToLocalTime());
            else
                HandleSetTradingDate(tradingDate.ToLocalTime());
            m_lastConnectionActivityTime = DateTime.Now;
        }

        /// <summary>
        /// Forwards the session name unchanged and stamps the activity time.
        /// </summary>
        void ITradingSimulatorServiceCallback.TradingSessionStopped(string sessionName)
        {
            if (m_threadSync.InvokeRequired == true)
                m_threadSync.BeginInvoke(m_delegateTradingSessionStopped, sessionName);
            else
                HandleTradingSessionStopped(sessionName);
            m_lastConnectionActivityTime = DateTime.Now;
        }

        #endregion

        #region Client Methods

        /// <summary>
        /// Updates only the local activity time; no message goes to the server.
        /// </summary>
        public void HeartBeat()
        {
            try
            {
                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace);
            }
        }

        /// <summary>
        /// Copies the profile to a temp file, zips it under a Profiles entry and POSTs the zip with
        /// the customer number as UserId. For a profile named Demo.vtp, the copy is Demo_temp.vtp
        /// and the zip entry is Profiles\Demo.vtp. It needs a prior login, because m_customerNumber
        /// comes from it.
        /// </summary>
        private void UploadTradingSessionData(string profileFile)
        {
            string sURL;
            string sTempPath;
            byte[] oResponse;
            WebClient oWebClient = new WebClient();
            Dictionary<string, string> dicFilesToZip = new Dictionary<string, string>();

            sTempPath = modAppUtils.AppPath + "\\TradingSimulator\\Temp\\";
            if (!Directory.Exists(sTempPath))
                Directory.CreateDirectory(sTempPath);
            string sTempProfileFile = sTempPath + Path.GetFileNameWithoutExtension(profileFile) + "_temp.vtp";
            // Any older copy is deleted first because File.Copy without overwrite throws when the
            // target exists.
            if (File.Exists(sTempProfileFile))
                File.Delete(sTempProfileFile);

            //Create a temporary copy of the profile file
            File.Copy(profileFile, sTempProfileFile);

            //Add the trading session files to zip
            dicFilesToZip.Add("Profiles\\" + Path.GetFileNameWithoutExtension(profileFile) + ".vtp", sTempProfileFile);

            string sZipFile = sTempPath + "VTTradingSessionData.zip";
            Zip.ZipFiles(sZipFile, dicFilesToZip);

            //Upload wrapped data
            sURL = CIni.LoadStringFromIni(modAppUtils.AppPath + "\\Database\\VTWeb.INI", "TradingSimulatorServer", "UploadTradingSimulatorURL", "http://tradingserver.example/UploadTradingSessionData.aspx");
            // The URL comes from VTWeb.INI with a built-in default. WebClient.UploadFile throws
            // WebException on a failed request, which reaches StartTradingSimulationSession's
            // general catch.
            oResponse = oWebClient.UploadFile(sURL + "?UserId=" + modDBUtils.NumericToUS(m_customerNumber), "POST", sZipFile);

            string result = Encoding.ASCII.GetString(oResponse);
        }

        /// <summary>
        /// Recreates the temp folder from scratch so files from earlier sessions or uploads cannot
        /// be picked up. It then downloads and extracts the zip and returns the first file under
        /// Profiles. profileName is cleared first so a failure leaves it empty.
        /// </summary>
        private void DownloadTradingSessionData(string downloadURL, ref string profilePath, ref string profileName)
        {
            string sTempPath;
            profileName = string.Empty;
            WebClient oWebClient = new WebClient();

            sTempPath = modAppUtils.AppPath + "\\TradingSimulator\\Temp\\";
            if (Directory.Exists(sTempPath))
                Directory.Delete(sTempPath, true);
            Directory.CreateDirectory(sTempPath);

            string sZipFile = sTempPath + "VTTradingSessionData.zip";
            if (File.Exists(sZipFile))
                File.Delete(sZipFile);

            oWebClient.DownloadFile(downloadURL, sZipFile);
            Zip.UnZip(sZipFile, sTempPath);

            // Throws IndexOutOfRangeException if the archive has no Profiles file.
            profilePath = Directory.GetFiles(sTempPath + "\\Profiles")[0];
            profileName = Path.GetFileName(profilePath);
        }

        /// <summary>
        /// Rewrites the profile's FocusList table through a JET connection. Hidden groups get
        /// Group_1, Group_2 and so on by sorted industry, and hidden symbols get S1, S2 and so on
        /// by sorted symbol. It then stores the show flags and leading-indicator settings in the
        /// profile's ini data. A column that is shown stays blank after the clearing step.
        /// </summary>
        private void PrepareProfileForSimulation(string profileFile, bool showStrategies, bool showTransforms, bool showIndexes, bool showSymbols, bool showGroups, bool showAccount)
        {
            string sSQL;
            int nSymbolNumber = 0;
            int nGroupNumber = 0;

            CADOConnection oADOConn = new CADOConnection();
            oADOConn.Open(CADOConnection.FormatDSNJET(profileFile));

            try
            {
                //Clear  displayed groups and symbols in trading session focus list
                sSQL = string.Format("UPDATE [FocusList] SET [DisplaySymbol]='', [DisplayGroup]=''");
                // Clearing both columns first stops labels from an earlier preparation surviving
                // when the flags change.
                oADOConn.ExecuteNonQuery(sSQL);

                //Now update the displayed groups and symbols in trading session focus list according to the privacy mask settings
                //========================================================================================
                if (showGroups == false)
                {
                    // With showIndexes set, symbols starting with $ and rows of Type 3 are left
                    // out of the group numbering.
                    if (showIndexes == false)
                        sSQL = "SELECT DISTINCT [NVIndustry] FROM [FocusList] ORDER BY [NVIndustry]";
                    else
                        sSQL = "SELECT DISTINCT [NVIndustry] FROM [FocusList] WHERE NOT ([Symbol] LIKE '$%' OR [Type]=3) ORDER BY [NVIndustry]";

                    using (var table = oADOConn.GetDataTable(sSQL, "FocusList"))
                    {
                        nGroupNumber = 1;
                        foreach (DataRow row in table.Rows)
                        {
                            // The industry value passes through SQLFixup before being embedded in
                            // the quoted SQL literal. Numbering follows the sorted distinct list,
                            // so the first industry becomes Group_1.
                            sSQL = string.Format("UPDATE [FocusList] SET [DisplayGroup]='Group_{0}' WHERE [NVIndustry]='{1}'", nGroupNumber, modDBUtils.SQLFixup(row.Field<string>("NVIndustry")));
                            oADOConn.ExecuteNonQuery(sSQL);
                            nGroupNumber += 1;
                        }
                    }
                }
                //========================================================================================
                if (showSymbols == false)
                {
                    // With showIndexes set, index-like rows are skipped, so symbols AAA and BBB
                    // become S1 and S2 whatever index rows exist.
                    if (showIndexes == false)
                        sSQL = "SELECT DISTINCT [Symbol] FROM [FocusList] ORDER BY [Symbol]";
                    else
                        sSQL = "SELECT DISTINCT [Symbol] FROM [FocusList] WHERE NOT ([Symbol] LIKE '$%' OR [Type]=3) ORDER BY [Symbol]";

                    using (var table = oADOConn.GetDataTable(sSQL, "FocusList"))
                    {
                        nSymbolNumber = 1;
                        foreach (DataRow row in table.Rows)
                        {
                            // Every row sharing a symbol gets the same label, because the update
                            // matches on the symbol value.
                            sSQL = string.Format("UPDATE [FocusList] SET [DisplaySymbol]='S{0}' WHERE [Symbol]='{1}'", nSymbolNumber, modDBUtils.SQLFixup(row.Field<string>("Symbol")));
                            oADOConn.ExecuteNonQuery(sSQL);
                            nSymbolNumber += 1;
                        }
                    }
                }
                if (showIndexes == true)
                {
                    // Index-like rows end with a blank DisplaySymbol, the same as when symbols are
                    // shown.
                    sSQL = string.Format("UPDATE [FocusList] SET [DisplaySymbol]='' WHERE [Symbol] LIKE '$%' OR [Type]=3");
                    oADOConn.ExecuteNonQuery(sSQL);
                }
            }
            finally
            {
                // The database is closed in finally before the ini writes below, so the connection
                // is released even if an update fails.
                oADOConn.Close();
            }

            using (CIni oProfileIni = new CIni(profileFile, "Ini"))
            {
                //Hide/Show Strategies and Transformations in the strategy/transformation tree
                oProfileIni.SaveData("ServerGame", "ShowStrategies", showStrategies);
                oProfileIni.SaveData("ServerGame", "ShowTransforms", showTransforms);
                oProfileIni.SaveData("ServerGame", "ShowAccount", showAccount);

                //Add the transformation's leading indicator measure so even if the student doesn't have the strategy
                //in his custom focus list the transformation will still run properly
                //========================================================================================
                if (modUtilityMain.goGlobals != null && modUtilityMain.goGlobals.goIni != null)
                {
                    // Each value is copied from the global settings, with the default used when
                    // the global ini lacks the key. When goGlobals or its ini is null, none of
                    // these keys are written.
                    oProfileIni.SaveData("Options", "LeadingIndicatorUPWAVFile", modUtilityMain.goGlobals.goIni.LoadData("Options", "LeadingIndicatorUPWAVFile", modAppUtils.AppPath + "\\WAV\\Synth.wav"));
                    oProfileIni.SaveData("Options", "LeadingIndicatorDOWNWAVFile", modUtilityMain.goGlobals.goIni.LoadData("Options", "LeadingIndicatorDOWNWAVFile", modAppUtils.AppPath + "\\WAV\\Jetson.wav"));
                    oProfileIni.SaveData("Options", "LeadingIndicatorAlertLevel", modUtilityMain.goGlobals.goIni.LoadData("Options", "LeadingIndicatorAlertLevel", (float)0.15));
                    oProfileIni.SaveData("Options", "LeadingIndicatorUPAlertTime", modUtilityMain.goGlobals.goIni.LoadData("Options", "LeadingIndicatorUPAlertTime", (float)3));
                    oProfileIni.SaveData("Options", "LeadingIndicatorDOWNAlertTime", modUtilityMain.goGlobals.goIni.LoadData("Options", "LeadingIndicatorDOWNAlertTime", (float)3));
                    oProfileIni.SaveData("Transformation", "LeadingIndicator", modUtilityMain.goGlobals.goIni.LoadData("Transformation", "LeadingIndicator", "CMeasureVolatilityBreak"));
                    oProfileIni.SaveData("Transformation", "LeadingIndicatorTrend", modUtilityMain.goGlobals.goIni.LoadData("Transformation", "LeadingIndicatorTrend", "CMeasureTrend"));
                    oProfileIni.SaveData("Transformation", "TransformName", modUtilityMain.goGlobals.goIni.LoadData("Transformation", "TransformName", "Trend with Changes in Trend"));
                }
            }
        }

        private void PrepareProfileForStudent(string profileFile)
        {

        }

        #endregion

        #region Delegates

        //A delegate that represents the general action delegate
        public delegate void ConnectedDelegate();

        //A delegate that represents the disconnected event delegate
        public delegate void DisconnectedDelegate(string reason, bool manualReconnect);

        /// <summary>
        /// Sends a server alert to the client
        /// </summary>
        /// <param name="subject"></param>
        /// <param name="body"></param>
        public delegate void ServerAlertDelegate(string subject, string body);

        //A delegate that represents the set trading date event delegate
        public delegate void SetTradingDateDelegate(DateTime tradingDate);

        /// <summary>
        /// Carries the session name that the server reports as stopped.
        /// </summary>
        public delegate void TradingSessionStoppedDelegate(string sessionName);

        #endregion
    }
}
