' Drawing layers from back (0) to the frontmost (3).
Imports System.Runtime.InteropServices

<Guid("47A1FC94-5049-4E7F-B9D3-70FD0A178A18")>
Public Enum enuZOrder
   enuZOrderBack
   enuZOrderMiddle
   enuZOrderFront
   enuZOrderFrontFront
End Enum
