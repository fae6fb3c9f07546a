// Stand-in for the Interactive Brokers TWS API as the Java client converted for .NET offers it
// (com.ib.client, java.util.Vector, java.lang.Exception): the members that 016's CIBClient calls
// or implements. EClientSocket talks to the TWS stand-in (stubs/TWS) over EMessage's line
// protocol; its reader thread hands each message to the EWrapper, as the real reader does.
using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace java.lang
{
    /// <summary>
    /// Imitates the Java-style Interactive Brokers client classes. Contract and Order flatten to
    /// positional string fields and are rebuilt from them. EClientSocket writes each request as one
    /// EMessage line. A background reader thread parses each incoming line and calls the matching
    /// EWrapper method until the stream ends. It then calls connectionClosed only if the socket was
    /// still marked connected, so eDisconnect, which clears that flag first, gets no such callback.
    /// Message kinds that the switch does not name are dropped without any callback.
    /// </summary>
    public class Exception : System.Exception
    {
        public Exception() { }
        public Exception(string message) : base(message) { }
    }
}

namespace java.util
{
    public class Vector : System.Collections.ArrayList
    {
        public void add(object o) { Add(o); }
        public object get(int index) { return this[index]; }
        public int size() { return Count; }
    }
}

namespace com.ib.client
{
    public interface AnyWrapper
    {
        void error(java.lang.Exception e);
        void error(string str);
        void error(int id, int errorCode, string errorMsg);
        void connectionClosed();
    }

    public interface EWrapper : AnyWrapper
    {
        void tickPrice(int tickerId, int field, double price, int canAutoExecute);
        void tickSize(int tickerId, int field, int size);
        void tickOptionComputation(int tickerId, int field, double impliedVol, double delta, double optPrice, double pvDividend, double gamma, double vega, double theta, double undPrice);
        void tickGeneric(int tickerId, int tickType, double value);
        void tickString(int tickerId, int tickType, string value);
        void tickEFP(int tickerId, int tickType, double basisPoints, string formattedBasisPoints, double impliedFuture, int holdDays, string futureExpiry, double dividendImpact, double dividendsToExpiry);
        void orderStatus(int orderId, string status, int filled, int remaining, double avgFillPrice, int permId, int parentId, double lastFillPrice, int clientId, string whyHeld);
        void openOrder(int orderId, Contract contract, Order order, OrderState orderState);
        void openOrderEnd();
        void updateAccountValue(string key, string value, string currency, string accountName);
        void updatePortfolio(Contract contract, int position, double marketPrice, double marketValue, double averageCost, double unrealizedPNL, double realizedPNL, string accountName);
        void updateAccountTime(string timeStamp);
        void accountDownloadEnd(string accountName);
        void nextValidId(int orderId);
        void contractDetails(int reqId, ContractDetails contractDetails);
        void bondContractDetails(int reqId, ContractDetails contractDetails);
        void contractDetailsEnd(int reqId);
        void execDetails(int reqId, Contract contract, Execution execution);
        void execDetailsEnd(int reqId);
        void updateMktDepth(int tickerId, int position, int operation, int side, double price, int size);
        void updateMktDepthL2(int tickerId, int position, string marketMaker, int operation, int side, double price, int size);
        void updateNewsBulletin(int msgId, int msgType, string message, string origExchange);
        void managedAccounts(string accountsList);
        void receiveFA(int faDataType, string xml);
        void historicalData(int reqId, string date, double open, double high, double low, double close, int volume, int count, double WAP, bool hasGaps);
        void scannerParameters(string xml);
        void scannerData(int reqId, int rank, ContractDetails contractDetails, string distance, string benchmark, string projection, string legsStr);
        void realtimeBar(int reqId, long time, double open, double high, double low, double close, long volume, double wap, int count);
        void currentTime(long time);
        void fundamentalData(int reqId, string data);
        void deltaNeutralValidation(int reqId, UnderComp underComp);
        void tickSnapshotEnd(int reqId);
        void marketDataType(int reqId, int marketDataType);
        void commissionReport(CommissionReport commissionReport);
        void position(string account, Contract contract, int pos);
        void positionEnd();
        void accountSummary(int reqId, string account, string tag, string value, string currency);
        void accountSummaryEnd(int reqId);
    }

