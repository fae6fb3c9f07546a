' Migrates binary-serialized records stored in a DAO database from one stored layout to the next.
' Each update routine opens a dynaset over a table and turns each row's binary column into an
' object, using a reader that consumes fields in a fixed order. It adjusts a few values and writes
' the object back into the same column between Edit and Update. The stored fields carry no tags,
' so every reader must consume exactly the fields, widths and order its matching writer produced,
' or every later field in the stream is misread. UpdateTo2010PR3K and UpdateTo2010PR3L drive the
' trade plan conversion, then prune the Ini table and stamp the Version table.
Imports ZenveLor
Imports VTProcess110
Imports VTReportingEngine110
Imports VTTradePlanEngine110
Imports VelnoMex
Imports SyvaNo

Partial Module modDBUpdates

#Region "2009 PR3A Updates"

#Region "2009 PR3I Updates"

    ''' <summary>
    ''' Rebuilds a position from the PR3J layout in this order: identity strings, symbol settings
    ''' and bar dates, quantities and prices, advisor and memo, a counted list of transactions, and
    ''' for options a trailing contract. Underlyer and aggregate-quantity values are derived here
    ''' rather than read.
    ''' </summary>
    Private Function PositionFromBinary2010PR3J(ByVal oReader As System.IO.BinaryReader) As IPosition

        '****************************************************************************
        'ASSUMPTIONS: The Position data was saved using PositionToBinary
        '
        'RESULTS:     Returns the Position read from binary
        '
        '                 nVersionNumber          As Integer
        '                 sAccountName            As String
        '                 sSymbol                 As String
        '                 sCountry                As String    \ added
        '                 sExchange               As String  / added
        '
        '                 oPos.AccountName = sAccountName
        '                 oPos.ID = sID
        '
        '                 oOrder.Symbol = sSymbol
        '                 oOrder.SymbolType = nSymbolType
        '                 oOrder.Periodicity = nPeriodicity
        '                 oOrder.Compression = nCompression
        '
        '                 nPriceFactor            As Double
        '                 fCloseQty               As Single
        '                 fPendBuyQty             As Single
        '                 fPendSellQty            As Single
        '                 dConfirmEntryPrice      As Double
        '                 dConfirmExitPrice       As Double
        '                 dAdjAvgPrice            As Double
        '                 dConfirmPrice           As Double
        '                 dConfirmCurrentPL       As Double
        '                 dConfirmRealizedPL      As Double
        '                 dConfirmCommission      As Double
        '                 dLastPrice              As Double
        '                 dDateEntered            As Double
        '                 dDateExited             As Double
        '                 fLastConfirmOpenPos     As Single
        '
        '                 nAdvisor                As Integer   \added
        '                 sPositionMemo           As String    / added
        '
        '                 For nLimit = 1 to nRecordCount
        '                     sOrderID As String
        '                     dDateTime As Double
        '                     nAction As Integer
        '                     nOrderType As Integer
        '                     fOrderQty    As Single
        '                     dOrderPrice  As Double
        '                     dCommission  As Double
        '                     dAmount      As double
        '                 Next nLimit
        '****************************************************************************

        Dim oPos As IPosition = New CPosition
        Dim dNPAdj As Double
        Dim dStopAdj As Double
        Dim fLastConfirmOpenPos As Single

        ' The version is read as a 16-bit value and discarded; the layout below does not branch on
        ' it, but it must still be consumed so the account name starts at the right byte.
        oReader.ReadInt16() 'read the version number

        oPos.AccountName = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oPos.Symbol = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oPos.Country = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oPos.Exchange = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oPos.SymbolType = CType(oReader.ReadInt16, enuSymbolType)
        ' The layout stores no separate underlyer, so each position read here is treated as its
        ' own underlyer, copying symbol, country, exchange and symbol type.
        oPos.UnderlyerSymbol = oPos.Symbol
        oPos.UnderlyerCountry = oPos.Country
        oPos.UnderlyerExchange = oPos.Exchange
        oPos.UnderlyerSymbolType = oPos.SymbolType
        oPos.Periodicity = CType(oReader.ReadInt16, enuPeriodicity)
        oPos.Compression = oReader.ReadInt16
        ' Dates are stored as OLE Automation doubles: the whole part counts days and the fraction
        ' is the time of day, so a value ending in .5 becomes noon of that day.
        oPos.BarEntryDate = Date.FromOADate(oReader.ReadDouble) 'added 8/1/2006
        oPos.BarExitDate = Date.FromOADate(oReader.ReadDouble)
        oPos.EntryDate = Date.FromOADate(oReader.ReadDouble)
        oPos.ExitDate = Date.FromOADate(oReader.ReadDouble)
        oPos.CloseableQuantity = oReader.ReadSingle()
        oPos.PendingBuyQuantity = oReader.ReadSingle()
        oPos.PendingSellQuantity = oReader.ReadSingle()
        ' Derived, not stored: closeable plus pending buys minus pending sells. With 100
        ' closeable, 20 pending buy and 50 pending sell, the aggregate is 100 + 20 - 50 = 70.
        oPos.AggregateQuantity = oPos.CloseableQuantity + oPos.PendingBuyQuantity - oPos.PendingSellQuantity
        oPos.PriceFactor = oReader.ReadDouble
        oPos.Margin = oReader.ReadDouble
        oPos.EntryPrice = oReader.ReadDouble 'formerly - ConfirmEntryPrice 
        oPos.ExitPrice = oReader.ReadDouble
        oPos.CurrentPL = oReader.ReadDouble
        oPos.RealizedPL = oReader.ReadDouble
        oPos.CurrentCommission = oReader.ReadDouble 'formerly - ConfirmCommission
        oPos.LastPrice = oReader.ReadDouble
        ' Advisor is read as a 32-bit integer, unlike the 16-bit enum fields above, so the writer
        ' must emit the same width here.
        oPos.Advisor = oReader.ReadInt32  'added 8/1/2006
        oPos.Memo = SyvaNo.CBinaryUtils.StringFromBinary(oReader) 'added 8/1/2006

        Dim nPositionTrans As Integer
        Dim nCount As Integer

        Dim oTran As ZenveLor.IPosition.TypePositionTransaction

        ' The transaction count is a 32-bit integer; a count of zero or less skips the loop and
        ' leaves the position with no transactions.
        nPositionTrans = oReader.ReadInt32

        For nCount = 0 To nPositionTrans - 1

            ' The same structure is reused on each pass, and every field read from the stream is
            ' overwritten. dFees is never assigned in this loop, so AddTransaction receives the
            ' structure's default of zero for fees.
            oTran.sOrderNumber = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
            oTran.dTransDate = Date.FromOADate(oReader.ReadDouble)
            oTran.nOrderAction = CType(oReader.ReadInt16, IOrder.enuOrderAction)
            oTran.nOrderType = CType(oReader.ReadInt16, IOrder.enuOrderType)
            oTran.fQuantity = oReader.ReadSingle
            oTran.dPrice = oReader.ReadDouble
            oTran.dCommission = oReader.ReadDouble
            oTran.dAmount = oReader.ReadDouble
            oPos.AddTransaction(oTran.sOrderNumber, _
                                oTran.dTransDate, _
                                oTran.nOrderAction, _
                                oTran.nOrderType, _
                                False, _
                                oTran.fQuantity, _
                                oTran.dPrice, _
                                oTran.dCommission, _
                                oTran.dFees, _
                                oTran.dAmount) 'Quantity 12/15/09
        Next nCount

        ' The option contract follows the transaction list and exists only for option positions;
        ' COption.FromBinary consumes its bytes from the same reader.
        If oPos.SymbolType = enuSymbolType.enuSymbolTypeOption Then
            oPos.OptionContract = New ZenveLor.COption
            oPos.OptionContract.FromBinary(oReader)
        End If

        Return oPos

    End Function

    ''' <summary>
    ''' Writes a position manager header of five strings (ID, account, symbol, country, exchange)
    ''' and the symbol type. It then writes the position count and each position through
    ''' PositionToBinary2010PR3J, so a reader can loop over the counted positions.
    ''' </summary>
    Private Sub PositionManagerToBinary20103J(ByVal oPositionMgr As IPositionManager, _
                                              ByVal oWriter As System.IO.BinaryWriter)

        '****************************************************************************
        'ASSUMPTIONS: Position Manager Data was saved using PositionManagerFromBinary2010PR3J
        '
        'RESULTS:     PositionManager was stream to the binary file
        '****************************************************************************

        Dim nPos As Integer
        Dim oPositions As List(Of IPosition)

        CBinaryUtils.StringToBinary(oPositionMgr.ID, oWriter)
        CBinaryUtils.StringToBinary(oPositionMgr.AccountName, oWriter)
        CBinaryUtils.StringToBinary(oPositionMgr.Symbol, oWriter)
        CBinaryUtils.StringToBinary(oPositionMgr.Country, oWriter)
        CBinaryUtils.StringToBinary(oPositionMgr.Exchange, oWriter)
        ' Cast to Short so the symbol type takes two bytes, the width the readers in this module
        ' use for enums.
        oWriter.Write(CType(oPositionMgr.SymbolType, Short))

        oPositions = oPositionMgr.Positions
        ' The count goes before the positions as a 32-bit integer; a reader needs it to know how
        ' many position records follow.
        oWriter.Write(oPositions.Count)
        For nPos = 0 To oPositions.Count - 1
            PositionToBinary2010PR3J(oPositions.Item(nPos), oWriter)
        Next

    End Sub

#End Region

#Region "2009 PR3A Updates"

    ''' <summary>
    ''' Rewrites every order in the open or historical confirmations table. Each OrderData value is
    ''' parsed with the PR3J order reader, and its bar dates are reset from the order and execution
    ''' dates. The order is then re-serialized with OrderToBinary2010PR3J into the same field.
    ''' UpdateOrders2010PR3J repeats these steps for the order tables, so a change to one usually
    ''' belongs in both.
    ''' </summary>
    Private Sub UpdateConfirmations2010PR3J(ByVal oDatabase As DAO.Database,
                                   ByVal bHistorical As Boolean)

        Dim sSql As String
        Dim oRecordset As DAO.Recordset
        Dim oReader As System.IO.BinaryReader
        Dim oOrder As IOrder
        Dim oAccount As IAccount
        Dim sTable As String
        Dim oStream As System.IO.MemoryStream
        Dim oWriter As System.IO.BinaryWriter

        If bHistorical Then
            sTable = "HistoricalConfirmations"
        Else
            sTable = "OpenConfirmations"
        End If

        sSql = "Select [OrderData] From [" & sTable & "] "

        ' A dynaset is opened so the rows can be edited in place while the loop walks them.
        oRecordset = oDatabase.OpenRecordset(sSql, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Do While oRecordset.EOF = False

            oReader = CDBUtils.ReadBinaryData(oRecordset.Fields("OrderData"))
            ' A row without order data holds no order to convert and is left as it is.
            If oReader Is Nothing Then
                oRecordset.MoveNext()
                Continue Do
            End If
            ' The reader is closed right after parsing, before the row is put into edit mode and
            ' its field replaced.
            oOrder = OrderFromBinary2010PR3J(oReader, oAccount)
            oReader.Close()
            oReader = Nothing

            'Set Bar Date to Submitted/Execution Date until Bar Date is used everywhere
            oOrder.BarSubmittedDate = oOrder.OrderDate
            ' These assignments overwrite the bar dates just read from the stream, so the stored
            ' bar dates never survive the conversion.
            oOrder.BarExecutedDate = oOrder.ExecutionDate

            ' A fresh stream and writer are made for each row, so one order's bytes never mix with
            ' the previous row's.
            oStream = New System.IO.MemoryStream
            oWriter = New System.IO.BinaryWriter(oStream)
            OrderToBinary2010PR3J(oOrder, oAccount, oWriter)

            ' Edit must come before the field is written and Update must follow to commit it. DAO
            ' raises an error when a field is written on a row not in edit mode, and moving off
            ' the row without Update discards the change.
            oRecordset.Edit()
            CDBUtils.AppendBinaryData(oStream, oRecordset.Fields("OrderData"))
            oRecordset.Update(DAO.UpdateCriteriaEnum.dbUpdateRegular, False)
            ' Closing the writer also closes its underlying stream, so this happens only after the
            ' bytes were appended to the field.
            oWriter.Close()
            oStream = Nothing
            oWriter = Nothing

            ' Both the empty-data path and this path advance the cursor; without MoveNext the loop
            ' would never reach EOF.
            oRecordset.MoveNext()

        Loop

        oRecordset.Close()
        oRecordset = Nothing

    End Sub

    ''' <summary>
    ''' Applies the same per-row conversion as UpdateConfirmations2010PR3J to the open or historical
    ''' order tables. Each row's OrderData is read with the PR3J order reader, given bar dates equal
    ''' to its order and execution dates, and written back.
    ''' </summary>
    Private Sub UpdateOrders2010PR3J(ByVal oDatabase As DAO.Database,
                                   ByVal bHistorical As Boolean)

        Dim sSql As String
        Dim oRecordset As DAO.Recordset
        Dim oReader As System.IO.BinaryReader
        Dim oOrder As IOrder
        Dim oAccount As IAccount
        Dim sTable As String
        Dim oStream As System.IO.MemoryStream
        Dim oWriter As System.IO.BinaryWriter

        If bHistorical Then
            sTable = "HistoricalOrders"
        Else
            sTable = "OpenOrders"
        End If

        sSql = "Select [OrderData] From [" & sTable & "] "

        oRecordset = oDatabase.OpenRecordset(sSql, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Do While oRecordset.EOF = False

            oReader = CDBUtils.ReadBinaryData(oRecordset.Fields("OrderData"))
            ' A row without order data holds no order to convert and is left as it is.
            If oReader Is Nothing Then
                oRecordset.MoveNext()
                Continue Do
            End If
            oOrder = OrderFromBinary2010PR3J(oReader, oAccount)
            oReader.Close()
            oReader = Nothing

            'Set Bar Date to Submitted/Execution Date until Bar Date is used everywhere
            oOrder.BarSubmittedDate = oOrder.OrderDate
            oOrder.BarExecutedDate = oOrder.ExecutionDate

            oStream = New System.IO.MemoryStream
            oWriter = New System.IO.BinaryWriter(oStream)
            OrderToBinary2010PR3J(oOrder, oAccount, oWriter)

            oRecordset.Edit()
            CDBUtils.AppendBinaryData(oStream, oRecordset.Fields("OrderData"))
            oRecordset.Update(DAO.UpdateCriteriaEnum.dbUpdateRegular, False)
            oWriter.Close()
            oStream = Nothing
            oWriter = Nothing

            oRecordset.MoveNext()

        Loop

        oRecordset.Close()
        oRecordset = Nothing

    End Sub

    ''' <summary>
    ''' Parses one order in PR3J layout: identity and symbol settings, four strings, enum fields as
    ''' 16-bit values, and the time limit. Then come the acknowledgement flag, five OLE dates, six
    ''' prices, two quantities, commission and the submitted flag. An option contract is appended
    ''' only for option symbols. OrderToBinary2010PR3J must write this same field order.
    ''' </summary>
    Private Function OrderFromBinary2010PR3J(ByVal oReader As System.IO.BinaryReader, _
                                             ByRef oAccount As IAccount) As IOrder

        '****************************************************************************
        'ASSUMPTIONS: The order data was saved using OrderToBinary

        '"Symbol", "SymbolType", "Periodicity", "Compression",
        '"AdmissibleMaxLoss", "AdmissibleMaxProfit",
        '"TargetPrice", "TargetPriceMin", "TargetPriceMax", "TargetHitDate",
        '"Satisfied", "Token", "Route",
        '"Orderclass", "OrderAction", "OrderType",
        '"OrderEvent", "TimeInForce", "TimeLimit",
        '"Acknowledged",
        '"BarExecutedDate", BarSubmittedDate",
        '"OrderDate", "ExecutionDate", "OrderAtTime",
        '"ExecutionPrice",
        '"StopPrice", "LimitPrice", "StopOffset", "LimitOffset",
        '"Quantity", "QuantityFilled", "Commission", "Rejects",
        '"Submitted", "Confirmed", "Filled",
        '"FuturesContract", "OptionContract"
        '****************************************************************************

        Dim oOrder As IOrder = New SyvaNo.COrder

        oOrder.AccountName = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oOrder.Symbol = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oOrder.Country = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oOrder.Exchange = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oOrder.SymbolType = CType(oReader.ReadInt16, ZenveLor.enuSymbolType)
        ' This layout stores no underlyer, so the order is made its own underlyer.
        oOrder.UnderlyerSymbol = oOrder.Symbol
        oOrder.UnderlyerCountry = oOrder.Country
        oOrder.UnderlyerExchange = oOrder.Exchange
        oOrder.UnderlyerSymbolType = oOrder.SymbolType
        oOrder.Periodicity = CType(oReader.ReadInt16, ZenveLor.enuPeriodicity)
        oOrder.Compression = oReader.ReadInt16

        ' Order number, token, message and route are four consecutive strings in that order.
        oOrder.OrderNumber = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oOrder.Token = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oOrder.Message = SyvaNo.CBinaryUtils.StringFromBinary(oReader)
        oOrder.Route = SyvaNo.CBinaryUtils.StringFromBinary(oReader)

        oOrder.OrderClass = CType(oReader.ReadInt16, IOrder.enuOrderClass)
        oOrder.OrderAction = CType(oReader.ReadInt16, IOrder.enuOrderAction)
        oOrder.OrderType = CType(oReader.ReadInt16, IOrder.enuOrderType)

        oOrder.OrderEvent = CType(oReader.ReadInt16, IOrder.enuOrderEvent)
        oOrder.TimeInForce = CType(oReader.ReadInt16, IOrder.enuTimeInForce)
        ' TimeLimit is the one 32-bit integer among these order settings; the enum fields around
        ' it are 16-bit.
        oOrder.TimeLimit = oReader.ReadInt32

        oOrder.Acknowledged = oReader.ReadBoolean
        ' The bar executed date is stored before the bar submitted date, the reverse of the order
        ' and execution dates that follow.
        oOrder.BarExecutedDate = Date.FromOADate(oReader.ReadDouble) 'added 8/1/2006
        oOrder.BarSubmittedDate = Date.FromOADate(oReader.ReadDouble) 'added 8/1/2006
        oOrder.OrderDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.ExecutionDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.OrderAtTime = Date.FromOADate(oReader.ReadDouble)

        ' Six doubles in fixed order: execution price, price factor, margin, last price, limit
        ' price and stop price.
        oOrder.ExecutionPrice = oReader.ReadDouble
        oOrder.PriceFactor = oReader.ReadDouble
        oOrder.Margin = oReader.ReadDouble
        oOrder.LastPrice = oReader.ReadDouble
        oOrder.LimitPrice = oReader.ReadDouble
        oOrder.StopPrice = oReader.ReadDouble

        oOrder.Quantity = oReader.ReadSingle
        oOrder.QuantityFilled = oReader.ReadSingle

        oOrder.Commission = oReader.ReadDouble

        ' Submitted is the last scalar field; only an option's contract can follow it.
        oOrder.Submitted = oReader.ReadBoolean


        ' The option contract is present only when the symbol type read earlier is an option, and
        ' COption.FromBinary reads its bytes from the same stream.
        If oOrder.SymbolType = enuSymbolType.enuSymbolTypeOption Then
            oOrder.OptionContract = New ZenveLor.COption
            oOrder.OptionContract.FromBinary(oReader)
        End If

        Return oOrder

    End Function

#End Region

#End Region

#Region "2010 PR3K Updates"

    ''' <summary>
    ''' Performs the PR3K step: sets the new version text first and returns it through sVersion,
    ''' converts active trade plans, prunes the Ini table, and stamps the Version table. Because the
    ''' stamp comes after the conversion, an exception while converting plans leaves the stored
    ''' version unchanged.
    ''' </summary>
    Private Sub UpdateTo2010PR3K(ByVal oDatabase As DAO.Database, _
                                 ByVal oOTUtility As IOTUtility, _
                                 ByRef sVersion As String)

        Dim sSql As String

        sVersion = "2010 PR3K"

        UpdateActivePlans2010PR3K(oDatabase, oOTUtility)

        ' Keeps only the Brokerage Settings, TradePlans and Default sections. Under SQL
        ' three-valued logic, a row whose Section is Null fails every comparison and is also kept.
        sSql = "Delete From [Ini] " & _
                "Where [Section] <> 'Brokerage Settings' And " & _
                      "[Section] <> 'TradePlans' And " & _
                      "[Section] <> 'Default'"

        oDatabase.Execute(sSql)

        'update the db version
        sSql = "Update [Version] Set " & _
                "[Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSql)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' For each TradePlans row, reads the plan's key columns, parses TradePlanData with the PR3K
    ''' reader, and writes the plan back with the PR3K writer into the same field. Rows without plan
    ''' data are left alone. CStr, CInt and CShort throw on a Null column, so a row with a Null key
    ''' field stops the whole update.
    ''' </summary>
    Private Sub UpdateActivePlans2010PR3K(ByVal oDatabase As DAO.Database, _
                                          ByVal oOTUtility As IOTUtility)

        Dim oTradePlans As New SortedList
        Dim oTradePlan As ITradePlan
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim nSymbolType As enuSymbolType
        Dim oReader As System.IO.BinaryReader
        Dim oRecordset As DAO.Recordset
        Dim sSql As String
        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String

        sSql = "Select * From [TradePlans]"
        oRecordset = oDatabase.OpenRecordset(sSql, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Do While oRecordset.EOF = False

            sAccountName = CStr(oRecordset.Fields("AccountName").Value)
            sSymbol = CStr(oRecordset.Fields("Symbol").Value)
            sCountry = CStr(oRecordset.Fields("Country").Value)
            sExchange = CStr(oRecordset.Fields("Exchange").Value)
            nSymbolType = CInt(oRecordset.Fields("SymbolType").Value)
            nPeriodicity = CInt(oRecordset.Fields("Periodicity").Value)
            nCompression = CShort(oRecordset.Fields("Compression").Value)

            ' Only rows that yield a reader are converted; a Nothing result skips straight to
            ' MoveNext.
            oReader = CDBUtils.ReadBinaryData(oRecordset.Fields("TradePlanData"))
            If oReader Is Nothing = False Then
                oTradePlan = New CTradePlan
                TradePlanFromBinary2010PR3K(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTradePlan)
                oReader.Close()
                oRecordset.Edit()
                ' True makes the writer append the new bytes to the field while the row is in edit
                ' mode.
                TradePlanToBinary2010PR3K(oTradePlan, True, oRecordset.Fields("TradePlanData"))
                oRecordset.Update(DAO.UpdateCriteriaEnum.dbUpdateRegular, False)
            End If

            oRecordset.MoveNext()

        Loop

        oRecordset.Close()

    End Sub

#Region "Trade Plans"

    ''' <summary>
    ''' Fills a trade plan from its key values, which come from table columns rather than the
    ''' stream. The PR3K stream then supplies the template target, base name, one ignored flag,
    ''' started and completed state and dates, step numbers and initial quantity. A counted list of
    ''' steps follows, each parsed by TradeStepFromBinary2010PR3K.
    ''' </summary>
    Friend Sub TradePlanFromBinary2010PR3K(ByVal sAccountName As String, _
                                           ByVal sSymbol As String, _
                                           ByVal sCountry As String, _
                                           ByVal sExchange As String, _
                                           ByVal nSymbolType As enuSymbolType, _
                                           ByVal nPeriodicity As enuPeriodicity, _
                                           ByVal nCompression As Short, _
                                           ByVal oOTUtility As IOTUtility, _
                                           ByVal oReader As System.IO.BinaryReader, _
                                           ByRef oTradePlan As ITradePlan)

        '*******************************************************************************************
        'ASSUMPTIONS: The Trade Plan data was saved using TradePlanToBinary
        '
        'RESULTS      Returns the Trade Plan read from binary
        '*******************************************************************************************

        Dim nSteps As Integer
        Dim nStep As ITradeStep
        Dim nCount As Integer

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        oTradePlan.TemplateTarget = CType(oReader.ReadInt16, ZenveLor.ITradePlanTemplate.enuTemplateTarget)
        ' ReadString expects the .NET length-prefixed string format, not the CBinaryUtils string
        ' format used by the position and order readers, so the writer must use BinaryWriter.Write
        ' for this field.
        oTradePlan.TradePlanBase = oReader.ReadString
        ' This flag is read and discarded, but it must still be consumed to keep later fields
        ' aligned.
        oReader.ReadBoolean() '6.8.09: Add to "Insert Plan into 10 Positions" functionality in T/P
        oTradePlan.Started = oReader.ReadBoolean
        oTradePlan.Completed = oReader.ReadBoolean
        oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle()

        ' The step count is a 32-bit integer. Each step gets a new CTradeStep that is filled
        ' before being added, so the plan's step order is the stored order.
        nSteps = oReader.ReadInt32
        For nCount = 0 To nSteps - 1
            nStep = New CTradeStep
            TradeStepFromBinary2010PR3K(oReader, oOTUtility, nStep)
            oTradePlan.AddTradeStep(nStep)
        Next

    End Sub

    ''' <summary>
    ''' Serializes the plan through the overload that takes a BinaryWriter, then copies the bytes
    ''' into oField only when bAppendData is True; otherwise the bytes are dropped when the writer
    ''' closes. The caller must already have the field's row in edit mode.
    ''' </summary>
    Friend Sub TradePlanToBinary2010PR3K(ByRef oTradePlan As ITradePlan, _
                                         ByVal bAppendData As Boolean, _
                                         ByVal oField As DAO.Field)

        'Assumes all items for Trade Plan have already been checked
        Dim oStream As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oStream)

        TradePlanToBinary2010PR3K(oTradePlan, oWriter)

        If bAppendData Then
            CDBUtils.AppendBinaryData(oStream, oField)
        End If

        ' Closing the writer also closes the memory stream, so it is done after the bytes were
        ' appended.
        oWriter.Close()

    End Sub

    ''' <summary>
    ''' Reads a step's started and completed flags and dates, then a 32-bit condition count. Each
    ''' condition is parsed with TradeConditionFromBinary2010PR3K and added to the step in stored
    ''' order.
    ''' </summary>
    Private Sub TradeStepFromBinary2010PR3K(ByVal oReader As System.IO.BinaryReader, _
                                            ByVal oOTUtility As IOTUtility, _
                                            ByRef oTradeStep As ITradeStep)

        Dim nConditions As Integer = 0
        Dim nCount As Integer = 0
        Dim oCondition As ITradeCondition

        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

        nConditions = oReader.ReadInt32
        For nCount = 0 To nConditions - 1
            oCondition = New CTradeCondition
            TradeConditionFromBinary2010PR3K(oReader, oOTUtility, oCondition)
            oTradeStep.Conditions.Add(oCondition)
        Next

    End Sub

    ''' <summary>
    ''' Writes a step in the same order TradeStepFromBinary2010PR3K reads it: two flags, two OLE
    ''' dates, a condition count and the conditions.
    ''' </summary>
    Private Sub TradeStepToBinary2010PR3K(ByVal oTradeStep As ITradeStep, _
                                          ByVal oWriter As System.IO.BinaryWriter)

        '***************************************************
        'RESULTS:     The input Trade Step is written in binary form to oWriter
        '***************************************************

        Dim oCondition As ITradeCondition

        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)

        ' The count written excludes undefined conditions, which are skipped below.
        Dim nSaved As Integer = 0
        ' The first pass counts the conditions that will be written, so the count can precede
        ' them. With three conditions, one of them undefined, the count 2 is written followed by
        ' two condition records.
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nSaved += 1
        Next
        oWriter.Write(nSaved)
        ' This pass must use the same test as the counting pass; if the two differed, the stored
        ' count would not match the records and a reader would misalign.
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined Then
                'Do not save no condition conditions
                Continue For
            End If
            TradeConditionToBinary2010PR3K(oCondition, oWriter)
        Next

    End Sub

    ''' <summary>
    ''' Parses one condition whose layout depends on its type. Order and Both types carry an order
    ''' list; Virtual and Both types carry a stop block when the virtual type is Stop; every
    ''' condition then has a common trailer. If the saved stop cannot be rebuilt, its bytes are
    ''' still consumed and the condition type is downgraded.
    ''' </summary>
    Private Sub TradeConditionFromBinary2010PR3K(ByVal oReader As System.IO.BinaryReader, _
                                                 ByVal oOTUtility As IOTUtility, _
                                                 ByRef oTradeCondition As ITradeCondition)

        '***************************************************
        'ASSUMPTIONS: The trade condition was saved using ConditionToBinary
        '
        'RESULTS:    Returns the oTradeCondition read from binary
        '***************************************************

        Dim nNumOrders As Integer
        Dim nStopNameLen As Integer
        Dim nOrder As Integer
        Dim sStopName As String
        Dim oOrder As ITradePlanOrder
        Dim nParameterIndex As Integer
        Dim nNumParameters As Integer
        Dim nParameterNameLength As Integer
        Dim sParametername As String
        Dim fParameterValue As Single
        ' Fetched once up front; the stop name read from the stream is looked up in this list, and
        ' the matched entry is what CreateStop receives.
        Dim sList As SortedList = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

        oTradeCondition.ConditionType = CType(oReader.ReadInt16, ZenveLor.ITradeCondition.enuConditionType)
        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ZenveLor.ITradeCondition.enuVirtualType)

        ' A 32-bit placeholder that is read and ignored but must be consumed.
        oReader.ReadInt32() 'holder for condition and drawing object pointers

        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or _
           oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then

            ' The order count is a 32-bit integer; each order is parsed by
            ' OrderDetailsFromBinary2010PR3K and added in stored order.
            nNumOrders = oReader.ReadInt32

            For nOrder = 0 To nNumOrders - 1

                oOrder = New CTradePlanOrder
                OrderDetailsFromBinary2010PR3K(oReader, oOrder)
                oTradeCondition.Orders.Add(oOrder)

            Next nOrder

        End If

        'The Stop Condition data is only saved if the trade Condition is type Stop or Stop and Order and
        'it is not a Virtual type
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or _
           oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then

            ' Only the Stop virtual type carries a data block; other virtual types go straight to
            ' the common trailer.
            If oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop Then

                ' The stop name length is a single byte, so names are limited to 255 characters,
                ' and ReadChars decodes them with the reader's encoding.
                nStopNameLen = oReader.ReadByte()
                sStopName = New String(oReader.ReadChars(nStopNameLen))

                'get parameter data
                nNumParameters = oReader.ReadInt32()

                'delete the original stop as previous runs may have left
                'parameter data in it - the old parameters may be lost
                If sList.ContainsKey(sStopName) = True Then
                    oTradeCondition.Stop = oOTUtility.CreateStop(CStr(sList.Item(sStopName)))
                End If

                ' Parameters are applied only when a stop was created and is compiled; a name
                ' missing from the list or an uncompiled stop takes the Else path.
                If oTradeCondition.Stop Is Nothing = False AndAlso oTradeCondition.Stop.Compiled Then

                    For nParameterIndex = 0 To nNumParameters - 1
                        nParameterNameLength = oReader.ReadByte
                        sParametername = New String(oReader.ReadChars(nParameterNameLength))
                        fParameterValue = oReader.ReadSingle
                        ' A saved value is applied only when its name matches, ignoring case, the
                        ' stop's parameter name at the same index. A saved "Period" at index 0
                        ' against a stop's "period" at index 0 is applied. If the stop's
                        ' parameters were renamed or reordered, the saved value is dropped and the
                        ' newly created stop keeps its own. Every saved parameter is read either
                        ' way, keeping the stream aligned.
                        If StrComp(sParametername, oTradeCondition.Stop.ParameterName(nParameterIndex), CompareMethod.Text) = 0 Then
                            oTradeCondition.Stop.ParameterValue(nParameterIndex) = fParameterValue
                        End If
                    Next nParameterIndex

                    ' The entry calculation option, use-close flag and unit follow the parameters
                    ' as a 32-bit value, a Boolean and a 16-bit value.
                    oTradeCondition.Stop.EntryCalcOption = CType(oReader.ReadInt32, INSStops.enuEntryCalcOptions)
                    oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                    oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)

                Else

                    oTradeCondition.Stop = Nothing
                    ' A condition set to enuUndefined here is one that TradeStepToBinary2010PR3K
                    ' leaves out when writing a step.
                    If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                        'If the order part of the condition still exists keep it and make the condition Order only
                        oTradeCondition.ConditionType = ZenveLor.ITradeCondition.enuConditionType.enuOrder
                    Else
                        'If the order part of the condition no longer exists, set it to none.
                        oTradeCondition.ConditionType = ZenveLor.ITradeCondition.enuConditionType.enuUndefined
                    End If
                    'read the throw away parameters
                    For nParameterIndex = 0 To nNumParameters - 1
                        nParameterNameLength = oReader.ReadByte
                        oReader.ReadChars(nParameterNameLength)
                        oReader.ReadSingle()
                    Next nParameterIndex
                    ' The three trailing stop fields are consumed with the same widths as in the
                    ' compiled branch, so the common trailer below starts at the right byte in
                    ' both paths.
                    oReader.ReadInt32() 'EntryCalcOp
                    oReader.ReadBoolean() 'UseClose
                    oReader.ReadInt16() 'Units

                End If

            End If

        End If

        ' This trailer is read for every condition type, after any order or stop block.
        oTradeCondition.ModifiedEntry = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32

        ' The rule text and the two flags after it end the condition record.
        oTradeCondition.VBARule = oReader.ReadString

        oTradeCondition.StopAlwaysActive = oReader.ReadBoolean
        oTradeCondition.SimBasedTesting = oReader.ReadBoolean

    End Sub

    ''' <summary>
    ''' Parses one trade plan order: a fixed run of flags, strings, enums, numbers and OLE dates,
    ''' then option settings only for call or spread classes, and finally a rename of one route
    ''' value to Default.
    ''' </summary>
    Public Sub OrderDetailsFromBinary2010PR3K(ByVal oBin As System.IO.BinaryReader, _
                                              ByRef oTradePlanOrder As ITradePlanOrder)

        oTradePlanOrder.OrderClass = CType(oBin.ReadInt16, ZenveLor.IOrder.enuOrderClass)
        oTradePlanOrder.LegID = oBin.ReadInt32
        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean
        ' Route, token and number are .NET length-prefixed strings read in that order.
        oTradePlanOrder.OrderRoute = oBin.ReadString
        oTradePlanOrder.OrderToken = oBin.ReadString
        oTradePlanOrder.OrderNumber = oBin.ReadString
        oTradePlanOrder.OrderEvent = CType(oBin.ReadInt16, ZenveLor.IOrder.enuOrderEvent)
        oTradePlanOrder.OrderAction = CType(oBin.ReadInt16, ZenveLor.IOrder.enuOrderAction)
        oTradePlanOrder.OrderType = CType(oBin.ReadInt16, ZenveLor.IOrder.enuOrderType)
        oTradePlanOrder.OrderTIF = CType(oBin.ReadInt16, ZenveLor.IOrder.enuTimeInForce)
        oTradePlanOrder.ATRPeriods = oBin.ReadInt32
        oTradePlanOrder.TimeLimit = oBin.ReadInt32
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        oTradePlanOrder.TriggerTime = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedStopPrice = oBin.ReadDouble
        oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16, ZenveLor.IOrder.enuOffsetDirection)
        oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16, ZenveLor.IOrder.enuOffsetUnit)
        oTradePlanOrder.LimitOffsetDirection = CType(oBin.ReadInt16, ZenveLor.IOrder.enuOffsetDirection)
        oTradePlanOrder.LimitOffsetUnit = CType(oBin.ReadInt16, ZenveLor.IOrder.enuOffsetUnit)
        oTradePlanOrder.TriggerAtTime = oBin.ReadBoolean
        oTradePlanOrder.AllorNone = oBin.ReadBoolean
        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble
        ' Only call and spread orders carry option fields. Roll and expiration are read, days of
        ' decay is read and discarded, and in-the-money, offset kind and offset amount are set to
        ' fixed values (True, strike, 1) rather than read.
        If oTradePlanOrder.OrderClass = ZenveLor.IOrder.enuOrderClass.enuCall OrElse _
            oTradePlanOrder.OrderClass = ZenveLor.IOrder.enuOrderClass.enuSpread Then
            oTradePlanOrder.OptionRoll = oBin.ReadInt32
            oTradePlanOrder.OptionExpiration = oBin.ReadInt32
            oBin.ReadInt32() 'DaysOfDecay
            oTradePlanOrder.OptionITM = True
            oTradePlanOrder.OptionOffset = ZenveLor.IOptionable.enuMoneyOffset.enuStrike
            oTradePlanOrder.OptionOffsetAmount = 1!
            ' A contract is stored only for orders already submitted; for others the stream
            ' continues straight to the next record.
            If oTradePlanOrder.OrderSubmitted = True Then
                oTradePlanOrder.OptionContract = New ZenveLor.COption
                oTradePlanOrder.OptionContract.FromBinary(oBin)
            End If
        End If

        ' A route equal to this one name, compared without regard to case, is replaced with
        ' Default after the order is read.
        If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If

    End Sub

