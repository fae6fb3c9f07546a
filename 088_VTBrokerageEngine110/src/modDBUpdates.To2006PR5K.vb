' Upgrades a DAO database's stored binary blobs through two format steps, 2006 PR5H and 2006 PR5K,
' then stamps the Version table. For PR5H, orders and positions for three paper brokerage names,
' in both open and historical tables, are decoded from the old layout. The leading account
' record's name is copied onto the object, and each row's blob is replaced in place with the
' re-serialized object. For PR5K, every TradePlans row is decoded into a plan, its steps,
' conditions, order details and stop parameters, and then rewritten. Each reader must consume
' bytes in exactly the writer's order, including the values it discards, because the streams carry
' no field markers.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Imports System.IO

Imports ZenveLor
Imports ZenveLor.VTUtility
Imports ZenveLor.modLocalize
Imports ZenveLor.modMain
Imports ZenveLor.modAdmin
Imports ZenveLor.modFileXML
Imports ZenveLor.modFileOTT
Imports ZenveLor.modMath
Imports ZenveLor.modStatus
Imports ZenveLor.CollectionHelper

Imports VelnoMex.modDBUtils
Imports VelnoMex.CDBUtils
Imports VelnoMex.modRegUtils
Imports VelnoMex.modVBUtils

Imports VTStrategyRunnerAPI110.modCLUtils

Imports SyvaNo
Imports SyvaNo.CBinaryUtils

Imports VTTradePlanEngine110

Imports VTBrokerageEngine110.modMBTradingEngine


Partial Module modDBUpdates


