' Rewrites the binary blob columns of a DAO database in place, covering open and historical orders
' and confirmations, trade-plan templates and active trade plans. Each row is read, deserialized,
' adjusted and serialized again, and then its field is replaced before moving on. Trade plans are
' read top-down through one shared BinaryReader: plan, then steps, then conditions, then order
' details, then option finder settings and option search settings. Each reader consumes exactly
' the fields its writer stored, in the same order, so the stream position carries correctly from
' one call to the next. Conditions left with an undefined type are not written back.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Data.SqlClient
Imports System.Data
Imports dao
Imports ZenveLor
Imports VTTradePlanEngine110
Imports VelnoMex.CDBUtils

Imports ZenveLor.IOrder.enuOrderType
Imports ZenveLor.IOrder.enuTimeInForce
Imports ZenveLor.IOptionable.enuMoneyOffset
Imports ZenveLor.enuPeriodicity
Imports ZenveLor.IOrder.enuOrderClass
Imports enuConditionType = ZenveLor.ITradeCondition.enuConditionType
Imports enuVirtualType = ZenveLor.ITradeCondition.enuVirtualType
Imports enuOrderClass = ZenveLor.IOrder.enuOrderClass
Imports ZenveLor.ITradeCondition.enuVirtualType
Imports ZenveLor.IOrder.enuOrderEvent
Imports ZenveLor.IOrder.enuOffsetDirection
Imports ZenveLor.IOrder.enuOffsetUnit
Imports ZenveLor.IOrder.enuOrderAction
Imports ZenveLor.INSStops.enuEntryCalcOptions
Imports ZenveLor.ITradePlanTemplate.enuTradePlanBase
Imports ZenveLor.ITradePlanTemplate.enuOptionsClass
Imports ZenveLor.ITradePlanTemplate.enuTemplateTarget
Imports ZenveLor.enuSecurityUnderlyerType

