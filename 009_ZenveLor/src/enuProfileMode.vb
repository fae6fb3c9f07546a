' Profile modes numbered 0 to 2, with -1 marking an invalid mode.
Imports System.Runtime.InteropServices

<Guid("3EA2E952-7FA3-4019-A049-2879AB29023A")>
Public Enum enuProfileMode
   enuInvalid = -1
   enuEOD = 0
   enuRT = 1
   enuTest = 2
End Enum
