Imports System.Runtime.InteropServices

''' <summary>
''' Licence ids (LibraryID) of the trading-system libraries that take theirs from this list. CTX-1
''' has 216, an id the security object knows but grants to no other library, so only a CTX-1 key
''' authorizes it.
''' </summary>
<Guid("ABED42A2-97D5-40B8-9FD8-C9F7CB95920E")>
Public Enum enuTradingSystems
   ctx1 = 216
End Enum
