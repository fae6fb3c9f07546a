// Stand-in for the MB Trading Desktop COM SDK (not here; Windows-only, and the broker's servers
// are gone): the members that 078's CMBClient calls. No server is rebuilt. The communication
// manager signs in any user who gives an ID and a password and raises the connect and logon
// events of the quote and order servers; the order client keeps the user's account (a demo
// account), its routes and its orders in memory: it numbers each order it accepts, reports it
// submitted and acknowledged, replaces and cancels it on request. There is no market: the quote
// server has no prices and nothing fills.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using MBTQUOTELib;
using MBTORDERSLib;

namespace MBTCOMLib
{
    public enum enumServerIndex { Index_Quotes = 0, Index_Orders = 1 }

    public delegate void _IMbtComMgrEvents_OnHealthUpdateEventHandler(enumServerIndex index, enumConnectionState state);
    public delegate void _IMbtComMgrEvents_OnCriticalShutdownEventHandler();

    /// <summary>The preferences the manager keeps for the user.</summary>
    public class MbtPrefs
    {
        public bool Saved { get; private set; }
        public void Serialize(bool bSave, bool bUser) { if (bSave) Saved = true; }
    }

    public class MbtComMgr
    {
        private static readonly HashSet<string> LoggedIn = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        public event _IMbtComMgrEvents_OnHealthUpdateEventHandler OnHealthUpdate;
        public event _IMbtComMgrEvents_OnCriticalShutdownEventHandler OnCriticalShutdown;

        public MbtComMgr()
        {
            Prefs = new MbtPrefs();
            Quotes = new MbtQuotes();
            OrderClient = new MbtOrderClient();
        }

        public MbtPrefs Prefs { get; private set; }
        public MbtQuotes Quotes { get; private set; }
        public MbtOrderClient OrderClient { get; private set; }
        public string UserName { get; private set; }

        /// <summary>A user already signed in by another manager of this process.</summary>
        public bool IsPreviousInstanceDetected(string bstrUserName)
        {
            lock (LoggedIn) return UserName == null && LoggedIn.Contains(bstrUserName ?? "");
        }

        /// <summary>Signs in with an ID and a password (none is refused) and connects both servers.</summary>
        public bool DoLogin(int lMemberID, string bstrUserName, string bstrPassword, string bstrDomain)
        {
            if (string.IsNullOrEmpty(bstrUserName) || string.IsNullOrEmpty(bstrPassword)) return false;
            lock (LoggedIn) LoggedIn.Add(bstrUserName);
            UserName = bstrUserName;
            Quotes.Connect();
            OnHealthUpdate?.Invoke(enumServerIndex.Index_Quotes, enumConnectionState.csLoggedIn);
            OrderClient.Connect(bstrUserName);
            OnHealthUpdate?.Invoke(enumServerIndex.Index_Orders, enumConnectionState.csLoggedIn);
            return true;
        }

        /// <summary>Signs out and closes both servers.</summary>
        public void Logout()
        {
            if (UserName == null) return;
            lock (LoggedIn) LoggedIn.Remove(UserName);
            UserName = null;
            Quotes.Close();
            OrderClient.Close();
        }

        internal void CriticalShutdown() { OnCriticalShutdown?.Invoke(); }
    }
}

namespace MBTQUOTELib
{
    public enum enumConnectionState { csDisconnected = 0, csConnecting = 1, csConnected = 2, csLoggedIn = 3 }

    public struct QUOTERECORD
    {
        public string bstrSymbol;
        public double dBid;
        public double dAsk;
        public double dLast;
        public int lVolume;
    }

    public delegate void _IMbtQuotesEvents_OnConnectEventHandler(int lErrorCode);
    public delegate void _IMbtQuotesEvents_OnCloseEventHandler(int lErrorCode);
    public delegate void _IMbtQuotesEvents_OnLogonSucceedEventHandler();

    public class MbtQuotes
    {
        public event _IMbtQuotesEvents_OnConnectEventHandler OnConnect;
        public event _IMbtQuotesEvents_OnCloseEventHandler OnClose;
        public event _IMbtQuotesEvents_OnLogonSucceedEventHandler OnLogonSucceed;

        public bool Connected { get; private set; }

        internal void Connect()
        {
            Connected = true;
            OnConnect?.Invoke(0);
            OnLogonSucceed?.Invoke();
        }

        internal void Close()
        {
            if (!Connected) return;
            Connected = false;
            OnClose?.Invoke(0);
        }

