' Migrates binary records stored in a DAO database from older layouts to newer ones. Each blob
' field is decoded with a version-specific reader, a few values are adjusted, and the result is
' written back into the same row. For the 5B step, UpdateTo2006PR5B calls UpdateOrders5B and
' UpdatePositions5B on the open and historical tables of three paper brokerages and then stamps
' the Version table. The 5D step rewrites every TradePlans row by decoding the plan, its steps and
' their conditions, then serializing the plan again. Every reader consumes the stream strictly in
' field order, so each read, including discarded ones, must match the stored layout byte for byte.
#Region "Imports"
Imports System.IO
Imports ZenveLor
Imports SyvaNo
Imports VTTradePlanEngine110
Imports VelnoMex
Imports VelnoMex.CDBUtils

#End Region

Partial Module modDBUpdates

#Region " Update To 2006 PR 5A "

    ''' <summary>
    ''' Fills an existing trade-plan order from the reader in a fixed sequence: three Boolean flags,
    ''' the route, token and number strings, four Int16 codes, two Single quantities, then offsets,
    ''' dates and prices. Values that are read and dropped still advance the stream. Removing any
    ''' read shifts every field after it and corrupts the rest of the decode.
    ''' </summary>
    Private Sub OrderDetailsFromBinary5A(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean
        oTradePlanOrder.OrderRoute = CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderToken = CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderNumber = CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderEvent = oBin.ReadInt16
        oTradePlanOrder.OrderAction = oBin.ReadInt16
        oTradePlanOrder.OrderType = oBin.ReadInt16
        oTradePlanOrder.OrderTIF = oBin.ReadInt16
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        ' This Int32 is read only to move past it, and the value is not kept.
        oBin.ReadInt32()
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        ' The Double read here, and the three after StopOffset, are skipped in the same way, so
        ' StopOffsetDirection lines up with its stored bytes.
        oBin.ReadDouble()
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        oBin.ReadDouble()
        oBin.ReadDouble()
        oBin.ReadDouble()
        oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
        oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
        ' Dates are stored as OLE Automation doubles. The integer part counts days and the
        ' fraction is the time of day, so a value ending in .5 converts to noon.
        oTradePlanOrder.DateSubmitted = DateTime.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = DateTime.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        ' A route stored as "Dalriza" is replaced with "Default" in any letter case, since
        ' vbTextCompare ignores case; any other route is kept as read.
        If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", vbTextCompare) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If
    End Sub

    ''' <summary>
    ''' Rewrites every order blob of one brokerage in either the historical or the open orders
    ''' table. Each row is decoded with the 5A layout, TimeLimit is set, and the order is re-encoded
    ''' with OrderToBinary5A into the same field. The commission, slippage and calculation-method
    ''' variables only receive what OrderFromBinary5A leaves in them, and only the account is passed
    ''' on to the writer.
    ''' </summary>
    Private Sub UpdateOrders5A(ByVal oDatabase As DAO.Database, ByVal sBroker As String, ByVal bHistorical As Boolean)

        Dim sSQL As String
        Dim sTable As String
        Dim oRecordset As DAO.Recordset
        Dim oReader As BinaryReader
        Dim oWriter As BinaryWriter
        Dim oOutStream As MemoryStream
        Dim oOrder As ZenveLor.IOrder
        Dim nCommisionType As ZenveLor.enuCalculationMethod
        Dim dEntryCommission As Double
        Dim dExitCommission As Double
        Dim dSlippage As Double
        Dim oAccount As ZenveLor.IAccount

        ' The flag picks one of two fixed table names; for example, True selects HistoricalOrders.
        If bHistorical = True Then
            sTable = "HistoricalOrders"
        Else
            sTable = "OpenOrders"
        End If

        ' The table name always comes from the two literals above. Only the broker value passes
        ' through SQLFixup before it is placed inside the quoted literal.
        sSQL = "Select [OrderData] From [" & sTable & "]" & _
                " Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        ' A dynaset is opened so that Edit and Update can write the new blob back into the row
        ' being read.
        oRecordset = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Do While oRecordset.EOF = False
            oReader = ReadBinaryData(oRecordset.Fields("OrderData"))
            oOrder = OrderFromBinary5A(oReader, nCommisionType, dEntryCommission, dExitCommission, dSlippage, oAccount)
            ' The reader is closed as soon as decoding ends, before the replacement blob is built.
            oReader.Close()
            oReader = Nothing
            ' Every order in these rows gets TimeLimit 5, whatever it held before. The 5A read
            ' layout has no TimeLimit field, whereas OrderFromBinary5B reads one as an Int32.
            oOrder.TimeLimit = 5
            oOutStream = New MemoryStream
            oWriter = New BinaryWriter(oOutStream)
            OrderToBinary5A(oOrder, oAccount, oWriter)
            ' Edit must come before the field is written and Update must follow it. MoveNext comes
            ' only after the row is saved.
            oRecordset.Edit()
            AppendBinaryData(oOutStream, oRecordset.Fields("OrderData"))
            oRecordset.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
            ' Closing the BinaryWriter also closes its MemoryStream, so this happens only after
            ' AppendBinaryData has taken the stream contents.
            oWriter.Close()
            oOutStream = Nothing
            oWriter = Nothing
            oRecordset.MoveNext()
        Loop
        oRecordset.Close()
        oRecordset = Nothing
    End Sub

    ''' <summary>
    ''' Reads one order in the 5A layout, with its account block first and the order fields after
    ''' it. The result is returned through the function name. The commission, slippage and
    ''' calculation-method parameters are ByRef but never assigned here, so the caller's variables
    ''' keep whatever they held.
    ''' </summary>
    Private Function OrderFromBinary5A(ByVal oReader As BinaryReader, _
                                       ByRef nCommissionType As enuCalculationMethod, _
                                       ByRef dEntryCommission As Double, _
                                       ByRef dExitCommission As Double, _
                                       ByRef dSlippage As Double, _
                                       ByRef oAccount As IAccount) As ZenveLor.IOrder

        ' The account is read first because its bytes come before the order's in the blob; the
        ' caller receives it through the ByRef parameter.
        oAccount = AccountFromBinary5A(oReader)
        OrderFromBinary5A = New COrder
        OrderFromBinary5A.Symbol = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5A.Country = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5A.Exchange = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5A.SymbolType = oReader.ReadInt16
        OrderFromBinary5A.Periodicity = oReader.ReadInt16
        OrderFromBinary5A.Compression = oReader.ReadInt16
        OrderFromBinary5A.OrderNumber = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5A.Token = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5A.Message = CBinaryUtils.StringFromBinary(oReader)
        ' Three strings between Message and Route are read and discarded to keep the position in
        ' the stream.
        CBinaryUtils.StringFromBinary(oReader)
        CBinaryUtils.StringFromBinary(oReader)
        CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5A.Route = CBinaryUtils.StringFromBinary(oReader)
        ' The Int16 codes are cast to the enums without a range check, so a stored number outside
        ' an enum is kept as that number.
        OrderFromBinary5A.OrderAction = CType(oReader.ReadInt16, ZenveLor.IOrder.enuOrderAction)
        OrderFromBinary5A.OrderType = CType(oReader.ReadInt16, ZenveLor.IOrder.enuOrderType)
        OrderFromBinary5A.OrderEvent = CType(oReader.ReadInt16, ZenveLor.IOrder.enuOrderEvent)
        OrderFromBinary5A.TimeInForce = CType(oReader.ReadInt16, ZenveLor.IOrder.enuTimeInForce)
        ' One Int16 between TimeInForce and Acknowledged is skipped.
        oReader.ReadInt16()
        OrderFromBinary5A.Acknowledged = oReader.ReadBoolean
        OrderFromBinary5A.OrderDate = DateTime.FromOADate(oReader.ReadDouble)
        OrderFromBinary5A.ExecutionDate = DateTime.FromOADate(oReader.ReadDouble)
        OrderFromBinary5A.OrderAtTime = DateTime.FromOADate(oReader.ReadDouble)
        OrderFromBinary5A.PriceFactor = oReader.ReadDouble
        OrderFromBinary5A.Margin = oReader.ReadDouble
        OrderFromBinary5A.LastPrice = oReader.ReadDouble
        OrderFromBinary5A.LimitPrice = oReader.ReadDouble
        OrderFromBinary5A.StopPrice = oReader.ReadDouble
        OrderFromBinary5A.Quantity = oReader.ReadSingle
        OrderFromBinary5A.QuantityFilled = oReader.ReadSingle
        OrderFromBinary5A.Commission = oReader.ReadDouble
        OrderFromBinary5A.Submitted = oReader.ReadBoolean
    End Function

    ''' <summary>
    ''' This version knows how to pull up an account in Version 5A
    ''' </summary>
    Private Function AccountFromBinary5A(ByVal oReader As BinaryReader) As ZenveLor.IAccount

        Dim nTransactions As Integer
        Dim i As Integer
        Dim oCommissions As ICommissions

        ' Reads, in order: five identity strings, the type and default flag, the commission block,
        ' sixteen balance and counter fields, and finally a counted list of transactions.
        AccountFromBinary5A = New CAccount
        AccountFromBinary5A.AccountName = CBinaryUtils.StringFromBinary(oReader)
        AccountFromBinary5A.AccountNumber = CBinaryUtils.StringFromBinary(oReader)
        AccountFromBinary5A.Bank = CBinaryUtils.StringFromBinary(oReader)
        AccountFromBinary5A.Branch = CBinaryUtils.StringFromBinary(oReader)
        AccountFromBinary5A.CustomerInfo = CBinaryUtils.StringFromBinary(oReader)
        AccountFromBinary5A.AccountType = oReader.ReadInt16
        AccountFromBinary5A.DefaultAccount = oReader.ReadBoolean
        ' Commission values are collected in oCommissions and passed to the account with a single
        ' SetCommissions call once the whole block has been read, before Credit.
        oCommissions.CommissionStocks = oReader.ReadDouble
        oCommissions.CommissionTypeStocks = oReader.ReadInt16
        oCommissions.CommissionReferenceStocks = oReader.ReadInt16
        oCommissions.IncrementalCommissionEnabled = oReader.ReadBoolean
        oCommissions.IncrementalCommission = oReader.ReadDouble
        oCommissions.IncrementalCommissionType = oReader.ReadInt16
        oCommissions.IncrementalCommissionLimit = oReader.ReadInt32
        oCommissions.MaxCommissionEnabled = oReader.ReadBoolean
        oCommissions.MaxCommission = oReader.ReadDouble
        oCommissions.MaxCommissionType = oReader.ReadInt16
        oCommissions.MinCommissionEnabled = oReader.ReadBoolean
        oCommissions.MinCommission = oReader.ReadDouble
        oCommissions.CommissionFunds = oReader.ReadDouble
        oCommissions.CommissionTypeFunds = oReader.ReadInt16
        ' A Double and an Int16 between the funds and futures commissions are read and dropped.
        oReader.ReadDouble()
        oReader.ReadInt16()
        oCommissions.CommissionFutures = oReader.ReadDouble
        oCommissions.CommissionTypeFutures = oReader.ReadInt16
        oCommissions.CommissionReferenceFutures = oReader.ReadInt16
        AccountFromBinary5A.Commissions.SetCommissions(oCommissions)
        AccountFromBinary5A.Credit = oReader.ReadDouble
        AccountFromBinary5A.CurrentCash = oReader.ReadDouble
        AccountFromBinary5A.CurrentBP = oReader.ReadDouble
        AccountFromBinary5A.CurrentEquity = oReader.ReadDouble
        AccountFromBinary5A.LongPositionsValue = oReader.ReadDouble
        AccountFromBinary5A.ShortPositionsValue = oReader.ReadDouble
        AccountFromBinary5A.CurrentExcess = oReader.ReadDouble
        AccountFromBinary5A.RealizedPL = oReader.ReadDouble
        AccountFromBinary5A.Margin = oReader.ReadDouble
        AccountFromBinary5A.MorningBP = oReader.ReadDouble
        AccountFromBinary5A.MorningCash = oReader.ReadDouble
        AccountFromBinary5A.MorningEquity = oReader.ReadDouble
        AccountFromBinary5A.MorningExcess = oReader.ReadDouble
        AccountFromBinary5A.MorningOvernightBP = oReader.ReadDouble
        AccountFromBinary5A.OpeningBalance = oReader.ReadDouble
        AccountFromBinary5A.QuantityToday = oReader.ReadSingle
        AccountFromBinary5A.TaxType = oReader.ReadInt16
        AccountFromBinary5A.TradesToday = oReader.ReadInt32
        AccountFromBinary5A.RequireNotificationConfirmation = oReader.ReadBoolean

        ' The Int32 count drives a 0 To n-1 loop, so a count of zero or less adds no transactions.
        ' For example, a count of 2 reads two groups, each made of a date double, an Int16, a
        ' Double and a string.
        nTransactions = oReader.ReadInt32
        For i = 0 To nTransactions - 1
            ' VB evaluates arguments left to right, which is what makes the four reads inside this
            ' call take their fields in stored order.
            AccountFromBinary5A.AddTransaction(DateTime.FromOADate(oReader.ReadDouble), _
                                                oReader.ReadInt16, _
                                                oReader.ReadDouble, _
                                                CBinaryUtils.StringFromBinary(oReader))

        Next
    End Function

#End Region

#Region "Update To 2006 PR5B"

    ''' <summary>
    ''' Runs the 5B migration. It shows a progress message, sets the ByRef version so the caller
    ''' sees "2006 PR5B", rewrites orders and then positions, stores the version and clears the
    ''' message. Any exception from a row leaves the Version table at its previous number, because
    ''' the version is written last.
    ''' </summary>
    Private Sub UpdateTo2006PR5B(ByVal oDatabase As DAO.Database, ByRef sVersion As String)

        Dim sSQL As String
        goProcess.ProcessMajor = TL("Updating Orders and Positions Structure.")
        sVersion = "2006 PR5B"

#Region "Orders"

        ' Each brokerage is handled twice: first its open table, then its historical table.
        UpdateOrders5B(oDatabase, "Paper", False)
        UpdateOrders5B(oDatabase, "Paper", True)

        UpdateOrders5B(oDatabase, "Paper-LabMode", False)
        UpdateOrders5B(oDatabase, "Paper-LabMode", True)

        UpdateOrders5B(oDatabase, "Paper-GameMode", False)
        UpdateOrders5B(oDatabase, "Paper-GameMode", True)

#End Region

#Region " Positions "


        UpdatePositions5B(oDatabase, "Paper", False)
        UpdatePositions5B(oDatabase, "Paper", True)

        UpdatePositions5B(oDatabase, "Paper-LabMode", False)
        UpdatePositions5B(oDatabase, "Paper-LabMode", True)

        UpdatePositions5B(oDatabase, "Paper-GameMode", False)
        UpdatePositions5B(oDatabase, "Paper-GameMode", True)

#End Region

        ' The Update has no Where clause, so every row in the Version table receives the new
        ' number.
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)
        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Rewrites the order blobs of one brokerage in the 5B layout. Each row is decoded, the bar
    ''' dates are filled from the order's own dates, and the result is written back with
    ''' OrderToBinary5B in the same Edit, append and Update sequence as UpdateOrders5A.
    ''' </summary>
    Private Sub UpdateOrders5B(ByVal oDatabase As DAO.Database, ByVal sBroker As String, ByVal bHistorical As Boolean)

        Dim sSQL As String
        Dim sTable As String
        Dim oRecordset As DAO.Recordset
        Dim oReader As BinaryReader
        Dim oWriter As BinaryWriter
        Dim oOutStream As MemoryStream
        Dim oOrder As ZenveLor.IOrder
        Dim oAccount As ZenveLor.IAccount

        If bHistorical = True Then
            sTable = "HistoricalOrders"
        Else
            sTable = "OpenOrders"
        End If

        sSQL = "Select [OrderData] From [" & sTable & "]" & _
                " Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        oRecordset = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Do While oRecordset.EOF = False
            oReader = ReadBinaryData(oRecordset.Fields("OrderData"))
            ' oAccount is filled through the ByRef parameter and passed on to the writer together
            ' with the order.
            oOrder = OrderFromBinary5B(oReader, oAccount)
            oReader.Close()
            oReader = Nothing
            ' The new bar-date fields start as copies of the order and execution dates already
            ' stored, so migrated orders get values taken from their own data.
            oOrder.BarSubmittedDate = oOrder.OrderDate
            oOrder.BarExecutedDate = oOrder.ExecutionDate

            oOutStream = New MemoryStream
            oWriter = New BinaryWriter(oOutStream)
            OrderToBinary5B(oOrder, oAccount, oWriter)
            oRecordset.Edit()
            AppendBinaryData(oOutStream, oRecordset.Fields("OrderData"))
            oRecordset.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
            oWriter.Close()
            oOutStream = Nothing
            oWriter = Nothing
            oRecordset.MoveNext()
        Loop
        oRecordset.Close()
        oRecordset = Nothing
    End Sub

    ''' <summary>
    ''' Rewrites position blobs for one brokerage in the open or historical positions table. It
    ''' decodes each row with PositionFromBinary5B, copies entry and exit dates into the bar-date
    ''' fields, and writes the row back with PositionToBinary5B.
    ''' </summary>
    Private Sub UpdatePositions5B(ByVal oDatabase As DAO.Database, ByVal sBroker As String, ByVal bHistorical As Boolean)

        Dim sSQL As String
        Dim sTable As String
        Dim oRecordset As DAO.Recordset
        Dim oReader As BinaryReader
        Dim oWriter As BinaryWriter
        Dim oOutStream As MemoryStream
        Dim oPosition As ZenveLor.IPosition
        Dim oAccount As ZenveLor.IAccount

        If bHistorical = True Then
            sTable = "HistoricalPositions"
        Else
            sTable = "OpenPositions"
        End If

        sSQL = "Select [PositionData] From [" & sTable & "]" & _
                " Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        oRecordset = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Do While oRecordset.EOF = False
            oReader = ReadBinaryData(oRecordset.Fields("PositionData"))
            oPosition = PositionFromBinary5B(oReader, oAccount)
            oReader.Close()
            oReader = Nothing
            ' BarEntryDate and BarExitDate take the stored entry and exit dates, the same way
            ' orders get their bar dates above.
            oPosition.BarEntryDate = oPosition.EntryDate
            oPosition.BarExitDate = oPosition.ExitDate

            oOutStream = New MemoryStream
            oWriter = New BinaryWriter(oOutStream)
            PositionToBinary5B(oPosition, oAccount, oWriter)
            oRecordset.Edit()
            AppendBinaryData(oOutStream, oRecordset.Fields("PositionData"))
            oRecordset.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
            oWriter.Close()
            oOutStream = Nothing
            oWriter = Nothing
            oRecordset.MoveNext()
        Loop
        oRecordset.Close()
        oRecordset = Nothing
    End Sub
    ''' <summary>
    ''' This version knows how to pull up an account in Version 5B
    ''' </summary>
    Private Function AccountFromBinary5B(ByVal oReader As BinaryReader) As ZenveLor.IAccount

        Dim nTransactions As Integer
        Dim i As Integer
        Dim oCommissions As ICommissions

        ' Reads the same field sequence as AccountFromBinary5A, skipped Double and Int16 included.
        ' A change to one reader does not carry over to the other.
        AccountFromBinary5B = New CAccount
        AccountFromBinary5B.AccountName = CBinaryUtils.StringFromBinary(oReader)
        AccountFromBinary5B.AccountNumber = CBinaryUtils.StringFromBinary(oReader)
        AccountFromBinary5B.Bank = CBinaryUtils.StringFromBinary(oReader)
        AccountFromBinary5B.Branch = CBinaryUtils.StringFromBinary(oReader)
        AccountFromBinary5B.CustomerInfo = CBinaryUtils.StringFromBinary(oReader)
        AccountFromBinary5B.AccountType = oReader.ReadInt16
        AccountFromBinary5B.DefaultAccount = oReader.ReadBoolean
        oCommissions.CommissionStocks = oReader.ReadDouble
        oCommissions.CommissionTypeStocks = oReader.ReadInt16
        oCommissions.CommissionReferenceStocks = oReader.ReadInt16
        oCommissions.IncrementalCommissionEnabled = oReader.ReadBoolean
        oCommissions.IncrementalCommission = oReader.ReadDouble
        oCommissions.IncrementalCommissionType = oReader.ReadInt16
        oCommissions.IncrementalCommissionLimit = oReader.ReadInt32
        oCommissions.MaxCommissionEnabled = oReader.ReadBoolean
        oCommissions.MaxCommission = oReader.ReadDouble
        oCommissions.MaxCommissionType = oReader.ReadInt16
        oCommissions.MinCommissionEnabled = oReader.ReadBoolean
        oCommissions.MinCommission = oReader.ReadDouble
        oCommissions.CommissionFunds = oReader.ReadDouble
        oCommissions.CommissionTypeFunds = oReader.ReadInt16
        oReader.ReadDouble()
        oReader.ReadInt16()
        oCommissions.CommissionFutures = oReader.ReadDouble
        oCommissions.CommissionTypeFutures = oReader.ReadInt16
        oCommissions.CommissionReferenceFutures = oReader.ReadInt16
        AccountFromBinary5B.Commissions.SetCommissions(oCommissions)
        AccountFromBinary5B.Credit = oReader.ReadDouble
        AccountFromBinary5B.CurrentCash = oReader.ReadDouble
        AccountFromBinary5B.CurrentBP = oReader.ReadDouble
        AccountFromBinary5B.CurrentEquity = oReader.ReadDouble
        AccountFromBinary5B.LongPositionsValue = oReader.ReadDouble
        AccountFromBinary5B.ShortPositionsValue = oReader.ReadDouble
        AccountFromBinary5B.CurrentExcess = oReader.ReadDouble
        AccountFromBinary5B.RealizedPL = oReader.ReadDouble
        AccountFromBinary5B.Margin = oReader.ReadDouble
        AccountFromBinary5B.MorningBP = oReader.ReadDouble
        AccountFromBinary5B.MorningCash = oReader.ReadDouble
        AccountFromBinary5B.MorningEquity = oReader.ReadDouble
        AccountFromBinary5B.MorningExcess = oReader.ReadDouble
        AccountFromBinary5B.MorningOvernightBP = oReader.ReadDouble
        AccountFromBinary5B.OpeningBalance = oReader.ReadDouble
        AccountFromBinary5B.QuantityToday = oReader.ReadSingle
        AccountFromBinary5B.TaxType = oReader.ReadInt16
        AccountFromBinary5B.TradesToday = oReader.ReadInt32
        AccountFromBinary5B.RequireNotificationConfirmation = oReader.ReadBoolean

        ' A count of zero or less runs the loop zero times. Each transaction is a date double, an
        ' Int16, a Double and a string, read left to right as the arguments are evaluated.
        nTransactions = oReader.ReadInt32
        For i = 0 To nTransactions - 1
            AccountFromBinary5B.AddTransaction(DateTime.FromOADate(oReader.ReadDouble), _
                                                oReader.ReadInt16, _
                                                oReader.ReadDouble, _
                                                CBinaryUtils.StringFromBinary(oReader))

        Next
    End Function

    ''' <summary>
    ''' Reads an order in the 5B layout. Unlike the 5A reader, it copies the account name onto the
    ''' order, assigns the Int16 codes without CType, and reads an Int32 TimeLimit after the skipped
    ''' Int16.
    ''' </summary>
    Private Function OrderFromBinary5B(ByVal oReader As BinaryReader, _
                                       ByRef oAccount As ZenveLor.IAccount) As ZenveLor.IOrder

        OrderFromBinary5B = New COrder
        ' The account block still has to be read before any order field, because it comes first in
        ' the blob.
        oAccount = AccountFromBinary5B(oReader)
        ' The order carries the account's name so that it stays linked to the account after
        ' re-encoding.
        OrderFromBinary5B.AccountName = oAccount.AccountName
        OrderFromBinary5B.Symbol = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5B.Country = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5B.Exchange = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5B.SymbolType = oReader.ReadInt16
        OrderFromBinary5B.Periodicity = oReader.ReadInt16
        OrderFromBinary5B.Compression = oReader.ReadInt16
        OrderFromBinary5B.OrderNumber = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5B.Token = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5B.Message = CBinaryUtils.StringFromBinary(oReader)
        CBinaryUtils.StringFromBinary(oReader)
        CBinaryUtils.StringFromBinary(oReader)
        CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5B.Route = CBinaryUtils.StringFromBinary(oReader)
        OrderFromBinary5B.OrderAction = oReader.ReadInt16
        OrderFromBinary5B.OrderType = oReader.ReadInt16
        OrderFromBinary5B.OrderEvent = oReader.ReadInt16
        OrderFromBinary5B.TimeInForce = oReader.ReadInt16
        oReader.ReadInt16()
        ' TimeLimit sits between the skipped Int16 and Acknowledged. This field is what makes the
        ' 5B layout four bytes longer than the 5A one at this point.
        OrderFromBinary5B.TimeLimit = oReader.ReadInt32
        OrderFromBinary5B.Acknowledged = oReader.ReadBoolean
        OrderFromBinary5B.OrderDate = DateTime.FromOADate(oReader.ReadDouble)
        OrderFromBinary5B.ExecutionDate = DateTime.FromOADate(oReader.ReadDouble)
        OrderFromBinary5B.OrderAtTime = DateTime.FromOADate(oReader.ReadDouble)
        OrderFromBinary5B.PriceFactor = oReader.ReadDouble
        OrderFromBinary5B.Margin = oReader.ReadDouble
        OrderFromBinary5B.LastPrice = oReader.ReadDouble
        OrderFromBinary5B.LimitPrice = oReader.ReadDouble
        OrderFromBinary5B.StopPrice = oReader.ReadDouble
        OrderFromBinary5B.Quantity = oReader.ReadSingle
        OrderFromBinary5B.QuantityFilled = oReader.ReadSingle
        OrderFromBinary5B.Commission = oReader.ReadDouble
        OrderFromBinary5B.Submitted = oReader.ReadBoolean

    End Function

    ''' <summary>
    ''' Reads a position in the 5B layout: the account block, then symbol identity, dates,
    ''' quantities, prices, profit and loss, a memo, and a counted list of transactions. The account
    ''' goes back to the caller through the ByRef parameter.
    ''' </summary>
    Private Function PositionFromBinary5B(ByVal oReader As BinaryReader, _
                                        ByRef oAccount As ZenveLor.IAccount) As ZenveLor.IPosition

        Dim i As Integer
        Dim nTransactions As Integer
        Dim tTransaction As ZenveLor.IPosition.TypePositionTransaction

        PositionFromBinary5B = New CPosition
        oAccount = AccountFromBinary5B(oReader)
        PositionFromBinary5B.Symbol = CBinaryUtils.StringFromBinary(oReader)
        PositionFromBinary5B.Country = CBinaryUtils.StringFromBinary(oReader)
        PositionFromBinary5B.Exchange = CBinaryUtils.StringFromBinary(oReader)
        ' SymbolType and Periodicity are cast to their enums without a range check, while
        ' Compression stays a plain Int16.
        PositionFromBinary5B.SymbolType = CType(oReader.ReadInt16, ZenveLor.enuSymbolType)
        PositionFromBinary5B.Periodicity = CType(oReader.ReadInt16, ZenveLor.enuPeriodicity)
        PositionFromBinary5B.Compression = oReader.ReadInt16
        PositionFromBinary5B.EntryDate = DateTime.FromOADate(oReader.ReadDouble())
        PositionFromBinary5B.ExitDate = DateTime.FromOADate(oReader.ReadDouble())
        PositionFromBinary5B.CloseableQuantity = oReader.ReadSingle
        PositionFromBinary5B.PendingBuyQuantity = oReader.ReadSingle
        PositionFromBinary5B.PendingSellQuantity = oReader.ReadSingle
        PositionFromBinary5B.PriceFactor = oReader.ReadDouble
        PositionFromBinary5B.Margin = oReader.ReadDouble
        PositionFromBinary5B.EntryPrice = oReader.ReadDouble
        PositionFromBinary5B.ExitPrice = oReader.ReadDouble
        ' One Double between ExitPrice and CurrentPL is read and discarded.
        oReader.ReadDouble()
        PositionFromBinary5B.CurrentPL = oReader.ReadDouble
        PositionFromBinary5B.RealizedPL = oReader.ReadDouble
        PositionFromBinary5B.CurrentCommission = oReader.ReadDouble
        PositionFromBinary5B.LastPrice = oReader.ReadDouble
        PositionFromBinary5B.Memo = CBinaryUtils.StringFromBinary(oReader)

        ' With n transactions the loop runs n times, and zero runs it none. Each record is 38
        ' bytes: an 8-byte date, two 2-byte codes, a 4-byte Single and three 8-byte Doubles.
        nTransactions = oReader.ReadInt32
        For i = 0 To nTransactions - 1
            ' The same tTransaction structure is reused on every pass, and each field read here is
            ' overwritten before it is used.
            tTransaction.dTransDate = DateTime.FromOADate(oReader.ReadDouble)
            tTransaction.nOrderAction = oReader.ReadInt16
            tTransaction.nOrderType = oReader.ReadInt16
            tTransaction.fQuantity = oReader.ReadSingle
            tTransaction.dPrice = oReader.ReadDouble
            tTransaction.dCommission = oReader.ReadDouble
            tTransaction.dAmount = oReader.ReadDouble

            ' Each stored transaction is added with an empty first argument and False as the
            ' fifth, in the order it appears in the stream.
            PositionFromBinary5B.AddTransaction("", tTransaction.dTransDate, _
                                                tTransaction.nOrderAction, _
                                                tTransaction.nOrderType, False, _
                                                tTransaction.fQuantity, _
                                                tTransaction.dPrice, _
                                                tTransaction.dCommission, _
                                                tTransaction.dFees, _
                                                tTransaction.dAmount)
        Next

    End Function

#End Region

#Region "Update To 2006 PR5D"
    ''' <summary>
    ''' Runs the 5D migration. It sets the ByRef version to "2006 PR5D", rewrites every trade plan,
    ''' stores the version in all Version rows and clears the progress message.
    ''' </summary>
    Private Sub UpdateTo2006PR5D(ByVal oDatabase As DAO.Database, ByVal oOTUtility As ZenveLor.IOTUtility, ByRef sVersion As String)
        Dim sSQL As String
        sVersion = "2006 PR5D"
        UpdateActivePlans5D(oDatabase, oOTUtility)
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)
        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    '''Simply re-write the trade plans in TradePlans table...
    ''' </summary>
    Private Sub UpdateActivePlans5D(ByVal oDatabase As DAO.Database, ByVal oOTUtility As ZenveLor.IOTUtility)
        Dim sSQL As String
        Dim oRecordset As DAO.Recordset
        Dim oReader As BinaryReader
        Dim oTradePlan As ITradePlan
        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As ZenveLor.enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short

        ' The key columns are read together with the blob, because the plan's account, symbol and
        ' chart settings are taken from these columns, not from the blob.
        sSQL = "Select [AccountName], [Symbol], [Country], [Exchange], [SymbolType]," & _
               "        [Periodicity], [Compression], [TradePlanData] From [TradePlans]"
        oRecordset = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Do While oRecordset.EOF = False
            sAccountName = CStr(oRecordset.Fields("AccountName").Value)
            sSymbol = CStr(oRecordset.Fields("Symbol").Value)
            sCountry = CStr(oRecordset.Fields("Country").Value)
            sExchange = CStr(oRecordset.Fields("Exchange").Value)
            ' The column values go through CInt and are then stored as enum values. CShort is used
            ' for Compression to match its Short type.
            nSymbolType = CInt(oRecordset.Fields("SymbolType").Value)
            nPeriodicity = CInt(oRecordset.Fields("Periodicity").Value)
            nCompression = CShort(oRecordset.Fields("Compression").Value)
            oReader = ReadBinaryData(oRecordset.Fields("TradePlanData"))
            ' When ReadBinaryData returns Nothing, the row is left unchanged and the loop moves to
            ' the next one.
            If oReader IsNot Nothing Then
                ' A new CTradePlan is made for each row so that steps from one plan never build up
                ' on another.
                oTradePlan = New VTTradePlanEngine110.CTradePlan
                TradePlanFromBinary5D(sAccountName, sSymbol, sCountry, sExchange, _
                                        nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTradePlan)
                oReader.Close()
                ' The field write in TradePlanToBinary5D happens between Edit and Update; Update
                ' commits it.
                oRecordset.Edit()
                TradePlanToBinary5D(oTradePlan, oRecordset.Fields("TradePlanData"))
                oRecordset.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
            End If
            oRecordset.MoveNext()
        Loop
        oRecordset.Close()
        oRecordset = Nothing

    End Sub

    ''' <summary>
    ''' Fills the given plan with identity from the column values, then with Started, CurrentStep,
    ''' PreviousStep and InitialQuantity from the blob. It then reads a counted list of steps, each
    ''' built by TradeStepFromBinary5D and appended in stored order, so step positions match the
    ''' stream. oTradePlan must already be an instance, because it is only filled here.
    ''' </summary>
    Private Sub TradePlanFromBinary5D(ByVal sAccountName As String, _
                                      ByVal sSymbol As String, _
                                      ByVal sCountry As String, _
                                      ByVal sExchange As String, _
                                      ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                      ByVal nPeriodicity As enuPeriodicity, _
                                      ByVal nCompression As Short, _
                                      ByVal oOTUtility As ZenveLor.IOTUtility, _
                                      ByVal oReader As BinaryReader, _
                                      ByRef oTradePlan As ITradePlan)
        Dim i As Integer
        Dim nSteps As Integer
        Dim oStep As ITradeStep

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        oTradePlan.Started = oReader.ReadBoolean
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle

        ' A step count of zero leaves the plan with no steps, and a negative count does the same.
        nSteps = oReader.ReadInt32
        For i = 0 To nSteps - 1
            oStep = New CTradeStep
            TradeStepFromBinary5D(oReader, oOTUtility, oStep)
            oTradePlan.AddTradeStep(oStep)
        Next
    End Sub

    ''' <summary>
    ''' Serializes a plan into a new MemoryStream and stores it in the field through
    ''' AppendBinaryData. The layout is a leading string, Started, CurrentStep, PreviousStep,
    ''' InitialQuantity, the step count and each step from TradeStepToBinary5D. The caller must have
    ''' called Edit on the row and must call Update afterwards.
    ''' </summary>
    Private Sub TradePlanToBinary5D(ByRef oTradePlan As ITradePlan, ByVal oField As DAO.Field)
        Dim oOutStream As MemoryStream
        Dim oWriter As BinaryWriter
        Dim oStep As ITradeStep

        oOutStream = New MemoryStream
        oWriter = New BinaryWriter(oOutStream)

        'We store the old unused account name here for backwards compatibility
        oWriter.Write("Default")

        oWriter.Write(oTradePlan.Started)
        oWriter.Write(oTradePlan.CurrentStep)
        oWriter.Write(oTradePlan.PreviousStep)
        oWriter.Write(oTradePlan.InitialQuantity)
        ' The count is written before the steps so that the reading side knows how many steps
        ' follow.
        oWriter.Write(oTradePlan.Steps.Count)
        For Each oStep In oTradePlan.Steps
            TradeStepToBinary5D(oStep, oWriter)
        Next
        ' The stream is handed to AppendBinaryData before the writer is closed, because closing
        ' the writer also closes the MemoryStream.
        AppendBinaryData(oOutStream, oField)

        oWriter.Close()
    End Sub

    ''' <summary>
    ''' Fills a step from the reader. It skips two leading values, reads the started and completed
    ''' flags and their OLE Automation dates, then reads a counted list of conditions. Each
    ''' condition is decoded by TradeConditionFromBinary5D with oOTUtility and appended in stored
    ''' order.
    ''' </summary>
    Private Sub TradeStepFromBinary5D(ByVal oReader As BinaryReader, _
                                    ByVal oOTUtility As ZenveLor.IOTUtility, _
                                    ByRef oTradeStep As ITradeStep)
        Dim i As Integer
        Dim nConditions As Integer
        Dim oCondition As ITradeCondition

        'We read the Obsolete entry quantity here
        oReader.ReadSingle()
        'We discard the Obsolete IsPosting flag here
        oReader.ReadBoolean()

        ' The flags come before the dates, in the order they were stored.
        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = DateTime.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = DateTime.FromOADate(oReader.ReadDouble)

        ' With a count of zero the step keeps an empty Conditions collection.
        nConditions = oReader.ReadInt32

        For i = 0 To nConditions - 1
            ' A fresh CTradeCondition is created on every pass, so each entry added to Conditions
            ' is a separate object.
            oCondition = New CTradeCondition
            TradeConditionFromBinary5D(oReader, oOTUtility, oCondition)
            oTradeStep.Conditions.Add(oCondition)
        Next

    End Sub

#End Region

End Module
