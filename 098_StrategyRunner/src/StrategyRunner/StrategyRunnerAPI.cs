/*
 * Wraps a duplex service channel to a strategy server behind a blocking client API, and re-raises
 * the server's notifications as events on the thread that called Initialize. Initialize stores
 * credentials and timeouts and creates the hidden control used for marshalling. Connect then asks
 * a gateway for candidate server addresses, builds the channel and logs in on a worker thread,
 * caches the accounts and strategies returned, and starts a keep-alive thread. Each request starts
 * an asynchronous call, polls it in WaitForCompletion until it ends, times out or the shared
 * terminate event is set, and turns a failed result into an exception. Failures in most requests,
 * and in the keep-alive heartbeat, lead to TryReconnect, which is serialized by a lock and stops
 * once Disconnect has raised the closing flag.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;
using System.ServiceModel;
using System.Threading;
using System.Net.Sockets;
using System.Net;
using System.IO;
using System.Data.SqlClient;
using System.Data;
using System.Data.OleDb;
using System.Diagnostics;
using System.Linq;
using System.Xml;
using ZenveLor;
using VelnoMex;

namespace StrategyRunner
{
    /// <summary>
    /// Carries COM registration identifiers and implements the server callback interface.
    /// ConnectStrategyRunner wraps this instance in an InstanceContext, so calls the server makes
    /// over the duplex channel arrive on this object's callback members.
    /// </summary>
    [Guid("6E2FAD44-693F-4CC1-8D87-C3AF3AAACF9D"), ProgId("OTStrategyRunnerAPI2014.StrategyRunnerAPI")]
    public class StrategyRunnerAPI : IDisposable, IStrategyRunnerServerCallback
    {
        #region Events

        /// <summary>
        /// Each public event has its own delegate type. The matching m_delegate fields below hold
        /// instances of these types bound to the Handle methods, so the callback methods can post
        /// them through BeginInvoke.
        /// </summary>
        public delegate void DisconnectedDelegate(string reason, bool manualReconnect);
        public event DisconnectedDelegate UserDisconnectedEvent;
        public delegate void ConnectedDelegate();
        public event ConnectedDelegate UserConnectedEvent;
        public delegate void DataFieldsChangedDelegate(List<TELDAREL.SymbolDataFieldUpdates> updates);
        public event DataFieldsChangedDelegate DataFieldsChangedEvent;
        public delegate void AccountUpdatedDelegate(AccountInfo accountInfo);
        public event AccountUpdatedDelegate AccountUpdatedEvent;
        public delegate void StrategyStatusChangedDelegate(int strategyId, string status, string details);
        public event StrategyStatusChangedDelegate StrategyStatusChangedEvent;
        public delegate void StrategyUpdatedDelegate(StrategyInfo strategy);
        public event StrategyUpdatedDelegate StrategyUpdatedEvent;
        public delegate void StrategyAddedDelegate(StrategyInfo strategy);
        public event StrategyAddedDelegate StrategyAddedEvent;
        public delegate void StrategyRemovedDelegate(int strategyId);
        public event StrategyRemovedDelegate StrategyRemovedEvent;
        public delegate void ChatMessageDelegate(DataTable chatMessage);
        public event ChatMessageDelegate ChatMessageEvent;

        /// <summary>
        /// Created in Initialize. The callback methods pass them to m_threadSync.BeginInvoke, so a
        /// Handle method runs later on the thread that owns m_threadSync instead of on the
        /// channel's thread. They must exist before the first callback arrives.
        /// </summary>
        protected DisconnectedDelegate m_delegateDisconnected = null;
        protected ConnectedDelegate m_delegateConnected = null;
        protected DataFieldsChangedDelegate m_delegateDataFieldsChanged = null;
        protected AccountUpdatedDelegate m_delegateAccountUpdated = null;
        protected StrategyStatusChangedDelegate m_delegateStrategyStatusChanged = null;
        protected StrategyUpdatedDelegate m_delegateStrategyUpdated = null;
        protected StrategyAddedDelegate m_delegateStrategyAdded = null;
        protected StrategyRemovedDelegate m_delegateStrategyRemoved = null;
        protected ChatMessageDelegate m_delegateChatMessage = null;

        /// <summary>
        ///  Method used when an event will be exported (to be called when an event of this class is generated)
        /// </summary>
        /// <remarks></remarks>
        protected void HandleConnected()
        {
            // The event is raised only when it has at least one subscriber. With none, the call
            // does nothing.
            if (UserConnectedEvent != null)
                UserConnectedEvent();
        }

        /// <summary>
        ///  Method used when an event will be exported (to be called when an event of this class is generated)
        /// </summary>
        /// <param name="reason"></param>
        /// <param name="manualReconnect"></param>
        /// <remarks></remarks>
        protected void HandleDisconnected(string reason, bool manualReconnect)
        {
            if (UserDisconnectedEvent != null)
                UserDisconnectedEvent(reason, manualReconnect);
        }

        /// <summary>
        ///  Method used when an event will be exported (to be called when an event of this class is generated)
        /// </summary>
        /// <param name="updates"></param>
        /// <remarks></remarks>
        protected void HandleDataFieldsChanged(List<TELDAREL.SymbolDataFieldUpdates> updates)
        {
            if (DataFieldsChangedEvent != null)
                DataFieldsChangedEvent(updates);
        }

        /// <summary>
        ///  Method used when an event will be exported (to be called when an event of this class is generated)
        /// </summary>
        /// <param name="accountInfo"></param>
        /// <remarks></remarks>
        protected void HandleAccountUpdated(AccountInfo accountInfo)
        {
            if (AccountUpdatedEvent != null)
                AccountUpdatedEvent(accountInfo);
        }

        /// <summary>
        ///  Method used when an event will be exported (to be called when an event of this class is generated)
        /// </summary>
        /// <param name="strategyInfo"></param>
        /// <remarks></remarks>
        protected void HandleStrategyUpdated(StrategyInfo strategyInfo)
        {
            // Merges the server's copy into the cached StrategyInfo, so Strategies, GetStrategy
            // and the name lookups see the new values. Subscribers still receive the incoming
            // object, not the cached one. An id that isn't cached is only reported and is not
            // added to any account.
            StrategyInfo strategy = GetStrategy(strategyInfo.Id);
            if (strategy != null)
                strategyInfo.CopyTo(strategy, false);

            if (StrategyUpdatedEvent != null)
                StrategyUpdatedEvent(strategyInfo);
        }
        /// <summary>
        ///  Method used when an event will be exported (to be called when an event of this class is generated)
        /// </summary>
        /// <param name="strategyInfo"></param>
        /// <remarks></remarks>
        protected void HandleStrategyAdded(StrategyInfo strategyInfo)
        {
            // A strategy that is already cached is merged instead of added, and the method returns
            // before StrategyAddedEvent. A repeated add for the same id therefore raises the event
            // at most once.
            StrategyInfo strategy = GetStrategy(strategyInfo.Id);
            if (strategy != null)
            {
                strategyInfo.CopyTo(strategy, false);
                return;
            }

            // New strategies always go into the first account. This needs m_accounts to hold at
            // least one entry, as filled by the last login. An empty list throws here, and the
            // throw surfaces on the marshalling thread when the call was posted.
            m_accounts[0].Strategies.Add(strategyInfo);

            if (StrategyAddedEvent != null)
                StrategyAddedEvent(strategyInfo);
        }
        /// <summary>
        ///  Method used when an event will be exported (to be called when an event of this class is generated)
        /// </summary>
        /// <param name="strategyId"></param>
        /// <remarks></remarks>
        protected void HandleStrategyRemoved(int strategyId)
        {
            // Unknown ids are ignored entirely: nothing is removed and no StrategyRemovedEvent is
            // raised.
            StrategyInfo strategyInfo = GetStrategy(strategyId);
            if (strategyInfo != null)
            {
                m_accounts[0].Strategies.Remove(strategyInfo);

                if (StrategyRemovedEvent != null)
                    StrategyRemovedEvent(strategyId);
            }
        }

        /// <summary>
        ///  Method used when an event will be exported (to be called when an event of this class is generated)
        /// </summary>
        /// <param name="strategyId"></param>
        /// <param name="runStatus"></param>
        /// <param name="details"></param>
        /// <remarks></remarks>
        protected void HandleStrategyStatusChanged(int strategyId, string runStatus, string details)
        {
            // Only RunStatus is stored on the cached strategy. details goes to subscribers but is
            // kept nowhere. The event fires even when the id isn't cached.
            StrategyInfo strategyInfo = GetStrategy(strategyId);
            if (strategyInfo != null)
                strategyInfo.RunStatus = runStatus;

            if (StrategyStatusChangedEvent != null)
                StrategyStatusChangedEvent(strategyId, runStatus, details);
        }

        /// <summary>
        ///  Method used when an event will be exported (to be called when an event of this class is generated)
        /// </summary>
        /// <param name="chatData"></param>
        /// <remarks></remarks>
        protected void HandleChatMessage(DataTable chatData)
        {
            if (ChatMessageEvent != null)
                ChatMessageEvent(chatData);
        }

        #endregion

        #region Private Vars
        /// <summary>
        /// Set true by LoginInternal and UserConnected. Set false by Disconnected, Disconnect and
        /// the keep-alive thread. CheckConnection refuses requests while it is false, and the
        /// keep-alive thread reports a disconnect only while it is true.
        /// </summary>
        protected bool mbConnected = false;
        /// <summary>
        /// A hidden control whose window handle ties marshalling to the thread that ran Initialize.
        /// Every callback method tests its InvokeRequired and posts through its BeginInvoke.
        /// </summary>
        protected System.Windows.Forms.UserControl m_threadSync = null;
        /// <summary>
        /// The current channel. ConnectStrategyRunner replaces it on every connect, and CloseProxy,
        /// Disconnect's error path and Dispose set it to null. Code on other threads can therefore
        /// find it null between steps.
        /// </summary>
        private StrategyRunnerServerChannel moProxy = null;
        /// <summary>
        /// Default wait for one request, in this class's polling loops. ConnectInternal allows 2.2
        /// times this value for the whole connect sequence.
        /// </summary>
        private TimeSpan m_timeout = TimeSpan.Zero;
        private string m_productName = null;
        private string m_productVersion = null;
        /// <summary>
        /// Candidate host:port entries built by ConnectGateway and tried in list order by
        /// ConnectStrategyRunner.
        /// </summary>
        private List<string> m_listServers = null;
        /// <summary>
        /// Chooses which server list ConnectGateway takes from the gateway reply, and whether a
        /// game server from the web ini is required.
        /// </summary>
        private TELDAREL.modCommDataFeed.enuDataMode m_dataMode;
        /// <summary>
        /// Sent as given to the gateway. LoginInternal sends it encrypted with EncryptTripleDES and
        /// also in clear as the user name.
        /// </summary>
        private string m_user = null;
        private string m_password = null;
        /// <summary>
        /// Customer number from the gateway reply, exposed as CustomerNumber. It is separate from
        /// m_custNum, which the login sets and the file upload sends.
        /// </summary>
        private int m_customerNumber = 0;
        #endregion

        #region Public Properties

        /// <summary>
        /// This property indicates that the StrategyRunner API DLL will write debug messages to the debug output.
        /// </summary>
        /// <remarks></remarks>
        public bool DebugMode { get; set; }
        /// <summary>
        /// This property indicates whether the StrategyRunner API DLL will connect to the QA StrategyRunner server.
        /// </summary>
        /// <remarks></remarks>
        public bool QAMode { get; set; }
        /// <summary>
        /// This property indicates the name/IP address of the alternate QA StrategyRunner server to connect to.
        /// </summary>
        /// <remarks></remarks>
        public string QAServer { get; set; }
        /// <summary>
        /// This property indicates the environment used to connect to StrategyRunner server.
        /// </summary>
        /// <remarks></remarks>
        public TELDAREL.modCommDataFeed.enuDataMode Mode
        {
            get { return m_dataMode; }
        }

        /// <summary>
        /// This property indicates if the client connected successfully or not to the server.
        /// </summary>
        /// <remarks></remarks>
        public bool Connected
        {
            get { return mbConnected; }
        }

        public IStrategyRunnerServer Server
        {
            // Throws NullReferenceException when no channel exists, for example before Connect or
            // after Disconnect.
            get { return moProxy.Server; }
        }

        public int CustomerNumber
        {
            get { return m_customerNumber; }
        }


        /// <summary>
        /// Replaced as a whole by each login with the server's list. StrategiesSubscribed returns
        /// this same list, not a copy.
        /// </summary>
        public List<StrategyInfo> m_strategiesSubscribed;
        public IList<StrategyInfo> StrategiesSubscribed { get => m_strategiesSubscribed; }

        /// <summary>
        /// Keyed by strategy id. The login keeps the first entry for a repeated id, and
        /// StartTradeViewSession adds to it. StrategiesOwned builds a new list on every read, so
        /// changes made to that list do not reach the dictionary.
        /// </summary>
        public Dictionary<int, StrategyInfo> m_strategiesOwned;
        public IList<StrategyInfo> StrategiesOwned { get => m_strategiesOwned.Values.ToList(); }

        /// <summary>
        /// Accounts from the last login. The strategy lookups and HandleStrategyAdded walk this
        /// list. It stays null until the first login succeeds.
        /// </summary>
        public List<AccountInfo> m_accounts;
        public IList<AccountInfo> Accounts { get => m_accounts; }

        /// <summary>
        /// Returns all the strategies from all accounts associated with the user
        /// </summary>
        /// <returns></returns>
        public IList<StrategyInfo> Strategies
        {
            get
            {
                // Flattens every account's strategies into a fresh list on each read, in account
                // order. It throws if no login has filled m_accounts yet.
                List<StrategyInfo> strategies = new List<StrategyInfo>();
                foreach (AccountInfo account in m_accounts)
                {
                    foreach (StrategyInfo strategy in account.Strategies)
                        strategies.Add(strategy);
                }

                return strategies;
            }
        }
        #endregion

        public StrategyRunnerAPI()
        {
            try
            {
                // 30 seconds is the request timeout until Initialize sets another value.
                m_timeout = TimeSpan.FromSeconds(30);
                // This lock only guards starting and stopping the keep-alive thread. NoRecursion
                // means a thread holding it must not take it again. Connect keeps to this by
                // calling StopKeepAliveThread, which releases the lock, before it takes the lock
                // itself.
                moKeepAliveThreadLock = new ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion);
            }
            catch (Exception ex)
            {
                // Constructor failures are logged, not thrown.
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }


        ///<summary>
        ///Stores values needed for login and connection and some delegates for the events.
        ///</summary>
        ///<remarks></remarks>
        public void Initialize(string user, string password, string productName, string productVersion,
            int timeout, TELDAREL.modCommDataFeed.enuDataMode dataMode, string settings)
        {
            try
            {
                TELDAREL.modGatewayMain.Initialize();

                m_user = user;
                m_password = password;
                m_productName = productName;
                m_productVersion = productVersion;
                // timeout is in seconds. A value of 0 makes WaitForCompletion throw
                // TimeoutException as soon as any time has passed while a call is still pending,
                // and it gives WaitConnect a zero budget as well.
                m_timeout = TimeSpan.FromSeconds(timeout);
                m_dataMode = dataMode;

                // Delegates are bound once here, and the callbacks post these same instances.
                // Initialize must therefore run before Connect so they exist when the server
                // starts calling back.
                m_delegateDisconnected = new DisconnectedDelegate(HandleDisconnected);
                m_delegateConnected = new ConnectedDelegate(HandleConnected);
                m_delegateDataFieldsChanged = new DataFieldsChangedDelegate(HandleDataFieldsChanged);
                m_delegateAccountUpdated = new AccountUpdatedDelegate(HandleAccountUpdated);
                m_delegateStrategyStatusChanged = new StrategyStatusChangedDelegate(HandleStrategyStatusChanged);
                m_delegateStrategyUpdated = new StrategyUpdatedDelegate(HandleStrategyUpdated);
                m_delegateStrategyAdded = new StrategyAddedDelegate(HandleStrategyAdded);
                m_delegateStrategyRemoved = new StrategyRemovedDelegate(HandleStrategyRemoved);
                m_delegateChatMessage = new ChatMessageDelegate(HandleChatMessage);

                // The control is created on the calling thread, and that thread becomes the one
                // all events are raised on. It needs a running message loop, or posted calls wait
                // indefinitely.
                m_threadSync = new System.Windows.Forms.UserControl();
                // Without a handle, InvokeRequired returns false on any thread and BeginInvoke
                // cannot post. The callbacks would then run the Handle methods directly on the
                // channel's thread.
                IntPtr handle = m_threadSync.Handle; // forces creation of the window handle
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }

        public void Dispose()
        {
            try
            {
                // Only drops the channel reference; CloseProxy is not called here. The keep-alive
                // thread is then signalled and joined through the terminate event.
                moProxy = null;
                StopKeepAliveThread();
                // Cleared only after StopKeepAliveThread, which needs the event to signal the
                // thread to exit. A later Connect creates a new one.
                moEventTerminate = null;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }

        #region Protected Vars
        /// <summary>
        /// Customer number returned by the login. UploadStrategyFiles sends it as the UserId query
        /// value.
        /// </summary>
        public int m_custNum;

        /// <summary>
        /// Period of the keep-alive loop. The thread waits this long on the terminate event between
        /// heartbeats.
        /// </summary>
        private TimeSpan KEEP_ALIVE_INTERVAL = TimeSpan.FromSeconds(5);
        /// <summary>
        /// Stamped by every server notification except Disconnected and UserConnected. It stays
        /// DateTime.MinValue until the first one arrives, and holds local time from DateTime.Now.
        /// </summary>
        protected DateTime m_lastConnectionActivityTime = DateTime.MinValue;
        public DateTime LastConnectionActivityTime {
            get { return m_lastConnectionActivityTime; }
        }
        #endregion

        #region OmniFeed events

        /// <summary>
        /// Function of the event that is called when the client is disconnected from Omnifeed.
        /// </summary>
        /// <remarks></remarks>
        public void Disconnected(string reason, bool manualReconnect)
        {
            try
            {
                // May be called by the channel or by the keep-alive thread. mbConnected is cleared
                // before posting, so Connected already reads false when subscribers run.
                modOTError.Log("Disconnected from server: " + reason);
                mbConnected = false;

                // BeginInvoke posts and returns at once. The Handle method runs later, and any
                // exception it throws surfaces on the marshalling thread, not in this catch.
                if (m_threadSync.InvokeRequired)
                    m_threadSync.BeginInvoke(m_delegateDisconnected, new object[] { reason, manualReconnect });
                else
                    HandleDisconnected(reason, manualReconnect);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }
        public void DataFieldsChanged(List<TELDAREL.SymbolDataFieldUpdates> updates)
        {
            try
            {
                // The handler is posted, and only then is the activity time stamped. The stamp
                // records when the notification was received, not when subscribers finished.
                if (m_threadSync.InvokeRequired)
                    m_threadSync.BeginInvoke(m_delegateDataFieldsChanged, new object[] { updates });
                else
                    HandleDataFieldsChanged(updates);

                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }
        public void AccountUpdated(AccountInfo accountInfo)
        {
            try
            {
                // Same marshalling as the other callbacks. The account data is only passed to
                // subscribers; nothing is cached from it.
                if (m_threadSync.InvokeRequired)
                    m_threadSync.BeginInvoke(m_delegateAccountUpdated, new object[] { accountInfo });
                else
                    HandleAccountUpdated(accountInfo);

                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }
        public void StrategyAdded(StrategyInfo strategyInfo)
        {
            try
            {
                // Because the handler is posted, the strategy lists in m_accounts are changed on
                // the marshalling thread, in arrival order.
                if (m_threadSync.InvokeRequired)
                    m_threadSync.BeginInvoke(m_delegateStrategyAdded, new object[] { strategyInfo });
                else
                    HandleStrategyAdded(strategyInfo);

                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }
        public void StrategyUpdated(StrategyInfo strategyInfo)
        {
            try
            {
                // The cached copy is merged inside HandleStrategyUpdated on the marshalling
                // thread, not here.
                if (m_threadSync.InvokeRequired)
                    m_threadSync.BeginInvoke(m_delegateStrategyUpdated, new object[] { strategyInfo });
                else
                    HandleStrategyUpdated(strategyInfo);

                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }
        public void StrategyStatusChanged(int strategyId, string status, string details)
        {
            try
            {
                // Three arguments are packed in the order the delegate declares them: id, status,
                // details.
                if (m_threadSync.InvokeRequired)
                    m_threadSync.BeginInvoke(m_delegateStrategyStatusChanged, new object[] { strategyId, status, details });
                else
                    HandleStrategyStatusChanged(strategyId, status, details);

                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }
        public void ChatMessage(DataTable chatMessage)
        {
            try
            {
                // The DataTable is handed to subscribers unchanged.
                if (m_threadSync.InvokeRequired)
                    m_threadSync.BeginInvoke(m_delegateChatMessage, new object[] { chatMessage });
                else
                    HandleChatMessage(chatMessage);

                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }

        public void TraderDataChanged(DataTable traderData)
        {
            try
            {
                // The payload is discarded. This notification only counts as connection activity.
                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }

        public void SymbolDataChanged(DataTable symbolData)
        {
            try
            {
                // The payload is discarded. It only updates the activity time.
                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }

        public void HeartBeat()
        {
            try
            {
                // Heartbeat from the server. Its only effect is a fresh
                // LastConnectionActivityTime.
                m_lastConnectionActivityTime = DateTime.Now;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }
        #endregion

        #region Public API Methods

        /// <summary>
        /// Function of the event that is called when the client can connect or reconnect to Omnifeed.
        /// </summary>
        /// <remarks></remarks>
        public void UserConnected()
        {
            try
            {
                // Called by TryReconnect after each reconnect and also from outside. The flag is
                // set before the event is raised, so handlers see Connected as true. This post
                // passes no arguments because ConnectedDelegate takes none.
                mbConnected = true;

                if (m_threadSync.InvokeRequired)
                    m_threadSync.BeginInvoke(m_delegateConnected);
                else
                    HandleConnected();
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }

        /// <summary>
        /// Connects and logs in to the StrategyRunner server 
        /// </summary>
        /// <remarks></remarks>
        public  void Connect()
        {
            // Cleared first, so TryReconnect and the keep-alive loop run again after an earlier
            // Disconnect.
            m_closing = false;
            // Any previous keep-alive thread is stopped before the terminate event is replaced.
            // That thread waits on the old event, so it has to be signalled through that one.
            StopKeepAliveThread();

            if (moEventTerminate != null)
                moEventTerminate.Close();
            // A fresh, unsignalled event. After a stop the old event stays set, which would make
            // WaitForCompletion and WaitConnect return at once.
            moEventTerminate = new ManualResetEvent(false);

            Stopwatch timer = new Stopwatch();
            timer.Start();
            // Runs synchronously and throws on a gateway, channel or login failure. In that case
            // the exception reaches the caller and no keep-alive thread is started.
            ConnectInternal(false);
            timer.Stop();
            modOTError.Log("StrategyRunner: The entire connect and login process to {0} took {1}", m_connectedServer, timer.Elapsed);

            // The write lock keeps this start from overlapping StopKeepAliveThread on another
            // thread, so only one keep-alive thread is tracked at a time.
            moKeepAliveThreadLock.EnterWriteLock();
            try
            {
                moKeepAliveThread = new Thread(KeepAliveThread);
                moKeepAliveThread.Start();
            }
            finally
            {
                moKeepAliveThreadLock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Disconnects from the StrategyRunner server and logins out
        /// </summary>
        /// <remarks></remarks>
        public void Disconnect()
        {
            try
            {
                // m_closing is raised before the thread is stopped. A TryReconnect already running
                // on the keep-alive thread then gives up at its next check instead of reopening
                // the channel.
                m_closing = true;
                StopKeepAliveThread();

                if (moProxy != null)
                {
                    // Logs out over the current channel, then CloseProxy unhooks the channel
                    // events and closes it. If Logout throws, CloseProxy is skipped and the abort
                    // path below runs.
                    moProxy.Server.Logout();
                    CloseProxy();
                }
            }
            catch (Exception e)
            {
                // Communication failures are logged as a one-line message, and any other exception
                // in full.
                if (IsCommunicationException(e))
                    modOTError.Log("Disconnect failed (communication exception): " + e.Message);
                else
                    modOTError.LogException(e, false);
                try
                {
                    // Abort tears the channel down without a handshake. If Abort itself throws,
                    // moProxy keeps its value and the error is only logged.
                    if (moProxy != null)
                    {
                        moProxy.Abort();
                        moProxy = null;
                    }
                }
                catch (Exception abortErr)
                {
                    modOTError.Log("Proxy abort failed: " + abortErr.Message);
                }
            }
            // Connected reads false afterwards, whether or not the logout succeeded.
            mbConnected = false;
        }

        /// <summary>
        /// Publishes an order to be saved by the server
        /// </summary>
        /// <param name="orderInfo"></param>
        /// <param name="historical"></param>
        /// <param name="notifyClients"></param>
        /// <remarks></remarks>
        public void PublishOrder(PublisherOrder orderInfo, bool historical, bool notifyClients)
        {
            try
            {
                IAsyncResult ar = null;
                StrategyRunnerResult result = null;

                // Throws before any network call when not logged in. That exception also passes
                // through the catch below, so even a plain not-connected state triggers a
                // reconnect attempt.
                CheckConnection();

                // Begin and End with polling let WaitForCompletion enforce m_timeout and react to
                // the terminate event, instead of blocking inside the channel. The callback and
                // state are null because completion is polled, not signalled.
                ar = moProxy.Server.BeginPublishOrder(orderInfo, historical, notifyClients, null, null);
                if (!ar.CompletedSynchronously)
                {
                    // When the call did not complete synchronously, the wait returns once the call
                    // is done, or throws TimeoutException. It also returns early if the terminate
                    // event is set, in which case EndPublishOrder blocks until the call finishes.
                    WaitForCompletion(ar);
                }

                // End rethrows any channel or fault exception from the call. A result with
                // Succeeded false becomes an ApplicationException that carries only the server's
                // message text.
                result = moProxy.Server.EndPublishOrder(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }
            }
            catch (Exception e)
            {
                // The flag passed to LogException is false only for FaultException. Every failure,
                // including one the server reported in its result, then attempts a reconnect
                // before rethrowing. If TryReconnect throws, its exception leaves this method
                // instead of the original.
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                // A bare throw keeps the original stack trace.
                throw;
            }
        }

        /// <summary>
        /// Publishes a position to be saved by the server
        /// </summary>
        /// <param name="positionInfo"></param>
        /// <param name="historical"></param>
        /// <param name="notifyClients"></param>
        /// <remarks></remarks>
        public void PublishPosition(PublisherPosition positionInfo, bool historical, bool notifyClients)
        {
            try
            {
                IAsyncResult ar = null;
                StrategyRunnerResult result = null;

                CheckConnection();

                // Same request pattern as PublishOrder, carrying position data and the same
                // historical and notifyClients flags.
                ar = moProxy.Server.BeginPublishPosition(positionInfo, historical, notifyClients, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndPublishPosition(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        /// <summary>
        /// Publishes an order and its position to be saved by the server
        /// </summary>
        /// <param name="orderInfo"></param>
        /// <param name="positionInfo"></param>
        /// <param name="historical"></param>
        /// <param name="notifyClients"></param>
        /// <remarks></remarks>
        public void PublishOrderAndPosition(PublisherOrder orderInfo, PublisherPosition positionInfo, bool historical, bool notifyClients)
        {
            try
            {
                IAsyncResult ar = null;
                StrategyRunnerResult result = null;

                CheckConnection();

                // Sends the order and its position in a single request, with the same flags and
                // error handling as the separate publish calls.
                ar = moProxy.Server.BeginPublishOrderAndPosition(orderInfo, positionInfo, historical, notifyClients, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndPublishOrderAndPosition(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        /// <summary>
        /// Checks the open positions and live orders against the server's database and returns any differences
        /// </summary>
        /// <param name="systemIds"></param>
        /// <param name="clientOpenPositions"></param>
        /// <param name="clientLiveOrders"></param>
        /// <param name="openPositionsResult"></param>
        /// <remarks></remarks>
        public void CheckOpenPositions(List<int> systemIds, List<PublisherPosition> clientOpenPositions, List<PublisherOrder> clientLiveOrders, ref CheckOpenPositionsResult openPositionsResult)
        {
            try
            {
                IAsyncResult ar = null;
                CheckConnection();

                // Sends the system ids together with the client's open positions and live orders,
                // so the server can compare them with its own records.
                ar = moProxy.Server.BeginCheckOpenPositions(systemIds, clientOpenPositions, clientLiveOrders, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                // The result is stored in the ref parameter as soon as End returns. The caller
                // therefore holds it even when Succeeded is false and the method then throws.
                openPositionsResult = moProxy.Server.EndCheckOpenPositions(ar);
                if (!openPositionsResult.Succeeded)
                {
                    throw new ApplicationException(openPositionsResult.Exception.Message);
                }
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }
        /// <summary>
        /// Submits the open positions out of sync to be closed by the server
        /// </summary>
        /// <param name="positions"></param>
        /// <remarks></remarks>
        public void ClosePositions(List<PublisherPosition> positions)
        {
            try
            {
                IAsyncResult ar = null;
                CheckConnection();

                // Same pattern: the positions go to the server in one request, and a false
                // Succeeded becomes an ApplicationException.
                ar = moProxy.Server.BeginClosePositions(positions, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                StrategyRunnerResult result = moProxy.Server.EndClosePositions(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }
        /// <summary>
        /// Cleans up the system leaving the simulated data and statistics from that date forward
        /// </summary>
        /// <param name="systemId"></param>
        /// <param name="startDate"></param>
        /// <param name="simulationOnly"></param>
        /// <remarks></remarks>
        public void CleanupSystem(int systemId, DateTime startDate, bool simulationOnly)
        {
            try
            {
                try
                {
                    // A synchronous call with no CheckConnection and no WaitForCompletion, so
                    // m_timeout does not bound it. The inner catch reconnects and rethrows, and
                    // the outer catch logs and swallows, so errors do not reach the caller.
                    moProxy.Server.CleanupSystem(systemId, startDate, simulationOnly);
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    TryReconnect();
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
            }
        }

        [DataContractFormat]
        public bool SupportsSymbol(string symbol, enuSymbolType symbolType)
        {
            try
            {
                try
                {
                    // symbolType is sent as its int value. Any failure, including a null moProxy,
                    // is logged and reported as false, the same result as an unsupported symbol.
                    return moProxy.Server.SupportsSymbol(symbol, (int)symbolType);
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    TryReconnect();
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
                return false;
            }
        }

        public void PublishSystemStarted(int systemId)
        {
            try
            {
                try
                {
                    IAsyncResult ar = null;
                    StrategyRunnerResult result = null;

                    // Unlike PublishOrder, the outer catch below swallows the rethrown error after
                    // the reconnect attempt, so callers get no sign of failure.
                    CheckConnection();

                    ar = moProxy.Server.BeginPublishSystemStarted(systemId, null, null);
                    if (!ar.CompletedSynchronously)
                    {
                        WaitForCompletion(ar);
                    }

                    result = moProxy.Server.EndPublishSystemStarted(ar);
                    if (!result.Succeeded)
                    {
                        throw new ApplicationException(result.Exception.Message);
                    }
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    TryReconnect();
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
            }
        }

        public bool PublishSystemFinished(int systemId, DateTime startDate, DateTime endDate, List<PublisherOrder> clientOrders, List<PublisherPosition> clientPositions, string clientErrors, ref string serverReport)
        {
            try
            {
                try
                {
                    IAsyncResult ar = null;
                    PublishSystemFinishedResult result = null;

                    // Cleared first. The report is only set after a successful result, so every
                    // failure path leaves the caller with an empty string.
                    serverReport = string.Empty;

                    CheckConnection();

                    ar = moProxy.Server.BeginPublishSystemFinished(systemId, startDate, endDate, clientOrders, clientPositions, clientErrors, null, null);
                    if (!ar.CompletedSynchronously)
                    {
                        // Allows five minutes instead of m_timeout for this call.
                        WaitForCompletion(ar, TimeSpan.FromMinutes(5));
                    }

                    result = moProxy.Server.EndPublishSystemFinished(ar);
                    if (!result.Succeeded)
                    {
                        throw new ApplicationException(result.Exception.Message);
                    }

                    serverReport = result.Report;
                    // Returns true only for enuNoErrors. Any other severity returns false while
                    // the report is still filled; failures return false with an empty report.
                    return (result.ErrorSeverity == PublishSystemFinishedResult.enuErrorSeverity.enuNoErrors);
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    TryReconnect();
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
                return false;
            }
        }

        public int UploadStrategy(string strategyPath, string strategyName, string profilePath, string vbaPath, bool uploadAllVBAFiles, string[] asVBAFilesToUpload, string strategyInfoXML)
        {
            // Connects on demand. A Connect failure is thrown from here, before any logging in
            // this method.
            if (!Connected)
                Connect();

            //Upload the strategy and all its components to the StrategyRunner server
            UploadStrategyFiles(strategyPath, strategyName, profilePath, vbaPath, uploadAllVBAFiles, asVBAFilesToUpload);

            // The files have already been uploaded over HTTP at this point; only now is the server
            // told about the strategy. Errors from here are logged and rethrown, but unlike the
            // publish calls no reconnect is attempted.
            try
            {
                IAsyncResult ar = null;
                StrategyRunnerResult result = null;

                ar = moProxy.Server.BeginUploadStrategy(strategyInfoXML, string.Empty, null, null);
                if (!ar.CompletedSynchronously)
                {
                    // Allows two minutes instead of m_timeout for the server to register the
                    // strategy.
                    WaitForCompletion(ar, TimeSpan.FromMinutes(2));
                }

                result = moProxy.Server.EndUploadStrategy(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }

                System.Xml.XmlDocument xml = new System.Xml.XmlDocument();
                xml.LoadXml(result.DataXML);
                System.Xml.XmlNode nodeStrategyDetails = xml.SelectSingleNode("/StrategyUploadDetails");
                // Reads the SystemId attribute of the root StrategyUploadDetails element and falls
                // back to "0". A root element with SystemId 57 returns 57, a missing attribute
                // returns 0, and a non-numeric value makes int.Parse throw.
                return int.Parse(modXmlUtils.GetXMLValue(nodeStrategyDetails, "@SystemId", "0"));
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                throw;
            }
        }

        public void FinalyzeStrategyUpload(int strategyId, string omniVestStrategyName, string omniVestPortfolioName, bool cancel)
        {
            // Connects on demand, like UploadStrategy. The cancel flag and the two names go to the
            // server as given, with a one-minute wait.
            if (!Connected)
                Connect();

            try
            {
                IAsyncResult ar = null;
                StrategyRunnerResult result = null;

                ar = moProxy.Server.BeginFinalizeStrategyUpload(strategyId, omniVestStrategyName, omniVestPortfolioName, cancel, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar, TimeSpan.FromMinutes(1));
                }

                result = moProxy.Server.EndFinalizeStrategyUpload(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                throw;
            }
        }

        public StrategyInfo GetStrategyData(string strategyName, DateTime lastUpdated, ref bool newSignals)
        {
            try
            {
                // Cleared first, so it reads false on every failure path.
                newSignals = false;
                if (!Connected)
                    Connect();

                try
                {
                    IAsyncResult ar = null;
                    StrategyDataResult result = null;

                    // Resolves the name case-insensitively against the cached strategies, and the
                    // server is then asked by id. A strategy missing from the last login's
                    // accounts throws here, and the method returns null.
                    StrategyInfo strategyInfo = GetStrategyObjectFromName(strategyName);
                    if (strategyInfo == null)
                        throw new ApplicationException("Server strategy not found: " + strategyName);

                    ar = moProxy.Server.BeginGetStrategyData(strategyInfo.Id, lastUpdated, true, string.Empty, null, null);
                    if (!ar.CompletedSynchronously)
                    {
                        WaitForCompletion(ar);
                    }

                    result = moProxy.Server.EndGetStrategyData(ar);
                    if (!result.Succeeded)
                    {
                        throw new ApplicationException(result.Exception.Message);
                    }

                    // NoData false counts as new signals. Only then is the server's LastPublished
                    // copied onto the cached strategy.
                    newSignals = (!result.NoData);

                    if (newSignals)
                        strategyInfo.LastPublished = result.Strategy.LastPublished;

                    // Returns the server's object, not the cached StrategyInfo; LastPublished is
                    // the only value copied back. The outer catch turns any failure into a null
                    // result.
                    return result.Strategy;
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
                return null;
            }
        }

        public void SubscribeToStrategies(List<int> strategies)
        {
            try
            {
                // Connects on demand. Here a Connect failure is caught by the outer handler and
                // only logged, so the caller learns nothing of it.
                if (!Connected)
                    Connect();

                try
                {
                    IAsyncResult ar = null;
                    StrategyRunnerResult result = null;

                    // The list of ids goes to the server as given, and an error result is logged,
                    // not thrown.
                    ar = moProxy.Server.BeginSubscribeToStrategiesUpdates(strategies, string.Empty, null, null);
                    if (!ar.CompletedSynchronously)
                    {
                        WaitForCompletion(ar);
                    }

                    result = moProxy.Server.EndSubscribeToStrategiesUpdates(ar);
                    if (!result.Succeeded)
                    {
                        throw new ApplicationException(result.Exception.Message);
                    }
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
            }
        }

        public void UnsubscribeFromAllStrategies()
        {
            try
            {
                if (!Connected)
                    Connect();

                try
                {
                    IAsyncResult ar = null;
                    StrategyRunnerResult result = null;

                    // The first argument is null. Errors are logged and swallowed, as in
                    // SubscribeToStrategies.
                    ar = moProxy.Server.BeginUnsubscribeFromStrategiesUpdates(null, null, null);
                    if (!ar.CompletedSynchronously)
                    {
                        WaitForCompletion(ar);
                    }

                    result = moProxy.Server.EndUnsubscribeFromStrategiesUpdates(ar);
                    if (!result.Succeeded)
                    {
                        throw new ApplicationException(result.Exception.Message);
                    }
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
            }
        }

        public void AddSymbolsInterest(List<TELDAREL.SymbolInfo> symbols)
        {
            try
            {
                try
                {
                    IAsyncResult ar = null;
                    StrategyRunnerResult result = null;

                    // No Connected check or Connect here. Without a channel, the null moProxy
                    // throws and the outer catch logs it.
                    ar = moProxy.Server.BeginAddSymbolsInterest(symbols, null, null);
                    if (!ar.CompletedSynchronously)
                    {
                        WaitForCompletion(ar);
                    }

                    result = moProxy.Server.EndAddSymbolsInterest(ar);
                    if (!result.Succeeded)
                    {
                        throw new ApplicationException(result.Exception.Message);
                    }
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
            }
        }

        public void RemoveSymbolsInterest(List<TELDAREL.SymbolInfo> symbols)
        {
            try
            {
                try
                {
                    IAsyncResult ar = null;
                    StrategyRunnerResult result = null;

                    // Mirror of AddSymbolsInterest, with the same missing-channel and error
                    // behaviour.
                    ar = moProxy.Server.BeginRemoveSymbolsInterest(symbols, null, null);
                    if (!ar.CompletedSynchronously)
                    {
                        WaitForCompletion(ar);
                    }

                    result = moProxy.Server.EndRemoveSymbolsInterest(ar);
                    if (!result.Succeeded)
                    {
                        throw new ApplicationException(result.Exception.Message);
                    }
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
            }
        }

        public byte[] GetVoteLineData(int strategyId, string symbol, string country, enuSymbolType symbolType, enuPeriodicity periodicity, short compression)
        {
            try
            {
                try
                {
                    IAsyncResult ar = null;
                    VoteLineResult result = null;

                    // Builds the SymbolInfo from symbol, country, an empty third value and the
                    // type, and sends periodicity as its int value. Null is returned both when the
                    // server has no data and on any failure, so callers cannot tell these apart.
                    ar = moProxy.Server.BeginGetVoteLine(strategyId, new TELDAREL.SymbolInfo(symbol, country, string.Empty, symbolType), (int)periodicity, compression, string.Empty, null, null);
                    if (!ar.CompletedSynchronously)
                    {
                        WaitForCompletion(ar);
                    }

                    result = moProxy.Server.EndGetVoteLine(ar);
                    if (!result.Succeeded)
                    {
                        throw new ApplicationException(result.Exception.Message);
                    }

                    return (result.HasData ? result.VoteLineData : null);
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
                return null;
            }
        }

        public decimal[] GetLastPrice(TELDAREL.SymbolInfo[] symbols)
        {
            try
            {
                try
                {
                    // A synchronous call, not bounded by m_timeout because WaitForCompletion isn't
                    // used. It returns null on failure.
                    return moProxy.Server.GetLastPrice(symbols);
                }
                catch (Exception e)
                {
                    modOTError.LogException(e, !(e is FaultException));
                    throw;
                }
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
                return null;
            }
        }

        public int StrategyId(string strategyName)
        {
            try
            {
                // Case-insensitive name match across accounts in order; the first match wins. It
                // returns -1 when no strategy has the name, and 0 when the search itself throws,
                // for example while m_accounts is still null before a login.
                foreach (AccountInfo account in m_accounts)
                {
                    foreach (StrategyInfo strategy in account.Strategies)
                    {
                        if (string.Compare(strategy.Name, strategyName, true) == 0)
                        {
                            return strategy.Id;
                        }
                    }
                }

                return -1;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
                return 0;
            }
        }

        public string StrategyName(int strategyId)
        {
            try
            {
                // Returns an empty string both when the id is unknown and when the search fails.
                foreach (AccountInfo account in m_accounts)
                {
                    foreach (StrategyInfo strategy in account.Strategies)
                    {
                        if (strategy.Id == strategyId)
                        {
                            return strategy.Name;
                        }
                    }
                }

                return string.Empty;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
                return string.Empty;
            }
        }

        private StrategyInfo GetStrategyObjectFromName(string strategyName)
        {
            // Same search as StrategyId, but it returns the cached object and has no catch. A null
            // m_accounts throws to the caller.
            foreach (AccountInfo account in m_accounts)
            {
                foreach (StrategyInfo strategy in account.Strategies)
                {
                    if (string.Compare(strategy.Name, strategyName, true) == 0)
                    {
                        return strategy;
                    }
                }
            }

            return null;
        }

        public StrategyInfo GetStrategy(int strategyId)
        {
            try
            {
                // The first account holding the id wins. Callers such as the Handle methods get
                // the cached instance and change it in place.
                foreach (AccountInfo account in m_accounts)
                {
                    foreach (StrategyInfo strategy in account.Strategies)
                    {
                        if (strategy.Id == strategyId)
                        {
                            return strategy;
                        }
                    }
                }

                return null;
            }
            catch (Exception e)
            {
                modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace);
                return null;
            }
        }

        public void StartTradeViewSession(string accountName, ref int systemId, ref string systemName)
        {
            try
            {
                IAsyncResult ar = null;
                TradeViewSessionResult result = null;

                CheckConnection();

                // The account name goes with a fixed true flag. The usual polling and error
                // handling follow.
                ar = moProxy.Server.BeginStartTradeViewSession(accountName, true, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndStartTradeViewSession(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }

                // The ref outputs are written only after success. The system is then recorded as
                // owned, if its id isn't owned already, with its name used for both name fields.
                systemId = result.EliteTraderSystemId;
                systemName = result.EliteTraderSystemName;
                AddStrategyOwned(systemId, systemName);
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        public DataTable GetTradeViewCommunityData(int custNum)
        {
            try
            {
                IAsyncResult ar = null;
                TradeViewCommunityDataResult result = null;

                CheckConnection();

                // The trader's customer number selects the data, and the DataTable is returned as
                // the server sent it.
                ar = moProxy.Server.BeginGetTradeViewCommunityData(custNum, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndGetTradeViewCommunityData(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }

                return result.Data;
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        public DataTable GetTradeViewSymbolData(TELDAREL.SymbolInfo symbol, int direction)
        {
            try
            {
                IAsyncResult ar = null;
                TradeViewSymbolDataResult result = null;

                CheckConnection();

                // direction is sent as given, and the server's DataTable is returned unchanged.
                ar = moProxy.Server.BeginGetTradeViewSymbolData(symbol, direction, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndGetTradeViewSymbolData(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }

                return result.Data;
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        public DataTable GetTradeViewActivityData(List<int> listTraders, DateTime sinceDate)
        {
            try
            {
                IAsyncResult ar = null;
                TradeViewActivityResult result = null;

                CheckConnection();

                // Asks for activity of the listed traders since sinceDate, and returns the
                // server's table.
                ar = moProxy.Server.BeginGetTradeViewActivityData(listTraders, sinceDate, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndGetTradeViewActivityData(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }

                return result.Data;
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        public void GetTradeViewTraderData(int custNum, ref DataTable tradingData, ref DataTable chatData, ref string traderScore)
        {
            try
            {
                IAsyncResult ar = null;
                TradeViewTraderDataResult result = null;

                CheckConnection();

                ar = moProxy.Server.BeginGetTradeViewTraderData(custNum, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndGetTradeViewTraderData(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }

                // All three outputs are set together, only after a successful result. On failure
                // the ref values are left as they were.
                tradingData = result.TradingData;
                chatData = result.ChatData;
                traderScore = result.Score;
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        public DataTable GetTradeViewTradersData(ref short refreshInterval)
        {
            try
            {
                IAsyncResult ar = null;
                TradeViewTradersResult result = null;

                CheckConnection();

                ar = moProxy.Server.BeginGetTradeViewTradersData(null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndGetTradeViewTradersData(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }

                // The server also sets refreshInterval. On failure the ref parameter is left
                // untouched.
                refreshInterval = result.RefreshInterval;

                return result.Data;
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        public void SendChatMessage(int custNumTo, string message)
        {
            try
            {
                IAsyncResult ar = null;
                StrategyRunnerResult result = null;

                CheckConnection();

                // Sends the text to one recipient customer number. The usual reconnect-and-rethrow
                // handling applies.
                ar = moProxy.Server.BeginSendChatMessage(custNumTo, message, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndSendChatMessage(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        public void SaveTradeViewUserSettings(List<int> followingTraders, List<TradeViewTraderAlertSettings> alertTraders)
        {
            try
            {
                IAsyncResult ar = null;
                StrategyRunnerResult result = null;

                CheckConnection();

                // Saves both lists in one request.
                ar = moProxy.Server.BeginSaveTradeViewUserSettings(followingTraders, alertTraders, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndSaveTradeViewUserSettings(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        public void SetChatMessagesReadFlag(int trader, bool read)
        {
            try
            {
                IAsyncResult ar = null;
                StrategyRunnerResult result = null;

                CheckConnection();

                // Marks the chat messages with one trader as read or unread.
                ar = moProxy.Server.BeginSetChatMessagesReadFlag(trader, read, null, null);
                if (!ar.CompletedSynchronously)
                {
                    WaitForCompletion(ar);
                }

                result = moProxy.Server.EndSetChatMessagesReadFlag(ar);
                if (!result.Succeeded)
                {
                    throw new ApplicationException(result.Exception.Message);
                }
            }
            catch (Exception e)
            {
                modOTError.LogException(e, !(e is FaultException));
                TryReconnect();
                throw;
            }
        }

        #endregion

        #region Private Methods

        private void UploadStrategyFiles(string strategyPath, string strategyName, string profilePath, string vbaPath, bool uploadAllVBAFiles, string[] vbaFilesToUpload)
        {
            // Runs on the calling thread and pumps window messages with DoEvents while the zip and
            // the upload run elsewhere. Status text and percentages go to modMain.goProcess. Any
            // failure is thrown to UploadStrategy.
            System.Net.WebClient wc = new System.Net.WebClient();

            //Create the temporary folder where the files will be archived for upload
            string zipFolder = modAppUtils.AppPath + "\\StrategyRunner\\Temp\\";
            // Archives are built in StrategyRunner\Temp under the application path.
            if (!Directory.Exists(zipFolder))
                Directory.CreateDirectory(zipFolder);

            string zipFile = zipFolder + strategyName + ".zip";
            // A leftover archive with the same strategy name is deleted, so the zip starts from
            // scratch.
            if (File.Exists(zipFile))
                File.Delete(zipFile);

            // Maps each path inside the archive to a path on disk. Dictionary.Add throws
            // ArgumentException on a repeated archive path, for example the same file listed twice
            // in vbaFilesToUpload.
            Dictionary<string, string> filesToZip = new Dictionary<string, string>();
            // The strategy and profile are stored under the strategy name with .ots and .otp
            // extensions, whatever their names are on disk.
            filesToZip.Add("Strategies\\" + strategyName + ".ots", strategyPath);
            filesToZip.Add("Profiles\\" + strategyName + ".otp", profilePath);

            if (uploadAllVBAFiles)
            {
                // Only the top-level .txt files of Indicators, Systems and Stops are taken, and
                // missing folders are skipped. Each file must have \VBA\ in its path, or
                // MakeRelativePath throws.
                string path = vbaPath + "\\Indicators";
                string[] files;
                if (Directory.Exists(path))
                {
                    files = Directory.GetFiles(path, "*.txt", System.IO.SearchOption.TopDirectoryOnly);
                    foreach (string file in files)
                        filesToZip.Add(MakeRelativePath(file, "\\VBA\\"), file);
                }

                path = vbaPath + "\\Systems";
                if (Directory.Exists(path))
                {
                    files = Directory.GetFiles(vbaPath + "\\Systems", "*.txt", System.IO.SearchOption.TopDirectoryOnly);
                    foreach (string file in files)
                        filesToZip.Add(MakeRelativePath(file, "\\VBA\\"), file);
                }

                path = vbaPath + "\\Stops";
                if (Directory.Exists(path))
                {
                    files = Directory.GetFiles(vbaPath + "\\Stops", "*.txt", System.IO.SearchOption.TopDirectoryOnly);
                    foreach (string file in files)
                        filesToZip.Add(MakeRelativePath(file, "\\VBA\\"), file);
                }

                // The Directory.Exists check and the search both use the strategy file's name
                // without extension, so they always look at the same folder.
                path = vbaPath + "\\Strategies\\" + System.IO.Path.GetFileNameWithoutExtension(strategyPath);
                if (Directory.Exists(path))
                {
                    // Here subfolders are searched too, so nested .txt files under the strategy's
                    // own folder are included.
                    files = Directory.GetFiles(path, "*.txt", System.IO.SearchOption.AllDirectories);
                    foreach (string file in files)
                        filesToZip.Add(MakeRelativePath(file, "\\VBA\\"), file);
                }
            }
            else
            {
                // Only the files the caller lists are added, each mapped through MakeRelativePath,
                // so each one must also contain \VBA\ in its path.
                foreach (string file in vbaFilesToUpload)
                    filesToZip.Add(MakeRelativePath(file, "\\VBA\\"), file);
            }

            modMain.goProcess.ProcessMajor = modLocalize.TL("Archiving the strategy files to be uploaded to the server...");

            // The flags are reset before the work item is queued, because the loop below ends only
            // when ZipFilesThread sets m_zipFileCompleted.
            m_zipFileCompleted = false;
            m_zipFileError = null;
            // Zipping runs on a pool thread. Its arguments travel as an object array holding the
            // zip path and the file map.
            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(ZipFilesThread), new object[] {
				zipFile,
				filesToZip
			});

            // Polls every millisecond and pumps messages. There is no timeout, so the loop lasts
            // as long as the zip does.
            while (!m_zipFileCompleted)
            {
                System.Threading.Thread.Sleep(1);
                System.Windows.Forms.Application.DoEvents();
            }

            // A zip error captured on the pool thread is rethrown here, on the calling thread.
            if (m_zipFileError != null)
                throw m_zipFileError;

            modMain.goProcess.ProcessMajor = modLocalize.TL("Archive strategy files completed.");

            // The upload address comes from the SignalsServer section of VTWeb.INI, with a
            // built-in fallback when the key is missing.
            string urlUpload = CIni.LoadStringFromIni(modAppUtils.AppPath + "\\Database\\VTWeb.INI", "SignalsServer", "UploadStrategyURL", "http://uploads.example/UploadStrategy.aspx");

            // The handlers are attached before UploadFileAsync starts, so completion and progress
            // reports are received from the first one.
            wc.UploadFileCompleted += new System.Net.UploadFileCompletedEventHandler(WebUploadFileCompleted);
            wc.UploadProgressChanged += new System.Net.UploadProgressChangedEventHandler(WebUploadProgressChanged);

            m_uploadFileCompleted = false;
            m_uploadFileError = null;

            modMain.goProcess.ProcessMajor = modLocalize.TL("Uploading strategy files to the server...");
            // The archive is sent with POST, and the login's customer number, formatted by
            // NumericToUS, goes in the UserId query value.
            wc.UploadFileAsync(new Uri(urlUpload + "?UserId=" + modDBUtils.NumericToUS(m_custNum)), "POST", zipFile);
            // Same wait as for the zip. The completion handler sets m_uploadFileCompleted and
            // stores e.Error, which is null on success.
            while (!m_uploadFileCompleted)
            {
                System.Threading.Thread.Sleep(1);
                System.Windows.Forms.Application.DoEvents();
            }

            // An upload error reported by WebClient is rethrown to the caller, and the completion
            // message is then not shown.
            if (m_uploadFileError != null)
                throw m_uploadFileError;

            modMain.goProcess.ProcessMajor = modLocalize.TL("Upload strategy files to the server completed.");
        }

        private void WebUploadFileCompleted(object sender, System.Net.UploadFileCompletedEventArgs e)
        {
            try
            {
                m_uploadFileCompleted = true;
                m_uploadFileError = e.Error;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }

        private void WebUploadProgressChanged(object sender, System.Net.UploadProgressChangedEventArgs e)
        {
            try
            {
                // Forwards the WebClient percentage to the progress display.
                modMain.goProcess.ProcessPercent = e.ProgressPercentage;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }

        /// <summary>
        /// Shared between the completion handler and the waiting loop in UploadStrategyFiles; reset
        /// before each upload.
        /// </summary>
        private bool m_uploadFileCompleted = false;
        private Exception m_uploadFileError = null;

        private void ZipFilesThread(object data)
        {
            try
            {
                // Unpacks the object array in the order UploadStrategyFiles built it: zip path
                // first, then the file map.
                string zipFile = (string)((object[])data)[0];
                Dictionary<string, string> filesToZip = (Dictionary<string, string>)((object[])data)[1];

                Zip.ZipFiles(zipFile, filesToZip);
                m_zipFileError = null;
            }
            catch (Exception e)
            {
                // The error is stored before the finally block sets the flag, so it is in place by
                // the time the waiting loop stops.
                m_zipFileError = e;
            }
            finally
            {
                // Set in finally on success and on failure alike, so the loop in
                // UploadStrategyFiles ends either way.
                m_zipFileCompleted = true;
            }
        }

        private bool m_zipFileCompleted = false;
        private Exception m_zipFileError = null;

        private void WaitForCompletion(IAsyncResult oResult)
        {
            // Uses the request timeout from the constructor or from Initialize.
            WaitForCompletion(oResult, m_timeout);
        }

        private void WaitForCompletion(IAsyncResult oResult, TimeSpan timeout)
        {
            // Each pass checks the elapsed time, then waits up to 10 ms on the terminate event.
            // With 30 s, a call still pending throws TimeoutException after about 30 s. If the
            // terminate event is set, the method returns without an exception and leaves the
            // operation pending.
            DateTime start = DateTime.Now;
            while (!oResult.IsCompleted)
            {
                if (DateTime.Now.Subtract(start) > timeout)
                {
                    throw new TimeoutException("A timeout has occurred, please try action again later.");
                }

                // The second argument of WaitOne exits the synchronization context before waiting.
                if (moEventTerminate.WaitOne(10, true))
                {
                    return;
                }
            }
        }

        /// <summary>
        /// Server picked by ConnectStrategyRunner, used in Connect's timing log; it is empty until
        /// a channel is built.
        /// </summary>
        private string m_connectedServer = string.Empty;
        private void CloseProxy()
        {
            // Returns at once when there is no channel.
            if (moProxy == null)
                return;

            try
            {
                // The handlers are removed first, so this deliberate close does not set
                // mbChannelClosed or mbChannelFaulted and make the keep-alive thread treat it as a
                // lost connection.
                moProxy.InnerDuplexChannel.Closed -= InnerDuplexChannel_Closed;
                moProxy.InnerDuplexChannel.Faulted -= InnerDuplexChannel_Faulted;
                // The server is told about the disconnect only while the channel is open. A
                // failure here is logged, and closing continues.
                if (moProxy.State == CommunicationState.Opened)
                {
                    try
                    {
                        moProxy.Server.Disconnect();
                    }
                    catch (Exception e)
                    {
                        modOTError.Log("Disconnect call failed: " + e.Message);
                    }
                }

                try
                {
                    // Close can throw on a faulted channel. In that case Abort tears it down
                    // without the graceful handshake. Mono's duplex channel never ends a close and
                    // waits out its timeout (one minute for Close() and Dispose()): a short one.
                    moProxy.InnerChannel.Close(TimeSpan.FromSeconds(1));
                }
                catch
                {
                    moProxy.Abort();
                }
                finally
                {
                    // moProxy is cleared whether Close or Abort ran.
                    moProxy = null;
                }
            }
            catch (Exception e)
            {
                // Covers failures outside the inner steps, such as unhooking the handlers. They
                // are logged and not thrown.
                modOTError.Log("Close Proxy failed: " + e.Message);
            }
        }

        private void TryReconnect()
        {
            // The lock serializes reconnects from the keep-alive thread and from failed requests.
            // A second caller waits, then rebuilds the channel again once the first one finishes.
            lock (m_reconnectLock)
            {
                // m_closing is checked between steps, so a Disconnect arriving meanwhile stops the
                // sequence; CloseProxy and ConnectInternal can each take a while.
                if (m_closing)
                    return;

                CloseProxy();
                if (m_closing)
                    return;

                // Throws if the reconnect fails. Requests pass that exception to their caller, and
                // the keep-alive loop logs it and tries again on a later pass.
                ConnectInternal(false);
                if (m_closing)
                    return;

                // Sets mbConnected and raises UserConnectedEvent on the marshalling thread. The
                // cached accounts were already refreshed by the login inside ConnectInternal.
                UserConnected();
            }
        }

        private void AbortConnection()
        {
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
            catch (Exception e)
            {
                if (IsCommunicationException(e))
                    modOTError.Log("Abort failed (communication exception): " + e.Message);
                else
                    modOTError.LogException(e, false);
                if (moProxy != null)
                {
                    moProxy.Abort();
                    moProxy = null;
                }
            }
            mbConnected = false;
        }

        internal void ConnectInternal(bool fillStrategyData)
        {
            Thread connectThread = null;

            // Drops any old channel first. The worker thread runs gateway lookup, channel creation
            // and login, so the caller can give up after a bounded wait.
            CloseProxy();
            // Cleared before the thread starts, so an error left from an earlier attempt is not
            // rethrown.
            m_connectException = null;

            ManualResetEvent oConnectEvent = new ManualResetEvent(false);

            connectThread = new Thread(ConnectThread);
            connectThread.Name = "StrategyRunner Connection Thread";

            // The thread parameters go as an object array: the signal event first, then
            // fillStrategyData.
            object[] oParams = { oConnectEvent, fillStrategyData };
            connectThread.Start(oParams);
            try
            {
                // Waits 2.2 times the request timeout, for example 66 s for 30 s; the gateway
                // connect and the login each may use up to m_timeout. WaitConnect also returns
                // without an exception if the terminate event is set.
                WaitConnect(oConnectEvent, m_timeout.TotalSeconds * 2.2);
                if (m_connectException != null)
                    throw m_connectException;

                // The connect counts only if the channel reached Opened; any other state is
                // reported as a failed connection.
                if (moProxy.State != CommunicationState.Opened)
                    throw new ApplicationException(modLocalize.TL("A connection could not be made to the StrategyRunner server."));
            }
            finally
            {
                // After the wait the worker gets five seconds to finish. A thread still running,
                // for example after a timeout, is aborted.
                if (!connectThread.Join(5000))
                    connectThread.Abort();
            }

            // The flags are reset before the handlers are attached, so a close or fault seen after
            // this point belongs to the new channel.
            mbChannelFaulted = false;
            mbChannelClosed = false;
            moProxy.InnerDuplexChannel.Closed += InnerDuplexChannel_Closed;
            moProxy.InnerDuplexChannel.Faulted += InnerDuplexChannel_Faulted;
        }

        private void LoginInternal(bool fillStrategyData)
        {
            IAsyncResult ar = null;
            LoginResult result = null;

            // Runs on the connect thread. The build date is sent empty; the protocol version, OS
            // version, fillStrategyData and the settings XML from BuildXMLSettings go along.
            ar = moProxy.Server.BeginLogin(VelnoMex.modCommGlobal.EncryptTripleDES(m_user),
                                           VelnoMex.modCommGlobal.EncryptTripleDES(m_password),
                                           m_user, // User Name
                                           m_productName,
                                           m_productVersion,
                                           "", //Build Date, not used anymore (replaced by build version)
                                           ProtocolInfo.CurrentVersion.ToString(),
                                           Environment.OSVersion.ToString(),
                                           fillStrategyData, BuildXMLSettings(), null, null);

            // No CompletedSynchronously check is needed here, because WaitForCompletion returns at
            // once when the call is already done.
            WaitForCompletion(ar);

            result = moProxy.Server.EndLogin(ar);
            if (!result.Succeeded)
            {
                // Unlike the request methods, the server's exception is kept as the inner
                // exception.
                throw new ApplicationException(result.Exception.Message, result.Exception);
            }

            m_strategiesSubscribed = result.StrategiesSubscribed;

            // Capacity is taken from the server's list. A repeated id keeps its first entry, so
            // ids 5, 7 and 5 leave two entries.
            m_strategiesOwned = new Dictionary<int, StrategyInfo>(result.StrategiesOwned.Count);
            foreach (StrategyInfo strategy in result.StrategiesOwned)
            {
                if (!m_strategiesOwned.ContainsKey(strategy.Id))
                    m_strategiesOwned.Add(strategy.Id, strategy);
            }

            // The account list is replaced, so GetStrategy and the Handle methods now work on the
            // objects from this login, not on earlier ones.
            m_accounts = result.Accounts;

            m_custNum = result.CustNum;

            // Logged in. TryReconnect later calls UserConnected, which sets the flag again and
            // raises the event.
            mbConnected = true;
        }

        /// <summary>
        /// Written on the connect thread and read by ConnectInternal once the connect event has
        /// been signalled.
        /// </summary>
        private Exception m_connectException = null;

        private void ConnectThread(object data)
        {
            ManualResetEvent oConnectEvent = (ManualResetEvent)(((object[])data)[0]);
            bool fillStrategyData = (bool)(((object[])data)[1]);

            try
            {
                // Three timed steps: gateway lookup, channel creation and login. The first failure
                // skips the rest and is stored for ConnectInternal to rethrow.
                m_connectException = null;

                Stopwatch timerGateway = new Stopwatch();
                timerGateway.Start();
                ConnectGateway();
                timerGateway.Stop();
                modOTError.Log("StrategyRunner: Connect and login to Gateway server took {0}", timerGateway.Elapsed);
                timerGateway.Reset();

                timerGateway.Start();
                ConnectStrategyRunner();
                timerGateway.Stop();
                modOTError.Log("StrategyRunner: Connect to StrategyRunner distribution server took {0}", timerGateway.Elapsed);
                timerGateway.Reset();

                timerGateway.Start();
                LoginInternal(fillStrategyData);
                timerGateway.Stop();
                modOTError.Log("StrategyRunner: Login to StrategyRunner distribution server took {0}", timerGateway.Elapsed);
            }
            catch (Exception e)
            {
                m_connectException = e;
                modOTError.Log("ConnectThread error: " + e.Message);
            }
            finally
            {
                // Signalled in finally, so WaitConnect wakes on success and on failure alike.
                oConnectEvent.Set();
            }
        }

        private void ConnectGateway()
        {
            TELDAREL.CGatewayConn.CLoginResult loginResult = null;
            // Rebuilt on every connect, so servers from an earlier attempt are not kept.
            m_listServers = new List<string>();

            // A ForceServer entry in ServerRouting.ini goes first in the list. It also lets the
            // connect proceed when the gateway fails; see the catch below.
            string forcedServer = VelnoMex.CIni.LoadStringFromIni(VelnoMex.modAppUtils.AppPath + "/ServerRouting.ini", "EliteTrader", "ForceServer", string.Empty);
            if (forcedServer != string.Empty)
            {
                m_listServers.Add(forcedServer);
            }

            if (m_dataMode == TELDAREL.modCommDataFeed.enuDataMode.enuVFTrade)
            {
                // In enuVFTrade mode the web ini is downloaded first, and its Server1 game server
                // is required. A missing entry throws before the gateway's try, so it reaches the
                // caller.
                modUtilityMain.goOTProcessCallback.DownloadWEBIniFile(false);

                forcedServer = CIni.LoadStringFromIni(modAppUtils.AppPath + "\\Database\\VTWeb.INI", "EliteTraderGameServer", "Server1", string.Empty);
                if (forcedServer != string.Empty)
                {
                    m_listServers.Add(forcedServer);
                }
                else
                {
                    throw new ApplicationException("Trading game server(s) not found in the config file.");
                }
            }

            //Connect to the gateway to get the route to the server
            TELDAREL.CGatewayConn oConn = new TELDAREL.CGatewayConn();
            try
            {
                try
                {
                    //Connects to the gateway and returns the information for all servers in loginResult
                    oConn.Connect(m_dataMode, m_user, m_password, m_timeout, ref loginResult);

                    // The gateway fills loginResult by ref. Everything read from it sits inside
                    // this try, so the gateway connection is disconnected afterwards in every
                    // case.
                    try
                    {
                        // An error reported by the gateway is rethrown with the original as inner
                        // exception. The outer catch may still swallow it when the list already
                        // holds a server.
                        if (loginResult.Exception != null)
                        {
                            throw new ApplicationException(loginResult.Exception.Message, loginResult.Exception);
                        }

                        // In enuFTQuotes mode the signals servers are used only when no server was
                        // forced. Their absence still throws, and that throw is dropped when a
                        // forced server exists.
                        if (m_dataMode == TELDAREL.modCommDataFeed.enuDataMode.enuFTQuotes)
                        {
                            //Using the old Signals server type
                            if (loginResult.asSignalsServers == null || loginResult.asSignalsServers.Length == 0)
                            {
                                throw new ApplicationException("Signals server is not available");
                            }

                            if (m_listServers.Count == 0)
                            {
                                for (int i = 0; i < loginResult.asSignalsServers.Length; i++)
                                {
                                    // Each host is paired with the port at the same index in
                                    // anSignalsPorts, joined with a colon into one host:port
                                    // entry.
                                    m_listServers.Add(loginResult.asSignalsServers[i] + ":" + modDBUtils.NumericToUS(loginResult.anSignalsPorts[i]));
                                }
                            }
                        }
                        else if (m_dataMode == TELDAREL.modCommDataFeed.enuDataMode.enuVFTrade)
                        {
                            //No server is used for this type of data mode
                        }
                        else
                        {
                            // The remaining modes require publisher servers from the gateway and
                            // append them after any forced server, so the forced one is tried
                            // first.
                            if (loginResult.asOmniVestPublisherServers == null || loginResult.asOmniVestPublisherServers.Length == 0)
                            {
                                throw new ApplicationException("Server is not available");
                            }

                            for (int i = 0; i < loginResult.asOmniVestPublisherServers.Length; i++)
                            {
                                m_listServers.Add(loginResult.asOmniVestPublisherServers[i] + ":" + modDBUtils.NumericToUS(loginResult.anOmniVestPublisherPorts[i]));
                            }
                        }

                        // Set only when the gateway reply was processed without error; otherwise
                        // the value from an earlier connect stays.
                        m_customerNumber = loginResult.nCustomerNumber;
                    }
                    finally
                    {
                        oConn.Disconnect();
                    }
                }
                catch
                {
                    // Gateway errors are dropped when the list already holds a forced or game
                    // server, and connecting proceeds with those alone. With an empty list the
                    // error is rethrown.
                    if (m_listServers.Count == 0)
                        throw;
                }
            }
            finally
            {
                // The gateway object is disposed whether or not any step above threw.
                oConn.Dispose();
            }

            if (m_listServers.Count == 0)
            {
                throw new ApplicationException("Server not available.");
            }
        }

        private void ConnectStrategyRunner()
        {
            InstanceContext icProxy = null;
            // Cleared, so a failed run leaves no stale server name.
            m_connectedServer = string.Empty;

            for (int i = 0; i < m_listServers.Count; i++)
            {
                string sServer = m_listServers[i];
                try
                {
                    // A new context per attempt wraps this object, so the server's duplex
                    // callbacks reach this class's callback members.
                    icProxy = new InstanceContext(this);

                    // The host:port entry is placed into a net.tcp address with the fixed path
                    // StrategyRunner/tcp.
                    string serverUrl = string.Format("net.tcp://{0}/StrategyRunner/tcp", sServer);
                    // Building the channel proxy does not contact the server. The loop therefore
                    // usually stops at the first entry, and an unreachable server only shows up
                    // later in ConnectInternal's state check or at login.
                    // No endpoint configuration ships, so the binding is given here.
                    moProxy = new StrategyRunnerServerChannel(icProxy, new NetTcpBinding(SecurityMode.None), new EndpointAddress(serverUrl));
                    modOTError.Log("Creating communication channel to {0} succeeded.", sServer);
                    m_connectedServer = sServer;
                    break; // success
                }
                catch (Exception e)
                {
                    // On failure, the partly built channel and context are closed, with any close
                    // error ignored. Failures on earlier entries move on to the next server, and
                    // only the last entry's failure is rethrown.
                    modOTError.Log("Creating communication channel to {0} failed: {1}", sServer, e.Message);

                    try
                    {
                        if (moProxy != null)
                        {
                            moProxy.Close();
                            moProxy = null;
                        }
                        if (icProxy != null)
                        {
                            icProxy.Close();
                            icProxy = null;
                        }
                    }
                    catch
                    {
                    }
                    if (i == m_listServers.Count - 1)
                        throw;
                }
            }
        }

        private void WaitConnect(ManualResetEvent connectEvent, double timeoutSeconds)
        {
            // Alternates 10 ms waits on the connect event and on the terminate event. Once
            // timeoutSeconds have passed it throws TimeoutException. It returns normally when the
            // connect thread signals or when the terminate event is set, and ConnectInternal then
            // checks m_connectException and the channel state.
            DateTime start = default(DateTime);
            start = DateTime.Now;
            do
            {
                if (DateTime.Now.Subtract(start).TotalSeconds > timeoutSeconds)
                {
                    throw new TimeoutException(modLocalize.TL("Connect timeout."));
                }
                if (connectEvent.WaitOne(10, true))
                    break;
            } while (!moEventTerminate.WaitOne(10, true));
        }

        private string MakeRelativePath(string filePath, string rootPath)
        {
            // Cuts the path at the first occurrence of rootPath. C:\Apps\VBA\Systems\x.txt with
            // \VBA\ becomes \VBA\Systems\x.txt, and stripping the leading backslash gives
            // VBA\Systems\x.txt. A path without rootPath throws.
            int nPos = filePath.IndexOf(rootPath);
            if (nPos < 0)
                throw new ApplicationException(string.Format("Can't find the root path {0} inside the path {1}", rootPath, filePath));

            string relativeFilePath = filePath.Substring(nPos);
            while (relativeFilePath.StartsWith("\\") || relativeFilePath.StartsWith("//"))
            {
                relativeFilePath = relativeFilePath.Remove(0, 1);
            }

            // Doubled backslashes are reduced, so archive entry names use single separators.
            relativeFilePath = relativeFilePath.Replace("\\\\", "\\");

            return relativeFilePath;
        }

        /// <summary>
        /// Makes sure the profile used for the strategy is clean before being uploaded to the server (removes any trash tables)
        /// </summary>
        /// <param name="profilePath"></param>
        /// <remarks></remarks>
        private void CleanupProfile(string profilePath)
        {
            string tableName = null;
            CADOConnection ado = new CADOConnection();
            ado.Open(CADOConnection.FormatDSNJET(profilePath));
            try
            {
                DataTable tables = ado.Connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, new object[] { null, null, null, "TABLE" });
                foreach (DataRow table in tables.Rows)
                {
                    tableName = table.Field<string>("TABLE_NAME");
                    if (string.Compare(tableName, "Ini", true) != 0 &&
                        string.Compare(tableName, "PeriodSettings", true) != 0 &&
                        string.Compare(tableName, "_StrategyManager", true) != 0 &&
                        string.Compare(tableName, "FocusList", true) != 0)
                    {
                        ado.ExecuteNonQuery("DROP TABLE [" + tableName.Replace("]", "]]") + "]");
                    }
                }
            }
            finally
            {
                ado.Close();
            }

            modDBUtils.DBCompact(profilePath);
        }

        private void CheckConnection()
        {
            // Both the flag and the channel must be present; either one missing throws. The
            // calling request's catch then turns that exception into a reconnect attempt.
            if (mbConnected == false || moProxy == null)
            {
                throw new ApplicationException("Not connected to the server");
            }
        }

        private void AddStrategyOwned(int id, string name)
        {
            // Existing ids are left untouched. This needs m_strategiesOwned, which a successful
            // login creates.
            if (!m_strategiesOwned.ContainsKey(id))
            {
                m_strategiesOwned.Add(id, new StrategyInfo(id, name, name));
            }
        }
        #endregion

        #region IStrategyRunnerServerCallback Members

        /// <summary>
        /// Callback members with empty bodies: these notifications are accepted and discarded.
        /// </summary>
        public void AdminMessage(string sMessage, string format, int displayMode)
        {
        }

        public void StrategyRemoved(int strategyId)
        {
        }

        public void StrategyRunProgress(int strategyId, float progress)
        {
        }
        #endregion

        #region Communication Upkeep and Property Functions

        public static bool IsCommunicationException(Exception exception)
        {
            try
            {
                // Compares exact types, so only the listed types count, plus whatever
                // CNSException.IsNSError accepts. A subclass of CommunicationException that isn't
                // listed returns false. Disconnect uses the result to log such failures as one
                // line.
                ObviRia.enuNSError nsError = 0;
                return ObviRia.CNSException.IsNSError(exception, ref nsError) ||
                        exception.GetType() == typeof(System.ServiceModel.FaultException) ||
                        exception.GetType() == typeof(System.ServiceModel.CommunicationException) ||
                        exception.GetType() == typeof(TimeoutException) ||
                        exception.GetType() == typeof(System.ServiceModel.EndpointNotFoundException) ||
                        exception.GetType() == typeof(SocketException) ||
                        exception.GetType() == typeof(ForcedUpgradeException);
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
                return false;
            }
        }

        public static bool IsBadCredentialsException(Exception exception)
        {
            try
            {
                //Check if the problem is bad credentials
                ObviRia.enuNSError nsError = 0;
                // After the error-code check, it falls back to a text test on the upper-cased
                // message. "Invalid password" becomes "INVALID PASSWORD", which contains PASSWORD
                // and returns true.
                string errorMessage = exception.Message.ToUpper();
                if (ObviRia.CNSException.IsNSError(exception, ref nsError) &&
                    (nsError == ObviRia.enuNSError.enuInvalidUserPassword ||
                    nsError == ObviRia.enuNSError.enuInvalidUserPassword ||
                    nsError == ObviRia.enuNSError.enuAccessDenied ||
                    nsError == ObviRia.enuNSError.enuInvalidUserPassword
                    || nsError == ObviRia.enuNSError.enuNotEntitled))
                {
                    return true;
                }
                else if (errorMessage.Contains("USER") || errorMessage.Contains("PASSWORD") || errorMessage.Contains("ACCOUNT") || errorMessage.Contains("ENTITL"))
                    return true;

                return false;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
                return false;
            }
        }
        #endregion

        #region Keep Alive ManualResetEvents

        /// <summary>
        /// Shared stop signal. StopKeepAliveThread sets it; the keep-alive loop, WaitForCompletion
        /// and WaitConnect wait on it; Connect replaces it with a fresh unsignalled one. Once set,
        /// it stays set until replaced.
        /// </summary>
        private ManualResetEvent moEventTerminate;

        public void InnerDuplexChannel_Faulted(object sender, EventArgs e)
        {
            try
            {
                // Written on the channel's thread and read by the keep-alive thread on its next
                // pass. ConnectInternal resets it for each new channel.
                mbChannelFaulted = true;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }

        private bool mbChannelFaulted = false;

        public void InnerDuplexChannel_Closed(object sender, EventArgs e)
        {
            try
            {
                // Counterpart of mbChannelFaulted for a channel that closed. CloseProxy unhooks
                // this handler, so a deliberate close does not set it.
                mbChannelClosed = true;
            }
            catch (Exception ex)
            {
                modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace);
            }
        }

        private bool mbChannelClosed = false;

        /// <summary>
        /// Raised by Disconnect and cleared by Connect. It ends the keep-alive loop and makes
        /// TryReconnect return early.
        /// </summary>
        private bool m_closing = false;

        /// <summary>
        /// Guards only TryReconnect, so reconnects from the keep-alive thread and from requests run
        /// one at a time.
        /// </summary>
        private readonly object m_reconnectLock = new object();


        private void KeepAliveThread(object oState)
        {
            string disconnectedReason = null;
            DateTime lastAlive = DateTime.Now;
            // Each pass waits KEEP_ALIVE_INTERVAL on the terminate event and exits if it is set.
            // It then judges the channel, and if the channel is open it sends ImAlive and starts
            // the next pass. Any other outcome reports a disconnect and reconnects after a random
            // delay.
            while (!m_closing)
            {
                try
                {
                    if (moEventTerminate.WaitOne(KEEP_ALIVE_INTERVAL, true))
                        break;

                    // Checks run in order: no channel, faulted (flag or state), closed (flag or
                    // state), open. States such as Opening match none of them, keep the previous
                    // reason and fall through to a reconnect.
                    if (moProxy == null)
                    {
                        disconnectedReason = System.Windows.Forms.Application.ProductName + " communication channel not available.";
                    }
                    else if (mbChannelFaulted || moProxy.State == CommunicationState.Faulted)
                    {
                        disconnectedReason = System.Windows.Forms.Application.ProductName + " communication channel faulted.";
                    }
                    // check for closed pipes
                    else if (mbChannelClosed || moProxy.State == CommunicationState.Closed)
                    {
                        disconnectedReason = System.Windows.Forms.Application.ProductName + " communication channel closed.";
                    }
                    else if ((moProxy.State) == CommunicationState.Opened)
                    {
                        DateTime now = DateTime.Now;
                        try
                        {
                            // A failing heartbeat falls through to the disconnect handling below,
                            // with its exception message as the reason.
                            moProxy.Server.ImAlive();

                            // If the server is alive, then no problem, continue the loop
                            continue;
                        }
                        catch (Exception err)
                        {
                            disconnectedReason = err.Message;
                            modOTError.Log("Failed to send heartbeat to the server: " + err.Message);
                        }
                    }

                    // Default reason when none was set, for example on a first pass where the
                    // state matched none of the checks.
                    if (string.IsNullOrEmpty(disconnectedReason))
                    {
                        disconnectedReason = modLocalize.TL("The connection to the server has been lost.");
                    }

                    // The disconnect is reported only on the change from connected, so repeated
                    // failed reconnects do not raise UserDisconnectedEvent again. manualReconnect
                    // is passed as false.
                    if (mbConnected == true)
                    {
                        mbConnected = false;
                        Disconnected(disconnectedReason, false);
                    }

                    // After logging, the loop waits RandomNumber(1, 10) seconds, that is 1 to 9 s
                    // because the upper bound is exclusive, and exits if the terminate event
                    // fires; then TryReconnect runs.
                    modOTError.Log("Client disconnected - " + disconnectedReason);

                    // wait a bit before trying to reconnect so that we don't flood the server
                    if (moEventTerminate.WaitOne(RandomNumber(1, 10) * 1000, true))
                        break;

                    // try to reconnect
                    TryReconnect();
                }
                catch (ThreadAbortException)
                {
                    // The runtime raises ThreadAbortException again at the end of this catch, so
                    // the loop ends after the log line.
                    modOTError.Log("KeepAliveThread aborted.");
                    //thread is being aborted; do nothing
                }
                catch (Exception err)
                {
                    // Other errors, including a failed TryReconnect, are logged, and the loop goes
                    // on with the next interval.
                    modOTError.Log("KeepAliveThread error: " + err.ToString());
                }
            }
        }

        private Thread moKeepAliveThread;
        private ReaderWriterLockSlim moKeepAliveThreadLock;
        private void StopKeepAliveThread()
        {
            // Holds the write lock for the whole stop, so Connect cannot start a new thread
            // midway. It sets the terminate event, gives the thread five seconds to leave, and
            // then aborts it. The event stays signalled afterwards.
            moKeepAliveThreadLock.EnterWriteLock();
            try
            {
                if (moEventTerminate != null)
                    moEventTerminate.Set(); //signals the keep alive thread to terminate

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

        private int RandomNumber(int min, int max)
        {
            // A new Random on each call is seeded from the clock. Next excludes the upper bound,
            // so (1, 10) yields 1 to 9.
            Random random = new Random();
            return random.Next(min, max);
        }

        #endregion

        #region Strategy Update

        private string BuildXMLSettings()
        {
            using (MemoryStream output = new MemoryStream())
            using (XmlTextWriter xmlOutput = new XmlTextWriter(output, Encoding.UTF8))
            {
                // Writes a single Settings element with Account empty, FillAllAccounts no and
                // AutoPriceUpdates no. WriteStartDocument isn't called, so there is no XML
                // declaration.
                xmlOutput.WriteStartElement("Settings");
                xmlOutput.WriteAttributeString("Account", string.Empty);
                xmlOutput.WriteAttributeString("FillAllAccounts", "no");
                xmlOutput.WriteAttributeString("AutoPriceUpdates", "no");
                xmlOutput.WriteEndElement();
                // Pushes the writer's buffered output into the stream before it is read back.
                xmlOutput.Flush();

                using (StreamReader sr = new StreamReader(output))
                {
                    // Rewinds to the start, because writing left the position at the end.
                    // StreamReader's encoding detection drops a UTF-8 byte-order mark if the
                    // writer emitted one.
                    output.Seek(0, SeekOrigin.Begin);
                    return sr.ReadToEnd();
                }
            }
        }

        #endregion
    }
}
