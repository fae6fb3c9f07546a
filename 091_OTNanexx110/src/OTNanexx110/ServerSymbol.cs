/*
 * Tracks one server-side symbol shared by several client Symbol objects. It holds quote prices,
 * net change, a short history of bid direction and monitoring timestamps. The client symbol list,
 * ServerId and ClientSymbolsCount are guarded by a reader/writer lock, and the fan-out methods
 * take its reader lock while they walk the list. The price, net and bid fields are read and
 * written without that lock. SetNewServerId points every client symbol at this object and the new
 * id, keeping the old id. LockClientSymbols leaves each client symbol's writer lock held until
 * UnlockClientSymbols releases them.
 */
using System;
using System.Collections.Generic;
using ZenveLor;
using VelnoMex;

namespace OTNanexx110
{
  class ServerSymbol
  {
    private int mnServerId;
    private int mnPrevServerId;
    private string msServerSymbolId;
    private List<Symbol> mlistClientSymbols;
    private CNSLock mlockData;

    //Last Price
    private UInt32 mnVolume;
    private Double mdOpenPrice;
    private Double mdHighPrice;
    private Double mdLowPrice;
    private Double mdLastPrice;
    private Double mdClosePrice;
    private bool mbOpenPriceSet;

    private Double mdPrevPrice;
    private Double mdNet;
    private Double mdNetPct;

    //Bid indicators
    private Double mdPrevBid;
    private String msBidIndicator = "";

    //Server Monitoring Checks
    private DateTime mdLastTradeAt;
    private DateTime mdLastQuoteAt;

    public ServerSymbol(string sSymbol)
    {
      msServerSymbolId = sSymbol;
      mlockData = new CNSLock("", "DataLock_" + sSymbol, 10000);
      mlistClientSymbols = new List<Symbol>();
      // Starts true; it only changes through the public setter.
      OpenPriceSet = true;
    }

    public int ServerId
    { 
      get 
      {
        mlockData.AcquireReaderLock();
        try
        {
          return mnServerId;
        }
        finally
        {
          mlockData.ReleaseReaderLock();
        }
      }
      set 
      {
        mlockData.AcquireWriterLock();
        try
        {
          mnServerId = value;
        }
        finally
        {
          mlockData.ReleaseWriterLock();
        }
      }
    }

    public int PrevServerId
    {
      get { return mnPrevServerId; }
    }

    public string ServerSymbolId
    {
      get { return msServerSymbolId; }
      set { msServerSymbolId = value; }
    }

    public bool OpenPriceSet
    {
      get { return mbOpenPriceSet; }
      set { mbOpenPriceSet = value; }
    }

    public UInt32 Volume
    {
      get { return mnVolume; }
      set { mnVolume = value; }
    }

    public Double OpenPrice
    {
      get { return mdOpenPrice; }
      set { mdOpenPrice = value; }
    }

    public Double HighPrice
    {
      get { return mdHighPrice; }
      set { mdHighPrice = value; }
    }

    public Double LowPrice
    {
      get { return mdLowPrice; }
      set { mdLowPrice = value; }
    }

    public Double LastPrice
    {
      get { return mdLastPrice; }
      set { mdLastPrice = value; }
    }

    public Double ClosePrice
    {
      get { return mdClosePrice; }
      set { mdClosePrice = value; }
    }

    public Double PrevPrice
    {
      get { return mdPrevPrice; }
      set { mdPrevPrice = value; }
    }

    public Double Net
    {
      get { return mdNet; }
    }

    public Double NetPct
    {
      get { return mdNetPct; }
    }

    public Double PrevBid
    {
      get { return mdPrevBid; }
      set { mdPrevBid = value; }
    }

    public String BidIndicator
    {
      get { return msBidIndicator; }
    }

    //Server Monitoring Checks
    public DateTime LastTradeAt
    {
      get { return mdLastTradeAt; }
      set { mdLastTradeAt = value; }
    }

    public DateTime LastQuoteAt
    {
      get { return mdLastQuoteAt; }
      set { mdLastQuoteAt = value; }
    }

    public int  ClientSymbolsCount
    {
      get
      {
        mlockData.AcquireReaderLock();
        try
        {
          return mlistClientSymbols.Count;
        }
        finally
        {
          mlockData.ReleaseReaderLock();
        }
      }     
    }

    public CNSLock Lock
    {
      get { return mlockData; }
    }

    /// <summary>
    /// Returns true when no client symbols are registered.
    /// </summary>
    public bool StatsCompleted()
    {
      mlockData.AcquireReaderLock();
      try
      {      
        foreach (Symbol oSymbol in mlistClientSymbols)
        {
          if (!oSymbol.StatsCompleted)
            return false;
        }

        return true;
      }
      finally
      {
        mlockData.ReleaseReaderLock();
      }
    }

