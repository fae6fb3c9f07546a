/*
 * Connects the feed to two servers, a stream server for trades and quotes and a history server for
 * bars, and carries their answers to the client. DownloadServerSettings fills mStreamSettings and
 * mHistorySettings, which the connect threads pass to ConnectServer, so it has to run before them.
 * A successful Connect call is not yet a connection: the feed counts as connected only once
 * OnAdmin has seen READY from both servers. Interest changes are queued by QueueSetInterest and
 * sent by SetDelInterestTimer, which waits on events that StreamCallback sets. Bar requests are
 * sent and resent by the polling loop in RequestDataThread. The connection flags share one
 * reader-writer lock.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;

using ZenveLor;
using VelnoMex;
using NanexxTypes;
using NeXXAPI;

/// <summary>
/// The feed's side of the NeXX data API: the server settings, the connections to the stream and
/// history servers, the interest and bar requests sent to them, and the callbacks that bring their
/// answers (admin messages, trades, quotes, bars) to the client.
/// </summary>
public partial class RTNanexx
{
	/// <summary>
	/// Both are replaced on each connect and set to null on stop. Readers copy them into a local
	/// first, so a stop on another thread cannot null them halfway through a call.
	/// </summary>
	NxStream moStream;
	NxHistory moHistory;

	/// <summary>
	/// True when get_Connected reports the given service as connected.
	/// </summary>
	public bool this[enuService nService]
	{
		get { return get_Connected(nService); }
	}

	public string VendorSymbol(string sSymbol, string sCountry, string sOTExchange, enuSymbolType nSymbolType)
	{
		// Any exception is logged and turned into an empty string, so callers get "" instead of an
		// exception.
		try
		{
			return moVendorUtils.VendorSymbol(NANEXX_ID, NANEXX_NAME, sSymbol, sCountry, sOTExchange, nSymbolType);
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
			return "";
		}
	}

	public void GetSessionInfo(ref string sAPIVersion, ref string sStreamingServer, ref string sHistoryServer, ref string sCompositeServer)
	{
		// After a failed connect or a stop, the server strings read "N/A".
		sAPIVersion = msStreamAPIVersion;
		sStreamingServer = msConnectedToStreamServer;
		sHistoryServer = msConnectedToHistoryServer;
		// The composite records (52-week range, previous close) come with the history server's bars.
		sCompositeServer = msConnectedToHistoryServer;
	}

	#region Connection flags
	/// <summary>
	/// Taking the flag by ref lets one helper guard every bool field with the shared
	/// mLockConnectFlags.
	/// </summary>
	private bool ReadFlag(ref bool bFlag)
	{
		mLockConnectFlags.AcquireReaderLock();
		try { return bFlag; }
		finally { mLockConnectFlags.ReleaseReaderLock(); }
	}

	private void WriteFlag(ref bool bFlag, bool bValue)
	{
		mLockConnectFlags.AcquireWriterLock();
		try { bFlag = bValue; }
		finally { mLockConnectFlags.ReleaseWriterLock(); }
	}

	/// <summary>
	/// Each property takes the lock on its own. A test of several flags, such as the READY check in
	/// OnAdmin, reads them one after another, not as a single locked read.
	/// </summary>
	private bool Connected { get { return ReadFlag(ref mbConnected); } set { WriteFlag(ref mbConnected, value); } }
	private bool NonRecoverableError { get { return ReadFlag(ref mbNonRecoverableError); } set { WriteFlag(ref mbNonRecoverableError, value); } }
	private bool Initializing { get { return ReadFlag(ref mbInitializing); } set { WriteFlag(ref mbInitializing, value); } }
	private bool Terminated { get { return ReadFlag(ref mbTerminated); } set { WriteFlag(ref mbTerminated, value); } }
	private bool Terminating { get { return ReadFlag(ref mbTerminating); } set { WriteFlag(ref mbTerminating, value); } }
	private bool StreamServerConnected { get { return ReadFlag(ref mbStreamServerConnected); } set { WriteFlag(ref mbStreamServerConnected, value); } }
	private bool StreamServerConnectFailed { get { return ReadFlag(ref mbStreamServerConnectFailed); } set { WriteFlag(ref mbStreamServerConnectFailed, value); } }
	private bool HistoryServerConnected { get { return ReadFlag(ref mbHistoryServerConnected); } set { WriteFlag(ref mbHistoryServerConnected, value); } }
	private bool HistoryServerConnectFailed { get { return ReadFlag(ref mbHistoryServerConnectFailed); } set { WriteFlag(ref mbHistoryServerConnectFailed, value); } }
	#endregion

	/// <summary>
	/// Can return null. Callers copy it into a local once and test that local before use.
	/// </summary>
	private IOTRealTimeClient Client
	{
		get
		{
			mLockClient.AcquireReaderLock();
			try { return moClient; }
			finally { mLockClient.ReleaseReaderLock(); }
		}
	}

	private void OnStatusMessage(string sMessage)
	{
		// The message is dropped when no client is attached.
		IOTRealTimeClient oClient = Client;
		if(oClient != null)
			oClient.OnStatusMessage(sMessage);
	}

	/// <summary>
	/// The API is installed beside the feed.
	/// </summary>
	private string GetAPIPath()
	{
		return Path.GetDirectoryName(typeof(NxClient).Assembly.Location);
	}

	/// <summary>
	/// The server lists and options: the ones the web service hands out (read again each day), else
	/// the feed's own NANEXX.INI, else the [DalrizaRT] section of Database\VTWeb.INI.
	/// </summary>
	private void DownloadServerSettings()
	{
		// The web service is asked at most once per calendar day. Example: a read at 23:50 is
		// followed by a call at 00:05; the dates differ, so it is fetched again. A null or empty
		// answer keeps the old settings and the old read time, so the next call tries again.
		if(mSettings == null || mdServerSettingsLastRead.Date != DateTime.Today)
		{
			using(VTWeb110.CWebComm oWeb = new VTWeb110.CWebComm())
			{
				StringDictionary oSettings = oWeb.GetOmniDataSettings();
				if(oSettings != null && oSettings.Count > 0)
				{
					mSettings = oSettings;
					mdServerSettingsLastRead = DateTime.Now;
				}
			}
		}

		// New objects are built on each call, so values loaded from an earlier source don't carry
		// over.
		mStreamSettings = new StreamServerSettings("SS", "SSDelayed", 0, 0, 5000);
		mHistorySettings = new HistoryServerSettings("BD", "BDDelayed", 0, 0, 5000);
		if(mSettings != null && mSettings.Count > 0)
		{
			mStreamSettings.LoadFromCollection(mSettings);
			mHistorySettings.LoadFromCollection(mSettings);
		}
		else
		{
			// Falls back to the private INI file when it exists, else the web INI file.
			string sIniFile = File.Exists(msPrivateIniFile) ? msPrivateIniFile : msWebIniFile;
			mStreamSettings.LoadFromIniFile(sIniFile);
			mHistorySettings.LoadFromIniFile(sIniFile);
		}
	}

	#region Connect and disconnect
	/// <summary>
	/// Holds mLockStreamConnect for the whole connect, so StopStreamServer cannot tear down a
	/// connection half made.
	/// </summary>
	private void ConnectStreamThread(object state)
	{
		try
		{
			mLockStreamConnect.AcquireWriterLock();
			try
			{
				// Both are cleared before connecting. Without this, a Set left over from the last
				// session would end StopStreamServer's wait at once, and a stale programmatic flag
				// would hide a real disconnect.
				mbStreamProgrammaticDisconnect = false;
				meventStreamDisconnected.Reset();
				mStreamCallback = new NanexxCallback(StreamCallback);
				moStream = new NxStream();
				msConnectedToStreamServer = ConnectServer(moStream, mStreamSettings, mStreamCallback);
				// Null means every server refused or the feed is terminating.
				if(msConnectedToStreamServer == null)
				{
					msConnectedToStreamServer = "N/A";
					ConnectFailed(true, enuErrorCode.enuErrorStreamingServerConnection);
				}
				else
				{
					msStreamAPIVersion = NxClient.Version;
				}
			}
			finally
			{
				mLockStreamConnect.ReleaseWriterLock();
			}
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}

	/// <summary>
	/// Mirrors ConnectStreamThread for the history server, under its own lock, event and flags.
	/// </summary>
	private void ConnectHistoryThread(object state)
	{
		try
		{
			mLockHistoryConnect.AcquireWriterLock();
			try
			{
				mbHistoryProgrammaticDisconnect = false;
				meventHistoryDisconnected.Reset();
				mHistoryCallback = new NanexxCallback(HistoryCallback);
				moHistory = new NxHistory();
				msConnectedToHistoryServer = ConnectServer(moHistory, mHistorySettings, mHistoryCallback);
				if(msConnectedToHistoryServer == null)
				{
					msConnectedToHistoryServer = "N/A";
					ConnectFailed(false, enuErrorCode.enuErrorHistoryServerConnection);
				}
				else
				{
					msHistoryAPIVersion = NxClient.Version;
				}
			}
			finally
			{
				mLockHistoryConnect.ReleaseWriterLock();
			}
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}

	/// <summary>
	/// Tries the main servers (the delayed ones in delayed mode), then the backups; the first that
	/// takes the connection, or null.
	/// </summary>
	private string ConnectServer(NxClient oClient, ServerSettings oSettings, NanexxCallback oCallback)
	{
		// The delayed list is used only in delayed mode and only when it has entries. Otherwise
		// the main list is used. The backups always follow. Example: delayed mode with no delayed
		// servers gives the main servers, then the backups.
		List<string> listServers = new List<string>();
		foreach(string sServer in (modUtilityMain.goGlobals.OmniDataDelayedMode && oSettings.DelayedServers.Count > 0) ? oSettings.DelayedServers : oSettings.MainServers)
			listServers.Add(sServer);
		foreach(string sServer in oSettings.BackupServers)
			listServers.Add(sServer);

		foreach(string sServer in listServers)
		{
			// Stops trying as soon as termination starts.
			if(Terminating)
				return null;
			// The lambda adapts the API's callback to NanexxCallback by casting the message code
			// to mainMsg. A result of 0 only means the call was accepted; READY comes later
			// through the callback.
			int nResult = oClient.Connect(sServer, msUser, msPassword, (m, s, id, sym, n, p, d) => oCallback((mainMsg)m, s, id, sym, n, p, d));
			if(nResult == 0)
				return sServer;
			// A nonzero result is logged as a subMsgAdmin value.
			RTUtils.Log("{0}: connection failed ({1}).", sServer, (subMsgAdmin)nResult);
		}
		return null;
	}

	/// <summary>
	/// Marks the stream or history side as failed, keeps its error code, and reports the code to
	/// the client through OnLogon.
	/// </summary>
	private void ConnectFailed(bool bStream, enuErrorCode nError)
	{
		if(bStream)
		{
			StreamServerConnectFailed = true;
			mnStreamLastError = nError;
		}
		else
		{
			HistoryServerConnectFailed = true;
			mnHistoryLastError = nError;
		}
		RTUtils.Log("OmniData RealTime: {0}", nError);
		IOTRealTimeClient oClient = Client;
		if(oClient != null)
			oClient.OnLogon(nError);
	}

	private void StopStreamServer()
	{
		// Same lock as ConnectStreamThread, so a stop and a connect never overlap.
		mLockStreamConnect.AcquireWriterLock();
		try
		{
			if(moStream == null)
				return;
			// Set before Disconnect so that OnAdmin treats the coming DISCONNECT as requested and
			// does not call the client's OnDisconnect.
			mbStreamProgrammaticDisconnect = true;
			bool bConnected = StreamServerConnected;
			moStream.Disconnect();
			// Waits up to 5 seconds for OnAdmin to set the event, and only when the server was
			// connected.
			if(bConnected)
				meventStreamDisconnected.WaitOne(5000, false);
			StreamServerConnected = false;
			moStream = null;
			msConnectedToStreamServer = "N/A";
		}
		finally
		{
			mLockStreamConnect.ReleaseWriterLock();
		}
	}

	/// <summary>
	/// Like StopStreamServer, but bWait lets the caller skip the 5-second wait.
	/// </summary>
	private void StopHistoryServer(bool bWait)
	{
		mLockHistoryConnect.AcquireWriterLock();
		try
		{
			if(moHistory == null)
				return;
			mbHistoryProgrammaticDisconnect = true;
			bool bConnected = HistoryServerConnected;
			moHistory.Disconnect();
			if(bWait && bConnected)
				meventHistoryDisconnected.WaitOne(5000, false);
			HistoryServerConnected = false;
			moHistory = null;
			msConnectedToHistoryServer = "N/A";
		}
		finally
		{
			mLockHistoryConnect.ReleaseWriterLock();
		}
	}

	private void TerminateTimer(object state)
	{
		// Timer entry; the state is ignored.
		Terminate();
	}
	#endregion

	#region Callbacks
	/// <summary>
	/// Each message is handled under mLockStreamCallback, so a second callback cannot overwrite
	/// mtTrade or mtBBOQuote while ProcessTrade or ProcessQuote reads them. Always returns 0;
	/// exceptions are logged and go no further.
	/// </summary>
	private int StreamCallback(mainMsg nMainMsg, int nSubMsg, uint nSymbolId, string sSymbols, int nSymCount, IntPtr pData, byte bDocId)
	{
		try
		{
			mLockStreamCallback.AcquireWriterLock();
			try
			{
				if(nMainMsg == mainMsg.NEXX_NXX_ADMIN)
				{
					OnAdmin((subMsgAdmin)nSubMsg, true);
				}
				else if(nMainMsg == mainMsg.NEXX_NXX_STREAM)
				{
					switch((subMsgStream)nSubMsg)
					{
						case subMsgStream.NEXX_SS_STREAM_TRADE:
							mtTrade = (NEXX_SType_Trade)Marshal.PtrToStructure(pData, typeof(NEXX_SType_Trade));
							ProcessTrade(nSymbolId);
							break;
						case subMsgStream.NEXX_SS_STREAM_BBOQUOTE:
							mtBBOQuote = (NEXX_SType_BBOQuote)Marshal.PtrToStructure(pData, typeof(NEXX_SType_BBOQuote));
							ProcessQuote(nSymbolId);
							break;
						case subMsgStream.NEXX_SS_INTERESTSET:
							// Maps the server's id to the symbol found by its string. The event is
							// set even when no symbol matches, so SetDelInterestTimer stops
							// waiting.
							ServerSymbol oServerSymbol = GetServerSymbolBySymbolString(sSymbols);
							if(oServerSymbol != null)
							{
								mlistSymbolsLock.AcquireWriterLock();
								try { mlistServerSymbolsByServerId[(int)nSymbolId] = oServerSymbol; }
								finally { mlistSymbolsLock.ReleaseWriterLock(); }
								oServerSymbol.SetNewServerId((int)nSymbolId);
							}
							meventInterestSet.Set();
							break;
						case subMsgStream.NEXX_SS_INTERESTSETERROR:
							RTUtils.Log("{0}: interest not set.", sSymbols);
							// The client learns that the symbol is invalid, and the event is still
							// set so the waiter isn't held until the timeout.
							oServerSymbol = GetServerSymbolBySymbolString(sSymbols);
							if(oServerSymbol != null && Client != null)
								oServerSymbol.PublishSymbolError(Client, enuErrorCode.enuErrorInvalidSymbol);
							meventInterestSet.Set();
							break;
						case subMsgStream.NEXX_SS_INTERESTDEL:
							mlistSymbolsLock.AcquireWriterLock();
							// Removing the mapping means later trades or quotes for this id find
							// no symbol and are skipped.
							try { mlistServerSymbolsByServerId.Remove((int)nSymbolId); }
							finally { mlistSymbolsLock.ReleaseWriterLock(); }
							meventInterestDeleted.Set();
							break;
					}
				}
			}
			finally
			{
				mLockStreamCallback.ReleaseWriterLock();
			}
		}
		catch(System.Exception exc)
		{
			RTUtils.LogException(exc, true);
		}
		return 0;
	}

	/// <summary>
	/// Handles admin messages like StreamCallback does. Bar-data sub-messages other than bar info
	/// and the minute tick are passed to ProcessBarDataError.
	/// </summary>
	private int HistoryCallback(mainMsg nMainMsg, int nSubMsg, uint nSymbolId, string sSymbols, int nSymCount, IntPtr pData, byte bDocId)
	{
		try
		{
			mLockHistoryCallback.AcquireWriterLock();
			try
			{
				if(nMainMsg == mainMsg.NEXX_NXX_ADMIN)
				{
					OnAdmin((subMsgAdmin)nSubMsg, false);
				}
				else if(nMainMsg == mainMsg.NEXX_NXX_BARDATA)
				{
					if(nSubMsg == (int)subMsgHistory.NEXX_BD_BARDATAINFO)
					{
						ProcessBarData((NEXX_BType_BarData)Marshal.PtrToStructure(pData, typeof(NEXX_BType_BarData)));
					}
					else if(nSubMsg == (int)subMsgHistory.NEXX_BD_MINUTETICK)
					{
						// The server's own date and time.
						NEXX_NXXType_LargeDate tTime = (NEXX_NXXType_LargeDate)Marshal.PtrToStructure(pData, typeof(NEXX_NXXType_LargeDate));
						// ProcessTrade builds each trade's time from this date plus the trade
						// header's time of day. The Unspecified kind is kept until
						// DateTimeToLocal.
						mdServerDate = new DateTime(tTime.Year, tTime.Month, tTime.Day, tTime.Hour, tTime.Min, tTime.Sec, DateTimeKind.Unspecified);
						mdLastMinuteTickReceived = DateTime.Now;
					}
					else
					{
						ProcessBarDataError((subMsgHistory)nSubMsg, sSymbols);
					}
				}
			}
			finally
			{
				mLockHistoryCallback.ReleaseWriterLock();
			}
		}
		catch(System.Exception exc)
		{
			RTUtils.LogException(exc, true);
		}
		return 0;
	}

	/// <summary>
	/// READY from both servers connects the feed; a disconnect that the feed didn't ask for is
	/// passed on; any other answer refuses the connection.
	/// </summary>
	private void OnAdmin(subMsgAdmin nMsg, bool bStream)
	{
		IOTRealTimeClient oClient = Client;
		switch(nMsg)
		{
			case subMsgAdmin.NEXX_NXX_READY:
				if(bStream)
					StreamServerConnected = true;
				else
					HistoryServerConnected = true;
				// The !Connected test keeps HandleConnect and the client calls to once per
				// connection, even if a server sends READY again.
				if(StreamServerConnected && HistoryServerConnected && !Connected)
				{
					Connected = true;
					HandleConnect();
					OnStatusMessage("Connected to the data servers.");
					if(oClient != null)
					{
						oClient.OnLogon(enuErrorCode.enuSuccess);
						oClient.OnConnect();
					}
				}
				break;
			case subMsgAdmin.NEXX_NXX_DISCONNECT:
			case subMsgAdmin.NEXX_NXX_CONNECTIONLOST:
				// The flag is cleared and the event is set in every case, so a waiting Stop call
				// can finish.
				bool bProgrammatic;
				if(bStream)
				{
					bProgrammatic = mbStreamProgrammaticDisconnect;
					StreamServerConnected = false;
					meventStreamDisconnected.Set();
				}
				else
				{
					bProgrammatic = mbHistoryProgrammaticDisconnect;
					HistoryServerConnected = false;
					meventHistoryDisconnected.Set();
				}
				// Only a disconnect the feed did not ask for, and only while connected, reaches
				// the client. Clearing Connected lets the next pair of READY messages connect
				// again.
				if(!bProgrammatic && Connected)
				{
					Connected = false;
					if(oClient != null)
						oClient.OnDisconnect(bStream ? enuErrorCode.enuErrorDisconnectedFromStreamingServer : enuErrorCode.enuErrorDisconnectedFromHistoryServer);
				}
				break;
			case subMsgAdmin.NEXX_NXX_BADLOGIN:
			case subMsgAdmin.NEXX_NXX_BADUSER:
				// Marked non-recoverable before ConnectFailed reports the error.
				NonRecoverableError = true;
				ConnectFailed(bStream, enuErrorCode.enuErrorWrongUserNamePassword);
				break;
			default:
				// Every other admin message is reported as server not available.
				ConnectFailed(bStream, enuErrorCode.enuErrorServerNotAvailable);
				break;
		}
	}

	/// <summary>
	/// A trade: the symbol's session prices as its flags set them, then the trade fields to every
	/// client symbol of it (fields in ascending order).
	/// </summary>
	private void ProcessTrade(uint nServerId)
	{
		// An id with no mapped symbol (interest not yet set, or already deleted) is ignored.
		ServerSymbol oServerSymbol = GetServerSymbolByServerId((int)nServerId);
		if(oServerSymbol == null)
			return;

		// The first trade since OpenPriceSet was cleared sets the open even without the SETOPEN
		// flag.
		if((mtTrade.PriceFlags & priceFlags.NEXX_PFLAG_SETOPEN) != 0 || !oServerSymbol.OpenPriceSet)
		{
			oServerSymbol.OpenPrice = mtTrade.Price;
			oServerSymbol.OpenPriceSet = true;
		}
		if((mtTrade.PriceFlags & priceFlags.NEXX_PFLAG_SETHIGH) != 0)
			oServerSymbol.HighPrice = mtTrade.Price;
		if((mtTrade.PriceFlags & priceFlags.NEXX_PFLAG_SETLOW) != 0)
			oServerSymbol.LowPrice = mtTrade.Price;
		if((mtTrade.PriceFlags & priceFlags.NEXX_PFLAG_SETLAST) != 0)
			oServerSymbol.LastPrice = mtTrade.Price;
		oServerSymbol.Volume = (uint)mtTrade.TotalVolume;
		// Without the SETLAST flag, LastPrice keeps its earlier value, and the net change is
		// worked out from that.
		oServerSymbol.CalcNetChange(oServerSymbol.LastPrice);
		oServerSymbol.LastTradeAt = DateTime.Now;

		// Example: with the server day at 00:00 and a header of 14:30:05.250, the trade time is
		// 14:30:05.250 that day, then converted by DateTimeToLocal.
		DateTime dTradeAt = DateTimeToLocal(mdServerDate.Date.Add(new TimeSpan(0, mtTrade.Header.Hour, mtTrade.Header.Min, mtTrade.Header.Sec, mtTrade.Header.MSec)));
		// The count of 9 matches the length of both arrays, and the two arrays pair by position.
		oServerSymbol.PublishFields(Client, 9,
			new enuField[] { enuField.enuFieldOpen, enuField.enuFieldHigh, enuField.enuFieldLow, enuField.enuFieldLast, enuField.enuFieldVolume, enuField.enuFieldTradeSize, enuField.enuFieldTradeTime, enuField.enuFieldNet, enuField.enuFieldNetPct },
			new object[] { oServerSymbol.OpenPrice, oServerSymbol.HighPrice, oServerSymbol.LowPrice, oServerSymbol.LastPrice, (long)oServerSymbol.Volume, (int)mtTrade.Size, dTradeAt, oServerSymbol.Net, oServerSymbol.NetPct },
			false);

		// Lag is the local time now minus the trade time, in ms. It adds to both the running total
		// and the interval sum that TracingTimer averages.
		long lLagging = (long)(DateTime.Now - dTradeAt).TotalMilliseconds;
		mnNumTradesTotal++;
		mnNumTradesInterval++;
		mlLaggingTotal += lLagging;
		mlLaggingInterval += lLagging;
	}

	private void ProcessQuote(uint nServerId)
	{
		ServerSymbol oServerSymbol = GetServerSymbolByServerId((int)nServerId);
		if(oServerSymbol == null)
			return;

		// The bid indicator is worked out from the new bid before it is published with the quote.
		oServerSymbol.CalcBidIndicator(mtBBOQuote.Bid);
		oServerSymbol.LastQuoteAt = DateTime.Now;
		oServerSymbol.PublishFields(Client, 5,
			new enuField[] { enuField.enuFieldBid, enuField.enuFieldAsk, enuField.enuFieldBidSize, enuField.enuFieldAskSize, enuField.enuFieldBidIndicator },
			new object[] { mtBBOQuote.Bid, mtBBOQuote.Ask, mtBBOQuote.Bidsize, mtBBOQuote.Asksize, oServerSymbol.BidIndicator },
			false);
	}
	#endregion

	#region Interest
	/// <summary>
	/// Queues a symbol's interest for the timer to send (0 deletes it); the latest request goes
	/// first, and a symbol queued again keeps one entry with the latest interest.
	/// </summary>
	private void QueueSetInterest(Symbol symbol, byte nInterest)
	{
		moSetDelInterestLock.AcquireWriterLock();
		try
		{
			SymbolSetInterest oSetInterest;
			if(!moSetInterestSymbolsBySymbolId.TryGetValue(symbol.VendorSymbolId, out oSetInterest))
			{
				oSetInterest = new SymbolSetInterest(symbol);
				oSetInterest.PrevInterest = symbol.CurrentInterest;
				moSetInterestSymbolsBySymbolId.Add(symbol.VendorSymbolId, oSetInterest);
			}
			oSetInterest.Symbol = symbol;
			oSetInterest.Interest = nInterest;
			oSetInterest.Priority = --mnLastInterestPriority;
			mbNewSymbolInterest = true;
		}
		finally
		{
			moSetDelInterestLock.ReleaseWriterLock();
		}
	}

	/// <summary>
	/// Sends the queued interest to the stream server, one symbol at a time, each waiting for the
	/// server's answer; a symbol with interest set gets its day's statistics requested.
	/// </summary>
	private void SetDelInterestTimer(object state)
	{
		if(mbSetDelInterestTimer)
			return;
		mbSetDelInterestTimer = true;
		try
		{
			NxStream oStream = moStream;
			if(oStream == null || !StreamServerConnected)
				return;

			List<SymbolSetInterest> listInterest;
			moSetDelInterestLock.AcquireWriterLock();
			try
			{
				if(!mbNewSymbolInterest)
					return;
				// The queue is copied and cleared under the lock and sent outside it. Interest
				// queued during the sending waits for the next tick.
				listInterest = new List<SymbolSetInterest>(moSetInterestSymbolsBySymbolId.Values);
				moSetInterestSymbolsBySymbolId.Clear();
				mbNewSymbolInterest = false;
			}
			finally
			{
				moSetDelInterestLock.ReleaseWriterLock();
			}
			listInterest.Sort((a, b) => a.Priority.CompareTo(b.Priority));

			foreach(SymbolSetInterest oSetInterest in listInterest)
			{
				Symbol oSymbol = oSetInterest.Symbol;
				if(oSetInterest.Interest == 0)
				{
					// Each event is reset before its call, so an answer left over from an earlier
					// symbol cannot end this wait.
					meventInterestDeleted.Reset();
					oStream.DelInterest(oSymbol.VendorSymbolId);
					// On a timeout the change is only logged; the symbol's interest is still
					// recorded as changed.
					if(!meventInterestDeleted.WaitOne(mnSetInterestTimeout, false))
						RTUtils.Log("{0}: interest delete timeout.", oSymbol.VendorSymbolId);
					oSymbol.CurrentInterest = 0;
					oSymbol.InterestDeletedTime = DateTime.Now;
					continue;
				}
				meventInterestSet.Reset();
				oSymbol.CurrentInterest = oSetInterest.Interest;
				oStream.SetInterest(oSymbol.VendorSymbolId, oSetInterest.Interest);
				if(!meventInterestSet.WaitOne(mnSetInterestTimeout, false))
				{
					RTUtils.Log("{0}: interest set timeout.", oSymbol.VendorSymbolId);
				}
				else if(!oSymbol.Invalid && !oSymbol.StatsCompleted && !oSymbol.StatsPending)
				{
					oSymbol.StatsPending = true;
					QueueDataRequest(oSymbol, DateTime.Today.AddDays(-10), DateTime.MinValue, 0, enuPeriodicity.enuPeriodDaily, 1, 1, false, true, false, false).InternalUse = true;
				}
			}
			mdLastCheckedInterest = DateTime.Now;
		}
		catch(ThreadAbortException)
		{
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
		finally
		{
			mbSetDelInterestTimer = false;
		}
	}
	#endregion

	#region Bar requests
	/// <summary>
	/// Sends the queued bar requests to the history server, at most MAX_ACTIVE_DATA_REQUESTS at a
	/// time; one unanswered for the timeout is sent again, up to three times, then fails.
	/// </summary>
	private void RequestDataThread()
	{
		ManualResetEvent eventTerminate = meventTerminate;
		try
		{
			while(!eventTerminate.WaitOne(100, false))
			{
				if(!HistoryServerConnected)
					continue;

				List<DataRequest> listDone = new List<DataRequest>();
				List<DataRequest> listSend = new List<DataRequest>();
				int nActive = 0;
				mlistDataRequestsLock.AcquireReaderLock();
				try
				{
					// Requests are sorted under the reader lock; they are removed and sent after
					// it is released. Active means in progress and not yet past
					// m_dataRequestTimeout.
					foreach(DataRequest oRequest in mlistDataRequests.Values)
					{
						if(oRequest.Completed || oRequest.Canceled || oRequest.Invalid)
							listDone.Add(oRequest);
						else if(!oRequest.InProgress)
							listSend.Add(oRequest);
						else if((DateTime.Now - oRequest.LastChecked).TotalSeconds > m_dataRequestTimeout)
							listSend.Add(oRequest);
						else
							nActive++;
					}
				}
				finally
				{
					mlistDataRequestsLock.ReleaseReaderLock();
				}

				foreach(DataRequest oRequest in listDone)
					RemoveDataRequest(oRequest.Id);

				foreach(DataRequest oRequest in listSend)
				{
					// Example: with a limit of 4 and 3 active, only the first waiting request goes
					// out this pass; the rest wait for the next one.
					if(nActive >= MAX_ACTIVE_DATA_REQUESTS)
						break;
					// NumTrials < 3 allows three sends. A fourth try, or a send that fails,
					// removes the request and publishes an error to the client.
					if(oRequest.NumTrials < 3 && RequestNanexxData(oRequest, oRequest.ServerEndDate, false))
					{
						nActive++;
						continue;
					}
					RTUtils.Log("{0} {1}/{2}: data request failed.", oRequest.Symbol.SymbolId, oRequest.Periodicity, oRequest.Compression);
					RemoveDataRequest(oRequest.Id);
					oRequest.PublishError(Client);
				}
			}
		}
		catch(ThreadAbortException)
		{
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
	}

	/// <summary>
	/// Asks the history server for a request's bars up to dEndDate (a follow-up asks for the bars
	/// before the ones received); the request's own end date only if the feed uses it.
	/// </summary>
	private bool RequestNanexxData(DataRequest dataRequest, DateTime dEndDate, bool bFollowUp)
	{
		try
		{
			NxHistory oHistory = moHistory;
			if(oHistory == null || !HistoryServerConnected)
				return false;

			dataRequest.InProgress = true;
			dataRequest.LastChecked = DateTime.Now;
			if(!bFollowUp)
				dataRequest.NumTrials++;

			// DateTime.MinValue is passed as the stop date when this is neither a follow-up nor a
			// request that uses its end date.
			DateTime dStop = (bFollowUp || dataRequest.UseEndDate) ? dEndDate : DateTime.MinValue;
			// Bars are always asked for split-adjusted. The bar count is 0 unless the request sets
			// UseNumBarsRequested. True only when RequestBars returns 0.
			return oHistory.RequestBars(dataRequest.Symbol.VendorSymbolId, TimeFrameToNanexx(dataRequest.Periodicity, dataRequest.DownloadCompression),
				(uint)historyFlags.NEXX_BARFLAG_SPLITADJUST, dataRequest.UseNumBarsRequested ? (uint)dataRequest.NumBarsExpected : 0,
				dataRequest.ServerStartDate, dStop, dataRequest.Id) == 0;
		}
		catch(System.Exception exc)
		{
			RTUtils.LogException(exc, false);
			return false;
		}
	}
	#endregion

	private void TracingTimer(object state)
	{
		// Skips a tick while an earlier one is still logging.
		if(mbInTracingTimer)
			return;
		mbInTracingTimer = true;
		try
		{
			// Example: 200 trades in total and 50 since the last log, with an interval lag sum of
			// 5000 ms, log an interval average of 100 ms. A zero count logs 0 rather than
			// dividing.
			int nInterval = mnNumTradesInterval;
			modUtilityMain.goRTTracing.TraceInfo("{0} trades, {1} since {2}; lagging {3} ms on average, {4} ms since; {5} data requests pending.",
				mnNumTradesTotal, nInterval, mdLastLogTime, mnNumTradesTotal == 0 ? 0 : mlLaggingTotal / mnNumTradesTotal,
				nInterval == 0 ? 0 : mlLaggingInterval / nInterval, NumDataRequestsPending);
			// Only the interval counters are reset; the totals keep growing across the session.
			mnNumTradesInterval = 0;
			mlLaggingInterval = 0;
			mdLastLogTime = DateTime.Now;
		}
		catch(System.Exception exc)
		{
			modOTError.LogError(exc, exc.GetHashCode(), exc.Message, exc.StackTrace, true);
		}
		finally
		{
			mbInTracingTimer = false;
		}
	}
}
