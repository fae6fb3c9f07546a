' ShareContract is 1 and Trade is 2, while 0 names no member.
Imports System.Runtime.InteropServices

<Guid("6CCA206B-4104-4757-987D-29321F4238FF")> _
Public Enum enuCommissionReference
    enuShareContract = 1
    enuTrade
End Enum
