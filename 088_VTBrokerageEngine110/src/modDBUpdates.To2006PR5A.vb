' Upgrades a Jet database's stored brokerage data through DAO, covering the 2006 PR4G steps and
' the 2006 PR5A step. Each step opens rows as a dynaset and decodes their binary blob column with
' a BinaryReader in the exact field order of the stored layout. It then adjusts the decoded
' objects in memory and writes them back with Edit/Update through the matching ToBinary routine.
' Every reader must consume each field in sequence, including the ones it discards, because each
' read starts where the previous one stopped. UpdateTo2006PR5A drives the PR5A step and stamps the
' Version table. ChangeAccountNumberToAccountName4G rekeys a table on AccountName instead of
' AccountNumber.
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports ZenveLor
Imports VelnoMex
Imports SyvaNo
Imports VTMBTrading110
Imports VTTradePlanEngine110

Partial Friend Module modDBUpdates

#Region "Version 2006 PR4G Updates"

    ''' <summary>
    ''' Rewrites the PositionData blob of every row in sTable for one brokerage. Each blob is
    ''' decoded with the PR4G reader and re-encoded by PositionToBinary4G together with the account
    ''' that colAccounts returns for the row's AccountNumber.
    ''' </summary>
    Private Sub EditPositionTable2006PR4G(ByVal oDatabase As dao.Database, ByVal sTable As String, ByVal colAccounts As IAccountCollection, ByVal sBroker As String)
        Dim sql As String

        sql = "Select * From " + sTable + " Where [Brokerage] = '" + SQLFixup(sBroker) + "'"
        ' A dynaset is opened so each row can be edited in place while iterating.
        Dim rs As dao.Recordset = oDatabase.OpenRecordset(sql, dao.RecordsetTypeEnum.dbOpenDynaset)

        Dim oPosition As ZenveLor.IPosition
        Dim sAccountNumber As String
        Dim oAccount As ZenveLor.IAccount

        Dim nCompression As Int32
        Dim nPeriodicity As enuPeriodicity
        Dim nSymbolType As enuSymbolType
        Dim sEx As String, sCountry As String
        Dim oReader As BinaryReader
        Dim oStream As MemoryStream
        Dim oWriter As BinaryWriter
        Dim sSymbol As String
        Do Until rs.EOF
            sAccountNumber = rs.Fields("AccountNumber").Value
            oAccount = colAccounts.Account(rs.Fields("AccountNumber").Value)
            sSymbol = rs.Fields("Symbol").Value
            sCountry = rs.Fields("Country").Value
            sEx = rs.Fields("Exchange").Value
            nSymbolType = rs.Fields("SymbolType").Value
            nPeriodicity = rs.Fields("Periodicity").Value
            nCompression = rs.Fields("Compression").Value
            oReader = CDBUtils.ReadBinaryData(rs.Fields("PositionData"))
            oPosition = PositionFromBinary4G(oReader)
            ' The reader is closed once the position is decoded, before a fresh stream is built
            ' for the rewritten blob.
            oReader.Close()
            oReader = Nothing

            oStream = New MemoryStream
            oWriter = New BinaryWriter(oStream)
            ' Edit must come before the blob is written and Update after it; moving to the next
            ' row without Update would discard the change.
            rs.Edit()
            PositionToBinary4G(oPosition, oAccount, oWriter)
            CDBUtils.AppendBinaryData(oStream, rs.Fields("PositionData"))
            rs.Update()
            oWriter.Close()
            oWriter = Nothing
            oStream.Close()
            oStream = Nothing
            rs.MoveNext()
        Loop
        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Decodes one order in the PR4G layout. Destination, strategy, trade plan and stop type are
    ''' read into locals and never set on the order, only so the reader moves past them to the
    ''' fields that follow.
    ''' </summary>
    Private Function OrderFromBinary4G(ByVal oReader As BinaryReader) As ZenveLor.IOrder

        Dim oOrder As ZenveLor.IOrder = New COrder

        ' The returned account is not kept; the call only consumes the account block that precedes
        ' the order fields in the blob.
        AccountFromBinary4G(oReader)

        oOrder.Symbol = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Country = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Exchange = CBinaryUtils.StringFromBinary(oReader)
        oOrder.SymbolType = CType(oReader.ReadInt16(), enuSymbolType)
        oOrder.Periodicity = CType(oReader.ReadInt16(), enuPeriodicity)
        oOrder.Compression = oReader.ReadInt16()

        oOrder.OrderNumber = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Token = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Message = CBinaryUtils.StringFromBinary(oReader)
        Dim sDestination As String = CBinaryUtils.StringFromBinary(oReader)
        Dim sStrategy As String = CBinaryUtils.StringFromBinary(oReader)
        Dim sTradePlan As String = CBinaryUtils.StringFromBinary(oReader)
        oOrder.Route = CBinaryUtils.StringFromBinary(oReader)
        oOrder.OrderAction = CType(oReader.ReadInt16(), ZenveLor.IOrder.enuOrderAction)
        oOrder.OrderType = CType(oReader.ReadInt16(), ZenveLor.IOrder.enuOrderType)
        oOrder.OrderEvent = CType(oReader.ReadInt16(), ZenveLor.IOrder.enuOrderEvent)
        oOrder.TimeInForce = CType(oReader.ReadInt16(), ZenveLor.IOrder.enuTimeInForce)
        Dim nStopType As Int16 = oReader.ReadInt16()
        oOrder.Acknowledged = oReader.ReadBoolean()
        ' Dates are stored as OLE Automation doubles, so each one is converted with FromOADate.
        oOrder.OrderDate = Date.FromOADate(oReader.ReadDouble())
        oOrder.ExecutionDate = Date.FromOADate(oReader.ReadDouble())
        oOrder.OrderAtTime = Date.FromOADate(oReader.ReadDouble())
        oOrder.PriceFactor = oReader.ReadDouble()
        oOrder.Margin = oReader.ReadDouble()
        oOrder.LastPrice = oReader.ReadDouble()
        oOrder.LimitPrice = oReader.ReadDouble()
        oOrder.StopPrice = oReader.ReadDouble()
        ' Quantities are 4-byte singles while prices are 8-byte doubles; each read must match the
        ' width that was written or every later field shifts.
        oOrder.Quantity = oReader.ReadSingle()
        oOrder.QuantityFilled = oReader.ReadSingle()
        oOrder.Commission = oReader.ReadDouble()

        ' Return the order
        Return oOrder

    End Function

