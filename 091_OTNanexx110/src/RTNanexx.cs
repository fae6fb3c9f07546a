/*
 * Adapts one streaming server and one history server to the IOTRealTimeV2 interface, tracking
 * client symbols, server-side interest and queued history requests. CommonConstruct builds the
 * shared dictionaries, locks and events, and leaves the object marked terminated until Initialize
 * runs. Initialize calls Terminate first, then InitializeInternal starts the interest and tracing
 * timers and the data-requests thread, downloads server settings and connects the two servers.
 * OpenSymbol and OpenContinuousContractSymbol register symbols under mlistSymbolsLock and then
 * queue interest outside it; CloseSymbol reverses this. SymbolExists and AddSymbol, called with
 * bSync false, expect the caller to already hold that lock for writing.
 */
using System;
using System.IO;
using System.Threading;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Net.NetworkInformation;
using Microsoft.Win32;

using ZenveLor;
using VTVendorUtils110;
using VelnoMex;

using NanexxTypes;

[Guid("F0AB67C2-FCF4-450E-98F3-C5485780CEF0"),
ProgId("VTNaneXX50.RTNanexx")]
public partial class RTNanexx : IOTRealTimeV2
{
	/// <summary>
	/// Uses the supplied trade period manager; CommonConstruct reads its time zones, so it is
	/// assigned first. Exceptions are logged rather than rethrown, so a failed construction still
	/// returns an object whose remaining fields are unset.
	/// </summary>
	public RTNanexx(ITradePeriodMgr oTradePeriodMgr)
	{
		try
		{
			moTradePeriodMgr = oTradePeriodMgr;
			CommonConstruct();
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}
	
	/// <summary>
	/// Same as the other constructor, but takes the global trade period manager from
	/// modUtilityMain.
	/// </summary>
	public RTNanexx()
	{
		try
		{
			moTradePeriodMgr = modUtilityMain.goTradePeriodMgr;
			CommonConstruct();
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}
	
	private void CommonConstruct()
	{
		// The web INI path is built from the application folder, while the private NANEXX.INI path
		// below comes from the folder of the executing assembly, which can be a different folder.
		msWebIniFile = modAppUtils.AppPath + @"\Database\VTWeb.INI";
		msAPIPath = GetAPIPath();
		
		msPrivateIniFile = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + @"\NANEXX.INI";
		
		// Pending history requests are keyed by request id in a sorted dictionary, so iteration
		// follows ascending id order.
		mlistDataRequests = new SortedDictionary<int, DataRequest>();
		mlistDataRequestsLock = new CNSLock("", "DataRequestsLock", 10000);
		
		// The four symbol maps start with a capacity of 300 and are all guarded by
		// mlistSymbolsLock.
		mlistSymbolsByHandle = new Dictionary<int, Symbol>(300);
		mlistHandlesBySymbolKey = new Dictionary<string, int>(300);
		mlistServerSymbolsByServerSymbol = new Dictionary<string, ServerSymbol>(300);
		mlistServerSymbolsByServerId = new Dictionary<int, ServerSymbol>(300);
		mlistSymbolsLock = new CNSLock("", "SymbolsLock", 10000);
		
		mLockStreamCallback = new CNSLock("", "StreamCallbackLock", 10000);
		mLockHistoryCallback = new CNSLock("", "HistoryCallbackLock", 10000);
		mLockConnectFlags = new CNSLock("", "ConnectFlagsLock", 10000);
		mLockReconnect = new CNSLock("", "ReconnectLock", 10000);
		mLockTerminate = new CNSLock("", "TerminateLock", 10000);
		mLockHistoryConnect = new CNSLock("", "HistoryConnectLock", 10000);
		mLockStreamConnect = new CNSLock("", "StreamConnectLock", 10000);
		mLockClient = new CNSLock("", "ClientLock", 10000);
		
		meventStreamDisconnected = new ManualResetEvent(false);
		meventHistoryDisconnected = new ManualResetEvent(false);
		meventInterestSet = new ManualResetEvent(false);
		meventInterestDeleted = new ManualResetEvent(false);
		
		mbFilterAfterEndDate = false;
		// Overrides the false field initializer, so by default bars before the start date are
		// filtered and bars after the end date are not.
		mbFilterBeforeStartDate = true;
		
		// Rebuilds the current time from its parts with DateTimeKind.Unspecified, which drops
		// milliseconds and the Kind. For example, 10:15:30.789 local becomes 10:15:30.000
		// unspecified.
		mdServerDate = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second, DateTimeKind.Unspecified);
		mdLastMinuteTickReceived = DateTime.MinValue;
		
		mbInitializing = false;
		mbTerminating = false;
		// Starting as terminated makes the first Terminate, called at the top of Initialize,
		// return at once instead of joining a data-requests thread that does not exist yet.
		mbTerminated = true;
		
		m_dataRequestTimeout = 60;

		// Server times are handled in the Eastern zone and local times in the system zone, both
		// taken from the trade period manager's zone table.
		moServerTimeZone = moTradePeriodMgr.TimeZoneMgr[enuNSTimeZone.enuTZEastern];
		moLocalTimeZone = moTradePeriodMgr.TimeZoneMgr[enuNSTimeZone.enuTZSystem];
	}

	const string DATA_MANAGER_PROCESS = "NeXXStreamSlave";
	
	const int WM_COMMAND = 0x0111;
	const int OMNIDATA_MANAGER_SHUTDOWN_MENU_ID = 32774;
	[DllImport("User32.DLL", EntryPoint = "SendMessage")]
	static extern IntPtr SendMessage(IntPtr hWnd, uint Msg, Int32 wParam, Int32 lParam);

	/// <summary>
	/// The single registered client; it is replaced by Advise and cleared by Unadvise, both under
	/// mLockClient.
	/// </summary>
	IOTRealTimeClient moClient;
	CNSLock mLockClient;

	string msUser;
	string msPassword;
	
	int mnTimeout;

	private string msAPIPath;
	private string msWebIniFile;
	private string msPrivateIniFile;
	private StringDictionary mSettings = null;
	private DateTime mdServerSettingsLastRead = DateTime.MinValue;
	private StreamServerSettings mStreamSettings = null;
	private HistoryServerSettings mHistorySettings = null;

	private bool mbHistoryOnlyMode = false;
	private bool mbUseTradeSessions = false;
	private bool mbUseNumBarsRequested = false;
	private bool mbFilterBeforeStartDate = false;
	private bool mbFilterAfterEndDate = false;
	private bool mbUseRequestEndDate = false;

	/// <summary>
	/// Stored in milliseconds. The SetInterestTimeout setter takes seconds and multiplies by 1000.
	/// </summary>
	int mnSetInterestTimeout = 20000;
	int m_dataRequestTimeout;

	private string msStreamAPIVersion = "N/A";
	private string msConnectedToStreamServer = "N/A";
	private enuErrorCode mnStreamLastError = enuErrorCode.enuSuccess;

	private string msHistoryAPIVersion = "N/A";
	private string msConnectedToHistoryServer = "N/A";
	private enuErrorCode mnHistoryLastError = enuErrorCode.enuSuccess;
	private bool mbStreamServerConnected = false;
	private bool mbStreamServerConnectFailed = false;
	private bool mbStreamProgrammaticDisconnect = false;
	/// <summary>
	/// Manual-reset events stay signalled until reset, so every waiter is released by one Set.
	/// </summary>
	ManualResetEvent meventStreamDisconnected;

	private bool mbHistoryServerConnected = false;
	private bool mbHistoryServerConnectFailed = false;
	private bool mbHistoryProgrammaticDisconnect = false;
	ManualResetEvent meventHistoryDisconnected;

	private bool mbConnected;
	private bool mbNonRecoverableError;
	private CNSLock mLockConnectFlags;

	private bool mbFirstInitialize;
	private bool mbInitializing;
	private bool mbTerminated;
	private bool mbTerminating;

	/// <summary>
	/// Recreated by each InitializeInternal, set at the start of TerminateInternal, then closed and
	/// set to null at its end.
	/// </summary>
	ManualResetEvent meventTerminate;

	private Timer moReconnectTimer;
	private CNSLock mLockReconnect;

	private Timer moTerminateTimer;
	private CNSLock mLockTerminate;

	private DateTime mdLastCheckedInterest;
	/// <summary>
	/// Handle counter shared by all symbol kinds. Each new Symbol, ContinuousContract or
	/// FutureContract takes the next value, and handles are never reused.
	/// </summary>
	private int mnLastSymbolHandle;
	private int mnLastDataRequestId;

	private SortedDictionary<int, DataRequest> mlistDataRequests;
	private CNSLock mlistDataRequestsLock;
	
	private Dictionary<int, Symbol> mlistSymbolsByHandle;
	private Dictionary<string, int> mlistHandlesBySymbolKey;

	private Dictionary<string, ServerSymbol> mlistServerSymbolsByServerSymbol;
	private Dictionary<int, ServerSymbol> mlistServerSymbolsByServerId;

	private CNSLock mlistSymbolsLock;

	NanexxCallback mStreamCallback;
	CNSLock mLockStreamCallback;

	CNSLock mLockStreamConnect;

	NanexxCallback mHistoryCallback;
	CNSLock mLockHistoryCallback;

	CNSLock mLockHistoryConnect;

	NEXX_SType_Trade mtTrade;
	NEXX_SType_Quote mtQuote;
	NEXX_SType_BBOQuote mtBBOQuote;

	Thread moDataRequestsThread;

	private DateTime mdServerDate;
	private DateTime mdLastMinuteTickReceived = DateTime.MinValue;

	private ITradePeriodMgr moTradePeriodMgr;
	private INSTimeZone moServerTimeZone = null;
	private INSTimeZone moLocalTimeZone = null;

	private ManualResetEvent meventInterestSet;
	private ManualResetEvent meventInterestDeleted;
	private CNSLock moSetDelInterestLock;

	private Timer moSetDelInterestTimer;

	bool mbSetDelInterestTimer;
	bool mbNewSymbolInterest;
	/// <summary>
	/// Starts at Int32.MaxValue.
	/// </summary>
	int mnLastInterestPriority = Int32.MaxValue;
	/// <summary>
	/// Pending set-interest entries keyed by symbol id; the dictionary is recreated on each
	/// InitializeInternal.
	/// </summary>
	private Dictionary<string, SymbolSetInterest> moSetInterestSymbolsBySymbolId;
	
	private Timer moTracingTimer;
	
	bool mbInTracingTimer;
	
	CVendorsUtils moVendorUtils;
	
	int mnNumTradesTotal;
	int mnNumTradesInterval;
	
	long mlLaggingTotal;
	long mlLaggingInterval;
	DateTime mdLastLogTime;

	private bool mbInternalUse;

	public bool InternalUse 
	{
		get{ return mbInternalUse; }
		set{ mbInternalUse = value; }
	}

	#region IOTRealTimeV2 members

    public bool HistoryOnlyMode
    {
      get{return mbHistoryOnlyMode;}
      set{mbHistoryOnlyMode = value;}
    }

    public bool UseTradeSessions
    {
      get{return mbUseTradeSessions;}
      set{mbUseTradeSessions = value;}
    }

    public bool UseNumBarsRequested
    {
      get{return mbUseNumBarsRequested;}
      set{mbUseNumBarsRequested = value;}
    }

    public bool FilterBeforeStartDate
    {
      get{return mbFilterBeforeStartDate;}
      set{mbFilterBeforeStartDate = value;}
    }

    public bool FilterAfterEndDate
    {
      get{return mbFilterAfterEndDate;}
      set{mbFilterAfterEndDate = value;}
    }

    public bool UseRequestEndDate
    {
      get{return mbUseRequestEndDate;}
      set{mbUseRequestEndDate = value;}
    }

    public int SetInterestTimeout
    {
      get{return mnSetInterestTimeout;}
      // The setter and getter use different units: setting 20 stores 20000, and the getter then
      // returns 20000.
      set{mnSetInterestTimeout = value * 1000;}
    }

    public StringDictionary Settings
    {
      get{return mSettings;}
      set{mSettings = value;}
    }

	/// <summary>
	/// Counts queued data requests under the requests reader lock, so the count matches one
	/// consistent view of the dictionary.
	/// </summary>
	public int NumDataRequestsPending
	{
		get 
		{
			mlistDataRequestsLock.AcquireReaderLock();
			try
			{
				return mlistDataRequests.Count;
			}
			finally
			{
				mlistDataRequestsLock.ReleaseReaderLock();
			}
		}
	}
	
	public bool EnableFastNotify
	{
		get{ return true; }
	}


	const int TRADE_FIELDS_MASK = 16904;
	const int QUOTE_FIELDS_MASK = 3168;

	const int MAX_ACTIVE_DATA_REQUESTS = 4;

	const int NANEXX_ID = 14;
	const string NANEXX_NAME = "Nanexx";

	const int OMNIDATA_VENDOR_ID = 11;
	const string OMNIDATA_VENDOR_NAME = "PrilaVik";

	public string VendorName {
		get {
			return "OmniData";
		}
	}

	/// <summary>
	/// Keeps only one client, replacing any earlier one. The event mask is not used, and the
	/// returned cookie is always 1, or 0 when an exception is logged.
	/// </summary>
	public int Advise(ref IOTRealTimeClient oClient, int lAdvEventMask)
	{
		try
		{
			mLockClient.AcquireWriterLock();
			try
			{
				moClient = oClient;
			}
			finally
			{
				mLockClient.ReleaseWriterLock();
			}

			return 1;
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			return 0;
		}
	}

	/// <summary>
	/// Clears the client whatever cookie is passed.
	/// </summary>
	public void Unadvise(int lCookie)
	{
		try
		{
			mLockClient.AcquireWriterLock();
			try
			{
				moClient = null;
			}
			finally
			{
				mLockClient.ReleaseWriterLock();
			}
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}

	/// <summary>
	/// The service argument is not used; the overall Connected flag is returned for every service.
	/// </summary>
	public bool get_Connected(enuService nService)
	{
		 try
		 {
			 return Connected;
		 }
			catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			return false;
		}
	}

	public void Initialize(string sHost, string sUser, string sPassword, short nTimeOut)
	{
		try
		{
			modUtilityMain.goRTTracing.TraceInfo("Starting OmniData RealTime initialization...");

			// Shuts down any earlier session before the credentials and vendor database are
			// replaced, so Initialize can be called again on a live instance.
			Terminate();

			msUser = sUser;
			msPassword = sPassword;
			mnTimeout = nTimeOut;
			
			modUtilityMain.goRTTracing.TraceInfo("Initializing OmniData RealTime vendor translation...");
			
			moVendorUtils = new CVendorsUtils();
			// Vendor symbol translation for OpenSymbol comes from this database. It is disposed in
			// Terminate, so symbols must not be opened after Terminate until Initialize runs
			// again.
			moVendorUtils.InitDatabase(modAppUtils.AppPath + @"\Dlls\Vendors.otd");
			
			
			
			NonRecoverableError = false;
			// Always asynchronous and never a reconnect, so Initialize returns before the servers
			// are connected.
			InitializeInternal(false, false);
			
			modUtilityMain.goRTTracing.TraceInfo("Initialize OmniData RealTime process started.");
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}

	/// <summary>
	/// Resets the state flags, then starts the background workers before connecting. bSynchronous
	/// decides whether the connects run on this thread or in the thread pool, and bReconnect
	/// changes only the status text.
	/// </summary>
	private void InitializeInternal(bool bSynchronous, bool bReconnect)
	{
		meventTerminate = new ManualResetEvent(false);
		Terminated = false;
		Terminating = false;
		Initializing = true;

		HistoryServerConnected = false;
		HistoryServerConnectFailed = false;

		StreamServerConnected = false;
		StreamServerConnectFailed = false;

		moSetInterestSymbolsBySymbolId = new Dictionary<string, SymbolSetInterest>();
		moSetDelInterestLock = new CNSLock("", "SetDelInterestLock", 10000);
		// Interest changes are batched: the timer first fires after 1000 ms and then every 300 ms.
		moSetDelInterestTimer = new Timer(new TimerCallback(SetDelInterestTimer), null, 1000, 300);
		
		if(modUtilityMain.goRTTracing.TraceEnabled())
		{			
			// The tracing timer exists only while tracing is enabled; TerminateInternal checks the
			// same condition before disposing it.
			moTracingTimer =  new Timer(new TimerCallback(TracingTimer), null, 1000, 5000);
		}

		moDataRequestsThread = new Thread(new ThreadStart(RequestDataThread));
		moDataRequestsThread.Start();
		
		string sBegin = String.Format("{0} to the data servers...", (bReconnect?"Reconnecting":"Connecting"));
		modUtilityMain.goRTTracing.TraceInfo(sBegin);

		OnStatusMessage(sBegin);
		
		modUtilityMain.goRTTracing.TraceInfo("Downloading server settings...");
		
		DownloadServerSettings();
		
		if(bSynchronous)
		{
			modUtilityMain.goRTTracing.TraceInfo("Initializing OmniData RealTime synchronous mode...");
			// StreamServerConnected is preset from delayed mode. In delayed mode HistoryOnlyMode
			// is true, the stream connect is skipped, and the preset true value lets the history
			// connect below run.
			StreamServerConnected = modUtilityMain.goGlobals.OmniDataDelayedMode;
			HistoryOnlyMode = modUtilityMain.goGlobals.OmniDataDelayedMode;
			if(HistoryOnlyMode == false)
			{
				ConnectStreamThread(null);
			}
			// In synchronous mode the history server is connected only when StreamServerConnected
			// is true once the stream connect has run.
			if(StreamServerConnected == true)
			{
				ConnectHistoryThread(null);
			}
		}
		else
		{
			modUtilityMain.goRTTracing.TraceInfo("Initializing OmniData RealTime asynchronous mode...");
			mbFirstInitialize = true;
			StreamServerConnected = modUtilityMain.goGlobals.OmniDataDelayedMode;
			HistoryOnlyMode = modUtilityMain.goGlobals.OmniDataDelayedMode;
			if(HistoryOnlyMode == false)
			{
				ThreadPool.QueueUserWorkItem(new WaitCallback(ConnectStreamThread), null);
			}
			// In asynchronous mode the history connect is always queued, in parallel with any
			// stream connect.
			ThreadPool.QueueUserWorkItem(new WaitCallback(ConnectHistoryThread), null);
		}

		// In asynchronous mode this clears before the queued connects finish, so Initializing
		// covers only the setup on this thread.
		Initializing = false;
	}
	
	public void Terminate()
	{
		try
		{			
			TerminateInternal();
			
			if(moReconnectTimer != null)
			{
				// The reconnect timer is disposed here and not in TerminateInternal.
				RTUtils.DisposeTimer("ReconnectTimer", moReconnectTimer, 5000);
				moReconnectTimer = null;
			}
			
			if(moVendorUtils != null)
			{
				moVendorUtils.Dispose();
				moVendorUtils = null;
			}
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}

	/// <summary>
	/// Defers shutdown to a one-shot timer 250 ms later, replacing any pending terminate timer, so
	/// the caller does not block on TerminateInternal.
	/// </summary>
	public void TerminateAsynch()
	{
		try
		{
			mLockTerminate.AcquireWriterLock();
			try
			{
				if(moTerminateTimer != null)
				{
					RTUtils.DisposeTimer("TerminateTimer", moTerminateTimer, 5000);
					moTerminateTimer = null;
				}

				moTerminateTimer =  new Timer(new TimerCallback(TerminateTimer), null, 250, Timeout.Infinite);
			}
			finally
			{
				mLockTerminate.ReleaseWriterLock();
			}
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}

	/// <summary>
	/// Returns false without doing anything when a shutdown has already finished or is running.
	/// Otherwise it returns true once everything has stopped.
	/// </summary>
	private bool TerminateInternal()
	{
		if(Terminated || Terminating)
		{
			return false;
		}
		
		Terminating = true;

		if(meventTerminate != null)
		{
			// Signalled before the servers are stopped, so workers waiting on the event are
			// released.
			meventTerminate.Set();
		}
		
		StopStreamServer();
		
		RTUtils.DisposeTimer("SetDelInterestTimer", moSetDelInterestTimer, 5000);

		StopHistoryServer(true);

		// Waits up to 5 seconds for the data-requests thread, then aborts it.
		if(moDataRequestsThread.Join(5000) == false)
		{
			RTUtils.Log("Terminate: data requests thread aborted.");
			moDataRequestsThread.Abort();
		}

		if(modUtilityMain.goRTTracing.TraceEnabled())
		{
			if(moTracingTimer != null)
			{
				RTUtils.DisposeTimer("TracingTimer", moTracingTimer, 5000);
				moTracingTimer = null;
			}
		}

		if(meventTerminate != null)
		{
			meventTerminate.Close();
			meventTerminate = null;
		}
		// Connected and Terminated are set only after every worker has been stopped.
		Connected = false;
		Terminated = true;
		return true;
	}

	/// <summary>
	/// Returns the client handle for the symbol, creating and registering it on first use. Any
	/// exception returns 0, so 0 means failure.
	/// </summary>
	public int OpenSymbol(string sSymbol, string sCountry, string sExchange, enuSymbolType nSymbolType, bool bUsePrePostMarketData)
	{
		try
		{
			string sVendorOmniData;
			string sVendorNanexx;
			
			Symbol oRealSymbol = null;
			Symbol oInterestSymbol = null;
			
			string sKey;
			
			string sMonths = "";
			string sExpirationRule = "";
			string sRolloverRule = "";
			string sFirstNoticeRule = "";

			sKey = Symbol.MakeKey(sSymbol, sCountry, sExchange, nSymbolType);

			// The existence check and the insertion share one writer lock, so two callers opening
			// the same key get one Symbol and one handle.
			mlistSymbolsLock.AcquireWriterLock();
			try
			{
				if(SymbolExists(sKey, false, ref oRealSymbol))
				{
					// An already open symbol returns early and queues no new interest.
					return oRealSymbol.ClientId;
				}

				if(modFuturesUtils.IsContinuousContract(sSymbol))
				{
					RTUtils.GetCommodityInfo(modFuturesUtils.GetContinuousContractBase(sSymbol), ref sMonths, ref sExpirationRule, ref sRolloverRule, ref sFirstNoticeRule);
	
					// For a continuous contract, oInterestSymbol receives the underlying future
					// contract, which stays null when no current contract is found. In that case
					// no interest is queued.
					oRealSymbol = GetContinuousContractSymbol(sSymbol, sCountry, sExchange, sKey, sMonths, sExpirationRule, sRolloverRule, sFirstNoticeRule, ref oInterestSymbol);
				}
				else
				{
					// Each plain symbol carries two vendor symbol ids, one from each vendor
					// mapping in the vendors database.
					sVendorNanexx = moVendorUtils.VendorSymbol(NANEXX_ID, NANEXX_NAME, sSymbol, sCountry, sExchange, nSymbolType);
					sVendorOmniData = moVendorUtils.VendorSymbol(OMNIDATA_VENDOR_ID, OMNIDATA_VENDOR_NAME, sSymbol, sCountry, sExchange, nSymbolType);
	
					mnLastSymbolHandle++;
	
					oRealSymbol = new Symbol(mnLastSymbolHandle, sKey, sSymbol, sVendorNanexx, sVendorOmniData, sCountry, sExchange, nSymbolType);
					oInterestSymbol = oRealSymbol;
				}

				AddSymbol(oRealSymbol, false);
			}
			finally
			{
				mlistSymbolsLock.ReleaseWriterLock();
			}
			
			// Interest is queued after the lock is released, so the symbol is already visible in
			// the maps when it is queued.
			if(oInterestSymbol != null)
				AddInterest(oInterestSymbol);

			return oRealSymbol.ClientId;
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			return 0;
		}
	}

	/// <summary>
	/// Like OpenSymbol, but takes the contract rules from the caller instead of looking up
	/// commodity info, and throws, then logs and returns 0, when the symbol is not a continuous
	/// contract.
	/// </summary>
	public int OpenContinuousContractSymbol(string sSymbol, string sCountry, string sExchange, string sTradingMonths, string sContractExpirationRule, string sContractRolloverRule, string sFirstNoticeRule)
	{
		try
		{
			Symbol oContinuousContractSymbol = null;
			Symbol oFutureContract = null;
			string sKey;

			if(modFuturesUtils.IsContinuousContract(sSymbol) == false)
			{
				throw new ApplicationException("This method should only be called for continuous contracts.");
			}
		
			mlistSymbolsLock.AcquireWriterLock();
			try
			{
				sKey = Symbol.MakeKey(sSymbol, sCountry, sExchange, enuSymbolType.enuSymbolTypeFuture);
	
				if(SymbolExists(sKey, false, ref oContinuousContractSymbol))
				{
					return oContinuousContractSymbol.ClientId;
				}
				else
				{
					oContinuousContractSymbol = GetContinuousContractSymbol(sSymbol, sCountry, sExchange, sKey, sTradingMonths, sContractExpirationRule, sContractRolloverRule, sFirstNoticeRule, ref oFutureContract);
	
					AddSymbol(oContinuousContractSymbol, false);
				}
			}
			finally
			{
				mlistSymbolsLock.ReleaseWriterLock();
			}
			
			// Interest goes to the current future contract, not to the continuous contract;
			// nothing is queued when no current contract was found.
			if(oFutureContract != null)
				AddInterest(oFutureContract);
			
			return oContinuousContractSymbol.ClientId;
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			return 0;
		}
	}

	#region SymbolExists
	//Note: the mlistSymbolsLock must be externally acquired for writing before calling this method.
	private bool SymbolExists(string sKey, bool bSync, ref Symbol symbol)
	{		
		// The key is looked up in the key-to-handle map and then in the handle map. When bSync is
		// true the method takes its own reader lock; otherwise the caller's writer lock is relied
		// on.
		int nHandle;

		if(bSync) mlistSymbolsLock.AcquireReaderLock();
		try
		{
			if(mlistHandlesBySymbolKey.TryGetValue(sKey, out nHandle) == false)
			{
				return false;
			}
			
			symbol = mlistSymbolsByHandle[nHandle];
			
			return true;
		}
		finally
		{
			if(bSync) mlistSymbolsLock.ReleaseReaderLock();
		}
	}
	#endregion
	
	#region GetContinuousContractSymbol
	/// <summary>
	/// Builds the continuous contract and resolves the future contract that is current today,
	/// returning that contract through futureContract, or null when none is found. The caller adds
	/// the continuous contract itself; only a newly created future contract is added here.
	/// </summary>
	private Symbol GetContinuousContractSymbol(string sSymbol, string sCountry, string sExchange, string sKey, string sTradingMonths, string sContractExpirationRule, string sContractRolloverRule, string sContractFirstNoticeRule, ref Symbol futureContract)
	{
		ContinuousContract oSymbol;
		INSTradePeriodPC oTradePeriod;
		
		string sBase = modFuturesUtils.GetContinuousContractBase(sSymbol);
		List<FutureContractInfo> listContractsInfo = null;
		futureContract = null;

		// The vendor symbol for a continuous contract is the symbol with a leading slash, not a
		// translation from the vendors database.
		string sVendorSymbol = "/" + sSymbol;

		mnLastSymbolHandle++;

		oSymbol = new ContinuousContract(mnLastSymbolHandle, sKey, sSymbol, sVendorSymbol, sCountry, sExchange, enuSymbolType.enuSymbolTypeFuture, sTradingMonths, sContractExpirationRule, sContractRolloverRule, sContractFirstNoticeRule);

		// get the futures contracts for the continuous contract active today
		oTradePeriod = moTradePeriodMgr.GetReference(sSymbol, sCountry, sExchange, enuPeriodicity.enuPeriodMinutes, 1, enuNSTimeZone.enuTZSystem, null);
		// Contracts are searched in a window running from one year before today to one year after
		// now, and the one covering DateTime.Now is then chosen.
		listContractsInfo = RTUtils.GetNecessaryContracts(sBase, sTradingMonths, sContractExpirationRule, sContractRolloverRule, sContractFirstNoticeRule, oTradePeriod, DateTime.Now.Date.AddDays(-365), DateTime.Now.AddDays(365));
		if(listContractsInfo != null && listContractsInfo.Count > 0)
		{
			// search through the list and find the current contract
			FutureContractInfo currContractInfo = RTUtils.GetContractForDate(listContractsInfo, System.DateTime.Now);
			if(currContractInfo == null)
			{
				RTUtils.Log("{0}: No current future contract found.", sSymbol);
			}
			else
			{
				string sLocalSymbol = Symbol.MakeKey(currContractInfo.Symbol, sCountry, sExchange, enuSymbolType.enuSymbolTypeFuture);
				
				// An already open future contract is reused and the continuous contract is added
				// as its subscriber. futureContract is still returned, so callers queue interest
				// for it again.
				if(SymbolExists(sLocalSymbol, false, ref futureContract))
				{
					futureContract.AddSubscriber(oSymbol.ClientId, oSymbol);
				}
				else
				{
					sVendorSymbol = moVendorUtils.VendorSymbol(NANEXX_ID, NANEXX_NAME, currContractInfo.Symbol, sCountry, sExchange, enuSymbolType.enuSymbolTypeFuture);

					mnLastSymbolHandle++;
					// Creating a new future contract takes a second handle, so a continuous
					// contract plus a new future contract advances the counter by two.
					futureContract = new FutureContract(mnLastSymbolHandle, sLocalSymbol, currContractInfo.Symbol, sVendorSymbol, sCountry, sExchange, enuSymbolType.enuSymbolTypeFuture, sBase, currContractInfo.ExpirationDate);
					
					futureContract.AddSubscriber(oSymbol.ClientId, oSymbol);
	
					AddSymbol(futureContract, false);
				}
			}
		}
		else
		{
			RTUtils.Log("{0}: No future contracts for continuous contract.", sSymbol);
		}

		return oSymbol;
	}
	#endregion
	
	
	#region AddSymbol
	//Note: the mlistSymbolsLock must be externally acquired for writing before calling this method.
	private void AddSymbol(Symbol symbol, bool bSync)
	{
		// Registers the symbol under its handle and key, and groups it with others sharing the
		// same vendor symbol id under one ServerSymbol. Dictionary.Add throws on a duplicate
		// handle or key, so callers check SymbolExists first under the same writer lock.
		ServerSymbol oServerSymbol = null;
		INSTradePeriodPC oTradePeriod;
		short nLastSession;
		DateTime dLocalSessionOpen;
		DateTime dLocalSessionClose;
		
		if(bSync) mlistSymbolsLock.AcquireWriterLock();
		try
		{
			if(UseTradeSessions)
			{
				if(moTradePeriodMgr != null)
				{
					oTradePeriod = moTradePeriodMgr.GetReference(symbol.SymbolId, symbol.Country, symbol.Exchange, enuPeriodicity.enuPeriodMinutes, 1, enuNSTimeZone.enuTZEastern, null);
					// Takes the session two from the end, never below zero. With 3 sessions it
					// uses index 1, and with 1 session it uses max(0, -1) = 0.
					nLastSession = (short) Math.Max(0, oTradePeriod.NumSessions - 2);
					
					dLocalSessionOpen = oTradePeriod[DateTime.Now, nLastSession];
					dLocalSessionClose = oTradePeriod.get_SessionClose(DateTime.Now, nLastSession);
	
					// Session times are stored only when open and close fall on the same weekday;
					// a session spanning midnight leaves the symbol's defaults in place.
					if(dLocalSessionOpen.DayOfWeek == dLocalSessionClose.DayOfWeek)
					{
						symbol.SessionOpen = dLocalSessionOpen.TimeOfDay;
						symbol.SessionClose = dLocalSessionClose.TimeOfDay;
					}
				}
			}				
		
			mlistSymbolsByHandle.Add(symbol.ClientId, symbol);
			mlistHandlesBySymbolKey.Add(symbol.Key, symbol.ClientId);
			
			// Several client symbols that map to one vendor symbol share a single ServerSymbol.
			if(mlistServerSymbolsByServerSymbol.TryGetValue(symbol.VendorSymbolId, out oServerSymbol) == false)
			{
				oServerSymbol = new ServerSymbol(symbol.VendorSymbolId);
				mlistServerSymbolsByServerSymbol.Add(symbol.VendorSymbolId, oServerSymbol);
			}
			
			oServerSymbol.AddClientSymbol(symbol);
		}
		finally
		{
			if(bSync) mlistSymbolsLock.ReleaseWriterLock();
		}
	}
	#endregion
	
	#region AddInterest
	/// <summary>
	/// Chooses the initial interest byte for a new symbol and queues it. In history-only mode
	/// nothing is queued and statistics are marked complete at once.
	/// </summary>
	private void AddInterest(Symbol symbol)
	{
		byte nInterest;
		if(HistoryOnlyMode)
		{
			symbol.StatsPending = false;
			symbol.StatsCompleted = true;
			return;
		}
		
		// The symbol type is compared with the numeric value 11. A match gives 1 + 2 + 4 = 7.
		if(symbol.Type == (enuSymbolType) OMNIDATA_VENDOR_ID)
		{
			nInterest = 1 + (byte) 2 + (byte) 4;
		}
		else if(mStreamSettings.ForceBidAsk)
		{
			nInterest = 1 + (byte) 4;
			
			if(symbol.Type == enuSymbolType.enuSymbolTypeFuture)
			{
				nInterest += (byte) 2;
			}
		}
		else 
		{
			nInterest = 1;
		}

		QueueSetInterest(symbol, nInterest);
	}
	#endregion
	
	/// <summary>
	/// Unknown handles return silently. The symbol is found under a reader lock, its data requests
	/// are cancelled with no symbol lock held, and it is then removed under the writer lock.
	/// </summary>
	public void CloseSymbol(int symbolHandle)
	{
		try
		{
			Symbol symbol;
			ServerSymbol serverSymbol;
			bool bInterestCanceled = false;
			
			mlistSymbolsLock.AcquireReaderLock();
			try
			{
				if(mlistSymbolsByHandle.TryGetValue(symbolHandle, out symbol) == false)
					return; 
			}
			finally
			{
				mlistSymbolsLock.ReleaseReaderLock();
			}

			CancelDataRequests(symbolHandle);
			
			mlistSymbolsLock.AcquireWriterLock();
			try
			{
				mlistSymbolsByHandle.Remove(symbolHandle);
				mlistHandlesBySymbolKey.Remove(symbol.Key);
				
				if(mlistServerSymbolsByServerSymbol.TryGetValue(symbol.VendorSymbolId, out serverSymbol))
				{
					serverSymbol.RemoveClientSymbol(symbol);
					// Server interest is dropped only when the last client symbol sharing the
					// vendor symbol closes.
					if(serverSymbol.ClientSymbolsCount == 0)
					{
						mlistServerSymbolsByServerSymbol.Remove(symbol.VendorSymbolId);
						bInterestCanceled = true;
					}
				}
			}
			finally
			{
				mlistSymbolsLock.ReleaseWriterLock();
			}

			if(bInterestCanceled && HistoryOnlyMode == false)
			{
				// Interest 0 is queued outside the lock, and only when not in history-only mode,
				// matching AddInterest.
				QueueSetInterest(symbol, 0);
			}
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}

	/// <summary>
	/// Returns 0 for an unknown handle or on an exception.
	/// </summary>
	public int get_RequestFields(int nSymbolHandle)
	{
		try
		{
			Symbol oSymbol = GetSymbolObject(nSymbolHandle);
			if(oSymbol == null)
			{
				return 0;
			}
			return oSymbol.RequestFieldsMask;
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			return 0;
		}
	}

	/// <summary>
	/// Maps a field mask to an interest byte and queues it only when interest grows, unless
	/// ResetBidAsk allows lowering it.
	/// </summary>
	public void set_RequestFields(int nSymbolHandle, int nRequestFieldsMask)
	{
		try
		{
			Symbol oSymbol = null;

			byte nInterest;
			
			//If in HISTORY ONLY MODE, server is downloading data and clients are requesting
			//data/trade/quote fields, simply ignore this method call.
			if(HistoryOnlyMode)
				return;
			
			oSymbol = GetSymbolObject(nSymbolHandle);
			if(oSymbol == null)
			{
				return;
			}
			
			// Only an exact ContinuousContract type is skipped; its interest is carried by the
			// future contract it subscribes to.
			if(oSymbol.GetType() == typeof(ContinuousContract))
			{
				//ignore any setinterest counts on continuous contracts, bind them to the futures contract
				return;
			}

			// The mask is stored even when no new interest is queued below.
			oSymbol.RequestFieldsMask = nRequestFieldsMask;

			nInterest = 0;
			// The trade mask sets bit 1, and for the type matching value 11 also bits 2 and 4. Any
			// quote-mask bit, or ForceBidAsk, sets bit 4, and futures or type 11 also get bit 2.
			if((nRequestFieldsMask & TRADE_FIELDS_MASK) > 0)
			{
				nInterest |= (byte) 1;
				
				if(oSymbol.Type == (enuSymbolType) OMNIDATA_VENDOR_ID)
				{
					nInterest |= (byte) 2 | (byte) 4;
				}
			}
			if((nRequestFieldsMask & QUOTE_FIELDS_MASK) > 0 || mStreamSettings.ForceBidAsk)
			{
				nInterest |= (byte) 4;
				
				if(oSymbol.Type == enuSymbolType.enuSymbolTypeFuture || oSymbol.Type == (enuSymbolType) OMNIDATA_VENDOR_ID)
				{
					nInterest |= (byte) 2;
				}
			}

			
			// no points to getting lower
			if(nInterest != oSymbol.CurrentInterest && (nInterest > oSymbol.CurrentInterest || mStreamSettings.ResetBidAsk == true))
			{
				QueueSetInterest(oSymbol, nInterest);
			}
			else
			{		
				modUtilityMain.goRTTracing.TraceInfo("{0}: interest not changed at the server side, same or higher already.", oSymbol.SymbolId);
			}
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}

	
	/// <summary>
	/// Queues the request with the instance-wide options for bar count and end date. The return
	/// value comes from QueueDataRequest, or false when an exception is logged.
	/// </summary>
	public bool RequestData(int nSymbolHandle, DateTime dStartDate, DateTime dEndDate, int nNumRecs, enuPeriodicity nPeriodicity, short nCompression, short nDownloadCompression, bool bDownloadPrePostMarketData)
	{
		try
		{
			return QueueDataRequest(nSymbolHandle, dStartDate, dEndDate, nNumRecs, nPeriodicity, nCompression, nDownloadCompression, bDownloadPrePostMarketData, false, mbUseNumBarsRequested, mbUseRequestEndDate);
		}
		catch(Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			return false;
		}
	}
	#endregion
}
