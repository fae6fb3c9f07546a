Option Strict Off
Option Explicit On

''' <summary>
''' One order step fed to the portfolio simulation: the symbol traded, the trade and leg it belongs
''' to, its quantity and prices, and whether it opens, exits or is a cash entry.
''' </summary>
Public Class CEquityOrder
    Public sSymbol As String
    Public sCountry As String
    Public sExchange As String
    Public nSymbolType As enuSymbolType
    ''' <summary>
    ''' The symbol whose signals produced the order, which differs from sSymbol for spreads,
    ''' masters and baskets.
    ''' </summary>
    Public sBaseSymbol As String
    Public nBaseSymbolType As enuSymbolType
    ''' <summary>
    ''' Set when the order trades another instrument (option, bond) than the signal symbol.
    ''' </summary>
    Public oTradeOnSymbolX As CSymbolX
    Public sStrategy As String
    Public sCondition As String

    Public nTradeID As Integer
    Public nUniqueStepID As Integer
    Public nLegID As Integer
    Public nTradeplanOrderIndex As Integer
    Public nADV As Integer
    Public tBTStats As TSTATS

    Public dDate As Date
    Public bLong As Boolean
    Public bNewPosition As Boolean
    Public bExit As Boolean
    Public bCash As Boolean

    Public fQuantity As Single
    Public fCurrentPrice As Single
    Public fPreviousPrice As Single
    Public fCurrentExchangeRate As Single
    Public fPreviousExchangeRate As Single
    Public fUnderlyerPrice As Single
    Public fCommissions As Single
    Public fInvestment As Single
    Public dPriceFactor As Double
    Public dMargin As Double
End Class