        /// <summary>No quote feed stands behind the stand-in: the record carries the symbol only.</summary>
        public QUOTERECORD GetSingleQuote(string bstrSymbol, int lTimeout)
        {
            // lTimeout is unused and the call returns at once with bid, ask, last and volume at
            // zero. A caller cannot tell this from a real zero quote. The SDK instead waits up to
            // the timeout for the quote server's answer.
            return new QUOTERECORD { bstrSymbol = bstrSymbol };
        }
    }
}

namespace MBTORDERSLib
{
    public enum enumAcctState { AS_UNKNOWN = 0, AS_LOADING = 1, AS_OK = 2, AS_ERROR = 3 }

    public delegate void _IMbtOrderClientEvents_OnConnectEventHandler(int lErrorCode);
    public delegate void _IMbtOrderClientEvents_OnCloseEventHandler(int lErrorCode);
    public delegate void _IMbtOrderClientEvents_OnLogonSucceedEventHandler();
    public delegate void _IMbtOrderClientEvents_OnAccountEventHandler(MbtAccount pAcct);
    public delegate void _IMbtOrderClientEvents_OnOpenOrderEventHandler(MbtOpenOrder pOrd);
    public delegate void _IMbtOrderClientEvents_OnHistoryAddedEventHandler(MbtOrderHistory pHist);
    public delegate void _IMbtOrderClientEvents_OnPositionEventHandler(MbtPosition pPos);

    public class MbtAccount
    {
        internal MbtOrderClient Client;
        public string Account { get; internal set; }
        public string SemiDelimited { get; internal set; }
        public string Bank { get; internal set; }
        public string Branch { get; internal set; }
        public string Customer { get; internal set; }
        public bool IsDemoAccount { get; internal set; }
        public bool PermedForEquities { get; internal set; }
        public bool PermedForForex { get; internal set; }
        public bool PermedForFutures { get; internal set; }
        public bool PermedForOptions { get; internal set; }
        public double Credit { get; internal set; }
        public double MMRMultiplier { get; internal set; }
        public double CurrentEquity { get; internal set; }
        public double CurrentExcess { get; internal set; }
        public double MorningCash { get; internal set; }
        public double MorningEquity { get; internal set; }
        public double MorningExcess { get; internal set; }
        public double OvernightExcess { get; internal set; }
        public double DailyRealizedPL { get; internal set; }
        public enumAcctState State { get; internal set; }
        internal int Shares;
        internal int Trades;
        public int SharesToday() { return Shares; }
        public int TradesToday() { return Trades; }

        /// <summary>Loads the account: its figures are the morning's, and it reports itself loaded.</summary>
        public void Load()
        {
            // The figures set when the order client connects never change here: no balance update
            // ever follows. The loaded event fires before Load returns, whereas the SDK fetches
            // the account from the order server and reports it when the data arrives.
            State = enumAcctState.AS_OK;
            Client.RaiseAccountLoaded(this);
        }
    }

    public class MbtOpenOrder
    {
        public MbtAccount Account { get; internal set; }
        public string OrderNumber { get; internal set; }
        public string Token { get; internal set; }
        public string Symbol { get; internal set; }
        public string Route { get; internal set; }
        public string CurrentEvent { get; internal set; }
        public string Time { get; internal set; }
        public DateTime UTCDateTime { get; internal set; }
        public bool Acknowledged { get; internal set; }
        public bool Replaceable { get; internal set; }
        public int BuySell { get; internal set; }
        public int Quantity { get; internal set; }
        public int SharesFilled { get; internal set; }
        public int OrderType { get; internal set; }
        public int TimeInForce { get; internal set; }
        public double Price { get; internal set; }
        public double StopPrice { get; internal set; }
        public double TrailingOffset { get; internal set; }
    }

    public class MbtOrderHistory
    {
        public MbtAccount Account { get; internal set; }
        public string OrderNumber { get; internal set; }
        public string Token { get; internal set; }
        public string Symbol { get; internal set; }
        public string Route { get; internal set; }
        public string Event { get; internal set; }
        public string Message { get; internal set; }
        public string Date { get; internal set; }
        public string Time { get; internal set; }
        public DateTime UTCDateTime { get; internal set; }
        public int BuySell { get; internal set; }
        public int Quantity { get; internal set; }
        public int SharesFilled { get; internal set; }
        public double Price { get; internal set; }
        public double StopPrice { get; internal set; }
    }

