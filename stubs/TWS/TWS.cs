// Stand-in for Interactive Brokers' Trader Workstation (not here): the API socket that 016's
// CIBClient reaches through the API stand-in (stubs/IBApi), on 127.0.0.1. It keeps the accounts
// it was started with and the orders of the run in memory: it hands out order IDs, accepts an
// order that names an action, a quantity and a known order type (otherwise it rejects it with an
// error code as TWS does), reports it Submitted, cancels it on request and numbers contracts. No
// market: nothing fills.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using com.ib.client;

namespace TWS
{
    internal class CTWSOrder
    {
        public int Id;
        public string[] Contract;
        public string[] Order;
        public string Status;
        public int PermId;
    }

    internal static class Program
    {
        private static readonly object Gate = new object();
        private static readonly Dictionary<int, CTWSOrder> Orders = new Dictionary<int, CTWSOrder>();
        private static readonly Dictionary<string, int> ContractIds = new Dictionary<string, int>();
        private static readonly string[] OrderTypes = { "MKT", "MOC", "LMT", "LMTCLS", "PEGMKT", "STP", "STP LMT", "TRAIL", "TRAIL LIMIT", "MTL" };
        private static string[] Accounts;
        private static int NextId = 1;
        private static int NextPermId = 1000;

        private static int Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0], CultureInfo.InvariantCulture) : 7496;
            Accounts = (args.Length > 1 ? args[1] : "DU100001").Split(',');
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("TWS stand-in listening on 127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private static void Serve(TcpClient client)
        {
            using (client)
            {
                NetworkStream stream = client.GetStream();
                var reader = new StreamReader(stream, new UTF8Encoding(false));
                var writer = new StreamWriter(stream, new UTF8Encoding(false));
                try
                {
                    string[] f;
                    while ((f = EMessage.Read(reader)) != null)
                        lock (Gate) Answer(f, writer);
                }
                catch (IOException) { }
            }
        }

        private static void Answer(string[] f, StreamWriter w)
        {
            int c = EMessage.CONTRACT_FIELDS;
            switch (f[0])
            {
                case "HELLO":
                    EMessage.Write(w, "NEXTID", NextId);
                    EMessage.Write(w, "ACCOUNTS", string.Join(",", Accounts));
                    break;
                case "ACCOUNT":
                    if (!EMessage.Bool(f[1])) break;
                    foreach (string account in Accounts.Where(a => f[2].Length == 0 || a == f[2]))
                    {
                        // Every account reports the same fixed balances in this stub (100000.00
                        // net liquidation and cash, no positions or profit), unlike TWS, which
                        // reports each account's actual values.
                        EMessage.Write(w, "ACCTVALUE", "NetLiquidation", "100000.00", "USD", account);
                        EMessage.Write(w, "ACCTVALUE", "CashBalance", "100000.00", "USD", account);
                        EMessage.Write(w, "ACCTVALUE", "BuyingPower", "400000.00", "USD", account);
                        EMessage.Write(w, "ACCTVALUE", "GrossPositionValue", "0.00", "USD", account);
                        EMessage.Write(w, "ACCTVALUE", "RealizedPnL", "0.00", "USD", account);
                        EMessage.Write(w, "ACCTTIME", DateTime.Now.ToString("HH:mm", CultureInfo.InvariantCulture));
                        EMessage.Write(w, "ACCTEND", account);
                    }
                    break;
                case "PLACE":
                    Place(EMessage.Int(f[1]), EMessage.Slice(f, 2, c), EMessage.Slice(f, 2 + c, EMessage.ORDER_FIELDS), w);
                    break;
                case "CANCEL":
                    CTWSOrder order;
                    int id = EMessage.Int(f[1]);
                    if (!Orders.TryGetValue(id, out order) || order.Status != "Submitted")
                    {
                        EMessage.Write(w, "ERROR", id, 135, "Can't find order with id =" + id);
                        break;
                    }
                    order.Status = "Cancelled";
                    Status(order, w);
                    break;
                case "OPENORDERS":
                    foreach (CTWSOrder o in Orders.Values.Where(o => o.Status == "Submitted"))
                        EMessage.Write(w, "OPENORDER", o.Id, o.Contract, o.Order, o.Status);
                    EMessage.Write(w, "OPENORDEREND");
                    break;
                case "EXECUTIONS":
                    // Executions end at once with none listed in this stub, because no order here
                    // ever fills; TWS first sends the executions of filled orders for the request.
                    EMessage.Write(w, "EXECEND", f[1]);
                    break;
                case "CONTRACT":
                    string[] contract = EMessage.Slice(f, 2, c);
                    string key = string.Join("|", contract[1], contract[2], contract[3], contract[4], contract[5], contract[9]);
                    int conId;
                    // Contract IDs in this stub count up from 1001 in the order that new symbol,
                    // type, expiry, strike, right and currency keys are first asked for, so the
                    // same instrument can get another ID on another run, unlike TWS, whose
                    // contract IDs are fixed for each instrument.
                    if (!ContractIds.TryGetValue(key, out conId)) ContractIds[key] = conId = 1000 + ContractIds.Count + 1;
                    contract[0] = conId.ToString(CultureInfo.InvariantCulture);
                    EMessage.Write(w, "CONTRACTDETAILS", f[1], contract);
                    EMessage.Write(w, "CONTRACTEND", f[1]);
                    break;
            }
        }

        private static void Place(int id, string[] contract, string[] order, StreamWriter w)
        {
            CTWSOrder known;
            if (Orders.TryGetValue(id, out known))
            {
                // The same ID again changes the open order (prices, quantity), as TWS does.
                if (known.Status != "Submitted") { EMessage.Write(w, "ERROR", id, 201, "Order rejected - reason:Order is not open"); return; }
                known.Order = order;
                EMessage.Write(w, "OPENORDER", id, known.Contract, known.Order, known.Status);
                return;
            }
            if (id < NextId) { EMessage.Write(w, "ERROR", id, 103, "Duplicate order id"); return; }
            if (contract[1].Length == 0) { EMessage.Write(w, "ERROR", id, 321, "Error validating request:-'a' : cause - Missing symbol"); return; }
            if (order[0] != "BUY" && order[0] != "SELL" && order[0] != "SSHORT") { EMessage.Write(w, "ERROR", id, 201, "Order rejected - reason:Invalid action"); return; }
            if (!OrderTypes.Contains(order[2])) { EMessage.Write(w, "ERROR", id, 201, "Order rejected - reason:Invalid order type"); return; }
            if (EMessage.Int(order[1]) <= 0 && order[12].Length == 0) { EMessage.Write(w, "ERROR", id, 434, "The order size cannot be zero"); return; }
            if (order[6].Length > 0 && !Accounts.Contains(order[6])) { EMessage.Write(w, "ERROR", id, 203, "The security is not available or allowed for this account"); return; }
            NextId = id + 1;
            var o = new CTWSOrder { Id = id, Contract = contract, Order = order, Status = "Submitted", PermId = NextPermId++ };
            Orders[id] = o;
            EMessage.Write(w, "OPENORDER", id, contract, order, o.Status);
            Status(o, w);
        }

        private static void Status(CTWSOrder o, StreamWriter w)
        {
            int quantity = EMessage.Int(o.Order[1]);
            // The fill figures are always zero in this stub, and the remaining quantity is the
            // whole order (0 once cancelled), unlike TWS, which fills orders against the market
            // and reports filled quantities and prices in this message.
            EMessage.Write(w, "STATUS", o.Id, o.Status, 0, o.Status == "Cancelled" ? 0 : quantity, 0.0, o.PermId, 0, 0.0, 0, "");
        }
    }
}
