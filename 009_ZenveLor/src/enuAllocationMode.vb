' Two allocation modes: SingleSymbolAllocation is 0 and BuyingPower is 1.
Imports System.Runtime.InteropServices

<Guid("1DE993B9-1B0C-49D3-9CE0-A604C588F590")> _
Public Enum enuAllocationMode
    enuDefineSingleSymbolAllocation
    enuDefineBuyingPower
End Enum
