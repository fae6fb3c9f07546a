' Upgrades the binary blobs stored for accounts, orders and positions in a DAO database to the
' 2006 PR4A layout. Each step selects the rows of one brokerage and decodes the blob column with a
' BinaryReader into account, order or position objects. It then re-encodes each object into a
' MemoryStream and writes it back into the same row through a dynaset Edit and Update. Every
' decoder must read fields in exactly the order they were written, because each read advances the
' one shared reader. UpdateTo2006PR4A drives the run: accounts first, then orders and positions
' for three paper brokerages, then the version number. The 3G region does the same round trip for
' positions, reading accounts in an older layout that starts with two assembly strings.
Option Strict Off
Option Explicit On

Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports DAO
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110.modVBA
Imports SyvaNo

Partial Module modDBUpdates


#Region "3G Support"

    '
    ' UpdatePositions3G
    '
    Private Sub UpdatePositions3G(oDatabase As DAO.Database, sBroker As String, bHistorical As Boolean)
        ' Rewrites every position row of one brokerage in either the open or the historical
        ' positions table. Accounts are loaded first so each row can be tied to its account. Each
        ' row's PositionData blob is then decoded with PositionFromBinary3G and re-encoded in
        ' place with PositionToBinary3G.
        Dim colAccounts As IAccountCollection, oAccount As ZenveLor.IAccount, oReader As BinaryReader
        Dim oMemStream As MemoryStream, oWriter As BinaryWriter
        Dim oPosition As IPosition
        Dim oRS As DAO.Recordset, sSQL As String
        Dim sTable As String, sSymbol As String
        Dim sCountry As String, sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        '
        If bHistorical = True Then
            ' bHistorical only picks the table name; the same columns are read from either table
            ' below.
            sTable = "HistoricalPositions"
        Else
            sTable = "OpenPositions"
        End If
        '
        ' Load Accounts
        '
        colAccounts = New CAccountCollection()
        LoadAccounts3G(oDatabase, sBroker, colAccounts)
        ' With no accounts for this broker, no position row is read or written.
        If colAccounts.NumAccounts <= 0 Then Return
        '
        ' Select all positions to be updated.
        '
        sSQL = "Select * From [" + sTable + "]" + " Where " + "[Brokerage] = '" + SQLFixup(sBroker) + "'"
        ' A dynaset is needed because each row is edited in place; a forward-only recordset cannot
        ' take Edit.
        oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        While oRS.EOF = False
            '
            ' Get the account.
            '
            oAccount = colAccounts.Account(CStr(oRS.Fields("AccountNumber").Value))
            '
            ' Get the position
            '
            sSymbol = CStr(oRS.Fields("Symbol").Value)
            sCountry = CStr(oRS.Fields("Country").Value)
            sExchange = CStr(oRS.Fields("Exchange").Value)
            ' SymbolType and Periodicity are stored as integers and cast back to their enums; a
            ' Null in any of these columns makes CStr, CInt or CShort throw.
            nSymbolType = CType(CInt(oRS.Fields("SymbolType").Value), enuSymbolType)
            nPeriodicity = CType(CInt(oRS.Fields("Periodicity").Value), enuPeriodicity)
            nCompression = CShort(oRS.Fields("Compression").Value)
            ' The reader over the old blob is closed right after decoding, since the new blob is
            ' built in a separate stream.
            oReader = CDBUtils.ReadBinaryData(oRS.Fields("PositionData"))
            oPosition = PositionFromBinary3G(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oAccount, oReader)
            oReader.Close()
            oReader = Nothing
            '
            ' Do the updates.
            '
            oMemStream = New MemoryStream
            ' A fresh MemoryStream per row keeps bytes of one position out of the next row's blob.
            oWriter = New BinaryWriter(oMemStream)
            PositionToBinary3G(oPosition, oWriter)
            oRS.Edit()
            ' The blob is appended between Edit and Update so DAO commits it with the row. The
            ' writer is closed only after that, because closing a BinaryWriter also closes its
            ' MemoryStream.
            CDBUtils.AppendBinaryData(oMemStream, oRS.Fields("PositionData"))
            oRS.Update()
            oWriter.Close()
            oMemStream = Nothing
            oWriter = Nothing
            oRS.MoveNext()
        End While
        oRS.Close()
        oRS = Nothing
    End Sub

    '
    ' LoadAccounts3G
    '
    Private Sub LoadAccounts3G(oDatabase As DAO.Database, sBroker As String, colAccounts As IAccountCollection)
        ' Fills colAccounts with every account of the broker, keyed by the AccountNumber column,
        ' and decodes each blob in the 3G layout; a forward-only recordset is enough because rows
        ' are only read.
        Dim oRS As DAO.Recordset, oAccount As IAccount, sSQL As String
        Dim oReader As BinaryReader, sAccountNumber As String
        '
        ' Select the account.
        '
        sSQL = "Select [AccountNumber], [AccountData] From Accounts Where [Brokerage] = '" + SQLFixup(sBroker) + "'"
        oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
        While oRS.EOF = False
            sAccountNumber = CStr(oRS.Fields("AccountNumber").Value)
            oReader = CDBUtils.ReadBinaryData(oRS.Fields("AccountData"))
            colAccounts.AddAccount(sAccountNumber, AccountFromBinary3G(sAccountNumber, oReader))
            oReader.Close()
            oRS.MoveNext()
        End While
        oRS.Close()
        oRS = Nothing
    End Sub

    '
    ' AccountFromBinary3G
    '
    Private Function AccountFromBinary3G(sAccountNumber As String, oReader As BinaryReader) As IAccount
        Dim sAssemblyBroker As String, sAssemblyAccount As String, sAccountName As String
        Dim oAccount As IAccount, oCommissions As ICommissions, nCommStocksBuy As Double
        Dim nCommStocksSell As Double, nCommStocksShort As Double
        Dim nHoldingType As ZenveLor.enuCalculationMethod, nTransactions As Integer, X As Integer
        '
        sAssemblyBroker = CBinaryUtils.StringFromBinary(oReader)
        sAssemblyAccount = CBinaryUtils.StringFromBinary(oReader)
        '
        oAccount = New CAccount
        sAccountName = CBinaryUtils.StringFromBinary(oReader)
        oAccount.AccountName = sAccountName
        ' In this layout the account number comes from the table column, not from the blob.
        oAccount.AccountNumber = sAccountNumber
        oAccount.Bank = CBinaryUtils.StringFromBinary(oReader)
        oAccount.Branch = CBinaryUtils.StringFromBinary(oReader)
        oAccount.CustomerInfo = CBinaryUtils.StringFromBinary(oReader)
        oAccount.AccountType = oReader.ReadInt16
        ' The stock commission type is an Int16 right after the account type. Every ReadInt16,
        ' ReadDouble or ReadBoolean advances the shared reader, so reordering any of these lines
        ' misreads everything after it.
        nHoldingType = oReader.ReadInt16 ' See Commissions.vb for values and purpose.
        oCommissions.CommissionTypeStocks = nHoldingType
        oAccount.DefaultAccount = oReader.ReadBoolean
        '
        ' NOTE: These variables are nothing anymore. Values are set in
        '       COptions.vb.
        '
        nCommStocksBuy = oReader.ReadDouble
        nCommStocksSell = oReader.ReadDouble
        nCommStocksShort = oReader.ReadDouble
        ' The stock commission becomes the mean of buy and sell; for example, buy 10 and sell 6
        ' give (10 + 6) / 2 = 8.
        oCommissions.CommissionStocks = (nCommStocksBuy + nCommStocksSell) / 2.0
        '
        oCommissions.CommissionReferenceStocks = enuCommissionReference.enuShareContract
        oCommissions.IncrementalCommissionEnabled = False
        oCommissions.IncrementalCommission = 0.005
        oCommissions.IncrementalCommissionLimit = 500
        oCommissions.IncrementalCommissionType = enuCalculationMethod.enuCalculationMethodPercent
        oCommissions.MaxCommissionEnabled = False
        oCommissions.MaxCommission = 10
        oCommissions.MaxCommissionType = enuCalculationMethod.enuCalculationMethodPercent
        oCommissions.MinCommissionEnabled = False
        oCommissions.MinCommission = 1
        oCommissions.CommissionFunds = 0
        oCommissions.CommissionTypeFunds = enuCalculationMethod.enuCalculationMethodPercent
        oCommissions.CommissionFutures = 2
        oCommissions.CommissionTypeFutures = enuCalculationMethod.enuCalculationMethodPercent
        oCommissions.CommissionReferenceFutures = enuCommissionReference.enuShareContract
        oAccount.Commissions.SetCommissions(oCommissions)
        '
        oAccount.TaxType = IAccount.enuTaxType.enuPaper
        ' Twelve Double balances follow in this fixed sequence, then a Single for the day's
        ' quantity and an Int32 for the day's trade count.
        oAccount.Credit = oReader.ReadDouble
        oAccount.CurrentCash = oReader.ReadDouble
        oAccount.CurrentBP = oReader.ReadDouble
        oAccount.CurrentEquity = oReader.ReadDouble
        oAccount.CurrentExcess = oReader.ReadDouble
        oAccount.RealizedPL = oReader.ReadDouble
        oAccount.Margin = oReader.ReadDouble
        oAccount.MorningBP = oReader.ReadDouble
        oAccount.MorningCash = oReader.ReadDouble
        oAccount.MorningEquity = oReader.ReadDouble
        oAccount.MorningExcess = oReader.ReadDouble
        oAccount.MorningOvernightBP = oReader.ReadDouble
        oAccount.QuantityToday = oReader.ReadSingle
        oAccount.TradesToday = oReader.ReadInt32
        '
        ' No longer needed. ClosedTransactions have been removed from AccountCollection. Only
        ' transaction data that was available from the screens was Net P/L.
        '
        nTransactions = oReader.ReadInt32
        For X = 0 To nTransactions - 1
            oAccount.AddTransaction(DateTime.FromOADate(oReader.ReadDouble), oReader.ReadInt16, oReader.ReadDouble, "")
        Next
        '
        Return oAccount
    End Function

    '
    ' PositionFromBinary3G
    '
    Private Function PositionFromBinary3G(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short, oAccount As IAccount, oReader As BinaryReader) As IPosition
        ' Builds a position whose identity fields come from the table columns passed in by the
        ' caller, while only the trading data is taken from the blob. The account argument is not
        ' read here.
        Dim sAssemblyBroker As String, sAssemblyAccount As String, nTransactions As Integer, X As Integer
        Dim oPosition As IPosition
        Dim stTransaction As IPosition.TypePositionTransaction
        '
        sAssemblyBroker = CBinaryUtils.StringFromBinary(oReader)
        sAssemblyAccount = CBinaryUtils.StringFromBinary(oReader)
        '
        oPosition = New CPosition
        oPosition.Symbol = sSymbol
        oPosition.Country = sCountry
        oPosition.Exchange = sExchange
        oPosition.SymbolType = nSymbolType
        oPosition.Periodicity = nPeriodicity
        oPosition.Compression = nCompression
        ' Dates are stored as OLE Automation doubles and turned back into DateTime values with
        ' FromOADate.
        oPosition.EntryDate = DateTime.FromOADate(oReader.ReadDouble)
        oPosition.ExitDate = DateTime.FromOADate(oReader.ReadDouble)
        oPosition.CloseableQuantity = oReader.ReadSingle
        oPosition.PendingBuyQuantity = oReader.ReadSingle
        oPosition.PendingSellQuantity = oReader.ReadSingle
        oPosition.PriceFactor = oReader.ReadDouble
        oPosition.Margin = oReader.ReadDouble
        oPosition.EntryPrice = oReader.ReadDouble
        oPosition.ExitPrice = oReader.ReadDouble
        oPosition.RealizedPL = oReader.ReadDouble
        '
        nTransactions = oReader.ReadInt32
        For X = 0 To nTransactions - 1
            stTransaction.dTransDate = DateTime.FromOADate(oReader.ReadDouble)
            stTransaction.nOrderAction = oReader.ReadInt16
            stTransaction.nOrderType = oReader.ReadInt16
            stTransaction.fQuantity = oReader.ReadSingle
            stTransaction.dPrice = 0.0
            stTransaction.dCommission = 0.0
            stTransaction.dAmount = oReader.ReadDouble
            ' Prices are rebuilt from the position: the first transaction gets EntryPrice and the
            ' last gets ExitPrice, while middle ones stay at zero. With three transactions the
            ' prices are EntryPrice, 0 and ExitPrice. With a single transaction the first branch
            ' wins, so it gets EntryPrice.
            If X = 0 Then
                stTransaction.dPrice = oPosition.EntryPrice
            ElseIf X = (nTransactions - 1) Then
                stTransaction.dPrice = oPosition.ExitPrice
            End If
            ' Each transaction is added with an empty first argument, False, and a zero before the
            ' amount.
            oPosition.AddTransaction("", stTransaction.dTransDate, stTransaction.nOrderAction, stTransaction.nOrderType, False, stTransaction.fQuantity, stTransaction.dPrice, stTransaction.dCommission, 0, stTransaction.dAmount)
        Next
        '
        Return oPosition
    End Function
