/*
 * Holds one historical bar request: the symbol, start and end dates in local and server form, bar
 * counts, periodicity and compressions, status flags set by callers, and the received date and
 * OHLCV arrays. AddBars takes the first block as it comes. After that it only accepts blocks that
 * reach earlier than the bars already held, trimming any overlap and prepending the rest, so
 * blocks must arrive newest first. PublishHistory trims the arrays to the received count and sends
 * them to the client unless InternalUse is set, then notifies each registered IHistorySubscriber.
 * PublishError sends what was received, marks the request invalid and the symbol's stats
 * completed, and reports the error to subscribers.
 */
using System;
using System.Collections.Generic;
using ZenveLor;

namespace OTNanexx110
{
  class DataRequest
  {
    private int mnId;
    private Symbol moSymbol;
    private INSTradePeriodPC moTradeSession;
    private DateTime mdLocalStartDate;
    private DateTime mdServerStartDate;
    private DateTime mdLocalEndDate;
    private DateTime mdServerEndDate;
    private int mnNumBarsRequested;
    private int mnNumBarsExpected;
    private enuPeriodicity mnPeriodicity;
    private short mnCompression;
    private short mnDownloadCompression;
    private bool mbDownloadPrePostMarketData;
    private bool mbUsedForStats;
    private bool mbUseNumBarsRequested;
    private bool mbUseEndDate;

    /// <summary>
    /// Counts the valid entries in the arrays below, which can be longer than this until
    /// RedimDataArrays trims them.
    /// </summary>
    private int mnNumBarsReceived;

    /// <summary>
    /// The first block's arrays are stored by reference, not copied, so they are the caller's own
    /// arrays until a later AddBars resizes them.
    /// </summary>
    public DateTime[] Date;
    public float[] Open;
    public float[] High;
    public float[] Low;
    public float[] Close;
    public float[] Volume;

    private bool mbInProgress;
    private bool mbCompleted;
    private bool mbCanceled;
    private bool mbInvalid; //Set to true if a Server did not return bars
    private bool mbInternalUse;
    private DateTime mdLastChecked;
    private int mnNumTrials;

    private Dictionary<int, IHistorySubscriber> mlistSubscribers;

    public DataRequest(int nId, Symbol oSymbol, INSTradePeriodPC oTradeSession, DateTime dLocalStartDate, DateTime dServerStartDate, DateTime dLocalEndDate, DateTime dServerEndDate, int nNumBars, enuPeriodicity nPeriodicity, short nCompression, short nDownloadCompression, bool bDownloadPrePostMarketData, bool bUsedForStats, bool bUseNumBarsRequested, bool bUseEndDate)
    {
      moTradeSession = oTradeSession;
      mnId = nId;
      moSymbol = oSymbol;
      mdLocalStartDate = dLocalStartDate;
      mdServerStartDate = dServerStartDate;
      mdLocalEndDate = dLocalEndDate;
      mdServerEndDate = dServerEndDate;
      mnNumBarsRequested = nNumBars;
      // Integer arithmetic, truncated. For example, 100 bars at compression 5 downloaded at
      // compression 1 expects 500, and 10 bars at compression 3 downloaded at compression 2
      // expects 15. A download compression of zero throws DivideByZeroException.
      mnNumBarsExpected = nNumBars * nCompression / nDownloadCompression;
      mnPeriodicity = nPeriodicity;
      mnCompression = nCompression;
      mnDownloadCompression = nDownloadCompression;
      mbDownloadPrePostMarketData = bDownloadPrePostMarketData;
      mbUsedForStats = bUsedForStats;
      mbUseNumBarsRequested = bUseNumBarsRequested;
      mbUseEndDate = bUseEndDate;

      mbInProgress = false;
      mbCompleted = false;
      mbInvalid = false;

      mlistSubscribers = new Dictionary<int, IHistorySubscriber>();
    }

    public int Id
    {
      get { return mnId; }
    }

    public Symbol Symbol
    {
      get { return moSymbol; }
    }

    public DateTime LocalStartDate
    {
      get { return mdLocalStartDate; }
    }

    public DateTime LocalEndDate
    {
      get { return mdLocalEndDate; }
    }

    public DateTime ServerStartDate
    {
      get { return mdServerStartDate; }
    }

    public DateTime ServerEndDate
    {
      get { return mdServerEndDate; }
    }

