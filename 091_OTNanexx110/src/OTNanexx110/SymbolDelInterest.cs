namespace OTNanexx110
{
  //Helper class to be used in building the Request buffer
  class SymbolDelInterest
  {
    private Symbol moSymbol;
    private int mnPriority;

    public SymbolDelInterest(Symbol oSymbol)
    {
      moSymbol = oSymbol;
    }

    public Symbol Symbol
    {
      get { return moSymbol; }
    }

    public int Priority
    {
      get { return mnPriority; }
      set { mnPriority = value; }
    }
  }
}
