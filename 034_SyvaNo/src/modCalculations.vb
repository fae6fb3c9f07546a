Option Strict On
Option Explicit On

Imports ZenveLor

''' <summary>
''' The cash and value arithmetic of the brokerage model. A signed quantity gives a signed amount:
''' a buy passed as a negative quantity costs cash, a long position counted with its positive
''' quantity is worth its value, so the amounts of a position's fills plus its value give its P/L.
''' </summary>
Public Module modCalculations

    ''' <summary>
    ''' Shares (or units) times price: 100 at 10 is 1000, -100 at 10 is -1000.
    ''' </summary>
    Public Function CalcStocksOpenPL(ByVal fQuantity As Single, ByVal dPrice As Double) As Double
        Return fQuantity * dPrice
    End Function

    ''' <summary>
    ''' Contracts times price times the position's price factor (the contract's point value or
    ''' option unit; taken as 1 when unset): 2 contracts at 3.5 with a factor of 100 are 700.
    ''' </summary>
    Public Function CalcMarginBasedOpenPL(ByVal oPosition As IPosition, ByVal dPrice As Double, ByVal fQuantity As Single, _
                                          Optional ByVal oOTUtility As IOTUtility = Nothing, Optional ByVal oDataManager As IDataManager = Nothing) As Double
        Dim dPriceFactor As Double = oPosition.PriceFactor
        If dPriceFactor = 0 Then dPriceFactor = 1
        Return fQuantity * dPrice * dPriceFactor
    End Function

    ''' <summary>
    ''' Contracts times the margin each one ties up.
    ''' </summary>
    Public Function CalcMarginBasedInvestment(ByVal fQuantity As Single, ByVal dMargin As Double) As Double
        Return fQuantity * dMargin
    End Function

    ''' <summary>
    ''' The margin of one option contract at dPrice. A bought option ties up its premium. A sold
    ''' one ties up its premium plus 20% of the underlyer's value (its close at nRec in oDP) less
    ''' the amount the option is out of the money, and never less than the premium plus 10% of the
    ''' underlyer's value.
    ''' </summary>
    Public Function CalcOptionsMargin(ByVal oOption As IOption, ByVal oDP As CNSDPBase, ByVal nRec As Integer, _
                                      ByVal fQuantity As Single, ByVal dPrice As Double) As Double
        Dim nUnit As Integer = If(oOption.Unit > 0, oOption.Unit, 100)
        Dim dPremium As Double = dPrice * nUnit
        If fQuantity >= 0 Then Return dPremium

        Dim dUnderlyer As Double = oDP.Close(nRec) * nUnit
        Dim dStrike As Double = oOption.StrikePrice * nUnit
        Dim dOutOfMoney As Double = If(oOption.Call, dStrike - dUnderlyer, dUnderlyer - dStrike)
        If dOutOfMoney < 0 Then dOutOfMoney = 0
        Return dPremium + Math.Max(0.2 * dUnderlyer - dOutOfMoney, 0.1 * dUnderlyer)
    End Function

End Module
