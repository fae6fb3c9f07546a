/*
 * Immutable value that pairs a symbol string and numeric server symbol id with the raw trade
 * record received for it.
 */
namespace OTNanexx110
{
  struct Trade
  {
    private string msSymbol;
    private uint mnServerSymbolId;
    private NanexxTypes.NEXX_SType_Trade mtTradeData;

    public Trade(string sSymbol, uint nServerSymbolId, NanexxTypes.NEXX_SType_Trade tTradeData)
    {
      msSymbol = sSymbol;
      mnServerSymbolId = nServerSymbolId;
      mtTradeData = tTradeData;
    }

    public string Symbol   { get { return msSymbol; } }
    public uint ServerSymbolId { get { return mnServerSymbolId; } }
    public NanexxTypes.NEXX_SType_Trade TradeData { get { return mtTradeData; } }
  }
}
