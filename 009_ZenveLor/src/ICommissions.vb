''' <summary>
''' Holds commission and slippage settings for stocks, funds, options and futures, and computes a
''' charge from them. Most amounts are paired with an enuCalculationMethod, and stocks and futures
''' also carry an enuCommissionReference. The maximum, minimum and incremental commissions each have
''' an Enabled flag beside their value. CalculateCommissions takes the profit data, symbol type,
''' quantity, price and whether the fill is an entry. SetCommissions takes settings from another
''' instance, and FromBinary has to read the same values, in the same order, that ToBinary wrote.
''' </summary>
Public Interface ICommissions
  Property CommissionStocks() As Double

  Property CommissionTypeStocks() As enuCalculationMethod

  Property CommissionReferenceStocks() As enuCommissionReference

  Property MaxCommissionEnabled() As Boolean

  Property MaxCommission() As Double

  Property MaxCommissionType() As enuCalculationMethod

  Property MinCommissionEnabled() As Boolean

  Property MinCommission() As Double

  Property IncrementalCommissionEnabled() As Boolean

  Property IncrementalCommission() As Double

  Property IncrementalCommissionType() As enuCalculationMethod

  Property IncrementalCommissionLimit() As Integer

  Property CommissionFunds() As Double

  Property CommissionTypeFunds() As enuCalculationMethod

  Property CommissionOptionsPerTrade() As Double

  Property CommissionOptionsPerContract() As Double

  Property CommissionFutures() As Double

  Property CommissionTypeFutures() As enuCalculationMethod

  Property CommissionReferenceFutures() As enuCommissionReference

  Property SlippageStocks() As Double

  Property SlippageTypeStocks() As enuCalculationMethod

  Property SlippageFunds() As Double

  Property SlippageTypeFunds() As enuCalculationMethod

  Property SlippageOptions() As Double

  Property SlippageTypeOptions() As enuCalculationMethod

  Property SlippageFutures() As Double

  Property SlippageTypeFutures() As enuCalculationMethod

  Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)

  Sub FromBinary(ByVal oReader As System.IO.BinaryReader)
  Sub SetCommissions(ByVal oCommissions As ICommissions)

  Function CalculateCommissions(ByVal oProfitData As IProfitData, _
                     ByVal nSymbolType As enuSymbolType, _
                     ByVal dQuantity As Double, _
                     ByVal dPrice As Double, _
                     ByVal bEntry As Boolean) As Double

End Interface
