/*
 * Buffers real-time notifications from a data source and delivers them to one subscriber on the
 * thread that built the manager. The source calls the IOTRealTimeClient callbacks, which wrap each
 * notification in an EventBase subclass and append it, under a per-level lock, to one of two
 * queues; queue 0 is drained first. Field changes are merged per symbol into one
 * EventMultiFieldChange, found through a parallel dictionary. A timer swaps each queue out and
 * pushes its events through frmThreadSynch.Invoke to SendEventDelegate, which calls the event's
 * Send. CreateObject must run before Initialize.
 */
using ZenveLor;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Runtime.InteropServices;

using VelnoMex;

/// <summary>
/// Base of the queued notifications. The constructor keeps only the symbol handle, and Send replays
/// the notification onto a subscriber; events not tied to a symbol use handle 0.
/// </summary>
abstract class EventBase
{
	protected int mnSymbolHandle;
	/// <summary>
	/// SetSymbolPriority uses this to find a symbol's events, and ProcessEvents uses it to
	/// re-register merged field changes, skipping handle 0 there.
	/// </summary>
	public int SymbolHandle
	{
		get
		{
			return mnSymbolHandle;
		}
	}

    public EventBase(ushort priority, uint sequenceNumber, int symbolHandle)
    {
        mnSymbolHandle = symbolHandle;
    }

    public abstract void Send(IRTManagerEvents oClient);
}

/// <summary>
/// Identifies its symbol by country, exchange, symbol and bar setting rather than by handle, so its
/// handle is 0.
/// </summary>
class EventServerCorrection : EventBase
{
	private string msCountry;
	private string msExchange;
	private enuSymbolType mnSymbolType;
	private string msSymbol;
	private enuPeriodicity mnPeriodicity;
	private short mnCompression;

    public EventServerCorrection(ushort priority, uint sequenceNumber, string sCountry, string sExchange, enuSymbolType nSymbolType, string sSymbol, enuPeriodicity nPeriodicity, short nCompression)
        : base( priority, sequenceNumber, 0)
    {
        msCountry = sCountry;
        msExchange = sExchange;
        mnSymbolType = nSymbolType;
        msSymbol = sSymbol;
        mnPeriodicity = nPeriodicity;
        mnCompression = nCompression;
    }

	public override void Send(IRTManagerEvents oClient)
	{
		oClient.OnServerCorrection(msCountry, msExchange, mnSymbolType, msSymbol, mnPeriodicity, mnCompression);
	}
}

class EventDisconnect : EventBase
{
	private enuErrorCode mnError;
    public EventDisconnect(ushort priority, uint sequenceNumber, enuErrorCode nError)
        : base(priority, sequenceNumber,0)
    {
        mnError = nError;
    }

	public override void Send(IRTManagerEvents oClient)
	{
		oClient.OnDisconnect(mnError);
	}
}

class EventConnect : EventBase
{
    public EventConnect(ushort priority, uint sequenceNumber)
        : base(priority, sequenceNumber, 0)
    {
    }

	public override void Send(IRTManagerEvents oClient)
	{
		oClient.OnConnect();
	}
}

/// <summary>
/// Holds one batch of bars. Dates arrive as OLE automation doubles and are converted once, when
/// queued, so the subscriber receives DateTime values; the price, volume and open-interest arrays
/// keep the references the caller passed.
/// </summary>
class EventDataChange : EventBase
{
	private enuPeriodicity mnPeriodicity;
	private short mnCompression;
	private int mnNumRecs;
	private DateTime[] madDateTime;
	private float[] mafOpen;
	private float[] mafHigh;
	private float[] mafLow;
	private float[] mafClose;
	private float[] mafVolume;
	private float[] mafOpenInt;
	private bool mbEndOfData;
	private bool mbCorrection;

    public EventDataChange(ushort priority, uint sequenceNumber, int nSymbolHandle, enuPeriodicity nPeriodicity, short nCompression, int nNumRecs, double[] adDateTime, float[] afOpen, float[] afHigh, float[] afLow, float[] afClose, float[] afVolume, float[] afOpenInt, bool bEndOfData, bool bCorrection)
        : base(priority, sequenceNumber, nSymbolHandle)
    {
        mnPeriodicity = nPeriodicity;
        mnCompression = nCompression;
        mnNumRecs = nNumRecs;
        // Only the first nNumRecs dates are converted, so adDateTime must hold at least that many
        // or the loop throws. Example: 2.25 becomes two days and six hours after the OLE base
        // date.
        madDateTime = new DateTime[nNumRecs];
        for (int i = 0; i < nNumRecs; i++)
            madDateTime[i] = DateTime.FromOADate(adDateTime[i]);
        mafOpen = afOpen;
        mafHigh = afHigh;
        mafLow = afLow;
        mafClose = afClose;
        mafVolume = afVolume;
        mafOpenInt = afOpenInt;
        mbEndOfData = bEndOfData;
        mbCorrection = bCorrection;
    }