    /// <summary>
    /// Returns false if any of open, high, low or close is zero. Otherwise it widens low and high
    /// to bound all four prices. For example, open 10, high 9.5, low 9 and close 10.2 keeps low at
    /// 9 and raises high to 10.2.
    /// </summary>
    public bool ValidateQuote()
    {
      double dValue;

      if ((mdOpenPrice == 0) || (mdHighPrice == 0) || (mdLowPrice == 0) || (mdClosePrice == 0))
        return false;

      if ((mdLowPrice > mdOpenPrice) || (mdLowPrice > mdHighPrice) || (mdLowPrice > mdClosePrice))
      {
        dValue = Math.Min(mdLowPrice, Math.Min(mdOpenPrice, Math.Min(mdHighPrice, mdClosePrice)));
        mdLowPrice = dValue;
      }

      if ((mdHighPrice < mdOpenPrice) || (mdHighPrice < mdLowPrice) || (mdHighPrice < mdClosePrice))
      {
        dValue = Math.Max(mdHighPrice, Math.Max(mdOpenPrice, Math.Max(mdLowPrice, mdClosePrice)));
        mdHighPrice = dValue;
      }

      return true;
    }

    public void AddClientSymbol(Symbol clientSymbol)
    {
      mlockData.AcquireWriterLock();
      try
      {      
        mlistClientSymbols.Add(clientSymbol);
      }
      finally
      {
        mlockData.ReleaseWriterLock();
      }
    }

    public void RemoveClientSymbol(Symbol clientSymbol)
    {
      mlockData.AcquireWriterLock();
      try
      {
        mlistClientSymbols.Remove(clientSymbol);
      }
      finally
      {
        mlockData.ReleaseWriterLock();
      }
    }

    /// <summary>
    /// The first call with no previous price only stores the current price as the base. Example: a
    /// base of 50 and a current price of 51 give a net of 1 and a percentage of Round(0.02, 4) *
    /// 100 = 2. This method does not move the base afterwards, so later calls measure against it
    /// until PrevPrice is set.
    /// </summary>
    public void CalcNetChange(Double dCurrentPrice)
    {
      if (mdPrevPrice == 0)
      {
        mdPrevPrice = dCurrentPrice;
        return;
      }

      mdNet = dCurrentPrice - mdPrevPrice;
      mdNetPct = Math.Round((dCurrentPrice - mdPrevPrice) / mdPrevPrice, 4) * 100;
    }

    /// <summary>
    /// The first nonzero call only seeds the previous bid.
    /// </summary>
    public void CalcBidIndicator(Double dCurrentBid)
    {
      if (mdPrevBid == 0)
      {
        mdPrevBid = dCurrentBid;
        return;
      }
      
      // The newest direction goes at the front and the string is kept to 9 characters. For
      // example, "+-" followed by a higher bid becomes "++-".
      msBidIndicator = msBidIndicator.Insert(0, dCurrentBid > mdPrevBid? "+" : dCurrentBid < mdPrevBid ? "-" : "=");
      if (msBidIndicator.Length > 9)
        msBidIndicator = msBidIndicator.Remove(9);

      mdPrevBid = dCurrentBid;
    }

    public void SetNewServerId(int nServerId)
    {
      mlockData.AcquireWriterLock();
      try
      {
        // Both monitoring timestamps restart on a server switch, so a time-since-last-update check
        // measures from the moment of the switch.
        mdLastQuoteAt = DateTime.Now;
        mdLastTradeAt = DateTime.Now;

        mnPrevServerId = mnServerId;
        mnServerId = nServerId;
        foreach (Symbol oSymbol in mlistClientSymbols)
        {
          oSymbol.ServerId = nServerId;
          oSymbol.ServerSymbol = this;
        }
      }
      finally
      {
        mlockData.ReleaseWriterLock();
      }
    }

    public void PublishFields(IOTRealTimeClient oClient, short nNumFields, enuField[] anTradeFieldIds, object[] aoTradeFieldValues, bool bCorrection)
    {
      mlockData.AcquireReaderLock();
      try
      {
        foreach (Symbol oSymbol in mlistClientSymbols)        
          oSymbol.PublishFields(oClient, oSymbol.ClientId, nNumFields, anTradeFieldIds, aoTradeFieldValues, bCorrection);
        
      }
      finally
      {
        mlockData.ReleaseReaderLock();
      }
    }

    /// <summary>
    /// The list's reader lock is released once every symbol's writer lock is taken, and those
    /// writer locks stay held. Adding or removing client symbols before UnlockClientSymbols would
    /// pair different locks.
    /// </summary>
    public void LockClientSymbols()
    {
      mlockData.AcquireReaderLock();
      try
      {
        foreach (Symbol oSymbol in mlistClientSymbols)
          oSymbol.Lock.AcquireWriterLock();
      }
      finally
      {
        mlockData.ReleaseReaderLock();
      }
    }

    public void UnlockClientSymbols()
    {
      mlockData.AcquireReaderLock();
      try
      {
        foreach (Symbol oSymbol in mlistClientSymbols)
          oSymbol.Lock.ReleaseWriterLock();
      }
      finally
      {
        mlockData.ReleaseReaderLock();
      }
    }

    public void PublishSymbolError(IOTRealTimeClient oClient, enuErrorCode nError)
    {
      mlockData.AcquireReaderLock();
      try
      {
        foreach (Symbol oSymbol in mlistClientSymbols)
        {
          // Each symbol is reported once; a symbol already marked invalid is skipped, so repeated
          // errors do not reach the client again.
          if (!oSymbol.Invalid)
          {
            oSymbol.Invalid = true;
            oClient.OnSymbolError(oSymbol.ClientId, nError);
          }
        }
      }
      finally
      {
        mlockData.ReleaseReaderLock();
      }
    }
  }
}
