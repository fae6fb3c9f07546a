' Target methods numbered 0 to 3, the last being custom.
Imports System.Runtime.InteropServices

<Guid("A8D23E3B-6F94-41EC-A258-E51CDBCE7939")>
Public Enum enuTargetMethod
   enuTargetFibonacci
   enuTargetTirone
   enuTargeFibExtensions
   enuTargetCustom
End Enum