#End Region

#Region "Update to 2006 PR4A"

    '
    ' UpdateTo2006PR4A
    '
    Private Sub UpdateTo2006PR4A(oDatabase As DAO.Database, oOTUtility As IOTUtility, ByRef sVersion As String)
        ' Progress text goes through TL into goProcess.ProcessMajor before each phase and is
        ' cleared to an empty string once the version row is written.
        goProcess.ProcessMajor = TL("Updating Accounts Structure.")
        ' sVersion is ByRef, so the caller's variable holds the new label from this point on,
        ' before any table has been changed.
        sVersion = "2006 PR4A"
        ' Accounts are rewritten first. UpdateOrders4A later loads them with bAssembly False,
        ' which does not skip assembly strings, so the account blobs must already have left the
        ' assembly-prefixed layout that UpdateAccounts4A reads.
        UpdateAccounts4A(oDatabase, "Paper")
        UpdateAccounts4A(oDatabase, "Paper-LabMode")
        UpdateAccounts4A(oDatabase, "Paper-GameMode")
        goProcess.ProcessMajor = TL("Updating Orders Structure.")
        ' Each of the three paper brokerages is processed for both the open table (False) and the
        ' historical table (True).
        UpdateOrders4A(oDatabase, "Paper", False)
        UpdateOrders4A(oDatabase, "Paper", True)
        UpdateOrders4A(oDatabase, "Paper-LabMode", False)
        UpdateOrders4A(oDatabase, "Paper-LabMode", True)
        UpdateOrders4A(oDatabase, "Paper-GameMode", False)
        UpdateOrders4A(oDatabase, "Paper-GameMode", True)
        goProcess.ProcessMajor = TL("Updating Positions Structure.")
        UpdatePositions4A(oDatabase, "Paper", False)
        UpdatePositions4A(oDatabase, "Paper", True)
        UpdatePositions4A(oDatabase, "Paper-LabMode", False)
        UpdatePositions4A(oDatabase, "Paper-LabMode", True)
        UpdatePositions4A(oDatabase, "Paper-GameMode", False)
        UpdatePositions4A(oDatabase, "Paper-GameMode", True)
        Dim sSQL As String
        ' The Update has no Where clause, so every row of the Version table gets the new number.
        sSQL = "Update [Version] Set [Number] = '" + SQLFixup(sVersion) + "'"
        oDatabase.Execute(sSQL)
        goProcess.ProcessMajor = ""
    End Sub

    '
    ' UpdateAccounts4A
    '
    Private Sub UpdateAccounts4A(oDatabase As DAO.Database, sBroker As String)
        ' Loads every account of the broker in the assembly-prefixed layout, then writes each one
        ' back through AccountToBinary4A. Reading finishes and the forward-only recordset is
        ' closed before any row is reopened for editing.
        Dim colAccounts As IAccountCollection, oAccount As IAccount, oReader As BinaryReader
        Dim oMemStream As MemoryStream, oWriter As BinaryWriter
        Dim oRS As DAO.Recordset, sSQL As String, sAccountNumber As String
        '
        ' Load the accounts.
        '
        colAccounts = New CAccountCollection
        sSQL = "Select [AccountNumber], [AccountData] From Accounts Where [Brokerage] = '" + SQLFixup(sBroker) + "'"
        oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
        While oRS.EOF = False
            sAccountNumber = CStr(oRS.Fields("AccountNumber").Value)
            oReader = CDBUtils.ReadBinaryData(oRS.Fields("AccountData"))
            oAccount = AccountFromBinary4A(sAccountNumber, oReader, True)
            ' Entries are keyed by account number here, as in LoadAccountData4A.
            colAccounts.AddAccount(oAccount.AccountNumber, oAccount)
            oReader.Close()
            oRS.MoveNext()
        End While
        oRS.Close()
        oRS = Nothing
        '
        ' Resave the accounts.
        '
        For Each oAccount In colAccounts.Accounts
            ' Each account gets its own dynaset, filtered by broker and account number; if no row
            ' matches, that account is skipped without error.
            sSQL = "Select * From Accounts" + " Where " + "[Brokerage] = '" + SQLFixup(sBroker) + "'" + " AND " + "[AccountNumber] = '" + SQLFixup(oAccount.AccountNumber) + "'"
            oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
            If oRS.EOF = False Then
                oMemStream = New MemoryStream
                oWriter = New BinaryWriter(oMemStream)
                AccountToBinary4A(oAccount, oWriter)
                oRS.Edit()
                ' The AccountNumber column is written from the decoded account. With bAssembly
                ' True that number was taken from this same column.
                oRS.Fields("AccountNumber").Value = oAccount.AccountNumber
                CDBUtils.AppendBinaryData(oMemStream, oRS.Fields("AccountData"))
                oRS.Update()
                oMemStream = Nothing
                ' The writer is closed only after the blob has been copied into the field, because
                ' closing it also closes the stream.
                oWriter.Close()
                oWriter = Nothing
            End If
            oRS.Close()
            oRS = Nothing
        Next
    End Sub

    '
    ' AccountFromBinary4A
    '
    Private Function AccountFromBinary4A(sAccountNumber As String, oReader As BinaryReader, bAssembly As Boolean) As IAccount
        ' Uses the same field order as the 3G decoder, except that bAssembly decides the header.
        ' True skips two leading assembly strings and takes the account number from the caller.
        ' False expects no such strings and reads the account number from the blob, right after
        ' the account name.
        Dim sAssemblyBroker As String, sAssemblyAccount As String, sAccountName As String, sAccountBroker As String
        Dim oAccount As IAccount, oCommissions As ICommissions, nCommStocksBuy As Double
        Dim nCommStocksSell As Double, nCommStocksShort As Double
        Dim nHoldingType As ZenveLor.enuCalculationMethod, nTransactions As Integer, X As Integer
        '
        If bAssembly = True Then
            sAssemblyBroker = CBinaryUtils.StringFromBinary(oReader)
            sAssemblyAccount = CBinaryUtils.StringFromBinary(oReader)
        End If
        '
        oAccount = New CAccount
        sAccountName = CBinaryUtils.StringFromBinary(oReader)
        oAccount.AccountName = sAccountName
        If bAssembly = True Then
            oAccount.AccountNumber = sAccountNumber
        Else
            ' When bAssembly is False, the sAccountNumber argument is ignored.
            oAccount.AccountNumber = CBinaryUtils.StringFromBinary(oReader)
        End If
        oAccount.Bank = CBinaryUtils.StringFromBinary(oReader)
        oAccount.Branch = CBinaryUtils.StringFromBinary(oReader)
        oAccount.CustomerInfo = CBinaryUtils.StringFromBinary(oReader)
        oAccount.AccountType = oReader.ReadInt16
        nHoldingType = oReader.ReadInt16 ' See Commissions.vb for values and purpose.
        oCommissions.CommissionTypeStocks = nHoldingType
        oAccount.DefaultAccount = oReader.ReadBoolean
        '
        ' NOTE: These variables are nothing anymore. Values are set in
        '       COptions.vb.
        '
        nCommStocksBuy = oReader.ReadDouble
        nCommStocksSell = oReader.ReadDouble
        nCommStocksShort = oReader.ReadDouble
        ' Averaged as in the 3G decoder; for example, buy 4 and sell 2 give 3, and the short rate
        ' is read only to keep the reader aligned.
        oCommissions.CommissionStocks = (nCommStocksBuy + nCommStocksSell) / 2.0
        '
        oCommissions.CommissionReferenceStocks = enuCommissionReference.enuShareContract
        oCommissions.IncrementalCommissionEnabled = False
        oCommissions.IncrementalCommission = 0.005
        oCommissions.IncrementalCommissionLimit = 500
        oCommissions.IncrementalCommissionType = enuCalculationMethod.enuCalculationMethodPercent
        oCommissions.MaxCommissionEnabled = False
        oCommissions.MaxCommission = 10
        oCommissions.MaxCommissionType = enuCalculationMethod.enuCalculationMethodPercent
        oCommissions.MinCommissionEnabled = False
        oCommissions.MinCommission = 1
        oCommissions.CommissionFunds = 0
        oCommissions.CommissionTypeFunds = enuCalculationMethod.enuCalculationMethodPercent
        oCommissions.CommissionFutures = 2
        oCommissions.CommissionTypeFutures = enuCalculationMethod.enuCalculationMethodPercent
        oCommissions.CommissionReferenceFutures = enuCommissionReference.enuShareContract
        oAccount.Commissions.SetCommissions(oCommissions)
        '
        oAccount.TaxType = IAccount.enuTaxType.enuPaper
        oAccount.Credit = oReader.ReadDouble
        oAccount.CurrentCash = oReader.ReadDouble
        oAccount.CurrentBP = oReader.ReadDouble
        oAccount.CurrentEquity = oReader.ReadDouble
        oAccount.CurrentExcess = oReader.ReadDouble
        oAccount.RealizedPL = oReader.ReadDouble
        oAccount.Margin = oReader.ReadDouble
        oAccount.MorningBP = oReader.ReadDouble
        oAccount.MorningCash = oReader.ReadDouble
        oAccount.MorningEquity = oReader.ReadDouble
        oAccount.MorningExcess = oReader.ReadDouble
        oAccount.MorningOvernightBP = oReader.ReadDouble
        oAccount.QuantityToday = oReader.ReadSingle
        oAccount.TradesToday = oReader.ReadInt32
        '
        ' No longer needed. ClosedTransactions have been removed from AccountCollection. Only
        ' transaction data that was available from the screens was Net P/L.
        '
        nTransactions = oReader.ReadInt32
        ' Same record shape as in the 3G decoder: an OLE Automation date, an Int16 and a Double
        ' per transaction, consumed in argument order.
        For X = 0 To nTransactions - 1
            oAccount.AddTransaction(DateTime.FromOADate(oReader.ReadDouble), oReader.ReadInt16, oReader.ReadDouble, "")
        Next
        '
        Return oAccount
    End Function

    '
    ' UpdateOrders4A
    '
    Private Sub UpdateOrders4A(oDatabase As DAO.Database, sBroker As String, bHistorical As Boolean)
        ' Loads the broker's accounts, decodes every order row of the open or historical table,
        ' and then rewrites each order through UpdateOpenOrder4A or UpdateHistoricalOrder4A
        ' together with its account. Decoding ends and its recordset closes before any row is
        ' reopened for editing.
        Dim colAccounts As IAccountCollection, oOpenOrder As IOrder, oHistOrder As IOrder, oOrder As IOrder
        Dim colOpenOrders As IOrderCollection, colHistoricalOrders As IOrderHistoryList, oReader As BinaryReader
        Dim oRS As DAO.Recordset, sSQL As String, sOrderNumber As String
        Dim sSymbol As String, sCountry As String, sExchange As String, nSymbolType As ZenveLor.enuSymbolType
        Dim nPeriodicity As ZenveLor.enuPeriodicity, nCompression As Short, sTable As String
        Dim oAcctDB As CAccountDatabase, oAccount As IAccount
        Dim oOrdDB As COrderDatabase
        '
        oAcctDB = New CAccountDatabase(sBroker, oDatabase)
        oOrdDB = New COrderDatabase(sBroker, oDatabase)
        If bHistorical = True Then
            sTable = "HistoricalOrders"
        Else
            sTable = "OpenOrders"
        End If
        '
        ' Load accounts.
        '
        colAccounts = New CAccountCollection
        colOpenOrders = New COrderCollection
        colHistoricalOrders = New COrderHistoryList
        ' Accounts are read with bAssembly False, so their numbers come from the account blobs
        ' rather than the AccountNumber column.
        LoadAccountData4A(colAccounts, oDatabase, sBroker, False)
        '
        If colAccounts.NumAccounts > 0 Then
            sSQL = "Select * From [" + sTable + "]" + " Where " + "[Brokerage] = '" + SQLFixup(sBroker) + "'"
            oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
            While oRS.EOF = False
                ' The account is looked up by the row's AccountNumber column, so the collection's
                ' keys must match the numbers stored in the order tables.
                oAccount = colAccounts.Account(CStr(oRS.Fields("AccountNumber").Value))
                sOrderNumber = CStr(oRS.Fields("OrderNumber").Value)
                sSymbol = CStr(oRS.Fields("Symbol").Value)
                sCountry = CStr(oRS.Fields("Country").Value)
                sExchange = CStr(oRS.Fields("Exchange").Value)
                nSymbolType = CInt(oRS.Fields("SymbolType").Value)
                nPeriodicity = CInt(oRS.Fields("Periodicity").Value)
                nCompression = CShort(oRS.Fields("Compression").Value)
                oReader = CDBUtils.ReadBinaryData(oRS.Fields("OrderData"))
                If bHistorical = True Then
                    ' The order's AccountName is filled with the account number, so the resave
                    ' loops below can look the account up again by that value. Historical orders
                    ' go into a list with no key, while open orders go into a collection keyed by
                    ' order number.
                    colHistoricalOrders.AddOrder(OrderFromBinary4A(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, sOrderNumber, oAccount.AccountNumber, oReader))
                Else
                    colOpenOrders.AddOrder(sOrderNumber, OrderFromBinary4A(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, sOrderNumber, oAccount.AccountNumber, oReader))
                End If
                oReader.Close()
                oRS.MoveNext()
            End While
            oRS.Close()
            oRS = Nothing
            '
            ' Resave orders.
            '
            If bHistorical = True Then
                For Each oHistOrder In colHistoricalOrders.Orders
                    ' AccountName holds the account number set during decoding, which is the key
                    ' colAccounts uses.
                    oAccount = colAccounts.Account(oHistOrder.AccountName)
                    UpdateHistoricalOrder4A(oHistOrder, oAccount, sTable, sBroker, oDatabase)
                Next
            Else
                For Each oOpenOrder In colOpenOrders.Orders
                    oAccount = colAccounts.Account(oOpenOrder.AccountName)
                    UpdateOpenOrder4A(oOpenOrder, oAccount, sTable, sBroker, oDatabase)
                Next
            End If
        End If
        oAcctDB.Dispose()
        oOrdDB.Dispose()
    End Sub

    '
    ' UpdateOpenOrder4A
    '
    Private Sub UpdateOpenOrder4A(oOrder As IOrder, oAccount As IAccount, sTable As String, sBroker As String, oDatabase As Database)
        ' Finds the open order row by broker and order number alone and replaces its OrderData
        ' with the OrderToBinary4A encoding; if no row matches, nothing is written.
        Dim oRS As DAO.Recordset, oMemStream As MemoryStream, oWriter As BinaryWriter, sSQL As String
        '
        ' Update the order.
        '
        sSQL = "Select * From [" + sTable + "]" + " Where " + "[Brokerage] = '" + SQLFixup(sBroker) + "'" + " AND " + _
               "      [OrderNumber] = '" + SQLFixup(oOrder.OrderNumber) + "'"
        oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        If oRS.EOF = False Then
            oMemStream = New MemoryStream
            oWriter = New BinaryWriter(oMemStream)
            OrderToBinary4A(oOrder, oAccount, oWriter)
            oRS.Edit()
            CDBUtils.AppendBinaryData(oMemStream, oRS.Fields("OrderData"))
            oRS.Update()
            oWriter.Close()
        End If
        oRS.Close()
        oRS = Nothing
    End Sub

    '
    ' UpdateHistoricalOrder4A
    '
    Private Sub UpdateHistoricalOrder4A(oOrder As IOrder, oAccount As IAccount, sTable As String, sBroker As String, oDatabase As Database)
        ' Historical rows are matched on broker, account, order number, symbol, country, exchange,
        ' symbol type, order date and event. This way only the row for this exact event of the
        ' order is rewritten. Only OrderData is selected, because it is the one field edited.
        Dim oRS As DAO.Recordset, oMemStream As MemoryStream, oWriter As BinaryWriter, sSQL As String
        '
        ' Update the order.
        '
        sSQL = "Select [OrderData] From [" + sTable + "]" + " Where " + "[Brokerage] = '" + SQLFixup(sBroker) + "'" + " AND " + _
               "      [AccountNumber] = '" + SQLFixup(oAccount.AccountNumber) + "'" + " AND " + _
               "      [OrderNumber] = '" + SQLFixup(oOrder.OrderNumber) + "'" + " AND " + _
               "      [Symbol] = '" + SQLFixup(oOrder.Symbol) + "'" + " AND " + _
               "      [Country] = '" + SQLFixup(oOrder.Country) + "'" + " AND " + _
               "      [Exchange] = '" + SQLFixup(oOrder.Exchange) + "'" + " AND " + _
               "      [SymbolType] = " + CStr(oOrder.SymbolType) + " AND " + _
               "      [Date] = #" + DateFormatToUS(oOrder.OrderDate) + "#" + " AND " + _
               "      [Event] = " + CStr(oOrder.OrderEvent)
        ' In the query above, the order date passes through DateFormatToUS and is wrapped in #
        ' signs as a Jet date literal. Symbol type and event are compared as numbers without
        ' quotes.
        oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        If oRS.EOF = False Then
            oMemStream = New MemoryStream
            oWriter = New BinaryWriter(oMemStream)
            OrderToBinary4A(oOrder, oAccount, oWriter)
            oRS.Edit()
            CDBUtils.AppendBinaryData(oMemStream, oRS.Fields("OrderData"))
            oRS.Update()
            ' Closing the writer after Update also closes its MemoryStream, which is no longer
            ' needed.
            oWriter.Close()
        End If
        oRS.Close()
        oRS = Nothing
    End Sub

    '
    ' LoadAccountData4A
    '
    Private Sub LoadAccountData4A(colAccounts As IAccountCollection, oDatabase As DAO.Database, sBroker As String, bAssembly As Boolean)
        ' Clears colAccounts and refills it with every account of the broker, keyed by the account
        ' number the decoder set. A Nothing database or collection makes it return at once,
        ' leaving the collection as it was.
        Dim oAccount As IAccount, oRS As DAO.Recordset, sSQL As String, sAccountNumber As String
        Dim oReader As BinaryReader
        '
        If oDatabase Is Nothing = True Then Return
        If colAccounts Is Nothing = True Then Return
        '
        ' Clear any existing accounts.
        '
        colAccounts.ClearAccounts()
        '
        ' Select the account.
        '
        sSQL = "Select [AccountNumber], [AccountData] From Accounts Where [Brokerage] = '" + SQLFixup(sBroker) + "'"
        oRS = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
        While oRS.EOF = False
            sAccountNumber = CStr(oRS.Fields("AccountNumber").Value)
            oReader = CDBUtils.ReadBinaryData(oRS.Fields("AccountData"))
            ' bAssembly passes straight through and decides whether the account number comes from
            ' the column or from the blob.
            oAccount = AccountFromBinary4A(sAccountNumber, oReader, bAssembly)
            colAccounts.AddAccount(oAccount.AccountNumber, oAccount)
            oReader.Close()
            oRS.MoveNext()
        End While
        oRS.Close()
        oRS = Nothing
    End Sub

    '
    ' OrderFromBinary4A
    '
    Private Function OrderFromBinary4A(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As ZenveLor.enuSymbolType, nPeriodicity As ZenveLor.enuPeriodicity, nCompression As Short, sOrderNumber As String, sAccountName As String, oReader As BinaryReader) As IOrder
        ' Builds an order whose identity fields come from the caller and whose remaining fields
        ' come from the blob, read in a fixed sequence that skips fields no longer kept.
        Dim sAssemblyBroker As String, sAssemblyAccount As String
        Dim oOrder As IOrder
        '
        sAssemblyBroker = CBinaryUtils.StringFromBinary(oReader)
        sAssemblyAccount = CBinaryUtils.StringFromBinary(oReader)
        '
        oOrder = New COrder
        oOrder.AccountName = sAccountName
        oOrder.Symbol = sSymbol
        oOrder.Country = sCountry
        oOrder.Exchange = sExchange
        oOrder.SymbolType = nSymbolType
        oOrder.Periodicity = nPeriodicity
        oOrder.Compression = nCompression
        oOrder.OrderNumber = sOrderNumber
        oOrder.Token = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Message = CBinaryUtils.StringFromBinary(oReader)
        ' Three stored strings are read and thrown away only so the reader reaches Route at the
        ' right position.
        CBinaryUtils.StringFromBinary(oReader)
        CBinaryUtils.StringFromBinary(oReader)
        CBinaryUtils.StringFromBinary(oReader)
        oOrder.Route = CBinaryUtils.StringFromBinary(oReader)
        oOrder.OrderAction = oReader.ReadInt16
        oOrder.OrderType = oReader.ReadInt16
        oOrder.OrderEvent = oReader.ReadInt16
        oOrder.TimeInForce = oReader.ReadInt16
        ' One Int16 after TimeInForce is likewise read and dropped to keep the following Boolean
        ' and Double reads aligned.
        oReader.ReadInt16()
        oOrder.Acknowledged = CType(oReader.ReadBoolean(), Boolean)
        ' The order, execution and at-time dates are OLE Automation doubles converted back with
        ' FromOADate.
        oOrder.OrderDate = DateTime.FromOADate(oReader.ReadDouble())
        oOrder.ExecutionDate = DateTime.FromOADate(oReader.ReadDouble())
        oOrder.OrderAtTime = DateTime.FromOADate(oReader.ReadDouble())
        oOrder.PriceFactor = oReader.ReadDouble()
        oOrder.Margin = oReader.ReadDouble()
        oOrder.LastPrice = oReader.ReadDouble
        oOrder.LimitPrice = oReader.ReadDouble
        oOrder.StopPrice = oReader.ReadDouble()
        oOrder.Quantity = oReader.ReadSingle()
        oOrder.QuantityFilled = oReader.ReadSingle()
        ' A route matching one particular name, compared without regard to case through
        ' vbTextCompare, is replaced with "Default"; any other route keeps its stored value.
        If StrComp(oOrder.Route, "Dalriza", vbTextCompare) = 0 Then oOrder.Route = "Default"
        Return oOrder
    End Function
#End Region

End Module