	public override void Send(IRTManagerEvents oClient)
	{
        oClient.OnDataChange(mnSymbolHandle, mnPeriodicity, mnCompression, mnNumRecs, madDateTime, mafOpen, mafHigh, mafLow, mafClose, mafVolume, mafOpenInt, mbEndOfData, mbCorrection);
	}
}

/// <summary>
/// Collects every field update for one symbol between deliveries so the subscriber gets them in one
/// call. Its own reader/writer lock serializes Add, InsertFront and Send on the array.
/// </summary>
class EventMultiFieldChange : EventBase
{
	/// <summary>
	/// Count of valid entries; matFieldChanges can be longer, with spare slots past this count.
	/// </summary>
	private int mnNumFieldChanges;

	private t_RTFieldChange[] matFieldChanges;
	private ReaderWriterLock mlockFieldChanges;

    public EventMultiFieldChange(ushort priority, uint sequenceNumber, int nSymbolHandle)
        : base(priority, sequenceNumber, nSymbolHandle)
    {
        // Starts with one slot; Add grows it in steps of 16.
        matFieldChanges = new t_RTFieldChange[1];
        mnNumFieldChanges = 0;
        mlockFieldChanges = new ReaderWriterLock();
    }

	public void Add(short nNumFields, enuField[] anFields, object[] aoValues, bool bCorrection)
	{
		mlockFieldChanges.AcquireWriterLock(-1);
		try
		{
			// Grows only when full. Example: with 1 slot holding 1 entry, the next Add resizes to
			// 17 slots, so 16 more fit before another resize.
			if (mnNumFieldChanges >= matFieldChanges.Length)
			{
				Array.Resize<t_RTFieldChange>(ref matFieldChanges, mnNumFieldChanges + 16);
			}

			matFieldChanges[mnNumFieldChanges].nNumFields = nNumFields;
			matFieldChanges[mnNumFieldChanges].anFields = anFields;
			matFieldChanges[mnNumFieldChanges].aoValues = aoValues;
			matFieldChanges[mnNumFieldChanges].bCorrection = bCorrection;
			mnNumFieldChanges++;
		}
		finally
		{
			mlockFieldChanges.ReleaseWriterLock();
		}
	}

	/// <summary>
	/// Puts another event's entries ahead of this one's, keeping the older changes first. Example:
	/// this holds 2 entries and the other 3; the array becomes 5 long, this event's entries move to
	/// slots 3 and 4, the other's fill slots 0 to 2, and the count becomes 5.
	/// </summary>
	public void InsertFront(EventMultiFieldChange multiFieldEvent)
	{
		mlockFieldChanges.AcquireWriterLock(-1);
		try
		{
			Array.Resize<t_RTFieldChange>(ref matFieldChanges, mnNumFieldChanges + multiFieldEvent.mnNumFieldChanges);

			// Own entries are shifted first, before they would be overwritten; Array.Copy handles
			// an overlap within one array as if the source were copied aside.
			Array.Copy(matFieldChanges, 0, matFieldChanges, multiFieldEvent.mnNumFieldChanges, mnNumFieldChanges);
			Array.Copy(multiFieldEvent.matFieldChanges, 0, matFieldChanges, 0, multiFieldEvent.mnNumFieldChanges);

			mnNumFieldChanges += multiFieldEvent.mnNumFieldChanges;
		}
		finally
		{
			mlockFieldChanges.ReleaseWriterLock();
		}
	}

	/// <summary>
	/// The array goes out together with the count, so the receiver must read only the first
	/// mnNumFieldChanges entries. The count is zeroed afterwards, even if the subscriber throws, so
	/// a reused event starts over at slot 0 and overwrites the old entries.
	/// </summary>
	public override void Send(IRTManagerEvents oClient)
	{
		mlockFieldChanges.AcquireReaderLock(-1);
		try
		{
			oClient.OnMultiFieldChange(mnSymbolHandle, mnNumFieldChanges, matFieldChanges);
		}
		finally
		{
			mnNumFieldChanges = 0;
			mlockFieldChanges.ReleaseReaderLock();
		}
	}
}

class EventError : EventBase
{
	private enuErrorCode mnErrorCode;
	private string msErrorDescription;
	private string msErrorSource;

    public EventError(ushort priority, uint sequenceNumber, enuErrorCode nErrorCode, string sErrorDescription, string sErrorSource)
        : base(priority, sequenceNumber, 0)
    {
        mnErrorCode = nErrorCode;
        msErrorDescription = sErrorDescription;
        msErrorSource = sErrorSource;
    }

	public override void Send(IRTManagerEvents oClient)
	{
		oClient.OnError(mnErrorCode, msErrorDescription, msErrorSource);
	}
}

