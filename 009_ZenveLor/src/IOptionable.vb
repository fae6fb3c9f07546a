' Declares an underlying that has options. It holds current call and put chains as lists of
' IOptionContract, plus a historical chain loaded from Date-keyed sorted lists of IOption arrays.
' Pricing and implied-volatility functions work for a given date, side, strike, expiration and
' stock price. Chains are sorted with a stock price and comparer, returned grouped in Date-keyed
' sorted lists, and searched by option symbol, by index or by moneyness.
Option Explicit On

Imports System.Collections.Generic

<System.Runtime.InteropServices.Guid("62233E27-BE7B-40C2-97D1-96AB0C635A98")> _
Public Interface IOptionable
#Region " Properties "
    ''' <summary>
    ''' enuStrike is 0, enuATR 1 and enuPoints 2.
    ''' </summary>
    Enum enuMoneyOffset
        enuStrike
        enuATR
        enuPoints
    End Enum

    ''' <summary>
    ''' Default is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    Enum enuSortingField
        [Default]
        InTheMoney
        Customized
    End Enum

    Property SupportsOptions() As Boolean
    ''' <summary>
    ''' As the Default property, oOptionable(True) reads the call chain and oOptionable(False) the
    ''' put chain, the Boolean being bCall.
    ''' </summary>
    Default ReadOnly Property Chain(ByVal bCall As Boolean) As IList(Of IOptionContract)
    Property SortField() As enuSortingField
    Property LastUpdated() As Date
    Property MostRecentQuoteTime() As Date
    ReadOnly Property HasChain() As Boolean
    ReadOnly Property HasWeeklyOptions() As Boolean

    ReadOnly Property HistoryStartDate() As Date
#End Region

#Region " Methods "

    Function VolumeSum(ByVal bCall As Boolean, ByVal adDates() As Date) As Single()
    Function OpenInterestSum(ByVal bCall As Boolean, ByVal adDates() As Date) As Single()

    ''' <summary>
    ''' Returns success as a Boolean. fInterestRate and fImpliedVolatility are ByRef, so the
    ''' implementer passes values back through them.
    ''' </summary>
    Function GetOptionStats(ByVal dForDate As Date, ByVal bCall As Boolean, ByVal fStrikePrice As Single, ByVal dExpirationDate As Date, ByVal fStockPrice As Single, ByRef fInterestRate As Single, ByRef fImpliedVolatility As Single) As Boolean
    Function ImpliedVolatilityUnderlier(ByVal dOnDate As Date) As Single
    Function ImpliedVolatility(ByVal dOnDate As Date, ByVal bCall As Boolean, ByVal fStrikePrice As Single, ByVal dExpirationDate As Date, ByVal fStockPrice As Single) As Single
    Function OptionPrice(ByVal dOnDate As Date, ByVal bCall As Boolean, ByVal fStrikePrice As Single, ByVal dExpirationDate As Date, ByVal fStockPrice As Single) As Single
    Function OptionPriceEx(ByVal dOnDate As Date, ByVal bCall As Boolean, ByVal fStrikePrice As Single, ByVal dExpirationDate As Date, ByVal fStockPrice As Single) As Single

    ''' <summary>
    ''' Each list maps a Date to an IOption array. SortedList keeps keys ascending and refuses a
    ''' second entry with the same Date.
    ''' </summary>
    Sub LoadHistChain(ByVal oCallList As SortedList(Of Date, IOption()), ByVal oPutList As SortedList(Of Date, IOption()))
    Sub Sort(ByVal fStockPrice As Single, ByVal oComparer As IComparer, ByVal bForceSort As Boolean)
    Sub SortHistorical()
    Sub ClearHistChain()
    Sub ClearTempCache(ByVal bForce As Boolean)
    Function GetIndexOf(fStrike As Single, dExpDate As Date, bCall As Boolean) As Integer
    Function GetOptionContract(ByVal sOptionSymbol As String) As IOptionContract
    Function GetHistOptionContract(sOptionSymbol As String) As IOptionContract 'Returns contracts with ONLY history, no chain
    Function BuildHistContractFromOptionSymbol(ByVal sOptionSymbol As String) As IOptionContract
    ''' <summary>
    ''' nMoneyOffset is one of enuStrike, enuATR or enuPoints. The many selectors in this call yield
    ''' a single IOptionContract.
    ''' </summary>
    Function GetContractsByInTheMoney(fAmount As Single, bITM As Boolean, nMoneyOffset As enuMoneyOffset, ByVal nOffsetToCurrentExpDate As Integer, nMonthIncrement As Integer, bCall As Boolean, fStockPrice As Single, dDate As Date, sUnderlyerSymbol As String, bUseWeeklyOptions As Boolean, bRightEdge As Boolean) As IOptionContract
    ''' <summary>
    ''' The returned SortedList keeps its Date keys ascending, each mapped to an array of contracts.
    ''' Only the current-chain form takes dCurrentDate.
    ''' </summary>
    Function GetSortedChainGroupedByDate(ByVal bCall As Boolean, ByVal dCurrentDate As Date) As SortedList(Of Date, IOptionContract())
    Function GetSortedHistChainGroupedByDate(ByVal bCall As Boolean) As SortedList(Of Date, IOptionContract())
    Function GetModeledDataRecord(dDate As Date, ByRef tModeledData As TypeOptionableHistoryRecord) As Boolean



#End Region

End Interface
