' Net is 0 and Percent is 1; TypeTradeCommissions stores this value.
Imports System.Runtime.InteropServices
<Guid("B6E82F87-801B-45BE-8C27-4D3D28AD6407")> _
Public Enum enuCalculationMethod
    enuCalculationMethodNet
    enuCalculationMethodPercent
End Enum
