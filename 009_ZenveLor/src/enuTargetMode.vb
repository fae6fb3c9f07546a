' Target direction: none, long, short, or chosen automatically.
Imports System.Runtime.InteropServices

<Guid("039F7F87-5EE7-42BC-BEB1-A104DF538F0B")>
Public Enum enuTargetMode
   enuNone
   enuLong
   enuShort
   enuAuto
End Enum
