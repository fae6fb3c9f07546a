' Run kind: partial (1) or full (2); no member is 0.
Imports System.Runtime.InteropServices

<Guid("AC63669A-EC28-4177-9496-87626EDBE29D")>
Public Enum enumRunType
   enuPartialRun = 1
   enuFullRun
End Enum
