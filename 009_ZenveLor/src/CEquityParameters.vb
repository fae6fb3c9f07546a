' Holds the settings of one equity simulation run as public fields with no logic of their own:
' date ranges, symbol source and names, bar periodicity, limits, starting balance and leverage,
' allocation rules, a sort order and a commissions object. The Guid attribute fixes the class
' identifier that COM clients see. Callers fill and read the fields directly.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

<Guid("E951D899-12F0-4D8F-AF59-68D65B392180")> Public Class CEquityParameters
    Public nTestPeriod As enuSimulationPeriod
    Public dBTStartDate As Date
    Public dBTEndDate As Date
    Public dFTEndDate As Date
    Public dStartDate As Date
    Public dEndDate As Date
    Public nTradeSource As enuSymbolSource
    Public sAccount As String
    Public sList As String
    Public sSymbol As String
    Public sProfile As String
    Public sStrategy As String
    Public nPeriodicity As enuPeriodicity
    Public nCompression As Short
    Public nBasePeriodicity As enuPeriodicity
    Public nBaseCompression As Short
    ''' <summary>
    ''' Most limits come as a Boolean and a value that share a suffix, such as bWorstDrawdown with
    ''' fWorstDrawdown; nothing in this class ties the two together.
    ''' </summary>
    Public bWorstDrawdown As Boolean
    Public fWorstDrawdown As Single
    Public bWorstTrade As Boolean
    Public fWorstTrade As Single
    Public bProfitFactor As Boolean
    Public fProfitFactor As Single
    Public bReturnDrawdownRatio As Boolean
    Public fReturnDrawdownRatio As Single
    Public dblStartingBalance As Double
    Public nLeverage As Integer
    Public nAllocationMode As enuAllocationMode
    Public bMinPercent As Boolean
    Public fMinPercent As Single
    Public bMaxPercent As Boolean
    Public fMaxPercent As Single
    Public bMinShares As Boolean
    Public nMinShares As Integer
    Public bMaxShares As Boolean
    Public nMaxShares As Integer
    Public bMinAmount As Boolean
    Public dblMinAmount As Double
    Public bMaxAmount As Boolean
    Public dblMaxAmount As Double
    Public bTradeinIncrementsOf As Boolean
    Public nTradeinIncrementsOf As Integer
    Public bAdvisorFilter As Boolean
    Public fAdvisorFilter As Single
    Public bReuseIntradayMoney As Boolean
    ''' <summary>
    ''' This array stays Nothing until a caller assigns it.
    ''' </summary>
    Public atSortOrder As typePortSimCompareField()
    Public oCommissions As ICommissions
End Class