#End Region

#Region " 2006 PR4G Updates "

    ''' <summary>
    ''' Decodes one position in the PR4G layout, again skipping the leading account block. It
    ''' discards the stored open profit/loss and rebuilds the transaction list from the stored
    ''' records, supplying prices that the layout does not hold.
    ''' </summary>
    Private Function PositionFromBinary4G(ByVal oReader As BinaryReader) As ZenveLor.IPosition

        Dim oPosition As ZenveLor.IPosition = New CPosition

        AccountFromBinary4G(oReader)

        oPosition.Symbol = CBinaryUtils.StringFromBinary(oReader)
        oPosition.Country = CBinaryUtils.StringFromBinary(oReader)
        oPosition.Exchange = CBinaryUtils.StringFromBinary(oReader)
        oPosition.SymbolType = CType(oReader.ReadInt16(), enuSymbolType)
        oPosition.Periodicity = CType(oReader.ReadInt16(), enuPeriodicity)
        oPosition.Compression = oReader.ReadInt16()

        oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble())
        oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble())
        oPosition.CloseableQuantity = oReader.ReadSingle()
        oPosition.PendingBuyQuantity = oReader.ReadSingle()
        oPosition.PendingSellQuantity = oReader.ReadSingle()
        oPosition.PriceFactor = oReader.ReadDouble()
        oPosition.Margin = oReader.ReadDouble()
        oPosition.EntryPrice = oReader.ReadDouble()
        ' No last price is stored in this layout, so LastPrice starts equal to the entry price.
        oPosition.LastPrice = oPosition.EntryPrice
        oPosition.ExitPrice = oReader.ReadDouble()
        oReader.ReadDouble() 'dOpenProfitLoss
        oPosition.CurrentPL = oReader.ReadDouble()
        oPosition.RealizedPL = oReader.ReadDouble()

        ' Position transactions
        Dim nNumPosTransactions As Int32 = oReader.ReadInt32()

        ' Read in the position transactions
        Dim oTransaction As ZenveLor.IPosition.TypePositionTransaction
        ' The loop runs zero times when the stored count is 0, leaving the position without
        ' transactions.
        For nIndex As Int32 = 0 To nNumPosTransactions - 1
            oTransaction.dTransDate = Date.FromOADate(oReader.ReadDouble())
            oTransaction.nOrderAction = oReader.ReadInt16()
            oTransaction.nOrderType = oReader.ReadInt16()
            oTransaction.fQuantity = oReader.ReadSingle()
            ' Stored transactions carry no price or commission, so both start at 0 and only the
            ' first and last records receive a price below.
            oTransaction.dPrice = 0
            oTransaction.dCommission = 0
            oTransaction.dAmount = oReader.ReadDouble()
            ' With 3 transactions, index 0 gets EntryPrice, index 2 gets ExitPrice and index 1
            ' keeps 0. With a single transaction, index 0 is both first and last, and this first
            ' branch gives it EntryPrice.
            If nIndex = 0 Then
                oTransaction.dPrice = oPosition.EntryPrice
            ElseIf nIndex = nNumPosTransactions - 1 Then
                oTransaction.dPrice = oPosition.ExitPrice
            End If
            ' dFees is never assigned in the loop, so it stays at the structure's default of zero
            ' for every transaction.
            oPosition.AddTransaction("", oTransaction.dTransDate, oTransaction.nOrderAction, oTransaction.nOrderType, False, oTransaction.fQuantity, oTransaction.dPrice, oTransaction.dCommission, oTransaction.dFees, oTransaction.dAmount)
        Next

        ' Return the position
        Return oPosition

    End Function

    ''' <summary>
    ''' Decodes the PR4G account block. The stored calculation method and the major commission value
    ''' are read only to advance the reader. Commissions are rebuilt from two stored values plus
    ''' fixed settings, and each account transaction is replayed into the new account.
    ''' </summary>
    Private Function AccountFromBinary4G(ByVal oReader As BinaryReader) As ZenveLor.IAccount

        Dim oAccount As ZenveLor.IAccount = New CAccount

        oAccount.AccountName = CBinaryUtils.StringFromBinary(oReader)
        oAccount.AccountNumber = CBinaryUtils.StringFromBinary(oReader)
        oAccount.Bank = CBinaryUtils.StringFromBinary(oReader)
        oAccount.Branch = CBinaryUtils.StringFromBinary(oReader)
        oAccount.CustomerInfo = CBinaryUtils.StringFromBinary(oReader)
        oAccount.AccountType = CType(oReader.ReadInt16(), IAccount.enuAccountType)
        Dim nCalculationMethod As enuCalculationMethod = CType(oReader.ReadInt16(), enuCalculationMethod)
        oAccount.DefaultAccount = oReader.ReadBoolean()
        Dim dCommissionMinor As Double = oReader.ReadDouble()
        Dim dCommissionStocks As Double = oReader.ReadDouble()
        Dim dCommissionMajor As Double = oReader.ReadDouble()
        ' Every commission setting except CommissionStocks is a fixed value here and is not taken
        ' from the blob.
        Dim oCommissions As ZenveLor.ICommissions
        With oCommissions
            ' Example: a minor value of 4 and a stocks value of 6 give CommissionStocks (4 + 6) /
            ' 2 = 5; the major value plays no part.
            .CommissionStocks = (dCommissionMinor + dCommissionStocks) / 2
            .CommissionReferenceStocks = enuCommissionReference.enuShareContract
            .IncrementalCommissionEnabled = False
            .IncrementalCommission = 0.005
            .IncrementalCommissionLimit = 500
            .IncrementalCommissionType = enuCalculationMethod.enuCalculationMethodNet
            .MaxCommissionEnabled = False
            .MaxCommission = 10
            .MaxCommissionType = enuCalculationMethod.enuCalculationMethodNet
            .MinCommissionEnabled = False
            .MinCommission = 1
            .CommissionFunds = 0
            .CommissionTypeFunds = enuCalculationMethod.enuCalculationMethodNet
            .CommissionFutures = 2
            .CommissionTypeFutures = enuCalculationMethod.enuCalculationMethodNet
            .CommissionReferenceFutures = enuCommissionReference.enuShareContract
        End With
        oAccount.Commissions.SetCommissions(oCommissions)
        ' Tax type is not in this layout, so every decoded account is set to taxable.
        oAccount.TaxType = IAccount.enuTaxType.enuTaxable
        oAccount.Credit = oReader.ReadDouble()
        oAccount.CurrentCash = oReader.ReadDouble()
        oAccount.CurrentBP = oReader.ReadDouble()
        oAccount.CurrentEquity = oReader.ReadDouble()
        oAccount.CurrentExcess = oReader.ReadDouble()
        oAccount.RealizedPL = oReader.ReadDouble()
        oAccount.Margin = oReader.ReadDouble()
        oAccount.MorningBP = oReader.ReadDouble()
        oAccount.MorningCash = oReader.ReadDouble()
        oAccount.MorningEquity = oReader.ReadDouble()
        oAccount.MorningExcess = oReader.ReadDouble()
        oAccount.MorningOvernightBP = oReader.ReadDouble()
        oAccount.QuantityToday = oReader.ReadSingle()
        oAccount.TradesToday = oReader.ReadInt32()

        Dim nNumTransactions As Int32 = oReader.ReadInt32()
        Dim dTransDate As Date
        Dim nTransType As IAccount.enuTransactionType
        Dim dAmount As Double
        Dim sDescription As String

        For nIndex As Int32 = 0 To nNumTransactions - 1
            dTransDate = Date.FromOADate(oReader.ReadDouble())
            nTransType = oReader.ReadInt16()
            dAmount = oReader.ReadDouble()
            sDescription = ""
            ' The first stored transaction also sets OpeningBalance. For example, amounts 10000
            ' then -500 give OpeningBalance 10000; only the first transaction is described as
            ' "Opening balance" and the second gets an empty description.
            If nIndex = 0 Then
                oAccount.OpeningBalance = dAmount
                sDescription = "Opening balance"
            End If
            oAccount.AddTransaction(dTransDate, nTransType, dAmount, sDescription)
        Next

        Return oAccount

    End Function

    ''' <summary>
    ''' Adds an AccountName column to sTable and fills it by matching each row's AccountNumber and
    ''' Brokerage against the three account collections. It then drops AccountNumber and rebuilds
    ''' the primary key with AccountName in its place. The Select Case blocks handle Accounts,
    ''' OpenOrders, HistoricalOrders, OpenPositions, HistoricalPositions and TradePlans.
    ''' </summary>
    Private Sub ChangeAccountNumberToAccountName4G(ByVal oDatabase As dao.Database, ByVal sTable As String, ByVal colPaperAccounts As IAccountCollection, ByVal colLabAccounts As IAccountCollection, ByVal colGameAccounts As IAccountCollection)
        Dim sql As String
        Dim nIndex As Int32
        Dim bFound As Boolean

        Dim oTable As dao.TableDef = oDatabase.TableDefs.Item(sTable)

        ' Add the account name column
        CreateDBField(oTable, "AccountName", dao.DataTypeEnum.dbText, False, "")
        ' Tables other than the six listed get the column without a description.
        Select Case sTable
            Case "Accounts"
                SetDBFieldDescription(oTable.Fields("AccountName"), "The account name.")
            Case "OpenOrders", "HistoricalOrders"
                SetDBFieldDescription(oTable.Fields("AccountName"), "The account name of the order.")
            Case "OpenPositions", "HistoricalPositions"
                SetDBFieldDescription(oTable.Fields("AccountName"), "The account name of the position.")
            Case "TradePlans"
                SetDBFieldDescription(oTable.Fields("AccountName"), "The account name the trade plan is under.")
        End Select

        ' Open the table
        sql = "Select [AccountNumber], [AccountName], [Brokerage] From " + sTable
        Dim rs As dao.Recordset = oDatabase.OpenRecordset(sql)

        ' Each row is searched in the Paper, then lab-mode, then game-mode collection. Brokerage
        ' must equal "Paper", "Paper-LabMode" or "Paper-GameMode" exactly, so an account number is
        ' only looked up in the collection for its own brokerage. bFound stops the later searches
        ' once a name is written.
        Do Until rs.EOF
            bFound = False
            ' Edit is opened for every row, but Update runs only when a match writes a name, so
            ' rows with no match move on without a write.
            rs.Edit()

            ' Check the papertrade accounts first
            For nIndex = 0 To colPaperAccounts.NumAccounts - 1
                If colPaperAccounts.Accounts(nIndex).AccountNumber = CStr(rs.Fields("AccountNumber").Value) And CStr(rs.Fields("Brokerage").Value) = "Paper" Then
                    rs.Fields("AccountName").Value = colPaperAccounts.Accounts(nIndex).AccountName
                    rs.Update()
                    bFound = True
                    Exit For
                End If
            Next

            ' Then the lab mode accounts
            If Not bFound Then
                For nIndex = 0 To colLabAccounts.NumAccounts - 1
                    If colLabAccounts.Accounts(nIndex).AccountNumber = CStr(rs.Fields("AccountNumber").Value) And CStr(rs.Fields("Brokerage").Value) = "Paper-LabMode" Then
                        rs.Fields("AccountName").Value = colLabAccounts.Accounts(nIndex).AccountName
                        rs.Update()
                        bFound = True
                        Exit For
                    End If
                Next
            End If

            ' Then the game mode accounts
            If Not bFound Then
                For nIndex = 0 To colGameAccounts.NumAccounts - 1
                    If colGameAccounts.Accounts(nIndex).AccountNumber = CStr(rs.Fields("AccountNumber").Value) And CStr(rs.Fields("Brokerage").Value) = "Paper-GameMode" Then
                        rs.Fields("AccountName").Value = colGameAccounts.Accounts(nIndex).AccountName
                        rs.Update()
                        bFound = True
                        Exit For
                    End If
                Next
            End If

            rs.MoveNext()
        Loop
        ' The recordset is closed before the schema statements run, so the table is not held open
        ' while its structure changes.
        rs.Close()

        ' Remove the primary key
        sql = "Drop Index PrimaryKey On [" + sTable + "]"
        ' The old PrimaryKey index is dropped first, then AccountNumber, and a key is built only
        ' afterwards, because the new key reuses the index name PrimaryKey and needs it free.
        oDatabase.Execute(sql)

        ' Delete the account number field
        sql = "Alter Table [" + sTable + "] Drop [AccountNumber]"
        oDatabase.Execute(sql)

        ' Add the new primary key
        Select Case sTable
            Case "Accounts"
                sql = "Alter Table [" + sTable + "] Add Primary Key ([Brokerage], [AccountName]) PrimaryKey"
            Case "OpenOrders"
                sql = "Alter Table [" + sTable + "] Add Primary Key ([Brokerage], [AccountName], [OrderNumber], [Symbol], [Country], [Exchange], [SymbolType], [Date]) PrimaryKey"
            Case "HistoricalOrders"
                sql = "Alter Table [" + sTable + "] Add Primary Key ([Brokerage], [AccountName], [OrderNumber], [Symbol], [Country], [Exchange], [SymbolType], [Date], [Event]) PrimaryKey"
            Case "OpenPositions"
                sql = "Alter Table [" + sTable + "] Add Primary Key ([Brokerage], [AccountName], [Symbol], [Country], [Exchange], [SymbolType]) PrimaryKey"
            Case "HistoricalPositions"
                sql = "Alter Table [" + sTable + "] Add Primary Key ([Brokerage], [AccountName], [Symbol], [Country], [Exchange], [SymbolType], [EntryDate]) PrimaryKey"
            Case "TradePlans"
                sql = "Alter Table [" + sTable + "] Add Primary Key ([Brokerage], [AccountName], [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression]) PrimaryKey"
        End Select
        oDatabase.Execute(sql)

        ' Release objects
        oTable = Nothing
    End Sub