    public class ComboLeg
    {
        public int m_conId;
        public int m_ratio;
        public string m_action;
        public string m_exchange;
        public int m_openClose;
        public int m_shortSaleSlot;
        public string m_designatedLocation;
    }

    public class Contract
    {
        public int m_conId;
        public string m_symbol;
        public string m_secType;
        public string m_expiry;
        public double m_strike;
        public string m_right;
        public string m_multiplier;
        public string m_exchange;
        public string m_primaryExch;
        public string m_currency;
        public string m_localSymbol;
        public java.util.Vector m_comboLegs = new java.util.Vector();

        internal string[] Fields()
        {
            var legs = new StringBuilder();
            // Only conId, ratio, action and exchange of each leg go on the wire, so m_openClose,
            // m_shortSaleSlot and m_designatedLocation set on a leg are lost, whereas the real
            // client sends them for combo orders.
            foreach (ComboLeg l in m_comboLegs)
                legs.Append(l.m_conId).Append(':').Append(l.m_ratio).Append(':').Append(l.m_action).Append(':').Append(l.m_exchange).Append(';');
            return new[] { EMessage.Text(m_conId), EMessage.Text(m_symbol), EMessage.Text(m_secType), EMessage.Text(m_expiry), EMessage.Text(m_strike),
                EMessage.Text(m_right), EMessage.Text(m_multiplier), EMessage.Text(m_exchange), EMessage.Text(m_primaryExch), EMessage.Text(m_currency),
                EMessage.Text(m_localSymbol), legs.ToString() };
        }