    public class MbtPosition
    {
        public MbtAccount Account { get; internal set; }
        public string Symbol { get; internal set; }
        public string Underlier { get; internal set; }
        public int AggregatePosition { get; internal set; }
        public int IntradayPosition { get; internal set; }
        public int OvernightPosition { get; internal set; }
        public int CloseableShares { get; internal set; }
        public int PendingBuyShares { get; internal set; }
        public int PendingSellShares { get; internal set; }
        public int StrategyShares { get; internal set; }
        public double AveragePrice { get; internal set; }
        public double AveragePrice2 { get; internal set; }
        public double IntradayPrice { get; internal set; }
        public double OvernightPrice { get; internal set; }
        public double RealizedPNL { get; internal set; }
        public double RealizedPNL2 { get; internal set; }
        public double MMRPct { get; internal set; }
        public double MMRUsed { get; internal set; }
        public bool MarginAlert { get; internal set; }
    }

    public class MbtRoute
    {
        public string Name { get; internal set; }
        public bool AllowDay { get; internal set; }
        public bool AllowDayPlus { get; internal set; }
        public bool AllowGTC { get; internal set; }
        public bool AllowIOC { get; internal set; }
        public bool AllowMarket { get; internal set; }
        public bool AllowMOC { get; internal set; }
        public bool AllowMOO { get; internal set; }
        public bool AllowOptionsFutures { get; internal set; }
        public bool AllowPref { get; internal set; }
        public bool AllowReplace { get; internal set; }
        public bool AllowStop { get; internal set; }
        public bool AllowStopLimit { get; internal set; }
        public bool AllowTimeTriggered { get; internal set; }
        public bool AllowTrailingStop { get; internal set; }
    }

