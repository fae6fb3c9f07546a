' Bit flags of conditions for running a process, combined with Or.
Imports System.Runtime.InteropServices

<Guid("90D9929F-7EAE-474A-A783-2F905FA6A022")>
Public Enum enuProcessRequire
   None = 0
   NotInDataEvent = 1
   NotInAnalysisEvent = 2
   SameProfile = 4
   SameMode = 8
   ''' <summary>
   ''' ALL is 15, the Or of the four flags 1 through 8; the flags from 16 upward are not part of it.
   ''' </summary>
   ALL = 15
   AllowDuringExiting = 16
   AllowOnlyOnce = 32
   EmptyCallstack = 64
   NoUserInteraction = 128
   AlwaysRunThroughTheQueue = 256
End Enum
