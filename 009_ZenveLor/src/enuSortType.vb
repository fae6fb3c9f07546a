' Data type a sort compares: single, integer or string.
Imports System.Runtime.InteropServices

<Guid("DA9B2236-A798-4D7B-B438-C7DB3EA378F8")>
Public Enum enuSortType
   enuDataSingle
   enuDataInteger
   enuDataString
End Enum
