' Startup choices: always (0), by profile (1) or manual (2).
Imports System.Runtime.InteropServices

<Guid("D2287AC8-A125-4874-9040-535AA0A8394B")>
Public Enum enuRTStartup
   enuAlways
   enuRTProfile
   enuManual
End Enum
