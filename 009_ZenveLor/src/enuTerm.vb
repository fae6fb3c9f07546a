' Term length: short (0), medium (1) or long (2); -1 means none.
Imports System.Runtime.InteropServices

<Guid("97C3F5C5-9389-4D8C-B0A9-EA605B06932A")>
Public Enum enuTerm
   enuTermNone = -1
   enuTermShort = 0
   enuTermMedium = 1
   enuTermLong = 2
End Enum
