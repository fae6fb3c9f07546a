/*
 * Extends the shared server settings with history-specific values: two earliest futures dates, one
 * for daily and one for intraday data, and a weekly-data ordering flag. Both loaders call the base
 * loader first, so a configuration with no main servers throws before any history key is read.
 */
using System.Collections.Specialized;
using VelnoMex;

    class HistoryServerSettings : ServerSettings
    {
        /// <summary>
        /// These initializer values stay in effect until LoadFromIniFile or LoadFromCollection
        /// runs, which then overwrites all three fields.
        /// </summary>
        public System.DateTime EarliestFuturesDateDaily = new System.DateTime(2007, 1, 3);
        public System.DateTime EarliestFuturesDateIntraday = new System.DateTime(2007, 1, 3);
        public bool WeeklyDataDesc;

        public HistoryServerSettings(string sPrefix, string sDelayedPrefix, int nDefaultRemotePort, int nDefaultLocalPort, int nDefaultStackSize)
            : base(sPrefix, sDelayedPrefix, nDefaultRemotePort, nDefaultLocalPort, nDefaultStackSize)
        {
        }

        /// <summary>
        /// The history keys come from the "Settings" section and carry no prefix, unlike the
        /// prefixed server keys that the base reads from "DalrizaRT".
        /// </summary>
        public override void LoadFromIniFile(string sIniFile)
        {
            base.LoadFromIniFile(sIniFile);

            this.EarliestFuturesDateDaily = modDBUtils.DateStringToUS(CIni.LoadStringFromIni(sIniFile, "Settings", "BDEarliestFuturesDateDaily", "01/03/2007"));
            this.EarliestFuturesDateIntraday = modDBUtils.DateStringToUS(CIni.LoadStringFromIni(sIniFile, "Settings", "BDEarliestFuturesDateIntraday", "01/03/2007"));
            this.WeeklyDataDesc = CIni.LoadStringBooleanFromIni(sIniFile, "Settings", "BDWeeklyDataDesc", false);
        }

        /// <summary>
        /// GetBooleanValue treats only a case-insensitive "True" as true, so "1" or "yes" in
        /// BDWeeklyDataDesc leaves WeeklyDataDesc false.
        /// </summary>
        public override void LoadFromCollection(StringDictionary settings)
        {
            base.LoadFromCollection(settings);
            this.EarliestFuturesDateDaily = modDBUtils.DateStringToUS(GetStringValue(settings, "BDEarliestFuturesDateDaily", "01/03/2007"));
            this.EarliestFuturesDateIntraday = modDBUtils.DateStringToUS(GetStringValue(settings, "BDEarliestFuturesDateIntraday", "01/03/2007"));
            this.WeeklyDataDesc = GetBooleanValue(settings, "BDWeeklyDataDesc", false);
        }
    }
