' Build release stages numbered 0 (alpha) through 4 (official).
Imports System.Runtime.InteropServices

<Guid("7A8779E6-5201-4CD5-8D80-375C4A9EA0A2")>
Public Enum enuReleaseType
   ALPHARELEASE
   BETARELEASE
   AUTOBUILD
   PRERELEASE
   OFFICIALRELEASE
End Enum
