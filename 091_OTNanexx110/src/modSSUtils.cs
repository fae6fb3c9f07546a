/*
 * Holds the shared server configuration loader and a futures helper toolkit. ServerSettings reads
 * prefixed, numbered server lists and ports from an INI file or a string dictionary, and the
 * history and stream settings classes extend it by calling its loaders first. RTUtils offers
 * system-clock, timer-disposal, INI-path and logging wrappers, plus a contract chain:
 * GetCommodityInfo supplies trading months and date rules, GetNecessaryContracts turns them into a
 * dated contract list, and GetContractForDate or GetContractBySymbol pick from that list. RTUtils
 * methods log exceptions through modOTError and return null, false or an empty string instead of
 * throwing, whereas the ServerSettings loaders let exceptions escape.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using ZenveLor;
using VelnoMex;
using DAO;



    /// <summary>
    /// Every key this class reads is built from msPrefix or msDelayedPrefix. A prefix of "SS", for
    /// example, yields SS1, SSBak1, SSLocalPort and SSStackSize.
    /// </summary>
    internal class ServerSettings
    {
        private string msPrefix;
        private string msDelayedPrefix;

        private int mnDefaultLocalPort;
        private int mnDefaultRemotePort;
        private int mnDefaultStackSize;

        /// <summary>
        /// The lists are null until a load method runs. Each load replaces them with new
        /// collections, so reloading discards earlier entries instead of appending to them.
        /// </summary>
        public System.Collections.Specialized.StringCollection MainServers;
        public System.Collections.Specialized.StringCollection BackupServers;
        public System.Collections.Specialized.StringCollection DelayedServers;
        public bool Model2;
        public int LocalPort;
        public int StackSize;

        public ServerSettings(string sPrefix,
                              string sDelayedPrefix,
                              int nDefaultRemotePort,
                              int nDefaultLocalPort,
                              int nDefaultStackSize) 
        {
            mnDefaultLocalPort = nDefaultLocalPort;
            mnDefaultRemotePort = nDefaultRemotePort;
            mnDefaultStackSize = nDefaultStackSize;
            msPrefix = sPrefix;
            msDelayedPrefix = sDelayedPrefix;
        }

        /// <summary>
        /// Reads keys from the DalrizaRT section of the given INI file. Keys are the prefix plus a
        /// suffix, e.g. prefix "SS" gives SS1, SS2, SSBak1, SSLocalPort.
        /// </summary>
        public virtual void LoadFromIniFile(string sIniFile)
        {
            int i;
            string sItem;
            
            sItem = msPrefix + "Model2";
            this.Model2 = VelnoMex.CIni.LoadStringBooleanFromIni(sIniFile, "DalrizaRT", sItem, false);

            this.MainServers = new System.Collections.Specialized.StringCollection();
            // Numbered keys are read from 1 upward and the scan stops at the first empty value.
            // With SS1, SS2 and SS4 set, only SS1 and SS2 are loaded. int.MaxValue is only a
            // ceiling.
            for (i = 1; i < int.MaxValue; i++)
            {
                sItem = msPrefix + i.ToString();

                string sValue = VelnoMex.CIni.LoadStringFromIni(sIniFile, "DalrizaRT", sItem, "");
                if (sValue.Length == 0)
                {
                    break;
                }
                this.MainServers.Add(sValue);
            }

            // Throw an exception if there are no main servers configured.
            if (this.MainServers.Count == 0)
            {
                // At this point sItem holds the first key tried, so the message reads, for
                // example, "Server settings not found (SS1)."
                throw new System.ApplicationException(string.Format( "Server settings not found ({0}).", sItem));
            }

            this.BackupServers = new System.Collections.Specialized.StringCollection();
            for (i = 1; i < int.MaxValue; i++)
            {
                // Backup servers are scanned the same way, but an empty backup list is allowed and
                // does not throw.
                sItem = msPrefix + "Bak" + i.ToString();

                string sValue = VelnoMex.CIni.LoadStringFromIni(sIniFile, "DalrizaRT", sItem, "");
                if (sValue.Length == 0)
                {
                    break;
                }
                this.BackupServers.Add(sValue);
            }
            
            this.DelayedServers = new System.Collections.Specialized.StringCollection();
            for (i = 1; i < int.MaxValue; i++)
            {
                // Delayed servers use the separate delayed prefix, and zero entries is allowed.
                sItem = msDelayedPrefix + i.ToString();

                string sValue = VelnoMex.CIni.LoadStringFromIni(sIniFile, "DalrizaRT", sItem,"");
                if (sValue.Length == 0)
                {
                    break;
                }
                this.DelayedServers.Add(sValue);
            }

            sItem = msPrefix + "LocalPort";
            // The constructor's default port is passed as text so that int.Parse handles both
            // cases. A non-numeric INI value throws FormatException out of the method.
            string val = VelnoMex.CIni.LoadStringFromIni(sIniFile, "DalrizaRT", sItem, this.mnDefaultLocalPort.ToString());
            this.LocalPort = int.Parse(val);

            //
            // Stack size configuration
            //
            sItem = msPrefix + "StackSize";
            // When the key is absent, the INI path falls back to the literal "5000".
            val = VelnoMex.CIni.LoadStringFromIni(sIniFile, "DalrizaRT", sItem,  "5000");
            this.StackSize = int.Parse(val);
        }

        /// <summary>
        /// Follows the same key scheme and stopping rules as LoadFromIniFile. StringDictionary keys
        /// are case-insensitive, so "ss1" and "SS1" are the same entry.
        /// </summary>
        public virtual void LoadFromCollection(System.Collections.Specialized.StringDictionary settings)
        {
            int i;
            string sItem;
            
            sItem = msPrefix + "Model2";
            this.Model2 = GetBooleanValue(settings, sItem, false);

            this.MainServers = new System.Collections.Specialized.StringCollection();
            for (i = 1; i < int.MaxValue; i++)
            {
                sItem = msPrefix + i.ToString();

                string sValue = GetStringValue(settings, sItem, "");
                if (sValue.Length == 0)
                {
                    break;
                }
                this.MainServers.Add(sValue);
            }

            // Throw an exception if there are no main servers configured.
            if (this.MainServers.Count == 0)
            {
                throw new System.ApplicationException(string.Format("Server settings not found ({0}).", sItem));
            }

            this.BackupServers = new System.Collections.Specialized.StringCollection();
            for (i = 1; i < int.MaxValue; i++)
            {
                sItem = msPrefix + "Bak" + i.ToString();

                string sValue = GetStringValue(settings, sItem, "");
                if (sValue.Length == 0)
                {
                    break;
                }
                this.BackupServers.Add(sValue);
            }
            
            this.DelayedServers = new System.Collections.Specialized.StringCollection();
            for (i = 1; i < int.MaxValue; i++)
            {
                sItem = msDelayedPrefix + i.ToString();

                string sValue = GetStringValue(settings, sItem, "");
                if (sValue.Length == 0)
                {
                    break;
                }
                this.DelayedServers.Add(sValue);
            }

            sItem = msPrefix + "LocalPort";
            // An absent key gives the constructor's default port. A present non-integer value
            // throws.
            this.LocalPort = GetIntValue(settings,sItem,this.mnDefaultLocalPort);

            //
            // Stack size configuration
            //
            sItem = msPrefix + "StackSize";
            // An absent key here gives the stack size passed to the constructor.
            this.StackSize = GetIntValue( settings, sItem, mnDefaultStackSize);
        }
        /// <summary>
        /// A present key is true only when its value equals "True" case-insensitively. Any other
        /// present value, such as "1", returns false rather than bDefault.
        /// </summary>
        protected bool GetBooleanValue(System.Collections.Specialized.StringDictionary settings, string sItem, bool bDefault)
        {
            if( !settings.ContainsKey(sItem) )
            {
                return bDefault;
            }
            return string.Compare(settings[sItem], System.Boolean.TrueString, true) == 0;
        }
        /// <summary>
        /// There is no fallback for bad text: int.Parse throws FormatException or OverflowException
        /// on a present key whose value is not a valid integer.
        /// </summary>
        protected int GetIntValue( System.Collections.Specialized.StringDictionary settings, string sItem, int nDefault)
        {
            if (!settings.ContainsKey(sItem))
            {
                return nDefault;
            }
            return int.Parse(settings[sItem]);
        }
        /// <summary>
        /// A present empty value is returned as is, not replaced by sDefault. The server scans rely
        /// on this to stop at an empty entry.
        /// </summary>
        protected string GetStringValue(System.Collections.Specialized.StringDictionary settings, string sItem, string sDefault)
        {
            if (!settings.ContainsKey(sItem))
            {
                return sDefault;
            }
            return settings[sItem];
        }


    }

    /// <summary>
    /// Adds no members of its own. The constructor only maps its arguments onto the Symbol base
    /// constructor.
    /// </summary>
    internal class FutureContract : Symbol
    {
        public FutureContract( 
                                int nClientId
                                , string sKey
                                , string sSymbolId
                                , string sVendorSymbolId
                                , string sCountry
                                , string sExchange
                                , enuSymbolType nSymbolType
                                , string sCommodity
                                , DateTime dExpirationDate
                              )
        : base( nClientId
                                , sKey
                                , sSymbolId
                                , sVendorSymbolId
                                , sVendorSymbolId
                                , sCountry
                                , sExchange
                                , nSymbolType
                              )
    {
    }
    }

public class RTUtils
    {
      
       
        /// <summary>
        /// These must stay eight 16-bit fields in this exact order, because sequential layout
        /// passes them to the native clock functions by position.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct SystemTime
        {
            public ushort Year;
            public ushort Month;
            public ushort DayOfWeek;
            public ushort Day;
            public ushort Hour;
            public ushort Minute;
            public ushort Second;
            public ushort Millisecond;
        }
        public const int LOCK_TIMEOUT = 10000;
        /// <summary>
        /// Twelve letters, one per calendar month. GetCommodityInfo uses them when a commodity
        /// lists no trading months.
        /// </summary>
        private const string ALL_MONTHS = "FGHJKMNQUVXZ";
        [DllImport("kernel32.dll", EntryPoint = "GetSystemTime", SetLastError = true)]
        private static extern void Win32GetSystemTime(ref SystemTime st);

        [DllImport("kernel32.dll", EntryPoint = "SetSystemTime", SetLastError = true)]
        private static extern bool Win32SetSystemTime(ref SystemTime st);


        //
        // Sets the system clock from a .net DateTime
        //
        public static void SetSystemTime(System.DateTime dSystemTime)
        {
            try
            {
                System.DateTime universalTime;
                RTUtils.SystemTime systemTime;

                // The native call expects UTC. ToUniversalTime shifts Local and Unspecified values
                // and leaves Utc values alone. For example, 10:00 local at UTC-5 becomes 15:00.
                universalTime = dSystemTime.ToUniversalTime();

                // DayOfWeek is left at zero, and SetSystemTime does not use it.
                systemTime = new RTUtils.SystemTime();
                systemTime.Year = (ushort)universalTime.Year;
                systemTime.Month = (ushort)universalTime.Month;
                systemTime.Day = (ushort)universalTime.Day;
                systemTime.Hour = (ushort)universalTime.Hour;
                systemTime.Minute = (ushort)universalTime.Minute;
                systemTime.Second = (ushort)universalTime.Second;
                systemTime.Millisecond = (ushort)universalTime.Millisecond;
                Win32SetSystemTime(ref systemTime);
            }
            catch (System.Exception oError)
            {
                // Errors are logged and swallowed, so the caller receives no indication of
                // failure.
                ZenveLor.modOTError.LogError(oError, oError.GetHashCode(), oError.Message, oError.StackTrace, true);
            }
        }

        /// <summary>
        /// Dispose(WaitHandle) signals the handle only after any callback already running has
        /// finished. Waiting on it tells the caller that no callback can still touch shared state.
        /// Returns true only when the signal arrives within timeout milliseconds, and a timeout of
        /// -1 waits indefinitely. On a timeout, sName is logged and false is returned.
        /// </summary>
        public static bool DisposeTimer(string sName, System.Threading.Timer timer, int timeout)
        {
            try
            {
                System.Threading.AutoResetEvent waitHandle;
                //
                // Make sure the timer is not currently executing
                //
                waitHandle = new System.Threading.AutoResetEvent(false);
                timer.Dispose(waitHandle);
                if (!waitHandle.WaitOne(timeout, false))
                {
                    ZenveLor.modOTError.Log("{0}: Dispose timer timeout.", sName);
                    return false;
                }
                return true;
            }
            catch (System.Exception oError)
            {
                // A null timer or any other exception is logged and turned into false.
                ZenveLor.modOTError.LogError(oError, oError.GetHashCode(), oError.Message, oError.StackTrace, true);
                
                return false;
            }
        }

        /// <summary>
        /// Get the DALRIZA.INI file for the common application data section.
        /// </summary>
        /// <returns>The full path to the DALRIZA.INI file</returns>
        public static string GetDalrizaIniFile()
        {
            try
            {
                CUtility oUtility;
                
                oUtility = new CUtility();
                
                // The file name is appended to the common application data folder. Any exception
                // yields an empty string instead of a path.
                return oUtility.GetDirectoryCommonApplicationData() + @"\DALRIZA.INI";
            }
            catch (System.Exception oError)
            {
                ZenveLor.modOTError.LogError(oError, oError.GetHashCode(), oError.Message, oError.StackTrace, true);
                
                return "";
            }
        }

        /// <summary>
        /// Write a log entry.
        /// </summary>
        /// <param name="sEntry">Format string.</param>
        /// <param name="aoArg">Format arguments.</param>
        public static void Log(string sEntry, params object[] aoArg)
        {
            try
            {
                // A failure inside logging is itself logged through LogError and never reaches the
                // caller. LogException below follows the same pattern.
                ZenveLor.modOTError.Log(sEntry, aoArg);
            }
            catch (System.Exception oError)
            {
                ZenveLor.modOTError.LogError(oError, oError.GetHashCode(), oError.Message, oError.StackTrace, true);
                
            }
        }

        /// <summary>
        /// Write a log entry from an exception.
        /// </summary>
        /// <param name="oException">Exception to log.</param>
        /// <param name="bReport">Report error?</param>
        public static void LogException(System.Exception oException, bool bReport)
        {
            try
            {
                ZenveLor.modOTError.LogException(oException, bReport);
            }
            catch (System.Exception oError)
            {
                ZenveLor.modOTError.LogError(oError, oError.GetHashCode(), oError.Message, oError.StackTrace, true);
                
            }
        }

        /// <summary>
        /// Walks one calendar day at a time from dBeginDate to dEndDate and asks FutureSymbol which
        /// contract applies on each day. Each time the symbol changes, a FutureContractInfo is
        /// added with that day, the expiry, rollover and first-notice dates calculated from the
        /// rules and oTP. The list comes back in order of first appearance.
        /// </summary>
        public static System.Collections.Generic.List<FutureContractInfo> GetNecessaryContracts(string sCommodity, string sTradingMonths, string sContractExpirationRule,string sContractRolloverRule, string sFirstNoticeRule ,ZenveLor.INSTradePeriodPC oTP, DateTime dBeginDate, DateTime dEndDate)
        {
            try
            {
                string sPrevContractSymbol;
                System.Collections.Generic.List<FutureContractInfo> listContracts;
                System.DateTime dDate, dContractExpiryDate, dRolloverDate, dFirstNoticeDate, dTemp;
                string sContractSymbol;

                sPrevContractSymbol = "";
                dDate = dBeginDate.Date;
                // Begin dates earlier than this floor are clamped to it.
                if (dDate < new System.DateTime(1970, 1, 2)) dDate = new System.DateTime(1970, 1, 2);
                listContracts = new System.Collections.Generic.List<FutureContractInfo>(5);
                // Both sides are compared as dates, so the end day itself is included. A begin
                // date after the end date yields an empty list.
                while (dDate <= dEndDate.Date)
                {
                    //Get contact symbol
                    dTemp = dDate;
                    sContractSymbol = VelnoMex.modFuturesUtils.FutureSymbol(sCommodity, sTradingMonths, dTemp);

                    // Only the previous day's symbol is compared, so each run of days adds one
                    // entry. For example, if FutureSymbol gives X for Jan 1 to 15 and Y for Jan 16
                    // to 31, two entries are added: X built from Jan 1 and Y from Jan 16. A symbol
                    // that reappears after a different one is added again.
                    if (sContractSymbol != sPrevContractSymbol)
                    {
                        sPrevContractSymbol = sContractSymbol;
                        //Get current contract's expiration date
                        dContractExpiryDate = VelnoMex.modFuturesUtils.CalcDateByRule(sContractExpirationRule, dTemp, oTP);
                        //Get First notice date
                        dFirstNoticeDate = VelnoMex.modFuturesUtils.CalcDateByRule(sFirstNoticeRule, dTemp, oTP);
                        //Get rollover date
                        if (string.Compare(sContractExpirationRule, sContractRolloverRule, true) == 0)
                        {
                            dRolloverDate = dContractExpiryDate;
                        }
                        else
                        {
                            if (sContractRolloverRule.Length != 0)
                            {
                                dRolloverDate = VelnoMex.modFuturesUtils.CalcDateByRule(sContractRolloverRule, dTemp, oTP);
                            }
                            else
                            {
                                dRolloverDate = oTP.DateBarsAfter(dContractExpiryDate, -6);
                            }
                        }
                        listContracts.Add(new FutureContractInfo(sContractSymbol, sCommodity, sTradingMonths, dTemp, dContractExpiryDate, dRolloverDate, dFirstNoticeDate));
                    }
                    dDate = dDate.AddDays(1);
                }
                return listContracts;
            }
            catch (System.Exception oError)
            {
                ZenveLor.modOTError.LogError(oError, oError.GetHashCode(), oError.Message, oError.StackTrace, true);
                
                // Null signals failure, distinct from an empty list, so callers must check for
                // both.
                return null;
            }
        }
        /// <summary>
        /// Fills the four ref strings from the Commodities row for sCommodity. Returns false when
        /// no row exists or when any exception occurs.
        /// </summary>
        public static bool GetCommodityInfo(string sCommodity, ref string sTradingMonths,ref string sContractExpirationRule, ref string sContractRolloverRule, ref string sContractFirstNoticeRule)
        {
            try
            {
                dao.Recordset oRS;

                // The commodity is passed through SQLFixup before being embedded in the SQL text.
                // Only the first matching record is read.
                oRS = VelnoMex.modUtilityMain.goGlobals.gdbSymbols.OpenRecordset("SELECT [LastTrading], [RolloverRule], [Months], [CCMonths], [FirstNotice] FROM [Commodities] WHERE [Commodity]='" + VelnoMex.modDBUtils.SQLFixup(sCommodity) + "'", RecordsetTypeEnum.dbOpenDynaset, RecordsetOptionEnum.dbForwardOnly, LockTypeEnum.dbPessimistic);
                try
                {
                    // Defaults are assigned before the EOF check, so a missing commodity returns
                    // false with ALL_MONTHS, "Last Day Previous" for expiry and first notice, and
                    // an empty rollover rule. If OpenRecordset throws, these lines never run and
                    // the ref arguments keep the caller's values.
                    sTradingMonths = ALL_MONTHS;
                    sContractExpirationRule = "Last Day Previous";
                    sContractFirstNoticeRule = sContractExpirationRule;
                    sContractRolloverRule = "";
                    if (oRS.EOF == true)
                    {
                        return false;
                    }
                    // Trading months fall back from CCMonths to Months, and then to ALL_MONTHS
                    // when both are empty or null.
                    sTradingMonths = ((string)VelnoMex.modDBUtils.ScreenForNull(oRS.Fields["CCMonths"].Value, ""));
                    if (sTradingMonths.Length == 0)
                    {
                        sTradingMonths = ((string)VelnoMex.modDBUtils.ScreenForNull(oRS.Fields["Months"].Value, ""));
                        if (sTradingMonths.Length == 0)
                        {
                            sTradingMonths = ALL_MONTHS;
                        }
                    }

                    // The rules have no fallback once a row is found: a null column becomes an
                    // empty string and replaces the defaults set above.
                    sContractRolloverRule = ((string)VelnoMex.modDBUtils.ScreenForNull(oRS.Fields["RolloverRule"].Value, ""));
                    sContractExpirationRule = ((string)VelnoMex.modDBUtils.ScreenForNull(oRS.Fields["LastTrading"].Value, ""));
                    sContractFirstNoticeRule = ((string)VelnoMex.modDBUtils.ScreenForNull(oRS.Fields["FirstNotice"].Value, ""));
                    sTradingMonths = sTradingMonths.Trim();
                    sContractExpirationRule = sContractExpirationRule.Trim();
                    sContractRolloverRule = sContractRolloverRule.Trim();
                    sContractFirstNoticeRule = sContractFirstNoticeRule.Trim();
                }
                finally
                {
                    // The recordset is closed on every path, including the early return when no
                    // row is found.
                    oRS.Close();
                }
                return true;
            }
            catch (System.Exception oError)
            {
                ZenveLor.modOTError.LogError(oError, oError.GetHashCode(), oError.Message, oError.StackTrace, true);
                
                return false;
            }
        }
        //Get contract which is valid now
        public static FutureContractInfo GetContractForDate(System.Collections.Generic.List<FutureContractInfo> listContracts, System.DateTime dDate)
        {
            try
            {
                int i;
                // A single contract is returned whatever the date.
                if (listContracts.Count == 1)
                {
                    return listContracts[0];
                }
                for (i = 1; i < listContracts.Count; i++)
                {
                    if ((dDate >= listContracts[i - 1].RolloverDate) && (dDate < listContracts[i].RolloverDate))
                    {
                        return listContracts[i];
                    }
                }
                // Dates before the first rollover map to the first contract, and dates on or after
                // the last rollover return null. An empty list fails on index 0, which is caught,
                // logged and returned as null.
                if (dDate < listContracts[0].RolloverDate)
                {
                    return listContracts[0];
                }
                return null;
            }
            catch (System.Exception oError)
            {
                ZenveLor.modOTError.LogError(oError, oError.GetHashCode(), oError.Message, oError.StackTrace, true);
                
                return null;
            }
        }
        /// <summary>
        /// Returns the first contract whose symbol matches, ignoring case under the current
        /// culture, or null when none matches. The single-entry branch gives the same result as the
        /// loop. A null list is logged and returns null.
        /// </summary>
        public static FutureContractInfo GetContractBySymbol(System.Collections.Generic.List<FutureContractInfo> listContracts, string sSymbol)
        {
            try
            {
                int i;
                if (listContracts.Count == 1)
                {
                    if (listContracts[0].Symbol.Equals(sSymbol, System.StringComparison.CurrentCultureIgnoreCase))
                        return listContracts[0];
                }
                else
                    for (i = 0; i < listContracts.Count; i++)
                    {
                        if (listContracts[i].Symbol.Equals(sSymbol, System.StringComparison.CurrentCultureIgnoreCase))
                        {
                            return listContracts[i];
                        }
                    }
                return null;
            }
            catch (System.Exception oError)
            {
                ZenveLor.modOTError.LogError(oError, oError.GetHashCode(), oError.Message, oError.StackTrace, true);

                return null;
            }
        }
    }
