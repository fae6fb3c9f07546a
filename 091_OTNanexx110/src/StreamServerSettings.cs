/*
 * Adds stream-server options to the shared server settings: forcing bid/ask, resetting bid/ask and
 * a bad-tick level. Each loader runs the base loader first and then reads these three unprefixed
 * keys.
 */
using System.Collections.Specialized;
using VelnoMex;

    class StreamServerSettings : ServerSettings
    {
        public bool ForceBidAsk;
        public bool ResetBidAsk;
        public int BadTickLevel;
        public StreamServerSettings(string sPrefix, string sDelayedPrefix, int nDefaultRemotePort, int nDefaultLocalPort, int nDefaultStackSize)
            : base(sPrefix, sDelayedPrefix, nDefaultRemotePort, nDefaultLocalPort, nDefaultStackSize)
        {
            
        }
        /// <summary>
        /// The three keys are fixed "SS" names in "DalrizaRT" and do not depend on the prefix
        /// passed to the constructor.
        /// </summary>
        public override void LoadFromIniFile(string sIniFile)
        {
            base.LoadFromIniFile( sIniFile);

            this.ForceBidAsk = VelnoMex.CIni.LoadStringBooleanFromIni(sIniFile, "DalrizaRT", "SSBidAsk", true);
            this.ResetBidAsk = VelnoMex.CIni.LoadStringBooleanFromIni(sIniFile, "DalrizaRT", "SSResetBidAsk", false);
            // int.Parse throws FormatException on a non-numeric SSBadTickLevel, and the exception
            // leaves the method.
            this.BadTickLevel = int.Parse(VelnoMex.CIni.LoadStringFromIni(sIniFile, "DalrizaRT", "SSBadTickLevel", "6"));
        }

        public override void LoadFromCollection(StringDictionary settings)
        {
            base.LoadFromCollection( settings);
            this.ForceBidAsk = GetBooleanValue(settings, "SSBidAsk",true);
            this.ResetBidAsk = GetBooleanValue(settings, "SSResetBidAsk", false);
            // Defaults match the INI path (true, false, 6). A present but non-integer value throws
            // from GetIntValue.
            this.BadTickLevel = GetIntValue( settings, "SSBadTickLevel", 6);

        }
    }