    public class MbtList<T> : IEnumerable
    {
        internal readonly List<T> Items = new List<T>();
        public int Count { get { return Items.Count; } }
        public T this[int index] { get { return Items[index]; } }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class MbtAccounts : MbtList<MbtAccount>
    {
        public MbtAccount DefaultAccount { get; set; }

        public MbtAccount FindBySemiDelimited(string bstrSemiDelimited)
        {
            return Items.FirstOrDefault(a => string.Equals(a.SemiDelimited, bstrSemiDelimited, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class MbtOpenOrders : MbtList<MbtOpenOrder> { }
    public class MbtPositions : MbtList<MbtPosition> { }
    public class MbtRoutes : MbtList<MbtRoute> { }

    public class MbtOrderClient
    {
        // The capacity, side, time-in-force and order-type codes of the SDK that the client sends.
        private const int VALUE_BUY = 10000, VALUE_SELL = 10001, VALUE_SELLSHT = 10002;
        private static readonly int[] TIFs = { 10008, 10009, 10010, 10011, 10013 };
        private const int VALUE_MARKET = 10031, VALUE_STOP_MARKET = 10032, VALUE_STOP_LIMIT = 10033, VALUE_LIMIT = 10030;

        private int mnNextOrder = 1;

        public event _IMbtOrderClientEvents_OnConnectEventHandler OnConnect;
        public event _IMbtOrderClientEvents_OnCloseEventHandler OnClose;
        public event _IMbtOrderClientEvents_OnLogonSucceedEventHandler OnLogonSucceed;
        public event _IMbtOrderClientEvents_OnAccountEventHandler OnAccountLoaded;
        public event _IMbtOrderClientEvents_OnAccountEventHandler OnBalanceUpdate;
        public event _IMbtOrderClientEvents_OnAccountEventHandler OnDefaultAccountChanged;
        public event _IMbtOrderClientEvents_OnOpenOrderEventHandler OnSubmit;
        public event _IMbtOrderClientEvents_OnOpenOrderEventHandler OnAcknowledge;
        public event _IMbtOrderClientEvents_OnOpenOrderEventHandler OnExecute;
        public event _IMbtOrderClientEvents_OnOpenOrderEventHandler OnReplacePlaced;
        public event _IMbtOrderClientEvents_OnOpenOrderEventHandler OnReplaceRejected;
        public event _IMbtOrderClientEvents_OnOpenOrderEventHandler OnRemove;
        public event _IMbtOrderClientEvents_OnHistoryAddedEventHandler OnHistoryAdded;
        public event _IMbtOrderClientEvents_OnPositionEventHandler OnPositionAdded;
        public event _IMbtOrderClientEvents_OnPositionEventHandler OnPositionUpdated;

        public MbtOrderClient()
        {
            Accounts = new MbtAccounts();
            OpenOrders = new MbtOpenOrders();
            Positions = new MbtPositions();
            Routes = new MbtRoutes();
        }

        public MbtAccounts Accounts { get; private set; }
        public MbtOpenOrders OpenOrders { get; private set; }
        public MbtPositions Positions { get; private set; }
        public MbtRoutes Routes { get; private set; }
        public bool Connected { get; private set; }

        /// <summary>The signed-in user's demo account and the broker's route for it (MBTX: day orders only).</summary>
        internal void Connect(string sUser)
        {
            Accounts.Items.Clear();
            Routes.Items.Clear();
            var oAccount = new MbtAccount
            {
                Client = this, Account = sUser, SemiDelimited = "MBT;" + sUser, Bank = "MBT", Branch = "DEMO", Customer = sUser, IsDemoAccount = true,
                PermedForEquities = true, PermedForFutures = true, PermedForOptions = true, MMRMultiplier = 4,
                CurrentEquity = 100000, CurrentExcess = 100000, MorningCash = 100000, MorningEquity = 100000, MorningExcess = 100000, OvernightExcess = 100000,
                State = enumAcctState.AS_LOADING
            };
            Accounts.Items.Add(oAccount);
            Accounts.DefaultAccount = oAccount;
            Routes.Items.Add(new MbtRoute
            {
                Name = "MBTX", AllowDay = true, AllowDayPlus = true, AllowIOC = true, AllowMarket = true, AllowMOC = true, AllowMOO = true,
                AllowOptionsFutures = true, AllowReplace = true, AllowStop = true, AllowStopLimit = true, AllowTimeTriggered = true, AllowTrailingStop = true
            });
            Connected = true;
            OnConnect?.Invoke(0);
            OnLogonSucceed?.Invoke();
        }

        internal void Close()
        {
            if (!Connected) return;
            Connected = false;
            OnClose?.Invoke(0);
        }

        internal void RaiseAccountLoaded(MbtAccount oAccount) { OnAccountLoaded?.Invoke(oAccount); }

        /// <summary>
        /// Places an order: it is refused (with the reason in bstrRetMsg) unless the order server is
        /// connected, the account and route are the user's, the side, time in force and type are
        /// known codes, the quantity is positive and a limit or stop order has its price; otherwise
        /// it is numbered (bstrRetMsg), submitted and acknowledged.
        /// </summary>
        public bool Submit(int lBuySell, int lQuantity, string bstrSymbol, double dPrice, double dStopPrice, int lTimeInForce, int lCapacity, int lOrderType,
                           int lVolumeType, int lDisplayQuantity, MbtAccount pAccount, string bstrRoute, string bstrPrefMMID, double dPriceOther, double dPriceOther2,
                           DateTime dDateTrigger, ref DateTime dDateGoodUntil, int lExpMonth, int lExpYear, double dStrike, string bstrUnderlying, int lStrategy,
                           int lLegs, int lOpenClose, string bstrText, bool bConfirmed, ref string bstrRetMsg)
        {
            // In this stub only the checks below are made. Capacity, volume type, display
            // quantity, preferred market maker, the trigger and option fields, the text and the
            // confirmation flag are taken but unused, dDateGoodUntil is left as passed, and no
            // buying power is checked against the account. The SDK sends all of these with the
            // order.
            string sError = null;
            MbtRoute oRoute = Routes.Items.FirstOrDefault(r => string.Equals(r.Name, bstrRoute, StringComparison.OrdinalIgnoreCase));
            if (!Connected) sError = "Not connected to the order server.";
            else if (pAccount == null || !Accounts.Items.Contains(pAccount)) sError = "Invalid account.";
            else if (oRoute == null) sError = "Invalid route '" + bstrRoute + "'.";
            else if (string.IsNullOrEmpty(bstrSymbol)) sError = "Invalid symbol.";
            else if (lBuySell != VALUE_BUY && lBuySell != VALUE_SELL && lBuySell != VALUE_SELLSHT) sError = "Invalid side.";
            else if (!TIFs.Contains(lTimeInForce)) sError = "Invalid time in force.";
            else if (lTimeInForce == 10008 && !oRoute.AllowGTC) sError = "Route " + oRoute.Name + " accepts day orders only.";
            else if (lQuantity <= 0) sError = "Invalid quantity.";
            else if ((lOrderType == VALUE_LIMIT || lOrderType == VALUE_STOP_LIMIT) && dPrice <= 0) sError = "Invalid limit price.";
            else if ((lOrderType == VALUE_STOP_MARKET || lOrderType == VALUE_STOP_LIMIT) && dStopPrice <= 0) sError = "Invalid stop price.";
            if (sError != null) { bstrRetMsg = sError; return false; }

            DateTime dNow = DateTime.UtcNow;
            var oOrder = new MbtOpenOrder
            {
                Account = pAccount, OrderNumber = "MBT" + (mnNextOrder++).ToString(CultureInfo.InvariantCulture), Symbol = bstrSymbol, Route = oRoute.Name,
                BuySell = lBuySell, Quantity = lQuantity, OrderType = lOrderType, TimeInForce = lTimeInForce, Price = dPrice, StopPrice = dStopPrice,
                TrailingOffset = dPriceOther, UTCDateTime = dNow, Time = dNow.ToLocalTime().ToString("HH:mm:ss", CultureInfo.InvariantCulture),
                Replaceable = oRoute.AllowReplace, CurrentEvent = "Enter"
            };
            oOrder.Token = oOrder.OrderNumber;
            OpenOrders.Items.Add(oOrder);
            pAccount.Trades++;
            bstrRetMsg = oOrder.OrderNumber;
            // Submission and acknowledgement both fire inside Submit, one right after the other.
            // No execution or position event ever follows, so Positions stays empty. In the SDK
            // the acknowledgement and any fills come later from the server.
            OnSubmit?.Invoke(oOrder);
            oOrder.Acknowledged = true;
            oOrder.CurrentEvent = "Acknowledged";
            OnAcknowledge?.Invoke(oOrder);
            return true;
        }

        /// <summary>Changes the prices, type and time in force of an open order.</summary>
        public bool Replace(string bstrOrderNumber, int lQuantity, int lDisplayQuantity, int lOrderType, int lTimeInForce, double dPrice, double dStopPrice,
                            double dPriceOther, double dPriceOther2, int lDiscretionary, int lVolumeType, bool bConfirmed, ref string bstrRetMsg)
        {
            MbtOpenOrder oOrder = Find(bstrOrderNumber);
            if (oOrder == null) { bstrRetMsg = "Order " + bstrOrderNumber + " is not open."; return false; }
            // Unlike Submit, this stub does not check the new order type or prices. Display
            // quantity, discretion, volume type and the confirmation flag are unused, and the
            // replace is accepted or rejected within the call rather than by the server.
            if (!oOrder.Replaceable || !TIFs.Contains(lTimeInForce) || lQuantity <= 0)
            {
                oOrder.CurrentEvent = "Replace Reject";
                OnReplaceRejected?.Invoke(oOrder);
                bstrRetMsg = "Replace rejected.";
                return false;
            }
            oOrder.Quantity = lQuantity;
            oOrder.OrderType = lOrderType;
            oOrder.TimeInForce = lTimeInForce;
            oOrder.Price = dPrice;
            oOrder.StopPrice = dStopPrice;
            oOrder.TrailingOffset = dPriceOther;
            oOrder.CurrentEvent = "Successfully Replaced";
            OnReplacePlaced?.Invoke(oOrder);
            return true;
        }

        /// <summary>Cancels an open order: it leaves the open orders and its history records the cancel.</summary>
        public bool Cancel(string bstrOrderNumber, ref string bstrRetMsg)
        {
            MbtOpenOrder oOrder = Find(bstrOrderNumber);
            if (oOrder == null) { bstrRetMsg = "Order " + bstrOrderNumber + " is not open."; return false; }
            OpenOrders.Items.Remove(oOrder);
            oOrder.CurrentEvent = "Order Cancelled";
            DateTime dNow = DateTime.UtcNow;
            // This stub adds a history record only on a cancel. Submits and replaces add none,
            // whereas the SDK's order history also records an order's earlier events.
            OnHistoryAdded?.Invoke(new MbtOrderHistory
            {
                Account = oOrder.Account, OrderNumber = oOrder.OrderNumber, Token = oOrder.Token, Symbol = oOrder.Symbol, Route = oOrder.Route,
                Event = oOrder.CurrentEvent, Message = "Cancelled by user", BuySell = oOrder.BuySell, Quantity = oOrder.Quantity, Price = oOrder.Price,
                StopPrice = oOrder.StopPrice, UTCDateTime = dNow, Date = dNow.ToLocalTime().ToString("MM/dd/yyyy", CultureInfo.InvariantCulture),
                Time = dNow.ToLocalTime().ToString("HH:mm:ss", CultureInfo.InvariantCulture)
            });
            OnRemove?.Invoke(oOrder);
            return true;
        }

        private MbtOpenOrder Find(string sOrderNumber)
        {
            return OpenOrders.Items.FirstOrDefault(o => string.Equals(o.OrderNumber, sOrderNumber, StringComparison.OrdinalIgnoreCase));
        }
    }
}
