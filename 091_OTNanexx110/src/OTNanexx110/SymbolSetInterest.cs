/*
 * Carries one symbol with a priority and a current and previous interest byte for building the
 * request buffer. The copy constructor duplicates all four values, so an entry can be changed
 * without altering the one it was copied from.
 */
namespace OTNanexx110
{
  //Helper class to be used in building the Request buffer
  class SymbolSetInterest
  {
    private Symbol moSymbol;
    private int mnPriority;
    private byte mbyInterest;
    private byte mbyPrevInterest;

    public SymbolSetInterest(Symbol oSymbol)
    {
      moSymbol = oSymbol;
    }

    public SymbolSetInterest(SymbolSetInterest original)
    {
      moSymbol = original.Symbol;
      mnPriority = original.Priority;
      mbyInterest = original.mbyInterest;
      mbyPrevInterest = original.PrevInterest;
    }

    public Symbol Symbol
    {
      get { return moSymbol; }
      set { moSymbol = value; }
    }

    public int Priority
    {
      get { return mnPriority; }
      set { mnPriority = value; }
    }

    public byte Interest
    {
      get { return mbyInterest; }
      set { mbyInterest = value; }
    }

    public byte PrevInterest
    {
      get { return mbyPrevInterest; }
      set { mbyPrevInterest = value; }
    }
  }
}
