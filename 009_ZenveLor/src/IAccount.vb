' Declares the COM-visible contract for one trading account: its identity and type, balances and
' buying power, cash transactions, commission settings, trading permissions and backtest-style
' performance figures. Because it inherits IComparable, accounts can be sorted through CompareTo.
' Persistence goes through the ToBinary and FromBinary pair. Cash movements are made with the
' transaction methods and read back through Transaction, Transactions and NumTransactions.
Option Explicit On
Imports System.Runtime.InteropServices

''' <summary>
''' The Guid attributes fix the COM identity of the interface and its nested types, and COM clients
''' bind by that identity, so changing a Guid breaks clients built against the old one.
''' </summary>
<Guid("177AF9A7-F358-452E-B33A-D33C30AB8701")> Public Interface IAccount
	Inherits IComparable

	<Guid("1430B639-1776-4409-B90D-A365775CEAD6")> Enum enuTaxType
		enuTaxable = 1
		enuTaxDeferred = 2
		enuPaper = 3
	End Enum

	<Guid("6EE01DB2-71DB-4DFF-9CA9-7AF3D70D9489")> Enum enuAccountType
		enuCash = 1
		enuMargin = 2
		enuGame = 3
		' A live broker's own account, and its paper-trading (demo) account (016 and 078 tell them by
		' the broker's account names).
		enuLive = 4
		enuPaperLive = 5
	End Enum

	<Guid("839FC44A-58AB-4EF9-B989-A7BE78607FF0")> Enum enuTransactionType
		enuDeposit = 1
		enuWithdrawal = 2
		enuFee = 3
	End Enum

    ''' <summary>
    ''' One cash movement on the account; the Guid and the BStr marshaling on sMemo let it reach COM
    ''' callers as a user-defined type whose memo is a COM string.
    ''' </summary>
    <Guid("732750E1-95AC-4554-B13F-C661FA706D1C")> Structure TypeAccountTransaction
        Dim dTransDate As Date
        Dim nTransType As enuTransactionType
        Dim dAmount As Double
        <MarshalAs(UnmanagedType.BStr)> Dim sMemo As String
    End Structure

    Function Clone() As IAccount
    ''' <summary>
    ''' Fills this account from oAccountSource, whereas Clone returns a separate IAccount.
    ''' </summary>
    Sub CopyProperties(ByVal oAccountSource As IAccount)
    ''' <summary>
    ''' BinaryWriter stores bare values with no field names, so an implementation's FromBinary has
    ''' to read exactly the values, types and order that its ToBinary wrote.
    ''' </summary>
    Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
    Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

    Sub AddTransaction(ByVal dTransDate As Date, ByVal nTransType As enuTransactionType, ByVal dAmount As Double, ByVal sMemo As String)
    ''' <summary>
    ''' Edit and delete pick an entry by Integer number rather than by date or memo, so two entries
    ''' with the same date and amount can still be told apart.
    ''' </summary>
    Sub EditTransaction(ByVal nTransactionNumber As Integer, ByVal dTransDate As Date, ByVal nTransType As enuTransactionType, ByVal dAmount As Double, ByVal sMemo As String)
    Sub DeleteTransaction(ByVal nTransactionNumber As Integer)
    Sub ClearTransactions()

    Property AccountName() As String
    Property AccountNumber() As String
    Property AccountType() As enuAccountType
    Property DefaultAccount() As Boolean

    Property Bank() As String
    Property Branch() As String

    Property DayTradingBuyingPower() As Double
    Property DayTradingBuyingPowerSOD() As Double
    Property StockBuyingPower() As Double
    Property StockBuyingPowerSOD() As Double
    Property OptionBuyingPower() As Double
    Property OptionBuyingPowerSOD() As Double
    Property Credit() As Double
    Property CurrentBP() As Double
    Property CurrentCash() As Double
    Property CurrentEquity() As Double
    Property UnsettledFunds() As Double
    Property FundsForWithdrawal() As Double
    Property LongPositionsValue() As Double
    Property ShortPositionsValue() As Double
    Property LongStocksPositionsValue() As Double
    Property LongOptionsPositionsValue() As Double
    Property ShortOptionsPositionsValue() As Double
    Property ShortStocksPositionsValue() As Double
    Property TotalPositionsValue() As Double
    Property CurrentExcess() As Double


    Property CustomerInfo() As String
    Property ExchangeRate() As Double
    Property Loaded() As Boolean

    Property RealizedPL() As Double
    Property UnrealizedPL() As Double
    Property RequireNotificationConfirmation() As Boolean
    Property Margin() As Double
    Property MarginBalance() As Double
    Property MorningBP() As Double
    Property MorningCash() As Double
    Property MorningEquity() As Double
    Property MorningExcess() As Double
    Property MorningOvernightBP() As Double
    Property OpeningBalance() As Double
    Property QuantityToday() As Single
    Property TaxType() As enuTaxType

    Property TradesToday() As Integer

    Property Commissions() As ICommissions
    ReadOnly Property NumTransactions() As Integer
    ''' <summary>
    ''' As the Default property, it lets a caller write oAccount(n) in place of Transaction(n);
    ''' Transactions returns the entries as an array instead.
    ''' </summary>
    Default ReadOnly Property Transaction(ByVal nIndex As Integer) As TypeAccountTransaction
    ReadOnly Property Transactions() As TypeAccountTransaction()

    Property PermedForEquities() As Boolean
    Property PermedForFutures() As Boolean
    Property PermedForForex() As Boolean
    Property PermedForOptions() As Boolean

    ''' <summary>
    ''' Dates and values of the equity curve sit in two separate arrays, so a caller pairing them
    ''' relies on both having the same length and order.
    ''' </summary>
    Property EquityDates() As Date()
    Property EquityValues() As Double()
    Property StartingBalance() As Double
    Property EndingBalance() As Double
    Property NetProfit() As Double
    Property PercentReturn() As Single
    Property AnnualPercentReturn() As Single
    Property AveragePercentInvested() As Single
    Property MaxDrawdown() As Single
    Property MaxDrawdownPercent() As Single
    Property ReturnvsDrawdown() As Single
    Property NumberOfTrades() As Integer
    Property HitRate() As Single
    Property ProfitPerTrade() As Single

End Interface
