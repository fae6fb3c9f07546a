' Where symbols come from: a portfolio, a symbol list, or one symbol.
Imports System.Runtime.InteropServices

<Guid("E50B7FC1-0E20-4BA2-AD40-E4FDA6D7F163")>
Public Enum enuSymbolSource
   enuPortfolio
   enuSymbolList
   enuSymbol
End Enum