        internal static Contract From(string[] f, int i)
        {
            var c = new Contract { m_conId = EMessage.Int(f[i]), m_symbol = f[i + 1], m_secType = f[i + 2], m_expiry = f[i + 3], m_strike = EMessage.Dbl(f[i + 4]),
                m_right = f[i + 5], m_multiplier = f[i + 6], m_exchange = f[i + 7], m_primaryExch = f[i + 8], m_currency = f[i + 9], m_localSymbol = f[i + 10] };
            foreach (string leg in f[i + 11].Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] p = leg.Split(':');
                c.m_comboLegs.add(new ComboLeg { m_conId = EMessage.Int(p[0]), m_ratio = EMessage.Int(p[1]), m_action = p[2], m_exchange = p[3] });
            }
            return c;
        }
    }

    public class ContractDetails
    {
        public Contract m_summary = new Contract();
    }

    public class Order
    {
        public string m_action;
        public int m_totalQuantity;
        public string m_orderType;
        public double m_lmtPrice;
        public double m_auxPrice;
        public string m_tif;
        public string m_account;
        public string m_goodAfterTime;
        public bool m_outsideRth;
        public bool m_allOrNone;
        public string m_faGroup;
        public string m_faMethod;
        public string m_faPercentage;
        public string m_faProfile;
        public string m_clearingIntent;
        public bool m_transmit = true;

        internal string[] Fields()
        {
            return new[] { EMessage.Text(m_action), EMessage.Text(m_totalQuantity), EMessage.Text(m_orderType), EMessage.Text(m_lmtPrice), EMessage.Text(m_auxPrice),
                EMessage.Text(m_tif), EMessage.Text(m_account), EMessage.Text(m_goodAfterTime), EMessage.Text(m_outsideRth), EMessage.Text(m_allOrNone),
                EMessage.Text(m_faGroup), EMessage.Text(m_faMethod), EMessage.Text(m_faPercentage), EMessage.Text(m_faProfile), EMessage.Text(m_clearingIntent),
                EMessage.Text(m_transmit) };
        }

        internal static Order From(string[] f, int i)
        {
            return new Order { m_action = f[i], m_totalQuantity = EMessage.Int(f[i + 1]), m_orderType = f[i + 2], m_lmtPrice = EMessage.Dbl(f[i + 3]),
                m_auxPrice = EMessage.Dbl(f[i + 4]), m_tif = f[i + 5], m_account = f[i + 6].Length == 0 ? null : f[i + 6], m_goodAfterTime = f[i + 7],
                m_outsideRth = EMessage.Bool(f[i + 8]), m_allOrNone = EMessage.Bool(f[i + 9]), m_faGroup = f[i + 10], m_faMethod = f[i + 11],
                m_faPercentage = f[i + 12], m_faProfile = f[i + 13], m_clearingIntent = f[i + 14], m_transmit = EMessage.Bool(f[i + 15]) };
        }
    }

    public class OrderState
    {
        public string m_status;
    }

    public class Execution
    {
        public int m_orderId;
        public string m_execId;
        public string m_time;
        public string m_acctNumber;
        public string m_side;
        public int m_shares;
        public double m_price;
    }

    public class ExecutionFilter
    {
        public int m_clientId;
        public string m_acctCode;
        public string m_time;
        public string m_symbol;
    }

    public class CommissionReport
    {
        public string m_execId;
        public double m_commission;
    }

    public class UnderComp
    {
        public int m_conId;
        public double m_delta;
        public double m_price;
    }

    /// <summary>The API's connection to TWS: requests go out as EMessage lines, and a reader
    /// thread hands every answer to the wrapper.</summary>
    public class EClientSocket
    {
        private readonly EWrapper m_anyWrapper;
        private TcpClient m_socket;
        private StreamWriter m_writer;
        private volatile bool m_connected;

        public EClientSocket(AnyWrapper anyWrapper)
        {
            // The cast happens at construction, so a wrapper that implements only AnyWrapper fails
            // here with InvalidCastException; the real client keeps the AnyWrapper as given and
            // casts only when it needs EWrapper callbacks.
            m_anyWrapper = (EWrapper)anyWrapper;
        }

        public EWrapper wrapper() { return m_anyWrapper; }

        public bool isConnected() { return m_connected; }

        public void eConnect(string host, int port, int clientId)
        {
            // A second eConnect while connected returns silently in this stub, whereas the real
            // client reports error 501, already connected.
            if (m_connected) return;
            try
            {
                if (string.IsNullOrEmpty(host)) host = "127.0.0.1";
                m_socket = new TcpClient();
                m_socket.Connect(host, port);
                NetworkStream stream = m_socket.GetStream();
                m_writer = new StreamWriter(stream, new UTF8Encoding(false));
                var reader = new StreamReader(stream, new UTF8Encoding(false));
                Send("HELLO", clientId);
                m_connected = true;
                var thread = new Thread(() => Read(reader)) { IsBackground = true, Name = "EReader" };
                thread.Start();
            }
            catch (System.Exception ex)
            {
                m_connected = false;
                // A failed connect arrives as error(Exception) carrying the .NET exception
                // message, where the real client reports error code 502 with its own
                // connect-failure text.
                m_anyWrapper.error(new java.lang.Exception(ex.Message));
            }
        }

        public void eDisconnect()
        {
            if (m_socket == null) return;
            m_connected = false;
            try { m_socket.Close(); } catch (System.Exception) { }
            m_socket = null;
        }

        public void close() { eDisconnect(); }

        public void placeOrder(int id, Contract contract, Order order) { Send("PLACE", id, contract.Fields(), order.Fields()); }
        public void cancelOrder(int id) { Send("CANCEL", id); }
        public void reqAccountUpdates(bool subscribe, string acctCode) { Send("ACCOUNT", subscribe, acctCode); }
        public void reqOpenOrders() { Send("OPENORDERS"); }
        public void reqAutoOpenOrders(bool bAutoBind) { Send("AUTOOPEN", bAutoBind); }
        /// <summary>
        /// Only the filter's account code is sent; m_clientId, m_time and m_symbol are ignored, so
        /// executions are not narrowed by them as they are in the real request.
        /// </summary>
        public void reqExecutions(int reqId, ExecutionFilter filter) { Send("EXECUTIONS", reqId, filter == null ? "" : filter.m_acctCode); }
        public void reqContractDetails(int reqId, Contract contract) { Send("CONTRACT", reqId, contract.Fields()); }

        private void Send(params object[] fields)
        {
            // As the real client does, a request while not connected is answered with error 504.
            if (m_writer == null || (m_socket == null)) { m_anyWrapper.error(-1, 504, "Not connected"); return; }
            try { EMessage.Write(m_writer, fields); }
            catch (System.Exception ex) { m_anyWrapper.error(new java.lang.Exception(ex.Message)); }
        }

        private void Read(StreamReader reader)
        {
            try
            {
                string[] f;
                while ((f = EMessage.Read(reader)) != null) Dispatch(f);
            }
            catch (System.Exception) { }
            bool wasConnected = m_connected;
            m_connected = false;
            if (wasConnected) m_anyWrapper.connectionClosed();
        }

        private void Dispatch(string[] f)
        {
            EWrapper w = m_anyWrapper;
            int c = EMessage.CONTRACT_FIELDS;
            switch (f[0])
            {
                case "NEXTID": w.nextValidId(EMessage.Int(f[1])); break;
                case "ACCOUNTS": w.managedAccounts(f[1]); break;
                case "ACCTVALUE": w.updateAccountValue(f[1], f[2], f[3], f[4]); break;
                case "ACCTTIME": w.updateAccountTime(f[1]); break;
                case "ACCTEND": w.accountDownloadEnd(f[1]); break;
                case "PORTFOLIO":
                    w.updatePortfolio(Contract.From(f, 1), EMessage.Int(f[1 + c]), EMessage.Dbl(f[2 + c]), EMessage.Dbl(f[3 + c]), EMessage.Dbl(f[4 + c]),
                        EMessage.Dbl(f[5 + c]), EMessage.Dbl(f[6 + c]), f[7 + c]);
                    break;
                case "OPENORDER":
                    w.openOrder(EMessage.Int(f[1]), Contract.From(f, 2), Order.From(f, 2 + c), new OrderState { m_status = f[2 + c + EMessage.ORDER_FIELDS] });
                    break;
                case "OPENORDEREND": w.openOrderEnd(); break;
                case "STATUS":
                    w.orderStatus(EMessage.Int(f[1]), f[2], EMessage.Int(f[3]), EMessage.Int(f[4]), EMessage.Dbl(f[5]), EMessage.Int(f[6]), EMessage.Int(f[7]),
                        EMessage.Dbl(f[8]), EMessage.Int(f[9]), f[10]);
                    break;
                case "EXEC":
                    w.execDetails(EMessage.Int(f[1]), Contract.From(f, 2), new Execution { m_orderId = EMessage.Int(f[2 + c]), m_execId = f[3 + c], m_time = f[4 + c],
                        m_acctNumber = f[5 + c], m_side = f[6 + c], m_shares = EMessage.Int(f[7 + c]), m_price = EMessage.Dbl(f[8 + c]) });
                    break;
                case "EXECEND": w.execDetailsEnd(EMessage.Int(f[1])); break;
                case "CONTRACTDETAILS": w.contractDetails(EMessage.Int(f[1]), new ContractDetails { m_summary = Contract.From(f, 2) }); break;
                case "CONTRACTEND": w.contractDetailsEnd(EMessage.Int(f[1])); break;
                case "ERROR": w.error(EMessage.Int(f[1]), EMessage.Int(f[2]), f[3]); break;
            }
        }
    }
}
