// Stand-in for the vendor's analytics server (not here), which 035's AnalyticsAPI signs in to over
// net.tcp (IAnalyticsServer, a duplex contract) after the gateway names it. It listens on
// 127.0.0.1 and answers from the small symbol table below: a symbol's name, exchange and industry
// sector, group and subgroup, two data columns (market cap and P/E) and six daily closes; an ETF
// also holds its members' weights. A group for a symbol is built from the other stocks of the
// search list (the whole table, or the symbol's sector, group or subgroup), ranked by the chosen
// method and cut to the number asked for: correlation, beta or relative strength of the daily
// closes against the symbol's, a data column in the order asked for, or an ETF's weights. A login
// without a user name is refused. A refusal comes back as a fault, not inside a result (Mono cannot
// write a FaultException there), and with its text (which Mono sends only with
// IncludeExceptionDetailInFaults). It never calls the client back.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using TELDAREL;
using TELDAREL.AnalyticsServer;

namespace AnalyticsServerStandIn
{
    /// <summary>The server's side of IAnalyticsServer: the same operations, answered at once.</summary>
    [ServiceContract(Name = "IAnalyticsServer", SessionMode = SessionMode.Required, CallbackContract = typeof(IAnalyticsServerCallback))]
    public interface IAnalyticsService
    {
        [OperationContract] AnalyticsServerLoginResult Login(byte[] anDalrizaID, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sAPIVersion, string sProtocolVersion, string sOSVersion, string sReserved);
        [OperationContract] void Logout();
        [OperationContract] SymbolInfoResult GetSymbolInfo(string symbol, string sReserved);
        [OperationContract] BuildGroupResult BuildGroup(string symbol, char method, short fieldId, string fieldName, int topMembers, char sort, string list, short periodicity, int compression, string sReserved);
        [OperationContract] void ImAlive();
    }

    /// <summary>A row of the table.</summary>
    public sealed class TableSymbol
    {
        public string Symbol, Name, Exchange, Sector, Group, SubGroup;
        public double[] Fields, Closes;
        public Dictionary<string, double> Weights = new Dictionary<string, double>();

        public bool IsETF { get { return Weights.Count > 0; } }
    }

    [ServiceBehavior(IncludeExceptionDetailInFaults = true)]
    public sealed class AnalyticsService : IAnalyticsService
    {
        const short DAILY = 2;

        /// <summary>The data columns, by id: the table's Fields in this order.</summary>
        static readonly TELDARELDataColumn[] Columns =
        {
            new TELDARELDataColumn(enuDataType.Double, 1, "Market Cap", "Market capitalization, billions", "Fundamentals"),
            new TELDARELDataColumn(enuDataType.Double, 2, "P/E Ratio", "Price to earnings", "Fundamentals"),
        };

        /// <summary>Symbol|name|exchange|sector|group|subgroup|market cap;P/E|closes[|ETF weights].</summary>
        public static readonly TableSymbol[] Table = new[]
        {
            "MSFT|Microsoft Corp|NASDAQ|Technology|Software|Systems Software|3100;35|400;404;402;408;410;415",
            "ORCL|Oracle Corp|NYSE|Technology|Software|Systems Software|330;30|118;119;118;121;122;124",
            "ADBE|Adobe Inc|NASDAQ|Technology|Software|Application Software|250;45|520;515;522;518;530;528",
            "CRM|Salesforce Inc|NYSE|Technology|Software|Application Software|260;60|270;272;269;275;276;280",
            "NVDA|NVIDIA Corp|NASDAQ|Technology|Semiconductors|Processors|2200;70|800;820;810;840;850;880",
            "INTC|Intel Corp|NASDAQ|Technology|Semiconductors|Processors|180;95|43;42;42.5;41;40.5;40",
            "AMD|Advanced Micro Devices|NASDAQ|Technology|Semiconductors|Processors|280;300|175;178;176;181;183;186",
            "JPM|JPMorgan Chase & Co|NYSE|Financials|Banks|Diversified Banks|550;12|190;189;192;191;194;195",
            "BAC|Bank of America Corp|NYSE|Financials|Banks|Diversified Banks|290;11|36;35.5;36.5;36;37;37.2",
            "XLK|Technology Select Sector SPDR|ARCA|Technology|ETF|ETF|70;38|210;212;211;214;216;219|MSFT:22.5;NVDA:21;AMD:3.1;ORCL:2.5;CRM:2.4;ADBE:2;INTC:1.1",
        }.Select(sRow =>
        {
            string[] asCol = sRow.Split('|');
            var oRow = new TableSymbol
            {
                Symbol = asCol[0], Name = asCol[1], Exchange = asCol[2], Sector = asCol[3], Group = asCol[4], SubGroup = asCol[5],
                Fields = asCol[6].Split(';').Select(Number).ToArray(),
                Closes = asCol[7].Split(';').Select(Number).ToArray(),
            };
            if (asCol.Length > 8)
                foreach (string sWeight in asCol[8].Split(';'))
                    oRow.Weights[sWeight.Split(':')[0]] = Number(sWeight.Split(':')[1]);
            return oRow;
        }).ToArray();

        public AnalyticsServerLoginResult Login(byte[] anDalrizaID, byte[] anPassword, string sUserName, string sProduct, string sProductVersion, string sAPIVersion, string sProtocolVersion, string sOSVersion, string sReserved)
        {
            if (VelnoMex.modCommGlobal.DecryptTripleDES(anDalrizaID).Length == 0)
                throw new FaultException("Invalid user name or password.");
            return new AnalyticsServerLoginResult(true, null)
            {
                ServerVersion = sProtocolVersion,
                ServerDate = DateTime.Now,
                Entitlements = string.Empty,
                DataColumns = Columns.ToList(),
                Timeframes = new List<TimeframeInfo> { new TimeframeInfo(DAILY, 1) },
            };
        }

