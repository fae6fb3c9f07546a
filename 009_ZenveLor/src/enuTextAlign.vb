' Text alignment bits. Left, Top and NoUpdateCP share 0, so only Right, Center, Bottom, BaseLine
' and UpdateCP set bits.
Imports System.Runtime.InteropServices

<Guid("86FC243B-D67B-410D-998C-521AC186C5B5")>
Public Enum enuTextAlign
   enuTextAlignLeft = 0
   enuTextAlignRight = 2
   enuTextAlignCenter = 6
   enuTextAlignTop = 0
   enuTextAlignBottom = 8
   enuTextAlignBaseLine = 24
   enuTextAlignNoUpdateCP = 0
   enuTextAlignUpdateCP = 1
End Enum