/// <summary>
/// Registered for COM under this ProgId and fixed class GUID, so the manager can be created by
/// name.
/// </summary>
[ProgId("VTRTManager50.RTManager")]
[Guid("973E84FE-D258-467E-AA63-90F801873DC6")]
public class RTManager : IOTRealTimeClient
{
	/// <summary>
	/// Receives every delivered event; null between EventsUnsubscribe and the next EventsSubscribe.
	/// </summary>
	private IRTManagerEvents moSubcriber;

	/// <summary>
	/// Set by CreateObject. Methods that call it without a null check log the exception and return
	/// their default value while it is null.
	/// </summary>
	private IOTRealTimeV2 moRTObject;
	/// <summary>
	/// Returned by Advise and handed back to Unadvise in DestroyObject.
	/// </summary>
	private int mnAdviseCookie;

	private bool mbInitialized;
	/// <summary>
	/// Set by Terminate before anything is torn down, so a running delivery loop and
	/// SendEventDelegate stop early; Initialize clears it.
	/// </summary>
	private bool mbTerminating;
	/// <summary>
	/// Read from DEBUG.INI in Initialize. When true, every field change goes to queue 0,
	/// SetSymbolPriority does nothing, and the timer no longer holds back queue 1 while queue 0 has
	/// events.
	/// </summary>
	private bool mbEventsPriorityDisabled;

	/// <summary>
	/// Interface-typed reference to this object, passed to Advise by ref.
	/// </summary>
	private IOTRealTimeClient moThis;

	private bool mbEnabled;
	private bool mbPaused;
    private bool mbUIDetectorFeatureEnabled = false;
    private bool mbEnableFastNotify = false;

	private CNSLock mflagsLock;

	/// <summary>
	/// Parallel arrays indexed by priority level: the event queue, a map from symbol handle to that
	/// queue's merged field-change event, and the lock guarding both.
	/// </summary>
	private List<EventBase>[] maListEvents;
	private Dictionary<int, EventMultiFieldChange>[] maListSymbolEvents;
	private CNSLock[] maListEventsLock;
    
    /// <summary>
    /// Built as 1&gt;&gt;i in the constructor, so index 0 holds 1 and index 1 holds 0; these values
    /// are passed to the event constructors as their priority argument.
    /// </summary>
    ushort[] manPriorityMask;

	/// <summary>
	/// Keeps ProcessEventsTimer from overlapping itself, because the timer fires every 100 ms
	/// whether or not the previous run has finished.
	/// </summary>
	private bool mbProcessingEvents;
	private Timer moProcessEventsTimer;

    /// <summary>
    /// Its window lets Invoke run deliveries on the thread that constructed the manager.
    /// </summary>
    private frmThreadSynch mThreadSynch;

	private delegate void DelegateSendEvent(EventBase oEvent);
	private DelegateSendEvent moDelSendEvent;

    /// <summary>
    /// Queue indices: 0 is the highest level and is drained first, 1 is the lowest.
    /// </summary>
    private int mnPriorityLowest = 1;
    private int mnPriorityHighest = 0;
    /// <summary>
    /// Tracked even while disabled. When false, a pause during delivery drops the undelivered rest
    /// instead of requeueing it.
    /// </summary>
    private bool mbConnected = false;

