' Carries one trade-log row as public fields and auto-properties with no logic of its own.
' CEquityRunDetails keeps these rows in aoEntryDetails, and whatever fills a row decides each
' value, so the class enforces no ranges and no relations between fields.
Option Strict Off
Option Explicit On

''' <summary>
''' One line of a simulation run's trade log: the transaction (Action, Shares, EntryPrice, amounts)
''' and the account state after it (cash, equity, open positions).
''' </summary>
Public Class CEntryDetails
    Public nTradeID As Integer
    Public oTradeOnSymbolX As CSymbolX
    Public sStrategy As String

    Public Property TransDate As Date
    Public Property Symbol As String
    Public Property Country As String
    Public Property Exchange As String
    Public Property SymbolType As enuSymbolType
    Public Property BaseSymbol As String
    Public Property BaseSymbolType As enuSymbolType
    Public Property EntryDate As Date
    Public Property DisplayEntryDate As Date
    Public Property Action As String
    Public Property IsLong As Boolean
    Public Property Shares As Double
    ''' <summary>
    ''' EntryPrice and LastStockPrice are Single, about seven significant digits, while the money
    ''' figures below are Double, so a price widens to Double when it enters their arithmetic.
    ''' </summary>
    Public Property EntryPrice As Single
    Public Property LastStockPrice As Single
    Public Property ExchangeRate As Double
    Public Property PriceFactor As Double
    Public Property Margin As Double
    Public Property Investment As Double
    Public Property TransAmount As Double
    Public Property Commissions As Double
    Public Property Profit As Double
    Public Property NetProfit As Double
    Public Property CurrentCash As Double
    Public Property CurrentEquity As Double
    Public Property CurrentBP As Double
    Public Property CurrentValue As Double
    Public Property OpenPositions As Integer
End Class
