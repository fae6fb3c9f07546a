/*
 * Deny-list entitlement check: Download stores "ES" as the only entry, and IsEntitled returns true
 * for every symbol not in the dictionary.
 */
using System.Collections.Generic;
using VelnoMex;

    class SymbolEntitlements1
    {
        private System.Collections.Generic.Dictionary<string, bool> mcolSymbols = new System.Collections.Generic.Dictionary<string, bool>();
        public void Download( string sDalrizaId)
        {
            this.mcolSymbols.Add("ES", false);
        }
        public bool IsEntitled(string sSymbol)
        {
            return !(mcolSymbols.ContainsKey(sSymbol));
        }
    }
