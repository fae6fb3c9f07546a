' Migrates the brokerage database through the 2006 PR4 series of format changes by reading binary
' blobs for positions, orders and accounts in an older layout and writing them back in a newer
' one. Each step selects one broker's rows, turns each blob into an object with a FromBinary
' reader, serializes that object again into a MemoryStream, and copies those bytes into the same
' field inside an Edit/Update pair. The version steps (PR4B, PR4C, PR4G) each finish by stamping
' the Version table and passing the new number back through the ByRef sVersion. In PR4G the three
' account collections are loaded first because every later order and position rewrite looks
' accounts up in them. The account-number-to-name changes run only after those rewrites.
Imports System.IO
Imports VB = Microsoft.VisualBasic

Imports dao
Imports ZenveLor
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize

Imports SyvaNo
Imports SyvaNo.CBinaryUtils

Imports VelnoMex
Imports VelnoMex.CDBUtils
Imports VelnoMex.modDBUtils

Partial Module modDBUpdates

    '**********************************
    '**********************************
    '** Update to 2006PR4 (Save memory bug fix)
    '**********************************
    '**********************************
    Private Sub UpdatePositions4A(oDatabase As Database, sBroker As String, bHistorical As Boolean)
        ' Rewrites every position blob of one broker in either the historical or the open
        ' positions table. All rows are read and decoded into memory first, and the cursor is
        ' closed before anything is written. Each position is then written back through its own
        ' keyed query.
        Dim rs As Recordset
        Dim sSQL As String
        Dim sTableName As String
        Dim SymbolData As System.IO.BinaryReader
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim colAccounts As IAccountCollection
        Dim dEntryCommission As Double
        Dim dExitCommission As Double
        Dim dSlippage As Double
        Dim nCommissionType As enuCalculationMethod
        Dim colHistPositions As List(Of IPosition)
        Dim colOpenPositions As List(Of IPosition)
        Dim colAccountNumbers As List(Of String)
        Dim nIndex As Integer
        Dim oAccount As IAccount

        If (bHistorical) Then
            sTableName = "HistoricalPositions"
        Else
            sTableName = "OpenPositions"
        End If

        ' Only one of the two position lists is filled in a given call, and index i of that list
        ' pairs with index i of colAccountNumbers, so both must be appended in the same loop pass.
        colAccounts = New SyvaNo.CAccountCollection
        colHistPositions = New List(Of IPosition)
        colOpenPositions = New List(Of IPosition)
        colAccountNumbers = New List(Of String)
        ' When the broker has no loaded accounts the test below fails, and the table is neither
        ' read nor changed.
        Call LoadAccountData4A(colAccounts, oDatabase, sBroker, False)

        If (colAccounts.NumAccounts > 0) Then
            sSQL = "Select * From [" & sTableName & "] " & _
                    "Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
            ' The forward-only cursor is used only for reading. The edits happen later through
            ' separate dynaset queries, after this recordset is closed.
            rs = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
            Do Until rs.EOF
                sSymbol = rs.Fields("Symbol").Value
                sCountry = rs.Fields("Country").Value
                sExchange = rs.Fields("Exchange").Value
                nSymbolType = rs.Fields("SymbolType").Value
                nPeriodicity = rs.Fields("Periodicity").Value
                nCompression = rs.Fields("Compression").Value
                ' ReadBinaryData gives a reader over the stored blob. PositionFromBinary4A takes
                ' all of its fields from that reader and the row's key columns, so the reader can
                ' be closed once the position is built.
                SymbolData = ReadBinaryData(rs.Fields("PositionData"))
                If (bHistorical) Then
                    colHistPositions.Add(PositionFromBinary4A(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, SymbolData))
                Else
                    colOpenPositions.Add(PositionFromBinary4A(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, SymbolData))
                End If
                ' The account number comes from the row column, not from the blob, and is added
                ' right after the position so the two lists stay aligned.
                colAccountNumbers.Add(CStr(rs.Fields("AccountNumber").Value))
                SymbolData.Close()

                rs.MoveNext()
            Loop
            rs.Close()
            rs = Nothing

            ' Each position is written only to the account whose row it came from. The update
            ' query filters on AccountNumber, so only rows stored under that account change and
            ' the rest are left as they are.
            If (bHistorical) Then
                For nIndex = 0 To colHistPositions.Count - 1
                    ' Positions are looked up by the account number recorded for their row. When
                    ' the lookup returns Nothing the position is skipped and its row keeps its old
                    ' blob.
                    oAccount = colAccounts(colAccountNumbers(nIndex))
                    If (oAccount IsNot Nothing) Then
                        Call UpdateHistoricalPosition4A(colHistPositions(nIndex), oAccount, sTableName, sBroker, oDatabase, nCommissionType, dEntryCommission, dExitCommission, dSlippage)
                    End If
                Next
            Else
                For nIndex = 0 To colOpenPositions.Count - 1
                    oAccount = colAccounts(colAccountNumbers(nIndex))
                    If (oAccount IsNot Nothing) Then
                        Call UpdateOpenPosition4A(colOpenPositions(nIndex), oAccount, sTableName, sBroker, oDatabase, nCommissionType, dEntryCommission, dExitCommission, dSlippage)
                    End If
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Replaces the blob of one open-position row and also refreshes its Periodicity and
    ''' Compression columns from the position. The row is matched on broker, account number, symbol,
    ''' country, exchange and symbol type. When no row matches, nothing is written.
    ''' </summary>
    Private Sub UpdateOpenPosition4A(oPosition As IPosition, _
                                     oAccount As IAccount, _
                                     sTable As String, _
                                     sBroker As String, _
                                     oDatabase As DAO.Database, _
                                     nCommissionType As enuCalculationMethod, _
                                     dEntryCommission As Double, _
                                     dExitCommission As Double, _
                                     dSlippage As Double)


        Dim rs As Recordset
        Dim oMemoryStream As MemoryStream
        Dim oWriter As BinaryWriter
        Dim sSQL As String

        ' The key has no date, so if several rows match these conditions only the first row
        ' returned is edited.
        sSQL = "Select [Periodicity], [Compression], [PositionData] From " & _
               "[" & sTable & "] Where [Brokerage] = '" & SQLFixup(sBroker) & _
               "' AND       [AccountNumber] = '" & SQLFixup(oAccount.AccountNumber) & _
               "' AND       [Symbol] = '" & SQLFixup(oPosition.Symbol) & _
               "' AND       [Country] = '" & SQLFixup(oPosition.Country) & _
               "' AND       [Exchange] = '" & SQLFixup(oPosition.Exchange) & _
               "' AND       [SymbolType] = " & oPosition.SymbolType

        ' A dynaset is needed here because the row is changed through Edit/Update.
        rs = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        If (rs.EOF = False) Then
            ' The new bytes are fully serialized into memory before Edit is called, and
            ' AppendBinaryData then copies the stream into the PositionData field.
            oMemoryStream = New MemoryStream()
            oWriter = New BinaryWriter(oMemoryStream)
            Call PositionToBinary4A(oPosition, oAccount, oWriter)

            rs.Edit()
            rs.Fields("Periodicity").Value = oPosition.Periodicity
            rs.Fields("Compression").Value = oPosition.Compression
            AppendBinaryData(oMemoryStream, rs.Fields("PositionData"))
            rs.Update(UpdateTypeEnum.dbUpdateRegular, False)
            ' Closing the writer also closes the MemoryStream under it. This has to happen after
            ' AppendBinaryData has used the stream.
            oWriter.Close()
        End If

        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Works the same way as the open-position update but rewrites only PositionData. The extra
    ''' EntryDate condition picks one row among historical rows that share the other key values.
    ''' </summary>
    Private Sub UpdateHistoricalPosition4A(oPosition As IPosition, _
                                           oAccount As IAccount, _
                                           sTable As String, _
                                           sBroker As String, _
                                           oDatabase As DAO.Database, _
                                           nCommissionType As enuCalculationMethod, _
                                           dEntryCommission As Double, _
                                           dExitCommission As Double, _
                                           dSlippage As Double)
        Dim rs As Recordset
        Dim sSQL As String
        Dim oMemoryStream As MemoryStream
        Dim oWriter As BinaryWriter

        sSQL = "Select [PositionData] From [" & sTable & "] Where [Brokerage] = '" & SQLFixup(sBroker) & _
                "' AND       [AccountNumber] = '" & SQLFixup(oAccount.AccountNumber) & _
                "' AND       [Symbol] = '" & SQLFixup(oPosition.Symbol) & _
                "' AND       [Country] = '" & SQLFixup(oPosition.Country) & _
                "' AND       [Exchange] = '" & SQLFixup(oPosition.Exchange) & _
                "' AND       [SymbolType] = " & oPosition.SymbolType & _
                " AND       [EntryDate] = #" & DateFormatToUS(oPosition.EntryDate) & "#"

        rs = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        If (rs.EOF = False) Then
            oMemoryStream = New MemoryStream()
            oWriter = New BinaryWriter(oMemoryStream)
            Call PositionToBinary4A(oPosition, oAccount, oWriter)

            rs.Edit()
            AppendBinaryData(oMemoryStream, rs.Fields("PositionData"))
            rs.Update(UpdateTypeEnum.dbUpdateRegular, False)
            oWriter.Close()
        End If

        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Builds a position from the old blob layout. Symbol, country, exchange, symbol type,
    ''' periodicity and compression come from the row, and everything else comes from the reader.
    ''' The reads must follow the stored byte order exactly, because one read of the wrong size
    ''' shifts every field after it.
    ''' </summary>
    Private Function PositionFromBinary4A(sSymbol As String, _
                                          sCountry As String, _
                                          sExchange As String, _
                                          nSymbolType As enuSymbolType, _
                                          nPeriodicity As enuPeriodicity, _
                                          nCompression As Short, _
                                          oReader As BinaryReader) As IPosition

        Dim nTransactions As Integer
        Dim nLoop As Integer
        Dim tTransaction As IPosition.typePositionTransaction
        Dim sBroker As String
        Dim sAccountNumber As String
        Dim oPosition As IPosition

        ' The first three strings are read only to move the reader past them.
        Call StringFromBinary(oReader)
        Call StringFromBinary(oReader)
        Call StringFromBinary(oReader)
        sBroker = StringFromBinary(oReader)
        sAccountNumber = StringFromBinary(oReader)

        oPosition = New CPosition
        oPosition.Symbol = sSymbol
        oPosition.Country = sCountry
        oPosition.Exchange = sExchange
        oPosition.SymbolType = nSymbolType
        oPosition.Periodicity = nPeriodicity
        oPosition.Compression = nCompression

        ' Dates are stored as OLE Automation doubles, where the whole part counts days and the
        ' fraction is the time of day. For example, 2.25 is 06:00 two days after the base day.
        oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble())
        oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble())

        ' Quantities are stored as 4-byte Singles, while prices, margin and P/L are 8-byte
        ' Doubles.
        oPosition.CloseableQuantity = oReader.ReadSingle()
        oPosition.PendingBuyQuantity = oReader.ReadSingle()
        oPosition.PendingSellQuantity = oReader.ReadSingle()

        oPosition.PriceFactor = oReader.ReadDouble
        oPosition.Margin = oReader.ReadDouble()
        oPosition.EntryPrice = oReader.ReadDouble()
        oPosition.ExitPrice = oReader.ReadDouble()
        ' This double sits between ExitPrice and CurrentPL. It is read and dropped so that the
        ' following reads stay aligned.
        Call oReader.ReadDouble()
        oPosition.CurrentPL = oReader.ReadDouble()
        oPosition.RealizedPL = oReader.ReadDouble()

        ' A 32-bit count comes first, then each transaction takes 24 bytes: a date double, two
        ' Int16 codes, a Single quantity and a Double amount. A count of zero adds no
        ' transactions.
        nTransactions = oReader.ReadInt32
        For nLoop = 0 To nTransactions - 1
            tTransaction.dTransDate = Date.FromOADate(oReader.ReadDouble())
            tTransaction.nOrderAction = oReader.ReadInt16()
            tTransaction.nOrderType = oReader.ReadInt16()
            tTransaction.fQuantity = oReader.ReadSingle()
            ' tTransaction is reused on every pass, so price and commission are reset here to keep
            ' values from leaking out of the previous transaction.
            tTransaction.dPrice = 0
            tTransaction.dCommission = 0
            tTransaction.dAmount = oReader.ReadDouble()

            ' The old layout has no price per transaction. The first transaction takes EntryPrice,
            ' the last takes ExitPrice, and any in between keep 0. With three transactions the
            ' prices are EntryPrice, 0, ExitPrice. With only one, the first branch applies and it
            ' gets EntryPrice.
            If (nLoop = 0) Then
                tTransaction.dPrice = oPosition.EntryPrice
            ElseIf (nLoop = nTransactions - 1) Then
                tTransaction.dPrice = oPosition.ExitPrice
            End If

            Call oPosition.AddTransaction("", _
                                          tTransaction.dTransDate, _
                                          tTransaction.nOrderAction, _
                                          tTransaction.nOrderType, _
                                          False, _
                                          tTransaction.fQuantity, _
                                          tTransaction.dPrice, _
                                          tTransaction.dCommission, _
                                          tTransaction.dFees, _
                                          tTransaction.dAmount)
        Next

        Return oPosition
    End Function

    '**********************************
    '**********************************
    '** Update to 2006 PR4B (Default Broker Edit)
    '**********************************
    '**********************************
    Private Sub UpdateTo2006PR4B(oDatabase As Database, ByRef sVersion As String)
        ' Sets the default broker to "Paper" in the settings table kept inside this database, then
        ' records the new version both in the Version table and in the caller's sVersion.
        Dim sSQL As String

        Dim oINI As CIni

        oINI = New CIni(oDatabase.Name, "INI")

        sVersion = "2006 PR4B"
        oINI.SaveData("Brokerage Settings", "Default Broker", "Paper")
        ' The INI object is disposed before the Version update runs, so its work on the database
        ' is finished first.
        oINI.Dispose()

        ' The UPDATE has no WHERE clause, so every row of the Version table receives the new
        ' number.
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)
    End Sub

    '**********************************
    '**********************************
    '** Update to 2006 PR4C (Order Field Changes)
    '**********************************
    '**********************************
    Private Sub UpdateTo2006PR4C(oDatabase As Database, ByRef sVersion As String)
        ' Rewrites the open and historical order blobs for each of the three paper brokers, six
        ' calls in all. ProcessMajor shows the step while it runs and is cleared at the end.
        Dim sSQL As String

        goProcess.ProcessMajor = TL("Updating Orders Structure.")
        sVersion = "2006 PR4C"

        '**********************************
        '**********************************
        'Make changes to Orders table
        '**********************************
        '**********************************
        Call UpdateOrders4C(oDatabase, "Paper", False)
        Call UpdateOrders4C(oDatabase, "Paper", True)
        Call UpdateOrders4C(oDatabase, "Paper-LabMode", False)
        Call UpdateOrders4C(oDatabase, "Paper-LabMode", True)
        Call UpdateOrders4C(oDatabase, "Paper-GameMode", False)
        Call UpdateOrders4C(oDatabase, "Paper-GameMode", True)

        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""
    End Sub

    ''' <summary>
    ''' Decodes each order row of one broker in the old layout and writes it back in the new one.
    ''' OrderFromBinary4C also returns the embedded account and its commission values through the
    ''' ByRef locals, and OrderToBinary4C receives exactly those values. They are overwritten for
    ''' every row.
    ''' </summary>
    Private Sub UpdateOrders4C(oDatabase As Database, sBroker As String, bHistorical As Boolean)
        Dim rs As Recordset
        Dim sSQL As String
        Dim sTableName As String
        Dim oAccount As IAccount
        Dim oOrder As IOrder
        Dim dEntryCommission As Double
        Dim dExitCommission As Double
        Dim dSlippage As Double
        Dim nCommissionType As enuCalculationMethod
        Dim data As MemoryStream
        Dim writer As BinaryWriter
        Dim oReader As BinaryReader

        If (bHistorical) Then
            sTableName = "HistoricalOrders"
        Else
            sTableName = "OpenOrders"
        End If

        sSQL = "Select [OrderData] From " & _
               "[" & sTableName & "] Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        ' A dynaset is opened because each row is edited in place while the loop moves through it.
        rs = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        Do Until rs.EOF
            oReader = ReadBinaryData(rs.Fields("OrderData"))
            oOrder = OrderFromBinary4C(oReader, nCommissionType, dEntryCommission, _
                                       dExitCommission, dSlippage, oAccount)
            ' The reader for the old bytes is closed before the new bytes are built, and the new
            ' bytes replace the field contents within the same row edit.
            oReader.Close()
            oReader = Nothing

            data = New MemoryStream
            writer = New BinaryWriter(data)
            Call OrderToBinary4C(oOrder, oAccount, writer, nCommissionType, _
                                dEntryCommission, dExitCommission, dSlippage)

            rs.Edit()
            AppendBinaryData(data, rs.Fields("OrderData"))
            rs.Update(UpdateTypeEnum.dbUpdateRegular, False)
            writer.Close()
            data = Nothing
            writer = Nothing

            rs.MoveNext()
        Loop
        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' An order blob starts with a complete embedded account block, which AccountFromBinary4C must
    ''' consume first. The order fields follow in a fixed order. The account and its commission
    ''' settings are handed back to the caller through the ByRef parameters.
    ''' </summary>
    Private Function OrderFromBinary4C(oReader As BinaryReader, _
                                ByRef nCommissionType As enuCalculationMethod, _
                                ByRef dEntryCommission As Double, _
                                ByRef dExitCommission As Double, _
                                ByRef dSlippage As Double, _
                                ByRef oAccount As IAccount) As IOrder
        Dim oOrder As IOrder

        oOrder = New COrder
        oAccount = AccountFromBinary4C(oReader, nCommissionType, dEntryCommission, dExitCommission, dSlippage)

        oOrder.Symbol = StringFromBinary(oReader)
        oOrder.Country = StringFromBinary(oReader)
        oOrder.Exchange = StringFromBinary(oReader)
        oOrder.SymbolType = oReader.ReadInt16()
        oOrder.Periodicity = oReader.ReadInt16()
        oOrder.Compression = oReader.ReadInt16()
        oOrder.OrderNumber = StringFromBinary(oReader)
        oOrder.Token = StringFromBinary(oReader)
        oOrder.Message = StringFromBinary(oReader)
        ' These three strings lie between Message and Route and are read only to keep the reader
        ' in step.
        Call StringFromBinary(oReader)
        Call StringFromBinary(oReader)
        Call StringFromBinary(oReader)
        oOrder.Route = StringFromBinary(oReader)
        oOrder.OrderAction = oReader.ReadInt16()
        oOrder.OrderType = oReader.ReadInt16()
        oOrder.OrderEvent = oReader.ReadInt16()
        oOrder.TimeInForce = oReader.ReadInt16()

        Call oReader.ReadInt16()        'Replaces To Cover Flag

        oOrder.Acknowledged = oReader.ReadBoolean()
        ' The three order dates are OLE Automation doubles, decoded in the same way as the
        ' position dates.
        oOrder.OrderDate = Date.FromOADate(oReader.ReadDouble())
        oOrder.ExecutionDate = Date.FromOADate(oReader.ReadDouble())
        oOrder.OrderAtTime = Date.FromOADate(oReader.ReadDouble())
        oOrder.PriceFactor = oReader.ReadDouble()
        oOrder.Margin = oReader.ReadDouble()
        oOrder.LastPrice = oReader.ReadDouble()
        oOrder.LimitPrice = oReader.ReadDouble()
        oOrder.StopPrice = oReader.ReadDouble()
        oOrder.Quantity = oReader.ReadSingle()
        oOrder.QuantityFilled = oReader.ReadSingle()

        Return oOrder
    End Function

    ''' <summary>
    ''' Reads the account block of the old layout. Its commission data is only entry commission,
    ''' exit commission and slippage, and from these a new commission structure is built. The entry
    ''' and exit values also go back to the caller for the order writer.
    ''' </summary>
    Private Function AccountFromBinary4C(oReader As BinaryReader, _
                                ByRef nCommissionType As enuCalculationMethod, _
                                ByRef dEntryCommission As Double, _
                                ByRef dExitCommission As Double, _
                                ByRef dSlippage As Double) As IAccount

        Dim nTransactions As Integer
        Dim nLoop As Integer
        Dim oAccount As IAccount
        Dim tCommissions As ICommissions

        oAccount = New CAccount

        oAccount.AccountName = StringFromBinary(oReader)
        oAccount.AccountNumber = StringFromBinary(oReader)
        oAccount.Bank = StringFromBinary(oReader)
        oAccount.Branch = StringFromBinary(oReader)
        oAccount.CustomerInfo = StringFromBinary(oReader)
        oAccount.AccountType = oReader.ReadInt16()
        ' The commission type is not stored on the account. It is only returned through the ByRef
        ' parameter.
        nCommissionType = oReader.ReadInt16()
        oAccount.DefaultAccount = oReader.ReadBoolean()
        dEntryCommission = oReader.ReadDouble()
        dExitCommission = oReader.ReadDouble()
        dSlippage = oReader.ReadDouble()

        ' The stock commission per trade is the average of the old entry and exit values. For
        ' example, entry 10 and exit 6 give (10 + 6) / 2 = 8.
        tCommissions.CommissionStocks = (dEntryCommission + dExitCommission) / 2
        tCommissions.CommissionReferenceStocks = enuCommissionReference.enuTrade

        ' The incremental, maximum, minimum, fund and futures settings below are fixed constants
        ' with no bytes in the blob. Every migrated account gets the same values, and the reader
        ' position does not change.
        tCommissions.IncrementalCommissionEnabled = False
        tCommissions.IncrementalCommission = 0.005
        tCommissions.IncrementalCommissionLimit = 500
        tCommissions.IncrementalCommissionType = enuCalculationMethod.enuCalculationMethodNet

        tCommissions.MaxCommissionEnabled = False
        tCommissions.MaxCommission = 10
        tCommissions.MaxCommissionType = enuCalculationMethod.enuCalculationMethodNet

        tCommissions.MinCommissionEnabled = False
        tCommissions.MinCommission = 1

        tCommissions.CommissionFunds = 0
        tCommissions.CommissionTypeFunds = enuCalculationMethod.enuCalculationMethodNet

        tCommissions.CommissionFutures = 2.0
        tCommissions.CommissionTypeFutures = enuCalculationMethod.enuCalculationMethodNet
        tCommissions.CommissionReferenceFutures = enuCommissionReference.enuTrade

        oAccount.Commissions.SetCommissions(tCommissions)

        ' Every account read here is marked taxable, because the old layout has no tax field.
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
        ' QuantityToday is a 4-byte Single and TradesToday a 4-byte Int32. The transaction count
        ' that follows is another Int32.
        oAccount.QuantityToday = oReader.ReadSingle()
        oAccount.TradesToday = oReader.ReadInt32()

        nTransactions = oReader.ReadInt32()
        For nLoop = 0 To nTransactions - 1
            ' VB evaluates arguments from left to right, so the date double, the Int16 code and
            ' the Double amount are read in stored order. Each entry is 18 bytes.
            oAccount.AddTransaction(Date.FromOADate(oReader.ReadDouble()), oReader.ReadInt16(), oReader.ReadDouble(), "")
        Next

        Return oAccount
    End Function

    '**********************************
    '**********************************
    '** Update to 2006 PR4G (Position Field Changes)
    '**********************************
    '**********************************
    Private Sub UpdateTo2006PR4G(oDatabase As DAO.Database, ByRef sVersion As String)
        ' Runs the account, order, position and notification changes for the three paper brokers.
        ' The order matters: the accounts are loaded first, the order and position blobs are
        ' rewritten next, then the account columns are changed, and the notification tables and
        ' sort settings come last.
        Dim oAccountsReal As IAccountCollection
        Dim oAccountsLab As IAccountCollection
        Dim oAccountsGame As IAccountCollection
        Dim sSQL As String
        Dim oINI As CIni

        goProcess.ProcessMajor = TL("Updating Accounts, Orders and Positions.")
        sVersion = "2006 PR4G"
        ' From this point an error in any call is skipped and execution continues with the next
        ' statement. The version is therefore still stamped when one of the steps fails.
        On Error Resume Next

        '**********************************
        '**********************************
        'Change Orders Account object to use Account
        'Name as part of key and not Account Number
        '**********************************
        '**********************************
        Call UpdateAccounts4G(oDatabase, oAccountsReal, "Paper")
        Call UpdateAccounts4G(oDatabase, oAccountsLab, "Paper-LabMode")
        Call UpdateAccounts4G(oDatabase, oAccountsGame, "Paper-GameMode")

        '**********************************
        '**********************************
        'Make changes to Orders table
        '**********************************
        '**********************************
        Call EditOrderTable2006PR4G(oDatabase, "OpenOrders", oAccountsReal, "Paper")
        Call EditOrderTable2006PR4G(oDatabase, "OpenOrders", oAccountsLab, "Paper-LabMode")
        Call EditOrderTable2006PR4G(oDatabase, "OpenOrders", oAccountsGame, "Paper-GameMode")

        Call EditOrderTable2006PR4G(oDatabase, "HistoricalOrders", oAccountsReal, "Paper")
        Call EditOrderTable2006PR4G(oDatabase, "HistoricalOrders", oAccountsLab, "Paper-LabMode")
        Call EditOrderTable2006PR4G(oDatabase, "HistoricalOrders", oAccountsGame, "Paper-GameMode")

        '**********************************
        '**********************************
        'Make changes to Positions table
        '**********************************
        '**********************************
        Call EditPositionTable2006PR4G(oDatabase, "OpenPositions", oAccountsReal, "Paper")
        Call EditPositionTable2006PR4G(oDatabase, "OpenPositions", oAccountsLab, "Paper-LabMode")
        Call EditPositionTable2006PR4G(oDatabase, "OpenPositions", oAccountsGame, "Paper-GameMode")

        Call EditPositionTable2006PR4G(oDatabase, "HistoricalPositions", oAccountsReal, "Paper")
        Call EditPositionTable2006PR4G(oDatabase, "HistoricalPositions", oAccountsLab, "Paper-LabMode")
        Call EditPositionTable2006PR4G(oDatabase, "HistoricalPositions", oAccountsGame, "Paper-GameMode")

        '**********************************
        '**********************************
        'Make changes to Accounts table
        '**********************************
        '**********************************
        Call ChangeAccountNumberToAccountName4G(oDatabase, "Accounts", oAccountsReal, oAccountsLab, oAccountsGame)
        Call ChangeAccountNumberToAccountName4G(oDatabase, "OpenOrders", oAccountsReal, oAccountsLab, oAccountsGame)
        Call ChangeAccountNumberToAccountName4G(oDatabase, "HistoricalOrders", oAccountsReal, oAccountsLab, oAccountsGame)
        Call ChangeAccountNumberToAccountName4G(oDatabase, "OpenPositions", oAccountsReal, oAccountsLab, oAccountsGame)
        Call ChangeAccountNumberToAccountName4G(oDatabase, "HistoricalPositions", oAccountsReal, oAccountsLab, oAccountsGame)
        Call ChangeAccountNumberToAccountName4G(oDatabase, "TradePlans", oAccountsReal, oAccountsLab, oAccountsGame)

        ' The table list is refreshed so that DAOTableExists sees the tables as they are after the
        ' changes above.
        oDatabase.TableDefs.Refresh()

        '**********************************
        '**********************************
        'Create OpenNotifications table
        '**********************************
        '**********************************
        If (DAOTableExists(oDatabase, "OpenNotifications")) Then
            ' The notification table is dropped and created again, so any rows it held are lost.
            sSQL = "DROP TABLE [OpenNotifications]"
            oDatabase.Execute(sSQL)
        End If

        ' The primary key spans eight columns, ending with AccountName, so notifications are told
        ' apart per account name. HistoricalNotifications below gets the same schema.
        sSQL = "CREATE TABLE [OpenNotifications] (" & _
               "[Brokerage]     TEXT(50) NOT NULL, " & _
               " [OrderNumber]   TEXT(50) NOT NULL, " & _
               " [Symbol]        TEXT(50) NOT NULL, " & _
               " [Country]       TEXT(50) NOT NULL, " & _
               " [Exchange]      TEXT(50) NOT NULL, " & _
               " [SymbolType]    Int NOT NULL, " & _
               " [Date]          Date NOT NULL, " & _
               " [OrderData]     IMAGE, " & _
               " [Periodicity]   Int NOT NULL, " & _
               " [Compression]   Int NOT NULL, " & _
               " [AccountName]   TEXT(255) NOT NULL, " & _
               "Primary Key ([Brokerage], [OrderNumber], " & _
               "             [Symbol], [Country], [Exchange], " & _
               "             [SymbolType], [Date], [AccountName]))"
        oDatabase.Execute(sSQL)

        oDatabase.TableDefs.Refresh()

        If (DAOTableExists(oDatabase, "HistoricalNotifications")) Then
            sSQL = "DROP TABLE [HistoricalNotifications]"
            oDatabase.Execute(sSQL)
        End If

        sSQL = "CREATE TABLE [HistoricalNotifications] (" & _
               "[Brokerage]     TEXT(50) NOT NULL, " & _
               " [OrderNumber]   TEXT(50) NOT NULL, " & _
               " [Symbol]        TEXT(50) NOT NULL, " & _
               " [Country]       TEXT(50) NOT NULL, " & _
               " [Exchange]      TEXT(50) NOT NULL, " & _
               " [SymbolType]    Int NOT NULL, " & _
               " [Date]          Date NOT NULL, " & _
               " [OrderData]     IMAGE, " & _
               " [Periodicity]   Int NOT NULL, " & _
               " [Compression]   Int NOT NULL, " & _
               " [AccountName]   TEXT(255) NOT NULL, " & _
               "Primary Key ([Brokerage], [OrderNumber], " & _
               "             [Symbol], [Country], [Exchange], " & _
               "             [SymbolType], [Date], [AccountName]))"
        oDatabase.Execute(sSQL)

        ' These settings go to the table named by BrokerageDBPath and INITableName, which is not
        ' the oDatabase.Name path used in PR4B. All four sort settings are reset to "Symbol".
        oINI = New CIni(CDBUtils.BrokerageDBPath(), CDBUtils.INITableName())
        oINI.SaveData("OpenPositions Control Settings", "Open Positions Sort", "Symbol")
        oINI.SaveData("Notifications Control Settings", "Open Notifications Sort", "Symbol")
        oINI.SaveData("Notifications Control Settings", "Historical Notifications Sort", "Symbol")
        oINI.SaveData("HistPositions Control Settings", "Hist Positions Sort", "Symbol")
        oINI.Dispose()
        oINI = Nothing

        ' The version is stamped last, after every table and setting change.
        sSQL = "UPDATE [Version] SET [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)
        goProcess.ProcessMajor = ""
    End Sub

    ''' <summary>
    ''' Works in two passes. First it reads all of the broker's accounts in the old layout into
    ''' colAccounts, keyed by the account number taken from the blob. Then it reopens each account's
    ''' row and writes it back with ToBinary in the new layout. The filled collection stays with the
    ''' caller for the later steps.
    ''' </summary>
    Private Sub UpdateAccounts4G(oDatabase As DAO.Database, _
                                 ByRef colAccounts As IAccountCollection, _
                                 sBroker As String)

        Dim sSQL As String
        Dim rs As Recordset
        Dim sAccount As String
        Dim oReader As BinaryReader
        Dim writer As BinaryWriter
        Dim oMemoryStream As MemoryStream
        Dim oAccount As IAccount

        colAccounts = New CAccountCollection
        sSQL = "Select * From Accounts Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        ' The forward-only read finishes and closes before any row is edited, so the second pass
        ' opens its own dynaset for each account.
        rs = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)
        Do Until rs.EOF
            sAccount = rs.Fields("AccountNumber").Value
            oReader = ReadBinaryData(rs.Fields("AccountData"))
            oAccount = AccountFromBinary4G(oReader)
            oReader.Close()
            oReader = Nothing
            ' The key is the account number decoded from the blob, not the row's AccountNumber
            ' column. Later lookups by row number depend on these two matching.
            colAccounts.AddAccount(oAccount.AccountNumber, oAccount)
            rs.MoveNext()
        Loop
        rs.Close()
        rs = Nothing

        For Each oAccount In colAccounts.Accounts
            ' The row is found again by account number and broker. When no row matches, the
            ' account is left unchanged.
            sSQL = "Select * From Accounts Where [AccountNumber] = '" & SQLFixup(oAccount.AccountNumber) & "'" & _
                   " AND [Brokerage] = '" & SQLFixup(sBroker) & "'"
            rs = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
            If (rs.EOF = False) Then
                oMemoryStream = New MemoryStream
                writer = New BinaryWriter(oMemoryStream)
                rs.Edit()
                ' Edit is called before serializing, but the bytes go into memory first and reach
                ' the field only through AppendBinaryData.
                oAccount.ToBinary(writer)
                AppendBinaryData(oMemoryStream, rs.Fields("AccountData"))
                rs.Update(UpdateTypeEnum.dbUpdateRegular, False)
                writer.Close()
                writer = Nothing
                oMemoryStream.Close()
                oMemoryStream = Nothing
                rs.MoveNext()
            End If
            rs.Close()
            rs = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Rewrites each order blob of one broker in the given table. The row's AccountNumber column is
    ''' looked up in the collection that UpdateAccounts4G filled, and the order is decoded in the
    ''' old layout and written again with OrderToBinary4G together with that account.
    ''' </summary>
    Private Sub EditOrderTable2006PR4G(oDatabase As DAO.Database, sTable As String, _
                                       colAccounts As IAccountCollection, sBroker As String)
        Dim sSQL As String
        Dim rs As Recordset
        Dim sAccount As String
        Dim sCountry As String
        Dim oReader As BinaryReader
        Dim writer As BinaryWriter
        Dim oMemoryStream As MemoryStream
        Dim oAccount As IAccount
        Dim oOrder As IOrder
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Integer
        Dim sSymbol As String

        sSQL = "Select * From " & sTable & " Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        rs = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        Do Until rs.EOF
            sAccount = rs.Fields("AccountNumber").Value

            ' When the lookup gives Nothing, the row is skipped and keeps its existing blob.
            oAccount = colAccounts.Account(sAccount)
            If (oAccount Is Nothing = False) Then
                sSymbol = rs.Fields("Symbol").Value
                sCountry = rs.Fields("Country").Value
                sExchange = rs.Fields("Exchange").Value
                nSymbolType = rs.Fields("SymbolType").Value
                nPeriodicity = rs.Fields("Periodicity").Value
                nCompression = CShort(rs.Fields("Compression").Value)

                oReader = ReadBinaryData(rs.Fields("OrderData"))
                oOrder = OrderFromBinary4G(oReader)
                oReader.Close()
                oReader = Nothing

                oMemoryStream = New MemoryStream
                writer = New BinaryWriter(oMemoryStream)
                ' The old reader is closed before Edit, and the new bytes are serialized into
                ' memory and then copied into OrderData within this single edit.
                rs.Edit()
                OrderToBinary4G(oOrder, oAccount, writer)
                AppendBinaryData(oMemoryStream, rs.Fields("OrderData"))
                rs.Update(UpdateTypeEnum.dbUpdateRegular, False)
                writer.Close()
                writer = Nothing
                oMemoryStream.Close()
                oMemoryStream = Nothing
            End If
            ' MoveNext is outside the If, so the loop also advances past rows whose account was
            ' not found.
            rs.MoveNext()
        Loop
        rs.Close()
        rs = Nothing
    End Sub

End Module