        public void Logout()
        {
        }

        public void ImAlive()
        {
        }

        public SymbolInfoResult GetSymbolInfo(string symbol, string sReserved)
        {
            TableSymbol oRow = Find(symbol);
            if (oRow == null)
                throw new FaultException("Symbol " + symbol + " not found.");
            return new SymbolInfoResult(true, null)
            {
                Symbol = oRow.Symbol, Name = oRow.Name, Country = "US", Exchange = oRow.Exchange, SymbolType = oRow.IsETF ? 'E' : 'S',
                IndustrySector = oRow.Sector, IndustryGroup = oRow.Group, IndustrySubGroup = oRow.SubGroup, Reserved = oRow.IsETF ? "ETF" : string.Empty,
            };
        }

        public BuildGroupResult BuildGroup(string symbol, char method, short fieldId, string fieldName, int topMembers, char sort, string list, short periodicity, int compression, string sReserved)
        {
            TableSymbol oBase = Find(symbol);
            if (oBase == null)
                throw new FaultException("Symbol " + symbol + " not found.");
            if ("cbr".IndexOf(method) >= 0 && (periodicity != DAILY || compression != 1))
                throw new FaultException("Only daily bars are available.");
            if (method == 'f' && Array.FindIndex(Columns, o => o.Id == fieldId) < 0)
                throw new FaultException("Unknown data column " + fieldId + ".");

            IEnumerable<TableSymbol> oCandidates = Table.Where(o => !o.IsETF && o != oBase);
            if (method == 'w')
                oCandidates = oCandidates.Where(o => oBase.Weights.ContainsKey(o.Symbol));
            else if (list == "sector")
                oCandidates = oCandidates.Where(o => o.Sector == oBase.Sector);
            else if (list == "group")
                oCandidates = oCandidates.Where(o => o.Group == oBase.Group);
            else if (list == "subgroup")
                oCandidates = oCandidates.Where(o => o.SubGroup == oBase.SubGroup);

            Func<TableSymbol, double> fnRank;
            switch (method)
            {
                case 'c': fnRank = o => Correlation(Returns(o), Returns(oBase)); break;
                case 'b': fnRank = o => Covariance(Returns(o), Returns(oBase)) / Covariance(Returns(oBase), Returns(oBase)); break;
                case 'r': fnRank = o => (o.Closes.Last() / o.Closes.First()) / (oBase.Closes.Last() / oBase.Closes.First()); break;
                case 'w': fnRank = o => oBase.Weights[o.Symbol]; break;
                case 'f': fnRank = o => o.Fields[Array.FindIndex(Columns, c => c.Id == fieldId)]; break;
                default: throw new FaultException("Unknown method '" + method + "'.");
            }

            var oRanked = oCandidates.Select(o => new { Row = o, Value = fnRank(o) });
            oRanked = method == 'f' && sort == 'A' ? oRanked.OrderBy(o => o.Value) : oRanked.OrderByDescending(o => o.Value);
            var oResult = new BuildGroupResult(true, null) { Symbols = new List<ExtendedSymbolInfo>() };
            foreach (var oMember in oRanked.Take(topMembers))
            {
                var oInfo = new ExtendedSymbolInfo(oMember.Row.Symbol, "US", oMember.Row.Exchange, 'S', 1);
                oInfo.Fields.Add(new TELDARELDataFieldUpdate(fieldId, oMember.Value));
                oResult.Symbols.Add(oInfo);
            }
            return oResult;
        }

        static double Number(string sText)
        {
            return double.Parse(sText, CultureInfo.InvariantCulture);
        }

        static TableSymbol Find(string sSymbol)
        {
            return Table.FirstOrDefault(o => string.Equals(o.Symbol, sSymbol, StringComparison.OrdinalIgnoreCase));
        }

        static double[] Returns(TableSymbol oRow)
        {
            return oRow.Closes.Skip(1).Select((dClose, i) => dClose / oRow.Closes[i] - 1).ToArray();
        }

        static double Covariance(double[] adX, double[] adY)
        {
            double dMeanX = adX.Average(), dMeanY = adY.Average();
            return adX.Select((dX, i) => (dX - dMeanX) * (adY[i] - dMeanY)).Sum() / adX.Length;
        }

        static double Correlation(double[] adX, double[] adY)
        {
            return Covariance(adX, adY) / Math.Sqrt(Covariance(adX, adX) * Covariance(adY, adY));
        }
    }

    public sealed class AnalyticsServerHost : IDisposable
    {
        readonly ServiceHost moHost = new ServiceHost(typeof(AnalyticsService));

        /// <summary>Listens at net.tcp://127.0.0.1:nPort/Analytics/tcp, where the client looks.</summary>
        public AnalyticsServerHost(int nPort)
        {
            moHost.AddServiceEndpoint(typeof(IAnalyticsService), new NetTcpBinding(SecurityMode.None), "net.tcp://127.0.0.1:" + nPort + "/Analytics/tcp");
            moHost.Open();
        }

        public void Dispose()
        {
            moHost.Abort();
        }

        static void Main(string[] asArgs)
        {
            int nPort = asArgs.Length > 0 ? int.Parse(asArgs[0]) : 7711;
            using (new AnalyticsServerHost(nPort))
            {
                Console.WriteLine("Analytics server on 127.0.0.1:{0}.", nPort);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
