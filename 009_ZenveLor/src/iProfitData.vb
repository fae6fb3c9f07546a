Imports System.Runtime.InteropServices
<Guid("E46E5FEE-2585-40A2-8A34-D9BD49428E56")> Public Interface IProfitData
    Property CurrencyIndicator() As enuGlobalCurrencyIndicator
    Property DefaultMargin() As Double
    Property DefaultExchangeRate() As Double
    Property PriceFactor() As Double
    Property LotSize() As Double

#Region "Uneditable Structure Data"
    ' These are fields that will be set upon the creation of the instrument.
    ReadOnly Property PriceAdjustment() As Single
    ''' <summary>
    ''' Within the Uneditable region only PriceAdjustment is ReadOnly; these setters stay open
    ''' through the interface.
    ''' </summary>
    Property Leverage() As Double
    Property Pip() As Double
    Property Spread() As Double
    Property SymbolType() As enuSymbolType
#End Region

    ' These are the media for the calculation of Futures type instruments.
#Region "Calculated Structure Data"

    ''' <summary>
    ''' These are read-only here. Through this interface they change only via
    ''' SetCalculatedFields, Calculate, SetMargin or SetExchangeRate.
    ''' </summary>
    ReadOnly Property Margin() As Double
    ReadOnly Property ExchangeRate() As Double
    ReadOnly Property ExchangeRateUSDBase() As Boolean
#End Region

    Function IsValid() As Boolean
#Region "Graphics Presentable Data"

    ReadOnly Property IsMarginValid() As Boolean
#End Region

    Sub SetCalculatedFields(ByVal dMargin As Double, ByVal dExchangeRate As Double)

    ' Getting the rate information
    ' Since either the record can be passed, or date, this must also supply
    ' information to indicate to the calling code which was used.
    ' These functions separate the cases in which the record or date is used.
    Sub Calculate( _
            ByVal nMarginRecord As Integer, _
            ByVal dMarginPrice As Double, _
            ByVal nExchangeRateRecord As Integer, _
            ByVal dExchangeRatePrice As Double)
    ''' <summary>
    ''' The overloads take either a record number or a date, the two cases the comment above
    ''' separates.
    ''' </summary>
    Function SetMargin(ByVal nRecord As Integer, ByVal dExchangeRate As Double) As Boolean
    Function SetMargin(ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean
    ''' <summary>
    ''' This has the same record-or-date split as SetMargin.
    ''' </summary>
    Function SetExchangeRate(ByVal nRecord As Integer, ByVal dExchangeRate As Double) As Boolean
    Function SetExchangeRate(ByVal dDate As Date, ByVal dExchangeRate As Double) As Boolean

    ' This function calculates the price adjustment according to the end of day price.
    Sub CalculateAdjustments(ByVal fClose As Single)

    ' Another important method of this profit data is related to the calculation of margins.
    ' Some instruments will be margined by a particular amount; this is merely based on the assignment
    ' of margin to a particular percent of the value of the security (held short).
    Function UseMargin() As Boolean

End Interface
