// Stand-in for the vendor's web service OTWebService (OTWebService.asmx, namespace
// http://tempuri.org/OTWebService/Service1), which can't be had here. It answers the SOAP 1.1
// envelopes (document/literal, wrapped) that 008's proxy OTWebService sends, over HTTP on
// 127.0.0.1:
// - the licence calls (reg codes, CD keys, subscription, brokerage and OmniPilot agreements,
//   brokerage key, customer sign-in, registration list) always refuse;
// - the data calls answer from the data it holds, loaded from an XML file (see OTWebService.xml):
//   new message counts, the earnings calendar, OmniData settings and corrections;
// - the report calls (data feed, trade type, order executions, positions, e-mail, feed log-in and
//   log-out) are taken and answered as taken: log-in answers the server's time.
// Any other operation gets a SOAP fault.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Linq;

namespace OTWebServiceStandIn
{
    public sealed class OTWebServiceHost : IDisposable
    {
        static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        static readonly XNamespace Ns = "http://tempuri.org/OTWebService/Service1";

        readonly HttpListener moListener = new HttpListener();
        readonly XElement moData;

        /// <summary>Listens on 127.0.0.1:nPort (0: a free port) and answers from sDataFile (none: no data).</summary>
        public OTWebServiceHost(int nPort, string sDataFile)
        {
            moData = sDataFile != null && File.Exists(sDataFile) ? XElement.Load(sDataFile) : new XElement("OTWebService");
            if (nPort == 0)
            {
                var oProbe = new TcpListener(IPAddress.Loopback, 0);
                oProbe.Start();
                nPort = ((IPEndPoint)oProbe.LocalEndpoint).Port;
                oProbe.Stop();
            }
            Url = "http://127.0.0.1:" + nPort + "/OTWebService/OTWebService.asmx";
            moListener.Prefixes.Add("http://127.0.0.1:" + nPort + "/OTWebService/");
            moListener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        /// <summary>The address the proxy is pointed at.</summary>
        public string Url { get; private set; }

        public void Dispose()
        {
            moListener.Close();
        }

        void Serve()
        {
            while (moListener.IsListening)
            {
                HttpListenerContext oContext;
                try { oContext = moListener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Answer(oContext));
            }
        }

        void Answer(HttpListenerContext oContext)
        {
            XElement oReply;
            int nStatus = 200;
            try
            {
                XElement oRequest = XDocument.Load(oContext.Request.InputStream).Root.Element(Soap + "Body").Elements().First();
                oReply = Operation(oRequest);
            }
            catch (Exception ex)
            {
                nStatus = 500;
                oReply = new XElement(Soap + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", ex.Message));
            }
            var oEnvelope = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", oReply));
            byte[] ab = new UTF8Encoding(false).GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?>" + oEnvelope.ToString(SaveOptions.DisableFormatting));
            oContext.Response.StatusCode = nStatus;
            oContext.Response.ContentType = "text/xml; charset=utf-8";
            oContext.Response.ContentLength64 = ab.Length;
            oContext.Response.OutputStream.Write(ab, 0, ab.Length);
            oContext.Response.Close();
        }

        XElement Operation(XElement oRequest)
        {
            string sOp = oRequest.Name.LocalName;
            Func<string, string> Arg = s => (string)oRequest.Element(Ns + s) ?? string.Empty;
            Func<string, int> Count = s => oRequest.Element(Ns + s) == null ? 0 : oRequest.Element(Ns + s).Elements().Count();
            switch (sOp)
            {
                // the licence calls: refused
                case "CheckRegCodes":
                    return Reply(sOp, false, "abValid", new bool[Count("asRegCodes")]);
                case "CheckCDKeys":
                    return Reply(sOp, false, "abValid", new bool[Count("asCDKeys")]);
                case "DoSubscriptionCheck":
                case "HasBrokerageAgreement":
                case "HasOmniPilotAgreement":
                    return Reply(sOp, false);
                case "GetBrokerageKey":
                    return Reply(sOp, false, "sBrokerageKey", string.Empty);
                case "GetCustInfo":
                    return Reply(sOp, false, "nCustNum", 0, "sName", string.Empty, "asCDKeys", new string[0]);
                case "GetCustInfoEx":
                    return Reply(sOp, false, "nCustNum", 0, "bGXTrader", false, "sDalrizaPW", string.Empty, "sName", string.Empty, "asCDKeys", new string[0]);
                case "GetRegList":
                    return Reply(sOp, 0, "anItemCodes", new int[0]);

                // the data calls: from the data held
                case "NewMessageCount":
                    return Reply(sOp, moData.Elements("Message").Count(o => (string)o.Attribute("CustNum") == Arg("nCustNum")
                        && (string)o.Attribute("Type") == Arg("nMessageType") && !((bool?)o.Attribute("Read") ?? false)));
                case "GetEarningsCalendar":
                {
                    DateTime dSince = ToDate(Arg("dSinceDate"));
                    var aoAll = moData.Elements("Earnings").ToList();
                    var ao = aoAll.Where(o => (DateTime)o.Attribute("Posted") >= dSince).ToList();
                    DateTime dLast = aoAll.Count == 0 ? dSince : aoAll.Max(o => (DateTime)o.Attribute("Posted"));
                    return Reply(sOp, true, "asSymbol", ao.Select(o => (string)o.Attribute("Symbol")).ToArray(),
                        "adDatePosted", ao.Select(o => (DateTime)o.Attribute("Posted")).ToArray(),
                        "adExpectedReportDate", ao.Select(o => (DateTime)o.Attribute("Expected")).ToArray(),
                        "afConsensusEstimate", ao.Select(o => (float)o.Attribute("Estimate")).ToArray(),
                        "dLastPostDate", dLast, "sErrorMsg", string.Empty);
                }
                case "GetOmniDataSettings":
                {
                    var ao = moData.Elements("Setting").ToList();
                    return Reply(sOp, ao.Count, "asOmniNames", ao.Select(o => (string)o.Attribute("Name")).ToArray(),
                        "asOmniValues", ao.Select(o => (string)o.Attribute("Value")).ToArray());
                }
                case "GetOmniDataCorrections":
                {
                    DateTime dSince = ToDate(Arg("dSinceDate"));
                    var ao = moData.Elements("Correction").Where(o => (DateTime)o.Attribute("Posted") > dSince).ToList();
                    return Reply(sOp, ao.Count,
                        "dMostRecentPostedDate", ao.Count == 0 ? ToDate(Arg("dMostRecentPostedDate")) : ao.Max(o => (DateTime)o.Attribute("Posted")),
                        "asSymbol", ao.Select(o => (string)o.Attribute("Symbol")).ToArray(),
                        "asCountry", ao.Select(o => (string)o.Attribute("Country")).ToArray(),
                        "anSymbolType", ao.Select(o => (short)(int)o.Attribute("SymbolType")).ToArray(),
                        "asExchange", ao.Select(o => (string)o.Attribute("Exchange")).ToArray(),
                        "anPeriodicity", ao.Select(o => (short)(int)o.Attribute("Periodicity")).ToArray(),
                        "anFrequency", ao.Select(o => (short)(int)o.Attribute("Frequency")).ToArray());
                }

                // the report calls: taken
                case "SetDataFeed":
                case "SetTradeType":
                case "SetOrderExecution":
                case "SetOrderExecutionByProduct":
                case "SetOrderExecutionByProductEx":
                case "SavePosition":
                case "SavePositionTransaction":
                case "SendEmail":
                    return Reply(sOp, true);
                case "LoginUser":
                    return Reply(sOp, DateTime.Now);
                case "LogoutUser":
                    return new XElement(Ns + (sOp + "Response"));
            }
            throw new InvalidOperationException("Server did not recognize the operation " + sOp + ".");
        }

        static DateTime ToDate(string s)
        {
            return s.Length == 0 ? DateTime.MinValue : XmlConvert.ToDateTime(s, XmlDateTimeSerializationMode.Local);
        }

        /// <summary>The wrapped response: the result, then the ByRef parameters as name, value pairs.</summary>
        static XElement Reply(string sOp, object oResult, params object[] aoOut)
        {
            var oReply = new XElement(Ns + (sOp + "Response"), new XElement(Ns + (sOp + "Result"), Text(oResult)));
            for (int i = 0; i < aoOut.Length; i += 2)
            {
                var oElement = new XElement(Ns + (string)aoOut[i]);
                var ao = aoOut[i + 1] as Array;
                if (ao != null && !(aoOut[i + 1] is string))
                    foreach (object o in ao) oElement.Add(new XElement(Ns + ItemName(o), Text(o)));
                else
                    oElement.Value = Text(aoOut[i + 1]);
                oReply.Add(oElement);
            }
            return oReply;
        }

        static string ItemName(object o)
        {
            if (o is bool) return "boolean";
            if (o is DateTime) return "dateTime";
            if (o is float) return "float";
            return o is short ? "short" : o is int ? "int" : "string";
        }

        static string Text(object o)
        {
            if (o is bool) return (bool)o ? "true" : "false";
            if (o is DateTime) return ((DateTime)o).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
            return Convert.ToString(o, CultureInfo.InvariantCulture);
        }

        /// <summary>mono OTWebService.exe [port] [data file]: serves until it is stopped.</summary>
        static void Main(string[] asArgs)
        {
            int nPort = asArgs.Length > 0 ? int.Parse(asArgs[0]) : 0;
            string sData = asArgs.Length > 1 ? asArgs[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OTWebService.xml");
            var oHost = new OTWebServiceHost(nPort, sData);
            Console.WriteLine("OTWebService stand-in at " + oHost.Url + " ([URLs] OTWebService= in Database\\VTWeb.INI)");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
