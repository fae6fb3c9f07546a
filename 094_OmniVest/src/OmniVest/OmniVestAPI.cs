/*
 * Connects to a trading server over a duplex WCF net.tcp channel, keeps that connection alive, and
 * wraps the server's operations as blocking calls. Connect runs gateway discovery, channel open
 * with a client-version check, and login on a worker thread with a time limit, then starts a
 * keep-alive thread that pings every five seconds and reconnects after a fault or close. Nearly
 * every public operation follows one pattern: begin the async call, poll until it completes or
 * times out, end it, turn an unsuccessful result into an exception, log it, and return null or
 * nothing instead of throwing. moProxy, moEventTerminate and the channel flags are shared between
 * the caller's thread, the connect worker, the keep-alive thread and WCF event threads. Initialize
 * must run before Connect, and Disconnect or Dispose stops the keep-alive thread.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Windows.Forms;
using System.Diagnostics;
using System.ServiceModel;
using System.Threading;
using TELDAREL;
using VelnoMex;
using ZenveLor;

namespace OmniVest
{
   /// <summary>
   /// Is the callback object the server calls into: ConnectOmniVest wraps this instance in an
   /// InstanceContext, so callbacks on the duplex channel are dispatched to it. It also owns the
   /// channel's lifetime and the keep-alive thread that restores the channel.
   /// </summary>
   public class OmniVestAPI : OmniVestServerCallback,IDisposable
   {
      /// <summary>
      /// Current channel to the server. It is null before the first connect and after CloseProxy or
      /// an abort, and ConnectOmniVest replaces it on every attempt. Code that dereferences it
      /// without a check throws NullReferenceException while it is null.
      /// </summary>
      private OmniVestServerChannel moProxy = null;
      /// <summary>
      /// Time limit for each blocking wait. It is also used for the binding's open, send and
      /// receive timeouts, and is multiplied by 2.2 for the overall connect wait.
      /// </summary>
      private TimeSpan m_timeout;
      private string m_productName;
      private string m_productVersion;
      /// <summary>
      /// Candidate server addresses ("host:port"). ConnectGateway rebuilds the list on every
      /// connect, and ConnectOmniVest tries the entries in order.
      /// </summary>
      private List<string> m_listServers;
      private string m_user;
      private string m_password;
      /// <summary>
      /// Set only when the gateway login runs and succeeds. In debug, QA or run-on-server routing
      /// it keeps its previous value.
      /// </summary>
      private int m_customerNumber;
      private string m_currentActiveAccount;
      private bool m_autoPriceUpdates;
      private bool m_connectingFromTPServerInstance;
      /// <summary>
      /// Address of the server that accepted the channel. It is cleared at the start of each
      /// ConnectOmniVest and stays empty if every server failed.
      /// </summary>
      private string m_connectedServer = string.Empty;
      private bool m_fillOrdersPositionsForAllAccounts;

      /// <summary>
      /// Replaced by each successful login, including logins done by a reconnect. Until the first
      /// login it is null.
      /// </summary>
      public List<StrategyInfo> m_strategiesSubscribed;
      public List<StrategyInfo> m_strategiesOwned;
      public List<AccountInfo> m_accounts;

      /// <summary>
      /// Set by the channel's Faulted event and read by the keep-alive loop. ConnectInternal clears
      /// it only after a new channel has opened.
      /// </summary>
      private bool mbChannelFaulted;
      /// <summary>
      /// Set by the channel's Closed event and cleared together with mbChannelFaulted after a
      /// successful connect.
      /// </summary>
      private bool mbChannelClosed;
      /// <summary>
      /// Guards the creation and teardown of the keep-alive thread, not the work that thread does.
      /// </summary>
      private System.Threading.Thread moKeepAliveThread;
      private System.Threading.ReaderWriterLockSlim moKeepAliveThreadLock;
      /// <summary>
      /// Wakes every polling loop (WaitForCompletion, WaitConnect and the keep-alive wait). Connect
      /// creates a new unsignalled instance and StopKeepAliveThread sets it. It stays set until the
      /// next Connect, so later waits return at once.
      /// </summary>
      private System.Threading.ManualResetEvent moEventTerminate;

      public OmniVestAPI()
      {
         try
         {
            // A default of 30 seconds, so waits have a limit even if Initialize is never called.
            m_timeout = TimeSpan.FromSeconds( 30 );
            // With NoRecursion, a thread holding the write lock cannot take it again. Connect
            // calls StopKeepAliveThread before taking the lock itself, so the two acquisitions
            // never nest.
            moKeepAliveThreadLock = new System.Threading.ReaderWriterLockSlim( System.Threading.LockRecursionPolicy.NoRecursion );
         }
         catch( Exception exception )
         {
            // Failures while constructing are only logged, so the object may exist with its lock
            // unset.
            modOTError.LogError( exception, exception.GetHashCode(), exception.Message, exception.StackTrace );
         }
      }

      /// <summary>
      /// Stores the credentials and session options that ConnectGateway, LoginInternal and
      /// BuildXMLSettings read later. The timeout is in seconds: 15 gives 15-second waits and a
      /// 33-second connect budget (15 × 2.2). Errors are logged and not thrown, so a failure
      /// part-way leaves some fields from the previous call.
      /// </summary>
      public void Initialize( string user, string password, string productName, string productVersion, int timeout, string currentActiveAccount, bool fillOrdersPositionsForAllAccounts, bool autoPriceUpdates, bool connectingFromTPServerInstance )
      {
         try
         {
            modGatewayMain.Initialize();
            m_user = user;
            m_password = password;
            m_productName = productName;
            m_productVersion = productVersion;
            m_timeout = System.TimeSpan.FromSeconds( timeout );
            m_currentActiveAccount = currentActiveAccount;
            m_autoPriceUpdates = autoPriceUpdates;
            m_connectingFromTPServerInstance = connectingFromTPServerInstance;
            m_fillOrdersPositionsForAllAccounts = fillOrdersPositionsForAllAccounts;

            // Creates the six delegates for the callback handlers. They are created on each
            // Initialize, so they exist before any callback can arrive on a channel opened by
            // Connect.
            m_delegateOrderPlaced = new OrderPlacedDelegate( HandleOrderPlaced );
            m_delegatePositionUpdated = new PositionUpdatedDelegate( HandlePositionUpdated );
            m_delegateDisconnected = new DisconnectedDelegate( HandleDisconnected );
            m_delegateConnected = new ConnectedDelegate( HandleConnected );
            m_delegateDataFieldsChanged = new DataFieldsChangedDelegate( HandleDataFieldsChanged );
            m_delegateAccountUpdated = new AccountUpdatedDelegate( HandleAccountUpdated );

            // Reading Handle forces the control's window handle to be created now, on the thread
            // that called Initialize. A control without a handle cannot be used with Invoke or
            // BeginInvoke.
            m_threadSync = new UserControl();
            IntPtr handle = m_threadSync.Handle;
         }
         catch( Exception exception )
         {
            modOTError.LogError( exception, exception.GetHashCode(), exception.Message, exception.StackTrace );
         }
      }

      /// <summary>
      /// Only drops the reference to the channel. The session with the server is ended in
      /// Disconnect or CloseProxy, not here.
      /// </summary>
      public void Dispose()
      {
         try
         {
            moProxy = null;
            // The thread must be stopped while moEventTerminate still exists, because
            // StopKeepAliveThread sets it to wake the thread. Clearing it first would make the
            // join wait the full 5 seconds and then abort the thread.
            this.StopKeepAliveThread();
            this.moEventTerminate = null;
         }
         catch( Exception exception )
         {
            modOTError.LogError( exception, exception.GetHashCode(), exception.Message, exception.StackTrace );
         }
      }

      /// <summary>
      /// Debug mode wins over QA mode in ConnectGateway. Either one skips the ini file and the
      /// gateway login and connects to a single fixed address.
      /// </summary>
      public bool DebugMode { get; set; }
      public bool QAMode { get; set; }
      public string QAServer { get; set; }

      /// <summary>
      /// Reflects mbConnected. LoginInternal sets it to true, and Disconnect, AbortConnection and
      /// the keep-alive loop set it to false.
      /// </summary>
      public bool Connected
      {
         get
         {
            return this.mbConnected;
         }
      }

      /// <summary>
      /// Has no null check: it throws NullReferenceException when no channel is open.
      /// </summary>
      public IOmniVestServer Server
      {
         get
         {
            return moProxy.Server;
         }
      }

      private int CustomerNumber
      {
         get
         {
            return m_customerNumber;
         }
      }

      /// <summary>
      /// Returns the list stored by the last login itself, not a copy, or null before any login.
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
         get
         {
            return this.m_lastConnectionActivityTime;
         }
      }

      /// <summary>
      /// Compares exact runtime types with GetType() ==, so subclasses do not match.
      /// EndpointNotFoundException is listed on its own because it derives from
      /// CommunicationException and would not match that entry. A FaultException&lt;T&gt; matches
      /// none of the FaultException checks. Errors from CNSException.IsNSError are also accepted.
      /// If the check itself throws, the error is logged and false is returned.
      /// </summary>
      public static bool IsCommunicationException( Exception exception )
      {
         try
         {
            // A ref argument must be definitely assigned before the call, so it starts at zero;
            // IsNSError fills it.
            enuNSError enuNSError = 0;
            return ( ( CNSException.IsNSError( exception, ref enuNSError ) ) ||
                     ( exception.GetType() == typeof( System.ServiceModel.FaultException ) ) ||
                     ( exception.GetType() == typeof( System.ServiceModel.CommunicationException ) ) ||
                     ( exception.GetType() == typeof( System.TimeoutException ) ) ||
                     ( exception.GetType() == typeof( System.ServiceModel.EndpointNotFoundException ) ) ||
                     ( exception.GetType() == typeof( System.Net.Sockets.SocketException ) ) ||
                     ( exception.GetType() == typeof( ForcedUpgradeException ) ) );
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return false;
         }
      }

      /// <summary>
      /// First accepts the specific NS error codes for an invalid user or password and for not
      /// being entitled. Otherwise it falls back to matching words in the message.
      /// </summary>
      public static bool IsBadCredentialsException( Exception exception )
      {
         try
         {
            enuNSError enuNSError = 0;
            string uPPER = exception.Message.ToUpper();
            if( ( CNSException.IsNSError( exception, ref enuNSError ) ) &&
                ( ( enuNSError == enuNSError.enuInvalidUserPassword ) ||
                  ( enuNSError == enuNSError.enuInvalidUserPassword ) ||
                  ( ( enuNSError == enuNSError.enuNotEntitled ) ||
                    ( enuNSError == enuNSError.enuNotEntitled ) ) ) )
               return true;

            // Substring match on the upper-cased message. "Invalid account number" matches on
            // ACCOUNT, and "ENTITL" covers both ENTITLED and ENTITLEMENT. Any message that merely
            // mentions "user" also counts. A null exception throws inside the try and ends in the
            // catch, which returns false.
            return ( ( uPPER.Contains( "USER" ) || ( uPPER.Contains( "PASSWORD" ) || uPPER.Contains( "ACCOUNT" ) ) ) || uPPER.Contains( "ENTITL" ) );
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return false;
         }
      }

      /// <summary>
      /// The keep-alive ping period, which is also the longest time before a fault flag is noticed.
      /// </summary>
      TimeSpan KEEP_ALIVE_INTERVAL = TimeSpan.FromSeconds( 5 );
      /// <summary>
      /// Written by the connect worker thread and read by ConnectInternal after the worker signals.
      /// It is reset before each attempt so an old error is not rethrown.
      /// </summary>
      Exception m_connectException = null;

      #region Public methods

      /// <summary>
      /// Set by Disconnect and cleared by Connect. It ends the keep-alive loop and makes
      /// TryReconnect stop between its steps.
      /// </summary>
      bool m_closing = false;
      /// <summary>
      /// Required order: clear the closing flag, stop any old keep-alive thread, replace the
      /// terminate event, connect, then start a new keep-alive thread. The new event must exist
      /// before ConnectInternal, because WaitConnect and WaitForCompletion poll it. Connect
      /// failures propagate to the caller, and in that case no keep-alive thread is started.
      /// </summary>
      public void Connect()
      {
         m_closing = false;
         // Stopping first prevents the old thread from reconnecting at the same time as this call.
         // It also wakes that thread through the old event before that event is closed.
         this.StopKeepAliveThread();
         if( moEventTerminate != null )
            moEventTerminate.Close();
         moEventTerminate = new System.Threading.ManualResetEvent( false );
         Stopwatch stopwatch = new Stopwatch();
         stopwatch.Start();

         ConnectInternal();

         stopwatch.Stop();
         modOTError.Log( "OmniVest: The entire connect and login process to {0} took {1}", m_connectedServer, stopwatch.Elapsed );

         // Start() with no argument passes null to KeepAliveThread's state parameter. The write
         // lock keeps StopKeepAliveThread from seeing a half-assigned thread field.
         moKeepAliveThreadLock.EnterWriteLock();
         try
         {
            moKeepAliveThread = new System.Threading.Thread( new System.Threading.ParameterizedThreadStart( KeepAliveThread ) );
            moKeepAliveThread.Start();
         }
         finally
         {
            moKeepAliveThreadLock.ExitWriteLock();
         }
      }

      /// <summary>
      /// Marks the object as closing, stops the keep-alive thread, and ends the session. If any
      /// step throws, the channel is aborted instead, and mbConnected is false in every case.
      /// </summary>
      public void Disconnect()
      {
         try
         {
            // Set before stopping the thread, so a reconnect already under way on that thread
            // gives up at its next m_closing check instead of reopening the channel.
            m_closing = true;
            StopKeepAliveThread();
            this.CloseProxy();
         }
         catch( Exception exception )
         {
            if( IsCommunicationException( exception ) )
            {
               modOTError.Log( "Disconnect failed (communication exception): " + exception.Message );
            }
            else
               modOTError.LogException( exception, false );

            // Abort tears the channel down locally, without a closing handshake, and is used after
            // an ordinary close has thrown.
            try
            {
               if( moProxy != null )
               {
                  moProxy.Abort();
                  moProxy = null;
               }
            }
            catch( Exception exception2 )
            {
               modOTError.Log( "Proxy abort failed: " + exception2.Message );
            }
         }
         mbConnected = false;
      }

      /// <summary>
      /// Unsubscribes the channel events before closing, so this deliberate close does not raise
      /// the Closed flag that the keep-alive loop reads. The unsubscription works with new delegate
      /// instances because delegate equality compares target and method. If unsubscribing throws,
      /// the outer catch only logs and moProxy stays set.
      /// </summary>
      private void CloseProxy()
      {
         if( moProxy == null )
            return;

         try
         {
            moProxy.InnerDuplexChannel.Closed -= new EventHandler( InnerDuplexChannel_Closed );
            moProxy.InnerDuplexChannel.Faulted -= new EventHandler( InnerDuplexChannel_Faulted );
            // The server's Disconnect is only sent on an Opened channel; on a faulted or closing
            // channel the call would fail.
            if( moProxy.State == System.ServiceModel.CommunicationState.Opened )
            {
               try
               {
                  moProxy.Server.Disconnect();
               }
               catch( Exception exception )
               {
                  modOTError.Log( "Disconnect call failed: " + exception.Message );
               }
            }

            // Close may throw on a faulted channel or on timeout; Abort then ends it without a
            // handshake. The finally block disposes the inner channel and clears moProxy whichever
            // path ran.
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
         catch( Exception exception2 )
         {
            modOTError.Log( "Close Proxy failed: " + exception2.Message );
         }
      }

      /// <summary>
      /// Runs on the keep-alive thread, while Disconnect can run on another thread, so m_closing is
      /// checked again after each slow step. If ConnectInternal throws, the error reaches the
      /// keep-alive loop's catch. The next pass then waits 5 s, finds no channel, waits 1–10 s and
      /// tries again, so retries come about every 6–15 s plus connect time. base.Connected() is
      /// only reached after a successful reconnect.
      /// </summary>
      private void TryReconnect()
      {
         if( m_closing )
            return;

         this.CloseProxy();

         if( m_closing )
            return;

         ConnectInternal();

         if( m_closing )
            return;

         base.Connected();
      }

      /// <summary>
      /// Ends the session without sending the server's Disconnect call. It picks Close for a
      /// channel that is not faulted and Abort for a faulted one, and falls back to Abort if that
      /// fails.
      /// </summary>
      private void AbortConnection()
      {
         try
         {
            StopKeepAliveThread();

            if( moProxy != null )
            {
               moProxy.InnerDuplexChannel.Closed -= new EventHandler( InnerDuplexChannel_Closed );
               moProxy.InnerDuplexChannel.Faulted -= new EventHandler( InnerDuplexChannel_Faulted );
               if( moProxy.State != System.ServiceModel.CommunicationState.Faulted )
               {
                  moProxy.Close();
               }
               else
                  moProxy.Abort();
               moProxy.InnerChannel.Dispose();
               moProxy = null;
            }
         }
         catch( Exception exception )
         {
            if( IsCommunicationException( exception ) )
            {
               modOTError.Log( "Abort failed (communication exception): " + exception.Message );
            }
            else
               modOTError.LogException( exception, false );

            if( moProxy != null )
            {
               moProxy.Abort();
               moProxy = null;
            }
         }
         mbConnected = false;
      }

      /// <summary>
      /// The shared pattern for service calls. Begin the operation, wait, End it, and turn
      /// Succeeded == false into an ApplicationException that carries only the server's message.
      /// The inner catch logs and rethrows; the outer catch logs again and returns null. Callers
      /// therefore get null for a timeout, a server failure or a missing channel
      /// (NullReferenceException) alike.
      /// </summary>
      public List<OrderInfo> GetOpenOrders()
      {
         try
         {
            try
            {
               System.IAsyncResult async = moProxy.Server.BeginGetOpenOrders( null, null );
               // WaitForCompletion also checks IsCompleted first, so this check only saves the
               // call.
               if( !async.CompletedSynchronously )
               {
                  // If the terminate event is set during the wait, WaitForCompletion returns
                  // before the operation finishes. The End call below then waits for the operation
                  // itself.
                  WaitForCompletion( async );
               }
               OpenOrdersResult iorResult = moProxy.Server.EndGetOpenOrders( async );
               if( !iorResult.Succeeded )
               {
                  throw new ApplicationException( iorResult.Exception.Message );
               }
               return iorResult.Orders;
            }
            catch( Exception exception )
            {
               // The flag is false only for FaultException, and "is" also matches its subclasses
               // such as FaultException<T>. This differs from the exact-type checks in
               // IsCommunicationException.
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      public List<PositionInfo> GetOpenPositions()
      {
         try
         {
            try
            {
               System.IAsyncResult async = moProxy.Server.BeginGetOpenPositions( null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               OpenPositionsResult iprResult = moProxy.Server.EndGetOpenPositions( async );
               if( !iprResult.Succeeded )
               {
                  throw new ApplicationException( iprResult.Exception.Message );
               }
               return iprResult.Positions;
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      /// <summary>
      /// Returns the whole result object on success and null on any failure.
      /// </summary>
      public SetClientOpenPositionsResult SetClientOpenPositions( List<string> positions )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               SetClientOpenPositionsResult iprResult = null;

               async = moProxy.Server.BeginSetClientOpenPositions( positions, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               iprResult = moProxy.Server.EndSetClientOpenPositions( async );
               if( !iprResult.Succeeded )
               {
                  throw new ApplicationException( iprResult.Exception.Message );
               }
               return iprResult;
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      /// <summary>
      /// Returns nothing, so a failed call is visible only in the log.
      /// </summary>
      public void AddSymbolsInterest( List<SymbolInfo> symbols )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               OmniVestResult iorResult = null;

               async = moProxy.Server.BeginAddSymbolsInterest( symbols, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               iorResult = moProxy.Server.EndAddSymbolsInterest( async );
               if( !iorResult.Succeeded )
               {
                  throw new ApplicationException( iorResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      public void RemoveSymbolsInterest( List<SymbolInfo> symbols )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               OmniVestResult iorResult = null;

               async = moProxy.Server.BeginRemoveSymbolsInterest( symbols, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               iorResult = moProxy.Server.EndRemoveSymbolsInterest( async );
               if( !iorResult.Succeeded )
               {
                  throw new ApplicationException( iorResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// The save operations return LoadAccountResult, and only its Succeeded flag and Exception
      /// are used here.
      /// </summary>
      public void SaveConnectionSettings( string connectionXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginSaveConnectionSettings( connectionXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndSaveConnectionSettings( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern as SaveConnectionSettings, with the settings XML passed unchanged to the
      /// server.
      /// </summary>
      public void SaveAccountVersion( string settingsXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginSaveAccountVersion( settingsXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndSaveAccountVersion( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same begin, wait and end pattern. A failure is logged and swallowed.
      /// </summary>
      public void SaveLastCloseUnmanaged( string settingsXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginSaveLastCloseUnmanaged( settingsXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndSaveLastCloseUnmanaged( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern; the caller cannot tell whether the report was stored.
      /// </summary>
      public void SaveLastReport( string settingsXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginSaveLastReport( settingsXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndSaveLastReport( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern, with the trade settings XML.
      /// </summary>
      public void SaveTradeSettings( string settingsXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginSaveTradeSettings( settingsXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndSaveTradeSettings( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern, with the preferences XML.
      /// </summary>
      public void SavePreferences( string settingsXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginSavePreferences( settingsXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndSavePreferences( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern, with the broker link XML.
      /// </summary>
      public void SaveBrokerLink( string brokerLinkXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginSaveBrokerLink( brokerLinkXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndSaveBrokerLink( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern, with the connection status XML.
      /// </summary>
      public void SaveConnectionStatus( string statusXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginSaveConnectionStatus( statusXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndSaveConnectionStatus( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern, with the trade status XML.
      /// </summary>
      public void SaveTradeStatus( string statusXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginSaveTradeStatus( statusXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndSaveTradeStatus( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Uses OmniVestResult instead of LoadAccountResult, but checks it the same way.
      /// </summary>
      public void SaveTradeHistory( string historyXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               OmniVestResult iorResult = null;

               async = moProxy.Server.BeginSaveTradeHistory( historyXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               iorResult = moProxy.Server.EndSaveTradeHistory( async );
               if( !iorResult.Succeeded )
               {
                  throw new ApplicationException( iorResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern as SaveTradeHistory.
      /// </summary>
      public void SaveClosedTrade( string closedTradeXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               OmniVestResult iorResult = null;

               async = moProxy.Server.BeginSaveClosedTrade( closedTradeXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               iorResult = moProxy.Server.EndSaveClosedTrade( async );
               if( !iorResult.Succeeded )
               {
                  throw new ApplicationException( iorResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern; passes the executed order's XML to the server.
      /// </summary>
      public void TrackExecutedOrder( string orderXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               OmniVestResult iorResult = null;

               async = moProxy.Server.BeginTrackExecutedOrder( orderXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               iorResult = moProxy.Server.EndTrackExecutedOrder( async );
               if( !iorResult.Succeeded )
               {
                  throw new ApplicationException( iorResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern, with the closed trade's XML.
      /// </summary>
      public void TrackClosedTrade( string closedTradeXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               OmniVestResult iorResult = null;

               async = moProxy.Server.BeginTrackClosedTrade( closedTradeXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               iorResult = moProxy.Server.EndTrackClosedTrade( async );
               if( !iorResult.Succeeded )
               {
                  throw new ApplicationException( iorResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Returns the server's result on success, or null after logging on any failure, including a
      /// result that is not Succeeded.
      /// </summary>
      public LoadAccountResult LoadTradeStatus( int nAccountID )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginLoadTradeStatus( nAccountID, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndLoadTradeStatus( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
               return ilaResult;
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      /// <summary>
      /// Same load pattern, keyed by account ID.
      /// </summary>
      public LoadAccountResult LoadTradeHistory( int nAccountID )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginLoadTradeHistory( nAccountID, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndLoadTradeHistory( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
               return ilaResult;
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      /// <summary>
      /// Same load pattern, keyed by account ID.
      /// </summary>
      public LoadAccountResult LoadClosedTrades( int nAccountID )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginLoadClosedTrades( nAccountID, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndLoadClosedTrades( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
               return ilaResult;
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      /// <summary>
      /// Keyed by a user ID string rather than an account number.
      /// </summary>
      public LoadAccountResult LoadConnectionSettings( string sUserID )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginLoadConnectionSettings( sUserID, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndLoadConnectionSettings( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
               return ilaResult;
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      /// <summary>
      /// Same load pattern, keyed by account ID.
      /// </summary>
      public LoadAccountResult LoadBrokerLink( int nAccountID )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginLoadBrokerLink( nAccountID, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndLoadBrokerLink( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
               return ilaResult;
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      /// <summary>
      /// Same load pattern, keyed by account ID.
      /// </summary>
      public LoadAccountResult LoadTradeSettings( int nAccountID )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginLoadTradeSettings( nAccountID, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndLoadTradeSettings( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
               return ilaResult;
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      /// <summary>
      /// Same load pattern, keyed by account ID.
      /// </summary>
      public LoadAccountResult LoadPreferences( int nAccountID )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               LoadAccountResult ilaResult = null;

               async = moProxy.Server.BeginLoadPreferences( nAccountID, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               ilaResult = moProxy.Server.EndLoadPreferences( async );
               if( !ilaResult.Succeeded )
               {
                  throw new ApplicationException( ilaResult.Exception.Message );
               }
               return ilaResult;
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      /// <summary>
      /// Same pattern as the save operations, sending the XML that identifies the history to
      /// delete.
      /// </summary>
      public void DeleteTradeHistory( string tradeHistoryXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               OmniVestResult iorResult = null;

               async = moProxy.Server.BeginDeleteTradeHistory( tradeHistoryXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               iorResult = moProxy.Server.EndDeleteTradeHistory( async );
               if( !iorResult.Succeeded )
               {
                  throw new ApplicationException( iorResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Same pattern, with the closed trade's XML.
      /// </summary>
      public void DeleteClosedTrade( string closedTradeXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               OmniVestResult iorResult = null;

               async = moProxy.Server.BeginDeleteClosedTrade( closedTradeXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               iorResult = moProxy.Server.EndDeleteClosedTrade( async );
               if( !iorResult.Succeeded )
               {
                  throw new ApplicationException( iorResult.Exception.Message );
               }
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
      }

      /// <summary>
      /// Returns the result object on success and null on failure.
      /// </summary>
      public UpdateBrokerInfoResult UpdateBrokerInfo( string brokerInfoXml )
      {
         try
         {
            try
            {
               IAsyncResult async = null;
               UpdateBrokerInfoResult iubiResult = null;

               async = moProxy.Server.BeginUpdateBrokerInfo( brokerInfoXml, null, null );
               if( !async.CompletedSynchronously )
               {
                  WaitForCompletion( async );
               }
               iubiResult = moProxy.Server.EndUpdateBrokerInfo( async );
               if( !iubiResult.Succeeded )
               {
                  throw new ApplicationException( iubiResult.Exception.Message );
               }
               return iubiResult;
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
            return null;
         }
      }

      /// <summary>
      /// A direct synchronous call without WaitForCompletion. It is bounded only by the binding's
      /// send timeout, and the terminate event does not interrupt it.
      /// </summary>
      public decimal[] GetLastPrice( SymbolInfo[] symbols )
      {
         try
         {
            try
            {
               return moProxy.Server.GetLastPrice( symbols );
            }
            catch( Exception exception )
            {
               modOTError.LogException( exception, !( exception is System.ServiceModel.FaultException ) );
               throw;
            }
         }
         catch( Exception exception2 )
         {
            modOTError.LogError( exception2, exception2.GetHashCode(), exception2.Message, exception2.StackTrace );
         }
         // Reached only through the outer catch, so null always means the call failed.
         return null;
      }

      #endregion

      #region Connection-level methods

      /// <summary>
      /// Uses the configured per-call timeout.
      /// </summary>
      private void WaitForCompletion( System.IAsyncResult oResult )
      {
         WaitForCompletion( oResult, m_timeout );
      }

      /// <summary>
      /// Polls IsCompleted, waiting 10 ms on the terminate event between checks. With a 30-second
      /// timeout it throws TimeoutException on the first check made after 30 seconds have passed.
      /// It returns early, without completion, if the terminate event is set. moEventTerminate must
      /// exist before this runs, which Connect ensures.
      /// </summary>
      private void WaitForCompletion( System.IAsyncResult oResult, TimeSpan timeout )
      {
         DateTime a = DateTime.Now;
         while( !oResult.IsCompleted )
         {
            // The timeout is checked before the wait, so an operation that completes at the last
            // moment is still seen by the while condition on the next pass.
            if( DateTime.Now.Subtract( a ) > timeout )
            {               
               throw new TimeoutException( "A timeout has occurred, please try action again later." );
            }
            if( this.moEventTerminate.WaitOne( 10, true ) )
            {
               return;
            }
         }
      }

      /// <summary>
      /// Runs the gateway, channel and login stages on a separate thread and waits for it with a
      /// limit of 2.2 × m_timeout; with 30 s that is 66 s. A stored worker error is rethrown, and a
      /// channel that is not open is reported as an ApplicationException. Channel event handlers
      /// are attached only after success, so a failed attempt leaves none attached.
      /// </summary>
      internal void ConnectInternal()
      {
         Thread connectThread = null;
         // Closes and clears any previous channel first, so its events and state cannot affect
         // this attempt.
         CloseProxy();
         m_connectException = null;
         System.Threading.ManualResetEvent connectEvent = new System.Threading.ManualResetEvent( false );
         connectThread = new Thread( new ParameterizedThreadStart( this.ConnectThread ) );
         connectThread.Name = "OmniVest Connection Thread";
         connectThread.Start( connectEvent );
         try
         {
            // WaitConnect can also return because the terminate event was set, before the worker
            // finished. The checks below then see whatever state the worker had reached by then.
            WaitConnect( connectEvent, m_timeout.TotalSeconds * 2.2 );
            if( m_connectException != null )
            {
               throw m_connectException;
            }
            if( moProxy.State != System.ServiceModel.CommunicationState.Opened )
            {
               throw new ApplicationException( modLocalize.TL( "A connection could not be made to the OmniVest server." ) );
            }
         }
         finally
         {
            // Gives the worker 5 seconds to finish after the wait ends, then aborts it.
            if( !connectThread.Join( 5000 ) )
            {
               connectThread.Abort();
            }
         }
         // The flags are cleared only now, because the previous channel's handlers were removed in
         // CloseProxy and its events can no longer set them.
         mbChannelFaulted = false;
         mbChannelClosed = false;
         moProxy.InnerDuplexChannel.Closed += new EventHandler( InnerDuplexChannel_Closed );
         moProxy.InnerDuplexChannel.Faulted += new EventHandler( InnerDuplexChannel_Faulted );
      }

      /// <summary>
      /// Runs on the connect worker thread after ConnectOmniVest has opened moProxy. The user name
      /// and password are passed through modCommGlobal.EncryptTripleDES, and the user name is also
      /// passed as is. The product, protocol and OS versions and the settings XML go with them. On
      /// success it stores the strategy and account lists and marks the object connected.
      /// </summary>
      private void LoginInternal()
      {
         IAsyncResult ar = null;
         LoginResult lrResult = null;

         ar = moProxy.Server.BeginLogin( modCommGlobal.EncryptTripleDES( m_user ),
                                         modCommGlobal.EncryptTripleDES( m_password ),
                                         m_user,
                                         m_productName,
                                         m_productVersion,
                                         ProtocolInfo.CurrentVersion.ToString(),
                                         System.Environment.OSVersion.ToString(),
                                         BuildXMLSettings(),
                                         null, null );
         WaitForCompletion( ar );
         lrResult = moProxy.Server.EndLogin( ar );

         // The server's exception is kept both as the message and as the inner exception.
         if( !lrResult.Succeeded )
         {
            throw new ApplicationException( lrResult.Exception.Message, lrResult.Exception );
         }
         m_strategiesSubscribed = lrResult.StrategiesSubscribed;
         m_strategiesOwned = lrResult.StrategiesOwned;
         m_accounts = lrResult.Accounts;
         mbConnected = true;
      }

      /// <summary>
      /// Runs ConnectGateway, ConnectOmniVest and LoginInternal in that order. Each stage needs the
      /// previous one: the server list, then an open channel. Any exception is stored for
      /// ConnectInternal instead of escaping the thread. The event is set in finally so the waiting
      /// thread wakes on success and on failure.
      /// </summary>
      private void ConnectThread( object data )
      {
         System.Threading.ManualResetEvent connectEvent = (System.Threading.ManualResetEvent)data;
         try
         {
            m_connectException = null;

            Stopwatch stopwatch = new Stopwatch();
            stopwatch.Start();

            ConnectGateway();

            stopwatch.Stop();
            modOTError.Log( "OmniVest: Connect and login to Gateway server took {0}", stopwatch.Elapsed );
            stopwatch.Reset();
            stopwatch.Start();

            ConnectOmniVest();

            stopwatch.Stop();
            modOTError.Log( "OmniVest: Connect to OmniVest distribution server took {0}", stopwatch.Elapsed );
            stopwatch.Reset();
            stopwatch.Start();

            LoginInternal();

            stopwatch.Stop();
            modOTError.Log( "OmniVest: Login to OmniVest distribution server took {0}", stopwatch.Elapsed );
         }
         catch( Exception exception )
         {
            m_connectException = exception;
            modOTError.Log( "ConnectThread error: " + exception.Message );
         }
         finally
         {
            connectEvent.Set();
         }
      }

      /// <summary>
      /// Builds m_listServers. Debug mode uses localhost:443 and QA mode uses QAServer. Otherwise
      /// the ini file may force a server or list candidates to pick from, and unless RunOnServer is
      /// set, a gateway login supplies the customer number and, if no server was chosen, the full
      /// server list. When a server was forced or picked, the gateway's list is not used.
      /// </summary>
      private void ConnectGateway()
      {
         CGatewayConn.CLoginResult li = null;
         bool runTPOnServerRouting = false;

         m_listServers = new List<string>();
         if( DebugMode )
         {
            m_listServers.Add( "localhost:443" );
         }
         else if( QAMode == true )
         {
            m_listServers.Add( QAServer );
         }
         else
         {
            string ForceServer = VelnoMex.CIni.LoadStringFromIni( VelnoMex.modAppUtils.AppPath + "/ServerRouting.ini", "OmniVest", "ForceServer", "" );
            runTPOnServerRouting = VelnoMex.CIni.LoadStringBooleanFromIni( VelnoMex.modAppUtils.AppPath + "/ServerRouting.ini", "OmniVest", "RunOnServer", false );

            if( ForceServer == "" )
            {
               // Picks one candidate at random with inclusive bounds: for 3 entries,
               // RandomNumber(0, 2) yields an index from 0 to 2.
               string[] tpServers = CGatewayConn.GetStringList( VelnoMex.modAppUtils.AppPath + "/ServerRouting.ini", "OmniVest", "TPSrv" );
               if( tpServers != null && tpServers.Length > 0 )
               {
                  int randNumber = RandomNumber( 0, tpServers.Length - 1 );
                  ForceServer = tpServers[randNumber];
               }
            }

            if( ForceServer != "" )
            {
               m_listServers.Add( ForceServer );
            }

            if( !runTPOnServerRouting )
            {
               CGatewayConn conn = new CGatewayConn();
               try
               {
                  try
                  {
                     // Fills li with the gateway's login result, which is read here and again
                     // below when the server list is built.
                     conn.Connect( modCommDataFeed.enuDataMode.gdmDeltas, m_user, m_password, m_timeout, ref li );
                     try
                     {
                        if( li.Exception != null )
                        {
                           throw new ApplicationException( li.Exception.Message, li.Exception );
                        }
                        if( ( li.asOmniVestServers == null ) || ( li.asOmniVestServers.Length == 0 ) )
                        {
                           throw new ApplicationException( "OmniVest server is not available" );
                        }
                        m_customerNumber = li.nCustomerNumber;
                     }
                     finally
                     {
                        // Runs in finally, so the gateway session is closed even when the checks
                        // above throw.
                        conn.Disconnect();
                     }
                  }
                  catch
                  {
                     // A gateway failure is fatal only when no server is already chosen; otherwise
                     // it is swallowed and the customer number is not updated.
                     if( m_listServers.Count == 0 )
                     {
                        throw;
                     }
                  }
               }
               finally
               {
                  conn.Dispose();
               }
            }
         }

         if( m_listServers.Count == 0 )
         {
            // With run-on-server routing there is no gateway result to fall back on.
            if( runTPOnServerRouting )
               throw new Exception( "TradeProcessor server not available." );

            // Relies on asOmniVestServers and anOmniVestPorts being aligned by index: entry i
            // pairs server i with port i.
            for( int i = 0; i < li.asOmniVestServers.Length; i++ )
            {
               m_listServers.Add( li.asOmniVestServers[i] + ":" + modDBUtils.NumericToUS( li.anOmniVestPorts[i] ) );
            }
         }
      }

      /// <summary>
      /// Tries each candidate in order and stops at the first that opens and passes the version
      /// check. A failed candidate has its channel and instance context closed before the next is
      /// tried. Only the last candidate's error reaches the caller.
      /// </summary>
      private void ConnectOmniVest()
      {
         InstanceContext ic = null;
         string strServer;
         m_connectedServer = string.Empty;

         for( int j = 0; j < m_listServers.Count; j++ )
         {
            strServer = m_listServers[j];
            try
            {
               modOTError.Log( "Connecting to OmniVest server ({0})...", strServer );
               {
                  // Passing this object makes it the target of the server's callbacks on the
                  // duplex channel.
                  ic = new InstanceContext( this );

                  string strServerAddress;

                  strServerAddress = string.Format( "net.tcp://{0}/OmniVest/tcp", strServer );

                  // No endpoint configuration ships, so the binding is given here, with the
                  // timeout for open, receive and send.
                  moProxy = new OmniVestServerChannel( ic, new NetTcpBinding( SecurityMode.None ) { OpenTimeout = m_timeout, ReceiveTimeout = m_timeout, SendTimeout = m_timeout }, new EndpointAddress( strServerAddress ) );

                  string sServerVersion, sServerMinVersion;
                  moProxy.Server.Connect( out sServerVersion, out sServerMinVersion );
                  Version client = new Version( "11.3.36.0" );
                  // A malformed or null minimum version makes the Version constructor throw, and
                  // that also counts as a failed connect.
                  Version server = new Version( sServerMinVersion );
                  if( client < server )
                  {                  
                     throw new ForcedUpgradeException( modLocalize.TL( "You're currently running an outdated version (%1). Please upgrade to version %2.", client.ToString(), sServerVersion ) );
                  }
                  modOTError.Log( "Connect to {0} succeeded.", strServer );
                  m_connectedServer = strServer;
               }
            }
            catch( Exception exception )
            {
               modOTError.Log( "Connect to {0} failed: {1}", strServer, exception.Message );
               try
               {
                  // Errors while cleaning up are ignored, so the next candidate can still be
                  // tried.
                  if( moProxy != null )
                  {
                     moProxy.Close();
                     moProxy = null;
                  }
                  if( ic != null )
                  {
                     ic.Close();
                     ic = null;
                  }
               }
               catch
               {
               }
               // Rethrows only for the last candidate; earlier failures just move to the next
               // address.
               if( j == m_listServers.Count - 1 )
               {
                  throw;
               }
               continue;
            }
            break;
         }
      }

      /// <summary>
      /// Each pass checks the time limit, waits 10 ms for the connect event, then waits 10 ms on
      /// the terminate event, so passes take about 20 ms. It returns normally when the worker
      /// signals. It also returns without an error when the terminate event is set, which exits the
      /// loop.
      /// </summary>
      private void WaitConnect( System.Threading.ManualResetEvent connectEvent, double timeoutSeconds )
      {
         DateTime dt;

         dt = default(System.DateTime);
         dt = DateTime.Now;
         do
         {
            if( DateTime.Now.Subtract( dt ).TotalSeconds > timeoutSeconds )
            {
               throw new TimeoutException( modLocalize.TL( "Connect timeout." ) );
            }

            if( connectEvent.WaitOne( 10, true ) )
            {
               return;
            }
         }
         while( !this.moEventTerminate.WaitOne( 10, true ) );
      }

      #endregion

      #region Duplex connection channel event handling

      /// <summary>
      /// Runs on a WCF thread and only sets a flag; the keep-alive loop acts on it within one
      /// 5-second interval.
      /// </summary>
      public void InnerDuplexChannel_Faulted( object sender, EventArgs e )
      {
         try
         {
            mbChannelFaulted = true;
         }
         catch( Exception exception )
         {
            modOTError.LogError( exception, exception.GetHashCode(), exception.Message, exception.StackTrace );
         }
      }

      /// <summary>
      /// Same as the Faulted handler: it records the close for the keep-alive loop to act on.
      /// </summary>
      public void InnerDuplexChannel_Closed( object sender, EventArgs e )
      {
         try
         {
            mbChannelClosed = true;
         }
         catch( Exception exception )
         {
            modOTError.LogError( exception, exception.GetHashCode(), exception.Message, exception.StackTrace );
         }
      }

      #endregion

      #region States and connection maintenance thread

      /// <summary>
      /// Every 5 seconds it checks the channel. It pings the server if the channel is open and
      /// healthy; otherwise it records a reason, reports the loss once, waits a random 1–10 seconds
      /// and reconnects. The loop ends when m_closing is set or the terminate event fires during
      /// either wait.
      /// </summary>
      private void KeepAliveThread( object oState )
      {
         string sReason = null;
         DateTime realTimeStart = System.DateTime.Now;

         while( !m_closing )
         {
            try
            {
               // Returns true when the terminate event is set, which is how StopKeepAliveThread
               // ends the loop.
               if( this.moEventTerminate.WaitOne( this.KEEP_ALIVE_INTERVAL, true ) )
               {
                  break;
               }
               if( this.moProxy == null )
               {
                  sReason = Application.ProductName + " communication channel not available.";
               }
               else if( this.mbChannelFaulted || ( moProxy.State == System.ServiceModel.CommunicationState.Faulted ) )
               {
                  sReason = Application.ProductName + " communication channel faulted.";
               }
               else if( this.mbChannelClosed || ( moProxy.State == CommunicationState.Closed ) )
               {
                  sReason = Application.ProductName + " communication channel closed.";
               }
               else if( moProxy.State == System.ServiceModel.CommunicationState.Opened )
               {
                  realTimeStart = System.DateTime.Now;

                  try
                  {
                     // A successful ping skips the loss handling and goes straight to the next
                     // interval.
                     moProxy.Server.ImAlive();
                     continue;
                  }
                  catch( Exception exception )
                  {
                     sReason = exception.Message;
                     modOTError.LogException( exception, false );
                  }
               }

               // Used when no reason has been set, for example when the channel is in a state
               // other than Opened, Faulted or Closed.
               if( string.IsNullOrEmpty( sReason ) )
               {
                  sReason = modLocalize.TL( "The connection to the server has been lost." );
               }

               // Raising Disconnected only while mbConnected is true reports each loss once.
               // Failed retries find it false and stay silent until a successful login sets it
               // again.
               if( this.mbConnected )
               {
                  this.mbConnected = false;
                  this.Disconnected( sReason, false );
               }
               modOTError.Log( "Client disconnected - " + sReason );
               // The delay is RandomNumber(1, 10) whole seconds; for example, 4 gives 4000 ms.
               // Setting the terminate event during it ends the thread without reconnecting.
               if( this.moEventTerminate.WaitOne( RandomNumber( 1, 10 ) * 1000, true ) )
               {
                  break;
               }
               TryReconnect();
            }
            catch( System.Threading.ThreadAbortException )
            {
               modOTError.Log( "KeepAliveThread aborted." );
            }
            catch( Exception exception2 )
            {
               modOTError.LogException( exception2, false );
            }
         }
      }

      /// <summary>
      /// Under the write lock, it sets the terminate event to wake the thread, gives it 5 seconds
      /// to exit, aborts it otherwise, and clears the field. The event stays set afterwards until
      /// Connect creates a new one.
      /// </summary>
      private void StopKeepAliveThread()
      {
         this.moKeepAliveThreadLock.EnterWriteLock();
         try
         {
            if( moEventTerminate != null )
            {
               moEventTerminate.Set();
            }

            if( this.moKeepAliveThread != null )
            {
               if( !this.moKeepAliveThread.Join( 5000 ) )
               {
                  modOTError.Log( "KeepAliveThread couldn't be terminated gracefully. Aborting it..." );
                  this.moKeepAliveThread.Abort();
                  modOTError.Log( "KeepAliveThread aborted." );
               }
               this.moKeepAliveThread = null;
            }
         }
         finally
         {
            this.moKeepAliveThreadLock.ExitWriteLock();
         }
      }

      /// <summary>
      /// Random.Next excludes its upper bound, hence max + 1: RandomNumber(1, 10) returns 1 to 10.
      /// The seed is the current millisecond, a value from 0 to 999.
      /// </summary>
      private int RandomNumber( int min, int max )
      {
         Random random = new Random( DateTime.UtcNow.Millisecond );
         return random.Next( min, max + 1 );
      }

      #endregion

      /// <summary>
      /// Produces one empty Settings element with five attributes and no XML declaration. For
      /// example: &lt;Settings Account="A1" FillAllAccounts="no" AutoPriceUpdates="yes" Timeout="…"
      /// ConnectingFromTPServerInstance="no" /&gt;. Flags are written as yes/no, and the timeout as
      /// whole seconds, truncated.
      /// </summary>
      private string BuildXMLSettings()
      {
         using( MemoryStream memory = new MemoryStream() )
         using( XmlTextWriter xml = new XmlTextWriter( memory, System.Text.Encoding.UTF8 ) )
         {
            xml.WriteStartElement( "Settings" );

            xml.WriteAttributeString( "Account", m_currentActiveAccount );
            xml.WriteAttributeString( "FillAllAccounts", m_fillOrdersPositionsForAllAccounts ? "yes" : "no" );
            xml.WriteAttributeString( "AutoPriceUpdates", m_autoPriceUpdates ? "yes" : "no" );
            xml.WriteAttributeString( "Timeout", modDBUtils.NumericToUS( (int)m_timeout.TotalSeconds ) );
            xml.WriteAttributeString( "ConnectingFromTPServerInstance", m_connectingFromTPServerInstance ? "yes" : "no" );

            xml.WriteEndElement();
            // Flush pushes the writer's buffered text into the stream before it is read back.
            xml.Flush();
            using( StreamReader reader = new StreamReader( memory ) )
            {
               // Rewinds to the start, because the position is at the end after writing. The
               // reader drops the UTF-8 byte order mark on its own.
               memory.Seek( 0, System.IO.SeekOrigin.Begin );
               return reader.ReadToEnd();
            }
         }
      }
   }
}
