/*
 * Wraps a duplex WCF channel to the analytics server. Initialize stores the credentials and
 * timeout, and Connect then runs a worker thread that logs in to a gateway for a server list,
 * creates a net.tcp channel to the first server that accepts, and logs in on that channel. After a
 * successful connect, a keep-alive thread pings the server every five seconds; when the channel is
 * faulted, closed or failing, it reports the disconnect and reconnects after a random pause.
 * Requests such as BuildGroup and GetSymbolInfo start asynchronous calls, poll for completion
 * against the timeout, and reconnect on error. A shared terminate event stops every wait,
 * Initialize and then Connect must run before any request, and Disconnect sets the closing flag
 * that halts reconnects.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using TELDAREL.Services;
using System.ServiceModel;
using Microsoft.Win32;
using TELDAREL;
using ZenveLor;
using VelnoMex;
using System.Net.Sockets;

namespace TELDAREL.AnalyticsServer
{
    /// <summary>
    /// Main class to wrap the Analytics service interface.
    /// </summary>
    public class AnalyticsAPI : AnalyticsServerCallback, IDisposable
    {
        #region Members
        /// <summary>
        /// Address, as host:port, of the server whose channel was created last; empty until
        /// ConnectAnalytics succeeds, and used in the connect-time log line.
        /// </summary>
        private String m_connectedServer = String.Empty;
        private AnalyticsServerChannel moProxy;
        /// <summary>
        /// The keep-alive thread waits this long on the terminate event between pings, so setting
        /// that event ends the wait at once.
        /// </summary>
        private TimeSpan KEEP_ALIVE_INTERVAL = TimeSpan.FromSeconds(5);
        /// <summary>
        /// Limit for each asynchronous call and for the gateway login; ConnectInternal allows 2.2
        /// times this value for the whole connect.
        /// </summary>
        private TimeSpan m_timeout;
        private String m_productName;
        private String m_productVersion;
        /// <summary>
        /// Candidate servers as host:port, rebuilt by ConnectGateway on every connect and tried in
        /// order by ConnectAnalytics.
        /// </summary>
        private List<String> m_listServers;
        private String m_user;
        private String m_password;
        private Int32 m_customerNumber;
        private List<TELDARELDataColumn> m_dataColums;
        private List<TimeframeInfo> m_timeframes;
        /// <summary>
        /// Together with mbChannelClosed, this is set by the channel event handlers, cleared after
        /// each successful connect, and read by the keep-alive thread.
        /// </summary>
        private Boolean mbChannelFaulted;
        private Boolean mbChannelClosed;
        /// <summary>
        /// Exception captured on the connect worker thread so that ConnectInternal can rethrow it
        /// on the calling thread.
        /// </summary>
        private Exception m_connectException;
        /// <summary>
        /// Set by Disconnect and cleared by Connect; while it is set, TryReconnect does nothing and
        /// the keep-alive loop ends.
        /// </summary>
        private Boolean m_closing;
        private Thread moKeepAliveThread;
        /// <summary>
        /// Guards creation and shutdown of the keep-alive thread so that Connect and
        /// StopKeepAliveThread cannot interleave. The lock is created without recursion, so neither
        /// method may be entered while the lock is already held.
        /// </summary>
        private ReaderWriterLockSlim moKeepAliveThreadLock;
        /// <summary>
        /// Serializes TryReconnect between the keep-alive thread and request methods that fail at
        /// the same time.
        /// </summary>
        private readonly Object moReconnectLock = new Object();
        /// <summary>
        /// Shared stop signal: setting it ends the keep-alive wait, WaitForCompletion and
        /// WaitConnect. Connect replaces it with an unsignaled event, because StopKeepAliveThread
        /// leaves the old one set.
        /// </summary>
        ManualResetEvent moEventTerminate;
        #endregion Members

        #region Initialization and termination
        /// <summary>
        /// Create the object.
        /// </summary>
        public AnalyticsAPI()
        {
            try
            {
                // Default of 30 seconds, used until Initialize supplies its own value in seconds.
                m_timeout = TimeSpan.FromSeconds(30);
                moKeepAliveThreadLock = new ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion);
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }

        public void Initialize(String user, String password, String productName, String productVersion, Int32 timeout)
        {
            try
            {
                modGatewayMain.Initialize();
                m_user = user;
                m_password = password;
                m_productName = productName;
                m_productVersion = productVersion;
                m_timeout = TimeSpan.FromSeconds(timeout);
                // These delegates are what UserConnected and UserDisconnected post to m_threadSync
                // when they are called off the UI thread.
                m_delegateDisconnected = new DisconnectedDelegate(HandleDisconnected);
                m_delegateConnected = new ConnectedDelegate(HandleConnected);
                m_threadSync = new UserControl();
                // Reading Handle forces the control's window handle to be created on this thread.
                // Later InvokeRequired and BeginInvoke calls therefore marshal back to the thread
                // that called Initialize; without a handle, InvokeRequired would report false and
                // handlers would run on the calling thread.
                IntPtr h = m_threadSync.Handle;
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }

        /// <summary>
        /// Destroy the object.
        /// </summary>
        public void Dispose()
        {
            try
            {
                // The proxy is dropped without Logout or Close; Disconnect is the path that logs
                // out and closes the channel.
                moProxy = null;
                StopKeepAliveThread();

                // StopKeepAliveThread has already set the event; here the reference is only
                // dropped.
                if (moEventTerminate != null)
                    moEventTerminate = null;
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }
        #endregion Initialization and termination

        #region Properties
        public Boolean DebugMode { get; set; }
        public Boolean QAMode { get; set; }
        public String QAServer { get; set; }

        public Boolean Connected
        {
            // Set by a successful login or by UserConnected, and cleared by every disconnect path
            // and by keep-alive failures.
            get { return mbConnected; }
        }

        public IAnalyticsServer Server
        {
            // Dereferences the current proxy, so this is only usable between a successful connect
            // and Disconnect, AbortConnection or a failed reconnect.
            get { return moProxy.Server; }
        }

        public Int32 CustomerNumber
        {
            // Filled from the gateway login. It stays 0 in debug or QA mode, which skip the
            // gateway, and keeps its old value when a forced server is used after a gateway
            // failure.
            get { return m_customerNumber; }
        }

        public List<TELDARELDataColumn> DataColumns
        {
            // Both lists come from the last successful LoginInternal and are replaced on every
            // reconnect.
            get { return m_dataColums; }
        }

        public List<TimeframeInfo> Timeframes
        {
            get { return m_timeframes; }
        }

        public DateTime LastConnectionActivityTime
        {
            get { return m_lastConnectionActivityTime; }
        }
        #endregion Properties

        /// <summary>
        /// Treats an exception as a connection problem if CNSException recognises it as an NS error
        /// or if its exact type is in the list. Types are compared exactly, so a subclass such as
        /// FaultException&lt;T&gt; matches only through the NS check. Any error during the check
        /// counts as not a communication error.
        /// </summary>
        public static Boolean IsCommunicationException(Exception exception)
        {
            try
            {
                enuNSError enError = 0; // not used.

                return CNSException.IsNSError(exception, ref enError) ||
                       exception.GetType() == typeof(FaultException) ||
                       exception.GetType() == typeof(CommunicationException) ||
                       exception.GetType() == typeof(TimeoutException) ||
                       exception.GetType() == typeof(EndpointNotFoundException) ||
                       exception.GetType() == typeof(SocketException) ||
                       exception.GetType() == typeof(ForcedUpgradeException);
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
                return false;
            }
        }

        /// <summary>
        /// Decides whether a failure means the login itself was refused. Three NS error codes
        /// qualify directly; any other exception, including other NS errors, falls through to a
        /// search of the upper-cased message.
        /// </summary>
        public static Boolean IsBadCredentialsException(Exception exception)
        {
            try
            {
                enuNSError enError = 0;
                // A null exception throws here, and the method then returns false.
                String sMessage = exception.Message.ToUpper();

                if (CNSException.IsNSError(exception, ref enError))
                {
                    switch (enError)
                    {
                        case enuNSError.enuInvalidUserPassword:
                        case enuNSError.enuAccessDenied:
                        case enuNSError.enuNotEntitled:
                            return true;
                    }
                }

                // Substring test: "Invalid password" becomes "INVALID PASSWORD" and matches, and
                // ENTITL covers both ENTITLED and ENTITLEMENT.
                return sMessage.Contains("USER") || sMessage.Contains("PASSWORD") || sMessage.Contains("ACCOUNT") || sMessage.Contains("ENTITL");
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
                return false;
            }
        }

        /// <summary>
        /// Connects synchronously and starts a fresh keep-alive thread only if that succeeds.
        /// Errors from ConnectInternal propagate to the caller, and no thread is started.
        /// Initialize must have run first.
        /// </summary>
        public void Connect()
        {
            m_closing = false;
            // Ends any keep-alive thread left from an earlier connect, so at most one runs.
            StopKeepAliveThread();

            if (moEventTerminate != null)
                moEventTerminate.Close();

            // StopKeepAliveThread left the old event set. A new unsignaled event is needed, or
            // every wait during the connect would return at once.
            moEventTerminate = new ManualResetEvent(false);

            Stopwatch timer = new Stopwatch();
            timer.Start();
            ConnectInternal();
            timer.Stop();

            modOTError.Log("Analytics: The entire connect and login process to {0} took {1}", m_connectedServer, timer.Elapsed);

            // The write lock keeps StopKeepAliveThread from running between creation and start of
            // the thread.
            moKeepAliveThreadLock.EnterWriteLock();
            try
            {
                moKeepAliveThread = new Thread(new ParameterizedThreadStart(KeepAliveThread));
                moKeepAliveThread.Start();
            }
            finally
            {
                moKeepAliveThreadLock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Sets m_closing first so that a keep-alive pass or TryReconnect already in progress will
        /// not reconnect. It then stops the thread and logs out and closes the channel; if that
        /// fails, the proxy is aborted.
        /// </summary>
        public void Disconnect()
        {
            try
            {
                m_closing = true;
                StopKeepAliveThread();
                CloseProxy();
            }
            catch (Exception exception)
            {
                if (IsCommunicationException(exception))
                {
                    modOTError.Log("Disconnect failed (communication exception): " + exception.Message);
                }
                else
                {
                    modOTError.LogException(exception, false);
                }

                // Force closing anyway!
                try
                {
                    if (moProxy != null)
                    {
                        moProxy.Abort();
                        moProxy = null;
                    }
                }
                catch (Exception e)
                {
                    modOTError.Log("Proxy abort failed: " + e.Message);
                }
            }

            // Reported as disconnected even when closing failed.
            mbConnected = false;
        }

        /// <summary>
        /// Runs one BuildGroup request, sending periodicity as its Int16 value and bETF as "ETF" or
        /// an empty string. A failed reply is shown in a message box and returns null. Any
        /// exception is logged and triggers a reconnect, and that path also ends in null.
        /// </summary>
        public List<ExtendedSymbolInfo> BuildGroup(String symbol, Char method, Int16 fieldId, String fieldName, Int32 topMembers, Char sort, String list, enuPeriodicity periodicity, Int16 compression, Boolean bETF)
        {
            try
            {
                try
                {
                    IAsyncResult oResult = null;
                    BuildGroupResult oGroupResult = null;

                    oResult = moProxy.Server.BeginBuildGroup(symbol, method, fieldId, fieldName, topMembers, sort, list, (Int16)periodicity, compression, (bETF ? "ETF" : String.Empty), null, null);
                    // A call that completed synchronously needs no wait; otherwise this polls up
                    // to m_timeout and throws TimeoutException when the limit is passed.
                    if (!oResult.CompletedSynchronously)
                        WaitForCompletion(oResult);

                    oGroupResult = moProxy.Server.EndBuildGroup(oResult);
                    if (!oGroupResult.Succeeded)
                    {
                        MessageBox.Show(oGroupResult.Exception.Message, modLocalize.TL("Build Group Error"));
                        return null;
                    }

                    return oGroupResult.Symbols;
                }
                catch (Exception exception)
                {
                    modOTError.LogException(exception, exception is FaultException == false);
                    TryReconnect();
                    // The rethrow lands in the outer catch below, which logs again and returns
                    // null; a failure inside TryReconnect ends there as well.
                    throw;
                }
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
                return null;
            }
        }

        /// <summary>
        /// Same request pattern as BuildGroup, except that a failed reply becomes an
        /// ApplicationException. That exception is logged, forces a reconnect and yields null.
        /// </summary>
        public SymbolInfoResult GetSymbolInfo(String symbol)
        {
            try
            {
                try
                {
                    IAsyncResult oResult = null;
                    SymbolInfoResult oInfoResult = null;
                    oResult = moProxy.Server.BeginGetSymbolInfo(symbol, String.Empty, null, null);
                    if (!oResult.CompletedSynchronously)
                        WaitForCompletion(oResult);

                    oInfoResult = moProxy.Server.EndGetSymbolInfo(oResult);
                    if (!oInfoResult.Succeeded)
                        throw new ApplicationException(oInfoResult.Exception.Message);

                    return oInfoResult;
                }
                catch (Exception exception)
                {
                    modOTError.LogException(exception, exception is FaultException == false);
                    TryReconnect();
                    throw;
                }
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
                return null;
            }
        }

        #region Support Methods

        /// <summary>
        /// Logs out, closes the current proxy and then nulls it. Handlers are detached first so
        /// that closing does not set mbChannelClosed or mbChannelFaulted; removing a new
        /// EventHandler works because delegates compare by target and method. Every failure is
        /// logged, not thrown.
        /// </summary>
        private void CloseProxy()
        {
            if (moProxy == null)
                return;

            try
            {
                moProxy.InnerDuplexChannel.Closed -= new EventHandler(InnerDuplexChannel_Closed);
                moProxy.InnerDuplexChannel.Faulted -= new EventHandler(InnerDuplexChannel_Faulted);

                // Logout is attempted only on an open channel, and its failure does not stop the
                // close.
                if (moProxy.State == CommunicationState.Opened)
                {
                    try
                    {
                        moProxy.Server.Logout();
                    }
                    catch (Exception exception)
                    {
                        modOTError.Log("Disconnect call failed: " + exception.Message);
                    }

                }
                try
                {
                    // Close can throw on a faulted channel; Abort then releases it without a
                    // handshake. Mono's duplex channel never ends a close and waits out its
                    // timeout (one minute for Close() and Dispose()): a short one is given.
                    moProxy.InnerChannel.Close(TimeSpan.FromSeconds(1));
                }
                catch
                {
                    moProxy.Abort();
                }
                finally
                {
                    // Nulled whether Close or Abort ran, so the next ConnectInternal starts with
                    // no proxy.
                    moProxy = null;
                }
            }
            catch (Exception ex)
            {
                modOTError.Log("Close Proxy failed: " + ex.Message);
            }
        }

        /// <summary>
        /// Replaces the channel after an error. m_closing is checked before the lock, inside it and
        /// after it, so a Disconnect issued meanwhile stops the attempt at the next check.
        /// Exceptions from ConnectInternal reach the caller, and UserConnected runs only when the
        /// reconnect succeeded.
        /// </summary>
        public void TryReconnect()
        {
            if (m_closing)
                return;

            lock (moReconnectLock)
            {
                CloseProxy();

                if (m_closing)
                    return;

                ConnectInternal();
            }

            if (m_closing)
                return;

            // Sets mbConnected and raises UserConnectedEvent on the UI thread.
            UserConnected();
        }

        /// <summary>
        /// Tears the connection down without logging out: it calls Close unless the channel is
        /// faulted, where only Abort works, and then disposes the inner channel. Unlike Disconnect,
        /// it leaves m_closing unchanged.
        /// </summary>
        public void AbortConnection()
        {
            try
            {
                StopKeepAliveThread();

                if (moProxy != null)
                {
                    moProxy.InnerDuplexChannel.Closed -= new EventHandler(InnerDuplexChannel_Closed);
                    moProxy.InnerDuplexChannel.Faulted -= new EventHandler(InnerDuplexChannel_Faulted);

                    if (moProxy.State != CommunicationState.Faulted)
                        moProxy.Close();
                    else
                        moProxy.Abort();
                    moProxy.InnerChannel.Dispose();
                    moProxy = null;
                }
            }
            catch (Exception exception)
            {
                if (IsCommunicationException(exception))
                {
                    modOTError.Log("Abort failed (communication exception): " + exception.Message);
                }
                else
                {
                    modOTError.LogException(exception, false);
                }

                // Force abort!
                if (moProxy != null)
                {
                    moProxy.Abort();
                    moProxy = null;
                }
            }

            mbConnected = false;
        }

        private void WaitForCompletion(IAsyncResult oResult)
        {
            WaitForCompletion(oResult, m_timeout);
        }

        /// <summary>
        /// Polls every 10 ms until the call completes. It throws TimeoutException once timeout has
        /// passed, for example after about 3000 polls at the default 30 s. It returns early, with
        /// the call still incomplete, when the terminate event is set. It needs moEventTerminate,
        /// so Connect must have run.
        /// </summary>
        private void WaitForCompletion(IAsyncResult oResult, TimeSpan timeout)
        {
            DateTime start = DateTime.Now;

            while (oResult.IsCompleted == false)
            {
                if (DateTime.Now.Subtract(start) > timeout)
                    throw new TimeoutException("A timeout has occurred, please try action again later.");

                if (moEventTerminate.WaitOne(10, true))
                    return;
            }
        }

        /// <summary>
        /// Creates, connects and logs in a new channel on a worker thread while the caller waits.
        /// The worker's exception is rethrown here. The fault flags are cleared and the channel
        /// events hooked up only after success.
        /// </summary>
        internal void ConnectInternal()
        {
            Thread connectThread = null;
            CloseProxy();

            m_connectException = null;

            ManualResetEvent connectEvent = new ManualResetEvent(false);

            connectThread = new Thread(new ParameterizedThreadStart(ConnectThread));
            connectThread.Name = "Analytics Connection Thread";
            connectThread.Start(connectEvent);

            try
            {
                // The limit is 2.2 × m_timeout, for example 66 s for 30 s, covering the gateway
                // login, channel creation and server login together.
                WaitConnect(connectEvent, m_timeout.TotalSeconds * 2.2);
                if (m_connectException != null)
                    throw m_connectException;

                // Covers a worker that finished without error but left the channel not open.
                if (moProxy.State != CommunicationState.Opened)
                        throw new ApplicationException(modLocalize.TL("A connection could not be made to the Analytics server."));
            }
            finally
            {
                // After the wait, the worker gets 5 s to finish before it is aborted; this also
                // runs when the wait timed out.
                if (!connectThread.Join(5000))
                    connectThread.Abort();
            }

            // Cleared only now, so flags left by the previous channel's failure do not make the
            // keep-alive thread treat the new channel as lost.
            mbChannelFaulted = false;
            mbChannelClosed = false;

            moProxy.InnerDuplexChannel.Closed += new EventHandler(InnerDuplexChannel_Closed);
            moProxy.InnerDuplexChannel.Faulted += new EventHandler(InnerDuplexChannel_Faulted);
        }

        /// <summary>
        /// Logs in on the new channel. User and password are sent encrypted, and the user also in
        /// plain text, together with the product, protocol and OS versions and an empty settings
        /// document. A refused login throws an ApplicationException wrapping the server's fault;
        /// success stores the columns and timeframes and marks the API connected.
        /// </summary>
        private void LoginInternal()
        {
            IAsyncResult oResult = null;
            AnalyticsServerLoginResult oLoginResult = null;

            oResult = moProxy.Server.BeginLogin(modCommGlobal.EncryptTripleDES(m_user), modCommGlobal.EncryptTripleDES(m_password), m_user, m_productName, m_productVersion, "", ProtocolInfo.AnalyticsCurrentVersion.ToString(), Environment.OSVersion.ToString(), BuildXMLSettings(), null, null);

            // Called even when the call completed synchronously; WaitForCompletion then returns at
            // once because IsCompleted is already true.
            WaitForCompletion(oResult);

            oLoginResult = moProxy.Server.EndLogin(oResult);
            if (!oLoginResult.Succeeded)
                throw new ApplicationException(oLoginResult.Exception.Message, oLoginResult.Exception);

            m_dataColums = oLoginResult.DataColumns;
            m_timeframes = oLoginResult.Timeframes;

            mbConnected = true;
        }

        /// <summary>
        /// Runs on the connect worker: gateway, then channel, then login, each step timed and
        /// logged. Any exception is kept in m_connectException instead of escaping the thread. The
        /// event is set in finally so that WaitConnect always wakes.
        /// </summary>
        private void ConnectThread(object data)
        {
            ManualResetEvent connectEvent = (ManualResetEvent)data;
            try
            {
                m_connectException = null;

                Stopwatch timer = new Stopwatch();
                timer.Start();
                ConnectGateway();
                timer.Stop();

                modOTError.Log("Analytics: Connect and login to Gateway server took {0}", timer.Elapsed);
                timer.Reset();
                
                timer.Start();
                ConnectAnalytics();
                timer.Stop();

                modOTError.Log("Analytics: Connect to Analytics distribution server took {0}", timer.Elapsed);

                timer.Reset();
                timer.Start();
                LoginInternal();
                timer.Stop();

                modOTError.Log("Analytics: Login to Analytics distribution server took {0}", timer.Elapsed);
            }
            catch (Exception exception)
            {
                m_connectException = exception;
                modOTError.Log("ConnectThread error: " + exception.Message);
            }
            finally
            {
                connectEvent.Set();
            }
        }

        /// <summary>
        /// Builds m_listServers. Debug mode uses localhost:443 and QA mode uses QAServer, and both
        /// skip the gateway. Otherwise an optional ForceServer entry from ServerRouting.ini comes
        /// first; a gateway login then supplies the customer number and, only while the list is
        /// still empty, the servers.
        /// </summary>
        private void ConnectGateway()
        {
            CGatewayConn.CLoginResult oLoginResult = null;

            m_listServers = new List<String>();

            if (DebugMode == true)
            {
                m_listServers.Add("localhost:443");
            }
            else if (QAMode == true)
            {
                m_listServers.Add(QAServer);
            }
            else
            {
                String forcedServer = CIni.LoadStringFromIni(modAppUtils.AppPath + @"/ServerRouting.ini", "Analytics", "ForceServer", String.Empty);
                if (forcedServer != String.Empty)
                    m_listServers.Add(forcedServer);

                CGatewayConn oGateway = new CGatewayConn();

                try
                {
                    oGateway.Connect(modCommDataFeed.enuDataMode.dmCharts, m_user, m_password, m_timeout, ref oLoginResult);

                    try
                    {
                        // Combine and Validate servers
                        if (oLoginResult.Exception != null)
                            throw new ApplicationException(oLoginResult.Exception.Message, oLoginResult.Exception);

                        if (oLoginResult.asAnalyticsServers == null || oLoginResult.asAnalyticsServers.Length == 0)
                            throw new ApplicationException("Analytics server is not available");

                        m_customerNumber = oLoginResult.nCustomerNumber;
                    }
                    finally
                    {
                        oGateway.Disconnect();
                    }
                }
                catch
                {
                    // With a forced server, the gateway failure is swallowed and that server alone
                    // is used; without one, the failure is rethrown.
                    if (m_listServers.Count == 0)
                        throw;
                }
                finally
                {
                    oGateway.Dispose();
                }
            }

            // The list is already non-empty in debug, QA or forced mode, so oLoginResult is read
            // here only after a successful gateway login.
            if (m_listServers.Count == 0)
            {
                for (int i = 0; i < oLoginResult.asAnalyticsServers.Length; i++)
                {
                    // Hosts and ports are paired by index, so anAnalyticsPorts needs at least as
                    // many entries as asAnalyticsServers. Each entry becomes the host, a colon and
                    // the port formatted by NumericToUS.
                    m_listServers.Add(oLoginResult.asAnalyticsServers[i] + ":" + modDBUtils.NumericToUS(oLoginResult.anAnalyticsPorts[i]));
                }
            }
        }

        /// <summary>
        /// Creates a proxy for the first server, in list order, whose construction does not throw.
        /// The InstanceContext over this object routes server callbacks to the
        /// AnalyticsServerCallback members. A failing server is cleaned up and the next one tried;
        /// only the last server's error is rethrown.
        /// </summary>
        private void ConnectAnalytics()
        {
            InstanceContext oContext = null;
            m_connectedServer = String.Empty;
            for (int i = 0; i < m_listServers.Count; i++)
            {
                String server = m_listServers[i];
                try
                {
                    modOTError.Log("Connecting to Analytics server ({0})...", server);

                    oContext = new InstanceContext(this);
                    String sBinding = String.Format(@"net.tcp://{0}/Analytics/tcp", server);
                    // No endpoint configuration ships, so the binding is given here.
                    moProxy = new AnalyticsServerChannel(oContext, new NetTcpBinding(SecurityMode.None), new EndpointAddress(sBinding));

                    modOTError.Log("Connect to {0} succeeded.", server);
                    m_connectedServer = server;
                    break;
                }
                catch (Exception e)
                {
                    modOTError.Log("Connect to {0} failed: {1}",  server, e.Message);
                    
                    try
                    {
                        if (moProxy != null)
                        {
                            moProxy.Close();
                            moProxy = null;
                        }

                        if (oContext != null)
                        {
                            oContext.Close();
                            oContext = null;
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

        /// <summary>
        /// Each round checks the worker's signal and then the terminate event, for 10 ms each. It
        /// returns on the signal, returns silently when the terminate event is set, and throws
        /// TimeoutException once timeoutSeconds has passed.
        /// </summary>
        private void WaitConnect(ManualResetEvent connectEvent, Double timeoutSeconds)
        {
            DateTime start;
            start = new DateTime();
            start = DateTime.Now;

            do
            {
                if (DateTime.Now.Subtract(start).TotalSeconds > timeoutSeconds)
                    throw new TimeoutException(modLocalize.TL("Connect timeout."));

                if (connectEvent.WaitOne(10, true))
                    return;
            } while (moEventTerminate.WaitOne(10, true) == false);
        }
        #endregion

        #region Event Handling
        /// <summary>
        /// These flags are set from channel events and read only by the keep-alive loop, which
        /// treats either one as a lost connection.
        /// </summary>
        public void InnerDuplexChannel_Faulted(object sender, EventArgs e)
        {
            try
            {
                mbChannelFaulted = true;
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }

        public void InnerDuplexChannel_Closed(object sender, EventArgs e)
        {
            try
            {
                mbChannelClosed = true;
            }
            catch (Exception oExc)
            {
                modOTError.LogError(oExc, oExc.GetHashCode(), oExc.Message, oExc.StackTrace, true);
            }
        }

        #endregion Event Handling

        #region KeepAliveThread
        /// <summary>
        /// Every KEEP_ALIVE_INTERVAL, pings an open channel with ImAlive. Otherwise, or if the ping
        /// throws, it builds an error text, reports the disconnect once while mbConnected is true,
        /// waits 1 to 9 s and calls TryReconnect. The terminate event or m_closing ends the loop.
        /// Other exceptions are logged and the loop continues, so a failed reconnect is retried on
        /// the next pass.
        /// </summary>
        private void KeepAliveThread(object oState)
        {
            // Keeps its text across passes, so a state matching none of the branches below, such
            // as Opening, reports the previous message, or the generic one if none has been set
            // yet.
            String sError = null;

            while (!m_closing)
            {
                try
                {
                    if (moEventTerminate.WaitOne(KEEP_ALIVE_INTERVAL, true))
                        break;

                    if (moProxy == null)
                    {
                        sError = Application.ProductName + " communication channel not available.";
                    }
                    else if (mbChannelFaulted || moProxy.State == CommunicationState.Faulted)
                    {
                        sError = Application.ProductName + " communication channel faulted.";
                    }
                    else if (mbChannelClosed || moProxy.State == CommunicationState.Closed)
                    {
                        sError = Application.ProductName + " communication channel closed.";
                    }
                    else if (moProxy.State == CommunicationState.Opened)
                    {
                        // Notify server that we're still here.
                        try
                        {
                            moProxy.Server.ImAlive();
                            // A successful ping skips the disconnect handling and loops back to
                            // the 5 s wait.
                            continue;
                        }
                        catch (Exception e)
                        {
                            sError = e.Message;
                            modOTError.LogException(e, false);
                        }

                    }

                    if (String.IsNullOrEmpty(sError))
                        sError = modLocalize.TL("The connection to the server has been lost.");

                    // The mbConnected guard stops UserDisconnectedEvent from being raised again on
                    // every failed reconnect pass.
                    if (mbConnected == true)
                    {
                        mbConnected = false;
                        UserDisconnected(sError, false);
                    }

                    modOTError.Log("Client disconnected - " + sError);

                    // Waits RandomNumber(1, 10) seconds, which is 1 to 9 s because the upper bound
                    // is exclusive.
                    if (moEventTerminate.WaitOne((RandomNumber(1, 10) * 1000), true))
                        break;

                    TryReconnect();
                }
                catch (ThreadAbortException exit)
                {
                    // The runtime re-raises ThreadAbortException after this catch, so the loop
                    // ends here.
                    modOTError.Log("KeepAliveThread aborted: " + exit.Message);
                }
                catch (Exception exception)
                {
                    modOTError.LogException(exception, false);
                }
            }
        }

        /// <summary>
        /// Signals the terminate event and gives the thread 5 s to leave before aborting it. The
        /// event stays set afterwards, which is why Connect creates a new one.
        /// </summary>
        private void StopKeepAliveThread()
        {
            moKeepAliveThreadLock.EnterWriteLock();
            try
            {
                if (moEventTerminate != null)
                    moEventTerminate.Set();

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
        #endregion KeepAliveThread

        /// <summary>
        /// The result lies in [min, max), so (1, 10) yields 1 to 9.
        /// </summary>
        private int RandomNumber(int min, int max)
        {
            Random random = new Random();
            return random.Next(min, max);
        }

        /// <summary>
        /// Produces the login's settings payload: a UTF-8 document holding only an empty Settings
        /// element, read back as a string. The writer is flushed before the stream is rewound, so
        /// the reader sees the written bytes.
        /// </summary>
        private String BuildXMLSettings()
        {
            using (MemoryStream oStream = new MemoryStream())
            {
                using (XmlTextWriter oWriter = new XmlTextWriter(oStream, Encoding.UTF8))
                {
                    oWriter.WriteStartElement("Settings");
                    oWriter.WriteEndElement();
                    oWriter.Flush();

                    using (StreamReader oReader = new StreamReader(oStream))
                    {
                        oStream.Seek(0, SeekOrigin.Begin);
                        return oReader.ReadToEnd();
                    }
                }
            }
        }
    }
}
