' Runs a paper-trading game session on one fixed game account in the brokerage database.
' StartGameSession wipes that account's orders and positions, resets its cash, buying power,
' equity, margin and commissions, and records the starting capital as a deposit. It then
' reconnects the paper client and clears its fulcrums and the account's trade plans. During play,
' callers read account totals, add cash and open the client's info windows; most of these calls do
' nothing unless the client exists and is connected. ShowEndResults closes the symbol's position,
' scores closed positions and shows a results form, while EndGameSession or Dispose clears the
' account again and disconnects.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports SyvaNo
Imports VelnoMex
Imports VTStrategyRunnerAPI110
Imports dao

Friend Class CGameControl
    Implements IGameControl
    '------------------------------------------------------------------------------------------------------------------------
    'Local copies of global objects
    '------------------------------------------------------------------------------------------------------------------------
    Private moPaperClient As IBrokerClient
    Private moDataManager As IDataManager
    Private moAnalyzeManager As IAnalyzeManager
    Private moOTUtility As IOTUtility
    Private moNotifyManager As CNotificationManager
    ''' <summary>
    ''' DAO database on which fresh order, position and account table objects are opened for each
    ''' call and disposed before the call returns.
    ''' </summary>
    Private moBrokerageDB As Database

    '------------------------------------------------------------------------------------------------------------------------
    'Local variables
    '------------------------------------------------------------------------------------------------------------------------
    Private mdStartBalance As Double
    Private mdBorrowed As Double
    ''' <summary>
    ''' Set only by StartGameSession and the DefaultQuantity property; this class stores the value
    ''' but does not apply it to orders itself.
    ''' </summary>
    Private mfDefaultQuantity As Single
    Private mbAutoTPExecution As Boolean
    ''' <summary>
    ''' Most recent results form, kept so that the next ShowEndResults or Dispose can close it
    ''' before it is replaced or released.
    ''' </summary>
    Private moGameResults As frmGameEnd

    Friend Sub New(ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager, ByVal oPaperClient As IBrokerClient, _
                   ByVal oOTUtility As IOTUtility, ByVal oNotifyManager As CNotificationManager, ByVal oBrokerageDB As Database)

        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moPaperClient = oPaperClient
        moOTUtility = oOTUtility
        moNotifyManager = oNotifyManager
        moBrokerageDB = oBrokerageDB

    End Sub

    ''' <summary>
    ''' EndGameSession must run before the references are cleared, because it returns at once when
    ''' moPaperClient is Nothing and would then leave the game account's orders, positions and plans
    ''' in place.
    ''' </summary>
    Private Sub Dispose() Implements IGameControl.Dispose

        Me.EndGameSession()

        If moGameResults IsNot Nothing Then
            moGameResults.Close()
            moGameResults = Nothing
        End If
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moOTUtility = Nothing
        moNotifyManager = Nothing
        moPaperClient = Nothing
        moBrokerageDB = Nothing

        GC.SuppressFinalize(Me)

    End Sub

    '-------------------------------------------------------------------------------------------
    ' StartGameSession
    '
    ' Clears all orders and positions for the game account.  Resets the account values and 
    ' adds a IAccount.enuTransactionType.MoneyTransfer transaction for the starting capital
    '-------------------------------------------------------------------------------------------
    Private Sub StartGameSession(ByVal dGameDate As Date, ByVal dStartingCapital As Double, ByVal fQuantity As Single, ByVal bAutoTPExecution As Boolean) Implements IGameControl.StartGameSession

        ' The starting balance is kept because ShowEndResults measures gain or loss against it.
        mdStartBalance = dStartingCapital
        mfDefaultQuantity = fQuantity
        mbAutoTPExecution = bAutoTPExecution

        ' The database tables are rewritten while the client is disconnected, and the client is
        ' connected again only after all three table objects are disposed.
        moPaperClient.Disconnect()

        Dim oOrderDatabase As New COrderDatabase(moPaperClient.Name, moBrokerageDB)
        Dim oPositionDatabase As New CPositionDatabase(moPaperClient.Name, moBrokerageDB)
        Dim oAccountDatabase As New CAccountDatabase(moPaperClient.Name, moBrokerageDB)

        Dim oAccounts As IAccountCollection
        Dim oAccount As IAccount
        Dim oCommissions As ICommissions

        oAccounts = New CAccountCollection()

        ' Only rows belonging to the game account are removed; other accounts in the same database
        ' keep their orders and positions.
        oOrderDatabase.RemoveAllByAccount(CAccountDatabase.GameModeAccountName)
        oPositionDatabase.RemoveAllByAccount(CAccountDatabase.GameModeAccountName)

        ' All accounts are loaded first so that the game account can be picked out by name, edited
        ' and written back.
        oAccountDatabase.Load(oAccounts)

        oAccount = oAccounts.Account(CAccountDatabase.GameModeAccountName)
        oAccount.AccountNumber = CAccountDatabase.GameModeAccountName
        oAccount.AccountName = CAccountDatabase.GameModeAccountName
        ' Cash, buying power and equity all start equal; for example, a starting capital of 10000
        ' sets each of the three to 10000.
        oAccount.CurrentCash = mdStartBalance
        oAccount.CurrentBP = oAccount.CurrentCash
        oAccount.CurrentEquity = oAccount.CurrentCash
        oAccount.Margin = 0.01

        ' Every commission rate is zero, so fills in a game session cost nothing and cash moves
        ' only by trade value.
        oCommissions = New CCommissions()
        oCommissions.CommissionStocks = 0.0#
        oCommissions.CommissionTypeStocks = enuCalculationMethod.enuCalculationMethodNet
        oCommissions.CommissionReferenceStocks = enuCommissionReference.enuShareContract
        oCommissions.CommissionFunds = 0.0#
        oCommissions.CommissionTypeFunds = enuCalculationMethod.enuCalculationMethodNet
        oCommissions.CommissionFutures = 0.0#
        oCommissions.CommissionTypeFutures = enuCalculationMethod.enuCalculationMethodNet
        oCommissions.CommissionReferenceFutures = enuCommissionReference.enuShareContract
        oCommissions.CommissionOptionsPerContract = 0.0#
        oCommissions.CommissionOptionsPerTrade = 0.0#

        oAccount.Commissions.SetCommissions(oCommissions)
        ' Old transactions are cleared, leaving the account history with just the single deposit
        ' of the starting capital dated at the game date.
        oAccount.ClearTransactions()
        oAccount.AddTransaction(dGameDate, IAccount.enuTransactionType.enuDeposit, dStartingCapital, "")
        oAccountDatabase.Update(oAccount)

        oOrderDatabase.Dispose()
        oPositionDatabase.Dispose()
        oAccountDatabase.Dispose()
        ' Empty strings and zeros are passed for every connection setting.
        moPaperClient.Connect("", "", "", "", 0, 0, "", "", 0, 0, "", "", String.Empty, String.Empty, False, "")

        ' ClearFulcrums is called without an account, while trade plans are removed only for the
        ' game account.
        moPaperClient.TradePlanManager.FulcrumManager.ClearFulcrums()
        moPaperClient.TradePlanManager.RemovePlansByAccount(CAccountDatabase.GameModeAccountName)

    End Sub

    '-----------------------------------------------------------------------------------------------------------------
    ' EndGameSession()
    '
    ' Clears orders, positions and trade plans for the game account, then disconnects
    '-----------------------------------------------------------------------------------------------------------------
    Private Sub EndGameSession() Implements IGameControl.EndGameSession

        ' Both guards make a second call harmless, so Dispose can follow an explicit
        ' EndGameSession. Cash and transactions are not reset here; only orders, positions and
        ' plans are removed.
        If moPaperClient Is Nothing Then Return

        If moPaperClient.Connected = False Then Return

        Dim oOrderDatabase As New COrderDatabase(moPaperClient.Name, moBrokerageDB)
        Dim oPositionDatabase As New CPositionDatabase(moPaperClient.Name, moBrokerageDB)

        oOrderDatabase.RemoveAllByAccount(CAccountDatabase.GameModeAccountName)
        oPositionDatabase.RemoveAllByAccount(CAccountDatabase.GameModeAccountName)

        moPaperClient.TradePlanManager.RemovePlansByAccount(CAccountDatabase.GameModeAccountName)

        oOrderDatabase.Dispose()
        oPositionDatabase.Dispose()
        moPaperClient.Disconnect()

    End Sub

    ''' <summary>
    ''' Only the in-memory CurrentCash changes: no transaction is recorded, nothing is written to
    ''' the database, and buying power and equity stay as they were. There is no connection check,
    ''' so the client must exist. Example: 5000 deposited onto 10000 gives 15000 cash.
    ''' </summary>
    Private Sub MakeDeposit(ByVal dDeposit As Double) Implements IGameControl.MakeDeposit

        Dim oAccount As IAccount

        oAccount = moPaperClient.AccountCollection.Account(CAccountDatabase.GameModeAccountName)
        oAccount.CurrentCash += dDeposit

    End Sub

    ''' <summary>
    ''' On a missing or disconnected client the method returns before assigning anything, so the
    ''' ByRef arguments keep whatever values the caller passed in.
    ''' </summary>
    Private Sub GetAccountValues(ByRef dCash As Double, ByRef dLongs As Double, ByRef dShorts As Double, ByRef dMargin As Double, ByRef dEquity As Double) Implements IGameControl.GetAccountValues

        Dim oAccount As IAccount
        Dim oPosition As IPosition
        Dim oPositionManager As IPositionManager

        If moPaperClient Is Nothing Then Return

        If moPaperClient.Connected = False Then Return

        oAccount = moPaperClient.AccountCollection.Account(CAccountDatabase.GameModeAccountName)

        dCash = oAccount.CurrentCash
        dEquity = oAccount.CurrentEquity
        dLongs = 0.0#
        dShorts = 0.0#
        dMargin = 0.0#

        For Each oPositionManager In moPaperClient.OpenPositionCollection.Positions
            For Each oPosition In oPositionManager.Positions
                ' A long stock position adds its cost plus realized P/L; for example, 100 shares
                ' at 20 with 50 realized adds 2050.
                If oPosition.CloseableQuantity > 0 Then 'long
                    If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture Then 'realized PL for long futures not currently posted to current cash
                        dLongs += oPosition.RealizedPL
                    Else
                        dLongs += (oPosition.EntryPrice * oPosition.CloseableQuantity + oPosition.RealizedPL)
                    End If
                End If

                If oPosition.CloseableQuantity < 0 Then 'short
                    If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture Then
                        dShorts += oPosition.RealizedPL
                    Else
                        ' For shorts the quantity is negative, so the cost is negative and
                        ' realized P/L is subtracted; for example, -100 at 20 with 50 realized
                        ' adds -2050.
                        dShorts += (oPosition.EntryPrice * oPosition.CloseableQuantity - oPosition.RealizedPL)
                    End If
                End If

                ' Only futures contribute to margin; stock positions add nothing here.
                If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture Then
                    dMargin += oPosition.Margin
                End If
            Next
            ' The chart is refreshed once for each position group, after that group's positions
            ' have been summed.
            moOTUtility.RefreshChart(oPositionManager.Symbol, oPositionManager.Country, oPositionManager.Exchange, oPositionManager.SymbolType)
        Next

    End Sub
    '-----------------------------------------------------------------------------------------------------------------------------------------
    ' ShowEndResults()
    '
    ' Closes the game account's position in the given symbol.
    ' Uses the account balance from the System.Accounts.Account.CurrentCash to set the Gain/Loss on the
    ' System.Form.frmGameEnd form, as stated, in this case, the Cash value includes the realized P/L of all closed
    ' positions and the cash value representing the costs or closed positions can be ignored.
    '
    ' Computes the % win by comparing the realized P/L of all closed positions against 0.0.
    '------------------------------------------------------------------------------------------------------------------------------------------
    Private Sub ShowEndResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IGameControl.ShowEndResults

        Dim dCash As Double
        Dim dGainLoss As Double
        Dim dPercentWin As Single
        Dim nWinning As Integer
        Dim nTotal As Integer
        Dim oAccount As IAccount
        Dim oPosition As IPosition
        Dim oPositionManager As IPositionManager
        Dim oSymbolItem As INSSymbol
        Dim sMessage As String

        If moPaperClient Is Nothing Then Return

        If moPaperClient.Connected = False Then Return

        ' The position is closed using the symbol fields returned by this lookup, not the country,
        ' exchange and type passed in.
        moOTUtility.GetSymbolInfo(sSymbol, "", oSymbolItem)
        sMessage = ""
        ' CloseEntirePosition receives sMessage and may fill it; the text is not used afterwards.
        moPaperClient.CloseEntirePosition(CAccountDatabase.GameModeAccountName, oSymbolItem.Symbol, oSymbolItem.Country, oSymbolItem.Exchange, oSymbolItem.SymbolType, False, sMessage)

        'get current % win
        For Each oPositionManager In moPaperClient.HistPositionCollection.Positions
            For Each oPosition In oPositionManager.Positions
                nTotal += 1
                ' Realized P/L is compared against zero with a tolerance of 0.00001, and any
                ' result of zero or more counts the closed position as winning, so break-even
                ' trades are included.
                If (CompareDoubles(oPosition.RealizedPL, 0.0#, 0.00001) >= 0) Then
                    nWinning += 1
                End If
            Next
        Next

        ' Example: 3 winning positions out of 4 closed gives 75. When there are no closed
        ' positions, the percentage stays at 0 and no division takes place.
        If nTotal > 0 Then
            dPercentWin = CSng(nWinning / nTotal * 100.0#)
        End If

        oAccount = moPaperClient.AccountCollection.Account(CAccountDatabase.GameModeAccountName)
        dCash = oAccount.CurrentCash
        ' Cash already includes realized P/L, so the difference from the start balance is the
        ' result; for example, 10750 cash against a 10000 start gives 750.
        dGainLoss = dCash - mdStartBalance

        ' Any earlier results form is closed first, so only one form is held at a time.
        If moGameResults IsNot Nothing Then
            moGameResults.Close()
            moGameResults = Nothing
        End If

        moGameResults = New frmGameEnd()
        moGameResults.ShowResults(sSymbol, mdStartBalance, dCash, dGainLoss, dPercentWin)

    End Sub

    ''' <summary>
    ''' Like the other Show methods below, this does nothing when the client is missing or
    ''' disconnected.
    ''' </summary>
    Private Sub ShowAccountInfo() Implements IGameControl.ShowAccountInfo
        If moPaperClient Is Nothing Then Return
        If moPaperClient.Connected = False Then Return
        moPaperClient.ShowAccountInfo()
    End Sub

    Private Sub ShowPositionInfo() Implements IGameControl.ShowPositionInfo
        If moPaperClient Is Nothing Then Return
        If moPaperClient.Connected = False Then Return
        moPaperClient.ShowPositionInfo()
    End Sub

    Private Sub ShowOrderInfo() Implements IGameControl.ShowOrderInfo
        If moPaperClient Is Nothing Then Return
        If moPaperClient.Connected = False Then Return
        moPaperClient.ShowOrderInfo()
    End Sub

    '---------------------------------------------------------------------------------------------------------------------------------
    'Client
    '
    'Returns the current IBrokerClient object
    '-----------------------------------------------------------------------------------------------------------------------------------
    Private ReadOnly Property Client() As IBrokerClient Implements IGameControl.Client
        Get
            ' The reference is returned without checking the connection, and it is Nothing after
            ' Dispose.
            Return moPaperClient
        End Get
    End Property

    Private Sub ShowNotifications() Implements IGameControl.ShowNotifications
        If moPaperClient Is Nothing Then Return
        If moPaperClient.Connected = False Then Return
        moPaperClient.ShowNotifications()
    End Sub

    ''' <summary>
    ''' StartGameSession overwrites this value on each new session.
    ''' </summary>
    Private Property AutoTPExecution() As Boolean Implements ZenveLor.IGameControl.AutoTPExecution
        Get
            Return mbAutoTPExecution
        End Get
        Set(ByVal value As Boolean)
            mbAutoTPExecution = value
        End Set
    End Property

    Private Property DefaultQuantity() As Single Implements ZenveLor.IGameControl.DefaultQuantity
        Get
            Return mfDefaultQuantity
        End Get
        Set(ByVal Value As Single)
            mfDefaultQuantity = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the shared account name that every method here uses to find the game account.
    ''' </summary>
    Private ReadOnly Property GameModeAccountName() As String Implements ZenveLor.IGameControl.GameModeAccountName
        Get
            Return CAccountDatabase.GameModeAccountName
        End Get
    End Property

End Class
