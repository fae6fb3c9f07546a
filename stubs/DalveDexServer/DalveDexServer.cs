// Stand-in for the DalveDex REST service (not here) that 099's CDalveDexClient calls: HTTP on
// 127.0.0.1 under /v1/, written from what the client sends and reads. Every call must carry an
// OAuth 1.0 HMAC-SHA1 signature made with the one application's and user's keys it knows;
// anything else is refused with 401. It holds one account with its cash: accounts.xml lists it,
// accounts/<account>/orders.xml takes FIXML requests (a new order is received, status "0", and
// accepted, "2", once the service has it; a cancel of a working order cancels it, "8"; a replace
// changes its type, time in force and prices) and lists the account's orders as execution
// reports. There is no market here: nothing fills.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace DalveDexServerStandIn
{
    public sealed class DalveDexServer
    {
        static readonly XNamespace FIXML = "http://www.fixprotocol.org/FIXML-5-0-SP2";
        readonly HttpListener moListener = new HttpListener();
        readonly string msConsumerKey, msConsumerSecret, msToken, msTokenSecret, msAccount;
        readonly double mdCash;
        int mnOrderID;

        /// <summary>The account's orders by ID: the last FIXML request for each, and its status code.</summary>
        public readonly Dictionary<string, KeyValuePair<XElement, string>> Orders = new Dictionary<string, KeyValuePair<XElement, string>>();

        public DalveDexServer(string sHost, int nPort, string sConsumerKey, string sConsumerSecret, string sToken, string sTokenSecret, string sAccount, double dCash)
        {
            msConsumerKey = sConsumerKey; msConsumerSecret = sConsumerSecret; msToken = sToken; msTokenSecret = sTokenSecret;
            msAccount = sAccount; mdCash = dCash;
            if (nPort == 0)
            {
                var oFree = new TcpListener(IPAddress.Parse(sHost), 0);
                oFree.Start(); nPort = ((IPEndPoint)oFree.LocalEndpoint).Port; oFree.Stop();
            }
            Port = nPort;
            moListener.Prefixes.Add("http://" + sHost + ":" + nPort + "/v1/");
        }

        /// <summary>The port it listens on (a free one when made with 0).</summary>
        public int Port { get; }

        public void Start()
        {
            moListener.Start();
            new Thread(Serve) { IsBackground = true, Name = "DalveDexServer" }.Start();
        }

        public void Stop() => moListener.Close();

        static void Main()
        {
            var o = ConfigurationManager.AppSettings;
            var oServer = new DalveDexServer(o["ListenHost"], int.Parse(o["Port"]), o["ConsumerKey"], o["ConsumerSecret"], o["OAuthToken"], o["OAuthTokenSecret"],
                                             o["Account"], double.Parse(o["Cash"], CultureInfo.InvariantCulture));
            oServer.Start();
            Console.WriteLine("DalveDex stand-in on http://{0}:{1}/v1/", o["ListenHost"], oServer.Port);
            Thread.Sleep(Timeout.Infinite);
        }

        void Serve()
        {
            while (moListener.IsListening)
            {
                HttpListenerContext oContext;
                try { oContext = moListener.GetContext(); } catch (Exception) { return; }
                int nStatus = 200;
                XElement xAnswer;
                try
                {
                    lock (Orders) xAnswer = Answer(oContext.Request, ref nStatus);
                }
                catch (Exception ex)
                {
                    nStatus = 400; xAnswer = Error(ex.Message);
                }
                byte[] abBody = Encoding.UTF8.GetBytes(xAnswer.ToString(SaveOptions.DisableFormatting));
                oContext.Response.StatusCode = nStatus;
                oContext.Response.ContentType = "text/xml";
                oContext.Response.OutputStream.Write(abBody, 0, abBody.Length);
                oContext.Response.Close();
            }
        }

        static XElement Error(string sText) => new XElement("response", new XElement("error", sText));

        XElement Answer(HttpListenerRequest oRequest, ref int nStatus)
        {
            if (!Signed(oRequest)) { nStatus = 401; return Error("Invalid OAuth signature or keys."); }
            string sPath = oRequest.Url.AbsolutePath.Substring("/v1/".Length);
            if (oRequest.HttpMethod == "GET" && sPath == "accounts.xml")
                return new XElement("response", new XElement("accounts", new XElement("accountsummary",
                    new XElement("account", msAccount),
                    new XElement("accountbalance", new XElement("account", msAccount), new XElement("accountvalue", mdCash),
                        new XElement("buyingpower", new XElement("stock", mdCash)), new XElement("money", new XElement("cash", mdCash))))));
            if (sPath != "accounts/" + msAccount + "/orders.xml") { nStatus = 404; return Error("Unknown account or call: " + sPath); }
            if (oRequest.HttpMethod == "GET")
                return new XElement("response", new XElement("orderstatus", Orders.Select(p => new XElement("order",
                    new XElement("fixmlmessage", new XElement(FIXML + "FIXML", Report(p.Key, p.Value.Key, p.Value.Value)).ToString(SaveOptions.DisableFormatting))))));

            XElement xRequest;
            using (var oReader = new StreamReader(oRequest.InputStream)) xRequest = XElement.Parse(oReader.ReadToEnd()).Elements().First();
            if ((string)xRequest.Attribute("Acct") != msAccount) { nStatus = 400; return Error("The order's account is not this user's."); }
            string sID;
            switch (xRequest.Name.LocalName)
            {
                case "Order":
                    string sType = (string)xRequest.Attribute("Typ");
                    if ((double?)xRequest.Element(FIXML + "OrdQty")?.Attribute("Qty") > 0 != true || string.IsNullOrEmpty((string)xRequest.Element(FIXML + "Instrmt")?.Attribute("Sym"))
                        || !"1234".Contains(sType ?? "x") || ((sType == "2" || sType == "4") && xRequest.Attribute("Px") == null))
                    { nStatus = 400; return Error("The order is incomplete."); }
                    sID = "SVI-" + (++mnOrderID).ToString("D8");
                    Orders[sID] = new KeyValuePair<XElement, string>(xRequest, "2");
                    return new XElement("response", new XElement("clientorderid", sID), new XElement("orderstatus", "0"));
                case "OrdCxlReq":
                case "OrdCxlRplcReq":
                    sID = (string)xRequest.Attribute("OrigID");
                    if (sID == null || !Orders.ContainsKey(sID) || Orders[sID].Value != "2") { nStatus = 400; return Error("The order is not working: " + sID); }
                    Orders[sID] = xRequest.Name.LocalName == "OrdCxlReq" ? new KeyValuePair<XElement, string>(Orders[sID].Key, "8")
                                                                        : new KeyValuePair<XElement, string>(xRequest, "2");
                    return new XElement("response", new XElement("clientorderid", sID), new XElement("orderstatus", Orders[sID].Value));
            }
            nStatus = 400;
            return Error("Unknown request: " + xRequest.Name.LocalName);
        }

        /// <summary>An order's execution report: the request's terms with its ID and status, nothing filled.</summary>
        static XElement Report(string sID, XElement xOrder, string sStatus)
        {
            var xReport = new XElement(FIXML + "ExecRpt", new XAttribute("ID", sID), new XAttribute("Stat", sStatus), new XAttribute("CumQty", 0), new XAttribute("AvgPx", 0));
            foreach (string sName in new[] { "Acct", "Side", "Typ", "TmInForce", "Px", "StopPx" })
                if (xOrder.Attribute(sName) != null) xReport.Add(new XAttribute(sName, (string)xOrder.Attribute(sName)));
            xReport.Add(xOrder.Elements());
            return xReport;
        }

        /// <summary>Checks the OAuth 1.0 header: the known keys, and the HMAC-SHA1 signature of the call.</summary>
        bool Signed(HttpListenerRequest oRequest)
        {
            string sHeader = oRequest.Headers["Authorization"];
            if (sHeader == null || !sHeader.StartsWith("OAuth ")) return false;
            var colParams = new SortedDictionary<string, string>(StringComparer.Ordinal);
            foreach (string sPart in sHeader.Substring(6).Split(','))
            {
                string[] asPair = sPart.Trim().Split(new[] { '=' }, 2);
                if (asPair.Length == 2) colParams[Uri.UnescapeDataString(asPair[0])] = Uri.UnescapeDataString(asPair[1].Trim('"'));
            }
            if (!colParams.TryGetValue("oauth_signature", out string sSignature) || colParams.GetValueOrDefault("oauth_consumer_key") != msConsumerKey
                || colParams.GetValueOrDefault("oauth_token") != msToken) return false;
            colParams.Remove("oauth_signature");
            // The base string here is built only from the Authorization header's parameters and
            // the URL without its query. OAuth 1.0 also signs any query and form-encoded body
            // parameters, so a signed call that carries them would not match here.
            string sBase = oRequest.HttpMethod + "&" + Uri.EscapeDataString(oRequest.Url.GetLeftPart(UriPartial.Path)) + "&" +
                Uri.EscapeDataString(string.Join("&", colParams.Select(p => Uri.EscapeDataString(p.Key) + "=" + Uri.EscapeDataString(p.Value))));
            using (var oHMAC = new HMACSHA1(Encoding.ASCII.GetBytes(Uri.EscapeDataString(msConsumerSecret) + "&" + Uri.EscapeDataString(msTokenSecret))))
                return Convert.ToBase64String(oHMAC.ComputeHash(Encoding.ASCII.GetBytes(sBase))) == sSignature;
        }
    }

    static class DictionaryExtensions
    {
        public static string GetValueOrDefault(this IDictionary<string, string> colValues, string sKey) => colValues.TryGetValue(sKey, out string sValue) ? sValue : null;
    }
}