    public int NumBarsRequested
    {
      get { return mnNumBarsRequested; }
    }

    public int NumBarsExpected
    {
      get { return mnNumBarsExpected; }
    }

    public enuPeriodicity Periodicity
    {
      get { return mnPeriodicity; }
    }

    public short Compression
    {
      get { return mnCompression; }
    }

    public short DownloadCompression
    {
      get { return mnDownloadCompression; }
    }

    public bool DownloadPrePostMarketData
    {
      get { return mbDownloadPrePostMarketData; }
    }

    public bool UsedForStats
    {
      get { return mbUsedForStats; }
    }

    public bool UseNumBarsRequested
    {
      get { return mbUseNumBarsRequested; }
    }

    public bool UseEndDate
    {
      get { return mbUseEndDate; }
    }

    public bool InProgress
    {
      get { return mbInProgress; }
      set { mbInProgress = value; }
    }

    public bool Completed
    {
      get { return mbCompleted; }
      set { mbCompleted = value; }
    }

    public bool InternalUse
    {
      get { return mbInternalUse; }
      set { mbInternalUse = value; }
    }

    public bool Canceled
    {
      get { return mbCanceled; }
    }

    public bool Invalid
    {
      get { return mbInvalid; }
      set { mbInvalid = value; }
    }

    public DateTime LastChecked
    {
      get { return mdLastChecked; }
      set { mdLastChecked = value; }
    }

    public int NumTrials
    {
      get { return mnNumTrials; }
      set { mnNumTrials = value; }
    }

    public int NumBarsReceived
    {
      get { return mnNumBarsReceived; }
    }

    /// <summary>
    /// Converts only the first NumBarsReceived dates, so extra capacity in Date is ignored.
    /// </summary>
    public double[] OADate()
    {
      double[] adDate = new double[mnNumBarsReceived];
      for (int i = 0; i < mnNumBarsReceived; i++)
        adDate[i] = Date[i].ToOADate();
      return adDate;
    }

    public INSTradePeriodPC TradeSession
    {
      get { return moTradeSession; }
    }
    
    public void Cancel()
    {
      mbCanceled = true;
    }

    //Add bars in the appropriate place
    //Note: it assumes Date array is sorted in ascending order
    public bool AddBars(int nNumBars, DateTime[] adDate, float[] afOpen, float[] afHigh, float[] afLow, float[] afClose, float[] afVolume)
    {
      // An empty block counts as success and changes nothing.
      if (nNumBars == 0)
        return true;

      // The first block becomes the whole data set with no ordering checks.
      if (mnNumBarsReceived == 0)
      {
        mnNumBarsReceived = nNumBars;
        Date = adDate;
        Open = afOpen;
        High = afHigh;
        Low = afLow;
        Close = afClose;
        Volume = afVolume;
        return true;
      }

      //New block of Bars is inside the existing Bars block
      if (adDate[0] >= Date[0] && adDate[nNumBars - 1] <= Date[mnNumBarsReceived - 1])
        return false;

      //New block of Bars is newer than existing Bars
      //New blocks of Bars must always be older than any existing block
      if (adDate[0] > Date[mnNumBarsReceived - 1])
        return false;

      //New block of Bars is older than existing Bars                           
      //New block of Bars overlaps a existing Bars or 
      //is adjacent to an existing block of bars

      // Find how many bars overlap existing bars
      if (adDate[0] >= Date[0])
        return false;
      // Reaching this point means the new block starts before the held bars. Trailing bars dated
      // at or after the held first bar are dropped. For example, with held bars starting 10:00, a
      // block of 09:00, 09:30, 10:00, 10:30 is cut from 4 to 2 bars.
      while (nNumBars > 0 && adDate[nNumBars - 1] >= Date[0])
        nNumBars--;
      if (nNumBars == 0)
        return false;

      // Move existing bars to make space for new bars
      Array.Resize(ref Date, nNumBars + mnNumBarsReceived);
      Array.Resize(ref Open, nNumBars + mnNumBarsReceived);
      Array.Resize(ref High, nNumBars + mnNumBarsReceived);
      Array.Resize(ref Low, nNumBars + mnNumBarsReceived);
      Array.Resize(ref Close, nNumBars + mnNumBarsReceived);
      Array.Resize(ref Volume, nNumBars + mnNumBarsReceived);
      
      // The existing bars shift right inside the same array to free the front. Array.Copy handles
      // the overlapping source and destination as if the source were read first.
      Array.Copy(Date, 0, Date, nNumBars, mnNumBarsReceived);
      Array.Copy(Open, 0, Open, nNumBars, mnNumBarsReceived);
      Array.Copy(High, 0, High, nNumBars, mnNumBarsReceived);
      Array.Copy(Low, 0, Low, nNumBars, mnNumBarsReceived);
      Array.Copy(Close, 0, Close, nNumBars, mnNumBarsReceived);
      Array.Copy(Volume, 0, Volume, nNumBars, mnNumBarsReceived);

      // Insert new bars
      Array.Copy(adDate, 0, Date, 0, nNumBars);
      Array.Copy(afOpen, 0, Open, 0, nNumBars);
      Array.Copy(afHigh, 0, High, 0, nNumBars);
      Array.Copy(afLow, 0, Low, 0, nNumBars);
      Array.Copy(afClose, 0, Close, 0, nNumBars);
      Array.Copy(afVolume, 0, Volume, 0, nNumBars);

      // Only the trimmed count is added, so overlapping bars are never counted twice.
      mnNumBarsReceived += nNumBars;
      
      return true;
    }

