/*
 * Read-only value pairing a symbol string and a numeric symbol id with a NEXX_SType_BBOQuote
 * record. All three are set once by the constructor and exposed through getters.
 */
using ZenveLor;

    /// <summary>
    /// default(Quote) bypasses the constructor, leaving Symbol null, ServerSymbolId zero and
    /// QuoteData at its default.
    /// </summary>
    internal struct Quote
    {
        private string msSymbol;
        private uint mnServerSymbolId;

        private NanexxTypes.NEXX_SType_BBOQuote  mtQuoteData;

        public Quote(string sSymbol, uint nServerSymbolId, NanexxTypes.NEXX_SType_BBOQuote  tQuote)
        {
            this.msSymbol = sSymbol;
            this.mnServerSymbolId = nServerSymbolId;
            this.mtQuoteData = tQuote;
        }
        public string Symbol
        {
            get
            {
                return this.msSymbol;
            }
        }

        public uint ServerSymbolId
        {
            get
            {
                return this.mnServerSymbolId;
            }
        }

        public NanexxTypes.NEXX_SType_BBOQuote QuoteData
        {
            get
            {
                return this.mtQuoteData;
            }
        }
    }
