' Which symbols a scan covers: all, current, my symbols, specific, or focus list.
Imports System.Runtime.InteropServices

<Guid("C5CF9E4B-D31C-4FFE-A309-CE2BAACCCCFF")>
Public Enum enuScanList
   enuScanListAll
   enuScanListCurrent
   enuScanListMySymbols
   enuScanListSpecific
   enuScanListFocusList
End Enum
