/*
 * Client for an OmniVest publisher service over a WCF duplex net.tcp channel. Connect picks the
 * server address (debug, QA, an ini override or a gateway lookup), opens the channel on a helper
 * thread bounded by m_timeout, logs in, and then starts a keep-alive thread. Most service commands
 * issue a Begin call, poll WaitForCompletion, call End and turn a failed result into an
 * ApplicationException; other failures trigger TryReconnect, and every command swallows errors
 * into a log entry and a default return. The keep-alive thread pings every five seconds, raises
 * Disconnected once per loss and retries after a random pause. moEventTerminate is shared by every
 * wait loop, so setting it cancels those waits; m_reconnectLock serializes reconnects, and
 * m_closing stops them once Disconnect starts.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.ServiceModel;
using System.Threading;
 
using TELDAREL;
using VelnoMex;
using ZenveLor;
 
namespace OmniVest
{
	/// <summary>
	/// Passes itself as the WCF callback instance in ConnectOmniVest, so server callbacks arrive on
	/// this object. mbConnected, the Disconnected and Connected calls and the delegate fields are
	/// used here but not declared here.
	/// </summary>
	public class OmniVestPublisherAPI : OmniVestPublisherServerCallback, IDisposable
	{
		/// <summary>
		/// Current channel; null before Connect, after Disconnect or Dispose, and briefly while
		/// CloseProxy and ConnectInternal swap it. Every command dereferences it without a null
		/// check, and a NullReferenceException there is handled like a communication failure.
		/// </summary>
		private OmniVestPublisherServerChannel moProxy = null;
		/// <summary>
		/// Limit for connect and for ordinary call waits: 30 seconds from the constructor until
		/// Initialize replaces it.
		/// </summary>
		private TimeSpan m_timeout = new TimeSpan();
 
		/// <summary>
		/// Product name and version are sent with the login call.
		/// </summary>
		private string m_productName = null;
		private string m_productVersion = null;
		/// <summary>
		/// Host:port of the OmniVest server, set by ConnectGateway on every connect attempt and
		/// used to build the net.tcp endpoint.
		/// </summary>
		private string m_server = null;
		private string m_user = null;
		/// <summary>
		/// Password is held in memory so that TryReconnect can log in again without the caller.
		/// </summary>
		private string m_password = null;
		/// <summary>
		/// Filled from the gateway login result; stays at its previous value (0 at first) in debug
		/// or QA mode and when the gateway fails but an ini override is set.
		/// </summary>
		private int m_customerNumber = 0;
		/// <summary>
		/// Sent to the server as part of the login request.
		/// </summary>
		private string m_currentActiveAccount = null;
 
		/// <summary>
		/// Replaced on every successful login, including reconnects, so a reference taken earlier
		/// does not see later lists.
		/// </summary>
		public List<StrategyInfo> m_strategiesSubscribed = null;
		public List<StrategyInfo> m_strategiesOwned = null;
		public List<AccountInfo> m_accounts = null;
 
		//
		// Channel connection state
		//
		private bool mbChannelFaulted = false;
		/// <summary>
		/// Set by the channel Closed and Faulted handlers and cleared in ConnectInternal once a new
		/// proxy is open. The keep-alive thread treats either flag as a lost connection even if the
		/// proxy state still reads Opened.
		/// </summary>
		private bool mbChannelClosed = false;
 
		//
		// Keep alive thread
		//
		private TimeSpan KEEP_ALIVE_INTERVAL = TimeSpan.FromSeconds(5);
 
		//
		// Connection exception variable
		//
		private Exception m_connectException = null;
 
		//
		// informs if the client is being closed
		// to prevent unnecessary reconnection attempts.
		//
		private volatile bool m_closing;

		//
		// serializes proxy teardown and rebuild between threads
		//
		private readonly object m_reconnectLock = new object();
 
		/// <summary>
		/// Errors are logged, not thrown, so a failed constructor leaves an object whose lock is
		/// null and whose later calls fail.
		/// </summary>
		public OmniVestPublisherAPI()
		{
			try
			{
				// Default wait limit, used until Initialize supplies the caller's value.
				m_timeout = TimeSpan.FromSeconds(30);
 
				// NoRecursion means StopKeepAliveThread must not be called while this lock is
				// already held on the same thread.
				moKeepAliveThreadLock = new ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion);
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		/// <summary>
		/// Must run before Connect; the timeout is in seconds, so 20 gives 20-second connect and
		/// call waits. With 0, WaitForCompletion throws on its second check, after about one 10 ms
		/// poll.
		/// </summary>
		public void Initialize(
			string user,
			string password,
			string productName,
			string productVersion,
			int timeout,
			string currentActiveAccount)
		{
			try
			{
				modGatewayMain.Initialize();
 
				m_user = user;
				m_password = password;
				m_currentActiveAccount = currentActiveAccount;
				m_productName = productName;
				m_productVersion = productVersion;
				m_timeout = TimeSpan.FromSeconds(timeout);
 
				// Binds each callback delegate to its handler on this instance.
				m_delegateOrderPlaced = new OrderPlacedDelegate(this.HandleOrderPlaced);
				m_delegatePositionUpdated = new PositionUpdatedDelegate(this.HandlePositionUpdated);
				m_delegateDisconnected = new DisconnectedDelegate(this.HandleDisconnected);
				m_delegateConnected = new ConnectedDelegate(this.HandleConnected);
				m_delegateDataFieldsChanged = new DataFieldsChangedDelegate(this.HandleDataFieldsChanged);
				m_threadSync = new System.Windows.Forms.UserControl();
				// Reading Handle forces the control's window handle to be created now, on the
				// thread calling Initialize, which ties the control to that thread.
				IntPtr handle = m_threadSync.Handle;
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		#region IDisposable Members
 
		/// <summary>
		/// Stops the keep-alive thread and drops the terminate event. The proxy reference is
		/// cleared without Close; Disconnect is the path that closes the channel. A new Connect is
		/// needed before any wait loop can run again, since those loops read moEventTerminate.
		/// </summary>
		public void Dispose()
		{
			try
			{
				moProxy = null;
 
				StopKeepAliveThread();
				moEventTerminate = null;
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		#endregion
 
		//
		// Test Mode
		//
		public bool DebugMode { get; set; }
		public bool QAMode { get; set; }
		public string QAServer { get; set; }
 
		//
		// Connection Status
		//
		public bool Connected
		{
			get { return mbConnected; }
		}
 
		/// <summary>
		/// Throws NullReferenceException whenever moProxy is null, for example before Connect or
		/// after Disconnect.
		/// </summary>
		public IOmniVestPublisherServer Server
		{
			get { return moProxy.Server; }
		}
 
		public int CustomerNumber
		{
			get { return m_customerNumber; }
		}
 
		/// <summary>
		/// Returns the stored list itself, or null before the first login.
		/// </summary>
		public IList<StrategyInfo> StrategiesSubscribed
		{
			get
			{
				return m_strategiesSubscribed;
			}
		}
 
		public IList<StrategyInfo> StrategiesOwned
		{
			get
			{
				return m_strategiesOwned;
			}
		}
 
		public IList<AccountInfo> Accounts
		{
			get
			{
				return m_accounts;
			}
		}
 
		public DateTime LastConnectionActivityTime
		{
			get { return m_lastConnectionActivityTime; }
		}
 
		#region Public Static Methods
 
		/// <summary>
		/// Types are compared exactly with GetType(), not with is, so a subclass such as
		/// FaultException&lt;T&gt; does not count. EndpointNotFoundException is listed on its own
		/// for the same reason, even though it derives from CommunicationException. Both gateway
		/// errors recognized by CNSException.IsNSError and ForcedUpgradeException from the version
		/// check also count.
		/// </summary>
		public static bool IsCommunicationException(Exception exception)
		{
			try
			{
				enuNSError nErrorCode = default(enuNSError);
				return CNSException.IsNSError(exception, ref nErrorCode) ||
					exception.GetType() == typeof(FaultException) ||
					exception.GetType() == typeof(CommunicationException) ||
					exception.GetType() == typeof(TimeoutException) ||
					exception.GetType() == typeof(EndpointNotFoundException) ||
					exception.GetType() == typeof(System.Net.Sockets.SocketException) ||
					exception.GetType() == typeof(ForcedUpgradeException);
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
 
			// Reached only when the checks above throw; the error is logged and the exception is
			// treated as not a communication error.
			return false;
		}
 
		/// <summary>
		/// Matches on NS error codes first, then on words in the upper-cased message. For example,
		/// "Invalid account" becomes "INVALID ACCOUNT", which contains ACCOUNT, so it returns true.
		/// A null argument throws on exception.Message, which is caught, logged and answered with
		/// false.
		/// </summary>
		public static bool IsBadCredentialsException(Exception exception)
		{
			try
			{
				enuNSError nErrorCode = default(enuNSError);
				string message = exception.Message.ToUpper();
 
				if (CNSException.IsNSError(exception, ref nErrorCode))
				{
					// Bad User or Password
					// or
					// Expired License / Offering
					if (nErrorCode == enuNSError.enuInvalidUserPassword ||
						nErrorCode == enuNSError.enuInvalidUserPassword ||
						nErrorCode == enuNSError.enuAccessDenied ||
						nErrorCode == enuNSError.enuAccessDenied)
					{
						return true;
					}
				}
 
				// Substring tests, so "ENTITL" matches both ENTITLED and ENTITLEMENT.
				if (message.Contains("USER") || message.Contains("PASSWORD") ||
					message.Contains("ACCOUNT") || message.Contains("ENTITL"))
				{
					return true;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
			return false;
		}
 
		#endregion
 
		/// <summary>
		/// Unlike the service commands, Connect lets connect and login exceptions reach the caller.
		/// In that case the keep-alive thread is not started, but the new terminate event is left
		/// unset.
		/// </summary>
		public void Connect()
		{
			// Cleared first so that a client closed by Disconnect can connect again and reconnect
			// afterwards.
			m_closing = false;
			// stop existing keep alive thread
			StopKeepAliveThread();
 
			// close termination event
			if (moEventTerminate != null)
			{
				// The old thread has already been stopped, so nothing still waits on the event
				// being closed.
				moEventTerminate.Close();
			}
			// Created fresh and unset; every wait loop reads this instance, so it must exist
			// before ConnectInternal runs.
			moEventTerminate = new ManualResetEvent(false);
 
			//
			// Time performance
			// 
			Stopwatch sw = new Stopwatch();
			sw.Start();
 
			try
			{
				//
				// Connect
				//
				ConnectInternal();
 
				//
				// Login
				//
				Stopwatch swConnect = new Stopwatch();
				swConnect.Start();
				// Login runs only after ConnectInternal has an open proxy, because it calls
				// through moProxy.Server.
				LoginInternal();
				swConnect.Stop();
				modOTError.Log("OmniVest: Login to OmniVest distribution server took {0}", swConnect.Elapsed);
				sw.Stop();
				modOTError.Log("OmniVest: The entire connect and login process to {0} took {1}", m_server, sw.Elapsed);
			}
			finally { }
 
			//
			// start keep alive thread
			//
			moKeepAliveThreadLock.EnterWriteLock();
			// Holding the write lock keeps StopKeepAliveThread from reading moKeepAliveThread
			// while the new thread is assigned.
			try
			{
				this.moKeepAliveThread = new Thread(new ParameterizedThreadStart(KeepAliveThread));
				this.moKeepAliveThread.Start();
			}
			finally
			{
				moKeepAliveThreadLock.ExitWriteLock();
			}
		}
 
		/// <summary>
		/// Does not raise Disconnected, and always ends with mbConnected false, even when closing
		/// throws.
		/// </summary>
		public void Disconnect()
		{
			try
			{
				// Set before stopping the thread, so the keep-alive loop and any TryReconnect in
				// progress give up at their next check.
				m_closing = true;
 
				// Stop keep alive thread
				this.StopKeepAliveThread();
				CloseProxy();
 
			}
			catch (Exception ex)
			{
				if (IsCommunicationException(ex))
				{
					modOTError.Log("Disconnect failed (communication exception): " + ex.Message);
				}
				else
				{
					modOTError.LogException(ex, false);
				}
				try
				{
					// Fallback path when CloseProxy itself throws: Abort releases the channel
					// without a graceful close.
					if (moProxy != null)
					{
						moProxy.Abort();
						moProxy = null;
					}
				}
				catch (Exception ex2)
				{
					modOTError.Log("Proxy abort failed: " + ex2.Message);
				}
			}
			this.mbConnected = false;
		}
 
		/// <summary>
		/// Swallows and logs any exception so that ConnectInternal and TryReconnect can go on to
		/// build a new proxy.
		/// </summary>
		private void CloseProxy()
		{
			if (moProxy != null)
			{
				try
				{
					// Unregister for events
					moProxy.InnerDuplexChannel.Closed -= new EventHandler(InnerDuplexChannel_Closed);
					moProxy.InnerDuplexChannel.Faulted -= new EventHandler(InnerDuplexChannel_Faulted);
 
					// The server-side Disconnect call is tried only on an Opened channel; a
					// faulted channel would just throw.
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
 
					try
					{
						// Close can throw on a faulted or timed-out channel; Abort then tears it
						// down without a handshake.
						moProxy.Close();
					}
					catch
					{
						moProxy.Abort();
					}
 
					finally
					{
						// cleanup channel
						moProxy.InnerChannel.Dispose();
						moProxy = null;
					}
				}
				catch (Exception ex)
				{
					modOTError.Log("Close Proxy failed: " + ex.Message);
				}
			}
		}
 
		/// <summary>
		/// Called both by the keep-alive thread and by failing service commands; the lock makes a
		/// second caller wait and then rebuild the proxy again. m_closing is checked between steps
		/// so that Disconnect stops the sequence. Connect and login exceptions propagate to the
		/// caller.
		/// </summary>
		public void TryReconnect()
		{
			lock (m_reconnectLock)
			{
				if (m_closing) { return; }
 
				// Try to close old proxy (even faulted ones)
				CloseProxy();
 
				if (m_closing) { return; }
 
				// Renew connection
				ConnectInternal();
				if (m_closing) { return; }
 
				LoginInternal();
				if (m_closing) { return; }
 
				// Connected
				base.Connected();
			}
		}
 
		/// <summary>
		/// Stops keep-alive and drops the channel without setting m_closing, so no automatic
		/// reconnect follows. A later service failure can still start one through TryReconnect.
		/// </summary>
		public void AbortConnection()
		{
			try
			{
				// Stop keep alive thread
				this.StopKeepAliveThread();
 
				if (moProxy != null)
				{
					// Unregister for events
					moProxy.InnerDuplexChannel.Closed -= new EventHandler(InnerDuplexChannel_Closed);
					moProxy.InnerDuplexChannel.Faulted -= new EventHandler(InnerDuplexChannel_Faulted);
 
					// A faulted channel cannot be closed, so it is aborted instead.
					if (moProxy.State != CommunicationState.Faulted)
					{
						moProxy.Close();
					}
					else
					{
						moProxy.Abort();
					}
 
					// cleanup channel
					moProxy.InnerChannel.Dispose();
					moProxy = null;
				}
			}
			catch (Exception ex)
			{
				if (IsCommunicationException(ex))
				{
					modOTError.Log("Abort failed (communication exception): " + ex.Message);
				}
				else
				{
					modOTError.LogException(ex, false);
				}
 
				// Ensures the proxy is dropped even when Close or Dispose threw partway through.
				if (moProxy != null)
				{
					moProxy.Abort();
					moProxy = null;
				}
			}
			mbConnected = false;
		}
 
		#region Service Commands
 
		/// <summary>
		/// Returns null on any failure, including a result in which the server reports a failure,
		/// so null means "unknown" rather than "no orders".
		/// </summary>
		public List<OrderInfo> GetOpenOrders()
		{
			try
			{
				try
				{
					IAsyncResult resAsync = moProxy.Server.BeginGetOpenOrders(null, null);
					// A call that finished synchronously needs no polling; End returns at once.
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					OpenOrdersResult myResult = (OpenOrdersResult)moProxy.Server.EndGetOpenOrders(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
					return myResult.Orders;
				}
				catch (Exception ex)
				{
					// For every service call the pattern is the same: log, reconnect (not after a
					// result in which the server reports a failure), then rethrow
					// to the outer catch, which logs again and returns a default value (null or
					// false). Callers never see the exception and must treat null or false as
					// failure. If the reconnect itself throws, that exception replaces the
					// original one.
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
				return null;
			}
		}
 
		/// <summary>
		/// Same pattern as GetOpenOrders: null on any failure.
		/// </summary>
		public List<PositionInfo> GetOpenPositions()
		{
			try
			{
				try
				{
					IAsyncResult resAsync = moProxy.Server.BeginGetOpenPositions(null, null);
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					OpenPositionsResult myResult = (OpenPositionsResult)moProxy.Server.EndGetOpenPositions(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
					return myResult.Positions;
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
				return null;
			}
		}
 
		/// <summary>
		/// Returns the result object only when Succeeded is true; otherwise null.
		/// </summary>
		public SetClientOpenPositionsResult SetClientOpenPositions(List<string> positions)
		{
			try
			{
				try
				{
					IAsyncResult resAsync = null;
					SetClientOpenPositionsResult myResult = null;
					resAsync = moProxy.Server.BeginSetClientOpenPositions(positions, null, null);
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					myResult = (SetClientOpenPositionsResult)moProxy.Server.EndSetClientOpenPositions(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
					return myResult;
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
				return null;
			}
		}
 
		/// <summary>
		/// No return value, so a caller cannot tell whether the interest was registered; failures
		/// show up only in the log.
		/// </summary>
		public void AddSymbolsInterest(List<SymbolInfo> symbols)
		{
			try
			{
				try
				{
					IAsyncResult resAsync = null;
					OmniVestResult myResult = null;
					resAsync = moProxy.Server.BeginAddSymbolsInterest(symbols, null, null);
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					myResult = (OmniVestResult)moProxy.Server.EndAddSymbolsInterest(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		public void RemoveSymbolsInterest(List<SymbolInfo> symbols)
		{
			try
			{
				try
				{
					IAsyncResult resAsync = null;
					OmniVestResult myResult = null;
					resAsync = moProxy.Server.BeginRemoveSymbolsInterest(symbols, null, null);
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					myResult = (OmniVestResult)moProxy.Server.EndRemoveSymbolsInterest(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		/// <summary>
		/// notifyClients is passed through to the server unchanged; failures are logged and not
		/// reported to the caller.
		/// </summary>
		public void PublishOrder(OrderInfo orderInfo, bool notifyClients)
		{
			try
			{
				//
				// Send Order to Server
				//
				try
				{
					IAsyncResult resAsync = null;
					OmniVestResult myResult = null;
					resAsync = moProxy.Server.BeginPublishOrder(orderInfo, notifyClients, null, null);
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					myResult = (OmniVestResult)moProxy.Server.EndPublishOrder(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		public void PublishPosition(PublisherPosition positionInfo, bool notifyClients)
		{
			try
			{
				//
				// Update Position on Server
				//
				try
				{
					IAsyncResult resAsync = null;
					OmniVestResult myResult = null;
					resAsync = moProxy.Server.BeginPublishPosition(positionInfo, notifyClients, null, null);
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					myResult = (OmniVestResult)moProxy.Server.EndPublishPosition(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		/// <summary>
		/// Sends order and position in one server call instead of separate PublishOrder and
		/// PublishPosition calls.
		/// </summary>
		public void PublishOrderAndPosition(OrderInfo orderInfo, PublisherPosition positionInfo, bool notifyClients)
		{
			try
			{
				try
				{
					IAsyncResult resAsync = null;
					OmniVestResult myResult = null;
					resAsync = moProxy.Server.BeginPublishOrderAndPosition(orderInfo, positionInfo, notifyClients, null, null);
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					myResult = (OmniVestResult)moProxy.Server.EndPublishOrderAndPosition(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		/// <summary>
		/// Wait is bounded by m_timeout like the other commands, so a large upload can time out and
		/// trigger a reconnect.
		/// </summary>
		public void UploadSimulation(int strategyId, List<OrderInfo> orders,
			List<PositionInfo> positions)
		{
			try
			{
				//
				// Send Order to Server
				//
				try
				{
					IAsyncResult resAsync = moProxy.Server.BeginUploadSimulation(strategyId, orders, positions, null, null);
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					OmniVestResult myResult = (OmniVestResult)moProxy.Server.EndUploadSimulation(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		public void UploadSimulationCompleted(int strategyId)
		{
			try
			{
				try
				{
					IAsyncResult resAsync = moProxy.Server.BeginUploadSimulationCompleted(strategyId, null, null);
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					OmniVestResult myResult = (OmniVestResult)moProxy.Server.EndUploadSimulationCompleted(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		/// <summary>
		/// Synchronous call with no polling loop, so its time limit comes from the binding rather
		/// than m_timeout. Any failure reconnects, since no ApplicationException is created here.
		/// </summary>
		public void CleanupStrategy(int strategyId, DateTime startDate, bool simulationOnly)
		{
			try
			{
				try
				{
					moProxy.Server.CleanupStrategy(strategyId, startDate, simulationOnly);
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					this.TryReconnect();
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		/// <summary>
		/// Synchronous like CleanupStrategy; returns null on failure, otherwise the server's array.
		/// </summary>
		public decimal[] GetLastPrice(SymbolInfo[] symbols)
		{
			try
			{
				try
				{
					return moProxy.Server.GetLastPrice(symbols);
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					this.TryReconnect();
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
				return null;
			}
		}
 
		public void PublishStrategyStarted(string strategy)
		{
			try
			{
				try
				{
					IAsyncResult resAsync = null;
					OmniVestResult myResult = null;
					resAsync = moProxy.Server.BeginPublishStrategyStarted(strategy, null, null);
					if (!resAsync.CompletedSynchronously)
					{
						WaitForCompletion(resAsync);
					}
					myResult = (OmniVestResult)moProxy.Server.EndPublishStrategyStarted(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		/// <summary>
		/// Returns true only when the result succeeded and ErrorSeverity is enuNoErrors. A
		/// successful call that reports errors returns false with the report filled in; a failed
		/// call returns false with serverReport left empty.
		/// </summary>
		public bool PublishStrategyFinished(
			string strategy, 
			DateTime startDate, 
			DateTime endDate,
			List<OrderInfo> clientOrders,
			List<PublisherPosition> clientPositions,
			string clientErrors,
			ref string serverReport)
		{
			try
			{
				try
				{
					IAsyncResult resAsync = null;
					PublishStrategyFinishedResult myResult = null;
					// Cleared before the call so that any failure path leaves an empty report
					// rather than the caller's old value.
					serverReport = string.Empty;
					resAsync = moProxy.Server.BeginPublishStrategyFinished(strategy, startDate, endDate, 
						clientOrders, clientPositions, clientErrors, null, null);
					if (!resAsync.CompletedSynchronously)
					{
						// This call gets five minutes instead of m_timeout.
						WaitForCompletion(resAsync, TimeSpan.FromMinutes(5));
					}
					myResult = (PublishStrategyFinishedResult)moProxy.Server.EndPublishStrategyFinished(resAsync);
					if (!myResult.Succeeded)
					{
						throw new ApplicationException(myResult.Exception.Message);
					}
					serverReport = myResult.Report;
					return (myResult.ErrorSeverity == PublishStrategyFinishedResult.enuErrorSeverity.enuNoErrors);
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, !(ex is FaultException));
					// Try reconnect
					if (!(ex is ApplicationException))
					{
						this.TryReconnect();
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
				return false;
			}
		}
 
		#endregion
 
		/// <summary>
		/// Uses the instance-wide limit from the constructor or Initialize.
		/// </summary>
		private void WaitForCompletion(IAsyncResult oResult)
		{
			WaitForCompletion(oResult, m_timeout);
		}
 
		/// <summary>
		/// Polls every 10 ms until the result completes, the limit passes, or moEventTerminate is
		/// set. With a 30-second limit it throws TimeoutException on the first check after 30 s
		/// have elapsed. Once the event is set (by StopKeepAliveThread), it returns at once without
		/// waiting until Connect creates a new event.
		/// </summary>
		private void WaitForCompletion(IAsyncResult oResult, TimeSpan timeout)
		{
			DateTime startTime = DateTime.Now;
			while (!oResult.IsCompleted)
			{
				if (DateTime.Now.Subtract(startTime) > timeout)
				{
					throw new TimeoutException("A timeout has occurred, please try action again later.");
				}
				// exit if was closed
				if (moEventTerminate.WaitOne(10, true)) { return; }
			}
		}
 
		/// <summary>
		/// Opens the channel on a separate thread so the caller's wait is bounded by m_timeout and
		/// can be cancelled by moEventTerminate. The thread's exception is rethrown here on the
		/// caller's thread.
		/// </summary>
		internal void ConnectInternal()
		{
			Thread th = null;
 
			//
			// disconnect if there's a connection
			//
			this.CloseProxy();
			// 
			// reset connection exception variable
			//
			m_connectException = null;
			//
			// Sync event to wait for connection
			//
			ManualResetEvent connectEvent = new ManualResetEvent(false);
			th = new Thread(new ParameterizedThreadStart(ConnectThread));
			th.Name = "Proxy Connection Thread";
			th.Start(connectEvent);
			//
			// Wait for connection to be established
			//
			try
			{
				this.WaitConnect(connectEvent, m_timeout);
				if (m_connectException != null)
				{
					throw m_connectException;
				}
				if (moProxy.State != CommunicationState.Opened)
				{
					throw new ApplicationException(modLocalize.TL("A connection could not be made to the Server (%1)", m_server));
				}
			}
			finally
			{
				// Runs even after a timeout: the connect thread gets 5 more seconds and is then
				// aborted, so no stray thread keeps assigning moProxy later.
				if (!th.Join(5000))
				{
					th.Abort();
				}
			}
 
 
			// Reset state variables
			mbChannelFaulted = false;
			mbChannelClosed = false;
 
			//
			// Register for events
			//
			moProxy.InnerDuplexChannel.Closed += new EventHandler(InnerDuplexChannel_Closed);
			moProxy.InnerDuplexChannel.Faulted += new EventHandler(InnerDuplexChannel_Faulted);
		}
 
		/// <summary>
		/// User and password are each passed through modCommGlobal.EncryptTripleDES, and the plain
		/// user name is passed as well. Success replaces the strategy and account lists and sets
		/// mbConnected. Server-side failure becomes an ApplicationException whose inner exception
		/// is the server's.
		/// </summary>
		private void LoginInternal()
		{
			IAsyncResult resAsync = null;
			LoginResult myResult = null;
			resAsync = moProxy.Server.BeginLogin(
				modCommGlobal.EncryptTripleDES(m_user), modCommGlobal.EncryptTripleDES(m_password), m_user,
				m_productName, m_productVersion, ProtocolInfo.CurrentVersion.ToString(),
				Environment.OSVersion.ToString(), m_currentActiveAccount, null, null);
 
			// Called even when the Begin call completed synchronously; the loop then exits on its
			// first check.
			this.WaitForCompletion(resAsync);
 
			myResult = moProxy.Server.EndLogin(resAsync);
			if (!myResult.Succeeded)
			{
				// Convert ServerException into an ApplicationException
				throw new ApplicationException(myResult.Exception.Message, myResult.Exception);
			}
 
			m_strategiesSubscribed = myResult.StrategiesSubscribed;
			m_strategiesOwned = myResult.StrategiesOwned;
			m_accounts = myResult.Accounts;
 
			// Successfully established a connection
			mbConnected = true;
		}
 
		/// <summary>
		/// Runs on the helper thread started by ConnectInternal. Any exception is stored in
		/// m_connectException for the waiting thread. The event is set in finally so that
		/// WaitConnect is always released, whether the connect succeeded or failed.
		/// </summary>
		private void ConnectThread(object data)
		{
			ManualResetEvent connectEvent = (ManualResetEvent)data;
			try
			{
				//
				// Connect to Gateway Admin Server
				//
				m_connectException = null;
				Stopwatch sw = new Stopwatch();
				sw.Start();
				ConnectGateway();
				sw.Stop();
				modOTError.Log("OmniVest: Connect and login to Gateway server took {0}", sw.Elapsed);
				sw.Reset();
				sw.Start();
				//
				// Connect to OmniVest
				//
				ConnectOmniVest();
				sw.Stop();
				modOTError.Log("OmniVest: Connect to OmniVest distribution server took {0}", sw.Elapsed);
			}
			catch (Exception ex)
			{
				m_connectException = ex;
				modOTError.Log("ConnectThread error: " + ex.Message);
			}
			finally
			{
				connectEvent.Set();
			}
		}
 
		/// <summary>
		/// Picks m_server in priority order: DebugMode, QAMode, the ForceServer entry in
		/// ServerRouting.ini, then the first server from the gateway. The gateway is still
		/// contacted when ForceServer is set, to get the customer number, but its failure is then
		/// ignored.
		/// </summary>
		private void ConnectGateway()
		{
			CGatewayConn.CLoginResult oResult = null;
 
			//
			// Gateway connection Objects
			//
			if (DebugMode)
			{
				m_server = "localhost:6001";
			}
			else if (QAMode)
			{
				m_server = QAServer;
			}
			else
			{
				// The default "" means no override; the empty-string checks below depend on this.
				m_server = CIni.LoadStringFromIni(modAppUtils.AppPath + @"/ServerRouting.ini", "OmniVest", "ForceServer", "");
 
				// Obtain OmniVest server name from the Gateway admin server
				CGatewayConn oGateway = new CGatewayConn();
				//
				// - client communicates with GatewayAdmin server.
				//   - 1st time GatewayAdmin server address is hard coded into the client.
				//   - then client can ask server.cfg for available GatewayAdmin servers
				//   - but there's only one OmniVest active server
				// - client saves that information to be used next time it tries to connect.
				//
				try
				{
					oGateway.Connect(modCommDataFeed.enuDataMode.enuOmniVestPublisher, m_user, m_password, m_timeout, ref oResult);
					try
					{
						if (oResult.Exception != null)
						{
							throw new ApplicationException(oResult.Exception.Message, oResult.Exception);
						}
						if (oResult.asOmniVestServers == null || oResult.asOmniVestServers.Length == 0)
						{
							throw new ApplicationException("OmniVest server is not available");
						}
						m_customerNumber = oResult.nCustomerNumber;
					}
					finally
					{
						oGateway.Disconnect();
					}
				}
				catch
				{
					// Gateway failure is fatal only when no ini override exists; with an override
					// the connect goes on using the forced server.
					if (m_server == string.Empty)
					{
						throw;
					}
				}
				finally
				{
					oGateway.Dispose();
				}
			}
			//
			// Use information from admin server if we are not debugging
			//
			if (m_server == string.Empty)
			{
				m_server = oResult.asOmniVestServers[0] + ":" + oResult.anOmniVestPorts[0].ToString();
			}
		}
 
		private void ConnectOmniVest()
		{
			InstanceContext oCallbackContext = null;
			modOTError.Log("Connecting to OmniVest server ({0})...", m_server);
			//
			// Site Server Objects
			//
			oCallbackContext = new InstanceContext(this);
			string endPointAddress = string.Format("net.tcp://{0}/OmniVestPublisher/tcp", m_server);
			// No endpoint configuration ships, so the binding is given here.
			moProxy = new OmniVestPublisherServerChannel(oCallbackContext, new NetTcpBinding(SecurityMode.None), new EndpointAddress(endPointAddress));
			string serverVersion;
			string minimumClientVersion;
			moProxy.Server.Connect(out serverVersion, out minimumClientVersion);
			if (new Version("11.3.36.0") < new Version(minimumClientVersion))
			{
				throw new ForcedUpgradeException(modLocalize.TL("You're currently running an outdated version (%1). Please upgrade to version %2.",
					"11.3.36.0", serverVersion));
			}
			modOTError.Log("Connect to {0} succeeded.", m_server);
		}
 
		#region Socket Connection Handling
 
		/// <summary>
		/// Shared cancel signal: set by StopKeepAliveThread, recreated by Connect and read by every
		/// wait loop.
		/// </summary>
		private ManualResetEvent moEventTerminate;
 
		/// <summary>
		/// Each pass waits up to 10 ms for the connect thread and 10 ms for termination, so checks
		/// come about every 20 ms. Breaking on termination is not an error here; ConnectInternal's
		/// state checks decide what happens next.
		/// </summary>
		private void WaitConnect(ManualResetEvent connectEvent, TimeSpan nTimeout)
		{
			//
			// connection event
			//
			DateTime dStartTime = DateTime.Now;
 
			while (true)
			{
				//
				// timeout is fired
				//
				if (DateTime.Now.Subtract(dStartTime) > nTimeout)
				{
					throw new TimeoutException(modLocalize.TL("Connect timeout."));
				}
 
				//
				// connected successfully
				//
				if (connectEvent.WaitOne(10, true))
				{
					break;
				}
 
				//
				// terminate event was fired
				//
				if (moEventTerminate.WaitOne(10, true))
				{
					break;
				}
			}
		}
 
		/// <summary>
		/// Runs on a WCF thread; the flag is only read by the keep-alive loop.
		/// </summary>
		public void InnerDuplexChannel_Faulted(object sender, EventArgs e)
		{
			try
			{
				mbChannelFaulted = true;
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		public void InnerDuplexChannel_Closed(object sender, EventArgs e)
		{
			try
			{
				mbChannelClosed = true;
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
 
		#endregion
 
		#region KeepAliveThread
 
		private Thread moKeepAliveThread = null;
		private ReaderWriterLockSlim moKeepAliveThreadLock;
 
		/// <summary>
		/// Thread that pings the server every KEEP_ALIVE_INTERVAL seconds
		/// to make sure the communication channel is open. In the event that
		/// the channle is closed, the client is disconnected from the services.
		/// and then it tries to reconnect.
		/// </summary>
		/// <param name="oState"></param>
		private void KeepAliveThread(object oState)
		{
			// Declared outside the loop, so a proxy state that matches none of the branches reuses
			// the previous pass's message.
			string strDisconnectMessage = null;
 
			//
			// loop through KEEP_ALIVE_INTERVAL until the thread is aborted or stopped
			//
			while (!m_closing)
			{
				try
				{
					//
					// exit if was closed
					//
					if (moEventTerminate.WaitOne(KEEP_ALIVE_INTERVAL, true))
					{
						break;
					}
 
					//
					// some faults are not properly detected, so we'll assume it's closed too
					//
					if (moProxy == null)
					{
						strDisconnectMessage = System.Windows.Forms.Application.ProductName + " communication channel not available.";
					}
					else if ((mbChannelFaulted) || (moProxy.State == CommunicationState.Faulted))
					{
						strDisconnectMessage = System.Windows.Forms.Application.ProductName + " communication channel faulted.";
					}
					else if ((mbChannelClosed) || (moProxy.State == CommunicationState.Closed))
					{
						strDisconnectMessage = System.Windows.Forms.Application.ProductName + " communication channel closed.";
					}
					else if (moProxy.State == CommunicationState.Opened)
					{
						//
						// make the communication call
						//
						try
						{
							// A successful ping skips straight back to the loop test, which also
							// rechecks m_closing.
							moProxy.Server.ImAlive();
							// if there's no exception everything is alright, restart loop
							continue;
						}
						catch (Exception ex)
						{
							strDisconnectMessage = ex.Message;
							modOTError.LogException(ex, false);
						}
					}
 
					//
					// handling for disconnect
					//
					if (string.IsNullOrEmpty(strDisconnectMessage))
					{
						strDisconnectMessage = modLocalize.TL("The connection to the server has been lost.");
					}
 
					//
					// fire disconnect if we were previously connected
					//
					if (mbConnected)
					{
						mbConnected = false;
						Disconnected(strDisconnectMessage, false);
					}
					modOTError.Log("Client disconnected - " + strDisconnectMessage);
 
					//
					// wait to try reconnection
					//
					if (moEventTerminate.WaitOne(RandomNumber(1, 10) * 1000, true)) { break; }
 
					//
					// Try to Reconnect
					//
					this.TryReconnect();
				}
				catch (ThreadAbortException)
				{
					modOTError.Log("KeepAliveThread aborted.");
				}
				catch (Exception ex)
				{
					modOTError.LogException(ex, false);
				}
			}
		}
 
		/// <summary>
		/// Sets the terminate event so the loop and any WaitForCompletion or WaitConnect exit. It
		/// then joins for 5 seconds and aborts the thread if it is still running. The write lock
		/// keeps this from overlapping with Connect's thread start.
		/// </summary>
		private void StopKeepAliveThread()
		{
			moKeepAliveThreadLock.EnterWriteLock();
			try
			{
				//
				// stop data service receive thread
				//
				if (moEventTerminate != null)
				{
					moEventTerminate.Set();
				}
				if (moKeepAliveThread != null)
				{
					if (!moKeepAliveThread.Join(5000)) // wait for a thread reset 
					{
						modOTError.Log("KeepAliveThread couldn't be terminated gracefully. Aborting it...");
						// send thread abortion signal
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
			// A new Random per call; the value only spreads out reconnect pauses.
			Random random = new Random();
			return random.Next(min, max);
		}
		#endregion
	}
}
