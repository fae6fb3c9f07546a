' Holds slippage, entry commission and exit commission together with an enuCalculationMethod, Net
' or Percent; TypeAnalyzeSettings embeds this record.
Imports System.Runtime.InteropServices

<Guid("24A1B0EE-5C63-4424-8E3D-E8F105CD3FE5")> _
Public Structure TypeTradeCommissions
    Dim nCalculationMethod As enuCalculationMethod
    Dim fSlippage As Single
    Dim fEntryCommission As Single
    Dim fExitCommission As Single
End Structure
