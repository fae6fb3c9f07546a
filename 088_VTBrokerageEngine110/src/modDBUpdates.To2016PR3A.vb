' Upgrades a database's tables and stored binary blobs to the 2016 R1, 2016 PR3A and 2016 PR3D
' layouts. Each UpdateTo routine changes tables or rewrites rows, then writes its version string
' into the Version table and also returns it through the ByRef sVersion. Trade plans are rebuilt
' by reading each TradePlanData blob through a chain of 2016PR3A readers (plan, steps, conditions,
' orders, option finder and option search settings) and writing the result back. Every reader must
' therefore consume exactly the bytes the stored layout holds, in the same order. Positions follow
' the same read, rebuild and write-back pattern with their own 2016PR3D reader and writer.
Imports System.IO
Imports dao
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.CDBUtils
Imports VTTradePlanEngine110

Partial Module modDBUpdates

    ''' <summary>
    ''' Adds PrimaryExchange and DefaultCurrency text columns to Brokers, fills them, and records
    ''' the 2016 R1 version.
    ''' </summary>
    Private Sub UpdateTo2016R1(ByVal oDatabase As DAO.Database, ByRef sVersion As String)

        Dim oTableDef As DAO.TableDef
        Dim sSQL As String

        ' ByRef result: tells the caller which version this step brings the database to. The same
        ' string is written to the Version table at the end.
        sVersion = "2016 R1"

        oTableDef = oDatabase.TableDefs("Brokers")
        ' Each new column is followed by DAOFieldAllowZero, so the empty strings written by the
        ' UPDATE below are accepted. A Jet text field rejects zero-length strings unless it allows
        ' them.
        CreateDBField(oTableDef, "PrimaryExchange", DAO.DataTypeEnum.dbText, True, String.Empty)
        DAOFieldAllowZero(oDatabase, "Brokers", "PrimaryExchange", True)
        CreateDBField(oTableDef, "DefaultCurrency", DAO.DataTypeEnum.dbText, True, String.Empty)
        DAOFieldAllowZero(oDatabase, "Brokers", "DefaultCurrency", True)

        ' Gives every existing broker row explicit empty strings before one broker is set. Rows
        ' other than Interactive Brokers therefore end with '' in both new columns.
        sSQL = "Update [Brokers] Set [PrimaryExchange] = '', [DefaultCurrency]=''"
        oDatabase.Execute(sSQL)

        ' The exchange and currency depend on the default country: "AU" gives ASX and AUD, and any
        ' other value gives ISLAND and USD. Only rows whose Broker matches 'Interactive Brokers'
        ' are changed.
        If goTradePeriodMgr.DefaultCountry = "AU" Then
            sSQL = "Update [Brokers] Set [PrimaryExchange] = 'ASX', [DefaultCurrency]='AUD' WHERE [Broker] ='Interactive Brokers'"
        Else
            sSQL = "Update [Brokers] Set [PrimaryExchange] = 'ISLAND', [DefaultCurrency]='USD' WHERE [Broker] ='Interactive Brokers'"
        End If
        oDatabase.Execute(sSQL)

        'Bump the db version
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        ' The version is bumped last, so it is written only after the schema and data steps above
        ' have run.
        oDatabase.Execute(sSQL)

    End Sub

    ''' <summary>
    ''' Rewrites every active trade plan blob in the PR3A layout, then records the new version while
    ''' showing progress text.
    ''' </summary>
    Private Sub UpdateTo2016PR3A(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

        Dim sSQL As String

        ' Progress caption shown for the length of the rewrite; it is cleared once the version has
        ' been written.
        goProcess.ProcessMajor = TL("Updating Trade Plans.")

        sVersion = "2016 PR3A"

        UpdateActivePlans2016PR3A(oDatabase, oOTUtility)

        'Finish by updating version
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        ' Reached only after UpdateActivePlans2016PR3A returns, so an exception during the rewrite
        ' leaves the stored version unchanged.
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Rewrites each TemplateData blob in place by parsing it with the PR3A reader and serialising
    ''' the plan again. Templates carry no account or symbol, so the reader receives empty strings,
    ''' -1 for symbol type, all-periods periodicity and zero compression. Those values only fill the
    ''' plan's identity properties; the bytes read from the stream are the same either way.
    ''' </summary>
    Private Sub UpdateTemplates2016PR3A(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility)

        Dim oRecordset As DAO.Recordset
        Dim sSQL As String
        Dim nNumTemplates As Integer
        Dim nIndex As Integer
        Dim sTemplateData As String
        Dim oMemStream As MemoryStream
        Dim oReader As BinaryReader
        Dim oWriter As BinaryWriter

        Dim oStops As SortedList
        Dim oTradePlan As ITradePlan

        sSQL = "Select [TradePlanData] From [TemplateData]"
        oRecordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

        ' The stops collection is fetched once and shared by every row. Condition parsing looks
        ' stop names up in it.
        oStops = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

        Do Until oRecordset.EOF

            oTradePlan = New CTradePlan
            oReader = ReadBinaryData(oRecordset.Fields("TradePlanData"))
            ' A row whose blob yields no reader is left untouched and skipped.
            If oReader IsNot Nothing Then
            TradePlanFromBinary2016PR3A("", "", "", "", -1, enuPeriodicity.enuPeriodAll, 0, "", oStops, oOTUtility, oReader, oTradePlan)
            oMemStream = New MemoryStream
            oWriter = New BinaryWriter(oMemStream)
            TradePlanToBinary2016PR3A(oTradePlan, oWriter)
            ' Edit must come before AppendBinaryData writes into the field, and Update then
            ' commits the new blob to the current row.
            oRecordset.Edit()
            AppendBinaryData(oMemStream, oRecordset.Fields("TradePlanData"))
            oRecordset.Update()
            oReader.Close()
            oReader = Nothing
            oTradePlan = Nothing
            ' Closing a BinaryWriter also closes its MemoryStream, so this must stay after
            ' AppendBinaryData has taken the bytes.
            oWriter.Close()
            oWriter = Nothing
            oMemStream = Nothing
            End If
            oRecordset.MoveNext()

        Loop
        oRecordset.Close()

    End Sub

    ''' <summary>
    ''' Rewrites each TradePlans blob. Unlike templates, the plan's identity (account, symbol,
    ''' country, exchange, symbol type, periodicity, compression, TP exchange) comes from the row's
    ''' own columns, and the blob supplies only the remaining plan state.
    ''' </summary>
    Private Sub UpdateActivePlans2016PR3A(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility)

        Dim oRecordset As DAO.Recordset
        Dim sSQL As String
        Dim oStops As SortedList
        Dim nNumConds As Integer
        Dim nIndex As Integer
        Dim nPeriodicity As enuPeriodicity
        Dim nSymbolType As enuSymbolType
        Dim nCompression As Short
        Dim oReader As BinaryReader

        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim sTPExchange As String
        Dim oTradePlan As ITradePlan

        sSQL = "Select * From [TradePlans]"
        oRecordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

        ' Shared stop definitions used to rebuild stop conditions in every plan.
        oStops = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

        Do Until oRecordset.EOF

            sAccountName = oRecordset.Fields("AccountName").Value
            sSymbol = oRecordset.Fields("Symbol").Value
            sCountry = oRecordset.Fields("Country").Value
            sExchange = oRecordset.Fields("Exchange").Value
            nSymbolType = oRecordset.Fields("SymbolType").Value
            nPeriodicity = oRecordset.Fields("Periodicity").Value
            nCompression = oRecordset.Fields("Compression").Value
            sTPExchange = oRecordset.Fields("TPExchange").Value

            'Read the trade plan from binary
            oReader = ReadBinaryData(oRecordset.Fields("TradePlanData"))

            'If there is valid data then create the trade plan
            If oReader IsNot Nothing Then

                'Create the trade plan
                oTradePlan = New CTradePlan
                ' Parses the blob into a fresh plan. The reader is closed as soon as parsing ends,
                ' before the row goes into Edit mode.
                TradePlanFromBinary2016PR3A(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, sTPExchange, oStops, oOTUtility, oReader, oTradePlan)
                oReader.Close()
                oRecordset.Edit()
                ' True makes the helper copy the reserialised bytes into TradePlanData, inside the
                ' Edit/Update pair that saves them.
                TradePlanToBinary2016PR3A(oTradePlan, True, oRecordset.Fields("TradePlanData"))
                oRecordset.Update()

            End If
            oRecordset.MoveNext()

        Loop
        oRecordset.Close()

    End Sub

    ''' <summary>
    ''' Serialises the plan into a fresh memory stream. When bAppendData is True, it hands the bytes
    ''' to AppendBinaryData for the given field, so the caller must already have the recordset in
    ''' Edit mode. With False, the bytes are produced and then discarded.
    ''' </summary>
    Private Sub TradePlanToBinary2016PR3A(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As DAO.Field)

        Dim oMemStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oMemStream)

        TradePlanToBinary2016PR3A(oTradePlan, oWriter)
        If bAppendData Then
            AppendBinaryData(oMemStream, oField)
        End If
        ' Closing the writer also closes the stream, which is why it follows the append.
        oWriter.Close()

    End Sub

    ''' <summary>
    ''' Builds a plan from caller-supplied identity values plus the stored stream. It reads plan
    ''' fields, then steps, then option finder settings and option search settings, in exactly that
    ''' order.
    ''' </summary>
    Private Sub TradePlanFromBinary2016PR3A(ByVal sAccountName As String, _
                                            ByVal sSymbol As String, _
                                            ByVal sCountry As String, _
                                            ByVal sExchange As String, _
                                            ByVal nSymbolType As enuSymbolType, _
                                            ByVal nPeriodicity As enuPeriodicity, _
                                            ByVal nCompression As Short, _
                                            ByVal sTPExchange As String, _
                                            ByVal colStops As SortedList, _
                                            ByVal oOTUtility As IOTUtility, _
                                            ByVal oReader As BinaryReader, _
                                            ByRef oTradePlan As ITradePlan)

        Dim nCount As Integer, nIndex As Integer
        Dim oTradeStep As ITradeStep

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression
        oTradePlan.TPExchange = sTPExchange
        ' From here every value comes from the stream with a fixed order and width: two Int16s, a
        ' string, four Booleans, two dates stored as OLE Automation Doubles, two Int32 step
        ' indices and a Single quantity. Reordering or resizing any read would shift every later
        ' field.
        oTradePlan.TemplateTarget = oReader.ReadInt16
        oTradePlan.OptionsClass = oReader.ReadInt16
        oTradePlan.TradePlanBase = oReader.ReadString
        oTradePlan.LongSide = oReader.ReadBoolean
        oTradePlan.CloseAllOnComplete = oReader.ReadBoolean
        oTradePlan.Started = oReader.ReadBoolean
        oTradePlan.Completed = oReader.ReadBoolean
        oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle
        ' Int32 step count. Zero or a negative value reads no steps and leaves the plan with none.
        nCount = oReader.ReadInt32
        For nIndex = 0 To nCount - 1
            oTradeStep = New CTradeStep
            TradeStepFromBinary2016PR3A(oTradeStep, oReader, colStops, oOTUtility)
            oTradePlan.AddTradeStep(oTradeStep)
        Next nIndex
        ' Called once, after all steps are added, so it works over the complete step list.
        oTradePlan.IdentifyLegs()

        ' A new settings object is created before each reader, because the readers only assign
        ' properties on an instance they are given.
        oTradePlan.OptionFinderSettings = New COptionFinderSettings
        With oTradePlan
            OptionFindersettingsFromBinary2016PR3A(.OptionFinderSettings, oReader)
        End With
        oTradePlan.OptionSearchSettings = New COptionSearchSettings
        With oTradePlan
            OptionSearchSettingsFromBinary2016PR3A(.OptionSearchSettings, oReader)
        End With

    End Sub

    ''' <summary>
    ''' Writes a step's header, then only its conditions whose type is not undefined. It makes two
    ''' passes so the count prefix matches what follows. Example: three conditions with one
    ''' undefined write a count of 2 followed by two condition records.
    ''' </summary>
    Private Sub TradeStepToBinary2016PR3A(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)

        Dim oCondition As ITradeCondition
        Dim nCount As Integer

        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)
        oWriter.Write(oTradeStep.UnderlyerClose)
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                nCount += 1
            End If
        Next oCondition
        ' Count prefix that TradeStepFromBinary2016PR3A reads before looping over conditions.
        oWriter.Write(nCount)
        For Each oCondition In oTradeStep.Conditions
            If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                TradeConditionToBinary2016PR3A(oCondition, oWriter)
            End If
        Next oCondition

    End Sub

    ''' <summary>
    ''' Mirror of the step layout: two Booleans, two OLE Automation dates, a Single close, an Int32
    ''' condition count, then each condition.
    ''' </summary>
    Private Sub TradeStepFromBinary2016PR3A(ByRef oTradeStep As ITradeStep, ByVal oReader As BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility)

        Dim nConditionCount As Integer, nIndex As Integer
        Dim oCondition As ITradeCondition

        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.UnderlyerClose = oReader.ReadSingle
        nConditionCount = oReader.ReadInt32
        For nIndex = 0 To nConditionCount - 1
            oCondition = New CTradeCondition
            TradeConditionFromBinary2016PR3A(oCondition, oReader, colStops, oOTUtility)
            ' Every parsed condition is added, including ones the parser demoted to undefined.
            ' Those are dropped only when the step is written again.
            oTradeStep.Conditions.Add(oCondition)
        Next nIndex

    End Sub

    ''' <summary>
    ''' Reads one condition. The two leading Int16 type codes decide which optional blocks follow.
    ''' The trailing entry and state fields are read for every condition.
    ''' </summary>
    Private Sub TradeConditionFromBinary2016PR3A(ByRef oTradeCondition As ITradeCondition, ByVal oReader As BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility)

        Dim sName As String
        Dim sParameterName As String
        Dim nLen As Integer
        Dim nValue As Single
        Dim nIndex1 As Integer, nIndex2 As Integer, nCount As Integer
        Dim nPCount As Integer
        Dim oOrder As ITradePlanOrder

        oTradeCondition.ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)

        ' Order block, present only for Order or Both conditions: an Int32 count followed by that
        ' many order records.
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or _
           oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
            'Read the orders
            nCount = oReader.ReadInt32
            For nIndex2 = 0 To nCount - 1
                oOrder = New CTradePlanOrder
                OrderDetailsFromBinary2016PR3A(oOrder, oReader)
                oTradeCondition.Orders.Add(oOrder)
            Next nIndex2
        End If

        'Obsolete Stops info
        If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or _
           oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth) AndAlso _
           oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop Then

            'This condition has a stops
            nLen = oReader.ReadByte
            ' The stop name is stored as a one-byte length, so at most 255 characters, followed by
            ' that many characters. An Int32 count of stored parameters comes next.
            sName = oReader.ReadChars(nLen)
            nPCount = oReader.ReadInt32
            'Pre 2014 stops were hard coded - map them to virtual stops
            If StrComp(sName, "Break even stop", CompareMethod.Text) = 0 Then
                ' The comparison ignores case, so any casing of the old name becomes the exact key
                ' looked up in colStops.
                sName = "Break Even Stop"
            End If
            ' An unknown name leaves Stop unset, which sends the condition to the demotion branch
            ' below.
            If colStops.ContainsKey(sName) Then
                oTradeCondition.Stop = oOTUtility.CreateStop(colStops(sName))
            End If
            ' Parameters are matched by both position and name. The value at index n is applied
            ' only when its stored name equals the stop's nth parameter name, ignoring case, and
            ' mismatched entries are still read. Example: stored ATR and Mult against a stop with
            ' ATR and Offset sets only index 0.
            If oTradeCondition.Stop IsNot Nothing AndAlso oTradeCondition.Stop.Compiled Then
                For nIndex1 = 0 To nPCount - 1
                    nLen = oReader.ReadByte
                    sParameterName = oReader.ReadChars(nLen)
                    nValue = oReader.ReadSingle
                    If StrComp(sParameterName, oTradeCondition.Stop.ParameterName(nIndex1), CompareMethod.Text) = 0 Then
                        oTradeCondition.Stop.ParameterValue(nIndex1) = nValue
                    End If
                Next nIndex1
                ' Three values follow the parameters: an Int32 calc option, a Boolean, and an
                ' Int16 price unit. RefreshStopInfo runs only after all of them are applied.
                oTradeCondition.Stop.EntryCalcOption = oReader.ReadInt32
                oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)
                oTradeCondition.RefreshStopInfo()
            Else
                'These conditions aren't valid user conditions, toggle to buy/sell
                oTradeCondition.Stop = Nothing
                ' A condition that has no usable stop (unknown name or not compiled) loses its
                ' virtual part. Both becomes Order and keeps its orders. Virtual becomes
                ' Undefined, which TradeStepToBinary2016PR3A then omits.
                If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
                Else
                    oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
                End If
                ' The stop bytes are still consumed in the same layout, so the reader stays
                ' aligned for the trailing fields.
                For nIndex1 = 0 To nPCount - 1
                    nLen = oReader.ReadByte
                    oReader.ReadChars(nLen)
                    oReader.ReadSingle()
                Next nIndex1
                oReader.ReadInt32() 'CalcOption
                oReader.ReadBoolean() 'UseClose
                oReader.ReadInt16() 'Unit
            End If
        End If

        'These values are related to the entry, not the condition modification
        oTradeCondition.ModifiedEntry = oReader.ReadDouble 'Use the follow the modified entry flag
        ' These fields come after any optional blocks and are read whatever the condition type is.
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble) 'When did it first get satisfied
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble) 'When did it first get modified
        oTradeCondition.ConditionMet = oReader.ReadBoolean 'Used to monitor sim orders, and live confirms
        oTradeCondition.Satisfied = oReader.ReadBoolean 'For tracking the satisfied transition
        oTradeCondition.NextStep = oReader.ReadInt32
        oTradeCondition.VBARule = oReader.ReadString
        oTradeCondition.StopAlwaysActive = oReader.ReadBoolean
        oTradeCondition.SimBasedTesting = oReader.ReadBoolean
        oTradeCondition.TestStopDuringTradingSession = oReader.ReadBoolean

    End Sub

    ''' <summary>
    ''' Reads one order in a fixed layout. Enums are stored as Int16, dates as OLE Automation
    ''' Doubles, and option details only for some order classes.
    ''' </summary>
    Private Sub OrderDetailsFromBinary2016PR3A(ByRef oOrder As ITradePlanOrder, ByVal oReader As BinaryReader)

        oOrder.OrderClass = CType(oReader.ReadInt16, IOrder.enuOrderClass)
        oOrder.LegID = oReader.ReadInt32
        oOrder.OrderSubmitted = oReader.ReadBoolean
        oOrder.OrderFilled = oReader.ReadBoolean
        oOrder.OrderError = oReader.ReadBoolean
        oOrder.OrderRoute = oReader.ReadString
        oOrder.OrderToken = oReader.ReadString
        oOrder.OrderNumber = oReader.ReadString
        oOrder.OrderEvent = CType(oReader.ReadInt16, IOrder.enuOrderEvent)
        oOrder.OrderAction = CType(oReader.ReadInt16, IOrder.enuOrderAction)
        oOrder.OrderType = CType(oReader.ReadInt16, IOrder.enuOrderType)
        oOrder.OrderTIF = CType(oReader.ReadInt16, IOrder.enuTimeInForce)
        oOrder.ATRPeriods = oReader.ReadInt32
        oOrder.TimeLimit = oReader.ReadInt32
        oOrder.Quantity = oReader.ReadSingle
        oOrder.QuantityPercent = oReader.ReadSingle
        oOrder.LimitOffset = oReader.ReadDouble
        oOrder.StopOffset = oReader.ReadDouble
        oOrder.TriggerTime = Date.FromOADate(oReader.ReadDouble)
        oOrder.SubmittedStopPrice = oReader.ReadDouble
        oOrder.StopOffsetDirection = CType(oReader.ReadInt16, IOrder.enuOffsetDirection)
        oOrder.StopOffsetUnit = CType(oReader.ReadInt16, IOrder.enuOffsetUnit)
        oOrder.LimitOffsetDirection = CType(oReader.ReadInt16, IOrder.enuOffsetDirection)
        oOrder.LimitOffsetUnit = CType(oReader.ReadInt16, IOrder.enuOffsetUnit)
        oOrder.TriggerAtTime = oReader.ReadBoolean
        oOrder.AllorNone = oReader.ReadBoolean
        oOrder.DateSubmitted = Date.FromOADate(oReader.ReadDouble)
        oOrder.DateExecuted = Date.FromOADate(oReader.ReadDouble)
        oOrder.SubmittedPrice = oReader.ReadDouble
        oOrder.ExecutedPrice = oReader.ReadDouble
        ' Only Call and Spread orders carry this option block; other classes go straight on to the
        ' route check.
        If oOrder.OrderClass = IOrder.enuOrderClass.enuCall OrElse oOrder.OrderClass = IOrder.enuOrderClass.enuSpread Then
            oOrder.OptionRoll = oReader.ReadInt32
            oOrder.OptionExpiration = oReader.ReadInt32
            oOrder.OptionITM = oReader.ReadBoolean
            oOrder.OptionOffset = CType(oReader.ReadInt16, IOptionable.enuMoneyOffset)
            oOrder.OptionOffsetAmount = oReader.ReadSingle
            oOrder.UseWeeklyOptions = oReader.ReadBoolean
            ' Contract bytes exist only for submitted orders, so unsubmitted option orders keep no
            ' OptionContract.
            If oOrder.OrderSubmitted Then
                oOrder.OptionContract = New COption
                ' The flag is cleared before FromBinary in simulation or game mode. In other modes
                ' the new COption keeps its own default.
                If goGlobals.Mode = enuMode.SIMULATION_MODE Or goGlobals.Mode = enuMode.GAME_MODE Then
                    oOrder.OptionContract.IsFromRealChain = False
                End If
                oOrder.OptionContract.FromBinary(oReader)
            End If
        End If

        Dim sRoute As String = oOrder.OrderRoute
        ' A route equal to "Dalriza" in any casing is replaced with "Default"; every other route
        ' is kept.
        If StrComp(sRoute, "Dalriza", CompareMethod.Text) = 0 Then
            oOrder.OrderRoute = "Default"
        End If

    End Sub

    ''' <summary>
    ''' Writes the option finder settings. Enums go out as Int32, and every other value uses the
    ''' writer overload for its property type. The field order must match
    ''' OptionFindersettingsFromBinary2016PR3A exactly.
    ''' </summary>
    Sub OptionFinderSettingsToBinary2016PR3A(ByVal oOptionFinderSettings As IOptionFinderSettings, ByVal oWriter As BinaryWriter)

        oWriter.Write(CInt(oOptionFinderSettings.TargetType))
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
        oWriter.Write(CInt(oOptionFinderSettings.OptionFinderDirection))

    End Sub

    ''' <summary>
    ''' Reads the settings in writer order: an Int32 target type, fifteen strings, a Boolean, two
    ''' Doubles, eight Singles, two Booleans, five Doubles, two Singles and an Int32 direction. Each
    ''' read width must equal the written property's type.
    ''' </summary>
    Sub OptionFindersettingsFromBinary2016PR3A(ByRef oSettings As IOptionFinderSettings, ByVal oReader As BinaryReader)

        oSettings.TargetType = CType(oReader.ReadInt32, IOptionFinderSettings.enuOptionTargetType)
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
        oSettings.OptionFinderDirection = CType(oReader.ReadInt32, IOptionFinderSettings.enuOptionFinderDirection)

    End Sub

    ''' <summary>
    ''' Writes the search settings scalars, then two lists. Each list is an Int32 count followed by
    ''' elements that serialise themselves.
    ''' </summary>
    Sub OptionSearchSettingsToBinary2016PR3A(ByVal oSearchSettings As IOptionSearchSettings, ByVal oWriter As BinaryWriter)

        oWriter.Write(oSearchSettings.SearchOptionSpace)
        oWriter.Write(CInt(oSearchSettings.SearchObjective))
        oWriter.Write(oSearchSettings.Highest)
        oWriter.Write(oSearchSettings.StrikeMinOffset)
        oWriter.Write(oSearchSettings.StrikeMaxOffset)
        oWriter.Write(oSearchSettings.ExpMinOffset)
        oWriter.Write(oSearchSettings.ExpMaxOffset)
        oWriter.Write(oSearchSettings.AllowCrossATM)
        oWriter.Write(oSearchSettings.AllowExpiration)
        oWriter.Write(oSearchSettings.Equivalencies.Count)
        Dim nIndex As Integer
        ' Equivalencies are written before distances; the reader depends on that order.
        For nIndex = 0 To oSearchSettings.Equivalencies.Count - 1
            oSearchSettings.Equivalencies(nIndex).ToBinary(oWriter)
        Next nIndex
        oWriter.Write(oSearchSettings.Distances.Count)
        For nIndex = 0 To oSearchSettings.Distances.Count - 1
            oSearchSettings.Distances(nIndex).ToBinary(oWriter)
        Next nIndex

    End Sub

    ''' <summary>
    ''' Mirror of the search settings writer. A new object is created for each list element before
    ''' it reads its own bytes.
    ''' </summary>
    Sub OptionSearchSettingsFromBinary2016PR3A(ByRef oSearchSettings As IOptionSearchSettings, ByVal oReader As BinaryReader)

        Dim nCount As Integer, nIndex As Integer
        Dim oEquivalency As IOptionSearchEquivalency
        Dim oSearchDistance As IOptionSearchDistance

        oSearchSettings.SearchOptionSpace = oReader.ReadBoolean
        oSearchSettings.SearchObjective = CType(oReader.ReadInt32, IOptionSearchSettings.enuOptionSearchObjective)
        oSearchSettings.Highest = oReader.ReadBoolean
        oSearchSettings.StrikeMinOffset = oReader.ReadInt32
        oSearchSettings.StrikeMaxOffset = oReader.ReadInt32
        oSearchSettings.ExpMinOffset = oReader.ReadInt32
        oSearchSettings.ExpMaxOffset = oReader.ReadInt32
        oSearchSettings.AllowCrossATM = oReader.ReadBoolean
        oSearchSettings.AllowExpiration = oReader.ReadBoolean
        ' A zero count adds nothing, and elements are appended after any that the settings object
        ' already holds.
        nCount = oReader.ReadInt32
        For nIndex = 0 To nCount - 1
            oEquivalency = New COptionSearchEquivalency
            oEquivalency.FromBinary(oReader)
            oSearchSettings.Equivalencies.Add(oEquivalency)
        Next nIndex
        nCount = oReader.ReadInt32
        For nIndex = 0 To nCount - 1
            oSearchDistance = New COptionSearchDistance
            oSearchDistance.FromBinary(oReader)
            oSearchSettings.Distances.Add(oSearchDistance)
        Next nIndex

    End Sub

    ''' <summary>
    ''' Moves the database to 2016 PR3D by rewriting active plans, then positions, orders and
    ''' confirmations, and records the version last.
    ''' </summary>
    Private Sub UpdateTo2016PR3D(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

        Dim sSQL As String

        goProcess.ProcessMajor = TL("Updating Trade Plans.")

        sVersion = "2016 PR3D"

        UpdateActivePlans2016PR3D(oDatabase, oOTUtility)

        ' Each pair runs False then True, which processes the current table first and the
        ' historical table second.
        UpdatePositions2016PR3D(oDatabase, False)
        UpdatePositions2016PR3D(oDatabase, True)

        UpdateOrders2016PR3D(oDatabase, False)
        UpdateOrders2016PR3D(oDatabase, True)

        UpdateConfirmations2016PR3D(oDatabase, False)
        UpdateConfirmations2016PR3D(oDatabase, True)

        'Finish by updating version
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        ' The version is written only after every rewrite above has returned.
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Rewrites every PositionData blob in the open or historical positions table using the PR3D
    ''' reader and writer.
    ''' </summary>
    Private Sub UpdatePositions2016PR3D(ByVal oDatabase As DAO.Database, ByVal bHistorical As Boolean)

        Dim sSQL As String
        Dim sTable As String
        Dim oRecordset As DAO.Recordset
        Dim oPositionManager As IPositionManager
        Dim oReader As BinaryReader
        Dim oWriter As BinaryWriter
        Dim oMemStream As MemoryStream

        ' bHistorical chooses the table; both tables share the ID and PositionData columns.
        If bHistorical Then
            sTable = "HistoricalPositions"
        Else
            sTable = "OpenPositions"
        End If

        sSQL = "Select [ID], [PositionData] From [" & sTable & "]"
        oRecordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

        Do Until oRecordset.EOF
            oReader = ReadBinaryData(oRecordset.Fields("PositionData"))
            ' Rows with no readable blob are skipped unchanged.
            If oReader IsNot Nothing Then
            oPositionManager = PositionManagerFromBinary2016PR3D(oReader)
            oReader.Close()
            oReader = Nothing
            oMemStream = New MemoryStream
            oWriter = New BinaryWriter(oMemStream)
            PositionManagerToBinary2016PR3D(oPositionManager, oWriter)
            oRecordset.Edit()
            ' The ID column is overwritten with the rebuilt position manager's ID in the same edit
            ' that stores the new blob.
            oRecordset.Fields("ID").Value = oPositionManager.ID
            AppendBinaryData(oMemStream, oRecordset.Fields("PositionData"))
            oRecordset.Update()
            ' The writer is closed after AppendBinaryData because closing it also closes the
            ' memory stream.
            oWriter.Close()
            oMemStream = Nothing
            oWriter = Nothing
            End If
            oRecordset.MoveNext()
        Loop
        oRecordset.Close()
        oRecordset = Nothing

    End Sub

End Module
