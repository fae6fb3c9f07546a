' Shutdown routes numbered 0 (file exit) through 5 (enuWMCLOSE).
Imports System.Runtime.InteropServices

<Guid("F22A74B6-E890-4F46-9893-7010DC877D73")>
Public Enum enumShutdownMethod
   enuFileExit = 0
   enuExitOT
   enuUnload
   enuEnd
   enuExitProcess
   enuWMCLOSE
End Enum