#Region "Update to 2006-PR-5H"
    ''' <summary>
    ''' Writes one trade step in the layout TradeStepFromBinary5K reads. A separate first pass
    ''' counts the conditions that are not enuUndefined, so the count prefix matches the records
    ''' that follow. For example, a step holding three conditions, one of them undefined, writes 2
    ''' and then two condition records.
    ''' </summary>
    Private Sub TradeStepToBinary5D(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)

        ' The zero Single and False fill the two slots that TradeStepFromBinary5K reads and throws
        ' away; dropping them would shift every later field.
        oWriter.Write(0.0F)
        oWriter.Write(False)
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)

        ' Dates are stored as OLE Automation doubles, and the readers rebuild them with
        ' Date.FromOADate.
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)

        Dim oCondition As ITradeCondition
        Dim nCount As Integer
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nCount += 1
        Next
        oWriter.Write(nCount)
        ' The second pass uses the same filter as the counting pass, so the number of records
        ' always equals the count just written.
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                TradeConditionToBinary5D(oCondition, oWriter)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads one condition: two Int16 type codes, an order block for order or both types, a stop
    ''' block for virtual types or for both-with-stop, then trailing fields every condition carries.
    ''' It is shaped like TradeConditionFromBinary5K but reads order details through
    ''' OrderDetailsFromBinary5D.
    ''' </summary>
    Private Sub TradeConditionFromBinary5D(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, _
                                           ByRef oTradeCondition As ITradeCondition)
        Dim lCount As Integer
        Dim sKey As String
        Dim nOffset As Integer
        Dim nNumParams As Integer
        Dim sParam As String
        Dim fValue As Single

        ' Stops are looked up by the key stored in the stream, so the stop collection is fetched
        ' once before any bytes are read.
        Dim oSDKCollection As SortedList = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

        oTradeCondition.ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)

        ' The order block exists only for enuOrder and enuBoth. A fresh CTradePlanOrder is added
        ' and then filled through Orders(0), which relies on the new condition starting with an
        ' empty order list.
        If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder) Or _
            (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth) Then

            oTradeCondition.Orders().Add(New CTradePlanOrder)
            OrderDetailsFromBinary5D(oReader, oTradeCondition.Orders(0))
        End If

        ' The stop block is present for enuVirtual, and for enuBoth only when VirtualType is
        ' enuStop; an enuBoth condition with any other virtual type has no stop bytes.
        If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual) Or _
            (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth And _
            oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop) Then

            ' The stop key has a one-byte length prefix, so it can be at most 255 characters long.
            lCount = oReader.ReadByte
            sKey = New String(oReader.ReadChars(lCount))

            ' The parameter count is read before the code knows whether the stop can be built,
            ' because both branches below must consume that many parameter records.
            nNumParams = oReader.ReadInt32

            ' A key missing from the collection leaves Stop as the new condition holds it, which
            ' normally sends control to the discard branch.
            If oSDKCollection.ContainsKey(sKey) Then
                oTradeCondition.Stop = oOTUtility.CreateStop(oSDKCollection.Item(sKey))
            End If

            ' Only a compiled stop receives values. AndAlso keeps Compiled from being read when
            ' Stop is Nothing.
            If Not oTradeCondition.Stop Is Nothing _
               AndAlso oTradeCondition.Stop.Compiled Then

                ' Each parameter record is a byte-length name followed by a Single. The value is
                ' applied only when the stored name matches the stop's parameter name at the same
                ' position, ignoring case. A stored "ATR" at offset 1 against the stop's "atr" at
                ' offset 1 is assigned; a mismatch keeps the stop's own value, but the record is
                ' still consumed.
                For nOffset = 0 To nNumParams - 1
                    ' Read Parameter Name
                    lCount = oReader.ReadByte
                    sParam = New String(oReader.ReadChars(lCount))

                    ' Read Parameter Value
                    fValue = oReader.ReadSingle

                    If (StrComp(sParam, oTradeCondition.Stop.ParameterName(nOffset), VB.CompareMethod.Text) = 0) Then
                        oTradeCondition.Stop.ParameterValue(nOffset) = fValue
                    End If
                Next
                ' UseClosePrice and Unit follow the parameter list in the stream.
                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)
            Else
                ' A stop that cannot be recreated is dropped. An enuBoth condition keeps its order
                ' half as enuOrder, and a pure virtual condition becomes enuUndefined, which the
                ' step writers omit when saving.
                oTradeCondition.Stop = Nothing

                If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
                Else
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
                End If

                ' The discard path reads the same bytes as the compiled path (name and value per
                ' parameter, then a Boolean and an Int16), so the reader stays aligned for the
                ' trailing fields and the next condition.
                For nOffset = 0 To nNumParams - 1
                    ' Read Parameter Name Key
                    lCount = oReader.ReadByte
                    Call oReader.ReadChars(lCount)

                    ' Read Parameter Value
                    Call oReader.ReadSingle()
                Next

                Call oReader.ReadBoolean()
                Call oReader.ReadInt16()
            End If
        End If

        ' These trailing fields are read for every condition type, including ones just downgraded
        ' to undefined.
        oTradeCondition.ModifiedEntry = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32

    End Sub

    ''' <summary>
    ''' Reads a trade plan order's detail block. An Int32 after QuantityPercent and four of the six
    ''' doubles that follow are read and discarded so the later fields start at the right byte.
    ''' </summary>
    Private Sub OrderDetailsFromBinary5D(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean

        oTradePlanOrder.OrderRoute = StringFromBinary(oBin)
        oTradePlanOrder.OrderToken = StringFromBinary(oBin)
        oTradePlanOrder.OrderNumber = StringFromBinary(oBin)

        oTradePlanOrder.OrderEvent = CType(oBin.ReadInt16, IOrder.enuOrderEvent)
        oTradePlanOrder.OrderAction = CType(oBin.ReadInt16, IOrder.enuOrderAction)
        oTradePlanOrder.OrderType = CType(oBin.ReadInt16, IOrder.enuOrderType)
        oTradePlanOrder.OrderTIF = CType(oBin.ReadInt16, IOrder.enuTimeInForce)
        oTradePlanOrder.TimeLimit = oBin.ReadInt32
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle

        ' The Int32 is consumed only to keep the stream aligned.
        oBin.ReadInt32()

        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        ' Of the six doubles, only the first and third are kept, as LimitOffset and StopOffset.
        oBin.ReadDouble()
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        oBin.ReadDouble()
        oBin.ReadDouble()
        oBin.ReadDouble()


        oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
        oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)

        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        ' After reading, a route equal to this literal, ignoring case, is remapped to "Default".
        If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If

    End Sub

    ''' <summary>
    ''' Runs the PR5H upgrade: twelve order and position passes, three brokerage names times open
    ''' and historical tables, orders first. After that it stamps the version. sVersion is ByRef, so
    ''' the caller sees the new version string.
    ''' </summary>
    Private Sub UpdateTo2006PR5H(ByVal oDatabase As dao.Database, ByRef sVersion As String)
        goProcess.ProcessMajor = TL("Updating Orders and Positions Structure.")
        sVersion = "2006 PR5H"

        ' Regular trade data
        UpdateOrders5H(oDatabase, "Paper", False)
        UpdateOrders5H(oDatabase, "Paper", True)
        UpdateOrders5H(oDatabase, "Paper-LabMode", False)
        UpdateOrders5H(oDatabase, "Paper-LabMode", True)
        UpdateOrders5H(oDatabase, "Paper-GameMode", False)
        UpdateOrders5H(oDatabase, "Paper-GameMode", True)

        UpdatePositions5H(oDatabase, "Paper", False)
        UpdatePositions5H(oDatabase, "Paper", True)
        UpdatePositions5H(oDatabase, "Paper-LabMode", False)
        UpdatePositions5H(oDatabase, "Paper-LabMode", True)
        UpdatePositions5H(oDatabase, "Paper-GameMode", False)
        UpdatePositions5H(oDatabase, "Paper-GameMode", True)

        ' The version is written only after every pass has finished. The Update has no Where
        ' clause, so every row of Version gets the new Number.
        Dim sSQL As String = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        Call oDatabase.Execute(sSQL)
        goProcess.ProcessMajor = ""
    End Sub

    ''' <summary>
    ''' Rewrites every OrderData blob for one brokerage in either OpenOrders or HistoricalOrders.
    ''' The dynaset lets each row be edited while iterating. Each row is decoded with the 5H reader,
    ''' gets the account name, is re-serialized and replaces the field.
    ''' </summary>
    Private Sub UpdateOrders5H(ByVal oDatabase As dao.Database, ByVal sBroker As String, ByVal bHistorical As Boolean)
        Dim oBin As BinaryReader
        Dim oMS As MemoryStream
        Dim oBW As BinaryWriter
        Dim oOrder As IOrder
        Dim oAccount As IAccount
        Dim oField As dao.Field
        Dim sSQL As String
        Dim rsTemp As dao.Recordset
        Dim sTable As String
        If bHistorical Then
            sTable = "HistoricalOrders"
        Else
            sTable = "OpenOrders"
        End If
        sSQL = "Select [OrderData] From [" & sTable & "] Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        rsTemp = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
        While Not rsTemp.EOF
            oField = rsTemp.Fields("OrderData")
            oBin = ReadBinaryData(oField)

            ' OrderFromBinary5H returns the order and also hands back the account it decoded
            ' through the ByRef oAccount.
            oOrder = OrderFromBinary5H(oBin, oAccount)
            oBin.Close()
            oBin = Nothing

            ' Add the account to the order object
            oOrder.AccountName = oAccount.AccountName

            ' Each row gets a fresh stream, so the bytes of one row never reach the next.
            oMS = New MemoryStream
            oBW = New BinaryWriter(oMS)
            ' The order is written by its own ToBinary, so the stored blob takes whatever layout
            ' COrder currently writes rather than the 5H layout.
            oOrder.ToBinary(oBW)

            ' Edit must come before the field is changed, and Update commits the row; without Edit
            ' the field write would fail.
            rsTemp.Edit()

            Call AppendBinaryData(oMS, rsTemp.Fields("OrderData"))
            rsTemp.Update(dao.UpdateTypeEnum.dbUpdateRegular, False)

            oBW.Close()
            oMS = Nothing
            oBW = Nothing

            ' Advancing inside the loop is what ends it at EOF; leaving it out would reprocess the
            ' same row forever.
            rsTemp.MoveNext()
        End While

        ' Clean up after ourselves
        rsTemp.Close()
        rsTemp = Nothing
    End Sub

    ''' <summary>
    ''' Does for positions what UpdateOrders5H does for orders: it reads PositionData from
    ''' OpenPositions or HistoricalPositions for one brokerage, decodes with PositionFromBinary5H,
    ''' copies the account name and rewrites the blob with PositionToBinary5H.
    ''' </summary>
    Private Sub UpdatePositions5H(ByVal oDatabase As dao.Database, ByVal sBroker As String, ByVal bHistorical As Boolean)

        Dim oBin As BinaryReader
        Dim oMS As MemoryStream
        Dim oBW As BinaryWriter
        Dim oPosition As IPosition
        Dim oAccount As IAccount
        Dim oField As dao.Field
        Dim sSQL As String
        Dim rsTemp As dao.Recordset
        Dim sTable As String
        If bHistorical Then
            sTable = "HistoricalPositions"
        Else
            sTable = "OpenPositions"
        End If
        sSQL = "Select [PositionData] From [" & sTable & "] Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
        rsTemp = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
        While Not rsTemp.EOF
            oField = rsTemp.Fields("PositionData")
            oBin = ReadBinaryData(oField)

            oPosition = PositionFromBinary5H(oBin, oAccount)
            oBin.Close()
            oBin = Nothing

            ' Add the account to the position object
            oPosition.AccountName = oAccount.AccountName

            oMS = New MemoryStream
            oBW = New BinaryWriter(oMS)
            ' Unlike orders, positions are written back through a module-level writer rather than
            ' the object's own method.
            PositionToBinary5H(oPosition, oBW)

            rsTemp.Edit()
            Call AppendBinaryData(oMS, rsTemp.Fields("PositionData"))
            rsTemp.Update(dao.UpdateTypeEnum.dbUpdateRegular, False)

            oBW.Close()
            oMS = Nothing
            oBW = Nothing

            rsTemp.MoveNext()
        End While

        rsTemp.Close()
        rsTemp = Nothing
    End Sub

    ' 5H Reading Functions Below
    Private Function OrderFromBinary5H(ByVal oReader As BinaryReader, ByRef oAccount As IAccount) As IOrder
        ' In the 5H order layout a full account record comes first, followed by symbol identity,
        ' order identifiers, three strings that are no longer used, and then route, enums, dates,
        ' prices and quantities.
        Dim oOrder As IOrder = New COrder

        ' A new CAccount goes back to the caller by reference; its FromBinary must consume exactly
        ' the account bytes before the symbol strings begin.
        oAccount = New CAccount
        oAccount.FromBinary(oReader)

        oOrder.Symbol = StringFromBinary(oReader)
        oOrder.Country = StringFromBinary(oReader)
        oOrder.Exchange = StringFromBinary(oReader)
        oOrder.SymbolType = CType(oReader.ReadInt16, enuSymbolType)

        oOrder.Periodicity = CType(oReader.ReadInt16, enuPeriodicity)
        oOrder.Compression = oReader.ReadInt16

        oOrder.OrderNumber = StringFromBinary(oReader)
        oOrder.Token = StringFromBinary(oReader)
        oOrder.Message = StringFromBinary(oReader)

        ' Pre 2006-R1
        Call StringFromBinary(oReader) 'oOrder.Broker
        ' These strings are still in the stream and must be consumed, so that Route is read from
        ' the correct offset.
        Call StringFromBinary(oReader) 'oOrder.AccountName
        Call StringFromBinary(oReader) 'oOrder.AccountID

        oOrder.Route = StringFromBinary(oReader)

        oOrder.OrderAction = CType(oReader.ReadInt16, IOrder.enuOrderAction)
        oOrder.OrderType = CType(oReader.ReadInt16, IOrder.enuOrderType)
        oOrder.OrderEvent = CType(oReader.ReadInt16, IOrder.enuOrderEvent)
        oOrder.TimeInForce = CType(oReader.ReadInt16, IOrder.enuTimeInForce)

        ' An Int16 between TimeInForce and TimeLimit is read and discarded to keep the stream
        ' aligned.
        oReader.ReadInt16()

        oOrder.TimeLimit = oReader.ReadInt32
        oOrder.Acknowledged = oReader.ReadBoolean

        ' The five dates are OA doubles in this exact order; swapping any two would silently
        ' exchange their values.
        oOrder.BarExecutedDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.BarSubmittedDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.OrderDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.ExecutionDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.OrderAtTime = Date.FromOADate(oReader.ReadDouble)

        oOrder.ExecutionPrice = oReader.ReadDouble
        oOrder.PriceFactor = oReader.ReadDouble
        oOrder.Margin = oReader.ReadDouble
        oOrder.LastPrice = oReader.ReadDouble
        oOrder.LimitPrice = oReader.ReadDouble
        oOrder.StopPrice = oReader.ReadDouble

        oOrder.Quantity = oReader.ReadSingle
        oOrder.QuantityFilled = oReader.ReadSingle

        oOrder.Commission = oReader.ReadDouble
        oOrder.Submitted = oReader.ReadBoolean

        Return oOrder
    End Function
    ''' <summary>
    ''' Decodes a 5H position: an account record, symbol identity, four dates, quantities, prices,
    ''' one discarded double, P&amp;L figures, a memo and then a counted list of transactions.
    ''' </summary>
    Private Function PositionFromBinary5H(ByVal oReader As BinaryReader, ByRef oAccount As IAccount) As IPosition
        Dim lCount As Integer
        Dim nIndex As Integer
        Dim tTrans As IPosition.TypePositionTransaction
        Dim oPosition As IPosition = New CPosition

        oAccount = New CAccount
        oAccount.FromBinary(oReader)

        oPosition.Symbol = StringFromBinary(oReader)
        oPosition.Country = StringFromBinary(oReader)
        oPosition.Exchange = StringFromBinary(oReader)
        oPosition.SymbolType = CType(oReader.ReadInt16, enuSymbolType)

        oPosition.Periodicity = CType(oReader.ReadInt16, enuPeriodicity)
        oPosition.Compression = oReader.ReadInt16

        oPosition.BarEntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.BarExitDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble)

        oPosition.CloseableQuantity = oReader.ReadSingle
        oPosition.PendingBuyQuantity = oReader.ReadSingle
        oPosition.PendingSellQuantity = oReader.ReadSingle

        oPosition.PriceFactor = oReader.ReadDouble
        oPosition.Margin = oReader.ReadDouble

        oPosition.EntryPrice = oReader.ReadDouble
        oPosition.ExitPrice = oReader.ReadDouble

        ' Pre 2006-R1
        Call oReader.ReadDouble()

        ' The double read just before this line is discarded, so CurrentPL starts at the correct
        ' byte.
        oPosition.CurrentPL = oReader.ReadDouble
        oPosition.RealizedPL = oReader.ReadDouble
        oPosition.CurrentCommission = oReader.ReadDouble
        oPosition.LastPrice = oReader.ReadDouble

        oPosition.Memo = StringFromBinary(oReader)

        ' The transaction count is an Int32, followed by that many fixed records of 40 bytes each
        ' (double, two Int16, Single, three doubles). A count of 2 means 80 bytes follow; a count
        ' of zero or less skips the loop.
        lCount = oReader.ReadInt32

        For nIndex = 0 To lCount - 1
            tTrans.dTransDate = Date.FromOADate(oReader.ReadDouble)
            tTrans.nOrderAction = CType(oReader.ReadInt16, IOrder.enuOrderAction)
            tTrans.nOrderType = CType(oReader.ReadInt16, IOrder.enuOrderType)
            tTrans.fQuantity = oReader.ReadSingle
            tTrans.dPrice = oReader.ReadDouble
            tTrans.dCommission = oReader.ReadDouble
            tTrans.dAmount = oReader.ReadDouble

            ' Each stored transaction is replayed through AddTransaction with an empty first
            ' argument and False, so the position rebuilds its transaction list in stream order.
            oPosition.AddTransaction("", _
                                     tTrans.dTransDate, tTrans.nOrderAction, tTrans.nOrderType, False, _
                                     tTrans.fQuantity, tTrans.dPrice, tTrans.dCommission, tTrans.dFees, tTrans.dAmount)
        Next

        Return oPosition
    End Function

#End Region

#Region "Update to 2006-PR-5K"
    ''' <summary>
    ''' Runs the PR5K upgrade: it rewrites every trade plan, then stamps the Version table and
    ''' clears the progress text.
    ''' </summary>
    Private Sub UpdateTo2006PR5K(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)
        sVersion = "2006 PR5K"

        UpdateActivePlans5K(oDatabase, oOTUtility)

        Dim sSQL As String = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        Call oDatabase.Execute(sSQL)
        goProcess.ProcessMajor = ""
    End Sub
    ''' <summary>
    ''' Rewrites every row of TradePlans. The symbol and account identity come from the row's own
    ''' columns, and the TradePlanData blob is decoded and replaced.
    ''' </summary>
    Private Sub UpdateActivePlans5K(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility)
        Dim rsTemp As dao.Recordset
        Dim sSQL As String

        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim oBin As BinaryReader
        Dim oTradePlan As ITradePlan

        sSQL = "Select [AccountName], [Symbol], [Country], [Exchange], " & _
                      "[SymbolType],        [Periodicity], [Compression], " & _
                      "[TradePlanData] " & _
               "From [TradePlans]"
        rsTemp = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)

        ' Loop through the active plans table
        While Not rsTemp.EOF
            ' Column values arrive as Object; Option Strict Off lets them convert implicitly into
            ' the typed locals, including the enums and Short.
            sAccountName = rsTemp.Fields("AccountName").Value
            sSymbol = rsTemp.Fields("Symbol").Value
            sCountry = rsTemp.Fields("Country").Value
            sExchange = rsTemp.Fields("Exchange").Value
            nSymbolType = rsTemp.Fields("SymbolType").Value
            nPeriodicity = rsTemp.Fields("Periodicity").Value
            nCompression = rsTemp.Fields("Compression").Value
            oBin = ReadBinaryData(rsTemp.Fields("TradePlanData"))

            ' A row whose blob produces no reader is left untouched.
            If Not oBin Is Nothing Then
                ' A new plan is created for each row, so steps from an earlier row never pile onto
                ' the next one.
                oTradePlan = New VTTradePlanEngine110.CTradePlan
                Call TradePlanFromBinary5K(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, _
                                       oOTUtility, oBin, oTradePlan)
                ' The reader is closed before the same field is edited and overwritten.
                oBin.Close()

                rsTemp.Edit()
                Call TradePlanToBinary5K(oTradePlan, rsTemp.Fields("TradePlanData"))
                rsTemp.Update(dao.UpdateTypeEnum.dbUpdateRegular, False)
            End If

            rsTemp.MoveNext()
        End While

        rsTemp.Close()
    End Sub
    ''' <summary>
    ''' Builds a plan from its row columns plus the blob. The blob begins with the base name as a
    ''' length-prefixed ReadString, then Started, CurrentStep, PreviousStep and InitialQuantity,
    ''' then a step count and the steps in order.
    ''' </summary>
    Private Sub TradePlanFromBinary5K(ByVal sAccountName As String, ByVal sSymbol As String, _
                                      ByVal sCountry As String, ByVal sExchange As String, _
                                      ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, _
                                      ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, _
                                      ByVal oReader As BinaryReader, ByRef oTradePlan As ITradePlan)
        Dim nIndex As Integer
        Dim oTradeStep As ITradeStep

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange

        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        oTradePlan.TradePlanBase = oReader.ReadString
        oTradePlan.Started = oReader.ReadBoolean
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle()

        ' Trade Steps 
        Dim nStepCount As Integer = oReader.ReadInt32
        ' Steps are appended in stream order, so the rewritten blob keeps the same step order.
        For nIndex = 0 To nStepCount - 1
            oTradeStep = New CTradeStep

            TradeStepFromBinary5K(oReader, oOTUtility, oTradeStep)
            oTradePlan.AddTradeStep(oTradeStep)
        Next
    End Sub
    ''' <summary>
    ''' Writes the plan header in exactly the order TradePlanFromBinary5K reads it, then the step
    ''' count and each step. Identity fields are not written because they live in their own columns.
    ''' Every step is written, but undefined conditions inside each step are dropped.
    ''' </summary>
    Private Sub TradePlanToBinary5K(ByRef oTradePlan As ITradePlan, ByVal oField As dao.Field)
        Dim oMS As MemoryStream = New MemoryStream
        Dim oWriter As BinaryWriter = New BinaryWriter(oMS)

        oWriter.Write(oTradePlan.TradePlanBase)
        oWriter.Write(oTradePlan.Started)
        oWriter.Write(oTradePlan.CurrentStep)
        oWriter.Write(oTradePlan.PreviousStep)
        oWriter.Write(oTradePlan.InitialQuantity)

        oWriter.Write(oTradePlan.Steps.Count)
        Dim oTradeStep As ITradeStep
        For Each oTradeStep In oTradePlan.Steps
            TradeStepToBinary5K(oTradeStep, oWriter)
        Next

        ' The stream is passed to AppendBinaryData before the writer is closed, because closing a
        ' BinaryWriter also closes its underlying MemoryStream.
        Call AppendBinaryData(oMS, oField)
        oWriter.Close()
    End Sub

    ''' <summary>
    ''' Reads one step. It skips a Single and a Boolean, the slots the writers fill with 0 and
    ''' False, then reads the flags, two OA dates and a counted list of conditions.
    ''' </summary>
    Private Sub TradeStepFromBinary5K(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
        Dim nIndex As Integer
        Dim oTradeCondition As ITradeCondition

        Call oReader.ReadSingle()
        Call oReader.ReadBoolean()

        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

        Dim nConditionCount As Integer = oReader.ReadInt32
        ' Conditions are added in stream order, including any downgraded to enuUndefined; those
        ' are filtered out when the step is written back.
        For nIndex = 0 To nConditionCount - 1
            oTradeCondition = New CTradeCondition

            TradeConditionFromBinary5K(oReader, oOTUtility, oTradeCondition)
            oTradeStep.Conditions.Add(oTradeCondition)
        Next
    End Sub

    ''' <summary>
    ''' Same layout as TradeStepToBinary5D, but it writes each condition through
    ''' TradeConditionToBinary5K.
    ''' </summary>
    Private Sub TradeStepToBinary5K(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)
        oWriter.Write(0.0F)
        oWriter.Write(False)
        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)

        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)

        Dim oCondition As ITradeCondition
        Dim nCount As Integer
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nCount += 1
        Next
        oWriter.Write(nCount)
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                TradeConditionToBinary5K(oCondition, oWriter)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads a condition the same way as TradeConditionFromBinary5D: order block, stop block with
    ''' name-matched parameters or a discard path that stays aligned, then the trailing fields.
    ''' Order details here go through OrderDetailsFromBinary5K.
    ''' </summary>
    Private Sub TradeConditionFromBinary5K(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, _
                                           ByRef oTradeCondition As ITradeCondition)

        Dim oSDKCollection As SortedList = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

        oTradeCondition.ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)

        If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder) Or _
            (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth) Then

            oTradeCondition.Orders().Add(New CTradePlanOrder)
            OrderDetailsFromBinary5K(oReader, oTradeCondition.Orders(0))
        End If

        If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual) Or _
            (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth And _
            oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop) Then

            ' One length byte, so the stop key is at most 255 characters long.
            Dim lCount As Integer = oReader.ReadByte
            Dim sKey As String = New String(oReader.ReadChars(lCount))

            ' This count is needed in both branches below so the parameter records are always
            ' consumed.
            Dim nNumParams As Integer = oReader.ReadInt32

            If oSDKCollection.ContainsKey(sKey) Then
                oTradeCondition.Stop = oOTUtility.CreateStop(oSDKCollection.Item(sKey))
            End If

            If Not oTradeCondition.Stop Is Nothing _
               AndAlso oTradeCondition.Stop.Compiled Then

                Dim fValue As Single
                Dim nOffset As Integer
                For nOffset = 0 To nNumParams - 1
                    ' Read Parameter Name
                    lCount = oReader.ReadByte
                    Dim sParam As String = New String(oReader.ReadChars(lCount))

                    ' Read Parameter Value
                    fValue = oReader.ReadSingle

                    ' The value lands only when the stored name matches the stop's parameter at
                    ' the same index, ignoring case; otherwise the stop keeps its own value.
                    If (StrComp(sParam, oTradeCondition.Stop.ParameterName(nOffset), VB.CompareMethod.Text) = 0) Then
                        oTradeCondition.Stop.ParameterValue(nOffset) = fValue
                    End If
                Next
                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)
            Else
                ' Without a usable stop, both becomes order and virtual becomes undefined, so the
                ' later write drops the stop half or the whole condition.
                oTradeCondition.Stop = Nothing

                If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
                Else
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
                End If

                Dim nOffset As Integer
                ' The parameter records, the Boolean and the Int16 are still read, so the trailing
                ' fields below start at the right byte.
                For nOffset = 0 To nNumParams - 1
                    ' Read Parameter Name Key
                    lCount = oReader.ReadByte
                    Call oReader.ReadChars(lCount)

                    ' Read Parameter Value
                    Call oReader.ReadSingle()
                Next

                Call oReader.ReadBoolean()
                Call oReader.ReadInt16()
            End If
        End If

        ' Every condition ends with these fields, whatever its type.
        oTradeCondition.ModifiedEntry = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32

    End Sub
#End Region

End Module