#End Region

#Region "Version 2006 PR5A Updates"

    ''' <summary>
    ''' Runs the PR5A upgrade and returns the new version through the ByRef sVersion. Trade plans
    ''' are updated first. UpdateOrders5A then runs for each of the three paper brokerages, once
    ''' with False and once with True. Last, the Version row is updated and ProcessMajor is cleared.
    ''' </summary>
    Private Sub UpdateTo2006PR5A(ByVal oDatabase As dao.Database, ByVal oOTUtility As ZenveLor.IOTUtility, ByRef sVersion As String)
        Dim sql As String

        sVersion = "2006 PR5A"

        ' Update the stuff for the 2006 PR5A build
        UpdateActivePlans5A(oDatabase, oOTUtility)
        UpdateOrders5A(oDatabase, "Paper", False)
        UpdateOrders5A(oDatabase, "Paper", True)
        UpdateOrders5A(oDatabase, "Paper-LabMode", False)
        UpdateOrders5A(oDatabase, "Paper-LabMode", True)
        UpdateOrders5A(oDatabase, "Paper-GameMode", False)
        UpdateOrders5A(oDatabase, "Paper-GameMode", True)

        ' Update the engine version
        sql = "Update [Version] Set [Number] = '" + SQLFixup(sVersion) + "'"
        oDatabase.Execute(sql)

        ' Clear the major process name
        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Rewrites every TradePlans blob so that each entry order of an order-bearing condition gets a
    ''' time limit. The plan's identity comes from the row's columns, not from the blob.
    ''' </summary>
    Private Sub UpdateActivePlans5A(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility)
        Dim sql As String

        sql = "Select [AccountName], [Symbol], [Country], [Exchange], [SymbolType], " + _
                "       [Periodicity], [Compression], [TradePlanData] From [TradePlans]"
        Dim rs As dao.Recordset = oDatabase.OpenRecordset(sql, dao.RecordsetTypeEnum.dbOpenDynaset)

        Dim sAccountNumber As String, sSymbol As String, sCountry As String, sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Int16
        Dim oReader As BinaryReader

        Dim oTradePlan As ITradePlan
        Dim oTradeStep As ITradeStep
        Dim oCondition As ITradeCondition
        Dim oOrder As ITradePlanOrder

        Do Until rs.EOF
            ' The AccountName column is held in sAccountNumber and passed on as the plan's account
            ' name.
            sAccountNumber = rs.Fields("AccountName").Value
            sSymbol = rs.Fields("Symbol").Value
            sCountry = rs.Fields("Country").Value
            sExchange = rs.Fields("Exchange").Value
            nSymbolType = rs.Fields("SymbolType").Value
            nPeriodicity = rs.Fields("Periodicity").Value
            nCompression = rs.Fields("Compression").Value
            oReader = CDBUtils.ReadBinaryData(rs.Fields("TradePlanData"))
            ' The plan is decoded and rewritten only when ReadBinaryData returns a reader; other
            ' rows are left untouched.
            If oReader IsNot Nothing Then
                oTradePlan = New VTTradePlanEngine110.CTradePlan
                TradePlanFromBinary5A(sAccountNumber, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTradePlan)
                oReader.Close()

                ' Set the time limit for all orders
                For Each oTradeStep In oTradePlan.Steps
                    For Each oCondition In oTradeStep.Conditions
                        If oCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or oCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                            For Each oOrder In oCondition.Orders
                                oOrder.TimeLimit = 5
                            Next
                        End If
                    Next
                Next

                ' As with positions, Edit brackets the blob write and Update commits it before
                ' moving on.
                rs.Edit()
                TradePlanToBinary5A(oTradePlan, rs.Fields("TradePlanData"))
                rs.Update()
            End If
            rs.MoveNext()
        Loop
        rs.Close()
    End Sub

    ''' <summary>
    ''' Fills oTradePlan with its identity from the caller's row values and its state and steps from
    ''' the blob. The reads are Started, CurrentStep, PreviousStep, InitialQuantity, the step count,
    ''' then each step, in the same order that TradePlanToBinary5A writes them.
    ''' </summary>
    Private Sub TradePlanFromBinary5A(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
        ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16, _
        ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader, ByRef oTradePlan As ZenveLor.ITradePlan)
        Dim nIndex As Int32, nNumSteps As Int32
        Dim oStep As ITradeStep

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression
        oTradePlan.Started = oReader.ReadBoolean()
        oTradePlan.CurrentStep = oReader.ReadInt32()
        oTradePlan.PreviousStep = oReader.ReadInt32()
        oTradePlan.InitialQuantity = oReader.ReadSingle()

        nNumSteps = oReader.ReadInt32()
        ' Steps are read in stored order and appended, so CurrentStep and PreviousStep keep
        ' referring to the same positions.
        For nIndex = 0 To nNumSteps - 1
            oStep = New VTTradePlanEngine110.CTradeStep
            TradeStepFromBinary5A(oReader, oOTUtility, oStep)
            oTradePlan.AddTradeStep(oStep)
        Next
    End Sub

    ''' <summary>
    ''' Encodes the plan in the layout TradePlanFromBinary5A reads. Identity fields are not written
    ''' because they live in the table's columns. The bytes are built in a memory stream and then
    ''' appended to the field.
    ''' </summary>
    Private Sub TradePlanToBinary5A(ByVal oTradePlan As ZenveLor.ITradePlan, ByVal oField As dao.Field)
        Dim oStream As MemoryStream = New MemoryStream
        Dim oWriter As BinaryWriter = New BinaryWriter(oStream)

        oWriter.Write(oTradePlan.Started)
        oWriter.Write(oTradePlan.CurrentStep)
        oWriter.Write(oTradePlan.PreviousStep)
        oWriter.Write(oTradePlan.InitialQuantity)

        ' The step count goes before the steps so the reader knows how many to decode.
        oWriter.Write(oTradePlan.Steps.Count)
        Dim oStep As ZenveLor.ITradeStep
        For Each oStep In oTradePlan.Steps
            TradeStepToBinary5A(oStep, oWriter)
        Next

        CDBUtils.AppendBinaryData(oStream, oField)

        ' The writer is closed only after its stream has been appended to the field.
        oWriter.Close()
    End Sub

    ''' <summary>
    ''' Decodes one step. The two leading values are read into locals only to advance the reader,
    ''' and the conditions follow the two dates.
    ''' </summary>
    Private Sub TradeStepFromBinary5A(ByVal oReader As BinaryReader, ByVal oOTUtility As ZenveLor.IOTUtility, ByRef oTradeStep As ZenveLor.ITradeStep)
        Dim nNumConditions As Int32, nIndex As Int32
        Dim oCondition As ZenveLor.ITradeCondition

        Dim dQuantityClosing As Single = oReader.ReadSingle()
        Dim bTimedProfitTaking As Boolean = oReader.ReadBoolean()
        oTradeStep.Started = oReader.ReadBoolean()
        oTradeStep.Completed = oReader.ReadBoolean()
        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble())
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble())

        nNumConditions = oReader.ReadInt32()
        For nIndex = 0 To nNumConditions - 1
            oCondition = New VTTradePlanEngine110.CTradeCondition
            TradeConditionFromBinary5A(oReader, oOTUtility, oCondition)
            oTradeStep.Conditions.Add(oCondition)
        Next

        ' No need to read in the transaction plans that were generated for this step
    End Sub

    ''' <summary>
    ''' Writes a step in the layout TradeStepFromBinary5A reads. Zeros go into the two leading slots
    ''' so the later fields keep their positions.
    ''' </summary>
    Private Sub TradeStepToBinary5A(ByVal oTradeStep As ZenveLor.ITradeStep, ByVal oWriter As BinaryWriter)
        oWriter.Write(CType(0, Single))                             ' Used to be Quantity to close for timed profit taking
        oWriter.Write(CType(0, Boolean))                            ' Used to be Timed profit taking true/false
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)

        Dim oCondition As ZenveLor.ITradeCondition
        ' Undefined conditions are not written, and the count must equal the records that follow,
        ' so it is computed in a first pass. For example, 3 conditions with 1 undefined writes 2
        ' and then the 2 defined records.
        Dim nNumConditions As Int32 = 0
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nNumConditions += 1
        Next
        oWriter.Write(nNumConditions)
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined Then
                ' Don't save conditions without a type
            Else
                TradeConditionToBinary5A(oCondition, oWriter)
            End If
        Next

        ' No need to save the transaction plans that were generated for this step
    End Sub

    ''' <summary>
    ''' Decodes one condition in this order: its type, its virtual type, an entry order for Order or
    ''' Both, and a stop block for Virtual or Both when the virtual type is Stop. Trailing state
    ''' fields follow. The stop is resolved by name against the stops collection obtained from
    ''' oOTUtility.
    ''' </summary>
    Private Sub TradeConditionFromBinary5A(ByVal oReader As BinaryReader, ByVal oOTUtility As ZenveLor.IOTUtility, ByRef oTradeCondition As ZenveLor.ITradeCondition)
        Dim sName As String, nNumParameters As Int32
        Dim nNumStopParameters As Int32, nStopParameterName As String
        Dim nIndex As Int32, nNumChars As Int16
        Dim aStopNames As SortedList = oOTUtility.GetSDKCollection(ZenveLor.IOTUtility.enuSDKCollectionType.enuStops)
        Dim nParameterValue As Single

        oTradeCondition.ConditionType = oReader.ReadInt16()
        oTradeCondition.VirtualType = oReader.ReadInt16()

        ' Entry orders
        If oTradeCondition.ConditionType = ZenveLor.ITradeCondition.enuConditionType.enuOrder Or _
            oTradeCondition.ConditionType = ZenveLor.ITradeCondition.enuConditionType.enuBoth Then
            ' One entry order is stored per condition; it is added first and then filled in place
            ' at index 0.
            oTradeCondition.Orders.Add(New CTradePlanOrder)
            OrderDetailsFromBinary5A(oReader, oTradeCondition.Orders(0))
        End If

        ' Stop
        If oTradeCondition.ConditionType = ZenveLor.ITradeCondition.enuConditionType.enuVirtual Or _
            oTradeCondition.ConditionType = ZenveLor.ITradeCondition.enuConditionType.enuBoth Then
            ' Stop data is present only when VirtualType is Stop; for other virtual types nothing
            ' stop-related is read.
            If oTradeCondition.VirtualType = ZenveLor.ITradeCondition.enuVirtualType.enuStop Then
                ' Names are prefixed by a single length byte, so a stored name holds at most 255
                ' characters.
                nNumChars = oReader.ReadByte()
                sName = oReader.ReadChars(nNumChars)
                nNumParameters = oReader.ReadInt32()
                ' A stop is created only when the stored name is a key of the stops collection;
                ' the value stored under that key is what CreateStop receives.
                If aStopNames.ContainsKey(sName) Then
                    oTradeCondition.Stop = oOTUtility.CreateStop(CType(aStopNames.Item(sName), String))
                End If

                ' Set the stop values
                If oTradeCondition.Stop IsNot Nothing AndAlso oTradeCondition.Stop.Compiled Then
                    ' Parameters are matched by position. A stored value is applied only when its
                    ' name equals, ignoring case, the stop's parameter name at the same index;
                    ' otherwise it is read and dropped.
                    For nIndex = 0 To nNumParameters - 1
                        nNumChars = oReader.ReadByte()
                        nStopParameterName = oReader.ReadChars(nNumChars)
                        nParameterValue = oReader.ReadSingle()
                        If StrComp(nStopParameterName, oTradeCondition.Stop.ParameterName(nIndex), CompareMethod.Text) = 0 Then
                            oTradeCondition.Stop.ParameterValue(nIndex) = nParameterValue
                        End If
                    Next
                    oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean()
                    oTradeCondition.Stop.Unit = oReader.ReadInt16()
                Else
                    ' When the stop is unknown or not compiled, it is cleared and the condition is
                    ' downgraded. Both becomes Order and keeps its entry order; Virtual becomes
                    ' Undefined, which TradeStepToBinary5A then leaves out when saving.
                    oTradeCondition.Stop = Nothing

                    ' Set the condition to just entry order if it is stop profit and stop loss
                    If oTradeCondition.ConditionType = ZenveLor.ITradeCondition.enuConditionType.enuBoth Then
                        oTradeCondition.ConditionType = ZenveLor.ITradeCondition.enuConditionType.enuOrder
                    Else
                        oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
                    End If

                    ' The parameter names, values, close-price flag and unit are consumed without
                    ' being used, so the reader lands on the trailing fields exactly as it does in
                    ' the other branch.
                    For nIndex = 0 To nNumParameters - 1
                        nNumChars = oReader.ReadByte()
                        oReader.ReadChars(nNumChars)
                        oReader.ReadSingle()
                    Next
                    oReader.ReadBoolean()
                    oReader.ReadInt16()
                End If
            End If
        End If
        ' These trailing fields are read for every condition, whatever its type.
        oTradeCondition.ModifiedEntry = oReader.ReadDouble()
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble())
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble())
        oTradeCondition.ConditionMet = oReader.ReadBoolean()
        oTradeCondition.Satisfied = oReader.ReadBoolean()
        oTradeCondition.NextStep = oReader.ReadInt32()
    End Sub
#End Region

End Module