#End Region

#End Region

#Region "2010 PR3L"

    ''' <summary>
    ''' Runs the same steps as UpdateTo2010PR3K, using the PR3L version text and the PR3L plan
    ''' conversion: version set, plans converted, Ini pruned, version stamped, and ProcessMajor
    ''' cleared. The stamp again follows the conversion.
    ''' </summary>
    Private Sub UpdateTo2010PR3L(ByVal oDatabase As DAO.Database, _
                                 ByVal oOTUtility As IOTUtility, _
                                 ByRef sVersion As String)

        Dim sSql As String

        sVersion = "2010 PR3L"

        UpdateActivePlans2010PR3L(oDatabase, oOTUtility)

        sSql = "Delete From [Ini] " & _
                "Where [Section] <> 'Brokerage Settings' And " & _
                      "[Section] <> 'TradePlans' And " & _
                      "[Section] <> 'Default'"

        oDatabase.Execute(sSql)

        'update the db version
        sSql = "Update [Version] Set " & _
                "[Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSql)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Walks every TradePlans row like UpdateActivePlans2010PR3K, but parses with
    ''' TradePlanFromBinary2010PR3L and writes with TradePlanToBinary2010PR3L. Rows without plan
    ''' data are skipped, and a Null key column makes the conversion cast throw.
    ''' </summary>
    Private Sub UpdateActivePlans2010PR3L(ByVal oDatabase As DAO.Database, _
                                          ByVal oOTUtility As IOTUtility)

        Dim oTradePlans As New SortedList
        Dim oTradePlan As ITradePlan
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim nSymbolType As enuSymbolType
        Dim oReader As System.IO.BinaryReader
        Dim oRecordset As DAO.Recordset
        Dim sSql As String
        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String

        sSql = "Select * From [TradePlans]"
        oRecordset = oDatabase.OpenRecordset(sSql, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Do While oRecordset.EOF = False

            sAccountName = CStr(oRecordset.Fields("AccountName").Value)
            sSymbol = CStr(oRecordset.Fields("Symbol").Value)
            sCountry = CStr(oRecordset.Fields("Country").Value)
            sExchange = CStr(oRecordset.Fields("Exchange").Value)
            nSymbolType = CInt(oRecordset.Fields("SymbolType").Value)
            nPeriodicity = CInt(oRecordset.Fields("Periodicity").Value)
            nCompression = CShort(oRecordset.Fields("Compression").Value)

            oReader = CDBUtils.ReadBinaryData(oRecordset.Fields("TradePlanData"))
            If oReader Is Nothing = False Then
                oTradePlan = New CTradePlan
                TradePlanFromBinary2010PR3L(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTradePlan)
                oReader.Close()
                ' Edit, the append and Update must come in this order; moving on without Update
                ' would discard the new bytes.
                oRecordset.Edit()
                TradePlanToBinary2010PR3L(oTradePlan, True, oRecordset.Fields("TradePlanData"))
                oRecordset.Update(DAO.UpdateCriteriaEnum.dbUpdateRegular, False)
            End If

            oRecordset.MoveNext()

        Loop

        oRecordset.Close()

    End Sub


#End Region

End Module
