' Holds one trading account's identity, trading-permission flags, balance snapshots, commission
' settings, a growable list of dated cash transactions and a set of performance figures, mostly
' exposed through explicit IAccount implementations. The constructor sets the strings to empty and
' creates the commission object and an empty transaction array. AddTransaction, DeleteTransaction,
' FromBinary, CopyProperties and ClearTransactions all leave that array non-Nothing, which
' NumTransactions and AddTransaction rely on. ToBinary and FromBinary must stay in lockstep
' because the byte layout carries no field tags. Clone, CopyProperties, ToBinary and CompareTo
' each cover a different subset of fields, so a new field has to be added to each of them on
' purpose.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Because the class inherits MarshalByRefObject, a caller in another application domain works with
''' this instance through a proxy and does not get a copy. Most members are Private with Implements,
''' so outside code reaches them only through an IAccount reference.
''' </summary>
Public Class CAccount
    Inherits MarshalByRefObject
    Implements IAccount

    ''' <summary>
    ''' The five string fields (name, number, customer info, bank, branch) start empty, and their
    ''' property setters turn Nothing into an empty string; CompareTo calls CompareTo on the other
    ''' account's copies of these strings.
    ''' </summary>
    Private msAccountName As String
    Private msAccountNumber As String
    Private msCustomerInfo As String
    ''' <summary>
    ''' Written to the binary form as an Int16 and compared through the enum's underlying value.
    ''' </summary>
    Private mnAccountType As IAccount.enuAccountType
    Private mbDefaultAccount As Boolean
    ''' <summary>
    ''' Compared, cloned and copied, but not written by ToBinary, so FromBinary leaves it as it was.
    ''' </summary>
    Private mbLoaded As Boolean
    ''' <summary>
    ''' The four permission flags are compared, cloned and copied, but they are not in the binary
    ''' form, so they survive FromBinary unchanged.
    ''' </summary>
    Private mbPermedForEquities As Boolean
    Private mbPermedForFutures As Boolean
    Private mbPermedForForex As Boolean
    Private mbPermedForOptions As Boolean

    Private msBank As String
    Private msBranch As String
    ''' <summary>
    ''' Created once in the constructor. Clone and CopyProperties fill it through SetCommissions and
    ''' keep the object in place, while the Commissions setter swaps the reference outright.
    ''' </summary>
    Private moCommissions As ICommissions

   

    'Balances
    Private mdOpeningBalance As Double 'mlOpeningBalance
    Private mdCredit As Double 'mlCredit
    ''' <summary>
    ''' The six day-trading, stock and option buying-power fields have only plain getters and
    ''' setters. None of them is compared, cloned, copied or serialized.
    ''' </summary>
    Private mdDayTradingBuyingPower As Double 'mlDayTradingBuyingPower
    Private mdDayTradingBuyingPowerSOD As Double 'mlDayTradingBuyingPowerSOD
    Private mdStockBuyingPower As Double 'mlStockBuyingPower
    Private mdStockBuyingPowerSOD As Double 'mlStockBuyingPowerSOD
    Private mdOptionBuyingPower As Double 'mlOptionBuyingPower
    Private mdOptionBuyingPowerSOD As Double 'mlOptionBuyingPowerSOD
    Private mdCurrentBP As Double
    Private mdCurrentCash As Double
    Private mdCurrentEquity As Double
    Private mdCurrentTotalValue As Double
    ''' <summary>
    ''' Long and short position values are the inputs FromBinary uses to recompute
    ''' mdTotalPositionsValue.
    ''' </summary>
    Private mdLongPositionsValue As Double
    Private mdUnsettledFunds As Double
    Private mdFundsFOrWithDrawal As Double
    Private mdShortPositionsValue As Double
    ''' <summary>
    ''' The per-asset long/short breakdown fields are only stored and returned; nothing in this
    ''' class derives them or keeps them in step with the totals.
    ''' </summary>
    Private mdLongStocksPositionsValue As Double
    Private mdShortStocksPositionsValue As Double
    Private mdLongOptionsPositionsValue As Double
    Private mdShortOptionsPositionsValue As Double
    ''' <summary>
    ''' Changes only through its setter or the recomputation in FromBinary. Setting
    ''' LongPositionsValue or ShortPositionsValue does not update it.
    ''' </summary>
    Private mdTotalPositionsValue As Double
    Private mdCurrentExcess As Double
    ''' <summary>
    ''' Compared, cloned and copied but not serialized, so after FromBinary it keeps the value this
    ''' instance already had.
    ''' </summary>
    Private mdExchangeRate As Double
    Private mdRealizedPL As Double
    ''' <summary>
    ''' Like ExchangeRate, unrealized P/L is not written by ToBinary, while realized P/L is.
    ''' </summary>
    Private mdUnrealizedPL As Double
    Private mdMargin As Double
    Private mdMarginBalance As Double
    Private mdMorningBP As Double
    Private mdMorningCash As Double
    Private mdMorningEquity As Double
    Private mdMorningExcess As Double
    Private mdMorningOvernightBP As Double

    ''' <summary>
    ''' A Single, so ToBinary writes it as 4 bytes, unlike the 8-byte balance fields.
    ''' </summary>
    Private mfQuantityToday As Single 'mlQuantityToday
    Private mbRequireNotificationConfirmation As Boolean 'mbRequreConfirmation
    Private mnTradesToday As Integer
    Private mnTaxType As IAccount.enuTaxType

    ''' <summary>
    ''' Transactions are kept in insertion order and are never sorted by date. Each add or delete
    ''' replaces the array with a resized one through ReDim Preserve.
    ''' </summary>
    Private matTransactions As IAccount.TypeAccountTransaction()

    'Performance Metrics
    Private madEquityDates() As Date 'madInputDates(0 to ...)
    Private madEquityValues() As Double 'madInputEquity(0 to...)

    '11.2 update
    Private mdStartingBalance As Double 'mdStartingBalance
    Private mdEndingBalance As Double 'mdEndingBalance
    Private mdNetProfit As Double 'mdNetProfit
    Private mfAveragePercentInvested As Single 'mfAveragePercentInvested
    Private mfAnnualPercentReturn As Single 'mfAnnualPrcntReturn
    Private mfMaxDrawdown As Single 'mfMaxDD
    Private mfMaxDrawdownPercent As Single 'mfMaxDD
    Private mfPercentReturn As Single 'mfPctReturn
    Private mnNumberOfTrades As Integer 'mnNumTrades
    Private mfHitRate As Single 'mfHitRate
    Private mfReturnvsDrawdown As Single 'mfReturnvsDrawdown
    Private mfProfitPerTrade As Single 'mfProfitPerTrade

    ''' <summary>
    ''' Strings start empty, as CompareTo and the setters expect.
    ''' </summary>
    Public Sub New()
        msAccountName = "" : msAccountNumber = "" : msCustomerInfo = "" : msBank = "" : msBranch = ""
        ' Clone relies on this object already existing: it calls SetCommissions on the new
        ' account's own commissions and does not assign the reference.
        moCommissions = New CCommissions
        ' A zero-length array instead of Nothing lets AddTransaction grow it with ReDim
        ' Preserve(Length) and lets NumTransactions read Length without a check.
        matTransactions = New IAccount.TypeAccountTransaction() {}
    End Sub

    ''' <summary>
    ''' Orders accounts field by field and returns at the first difference. The key order is
    ''' identity, commission settings, balances, flags, morning snapshots, then counters and Loaded.
    ''' Transactions, buying powers, position breakdowns, equity arrays and performance figures take
    ''' no part, so two accounts differing only there compare as 0.
    ''' </summary>
    Public Function CompareTo(ByVal oObject As Object) As Integer Implements IComparable.CompareTo
        Dim sWinErr As String = String.Empty
        Dim nValue As Integer
        Dim oAccount As IAccount

        Try
            ' A Nothing argument or an object that is not an IAccount yields -1, so this account
            ' sorts before it.
            If oObject Is Nothing = True Then Return -1
            If (TypeOf oObject Is IAccount) = False Then Return -1

            ' Every step below reads the value from the other account first and calls CompareTo on
            ' it with this account's field as the argument.
            oAccount = DirectCast(oObject, IAccount)

            'Compare properties
            nValue = oAccount.AccountName.CompareTo(msAccountName)
            ' The negation turns "other versus this" into "this versus other". Example: this name
            ' "Alpha" and other name "Beta" give "Beta".CompareTo("Alpha") > 0, negated to < 0, so
            ' this account sorts first. String.CompareTo uses the current culture's rules.
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.AccountNumber.CompareTo(msAccountNumber)
            If nValue <> 0 Then Return -nValue

            ' Enum CompareTo compares the underlying numeric values, so the ordering follows the
            ' enum's numbers, not the member names.
            nValue = oAccount.AccountType.CompareTo(mnAccountType)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Bank.CompareTo(msBank)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Branch.CompareTo(msBranch)
            If nValue <> 0 Then Return -nValue

            ' Boolean CompareTo places False before True, so for equal earlier keys an account
            ' with the flag off sorts before one with it on.
            nValue = oAccount.Commissions.IncrementalCommissionEnabled.CompareTo(moCommissions.IncrementalCommissionEnabled)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.MaxCommissionEnabled.CompareTo(moCommissions.MaxCommissionEnabled)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.MinCommissionEnabled.CompareTo(moCommissions.MinCommissionEnabled)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.CommissionFunds.CompareTo(moCommissions.CommissionFunds)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.CommissionFutures.CompareTo(moCommissions.CommissionFutures)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.CommissionOptionsPerContract.CompareTo(moCommissions.CommissionOptionsPerContract)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.CommissionOptionsPerTrade.CompareTo(moCommissions.CommissionOptionsPerTrade)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.CommissionStocks.CompareTo(moCommissions.CommissionStocks)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.IncrementalCommission.CompareTo(moCommissions.IncrementalCommission)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.MaxCommission.CompareTo(moCommissions.MaxCommission)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.MinCommission.CompareTo(moCommissions.MinCommission)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.CommissionReferenceFutures.CompareTo(moCommissions.CommissionReferenceFutures)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.CommissionReferenceStocks.CompareTo(moCommissions.CommissionReferenceStocks)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.CommissionTypeFunds.CompareTo(moCommissions.CommissionTypeFunds)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.CommissionTypeFutures.CompareTo(moCommissions.CommissionTypeFutures)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.CommissionTypeStocks.CompareTo(moCommissions.CommissionTypeStocks)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.IncrementalCommissionLimit.CompareTo(moCommissions.IncrementalCommissionLimit)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.IncrementalCommissionType.CompareTo(moCommissions.IncrementalCommissionType)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Commissions.MaxCommissionType.CompareTo(moCommissions.MaxCommissionType)
            If nValue <> 0 Then Return -nValue

            ' Doubles are compared exactly, so balances that differ only by a tiny rounding amount
            ' still decide the order.
            nValue = oAccount.Credit.CompareTo(mdCredit)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.CurrentBP.CompareTo(mdCurrentBP)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.CurrentCash.CompareTo(mdCurrentCash)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.CurrentEquity.CompareTo(mdCurrentEquity)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.CurrentExcess.CompareTo(mdCurrentExcess)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.ExchangeRate.CompareTo(mdExchangeRate)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.CustomerInfo.CompareTo(msCustomerInfo)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.DefaultAccount.CompareTo(mbDefaultAccount)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.PermedForEquities.CompareTo(mbPermedForEquities)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.PermedForFutures.CompareTo(mbPermedForFutures)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.PermedForForex.CompareTo(mbPermedForForex)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.PermedForOptions.CompareTo(mbPermedForOptions)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.Margin.CompareTo(mdMargin)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.MorningBP.CompareTo(mdMorningBP)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.MorningCash.CompareTo(mdMorningCash)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.MorningEquity.CompareTo(mdMorningEquity)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.MorningExcess.CompareTo(mdMorningExcess)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.MorningOvernightBP.CompareTo(mdMorningOvernightBP)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.QuantityToday.CompareTo(mfQuantityToday)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.RealizedPL.CompareTo(mdRealizedPL)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.UnrealizedPL.CompareTo(mdUnrealizedPL)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.OpeningBalance.CompareTo(mdOpeningBalance)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.LongPositionsValue.CompareTo(mdLongPositionsValue)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.ShortPositionsValue.CompareTo(mdShortPositionsValue)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.TaxType.CompareTo(mnTaxType)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.RequireNotificationConfirmation.CompareTo(mbRequireNotificationConfirmation)
            If nValue <> 0 Then Return -nValue

            nValue = oAccount.TradesToday.CompareTo(mnTradesToday)
            If nValue <> 0 Then Return -nValue

            ' Loaded is the final key; reaching the end with every key equal returns 0.
            nValue = oAccount.Loaded.CompareTo(mbLoaded)
            If nValue <> 0 Then Return -nValue


            'everything is the same
            Return 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sWinErr)
            ' The When filter runs before the stack unwinds and decides whether this handler takes
            ' the exception; a False result lets the exception propagate. When it is handled, the
            ' error is logged and the function ends with no Return, so the caller gets Integer's
            ' default of 0.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds a new CAccount and fills it through its property setters. It copies the same fields
    ''' CompareTo examines, plus commissions and transactions.
    ''' </summary>
    Private Function Clone() As IAccount Implements IAccount.Clone
        Dim oAccount As New CAccount
        Dim oTransaction As IAccount.TypeAccountTransaction

        oAccount.AccountName = msAccountName
        oAccount.AccountNumber = msAccountNumber
        oAccount.AccountType = mnAccountType
        oAccount.Bank = msBank
        oAccount.Branch = msBranch
        ' Buying powers, position breakdowns, total positions value, unsettled and withdrawable
        ' funds, margin balance, equity arrays and performance figures are not carried over. The
        ' clone keeps its defaults for these.
        oAccount.Credit = mdCredit
        oAccount.OpeningBalance = mdOpeningBalance
        oAccount.CurrentBP = mdCurrentBP
        oAccount.CurrentCash = mdCurrentCash
        oAccount.CurrentEquity = mdCurrentEquity
        oAccount.CurrentExcess = mdCurrentExcess
        oAccount.ExchangeRate = mdExchangeRate
        oAccount.CustomerInfo = msCustomerInfo
        oAccount.DefaultAccount = mbDefaultAccount
        oAccount.Loaded = mbLoaded
        oAccount.PermedForEquities = mbPermedForEquities
        oAccount.PermedForFutures = mbPermedForFutures
        oAccount.PermedForForex = mbPermedForForex
        oAccount.PermedForOptions = mbPermedForOptions
        oAccount.Margin = mdMargin
        oAccount.MorningBP = mdMorningBP
        oAccount.MorningCash = mdMorningCash
        oAccount.MorningEquity = mdMorningEquity
        oAccount.LongPositionsValue = mdLongPositionsValue
        oAccount.ShortPositionsValue = mdShortPositionsValue
        oAccount.MorningExcess = mdMorningExcess
        oAccount.MorningOvernightBP = mdMorningOvernightBP
        oAccount.OpeningBalance = mdOpeningBalance
        oAccount.QuantityToday = mfQuantityToday
        oAccount.RealizedPL = mdRealizedPL
        oAccount.UnrealizedPL = mdUnrealizedPL
        oAccount.RequireNotificationConfirmation = mbRequireNotificationConfirmation
        oAccount.TaxType = mnTaxType
        oAccount.TradesToday = mnTradesToday
        ' Fills the clone's own commissions object, created by its constructor, rather than
        ' handing it this account's reference.
        oAccount.Commissions.SetCommissions(moCommissions)

        ' The Nothing check does not affect normal use, since every path that sets the field
        ' leaves an array.
        If matTransactions Is Nothing = False Then
            For Each oTransaction In matTransactions
                ' Adding through AddTransaction keeps the original order and runs each date
                ' through CDBUtils.CleanDate again.
                oAccount.AddTransaction(oTransaction.dTransDate, oTransaction.nTransType, oTransaction.dAmount, oTransaction.sMemo)
            Next
        End If

        Return oAccount
    End Function

    ''' <summary>
    ''' Overwrites this account with the source's values. It covers the same fields as Clone but
    ''' assigns strings straight to the fields, bypassing the setters that map Nothing to empty.
    ''' </summary>
    Private Sub CopyProperties(ByVal oAccountSource As IAccount) Implements IAccount.CopyProperties
        Dim oTransaction As IAccount.TypeAccountTransaction

        msAccountName = oAccountSource.AccountName
        msAccountNumber = oAccountSource.AccountNumber
        mnAccountType = oAccountSource.AccountType
        msBank = oAccountSource.Bank
        msBranch = oAccountSource.Branch
        mdCredit = oAccountSource.Credit
        mdOpeningBalance = oAccountSource.OpeningBalance
        mdCurrentBP = oAccountSource.CurrentBP
        mdCurrentCash = oAccountSource.CurrentCash
        mdCurrentEquity = oAccountSource.CurrentEquity
        mdLongPositionsValue = oAccountSource.LongPositionsValue
        mdShortPositionsValue = oAccountSource.ShortPositionsValue
        mdCurrentExcess = oAccountSource.CurrentExcess
        mdExchangeRate = oAccountSource.ExchangeRate
        msCustomerInfo = oAccountSource.CustomerInfo
        mbDefaultAccount = oAccountSource.DefaultAccount
        mbLoaded = oAccountSource.Loaded
        mbPermedForEquities = oAccountSource.PermedForEquities
        mbPermedForFutures = oAccountSource.PermedForFutures
        mbPermedForForex = oAccountSource.PermedForForex
        mbPermedForOptions = oAccountSource.PermedForOptions
        mdMargin = oAccountSource.Margin
        mdMorningBP = oAccountSource.MorningBP
        mdMorningCash = oAccountSource.MorningCash
        mdMorningEquity = oAccountSource.MorningEquity
        mdMorningExcess = oAccountSource.MorningExcess
        mdMorningOvernightBP = oAccountSource.MorningOvernightBP
        mdOpeningBalance = oAccountSource.OpeningBalance
        mfQuantityToday = oAccountSource.QuantityToday
        mdRealizedPL = oAccountSource.RealizedPL
        mdUnrealizedPL = oAccountSource.UnrealizedPL
        mbRequireNotificationConfirmation = oAccountSource.RequireNotificationConfirmation
        mnTaxType = oAccountSource.TaxType
        mnTradesToday = oAccountSource.TradesToday

        ' SetCommissions fills the existing object in place, so anything already holding this
        ' account's commissions reference still sees it after the copy.
        moCommissions.SetCommissions(oAccountSource.Commissions)

        ' Existing transactions are dropped before the source's are appended. A source with no
        ' transactions therefore leaves this account with an empty list.
        matTransactions = New IAccount.TypeAccountTransaction() {}

        If oAccountSource.NumTransactions > 0 Then

            For Each oTransaction In oAccountSource.Transactions
                ' Going through AddTransaction keeps the source order and passes each date through
                ' CDBUtils.CleanDate.
                AddTransaction(oTransaction.dTransDate, oTransaction.nTransType, oTransaction.dAmount, oTransaction.sMemo)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Writes the fields in the order FromBinary reads them back.
    ''' </summary>
    Private Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter) Implements IAccount.ToBinary
        ' Layout: five strings, an Int16 account type, a Boolean default flag, then the
        ' commissions block, 14 doubles, the tail fields, and the transaction list.
        CBinaryUtils.StringToBinary(msAccountName, oWriter)
        CBinaryUtils.StringToBinary(msAccountNumber, oWriter)
        CBinaryUtils.StringToBinary(msBank, oWriter)
        CBinaryUtils.StringToBinary(msBranch, oWriter)
        CBinaryUtils.StringToBinary(msCustomerInfo, oWriter)
        ' CShort narrows the enum to 2 bytes; FromBinary reads it back with ReadInt16.
        oWriter.Write(CShort(mnAccountType))
        oWriter.Write(mbDefaultAccount)

        ' The commissions block sits between the header and the balances. Any change to its size
        ' or order shifts every field read after it.
        moCommissions.ToBinary(oWriter)

        ' Fourteen doubles of 8 bytes each, 112 bytes in total: credit, cash, BP, equity, long and
        ' short positions, excess, realized P/L, margin and the five morning values. FromBinary
        ' reads them in exactly this order.
        oWriter.Write(mdCredit)
        oWriter.Write(mdCurrentCash)
        oWriter.Write(mdCurrentBP)
        oWriter.Write(mdCurrentEquity)
        oWriter.Write(mdLongPositionsValue)
        oWriter.Write(mdShortPositionsValue)
        oWriter.Write(mdCurrentExcess)
        oWriter.Write(mdRealizedPL)
        oWriter.Write(mdMargin)
        oWriter.Write(mdMorningBP)
        oWriter.Write(mdMorningCash)
        oWriter.Write(mdMorningEquity)
        oWriter.Write(mdMorningExcess)
        oWriter.Write(mdMorningOvernightBP)

        ' Tail block: OpeningBalance (8 bytes), QuantityToday (4), TaxType (2), TradesToday (4),
        ' then the Boolean (1), for 19 bytes.
        oWriter.Write(mdOpeningBalance)
        oWriter.Write(mfQuantityToday)
        oWriter.Write(CShort(mnTaxType))
        oWriter.Write(mnTradesToday)

        oWriter.Write(mbRequireNotificationConfirmation)

        ' An Int32 count prefix lets FromBinary size the array first. Each record then takes 18
        ' fixed bytes (8 date, 2 type, 8 amount) plus the memo string, so two records take 4 + 36
        ' bytes plus both memos.
        oWriter.Write(matTransactions.Length)
        For Each oTransaction As IAccount.TypeAccountTransaction In matTransactions
            ' Dates are stored as OLE Automation doubles and FromBinary rebuilds them with
            ' Date.FromOADate.
            oWriter.Write(oTransaction.dTransDate.ToOADate)
            oWriter.Write(CShort(oTransaction.nTransType))
            oWriter.Write(oTransaction.dAmount)
            CBinaryUtils.StringToBinary(oTransaction.sMemo, oWriter)
        Next
    End Sub

    ''' <summary>
    ''' Reads the fields in the exact order ToBinary writes them; any mismatch misaligns every later
    ''' read. Fields outside the binary form, such as permissions, Loaded, ExchangeRate and
    ''' UnrealizedPL, keep whatever values this instance had.
    ''' </summary>
    Private Sub FromBinary(ByVal oReader As System.IO.BinaryReader) Implements IAccount.FromBinary
        Dim nCount As Integer, lPntr As Integer
        Dim oTransactions As IAccount.TypeAccountTransaction

        'Account name
        msAccountName = CBinaryUtils.StringFromBinary(oReader)
        msAccountNumber = CBinaryUtils.StringFromBinary(oReader)
        msBank = CBinaryUtils.StringFromBinary(oReader)
        msBranch = CBinaryUtils.StringFromBinary(oReader)
        msCustomerInfo = CBinaryUtils.StringFromBinary(oReader)
        ' CType to the enum does not check the number against the defined members, so an unknown
        ' value is kept as is.
        mnAccountType = CType(oReader.ReadInt16, IAccount.enuAccountType)
        mbDefaultAccount = oReader.ReadBoolean

        'Commission object
        Call moCommissions.FromBinary(oReader)

        mdCredit = oReader.ReadDouble
        mdCurrentCash = oReader.ReadDouble
        mdCurrentBP = oReader.ReadDouble
        mdCurrentEquity = oReader.ReadDouble
        mdLongPositionsValue = oReader.ReadDouble
        mdShortPositionsValue = oReader.ReadDouble
        ' Not part of the stream; it is derived here from the two values just read. Example: long
        ' 5000 and short -3000 give 5000 + 3000 = 8000.
        mdTotalPositionsValue = Math.Abs(mdLongPositionsValue) + Math.Abs(mdShortPositionsValue)
        mdCurrentExcess = oReader.ReadDouble
        mdRealizedPL = oReader.ReadDouble
        mdMargin = oReader.ReadDouble
        mdMorningBP = oReader.ReadDouble
        mdMorningCash = oReader.ReadDouble
        mdMorningEquity = oReader.ReadDouble
        mdMorningExcess = oReader.ReadDouble
        mdMorningOvernightBP = oReader.ReadDouble

        mdOpeningBalance = oReader.ReadDouble
        mfQuantityToday = oReader.ReadSingle
        mnTaxType = CType(oReader.ReadInt16, IAccount.enuTaxType)
        mnTradesToday = oReader.ReadInt32

        mbRequireNotificationConfirmation = oReader.ReadBoolean

        'Number of transactions 
        nCount = oReader.ReadInt32

        ' With a count of zero or less, the transaction array is reset to an empty one.
        If nCount > 0 Then
            ' The upper bound is nCount - 1, giving exactly nCount slots; a count of 3 gives
            ' indexes 0 to 2.
            ReDim matTransactions(nCount - 1)

            For lPntr = 0 To nCount - 1
                ' A fresh record for each iteration, so no field value carries over from the
                ' previous transaction.
                oTransactions = New IAccount.TypeAccountTransaction
                ' Dates read here are stored without CDBUtils.CleanDate, unlike AddTransaction and
                ' EditTransaction.
                oTransactions.dTransDate = Date.FromOADate(oReader.ReadDouble)
                oTransactions.nTransType = CType(oReader.ReadInt16, IAccount.enuTransactionType)
                oTransactions.dAmount = oReader.ReadDouble
                oTransactions.sMemo = CBinaryUtils.StringFromBinary(oReader)

                matTransactions(lPntr) = oTransactions
            Next lPntr
        Else
            matTransactions = New IAccount.TypeAccountTransaction() {}
        End If
    End Sub

    ''' <summary>
    ''' Appends one record at the end and does not check for duplicates or date order.
    ''' </summary>
    Private Sub AddTransaction(ByVal dTransDate As Date, ByVal nTransType As IAccount.enuTransactionType, ByVal dAmount As Double, ByVal sMemo As String) Implements IAccount.AddTransaction
        Dim oTransaction As IAccount.TypeAccountTransaction

        oTransaction = New IAccount.TypeAccountTransaction
        ' The stored date is whatever CDBUtils.CleanDate returns for dTransDate, so it can differ
        ' from the argument; EditTransaction uses the same call.
        oTransaction.dTransDate = CDBUtils.CleanDate(dTransDate)
        oTransaction.nTransType = nTransType
        oTransaction.dAmount = dAmount
        oTransaction.sMemo = sMemo

        ' ReDim Preserve with the current Length as the new upper bound adds exactly one slot. A
        ' 3-element array (0 to 2) becomes 4 elements, and the new record goes into index 3.
        ReDim Preserve matTransactions(matTransactions.Length)
        matTransactions(matTransactions.Length - 1) = oTransaction
    End Sub

    ''' <summary>
    ''' Replaces all four fields of an existing record in place, keeping its position in the list.
    ''' The index is zero-based, as in DeleteTransaction.
    ''' </summary>
    Public Sub EditTransaction(ByVal nTransactionNumber As Integer, ByVal dTransDate As Date, ByVal nTransType As IAccount.enuTransactionType, ByVal dAmount As Double, ByVal sMemo As String) Implements IAccount.EditTransaction
        Dim sWinErr As String = String.Empty

        Try

            ' Each field of the array element is assigned directly, so the stored record changes
            ' without being taken out and put back.
            matTransactions(nTransactionNumber).dTransDate = CDBUtils.CleanDate(dTransDate)
            matTransactions(nTransactionNumber).nTransType = nTransType
            matTransactions(nTransactionNumber).dAmount = dAmount
            matTransactions(nTransactionNumber).sMemo = sMemo

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sWinErr)
            ' An out-of-range index raises an exception here. It is logged only if the filter
            ' accepts it; otherwise it propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' The index is zero-based, as in Transaction(nIndex).
    ''' </summary>
    Public Sub DeleteTransaction(ByVal nTransactionNumber As Integer) Implements IAccount.DeleteTransaction
        Dim lPntr As Integer

        Dim sWinErr As String = String.Empty

        Try

            ' Moves every later record down one slot, overwriting the deleted one. Deleting index
            ' 1 from [A,B,C,D] gives [A,C,D,D] after the loop; deleting the last index skips the
            ' loop.
            For lPntr = nTransactionNumber + 1 To matTransactions.Length - 1
                matTransactions(lPntr - 1) = matTransactions(lPntr)
            Next lPntr
            ' Dropping the final slot removes the duplicate left by the shift, so [A,C,D,D]
            ' becomes [A,C,D]. A one-element array becomes ReDim Preserve(-1), which leaves it
            ' empty.
            ReDim Preserve matTransactions(matTransactions.Length - 2)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sWinErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinErr, False)
        End Try
    End Sub

    Private Sub ClearTransactions() Implements IAccount.ClearTransactions
        ' Replaces the array rather than clearing it, so an array earlier returned by Transactions
        ' keeps its old contents.
        matTransactions = New IAccount.TypeAccountTransaction() {}
    End Sub

    ''' <summary>
    ''' Like most members here, this property is Private and reachable from outside only through an
    ''' IAccount reference.
    ''' </summary>
    Private Property AccountType() As IAccount.enuAccountType Implements IAccount.AccountType
        Get
            Return mnAccountType
        End Get
        Set(ByVal Value As IAccount.enuAccountType)
            mnAccountType = Value
        End Set
    End Property

    Private Property DefaultAccount() As Boolean Implements IAccount.DefaultAccount
        Get
            Return mbDefaultAccount
        End Get
        Set(ByVal Value As Boolean)
            mbDefaultAccount = Value
        End Set
    End Property

    Private Property Bank() As String Implements IAccount.Bank
        Get
            Return msBank
        End Get
        Set(ByVal Value As String)
            ' Nothing becomes an empty string, so CompareTo can call CompareTo on this value from
            ' another account without hitting Nothing; Branch, CustomerInfo, AccountName and
            ' AccountNumber follow the same rule.
            If Value Is Nothing = False Then
                msBank = Value
            Else
                msBank = ""
            End If
        End Set
    End Property

    Private Property Branch() As String Implements IAccount.Branch
        Get
            Return msBranch
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing = False Then
                msBranch = Value
            Else
                msBranch = ""
            End If
        End Set
    End Property

    Private Property Credit() As Double Implements IAccount.Credit
        Get
            Return mdCredit
        End Get
        Set(ByVal Value As Double)
            mdCredit = Value
        End Set
    End Property

    Public Property OpeningBalance() As Double Implements IAccount.OpeningBalance
        Get
            Dim sWinErr As String = String.Empty

            Try
                ' If the filter accepts an exception, the getter ends with no Return and yields
                ' Double's default of 0.
                Return mdOpeningBalance
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sWinErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinErr, False)
            End Try
        End Get
        Set(ByVal dOpeningBalance As Double)
            mdOpeningBalance = dOpeningBalance
        End Set
    End Property

    Private Property StockBuyingPower() As Double Implements IAccount.StockBuyingPower
        Get
            Return mdStockBuyingPower
        End Get
        Set(ByVal Value As Double)
            mdStockBuyingPower = Value
        End Set
    End Property

    Private Property StockBuyingPowerSOD() As Double Implements IAccount.StockBuyingPowerSOD
        Get
            Return mdStockBuyingPowerSOD
        End Get
        Set(ByVal Value As Double)
            mdStockBuyingPowerSOD = Value
        End Set
    End Property

    Private Property OptionBuyingPower() As Double Implements IAccount.OptionBuyingPower
        Get
            Return mdOptionBuyingPower
        End Get
        Set(ByVal Value As Double)
            mdOptionBuyingPower = Value
        End Set
    End Property

    Private Property OptionBuyingPowerSOD() As Double Implements IAccount.OptionBuyingPowerSOD
        Get
            Return mdOptionBuyingPowerSOD
        End Get
        Set(ByVal Value As Double)
            mdOptionBuyingPowerSOD = Value
        End Set
    End Property

    Private Property DayTradingBuyingPower() As Double Implements IAccount.DayTradingBuyingPower
        Get
            Return mdDayTradingBuyingPower
        End Get
        Set(ByVal Value As Double)
            mdDayTradingBuyingPower = Value
        End Set
    End Property


    Private Property DayTradingBuyingPowerSOD() As Double Implements IAccount.DayTradingBuyingPowerSOD
        Get
            Return mdDayTradingBuyingPowerSOD
        End Get
        Set(ByVal Value As Double)
            mdDayTradingBuyingPowerSOD = Value
        End Set
    End Property

    Private Property CurrentBP() As Double Implements IAccount.CurrentBP
        Get
            Return mdCurrentBP
        End Get
        Set(ByVal Value As Double)
            mdCurrentBP = Value
        End Set
    End Property

    Private Property CurrentCash() As Double Implements IAccount.CurrentCash
        Get
            Return mdCurrentCash
        End Get
        Set(ByVal Value As Double)
            mdCurrentCash = Value
        End Set
    End Property

    Private Property CurrentEquity() As Double Implements IAccount.CurrentEquity
        Get
            Return mdCurrentEquity
        End Get
        Set(ByVal Value As Double)
            mdCurrentEquity = Value
        End Set
    End Property


    Private Property UnsettledFunds() As Double Implements IAccount.UnsettledFunds
        Get
            Return mdUnsettledFunds
        End Get
        Set(ByVal Value As Double)
            mdUnsettledFunds = Value
        End Set
    End Property

    Private Property FundsForWithdrawal() As Double Implements IAccount.FundsForWithdrawal
        Get
            Return mdFundsFOrWithDrawal
        End Get
        Set(ByVal Value As Double)
            mdFundsFOrWithDrawal = Value
        End Set
    End Property

    Private Property LongStocksPositionsValue() As Double Implements IAccount.LongStocksPositionsValue
        Get
            Return mdLongStocksPositionsValue
        End Get
        Set(ByVal Value As Double)
            mdLongStocksPositionsValue = Value
        End Set
    End Property

    Private Property ShortStocksPositionsValue() As Double Implements IAccount.ShortStocksPositionsValue
        Get
            Return mdShortStocksPositionsValue
        End Get
        Set(ByVal Value As Double)
            mdShortStocksPositionsValue = Value
        End Set
    End Property

    Private Property LongOptionsPositionsValue() As Double Implements IAccount.LongOptionsPositionsValue
        Get
            Return mdLongOptionsPositionsValue
        End Get
        Set(ByVal Value As Double)
            mdLongOptionsPositionsValue = Value
        End Set
    End Property

    Private Property ShortOptionsPositionsValue() As Double Implements IAccount.ShortOptionsPositionsValue
        Get
            Return mdShortOptionsPositionsValue
        End Get
        Set(ByVal Value As Double)
            mdShortOptionsPositionsValue = Value
        End Set
    End Property

    Private Property LongPositionsValue() As Double Implements IAccount.LongPositionsValue
        Get
            Return mdLongPositionsValue
        End Get
        Set(ByVal Value As Double)
            mdLongPositionsValue = Value
        End Set
    End Property

    Private Property ShortPositionsValue() As Double Implements IAccount.ShortPositionsValue
        Get
            Return mdShortPositionsValue
        End Get
        Set(ByVal Value As Double)
            mdShortPositionsValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the last value set or recomputed by FromBinary; reading it does not add up the current
    ''' long and short values.
    ''' </summary>
    Private Property TotalPositionsValue() As Double Implements IAccount.TotalPositionsValue
        Get
            Return mdTotalPositionsValue
        End Get
        Set(ByVal Value As Double)
            mdTotalPositionsValue = Value
        End Set
    End Property

    Private Property CurrentExcess() As Double Implements IAccount.CurrentExcess
        Get
            Return mdCurrentExcess
        End Get
        Set(ByVal Value As Double)
            mdCurrentExcess = Value
        End Set
    End Property

    Private Property CustomerInfo() As String Implements IAccount.CustomerInfo
        Get
            Return msCustomerInfo
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing = False Then
                msCustomerInfo = Value
            Else
                msCustomerInfo = ""
            End If
        End Set
    End Property

    Private Property ExchangeRate() As Double Implements IAccount.ExchangeRate
        Get
            Return mdExchangeRate
        End Get
        Set(ByVal Value As Double)
            mdExchangeRate = Value
        End Set
    End Property

    Private Property Loaded() As Boolean Implements IAccount.Loaded
        Get
            Return mbLoaded
        End Get
        Set(ByVal Value As Boolean)
            mbLoaded = Value
        End Set
    End Property

    Private Property RealizedPL() As Double Implements IAccount.RealizedPL
        Get
            Return mdRealizedPL
        End Get
        Set(ByVal Value As Double)
            mdRealizedPL = Value
        End Set
    End Property

    Private Property UnrealizedPL() As Double Implements IAccount.UnrealizedPL
        Get
            Return mdUnrealizedPL
        End Get
        Set(ByVal Value As Double)
            mdUnrealizedPL = Value
        End Set
    End Property

    Private Property RequireNotificationConfirmation() As Boolean Implements IAccount.RequireNotificationConfirmation
        Get
            Return mbRequireNotificationConfirmation
        End Get
        Set(ByVal Value As Boolean)
            mbRequireNotificationConfirmation = Value
        End Set
    End Property

    Public Property TaxType() As IAccount.enuTaxType Implements IAccount.TaxType
        Get
            Dim sWinErr As String = String.Empty

            Try
                ' If the filter accepts an exception, the getter ends with no Return and yields
                ' the enum's zero value.
                Return mnTaxType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sWinErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinErr, False)
            End Try
        End Get
        Set(ByVal nTaxType As IAccount.enuTaxType)
            mnTaxType = nTaxType
        End Set
    End Property

    Private Property Margin() As Double Implements IAccount.Margin
        Get
            Return mdMargin
        End Get
        Set(ByVal Value As Double)
            mdMargin = Value
        End Set
    End Property

    Private Property MarginBalance() As Double Implements IAccount.MarginBalance
        Get
            Return mdMarginBalance
        End Get
        Set(ByVal Value As Double)
            mdMarginBalance = Value
        End Set
    End Property

    Private Property MorningBP() As Double Implements IAccount.MorningBP
        Get
            Return mdMorningBP
        End Get
        Set(ByVal Value As Double)
            mdMorningBP = Value
        End Set
    End Property

    Private Property MorningCash() As Double Implements IAccount.MorningCash
        Get
            Return mdMorningCash
        End Get
        Set(ByVal Value As Double)
            mdMorningCash = Value
        End Set
    End Property

    Private Property MorningEquity() As Double Implements IAccount.MorningEquity
        Get
            Return mdMorningEquity
        End Get
        Set(ByVal Value As Double)
            mdMorningEquity = Value
        End Set
    End Property

    Private Property MorningExcess() As Double Implements IAccount.MorningExcess
        Get
            Return mdMorningExcess
        End Get
        Set(ByVal Value As Double)
            mdMorningExcess = Value
        End Set
    End Property

    Private Property MorningOvernightBP() As Double Implements IAccount.MorningOvernightBP
        Get
            Return mdMorningOvernightBP
        End Get
        Set(ByVal Value As Double)
            mdMorningOvernightBP = Value
        End Set
    End Property

    Private Property AccountName() As String Implements IAccount.AccountName
        Get
            Return msAccountName
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing = False Then
                msAccountName = Value
            Else
                msAccountName = ""
            End If
        End Set
    End Property

    Private Property AccountNumber() As String Implements IAccount.AccountNumber
        Get
            Return msAccountNumber
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing = False Then
                msAccountNumber = Value
            Else
                msAccountNumber = ""
            End If
        End Set
    End Property

    Private Property QuantityToday() As Single Implements IAccount.QuantityToday
        Get
            Return mfQuantityToday
        End Get
        Set(ByVal Value As Single)
            mfQuantityToday = Value
        End Set
    End Property

    Private Property TradesToday() As Integer Implements IAccount.TradesToday
        Get
            Return mnTradesToday
        End Get
        Set(ByVal Value As Integer)
            mnTradesToday = Value
        End Set
    End Property

    Private Property PermedForEquities() As Boolean Implements IAccount.PermedForEquities
        Get
            Return mbPermedForEquities
        End Get
        Set(ByVal Value As Boolean)
            mbPermedForEquities = Value
        End Set
    End Property

    Private Property PermedForFutures() As Boolean Implements IAccount.PermedForFutures
        Get
            Return mbPermedForFutures
        End Get
        Set(ByVal Value As Boolean)
            mbPermedForFutures = Value
        End Set
    End Property

    Private Property PermedForForex() As Boolean Implements IAccount.PermedForForex
        Get
            Return mbPermedForForex
        End Get
        Set(ByVal Value As Boolean)
            mbPermedForForex = Value
        End Set
    End Property

    Public Property PermedForOptions() As Boolean Implements IAccount.PermedForOptions
        Get
            Dim sWinErr As String = String.Empty

            Try
                ' If the filter accepts an exception, the getter ends with no Return and yields
                ' False.
                Return mbPermedForOptions
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sWinErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinErr, False)
            End Try
        End Get
        Set(ByVal bPermedForOptions As Boolean)
            mbPermedForOptions = bPermedForOptions
        End Set
    End Property

    Private Property Commissions() As ICommissions Implements IAccount.Commissions
        Get
            Return moCommissions
        End Get
        Set(ByVal value As ICommissions)
            ' Replaces the stored object. Later SetCommissions calls from CopyProperties, and
            ' FromBinary's reads, act on whatever object is stored here.
            moCommissions = value
        End Set
    End Property


    Private ReadOnly Property NumTransactions() As Integer Implements IAccount.NumTransactions
        Get
            ' Reads Length directly, which works because every path that sets the field leaves an
            ' array, possibly empty.
            Return matTransactions.Length
        End Get
    End Property

    Private ReadOnly Property Transaction(ByVal nIndex As Integer) As IAccount.TypeAccountTransaction Implements IAccount.Transaction
        Get
            ' The index is zero-based and not range-checked here; an index outside 0 to
            ' NumTransactions - 1 raises the array's own exception.
            Return matTransactions(nIndex)
        End Get
    End Property

    Private ReadOnly Property Transactions() As IAccount.TypeAccountTransaction() Implements IAccount.Transactions
        Get
            ' Returns the stored array itself. A caller writing to its elements changes this
            ' account's records, but after AddTransaction, DeleteTransaction or ClearTransactions
            ' the reference no longer tracks the list, since those replace the array.
            Return matTransactions
        End Get
    End Property

    Private Property EquityDates() As Date() Implements IAccount.EquityDates
        Get
            ' Returns the array reference as stored, or Nothing if never set.
            Return madEquityDates
        End Get
        Set(ByVal value As Date())
            madEquityDates = value
        End Set
    End Property

    Private Property EquityValues() As Double() Implements IAccount.EquityValues
        Get
            ' Returned and set as given, with no check that its length matches EquityDates.
            Return madEquityValues
        End Get
        Set(ByVal value As Double())
            madEquityValues = value
        End Set
    End Property

    Private Property StartingBalance() As Double Implements IAccount.StartingBalance
        Get
            ' Stored only; it is not derived from OpeningBalance or the transactions.
            Return mdStartingBalance
        End Get
        Set(ByVal Value As Double)
            mdStartingBalance = Value
        End Set
    End Property

    Private Property EndingBalance() As Double Implements IAccount.EndingBalance
        Get
            Return mdEndingBalance
        End Get
        Set(ByVal Value As Double)
            mdEndingBalance = Value
        End Set
    End Property

    Private Property NetProfit() As Double Implements IAccount.NetProfit
        Get
            ' Stored as set; no member works it out from StartingBalance and EndingBalance.
            Return mdNetProfit
        End Get
        Set(ByVal Value As Double)
            mdNetProfit = Value
        End Set
    End Property

    Private Property PercentReturn() As Single Implements IAccount.PercentReturn
        Get
            ' A Single, like the other percentage and ratio figures; no member here calculates it.
            Return mfPercentReturn
        End Get
        Set(ByVal Value As Single)
            mfPercentReturn = Value
        End Set
    End Property

    Private Property AnnualPercentReturn() As Single Implements IAccount.AnnualPercentReturn
        Get
            Return mfAnnualPercentReturn
        End Get
        Set(ByVal Value As Single)
            mfAnnualPercentReturn = Value
        End Set
    End Property

    Private Property AveragePercentInvested() As Single Implements IAccount.AveragePercentInvested
        Get
            Return mfAveragePercentInvested
        End Get
        Set(ByVal Value As Single)
            mfAveragePercentInvested = Value
        End Set
    End Property

    Private Property MaxDrawdown() As Single Implements IAccount.MaxDrawdown
        Get
            Return mfMaxDrawdown
        End Get
        Set(ByVal Value As Single)
            mfMaxDrawdown = Value
        End Set
    End Property

    Private Property MaxDrawdownPercent() As Single Implements IAccount.MaxDrawdownPercent
        Get
            Return mfMaxDrawdownPercent
        End Get
        Set(ByVal Value As Single)
            mfMaxDrawdownPercent = Value
        End Set
    End Property

    Private Property ReturnvsDrawdown() As Single Implements IAccount.ReturnvsDrawdown
        Get
            Return mfReturnvsDrawdown
        End Get
        Set(ByVal Value As Single)
            mfReturnvsDrawdown = Value
        End Set
    End Property

    Private Property NumberOfTrades() As Integer Implements IAccount.NumberOfTrades
        Get
            ' Separate from TradesToday: this one is never serialized, compared or cloned.
            Return mnNumberOfTrades
        End Get
        Set(ByVal Value As Integer)
            mnNumberOfTrades = Value
        End Set
    End Property

    Private Property HitRate() As Single Implements IAccount.HitRate
        Get
            Return mfHitRate
        End Get
        Set(ByVal Value As Single)
            mfHitRate = Value
        End Set
    End Property

    Private Property ProfitPerTrade() As Single Implements IAccount.ProfitPerTrade
        Get
            ' Stored as set; no member divides NetProfit by NumberOfTrades to obtain it.
            Return mfProfitPerTrade
        End Get
        Set(ByVal Value As Single)
            mfProfitPerTrade = Value
        End Set
    End Property


End Class