	/// <summary>
	/// Every per-priority array is sized 2, one slot per level, and the loops elsewhere follow
	/// their Length.
	/// </summary>
	public RTManager()
	{
		try
		{
			moThis = this;

			maListSymbolEvents = new Dictionary<int, EventMultiFieldChange>[2];
			maListEvents = new List<EventBase>[2];
			maListEventsLock = new CNSLock[2];
            manPriorityMask = new ushort[2];
			for (int i = 0; i < maListEvents.Length; i++)
			{
				maListSymbolEvents[i] = new Dictionary<int, EventMultiFieldChange>(500);
				maListEvents[i] = new List<EventBase>(500);
				maListEventsLock[i] = new CNSLock("", "RTManager_ListEventsLock", 5000);
                manPriorityMask[i]=(ushort)(1>>i);
			}

			mflagsLock = new CNSLock("", "RTManager_FlagsLock", 5000);

			mbEnabled = true;
			mbPaused = false;
            mThreadSynch = new frmThreadSynch();
            // Invoke needs the form's window: made now, on the thread that creates the manager.
            IntPtr hWnd = mThreadSynch.Handle;
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// Empty until CreateObject has set the source.
	/// </summary>
	public string VendorName
	{
		get
		{
			if (moRTObject == null)
				return "";

			return moRTObject.VendorName;
		}
	}

	public bool UIDetectorFeatureEnabled
	{
		get
		{
			return mbUIDetectorFeatureEnabled;
		}
		set
		{
			mbUIDetectorFeatureEnabled = value;
		}
	}

	/// <summary>
	/// Checked by the queueing callbacks; when false, new notifications are dropped, and
	/// ProcessEvents returns, leaving the rest of its snapshot undelivered.
	/// </summary>
	public bool Enabled
	{
		get
		{
			mflagsLock.AcquireReaderLock();
			try
			{
				return mbEnabled;
			}
			finally
			{
				mflagsLock.ReleaseReaderLock();
			}
		}
		set
		{
			mflagsLock.AcquireWriterLock();
			try
			{
				mbEnabled = value;
			}
			finally
			{
				mflagsLock.ReleaseWriterLock();
			}
		}
	}

	/// <summary>
	/// When set, timer ticks are skipped and a delivery run in progress puts its undelivered events
	/// back into the live queue.
	/// </summary>
	public bool Paused
	{
		get
		{
			mflagsLock.AcquireReaderLock();
			try
			{
				return mbPaused;
			}
			finally
			{
				mflagsLock.ReleaseReaderLock();
			}
		}
		set
		{
			mflagsLock.AcquireWriterLock();
			try
			{
				mbPaused = value;
			}
			finally
			{
				mflagsLock.ReleaseWriterLock();
			}
		}
	}

	/// <summary>
	/// Unlocked read of the flag ProcessEventsTimer holds while draining.
	/// </summary>
	public bool IsProcessingEvents
	{
		get
		{
			return mbProcessingEvents;
		}
	}

	/// <summary>
	/// False when no source exists or the query throws.
	/// </summary>
	public bool Connected(enuService nServiceType)
	{
		try
		{
			if (moRTObject == null)
				return false;

			return moRTObject[nServiceType];
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
			return false;
		}
	}

	/// <summary>
	/// Sum of both queues' lengths, read without taking their locks.
	/// </summary>
	public int NumEvents
	{
		get
		{
			int numEvents = 0;
			for (int i = 0; i < maListEvents.Length; i++)
				numEvents += maListEvents[i].Count;

			return numEvents;
		}

	}

	/// <summary>
	/// Always DateTime.MinValue.
	/// </summary>
	public DateTime OldestQueItem
	{
		get
		{
			return DateTime.MinValue;
		}
	}

	/// <summary>
	/// Every output defaults to N/A and is overwritten only when the source's exact runtime type is
	/// RTNanexx; a subclass would not match the GetType comparison.
	/// </summary>
	public void GetSessionInfo(ref string sAPIVersion, ref string sStreamingServer, ref string sHistoryServer, ref string sCompositeServer)
	{
		try
		{
			sAPIVersion = "N/A";
			sStreamingServer = "N/A";
			sHistoryServer = "N/A";
			sCompositeServer = "N/A";

			if (moRTObject != null && moRTObject.GetType() == typeof(RTNanexx))
				((RTNanexx)moRTObject).GetSessionInfo(ref sAPIVersion, ref sStreamingServer, ref sHistoryServer, ref sCompositeServer);
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// A non-empty sAssembly is loaded from the application folder and sObject is created from it;
	/// an empty one creates sObject through modRTManager.COMCreateObject. The manager then
	/// registers itself as the source's client.
	/// </summary>
	public void CreateObject(string sAssembly, string sObject)
	{
		try
		{
			moDelSendEvent = new DelegateSendEvent(SendEventDelegate);
			if (sAssembly.Length > 0)
			{
				moRTObject = (IOTRealTimeV2)System.Activator.CreateInstanceFrom(modAppUtils.AppPath + "\\" + sAssembly, sObject).Unwrap();
			}
			else
			{
				moRTObject = (IOTRealTimeV2)modRTManager.COMCreateObject(sObject);
			}

            mbEnableFastNotify = moRTObject.EnableFastNotify;
			mnAdviseCookie = moRTObject.Advise(ref moThis, -1);
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// Terminate runs first, while the source and its cookie are still valid; only then is the
	/// client registration removed.
	/// </summary>
	public void DestroyObject()
	{
		try
		{
			if (moRTObject != null)
			{
				Terminate();

				moRTObject.Unadvise(mnAdviseCookie);
				moRTObject = null;
			}
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// Any previous session is torn down first. The delivery timer starts (first tick after 500 ms,
	/// then every 100 ms) before the source is initialized, and mbInitialized is set last, so
	/// SendEventDelegate drops events until then. CreateObject must have run, or the null source
	/// throws and the error is logged.
	/// </summary>
	public void Initialize(string sHost, string sUser, string sPassword, short nTimeOut)
	{
		try
		{
			Terminate();

			mbTerminating = false;
			// Terminate let go of the delivery delegate: it is made again for this session.
			moDelSendEvent = new DelegateSendEvent(SendEventDelegate);
			moProcessEventsTimer = new Timer(new TimerCallback(ProcessEventsTimer), null, 500, 100);

			moRTObject.Initialize(sHost, sUser, sPassword, nTimeOut);

			mbEventsPriorityDisabled = CIni.LoadStringBooleanFromIni(modAppUtils.UserAppPath + "\\DEBUG.INI", "General", "EventsPriorityDisabled", false);

			mbInitialized = true;
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);

		}
	}

	/// <summary>
	/// Does nothing unless a session is initialized.
	/// </summary>
	public void Terminate()
	{
		try
		{
			if (mbInitialized == false)
				return;

			// Raised first so a delivery loop on the timer thread breaks out and SendEventDelegate
			// drops what is already being invoked.
			mbTerminating = true;
			if (moRTObject != null)
			{
				moRTObject.Terminate();
			}

			// Disposing the timer stops further ticks; the delegate is dropped with it, and
			// Initialize makes a new one.
			if (moProcessEventsTimer != null)
			{
				AutoResetEvent autoEvent = new AutoResetEvent(false);
				moProcessEventsTimer.Dispose(autoEvent);
				autoEvent.Close();
				moProcessEventsTimer = null;
				moDelSendEvent = null;
			}

			// Must run before mbInitialized is cleared, because Reset returns early when it is
			// false.
			Reset();

			mbInitialized = false;
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// Empties both queues and their symbol maps, each under its own lock; a snapshot already
	/// swapped out by the timer is not touched.
	/// </summary>
	public void Reset()
	{
		try
		{
			if (mbInitialized == false)
				return;

			for (int i = 0; i < maListEvents.Length; i++)
			{
				maListEventsLock[i].AcquireWriterLock();
				try
				{
					maListEvents[i].Clear();
					maListSymbolEvents[i].Clear();
				}
				finally
				{
					maListEventsLock[i].ReleaseWriterLock();
				}
			}
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// Replaces any previous subscriber, since only one receives events.
	/// </summary>
	public void EventsSubscribe(IRTManagerEvents oSubscriber)
	{
		try
		{
			moSubcriber = oSubscriber;
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}

	}

	public void EventsUnsubscribe()
	{
		try
		{
			moSubcriber = null;
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	public string VendorSymbol(string sSymbol, string sCountry, string sOTExchange, enuSymbolType nSymbolType)
	{
		try
		{

			return moRTObject.VendorSymbol(sSymbol, sCountry, sOTExchange, nSymbolType);
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
			return "";
		}
	}

	/// <summary>
	/// Returns 0 when the call throws, so 0 also signals failure.
	/// </summary>
	public int OpenSymbol(string sSymbol, string sCountry, string sExchange, enuSymbolType nSymbolType, bool bUsePrePostMarketData)
	{
		try
		{

			return moRTObject.OpenSymbol(sSymbol, sCountry, sExchange, nSymbolType, bUsePrePostMarketData);
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
			return 0;
		}
	}

	public void CloseSymbol(int nSymbolHandle)
	{
		try
		{


			moRTObject.CloseSymbol(nSymbolHandle);
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

    public void RequestFields(int nSymbolHandle, int nFieldMask)
	{
		try
		{

            moRTObject.set_RequestFields(nSymbolHandle, nFieldMask);
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

    /// <summary>
    /// Getter half of the field-mask pair; returns 0 when the call throws.
    /// </summary>
    public int RequestFields(int nSymbolHandle)
	{
		try
		{

            return moRTObject.get_RequestFields(nSymbolHandle);
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
			return 0;
		}
	}

	/// <summary>
	/// Moves a symbol's queued events into the queue of the requested level. All queue locks are
	/// taken in index order, so no callback can add mid-move, and the finally releases them even on
	/// the early returns. The move happens only when goEventProcessingManager accepts the change:
	/// enuPriorityNone resets the symbol there, and any other value sets it.
	/// </summary>
	public void SetSymbolPriority(string sSource, int nSymbolHandle, enuEventPriority nPriority)
	{
		try
		{
			if (mbEventsPriorityDisabled)
				return;

			for (int i = 0; i < maListEventsLock.Length; i++)
			{
				maListEventsLock[i].AcquireWriterLock();
			}
			try
			{

				if (nPriority == enuEventPriority.enuPriorityNone)
				{
					if (!modUtilityMain.goEventProcessingManager.ResetEventPriority(sSource, nSymbolHandle))
						return;
				}
				else
				{
					if (!modUtilityMain.goEventProcessingManager.SetEventPriority(sSource, nSymbolHandle))
						return;
				}

				for (int i = 0; i < maListEvents.Length; i++)
				{
					// The target queue keeps its contents; moved events are appended after what it
					// already holds.
					if (i != (int)nPriority)
					{
						for (int j = 0; j < maListEvents[i].Count; )
						{
							if (maListEvents[i][j].SymbolHandle == nSymbolHandle)
							{
								maListEvents[(int)nPriority].Add(maListEvents[i][j]);

                                EventMultiFieldChange oldMultiEvent;
                                EventMultiFieldChange newMultiEvent;
                                // The symbol's merged field-change event moves with its map entry,
                                // so later OnFieldChange calls at the new level keep adding to it.
                                // If the target map already has one, the case is logged and the
                                // old entry is only removed from the source map.
                                if (maListSymbolEvents[i].TryGetValue(maListEvents[i][j].SymbolHandle, out oldMultiEvent))
                                {
                                    if (!maListSymbolEvents[(int)nPriority].TryGetValue(maListEvents[i][j].SymbolHandle, out newMultiEvent))
                                    {
                                        maListSymbolEvents[(int)nPriority].Add(oldMultiEvent.SymbolHandle, oldMultiEvent);
                                    }
                                    else
                                    {
                                        modOTError.Log("SetSymbolPriority: Add the individual field to the existing multi field change event path reached.", new object[0]);
                                    }

                                    maListSymbolEvents[i].Remove(oldMultiEvent.SymbolHandle);
                                }

								// j advances only when nothing was removed, because RemoveAt
								// shifts the next event into slot j.
								maListEvents[i].RemoveAt(j);
							}
							else
							{
								j++;
							}
						}
					}
				}
			}
			finally
			{
				for (int i = 0; i < maListEventsLock.Length; i++)
				{
					maListEventsLock[i].ReleaseWriterLock();
				}
			}
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

    public bool RequestData(int nSymbolHandle, DateTime dStartDate, DateTime dEndDate, int nNumRecs, enuPeriodicity nPeriodicity, short nCompression, short nDownloadCompression, bool bDownloadPrePostMarketData)
	{
		try
		{

            return moRTObject.RequestData(nSymbolHandle, dStartDate, dEndDate, nNumRecs, nPeriodicity, nCompression, nDownloadCompression, bDownloadPrePostMarketData);
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
			return false;
		}
	}

	/// <summary>
	/// Meaningful only when the source is exactly RTNanexx; otherwise the getter returns false and
	/// the setter ignores the value.
	/// </summary>
	public bool UseRequestEndDate
	{
		get
		{
			return (moRTObject != null && moRTObject.GetType() == typeof(RTNanexx) && ((RTNanexx)moRTObject).UseRequestEndDate);
		}
		set
		{
			if (moRTObject != null && moRTObject.GetType() == typeof(RTNanexx))
			{
				((RTNanexx)moRTObject).UseRequestEndDate = value;
			}
		}
	}

	public bool HistoryOnlyMode
	{
		get
		{
			return (moRTObject != null && moRTObject.GetType() == typeof(RTNanexx) && ((RTNanexx)moRTObject).HistoryOnlyMode);
		}
		set
		{
			if (moRTObject != null && moRTObject.GetType() == typeof(RTNanexx))
			{
				((RTNanexx)moRTObject).HistoryOnlyMode = value;
			}
		}
	}

	/// <summary>
	/// Status messages always go to queue 0, whatever the priority settings.
	/// </summary>
	public void OnStatusMessage(string sMessage)
	{
		try
		{
			if (this.Enabled == false)
				return;

			maListEventsLock[0].AcquireWriterLock();
			try
			{
                maListEvents[0].Add(new EventStatusMessage(manPriorityMask[mnPriorityHighest],0,sMessage));
			}
			finally
			{
				maListEventsLock[0].ReleaseWriterLock();
			}
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	public void OnLogon(enuErrorCode nStatus)
	{
		try
		{
			if (this.Enabled == false)
				return;

			maListEventsLock[mnPriorityHighest].AcquireWriterLock();
			try
			{
                maListEvents[mnPriorityHighest].Add(new EventLogon(manPriorityMask[mnPriorityHighest],0, nStatus));
			}
			finally
			{
				maListEventsLock[mnPriorityHighest].ReleaseWriterLock();
			}
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// mbConnected is updated before the Enabled check so the connection state stays current while
	/// disabled.
	/// </summary>
	public void OnConnect()
	{
		try
		{
            mbConnected = true;
			if (this.Enabled == false)
				return;

            maListEventsLock[mnPriorityHighest].AcquireWriterLock();
			try
			{
                maListEvents[mnPriorityHighest].Add(new EventConnect(manPriorityMask[mnPriorityHighest],0));
			}
			finally
			{
                maListEventsLock[mnPriorityHighest].ReleaseWriterLock();
			}
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// Both queues are cleared first, discarding earlier queued updates, and the disconnect is then
	/// queued unless disabled.
	/// </summary>
	public void OnDisconnect(enuErrorCode nErrorCode)
	{
		try
		{
            mbConnected = false;

	        Reset();

			if (this.Enabled == false)
				return;

            maListEventsLock[mnPriorityHighest].AcquireWriterLock();
			try
			{
                maListEvents[mnPriorityHighest].Add(new EventDisconnect(manPriorityMask[mnPriorityHighest],0,nErrorCode));
			}
			finally
			{
                maListEventsLock[mnPriorityHighest].ReleaseWriterLock();
			}
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	public void OnError(enuErrorCode nErrorCode, string sErrorDescription, string sErrorSource)
	{
		try
		{
			if (this.Enabled == false)
				return;

			maListEventsLock[mnPriorityHighest].AcquireWriterLock();
			try
			{
                maListEvents[mnPriorityHighest].Add(new EventError(manPriorityMask[mnPriorityHighest],0,nErrorCode, sErrorDescription, sErrorSource));
			}
			finally
			{
				maListEventsLock[mnPriorityHighest].ReleaseWriterLock();
			}
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// The first change for a handle at a level creates an EventMultiFieldChange, appends it to the
	/// queue and records it in the map; later changes join that event and keep its place. Example:
	/// changes for handles 7, 9, 7 give two queued events, 7 with two entries and 9 with one.
	/// </summary>
	public void OnFieldChange(int nSymbolHandle, short nNumFields, enuField[] anFields, object[] aoValues, bool bCorrection)
	{
		try
		{
			if (this.Enabled == false)
				return;

            EventMultiFieldChange oMultiEvent = null;
            int priority=0;

            // The priority manager's value is used directly as a queue index, so it must be 0 or
            // 1.
            if (mbEventsPriorityDisabled)
                priority = 0;
            else
                priority = (int)modUtilityMain.goEventProcessingManager.GetEventPriority(nSymbolHandle);

            maListEventsLock[priority].AcquireWriterLock();
            try
            {
                if (!maListSymbolEvents[priority].TryGetValue(nSymbolHandle, out oMultiEvent))
                {
					oMultiEvent = new EventMultiFieldChange(manPriorityMask[priority], 0, nSymbolHandle);
					maListSymbolEvents[priority].Add(nSymbolHandle, oMultiEvent);
					maListEvents[priority].Add(oMultiEvent);
                }
                oMultiEvent.Add(nNumFields, anFields, aoValues, bCorrection);
            }
            finally
            {
                maListEventsLock[priority].ReleaseWriterLock();
            }
        }
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// Bar data always goes to the highest level, unlike field changes.
	/// </summary>
	public void OnDataChange(int nSymbolHandle, enuPeriodicity nPeriodicity, short nCompression, int nNumRecs, double[] adDateTime, float[] afOpen, float[] afHigh, float[] afLow, float[] afClose, float[] afVolume, float[] afOpenInt, bool bEndOfData, bool bCorrection)
	{
		try
		{
			if (this.Enabled == false)
				return;

			maListEventsLock[mnPriorityHighest].AcquireWriterLock();
			try
			{
                EventDataChange oEvent = new EventDataChange(manPriorityMask[mnPriorityHighest],0, nSymbolHandle, nPeriodicity, nCompression, nNumRecs, adDateTime, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, bEndOfData, bCorrection);
                maListEvents[mnPriorityHighest].Add(oEvent);
			}
			finally
			{
				maListEventsLock[mnPriorityHighest].ReleaseWriterLock();
			}
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	public void OnServerCorrection(string sCountry, string sExchange, enuSymbolType nSymbolType, string sSymbol, enuPeriodicity nPeriodicity, short nCompression)
	{
		try
		{
			if (this.Enabled == false)
				return;

			maListEventsLock[mnPriorityHighest].AcquireWriterLock();
			try
			{
                maListEvents[mnPriorityHighest].Add(new EventServerCorrection(manPriorityMask[mnPriorityHighest],0, sCountry, sExchange, nSymbolType, sSymbol, nPeriodicity, nCompression));
			}
			finally
			{
				maListEventsLock[mnPriorityHighest].ReleaseWriterLock();
			}

		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	public void OnSymbolError(int nSymbolHandle, enuErrorCode nErrorCode)
	{
		try
		{
			if (this.Enabled == false)
				return;

			maListEventsLock[mnPriorityHighest].AcquireWriterLock();
			try
			{
                EventSymbolError oEvent = new EventSymbolError(manPriorityMask[mnPriorityHighest],0, nSymbolHandle, nErrorCode);
                maListEvents[mnPriorityHighest].Add(oEvent);
			}
			finally
			{
				maListEventsLock[mnPriorityHighest].ReleaseWriterLock();
			}
		}
		catch (Exception e)
		{
			modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true);
		}
	}

	/// <summary>
	/// This callback and OnUserMessage queue nothing.
	/// </summary>
	public void OnTimeSinceLastUpdate(int lNumSeconds)
	{
	}

	public void OnUserMessage(string sMessage)
	{
	}

	/// <summary>
	/// Runs on a thread-pool thread. Levels drain in index order; a level above 0 is left for a
	/// later tick once a higher level has gained events, unless priorities are disabled.
	/// </summary>
	private void ProcessEventsTimer(object stateInfo)
	{
		if ((mbProcessingEvents == true) || this.Paused)
			return;

		mbProcessingEvents = true;
		try
		{
			try
			{
				for (int priority = 0; priority < maListEvents.Length; priority++)
				{
                    if(Paused || ((priority>0) && !mbEventsPriorityDisabled && EventsWithHigherPriorityAdded((enuEventPriority)priority)))
                    {
                        break;
                    }

					List<EventBase> oTempEvents;
					// The queue and its map are swapped for new ones under the lock. Callbacks
					// keep queueing into the new containers while the old list is delivered
					// without the lock held, and new field changes start new merged events instead
					// of joining ones being sent.
					maListEventsLock[priority].AcquireWriterLock();
					try
					{
						if (maListEvents[priority].Count == 0)
							continue;

						oTempEvents = maListEvents[priority];
						maListEvents[priority] = new List<EventBase>(500);
						maListSymbolEvents[priority] = new Dictionary<int, EventMultiFieldChange>(500);
					}
					finally
					{
						maListEventsLock[priority].ReleaseWriterLock();
					}

					// The new live list, map and lock are passed so a pause can requeue the
					// undelivered rest.
					ProcessEvents(priority, oTempEvents, maListEvents[priority], maListSymbolEvents[priority], maListEventsLock[priority]);
				}
			}
			catch (Exception exc)
			{
                modOTError.LogException(exc, true);
			}
		}
		finally
		{
			mbProcessingEvents = false;
		}
	}

    /// <summary>
    /// Delivers a swapped-out snapshot one event at a time. Terminating stops it, disabling returns
    /// and drops the rest of the snapshot, and pausing requeues the rest at the front of the live
    /// queue.
    /// </summary>
    private void ProcessEvents(int priority, List<EventBase> tempEvents, List<EventBase> originalEvents, Dictionary<int, EventMultiFieldChange> originalSymbolEvents, CNSLock originalEventsLock)
	{
		for (int i = 0; i < tempEvents.Count; i++)
		{
			if (mbTerminating == true)
				break;

			if (this.Enabled == false)
				return;

			if (this.Paused)
			{
				originalEventsLock.AcquireWriterLock();
				try
				{
                    // When disconnected, the undelivered rest is dropped rather than requeued.
                    if (!mbConnected)
                        break;
					// Events before i were delivered, so only the rest is requeued. Example: a
					// pause at i = 3 of 10 puts events 3 to 9 back ahead of anything queued since
					// the swap.
					if (i > 0)
					{
						tempEvents.RemoveRange(0, i);
					}
					originalEvents.InsertRange(0, tempEvents);

                    EventMultiFieldChange multiFieldEvent;
                    // Requeued merged events become findable by handle again. If a newer merged
                    // event for the same symbol was created since the swap, the older changes are
                    // copied in front of its own, so field changes keep their order.
                    foreach (EventBase oEvent in tempEvents)
                    {
                        if (oEvent.GetType() == typeof(EventMultiFieldChange) && oEvent.SymbolHandle != 0)
                        {
                            if (!originalSymbolEvents.TryGetValue(oEvent.SymbolHandle, out multiFieldEvent))
                            {
                                originalSymbolEvents.Add(oEvent.SymbolHandle, (EventMultiFieldChange)oEvent);
                            }
                            else
                            {
                                multiFieldEvent.InsertFront((EventMultiFieldChange)oEvent);
                            }
                        }
                    }
				}
				finally
				{
					originalEventsLock.ReleaseWriterLock();
				}
				break;
			}

            // Invoke runs SendEventDelegate on the form's thread and returns only after it
            // finishes, so events reach the subscriber one at a time and in queue order.
            mThreadSynch.Invoke(moDelSendEvent, new object[] { tempEvents[i] });
		}
	}

	/// <summary>
	/// Reports whether one level's queue holds any events.
	/// </summary>
	private bool EventsWithPriorityAdded(enuEventPriority priority)
	{
		maListEventsLock[(int)priority].AcquireReaderLock();
		try
		{
			return (maListEvents[(int)priority].Count > 0);
		}
		finally
		{
			maListEventsLock[(int)priority].ReleaseReaderLock();
		}
	}

	/// <summary>
	/// True when any queue with a lower index, that is, a higher level, holds events. Example: for
	/// level 1 only queue 0 is checked.
	/// </summary>
	private bool EventsWithHigherPriorityAdded(enuEventPriority priority)
	{
        for (int i = (int)priority-1; i>= 0; i--)
        {
            maListEventsLock[(int)priority].AcquireReaderLock();
            try
            {
                if (maListEvents[i].Count > 0)
                    return true;
            }
            finally
            {
                maListEventsLock[(int)priority].ReleaseReaderLock();
            }
        }
        return false;
	}

	/// <summary>
	/// Runs on the form's thread. Events arriving after Terminate began, or before Initialize
	/// finished, are dropped; otherwise the event replays itself on the current subscriber.
	/// </summary>
	private void SendEventDelegate(EventBase oEvent)
	{
		if ((mbInitialized == false) || (mbTerminating == true))
			return;

		oEvent.Send(moSubcriber);
	}
}