    public void AddSubscriber(int nId, IHistorySubscriber subscriber)
    {
      // Dictionary.Add throws ArgumentException if the id is already registered.
      mlistSubscribers.Add(nId, subscriber);
    }

    public void RemoveSubscriber(int nId)
    {
      // Removing an id that is not registered does nothing.
      mlistSubscribers.Remove(nId);
    }

    /// <summary>
    /// Shrinks every array to the received count so consumers see no trailing empty slots. Nothing
    /// happens when no bars were received or the lengths already match.
    /// </summary>
    public void RedimDataArrays()
    {
      if (mnNumBarsReceived == 0)
        return;
      if (Date.Length == mnNumBarsReceived)
        return;

      Array.Resize(ref Date, mnNumBarsReceived);
      Array.Resize(ref Open, mnNumBarsReceived);
      Array.Resize(ref High, mnNumBarsReceived);
      Array.Resize(ref Low, mnNumBarsReceived);
      Array.Resize(ref Close, mnNumBarsReceived);
      Array.Resize(ref Volume, mnNumBarsReceived);
    }
       
    /// <summary>
    /// Bar data is read from the dataRequest argument, while the InternalUse flag and the
    /// subscriber list belong to this instance. Returns without notifying anyone when the client is
    /// null.
    /// </summary>
    public void PublishHistory(IOTRealTimeClient oClient, DataRequest dataRequest)
    {
      if (oClient == null)
        return;
      
      //Modify the arrays, in the case that there are less bars retrieved
      dataRequest.RedimDataArrays();

      if (!mbInternalUse)  //If it's an internal request, value already saved in Symbol
      {
        // A zero-filled array of the same length as the bars is passed along with them.
        float[] anExists = new float[dataRequest.NumBarsReceived];
        oClient.OnDataChange(dataRequest.Symbol.ClientId, dataRequest.Periodicity, dataRequest.Compression, dataRequest.NumBarsReceived, dataRequest.OADate(), dataRequest.Open, dataRequest.High, dataRequest.Low, dataRequest.Close, dataRequest.Volume, anExists, true, false);
      }

      foreach (IHistorySubscriber subscriber in mlistSubscribers.Values)
        subscriber.NotifyHistory(oClient, dataRequest);   
    }

    public void PublishError(IOTRealTimeClient oClient)
    {
      if (!mbInternalUse)  //If it's an internal request, value already saved in Symbol
      {
        // With no bars received, a zero-length date array is sent and the price arrays are still
        // null.
        float[] anExists = new float[mnNumBarsReceived];
        oClient.OnDataChange(moSymbol.ClientId, mnPeriodicity, mnCompression, mnNumBarsReceived, OADate(), Open, High, Low, Close, Volume, anExists, true, false);
      }

      // These flags are set after the client callback but before subscribers run, so subscribers
      // already see the request as invalid and the symbol's stats as finished.
      mbInvalid = true;
      moSymbol.StatsPending = false;
      moSymbol.StatsCompleted = true;
      foreach (IHistorySubscriber subscriber in mlistSubscribers.Values)
        subscriber.NotifyHistoryError(oClient, this);
    }
  }
}
