''' <summary>
''' Turns the broker client's accounts, positions, orders and transactions into DataSets and hands
''' them to a VTReportingEngine110.CBrokerage object, or flattens them into a date-sorted
''' CEquityOrder array for simulation. Each Generate method follows the same path: create a
''' CBrokerage for the client's name, let it fill a new DataSet with its schema, add rows to the
''' named table, ask it for a summary only when at least one row was added, dispose it, and return
''' whether rows existed. GetSimulationOrders calls AddTransactions three times with a shared
''' counter, array and date range, then sorts the result. All methods read the single client
''' reference set in the constructor, so none can be used after Dispose has cleared it.
''' </summary>
Friend Class CReporting
    Implements IDisposable

#Region "Module-level Variable Declarations"

    ''' <summary>
    ''' Source of every account, position and order read here; set once in the constructor and set
    ''' to Nothing by Dispose.
    ''' </summary>
    Private moClient As ZenveLor.IBrokerClient

#End Region

#Region "Constructor"

    Friend Sub New(ByVal oClient As ZenveLor.IBrokerClient)

        ' The client is not checked here, so a Nothing client only fails later, when a report
        ' method reads moClient.Name or a collection.
        moClient = oClient

    End Sub

#End Region

#Region "Publig Methods"

    ''' <summary>
    ''' Only the client reference is released; each CBrokerage is created and disposed inside the
    ''' method that uses it, so nothing else is held between calls.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        moClient = Nothing

        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Returns the number of orders written to aoOrders, starting at index 0, or 0 when none of the
    ''' three sources reports data.
    ''' </summary>
    Friend Function GetSimulationOrders(ByVal sAccountName As String, ByRef aoOrders() As ZenveLor.CEquityOrder) As Integer

        Dim nItem As Integer
        Dim nVal As Integer
        Dim nIndex As Integer

        Dim nCount As Integer
        ' The range starts inverted (minimum at today, maximum at 1970) so the first real date
        ' seen replaces both bounds.
        Dim dMinDate As Date = Today
        Dim dMaxDate As Date = #1/1/1970#

        ' Or, not OrElse, makes all three calls run: open positions, then historical positions,
        ' then account cash transactions. Each call appends at the shared nCount, and the result
        ' is True if any of them returned True.
        If AddTransactions(sAccountName, False, False, nCount, aoOrders, dMinDate, dMaxDate) Or _
            AddTransactions(sAccountName, True, False, nCount, aoOrders, dMinDate, dMaxDate) Or _
            AddTransactions(sAccountName, True, True, nCount, aoOrders, dMinDate, dMaxDate) Then

            Dim oSwap As ZenveLor.CEquityOrder
            ' Exchange sort into ascending dDate order: each slot is compared with every later
            ' slot and swapped when it is later. For example, dates 3,1,2 become 1,3,2 in the
            ' first pass and 1,2,3 in the second. Cost is quadratic, and orders with equal dates
            ' may change their relative order.
            For nItem = 0 To nCount - 1
                For nIndex = 0 To nCount - 1
                    If nIndex > nItem AndAlso _
                        aoOrders(nItem).dDate > aoOrders(nIndex).dDate Then
                        'swap
                        oSwap = aoOrders(nIndex)
                        aoOrders(nIndex) = aoOrders(nItem)
                        aoOrders(nItem) = oSwap
                    End If
                Next nIndex
            Next nItem

            Return nCount
        Else
            ' nVal is never assigned, so this path returns 0.
            Return nVal

        End If

    End Function
    ''' <summary>
    ''' Writes one row per account in the client's account collection. When there are no accounts,
    ''' no summary is produced and the method returns False.
    ''' </summary>
    Friend Function GenerateAccountReport(ByVal bPrint As Boolean) As Boolean

        Dim oDataSet As DataSet
        Dim oTable As DataTable
        Dim oRow As DataRow
        Dim oAccount As ZenveLor.IAccount

        Dim oReporting As New VTReportingEngine110.CBrokerage(moClient.Name)

        oDataSet = New DataSet
        ' The engine creates the "Accounts" table. The column names used below must match its
        ' schema, because the DataRow indexer throws ArgumentException for an unknown column.
        oReporting.GetAccountDataSchema(oDataSet)
        oTable = oDataSet.Tables("Accounts")

        Dim aoAccounts As List(Of ZenveLor.IAccount) = moClient.AccountCollection.Accounts

        For Each oAccount In aoAccounts
            oRow = oTable.NewRow()

            oRow("AccountName") = oAccount.AccountName
            oRow("AccountNumber") = oAccount.AccountNumber
            ' Margin is multiplied by 100 before storage, so 0.5 is stored as 50.
            oRow("Margin") = oAccount.Margin * 100
            oRow("Cash") = oAccount.CurrentCash
            oRow("Equity") = oAccount.CurrentEquity
            oRow("BuyingPower") = oAccount.CurrentBP
            oRow("RealizedPL") = oAccount.RealizedPL

            oTable.Rows.Add(oRow)

        Next oAccount

        Dim bVal As Boolean = oTable.Rows.Count > 0
        If bVal Then oReporting.GenerateAccountSummary(oDataSet, bPrint)

        oReporting.Dispose()
        Return bVal

    End Function
    ''' <summary>
    ''' Builds the open-position table for one account from every position manager the open
    ''' collection returns for that name.
    ''' </summary>
    Friend Function GenerateOpenPositionsReport(ByVal sAccountName As String, ByVal bPrint As Boolean) As Boolean

        Dim oDataSet As DataSet
        Dim oTable As DataTable
        Dim oRow As DataRow
        Dim oPosition As ZenveLor.IPosition

        Dim oReporting As New VTReportingEngine110.CBrokerage(moClient.Name)

        oDataSet = New DataSet
        oReporting.GetPositionDataSchema(oDataSet)
        oTable = oDataSet.Tables("Positions")

        Dim aoPositionManagers As List(Of ZenveLor.IPositionManager) = moClient.OpenPositionCollection.PositionsByAccount(sAccountName)

        'positions
        For Each oPositionManager As ZenveLor.IPositionManager In aoPositionManagers
            For Each oPosition In oPositionManager.Positions
                ' Positions with an EntryPrice of zero or less are left out of the report.
                If oPosition.EntryPrice > 0 Then
                    oRow = oTable.NewRow()

                    oRow("AccountName") = oPosition.AccountName
                    oRow("AccountNumber") = oPosition.AccountName
                    oRow("Symbol") = oPosition.Symbol
                    oRow("Country") = oPosition.Country
                    oRow("Exchange") = oPosition.Exchange
                    oRow("SymbolType") = oPosition.SymbolType
                    oRow("EntryDate") = oPosition.EntryDate
                    oRow("ExitDate") = oPosition.ExitDate
                    oRow("EntryPrice") = oPosition.EntryPrice
                    ' For open positions the ExitPrice column receives the last price.
                    oRow("ExitPrice") = oPosition.LastPrice
                    oRow("Quantity") = oPosition.CloseableQuantity
                    ' PL is the gross figure with commission added back, and Net PL is CurrentPL
                    ' itself. With CurrentPL 90 and commission 10, PL is 100 and Net PL is 90.
                    oRow("PL") = oPosition.CurrentPL + oPosition.CurrentCommission
                    oRow("Commission") = oPosition.CurrentCommission
                    oRow("Net PL") = oPosition.CurrentPL
                    ' A positive closeable quantity is labelled Buy; zero or negative is labelled
                    ' Sell.
                    oRow("Buy/Sell") = CStr(IIf(oPosition.CloseableQuantity > 0, "Buy", "Sell"))
                    oRow("Memo") = oPosition.Memo

                    oTable.Rows.Add(oRow)

                End If
            Next oPosition
        Next oPositionManager

        Dim bVal As Boolean = oTable.Rows.Count > 0
        If bVal Then oReporting.GenerateOpenPositionSummary(oDataSet, sAccountName, bPrint)

        oReporting.Dispose()
        Return bVal

    End Function
    ''' <summary>
    ''' Same row layout as the open report, but it reads the historical collection and uses realized
    ''' figures and the actual exit price.
    ''' </summary>
    Friend Function GenerateClosedPositionsReport(ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal bPrint As Boolean) As Boolean

        Dim oDataSet As DataSet
        Dim oTable As DataTable
        Dim oRow As DataRow
        Dim oPosition As ZenveLor.IPosition

        Dim oReporting As New VTReportingEngine110.CBrokerage(moClient.Name)

        oDataSet = New DataSet
        oReporting.GetPositionDataSchema(oDataSet)
        oTable = oDataSet.Tables("Positions")

        Dim aoPositionManagers As List(Of ZenveLor.IPositionManager) = moClient.HistPositionCollection.PositionsByAccount(sAccountName)

        'positions
        For Each oPositionManager As ZenveLor.IPositionManager In aoPositionManagers
            For Each oPosition In oPositionManager.Positions

                ' The filter is on entry date only, inclusive at both ends. Because Date
                ' comparison includes the time, a position entered after the time of day held in
                ' dEndDate is excluded even on that same day.
                If oPosition.EntryDate >= dBeginDate And _
                    oPosition.EntryDate <= dEndDate Then


                    oRow = oTable.NewRow()

                    oRow("AccountName") = oPosition.AccountName
                    oRow("AccountNumber") = oPosition.AccountName
                    oRow("Symbol") = oPosition.Symbol
                    oRow("Country") = oPosition.Country
                    oRow("Exchange") = oPosition.Exchange
                    oRow("SymbolType") = oPosition.SymbolType
                    oRow("EntryDate") = oPosition.EntryDate
                    oRow("ExitDate") = oPosition.ExitDate
                    oRow("EntryPrice") = oPosition.EntryPrice
                    oRow("ExitPrice") = oPosition.ExitPrice
                    oRow("Quantity") = oPosition.CloseableQuantity
                    ' As in the open report, PL is RealizedPL plus commission and Net PL is
                    ' RealizedPL.
                    oRow("PL") = oPosition.RealizedPL + oPosition.CurrentCommission
                    oRow("Commission") = oPosition.CurrentCommission
                    oRow("Net PL") = oPosition.RealizedPL
                    oRow("Buy/Sell") = CStr(IIf(oPosition.CloseableQuantity > 0, "Buy", "Sell"))
                    oRow("Memo") = oPosition.Memo

                    oTable.Rows.Add(oRow)

                End If
            Next oPosition
        Next oPositionManager

        Dim bVal As Boolean = oTable.Rows.Count > 0
        If bVal Then oReporting.GenerateClosedPositionSummary(oDataSet, sAccountName, dBeginDate, dEndDate, bPrint)

        oReporting.Dispose()
        Return bVal

    End Function
    ''' <summary>
    ''' Lists every open order for the account with no date or status filter.
    ''' </summary>
    Friend Function GenerateOpenOrdersReport(ByVal sAccountName As String, ByVal bPrint As Boolean) As Boolean

        Dim oDataSet As DataSet
        Dim oTable As DataTable
        Dim oRow As DataRow
        Dim oOrder As ZenveLor.IOrder

        Dim oReporting As New VTReportingEngine110.CBrokerage(moClient.Name)

        oDataSet = New DataSet
        oReporting.GetOrderDataSchema(oDataSet)
        oTable = oDataSet.Tables("Orders")

        Dim aoOrders As List(Of ZenveLor.IOrder) = moClient.OpenOrderCollection.OrdersByAccount(sAccountName)

        For Each oOrder In aoOrders
            oRow = oTable.NewRow()

            oRow("AccountName") = oOrder.AccountName
            oRow("AccountNumber") = oOrder.AccountName
            oRow("OrderNumber") = oOrder.OrderNumber
            oRow("Symbol") = oOrder.Symbol
            oRow("Country") = oOrder.Country
            oRow("Exchange") = oOrder.Exchange
            oRow("SymbolType") = oOrder.SymbolType
            oRow("Date") = oOrder.OrderDate
            ' Action, type and event values are stored as text from VelnoMex.COrderUtils, not as
            ' their numeric values.
            oRow("OrderAction") = VelnoMex.COrderUtils.OrderActionToString(oOrder.OrderAction)
            oRow("OrderType") = VelnoMex.COrderUtils.OrderTypeToString(oOrder.OrderType)
            oRow("Quantity") = oOrder.Quantity
            oRow("Price") = oOrder.ExecutionPrice
            oRow("StopPrice") = oOrder.StopPrice
            oRow("OrderEvent") = VelnoMex.COrderUtils.OrderEventToString(oOrder.OrderEvent)

            oTable.Rows.Add(oRow)
        Next oOrder

        Dim bVal As Boolean = oTable.Rows.Count > 0
        If bVal Then oReporting.GenerateOpenOrdersSummary(oDataSet, sAccountName, bPrint)

        oReporting.Dispose()
        Return bVal

    End Function
    ''' <summary>
    ''' Selects closed positions entered within the date range and splits them by holding period:
    ''' bShortTerm keeps those held 365 days or less, otherwise only those held longer are kept.
    ''' </summary>
    Friend Function GenerateScheduleDReport(ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal bShortTerm As Boolean, ByVal bPrint As Boolean) As Boolean

        Dim oDataSet As DataSet
        Dim oTable As DataTable
        Dim oRow As DataRow
        Dim oPosition As ZenveLor.IPosition

        Dim oReporting As New VTReportingEngine110.CBrokerage(moClient.Name)

        oDataSet = New DataSet
        oReporting.GetPositionDataSchema(oDataSet)
        oTable = oDataSet.Tables("Positions")

        Dim aoPositionManagers As List(Of ZenveLor.IPositionManager) = moClient.HistPositionCollection.PositionsByAccount(sAccountName)

        'positions
        For Each oPositionManager As ZenveLor.IPositionManager In aoPositionManagers
            For Each oPosition In oPositionManager.Positions

                ' DateDiff counts whole days from entry to exit. A position entered Jan 1 and
                ' exited Jan 1 of the next year, with no Feb 29 in between, gives 365 and counts
                ' as short term. One day later it gives 366 and counts as long term.
                If oPosition.EntryDate >= dBeginDate And _
                    oPosition.EntryDate <= dEndDate AndAlso _
                    ((bShortTerm And DateDiff(DateInterval.Day, oPosition.EntryDate, oPosition.ExitDate) <= 365) Or _
                    (Not bShortTerm And DateDiff(DateInterval.Day, oPosition.EntryDate, oPosition.ExitDate) > 365)) Then

                    ' Only identity, date, price and Net PL columns are set. The other schema
                    ' columns keep the defaults that NewRow gives them.
                    oRow = oTable.NewRow()

                    oRow("AccountNumber") = oPosition.AccountName
                    oRow("AccountName") = oPosition.AccountName
                    oRow("Symbol") = oPosition.Symbol
                    oRow("Country") = oPosition.Country
                    oRow("Exchange") = oPosition.Exchange
                    oRow("SymbolType") = oPosition.SymbolType
                    oRow("EntryDate") = oPosition.EntryDate
                    oRow("ExitDate") = oPosition.ExitDate
                    oRow("EntryPrice") = oPosition.EntryPrice
                    oRow("ExitPrice") = oPosition.ExitPrice
                    oRow("Net PL") = oPosition.RealizedPL

                    oTable.Rows.Add(oRow)

                End If
            Next oPosition
        Next oPositionManager

        ' The title passed to the engine depends only on which holding-period half was requested,
        ' not on the rows found.
        Dim sTitle As String = IIf(bShortTerm, "Short Term Positions", "Long Term Positions")

        Dim bVal As Boolean = oTable.Rows.Count > 0
        If bVal Then oReporting.GenerateScheduleD(oDataSet, sAccountName, dBeginDate, dEndDate, sTitle, bPrint)

        oReporting.Dispose()
        Return bVal

    End Function
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Appends one CEquityOrder per transaction to aoOrders at index nCount and advances nCount,
    ''' widening dMinDate and dMaxDate as it goes. bCash chooses the account's cash transactions;
    ''' otherwise bHistorical chooses historical or open positions. If it reaches the end without a
    ''' Return, it returns False.
    ''' </summary>
    Private Function AddTransactions(ByVal sAccountName As String, _
                                    ByVal bHistorical As Boolean, _
                                    ByVal bCash As Boolean, _
                                    ByRef nCount As Integer, _
                                    ByRef aoOrders() As ZenveLor.CEquityOrder, _
                                    ByRef dMinDate As Date, _
                                    ByRef dMaxDate As Date) As Boolean

        Dim nIndex As Integer
        Dim nSwap As Integer
        Dim aoTransArray() As ZenveLor.IAccount.TypeAccountTransaction = Nothing
        Dim dBaseCurrentQuantity As Single

        Dim aoManagers As List(Of ZenveLor.IPositionManager)
        If bCash Then
            aoTransArray = moClient.AccountCollection.Account(sAccountName).Transactions
        ElseIf bHistorical Then
            aoManagers = moClient.HistPositionCollection.PositionsByAccount(sAccountName)
        Else
            aoManagers = moClient.OpenPositionCollection.PositionsByAccount(sAccountName)
        End If

        If bCash Then
            ' Cash data counts only when there are at least two transactions. The first
            ' transaction, at nIndex 0, is never added.
            If aoTransArray.Length > 1 Then

                nIndex = 0
                For Each oTransaction As ZenveLor.IAccount.TypeAccountTransaction In aoTransArray

                    If nIndex > 0 Then

                        'add to the array
                        ReDim Preserve aoOrders(nCount)

                        'add the order
                        aoOrders(nCount) = New ZenveLor.CEquityOrder

                        aoOrders(nCount).sSymbol = ""
                        aoOrders(nCount).sCountry = ""
                        aoOrders(nCount).sExchange = ""
                        ' Cash entries carry no symbol, a margin of 1 and zero prices, so only
                        ' fInvestment and the date hold meaning.
                        aoOrders(nCount).nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeInvalid
                        aoOrders(nCount).dPriceFactor = 0
                        aoOrders(nCount).dMargin = 1
                        aoOrders(nCount).bLong = True
                        aoOrders(nCount).bNewPosition = nIndex = 0
                        aoOrders(nCount).bCash = True
                        aoOrders(nCount).fCurrentPrice = 0
                        aoOrders(nCount).fCommissions = 0
                        aoOrders(nCount).dDate = oTransaction.dTransDate

                        ' Deposits add their amount and withdrawals and fees subtract it. Any
                        ' other transaction type leaves fInvestment unset.
                        Select Case oTransaction.nTransType
                            Case ZenveLor.IAccount.enuTransactionType.enuDeposit : aoOrders(nCount).fInvestment = oTransaction.dAmount
                            Case ZenveLor.IAccount.enuTransactionType.enuWithdrawal, _
                                ZenveLor.IAccount.enuTransactionType.enuFee : aoOrders(nCount).fInvestment = oTransaction.dAmount * -1
                        End Select

                        If oTransaction.dTransDate < dMinDate Then
                            dMinDate = oTransaction.dTransDate
                        End If
                        If oTransaction.dTransDate > dMaxDate Then
                            dMaxDate = oTransaction.dTransDate
                        End If

                        'increment the counter
                        nCount += 1

                    End If

                    nIndex += 1
                Next oTransaction

                Return True

            End If

        Else
            ' True is returned whenever at least one manager exists, even if its positions hold no
            ' transactions and nothing is appended.
            If aoManagers.Count > 0 Then

                'add the transactions
                For Each oManager As ZenveLor.IPositionManager In aoManagers
                    For Each oPosition As ZenveLor.IPosition In oManager.Positions

                        ' The range widens with each position's entry and exit dates before its
                        ' transactions are considered, so a position with no transactions still
                        ' affects it.
                        If oPosition.EntryDate < dMinDate Then dMinDate = oPosition.EntryDate
                        If oPosition.ExitDate > dMaxDate Then dMaxDate = oPosition.ExitDate

                        ' nIndex restarts for each position and rises together with nSwap, so both
                        ' hold the index of the current transaction within the position.
                        nIndex = 0
                        For nSwap = 0 To oPosition.NumTransactions - 1

                            Dim oTransaction As ZenveLor.IPosition.TypePositionTransaction = oPosition.Transactions(nSwap)

                            'get the base current quantity
                            If nSwap = 0 Then dBaseCurrentQuantity = System.Math.Abs(oTransaction.fQuantity)

                            'add to the array
                            ReDim Preserve aoOrders(nCount)

                            'add the order
                            aoOrders(nCount) = New ZenveLor.CEquityOrder

                            aoOrders(nCount).sSymbol = oPosition.Symbol
                            aoOrders(nCount).sCountry = oPosition.Country
                            aoOrders(nCount).sExchange = oPosition.Exchange
                            aoOrders(nCount).nSymbolType = oPosition.SymbolType
                            aoOrders(nCount).dPriceFactor = oPosition.PriceFactor
                            aoOrders(nCount).dMargin = oPosition.Margin
                            aoOrders(nCount).bLong = oTransaction.fQuantity > 0
                            aoOrders(nCount).nADV = oPosition.Advisor
                            aoOrders(nCount).bNewPosition = nIndex = 0
                            ' For historical positions, only the position's last transaction is
                            ' marked as the exit. For open positions, bExit is left unset.
                            If bHistorical Then aoOrders(nCount).bExit = nIndex = oPosition.NumTransactions - 1
                            aoOrders(nCount).fQuantity = oTransaction.fQuantity / dBaseCurrentQuantity
                            ' Each transaction after the first records the price of the
                            ' transaction before it.
                            If nIndex > 0 Then aoOrders(nCount).fPreviousPrice = oPosition.Transactions(nIndex - 1).dPrice
                            aoOrders(nCount).fCurrentPrice = oTransaction.dPrice
                            aoOrders(nCount).fCommissions = oTransaction.dCommission
                            aoOrders(nCount).dDate = oTransaction.dTransDate
                            aoOrders(nCount).fInvestment = oTransaction.dAmount

                            If oTransaction.dTransDate < dMinDate Then
                                dMinDate = oTransaction.dTransDate
                            End If
                            If oTransaction.dTransDate > dMaxDate Then
                                dMaxDate = oTransaction.dTransDate
                            End If

                            nCount += 1
                            nIndex += 1
                        Next nSwap
                    Next oPosition
                Next oManager

                Return True

            End If

        End If

    End Function
    ''' <summary>
    ''' Combines the account's cash transactions with the transactions of its open and historical
    ''' positions, all filtered by the same inclusive date range. Rows are added in that order and
    ''' are not sorted here.
    ''' </summary>
    Friend Function GenerateTransactionReport(ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal bPrint As Boolean) As Boolean

        Dim oDataSet As DataSet
        Dim oTable As DataTable

        Dim oReporting As New VTReportingEngine110.CBrokerage(moClient.Name)

        oDataSet = New DataSet
        oReporting.GetTransactionDataSchema(oDataSet)
        oTable = oDataSet.Tables("Transactions")

        ' The account found here supplies the cash transactions and the name passed to the
        ' summary, not the sAccountName argument.
        Dim oAccount As ZenveLor.IAccount = moClient.AccountCollection.Account(sAccountName)

        Dim oPosition As ZenveLor.IPosition
        Dim oPositionManager As ZenveLor.IPositionManager

        Dim aoOpenPositionManagers As List(Of ZenveLor.IPositionManager) = moClient.OpenPositionCollection.PositionsByAccount(sAccountName)
        Dim aoHistoricPositionManagers As List(Of ZenveLor.IPositionManager) = moClient.HistPositionCollection.PositionsByAccount(sAccountName)

        'account transactions
        For Each oTransaction As ZenveLor.IAccount.TypeAccountTransaction In oAccount.Transactions
            If oTransaction.dTransDate >= dBeginDate And _
                oTransaction.dTransDate <= dEndDate Then
                ' The overload is chosen by the transaction's type: account transactions use the
                ' number-and-name version, and position transactions use the position version.
                AddTransaction(oTable, oAccount.AccountNumber, oAccount.AccountName, oTransaction)
            End If
        Next oTransaction

        'position transactions
        For Each oPositionManager In aoOpenPositionManagers
            For Each oPosition In oPositionManager.Positions
                For Each oTransaction As ZenveLor.IPosition.TypePositionTransaction In oPosition.Transactions
                    If oTransaction.dTransDate >= dBeginDate And _
                        oTransaction.dTransDate <= dEndDate Then
                        AddTransaction(oTable, oPosition, oTransaction)
                    End If
                Next oTransaction
            Next oPosition
        Next oPositionManager
        For Each oPositionManager In aoHistoricPositionManagers
            For Each oPosition In oPositionManager.Positions
                For Each oTransaction As ZenveLor.IPosition.TypePositionTransaction In oPosition.Transactions
                    If oTransaction.dTransDate >= dBeginDate And _
                        oTransaction.dTransDate <= dEndDate Then
                        AddTransaction(oTable, oPosition, oTransaction)
                    End If
                Next oTransaction
            Next oPosition
        Next oPositionManager

        Dim bVal As Boolean = oTable.Rows.Count > 0
        If bVal Then oReporting.GenerateTransactionSummary(oDataSet, oAccount.AccountName, dBeginDate, dEndDate, bPrint)

        oReporting.Dispose()
        Return bVal

    End Function
    ''' <summary>
    ''' Cash rows have no instrument, so the symbol and order fields hold the TL result for "-", and
    ''' quantity is 0. The type text comes from SyvaNo.CAccountUtils.
    ''' </summary>
    Private Sub AddTransaction(ByVal dtTransactions As DataTable, _
                                ByVal sAccountNumber As String, _
                                ByVal sAccountName As String, _
                                ByVal tTransaction As ZenveLor.IAccount.TypeAccountTransaction)
        Dim oRow As DataRow

        oRow = dtTransactions.NewRow()

        oRow("AccountNumber") = sAccountNumber
        oRow("AccountName") = sAccountName
        oRow("Symbol") = ZenveLor.modLocalize.TL("-")
        oRow("OrderAction") = ZenveLor.modLocalize.TL("-")
        oRow("OrderType") = ZenveLor.modLocalize.TL("-")
        oRow("Quantity") = 0
        oRow("TransactionDate") = tTransaction.dTransDate
        oRow("TransactionType") = SyvaNo.CAccountUtils.TransactionTypeToString(tTransaction.nTransType)
        oRow("TransactionAmount") = tTransaction.dAmount
        oRow("Memo") = tTransaction.sMemo

        dtTransactions.Rows.Add(oRow)

    End Sub
    ''' <summary>
    ''' Position rows share a fixed TransactionType label, keep the transaction's signed quantity,
    ''' and take the memo from the position rather than from the transaction.
    ''' </summary>
    Private Sub AddTransaction(ByVal dtTransactions As DataTable, _
                                ByVal oPosition As ZenveLor.IPosition, _
                                ByVal tTransaction As ZenveLor.IPosition.TypePositionTransaction)
        Dim oRow As DataRow

        oRow = dtTransactions.NewRow()

        oRow("AccountName") = oPosition.AccountName
        oRow("AccountNumber") = oPosition.AccountName
        oRow("Symbol") = oPosition.Symbol
        oRow("Country") = oPosition.Country
        oRow("Exchange") = oPosition.Exchange
        oRow("SymbolType") = oPosition.SymbolType
        oRow("TransactionDate") = tTransaction.dTransDate
        oRow("TransactionType") = ZenveLor.modLocalize.TL("Position Action")
        oRow("OrderAction") = VelnoMex.COrderUtils.OrderActionToString(tTransaction.nOrderAction)
        oRow("OrderType") = VelnoMex.COrderUtils.OrderTypeToString(tTransaction.nOrderType)
        oRow("Quantity") = tTransaction.fQuantity
        oRow("TransactionAmount") = tTransaction.dAmount
        oRow("Memo") = oPosition.Memo

        dtTransactions.Rows.Add(oRow)

    End Sub

#End Region

End Class
