' Sector layout: automatic (0), max rows (1) or max columns (2).
Imports System.Runtime.InteropServices

<Guid("9B8E91DA-EC47-4383-91BE-3F399BDECFEB")>
Public Enum enuSectorPlacement
   enuAuto
   enuMaxRows
   enuMaxCols
End Enum