Partial Friend Module modDBUpdates
    ''' <summary>
    ''' Rewrites every order blob in the chosen table. Each row is parsed with
    ''' OrderFromBinary2016PR3D, marked single-leg, serialized with OrderToBinary2016PR3D and copied
    ''' back into OrderData. oAcct stays Nothing throughout and is passed unchanged to both the read
    ''' and the write call.
    ''' </summary>
    Private Sub UpdateOrders2016PR3D(oDatabase As dao.Database, bHistorical As Boolean)
        Dim oAcct As ZenveLor.IAccount = Nothing
        Dim oOrder As ZenveLor.IOrder
        Dim oReader As BinaryReader
        Dim oRS As dao.Recordset
        Dim oStream As MemoryStream
        Dim oWriter As BinaryWriter
        Dim sSQL As String
        Dim sTableName As String

        ' The flag only selects the table name; the work done on each row is the same for both
        ' tables.
        If bHistorical Then
            sTableName = "HistoricalOrders"
        Else
            sTableName = "OpenOrders"
        End If

        sSQL = "Select [OrderData] From [" & sTableName & "] "

        ' The recordset is opened as a dynaset because it must be updatable for the Edit and
        ' Update calls below; a DAO snapshot is read-only.
        oRS = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)

        Do While oRS.EOF = False

            oReader = ReadBinaryData(oRS.Fields("OrderData"))
            oOrder = OrderFromBinary2016PR3D(oReader, oAcct)
            ' The reader is closed as soon as the order has been parsed; nothing more is read from
            ' the row.
            oReader.Close()
            oReader = Nothing

            ' Every order is written back with MultiLeg False and NumMultiLegs 0, whatever values
            ' it was stored with.
            oOrder.MultiLeg = False
            oOrder.NumMultiLegs = 0

            oStream = New System.IO.MemoryStream
            oWriter = New System.IO.BinaryWriter(oStream)
            OrderToBinary2016PR3D(oOrder, oAcct, oWriter)

            ' DAO requires Edit before the field is changed, and Update commits the change. Moving
            ' to the next record without calling Update would discard the new bytes.
            oRS.Edit()
            AppendBinaryData(oStream, oRS.Fields("OrderData"))
            oRS.Update(UpdateTypeEnum.dbUpdateRegular, False)

            ' BinaryWriter.Close also closes the MemoryStream it wraps, so this must come after
            ' AppendBinaryData has copied the bytes.
            oWriter.Close()
            oStream = Nothing
            oWriter = Nothing

            ' The loop stops when EOF becomes True, so an empty table is left untouched.
            oRS.MoveNext()

        Loop

        oRS.Close()
        oRS = Nothing

    End Sub

    ''' <summary>
    ''' Rewrites each template's TradePlanData blob. Every row is read into a new CTradePlan and
    ''' then written again through the writer overload of TradePlanToBinary2016PR3D. The stops
    ''' collection is fetched once and shared by every row. Template rows have no identity columns,
    ''' so fixed literal values stand in for account, symbol, exchange, type, periodicity and
    ''' compression.
    ''' </summary>
    Private Sub UpdateTemplates2016PR3D(oDatabase As dao.Database, oOTUtility As ZenveLor.IOTUtility)
        Dim colSDKCollection As SortedList
        Dim oWriter As BinaryWriter
        Dim oReader As BinaryReader
        Dim oRS As dao.Recordset
        Dim oStream As MemoryStream
        Dim oTradePlan As ITradePlan
        Dim sSQL As String


        sSQL = "Select [TradePlanData] From [TemplateData]"
        oRS = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
        ' Fetched once before the loop. Stop lookups in TradeConditionFromBinary2016PR3D resolve
        ' stored stop names against this list.
        colSDKCollection = oOTUtility.GetSDKCollection(ZenveLor.IOTUtility.enuSDKCollectionType.enuStops)

        Do While oRS.EOF = False

            oTradePlan = New CTradePlan

            oReader = ReadBinaryData(oRS.Fields("TradePlanData"))
            ' The literal arguments are copied onto the plan before anything is read from the
            ' stream, so the rewritten template carries them rather than any per-row values.
            TradePlanFromBinary2016PR3D("", "", "", "", -1, 255, 0, "", colSDKCollection, oOTUtility, oReader, oTradePlan)

            oStream = New System.IO.MemoryStream
            oWriter = New System.IO.BinaryWriter(oStream)
            ' The plan is serialized into oStream, which AppendBinaryData then copies into the
            ' field while the row is in edit mode.
            TradePlanToBinary2016PR3D(oTradePlan, oWriter)

            oRS.Edit()
            AppendBinaryData(oStream, oRS.Fields("TradePlanData"))
            oRS.Update(UpdateTypeEnum.dbUpdateRegular, False)

            oReader.Close()
            oReader = Nothing
            oTradePlan = Nothing
            ' Closing the writer also closes oStream, so this must stay after AppendBinaryData.
            oWriter.Close()
            oWriter = Nothing
            oStream = Nothing

            oRS.MoveNext()

        Loop

        oRS.Close()
    End Sub

    ''' <summary>
    ''' Rewrites each active trade plan. Unlike templates, the plan's account, symbol, country,
    ''' exchange, symbol type, periodicity, compression and TPExchange come from the row's own
    ''' columns and are applied before the blob is read. The three-argument
    ''' TradePlanToBinary2016PR3D then serializes the plan and writes it back into the row.
    ''' </summary>
    Private Sub UpdateActivePlans2016PR3D(oDatabase As dao.Database, oOTUtility As ZenveLor.IOTUtility)
        Dim colSDKCollection As SortedList
        Dim nCompression As Short
        Dim nPeriodicity As ZenveLor.enuPeriodicity
        Dim nSymbolType As ZenveLor.enuSymbolType
        Dim oBinary As BinaryReader
        Dim oRS As dao.Recordset
        Dim oTradePlan As ITradePlan
        Dim sAccountName As String
        Dim sCountry As String
        Dim sExchange As String
        Dim sSQL As String
        Dim sSymbol As String
        Dim sTPExchange As String


        sSQL = "Select * From [TradePlans]"
        oRS = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
        colSDKCollection = oOTUtility.GetSDKCollection(ZenveLor.IOTUtility.enuSDKCollectionType.enuStops)

        Do While oRS.EOF = False

            sAccountName = CType(oRS.Fields("AccountName").Value, String)

            sSymbol = CType(oRS.Fields("Symbol").Value, String)
            sCountry = CType(oRS.Fields("Country").Value, String)
            sExchange = CType(oRS.Fields("Exchange").Value, String)
            ' These integer values are assigned to enum variables through implicit conversion,
            ' which Option Strict Off allows.
            nSymbolType = CInt(oRS.Fields("SymbolType").Value)
            nPeriodicity = CInt(oRS.Fields("Periodicity").Value)
            nCompression = CShort(oRS.Fields("Compression").Value)
            sTPExchange = CType(oRS.Fields("TPExchange").Value, String)

            oBinary = ReadBinaryData(oRS.Fields("TradePlanData"))

            ' A row whose blob gives no reader is skipped completely. It is neither edited nor
            ' updated, so its stored data stays exactly as it was.
            If oBinary Is Nothing = False Then
                oTradePlan = New CTradePlan
                TradePlanFromBinary2016PR3D(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, sTPExchange, colSDKCollection, oOTUtility, oBinary, oTradePlan)

                oBinary.Close()
                oRS.Edit()
                ' Passing True makes the helper append the new bytes to the field. With False, the
                ' serialized plan would never reach the row.
                TradePlanToBinary2016PR3D(oTradePlan, True, oRS.Fields("TradePlanData"))
                oRS.Update(UpdateTypeEnum.dbUpdateRegular, False)

            End If

            oRS.MoveNext()

        Loop

        oRS.Close()

    End Sub

    ''' <summary>
    ''' Wraps the writer-based overload. It builds a fresh MemoryStream, serializes the plan into it
    ''' and, only when bAppendData is True, copies the result into oField. When the flag is False,
    ''' the bytes are produced and then dropped when the writer closes.
    ''' </summary>
    Private Sub TradePlanToBinary2016PR3D(ByRef oTradePlan As ITradePlan, bAppendData As Boolean, oField As dao.Field)
        '****************************************************************************************************
        'DESCRIPTION: Serialize the provided TradePlan object to binary data
        'PARAMETERS:  oTradePlan - TradePlan to serialize
        '             bAppendData - If true, appends binary data to provided field
        '             oField - Field to append data to
        'NOTES:       TradePlanConditions and options included in TradeCondition will be serialized too
        '****************************************************************************************************

        Dim oStream As MemoryStream
        Dim oWriter As BinaryWriter

        oStream = New System.IO.MemoryStream
        oWriter = New System.IO.BinaryWriter(oStream)

        TradePlanToBinary2016PR3D(oTradePlan, oWriter)

        If bAppendData = True Then
            AppendBinaryData(oStream, oField)
        End If

        ' Closing the writer also closes the MemoryStream, so the append must happen before this
        ' line.
        oWriter.Close()

    End Sub

    ''' <summary>
    ''' The identity fields are set from the parameters first. After that, the stream is read in
    ''' this fixed layout: Int16 target, Int16 options class, string base, four Booleans, two OLE
    ''' Automation dates, two Int32 step indexes, a Single quantity, an Int32 step count with that
    ''' many steps, then finder settings and search settings. Reading any field with the wrong width
    ''' shifts every value that follows.
    ''' </summary>
    Private Sub TradePlanFromBinary2016PR3D(sAccountName As String, sSymbol As String, sCountry As String, sExchange As String, nSymbolType As ZenveLor.enuSymbolType, nPeriodicity As ZenveLor.enuPeriodicity, nCompression As Short, sTPExchange As String, colStops As SortedList, oOTUtility As ZenveLor.IOTUtility, oReader As BinaryReader, ByRef oTradePlan As ITradePlan)
        '****************************************************************************************************
        'DESCRIPTION: De-serialize the provided TradePlan object from binary data
        'PARAMETERS:  oTradePlan - TradePlan to de-serialize
        '             oReader - Binary reader to read TradePlan data from
        '             sAccountName - Account Name to use instead of name in data (can differ when importing)
        'NOTES:       Must de-serialize into the exact same order that serialization wrote data
        '****************************************************************************************************

        Dim nLoop1 As Integer
        Dim nStepCount As Integer
        Dim oTradeStep As ITradeStep

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression
        oTradePlan.TPExchange = sTPExchange

        oTradePlan.TemplateTarget = oReader.ReadInt16
        oTradePlan.OptionsClass = oReader.ReadInt16
        oTradePlan.TradePlanBase = oReader.ReadString

        oTradePlan.LongSide = oReader.ReadBoolean()

        oTradePlan.CloseAllOnComplete = oReader.ReadBoolean()
        oTradePlan.Started = oReader.ReadBoolean()
        oTradePlan.Completed = oReader.ReadBoolean()

        ' Dates are stored as OLE Automation doubles. FromOADate reverses the ToOADate used when
        ' writing, as TradeStepToBinary2016PR3D shows for steps.
        oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)

        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle


        ' reads length of the next array
        nStepCount = oReader.ReadInt32

        ' A count of 0 adds no steps, and the reader moves straight on to the finder settings.
        For nLoop1 = 0 To nStepCount - 1
            oTradeStep = New CTradeStep()
            TradeStepFromBinary2016PR3D(oTradeStep, oReader, colStops, oOTUtility)
            ' Each step is fully read, including its conditions and orders, before it is added, so
            ' steps keep the order they had in the stream.
            oTradePlan.AddTradeStep(oTradeStep)
        Next

        ' IdentifyLegs runs only once every step, condition and order has been attached, so it
        ' sees the complete plan.
        oTradePlan.IdentifyLegs()

        ' Fresh settings objects are created before each read. Finder settings precede search
        ' settings in the stream, so these two calls cannot be swapped.
        oTradePlan.OptionFinderSettings = New COptionFinderSettings
        OptionFindersettingsFromBinary2016PR3D(oTradePlan.OptionFinderSettings, oReader)

        oTradePlan.OptionSearchSettings = New COptionSearchSettings
        OptionSearchSettingsFromBinary2016PR3D(oTradePlan.OptionSearchSettings, oReader)

    End Sub

    ''' <summary>
    ''' Writes a step in the layout TradeStepFromBinary2016PR3D reads: two Booleans, two OLE
    ''' Automation dates, UnderlyerClose, a condition count, then each condition record. Conditions
    ''' whose type is enuUndefined are left out of both the count and the records.
    ''' </summary>
    Private Sub TradeStepToBinary2016PR3D(oTradeStep As ZenveLor.ITradeStep, oWriter As BinaryWriter)
        '****************************************************************************************************
        'DESCRIPTION: Serialize the provided TradeStep objec to binary stream
        'PARAMETERS:  oTradeStep - TradeStep to serialize
        '             oWriter - Writer to write to
        'NOTES:       Writes TradeConditions included in the TradeStep
        '****************************************************************************************************
        Dim oTradeCondition As ITradeCondition

        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)

        oWriter.Write(oTradeStep.StartDate.ToOADate())
        oWriter.Write(oTradeStep.CompletedDate.ToOADate())

        ' The reader takes this value back with ReadSingle, so the two stay aligned only while the
        ' property is written as a Single.
        oWriter.Write(oTradeStep.UnderlyerClose)

        ' Counting happens in a separate first pass because the count must precede the records.
        ' For example, three conditions of which one is enuUndefined write 2, followed by two
        ' condition records.
        Dim nWrittenCount As Integer = 0
        For Each oTradeCondition In oTradeStep.Conditions
            If (oTradeCondition.ConditionType <> enuConditionType.enuUndefined) Then nWrittenCount += 1
        Next
        oWriter.Write(nWrittenCount)

        For Each oTradeCondition In oTradeStep.Conditions

            ' This must use the same filter as the counting loop above. Otherwise the reader would
            ' expect a different number of records than were written.
            If (oTradeCondition.ConditionType <> enuConditionType.enuUndefined) Then
                TradeConditionToBinary2016PR3D(oTradeCondition, oWriter)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Mirrors TradeStepToBinary2016PR3D field by field. Each condition record is handed to
    ''' TradeConditionFromBinary2016PR3D with the shared stops list and utility, which it needs to
    ''' rebuild stops.
    ''' </summary>
    Private Sub TradeStepFromBinary2016PR3D(ByRef oTradeStep As ITradeStep, oReader As BinaryReader, colStops As SortedList, oOTUtility As ZenveLor.IOTUtility)
        '****************************************************************************************************
        'DESCRIPTION: De-serialize the provided TradeStep object from binary data
        'PARAMETERS:  oTradeStep - TradeStep to de-serialize
        '             oReader - Binary reader to read data for TradeStep
        'NOTES:       Must de-serialize into the exact same order that serialization wrote data
        '****************************************************************************************************

        Dim nLoop As Integer
        Dim nCount As Integer
        Dim oTradeCondition As ITradeCondition

        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean

        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

        oTradeStep.UnderlyerClose = oReader.ReadSingle

        nCount = oReader.ReadInt32
        ' A count of 0 leaves Conditions unchanged. Each condition is built fresh and added only
        ' after its whole record has been read.
        For nLoop = 0 To nCount - 1
            oTradeCondition = New CTradeCondition
            TradeConditionFromBinary2016PR3D(oTradeCondition, oReader, colStops, oOTUtility)
            oTradeStep.Conditions.Add(oTradeCondition)
        Next

    End Sub

    ''' <summary>
    ''' Reads two Int16 type codes, then an orders block present only for enuOrder or enuBoth, then
    ''' a stop block present only for virtual stops, then a fixed trailer read for every condition.
    ''' Unknown stops still have their bytes consumed so the reader stays aligned. Multi-leg
    ''' settings are never read from the stream; every condition gets the same fixed values at the
    ''' end.
    ''' </summary>
    Private Sub TradeConditionFromBinary2016PR3D(ByRef oTradeCondition As ITradeCondition, oReader As BinaryReader, colStops As SortedList, oOTUtility As ZenveLor.IOTUtility)
        '****************************************************************************************************
        'DESCRIPTION: De-serialize the provided TradeCondition object from binary data
        'PARAMETERS:  oTradeCondition - TradeCondition to de-serialize
        '             oReader - Binary reader to read data for TradeCondition
        'NOTES:       Must de-serialize into the exact same order that serialization wrote data
        '****************************************************************************************************

        Dim nLoop2 As Integer
        Dim nCount As Integer
        Dim nStrLen As Integer
        Dim nParamCount As Integer
        Dim sParamName As String
        Dim sStopName As String
        Dim nParamValue As Single
        Dim oOrder As ITradePlanOrder

        oTradeCondition.ConditionType = oReader.ReadInt16
        oTradeCondition.VirtualType = oReader.ReadInt16

        ' Only enuOrder and enuBoth carry an Int32 order count followed by order records. For any
        ' other type, the next bytes belong to the stop block or the trailer.
        If (oTradeCondition.ConditionType = enuConditionType.enuOrder) Or _
           (oTradeCondition.ConditionType = enuConditionType.enuBoth) Then

            ' Read the execution/queuing options
            nCount = oReader.ReadInt32()
            For nLoop2 = 0 To nCount - 1
                oOrder = New CTradePlanOrder()
                OrderDetailsFromBinary2016PR3D(oOrder, oReader)
                oTradeCondition.Orders.Add(oOrder)
            Next

        End If

        ' If this a stop (correct types and version) then we need to restore the Stop
        If ((oTradeCondition.ConditionType = enuConditionType.enuVirtual) Or _
            (oTradeCondition.ConditionType = enuConditionType.enuBoth)) AndAlso (oTradeCondition.VirtualType = enuVirtualType.enuStop) Then
            ' The stop name is stored as a one-byte length followed by that many characters, so it
            ' can be at most 255 long. For example, a byte of 15 is followed by 15 characters.
            nStrLen = oReader.ReadByte
            sStopName = New String(oReader.ReadChars(nStrLen))
            nParamCount = oReader.ReadInt32

            ' The comparison is case-insensitive, so any casing of this name is normalized to the
            ' exact spelling used as the lookup key below.
            If (StrComp(sStopName, "Break even stop", CompareMethod.Text) = 0) Then
                sStopName = "Break Even Stop"
            End If

            ' A stop is created only when its name is a key in colStops. Otherwise Stop is left as
            ' it was and the else branch below handles the condition.
            If (colStops.ContainsKey(sStopName)) Then
                oTradeCondition.Stop = oOTUtility.CreateStop(colStops.Item(sStopName))
            End If

            ' Stored parameters are applied only to a stop that exists and reports Compiled. Any
            ' other case falls through to discarding the stop bytes.
            If (oTradeCondition.Stop Is Nothing = False) AndAlso oTradeCondition.Stop.Compiled = True Then
                For nLoop2 = 0 To nParamCount - 1
                    nStrLen = oReader.ReadByte
                    sParamName = New String(oReader.ReadChars(nStrLen))
                    nParamValue = oReader.ReadSingle

                    ' Assign the parameter to the correct Stop parameter
                    If StrComp(sParamName, oTradeCondition.Stop.ParameterName(nLoop2), CompareMethod.Text) = 0 Then
                        oTradeCondition.Stop.ParameterValue(nLoop2) = nParamValue
                    End If
                Next

                ' These three values always follow the parameter list, whatever the parameter
                ' count.
                oTradeCondition.Stop.EntryCalcOption = oReader.ReadInt32
                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                oTradeCondition.Stop.Unit = oReader.ReadInt16

                ' Runs only after all stop values have been assigned, so it works with the
                ' complete stop.
                oTradeCondition.RefreshStopInfo()

            Else
                ' We no longer support selected or removed stops, change this to a without close
                oTradeCondition.Stop = Nothing

                ' Change too a Exceeds which does not have a Stop defined
                If (oTradeCondition.ConditionType = enuConditionType.enuBoth) Then
                    ' enuBoth becomes enuOrder and keeps the orders read above. enuVirtual becomes
                    ' enuUndefined, which TradeStepToBinary2016PR3D skips, so such a condition
                    ' disappears when the plan is written back.
                    oTradeCondition.ConditionType = enuConditionType.enuOrder
                Else
                    oTradeCondition.ConditionType = enuConditionType.enuUndefined
                End If

                ' The unused parameter names and values, plus the three trailing stop values, must
                ' still be consumed. Skipping them would leave the reader inside the stop block,
                ' and every later field would be read from the wrong bytes.
                For nLoop2 = 0 To nParamCount - 1
                    nStrLen = oReader.ReadByte
                    Call oReader.ReadChars(nStrLen)
                    Call oReader.ReadSingle()
                Next

                oReader.ReadInt32()
                oReader.ReadBoolean()
                oReader.ReadInt16()

            End If

        End If

        ' This trailer is read for every condition type, after any orders block and stop block.
        oTradeCondition.ModifiedEntry = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32
        oTradeCondition.VBARule = oReader.ReadString()
        oTradeCondition.StopAlwaysActive = oReader.ReadBoolean()
        oTradeCondition.SimBasedTesting = oReader.ReadBoolean()
        oTradeCondition.TestStopDuringTradingSession = oReader.ReadBoolean()

        ' The stream holds no multi-leg fields, so every condition leaves here single-leg: market,
        ' GTC, zero level and above-close offset.
        oTradeCondition.MultiLegOrder = False
        oTradeCondition.MultiLegOrderType = ZenveLor.IOrder.enuOrderType.enuMarket
        oTradeCondition.MultiLegOrderTIF = ZenveLor.IOrder.enuTimeInForce.enuGTC
        oTradeCondition.MultiLegOrderLevel = 0
        oTradeCondition.MultiLegOrderLevelUnit = 0
        oTradeCondition.MultiLegOffsetDirection = ZenveLor.IOrder.enuOffsetDirection.enuAboveClose

    End Sub


    ''' <summary>
    ''' Reads a fixed run of fields: class, leg, status flags, three strings, four Int16 codes,
    ''' sizes, offsets and dates. Spread and call orders are followed by an extra option block. The
    ''' route is normalized only after all bytes have been consumed, so that change cannot affect
    ''' alignment.
    ''' </summary>
    Private Sub OrderDetailsFromBinary2016PR3D(ByRef oOrder As ZenveLor.ITradePlanOrder, oReader As BinaryReader)
        '****************************************************************************************************
        'DESCRIPTION: De-serialize the provided Order from binary data
        'PARAMETERS:  oOrder - Order to de-serialize
        '             oReader - Binary reader to read data for order
        'NOTES:       Must de-serialize into the exact same order that serialization wrote data
        '****************************************************************************************************

        oOrder.OrderClass = oReader.ReadInt16
        oOrder.LegID = oReader.ReadInt32
        oOrder.OrderSubmitted = oReader.ReadBoolean
        oOrder.OrderFilled = oReader.ReadBoolean
        oOrder.OrderError = oReader.ReadBoolean

        oOrder.OrderRoute = oReader.ReadString()
        oOrder.OrderToken = oReader.ReadString()
        oOrder.OrderNumber = oReader.ReadString

        oOrder.OrderEvent = oReader.ReadInt16
        oOrder.OrderAction = oReader.ReadInt16
        oOrder.OrderType = oReader.ReadInt16
        oOrder.OrderTIF = oReader.ReadInt16

        oOrder.ATRPeriods = oReader.ReadInt32
        oOrder.TimeLimit = oReader.ReadInt32
        oOrder.Quantity = oReader.ReadSingle
        oOrder.QuantityPercent = oReader.ReadSingle
        oOrder.LimitOffset = oReader.ReadDouble
        oOrder.StopOffset = oReader.ReadDouble
        oOrder.TriggerTime = Date.FromOADate(oReader.ReadDouble)


        oOrder.SubmittedStopPrice = oReader.ReadDouble
        oOrder.StopOffsetDirection = oReader.ReadInt16
        oOrder.StopOffsetUnit = oReader.ReadInt16
        oOrder.LimitOffsetDirection = oReader.ReadInt16
        oOrder.LimitOffsetUnit = oReader.ReadInt16

        oOrder.TriggerAtTime = oReader.ReadBoolean
        oOrder.AllorNone = oReader.ReadBoolean

        oOrder.DateSubmitted = Date.FromOADate(oReader.ReadDouble)
        oOrder.DateExecuted = Date.FromOADate(oReader.ReadDouble)

        oOrder.SubmittedPrice = oReader.ReadDouble()
        oOrder.ExecutedPrice = oReader.ReadDouble()

        ' Only spread and call classes carry these option fields. Reading them for any other class
        ' would consume the next record's bytes.
        If (oOrder.OrderClass = enuOrderClass.enuSpread) OrElse (oOrder.OrderClass = enuOrderClass.enuCall) Then
            oOrder.OptionRoll = oReader.ReadInt32
            oOrder.OptionExpiration = oReader.ReadInt32
            oOrder.OptionITM = oReader.ReadBoolean
            oOrder.OptionOffset = oReader.ReadInt16
            oOrder.OptionOffsetAmount = oReader.ReadSingle()
            oOrder.UseWeeklyOptions = oReader.ReadBoolean()

            ' Only due this for submitted orders, option will be removed when executed
            If oOrder.OrderSubmitted Then
                ' The contract bytes exist only for submitted orders, matching the OrderSubmitted
                ' flag read earlier in this record.
                oOrder.OptionContract = New COption
                If VelnoMex.modUtilityMain.goGlobals.Mode = enuMode.SIMULATION_MODE Or VelnoMex.modUtilityMain.goGlobals.Mode = enuMode.SIMULATION_MODE Then
                    '-- Because we are simulating, the option could be from the real option chain so we must set False here to tell the FromBinary()
                    '-- function to check for a virtual chain match
                    oOrder.OptionContract.IsFromRealChain = False
                End If
                ' FromBinary continues on the same reader, so the contract's bytes sit inside this
                ' order's record, and this order's reading ends after them.
                oOrder.OptionContract.FromBinary(oReader)
            End If
        End If

        ' The comparison ignores case. Only this one route name is replaced; every other route is
        ' kept as read.
        If StrComp(oOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then
            oOrder.OrderRoute = "Default"
        End If


    End Sub
    ''' <summary>
    ''' Each property is written with the BinaryWriter overload for its own type. The matching read
    ''' must use the same widths: Int32 for TargetType, strings for the point and range fields, and
    ''' so on. This writer also emits the two spread-percent values between BidAskSpreadMax and
    ''' IVMin.
    ''' </summary>
    Public Sub OptionFinderSettingsToBinary2016PR3D(oOptionFinderSettings As ZenveLor.IOptionFinderSettings, oWriter As BinaryWriter)
        '****************************************************************************************************
        'DESCRIPTION: Writes the settings to a binary stream
        'PARAMTERS:   oWriter - BinaryWriter to write to
        '****************************************************************************************************

        oWriter.Write(oOptionFinderSettings.TargetType)
        oWriter.Write(oOptionFinderSettings.PointPrice)
        oWriter.Write(oOptionFinderSettings.PointTime)
        oWriter.Write(oOptionFinderSettings.PointLoss)
        oWriter.Write(oOptionFinderSettings.RangePrice1)
        oWriter.Write(oOptionFinderSettings.RangeTime1)
        oWriter.Write(oOptionFinderSettings.RangePrice2)
        oWriter.Write(oOptionFinderSettings.RangeTime2)
        oWriter.Write(oOptionFinderSettings.RangeLoss1)
        oWriter.Write(oOptionFinderSettings.RangeLoss2)
        oWriter.Write(oOptionFinderSettings.DoubleRangePrice1)
        oWriter.Write(oOptionFinderSettings.DoubleRangeTime1)
        oWriter.Write(oOptionFinderSettings.DoubleRangePrice2)
        oWriter.Write(oOptionFinderSettings.DoubleRangeTime2)
        oWriter.Write(oOptionFinderSettings.DoubleRangePrice3)
        oWriter.Write(oOptionFinderSettings.DoubleRangePrice4)
        oWriter.Write(oOptionFinderSettings.RiskFixedLoss)
        oWriter.Write(oOptionFinderSettings.MarginMin)
        oWriter.Write(oOptionFinderSettings.MarginMax)
        oWriter.Write(oOptionFinderSettings.PriceMin)
        oWriter.Write(oOptionFinderSettings.PriceMax)
        oWriter.Write(oOptionFinderSettings.VolumeMin)
        oWriter.Write(oOptionFinderSettings.VolumeMax)
        oWriter.Write(oOptionFinderSettings.BidAskSpreadMin)
        oWriter.Write(oOptionFinderSettings.BidAskSpreadMax)
        oWriter.Write(oOptionFinderSettings.BidAskSpreadPercentMin)
        oWriter.Write(oOptionFinderSettings.BidAskSpreadPercentMax)
        oWriter.Write(oOptionFinderSettings.IVMin)
        oWriter.Write(oOptionFinderSettings.IVMax)
        oWriter.Write(oOptionFinderSettings.RunAllPlans)
        oWriter.Write(oOptionFinderSettings.ApplyFilters)
        oWriter.Write(oOptionFinderSettings.LossAmount)
        oWriter.Write(oOptionFinderSettings.AdjustedLossAmount1)
        oWriter.Write(oOptionFinderSettings.AdjustedLossAmount2)
        oWriter.Write(oOptionFinderSettings.CalcMarginMax)
        oWriter.Write(oOptionFinderSettings.CalcRiskMax)
        oWriter.Write(oOptionFinderSettings.IVMultiplier)
        oWriter.Write(oOptionFinderSettings.MaxPriceAtExpiration)
        oWriter.Write(oOptionFinderSettings.OptionFinderDirection)

    End Sub

    ''' <summary>
    ''' The reader consumes fields in this fixed order with fixed widths. A single mismatch in type
    ''' or order shifts every value after it, and also shifts the search settings read next from the
    ''' same stream.
    ''' </summary>
    Public Sub OptionFindersettingsFromBinary2016PR3D(ByRef oSettings As ZenveLor.IOptionFinderSettings, oReader As BinaryReader)
        '****************************************************************************************************
        'DESCRIPTION: Reads the settings from a binary stream
        'PARAMTERS:   oReader - BinaryReader to read from
        'NOTES:       If adding new settings to THIS binary stream do NOT change the order of the reading 
        '             on the PREVIOUS settings, just add to the end so backward compatibility still works
        '****************************************************************************************************

        oSettings.TargetType = oReader.ReadInt32
        oSettings.PointPrice = oReader.ReadString
        oSettings.PointTime = oReader.ReadString
        oSettings.PointLoss = oReader.ReadString
        oSettings.RangePrice1 = oReader.ReadString
        oSettings.RangeTime1 = oReader.ReadString
        oSettings.RangePrice2 = oReader.ReadString
        oSettings.RangeTime2 = oReader.ReadString
        oSettings.RangeLoss1 = oReader.ReadString
        oSettings.RangeLoss2 = oReader.ReadString
        oSettings.DoubleRangePrice1 = oReader.ReadString
        oSettings.DoubleRangeTime1 = oReader.ReadString
        oSettings.DoubleRangePrice2 = oReader.ReadString
        oSettings.DoubleRangeTime2 = oReader.ReadString
        oSettings.DoubleRangePrice3 = oReader.ReadString
        oSettings.DoubleRangePrice4 = oReader.ReadString
        oSettings.RiskFixedLoss = oReader.ReadBoolean
        oSettings.MarginMin = oReader.ReadDouble
        oSettings.MarginMax = oReader.ReadDouble
        oSettings.PriceMin = oReader.ReadSingle
        oSettings.PriceMax = oReader.ReadSingle
        oSettings.VolumeMin = oReader.ReadSingle
        oSettings.VolumeMax = oReader.ReadSingle
        oSettings.BidAskSpreadMin = oReader.ReadSingle
        oSettings.BidAskSpreadMax = oReader.ReadSingle
        ' The two percent limits are not read from the stream. They are set to the full range of a
        ' Single, and the reader moves straight from BidAskSpreadMax to IVMin.
        oSettings.BidAskSpreadPercentMin = Single.MinValue
        oSettings.BidAskSpreadPercentMax = Single.MaxValue
        oSettings.IVMin = oReader.ReadSingle
        oSettings.IVMax = oReader.ReadSingle
        oSettings.RunAllPlans = oReader.ReadBoolean
        oSettings.ApplyFilters = oReader.ReadBoolean
        oSettings.LossAmount = oReader.ReadDouble
        oSettings.AdjustedLossAmount1 = oReader.ReadDouble
        oSettings.AdjustedLossAmount2 = oReader.ReadDouble
        oSettings.CalcMarginMax = oReader.ReadDouble
        oSettings.CalcRiskMax = oReader.ReadDouble
        oSettings.IVMultiplier = oReader.ReadSingle
        oSettings.MaxPriceAtExpiration = oReader.ReadSingle
        oSettings.OptionFinderDirection = oReader.ReadInt32

    End Sub
    ''' <summary>
    ''' Writes scalar settings first, then Equivalencies and Distances, each as an Int32 count
    ''' followed by that many item records. Each item serializes itself through its own ToBinary on
    ''' the shared writer.
    ''' </summary>
    Public Sub OptionSearchSettingsToBinary2016PR3D(oSearchSettings As ZenveLor.IOptionSearchSettings, oWriter As BinaryWriter)
        '****************************************************************************************************
        'DESCRIPTION: Writes the settings to a binary stream
        'PARAMTERS:   oWriter - BinaryWriter to write to
        'NOTES:       The settings do NOT have to be written in object order BUT the read on the SAME object
        '             has to be in the same order as what is written
        '****************************************************************************************************

        Dim nLoop As Integer

        oWriter.Write(oSearchSettings.SearchOptionSpace)
        oWriter.Write(oSearchSettings.SearchObjective)
        oWriter.Write(oSearchSettings.Highest)
        oWriter.Write(oSearchSettings.StrikeMinOffset)
        oWriter.Write(oSearchSettings.StrikeMaxOffset)
        oWriter.Write(oSearchSettings.ExpMinOffset)
        oWriter.Write(oSearchSettings.ExpMaxOffset)
        oWriter.Write(oSearchSettings.AllowCrossATM)

        oWriter.Write(oSearchSettings.AllowExpiration)
        oWriter.Write(oSearchSettings.AllowWeeklyOptions)

        ' The count is written before the items so the reader knows how many objects to rebuild.
        ' An empty list writes only 0.
        oWriter.Write(oSearchSettings.Equivalencies.Count)
        For nLoop = 0 To oSearchSettings.Equivalencies.Count - 1
            oSearchSettings.Equivalencies.Item(nLoop).ToBinary(oWriter)
        Next

        oWriter.Write(oSearchSettings.Distances.Count)
        For nLoop = 0 To oSearchSettings.Distances.Count - 1
            oSearchSettings.Distances.Item(nLoop).ToBinary(oWriter)
        Next

    End Sub

    ''' <summary>
    ''' Mirrors OptionSearchSettingsToBinary2016PR3D. Ten scalar values are read, then two counted
    ''' lists. New items are appended to the existing collections without clearing them first.
    ''' </summary>
    Public Sub OptionSearchSettingsFromBinary2016PR3D(ByRef oSearchSettings As ZenveLor.IOptionSearchSettings, oReader As BinaryReader)
        '****************************************************************************************************
        'DESCRIPTION: Reads the settings from a binary stream
        'PARAMTERS:   oReader - BinaryReader to read from
        'NOTES:       If adding new settings to THIS binary stream do NOT change the order of the reading 
        '             on the PREVIOUS settings, just add to the end so backward compatibility still works
        '****************************************************************************************************

        Dim nLoop As Integer
        Dim nCount As Integer
        Dim oEquiv As ZenveLor.IOptionSearchEquivalency
        Dim oDistance As ZenveLor.IOptionSearchDistance

        oSearchSettings.SearchOptionSpace = oReader.ReadBoolean
        oSearchSettings.SearchObjective = oReader.ReadInt32
        oSearchSettings.Highest = oReader.ReadBoolean
        oSearchSettings.StrikeMinOffset = oReader.ReadInt32
        oSearchSettings.StrikeMaxOffset = oReader.ReadInt32
        oSearchSettings.ExpMinOffset = oReader.ReadInt32
        oSearchSettings.ExpMaxOffset = oReader.ReadInt32
        oSearchSettings.AllowCrossATM = oReader.ReadBoolean
        oSearchSettings.AllowExpiration = oReader.ReadBoolean
        oSearchSettings.AllowWeeklyOptions = oReader.ReadBoolean

        nCount = oReader.ReadInt32
        ' Each equivalency is a new object that reads its own bytes from the shared reader,
        ' leaving it positioned at the next item or at the Distances count.
        For nLoop = 0 To nCount - 1
            oEquiv = New COptionSearchEquivalency
            oEquiv.FromBinary(oReader)
            oSearchSettings.Equivalencies.Add(oEquiv)
        Next

        ' Distances always follow the equivalencies, so their count is read only after every
        ' equivalency has been consumed.
        nCount = oReader.ReadInt32
        For nLoop = 0 To nCount - 1
            oDistance = New COptionSearchDistance
            oDistance.FromBinary(oReader)
            oSearchSettings.Distances.Add(oDistance)
        Next

    End Sub
    ''' <summary>
    ''' Same read, adjust and write cycle as UpdateOrders2016PR3D, but applied to the confirmation
    ''' tables. Instead of touching multi-leg flags, it copies each order's own dates into its bar
    ''' dates before writing the order back.
    ''' </summary>
    Private Sub UpdateConfirmations2016PR3D(oDatabase As dao.Database, bHistorical As Boolean)
        Dim oAcct As ZenveLor.IAccount = Nothing
        Dim oOrder As ZenveLor.IOrder
        Dim oReader As BinaryReader
        Dim oRS As dao.Recordset
        Dim oStream As MemoryStream
        Dim oWriter As BinaryWriter
        Dim sSQL As String
        Dim sTableName As String

        If bHistorical Then
            sTableName = "HistoricalConfirmations"
        Else
            sTableName = "OpenConfirmations"
        End If

        sSQL = "Select [OrderData] From [" & sTableName & "] "

        oRS = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)

        Do While oRS.EOF = False

            oReader = ReadBinaryData(oRS.Fields("OrderData"))
            oOrder = OrderFromBinary2016PR3D(oReader, oAcct)
            oReader.Close()
            oReader = Nothing

            ' BarSubmittedDate takes OrderDate and BarExecutedDate takes ExecutionDate, so both
            ' bar dates equal the order's own dates after rewriting.
            oOrder.BarSubmittedDate = oOrder.OrderDate
            oOrder.BarExecutedDate = oOrder.ExecutionDate

            oStream = New System.IO.MemoryStream
            oWriter = New System.IO.BinaryWriter(oStream)
            OrderToBinary2016PR3D(oOrder, oAcct, oWriter)

            oRS.Edit()
            AppendBinaryData(oStream, oRS.Fields("OrderData"))
            oRS.Update(UpdateTypeEnum.dbUpdateRegular, False)

            ' Closing the writer also closes the MemoryStream, so this comes only after the Update
            ' call has committed the copied bytes.
            oWriter.Close()
            oStream = Nothing
            oWriter = Nothing

            oRS.MoveNext()

        Loop

        oRS.Close()
        oRS = Nothing

    End Sub

End Module
