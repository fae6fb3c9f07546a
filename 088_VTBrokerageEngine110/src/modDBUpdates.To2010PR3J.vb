' Upgrades a DAO database's stored trade plans and brokerage tables through the 2010 PR3H, PR3I
' and PR3J layouts. Each UpdateTo step reads a row's binary blob with a BinaryReader and rebuilds
' the object through layout-specific FromBinary readers. It then writes the object back in the
' newer layout, records the new number in the Version table and clears the progress text. The
' readers must consume fields in exactly the order they were written, so fields that are no longer
' used are still read and thrown away. The PR3J step also adds position IDs, drops old indexes and
' columns, and creates composite primary keys.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports ZenveLor
Imports VelnoMex
Imports SyvaNo
Imports VTTradePlanEngine110

Partial Module modDBUpdates

    ''' <summary>
    ''' Reads one trade condition in the PR3H layout, which holds at most one order: for Order or
    ''' Both conditions a size Int32 is skipped and a single CTradePlanOrder is filled by
    ''' OrderDetailsFromBinary2010PR3H. A virtual stop is rebuilt from the SDK stop collection, and
    ''' the fixed trailing fields follow in an order that must match the stored bytes exactly.
    ''' </summary>
    Private Sub TradeConditionFromBinary2010PR3H(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)

        Dim nParamValue As Single
        Dim nParamIndex As Integer
        Dim nParamStrLen As Integer
        Dim nParameterCount As Integer
        Dim sParamName As String
        Dim sParamStop As String
        Dim colDefaultStops As SortedList

        ' Maps stop names to the value that CreateStop receives as a string; only a stop whose
        ' stored name is a key here can be recreated.
        colDefaultStops = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

        With oTradeCondition

            ' Both type codes are stored as Int16 and decide which of the optional sections below
            ' are present in the stream.
            .ConditionType = oReader.ReadInt16
            .VirtualType = oReader.ReadInt16
            oReader.ReadInt32()             ' was ExpirationType

            If .ConditionType = ITradeCondition.enuConditionType.enuOrder Or .ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                oReader.ReadInt32()             ' Data Size - not used at this time
                .Orders.Add(New CTradePlanOrder)
                OrderDetailsFromBinary2010PR3H(oReader, .Orders(0))
            End If

            If (.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or .ConditionType = ITradeCondition.enuConditionType.enuBoth) AndAlso .VirtualType = ITradeCondition.enuVirtualType.enuStop Then

                ' A stop name is stored as a one-byte character count followed by that many
                ' characters, so a name can hold at most 255 characters.
                nParamStrLen = oReader.ReadByte()
                sParamStop = New String(oReader.ReadChars(nParamStrLen))
                nParameterCount = oReader.ReadInt32()

                If colDefaultStops.ContainsKey(sParamStop) = True Then
                    .Stop = oOTUtility.CreateStop(CStr(colDefaultStops.Item(sParamStop)))
                End If

                ' A stop that could not be created or did not compile has no parameters to match
                ' against, so only this branch applies the stored values and the else branch just
                ' skips them.
                If .Stop IsNot Nothing AndAlso .Stop.Compiled = True Then

                    For nParamIndex = 0 To nParameterCount - 1

                        nParamStrLen = oReader.ReadByte()
                        sParamName = New String(oReader.ReadChars(nParamStrLen))
                        nParamValue = oReader.ReadSingle()
                        ' A stored value is applied only when its name matches, ignoring case, the
                        ' stop's parameter at the same position; otherwise the stop keeps its own
                        ' value. Example: stored names Length and Factor against stop parameters
                        ' Length and Mult set only index 0.
                        If StrComp(sParamName, .Stop.ParameterName(nParamIndex), CompareMethod.Text) = 0 Then
                            .Stop.ParameterValue(nParamIndex) = nParamValue
                        End If

                    Next nParamIndex

                    ' These three settings follow the parameter list and are read whether or not
                    ' any parameter matched.
                    .Stop.EntryCalcOption = oReader.ReadInt32
                    .Stop.UseClosePrice = oReader.ReadBoolean()
                    .Stop.Unit = oReader.ReadInt16

                Else
                    ' Without a usable stop the condition loses its virtual part: Both falls back
                    ' to Order so its orders are kept, and Virtual becomes Undefined, a type
                    ' TradeStepToBinary2010PR3I leaves out when it writes a step.
                    .Stop = Nothing
                    If .ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                        .ConditionType = ITradeCondition.enuConditionType.enuOrder
                    Else
                        .ConditionType = ITradeCondition.enuConditionType.enuUndefined
                    End If

                    ' The parameters must still be consumed so the following fields line up.
                    ' Example: two ASCII names of 6 and 4 characters take 1+6+4 and 1+4+4 bytes,
                    ' then the three settings take 4+1+2 more.
                    For nParamIndex = 0 To nParameterCount - 1

                        nParamStrLen = oReader.ReadByte()
                        oReader.ReadChars(nParamStrLen)
                        oReader.ReadSingle()

                    Next nParamIndex

                    oReader.ReadInt32()     ' EntryCalcOption - Not used at this time
                    oReader.ReadBoolean()   ' UseClosePrice - Not used at this time
                    oReader.ReadInt16()     ' Unit - Not used at this time

                End If
            End If

            ' Dates are stored as OLE Automation doubles and converted back to Date values.
            .ModifiedEntry = oReader.ReadDouble()
            .DateSatisfied = Date.FromOADate(oReader.ReadDouble())
            .DateModified = Date.FromOADate(oReader.ReadDouble())
            .ConditionMet = oReader.ReadBoolean()
            .Satisfied = oReader.ReadBoolean()
            .NextStep = oReader.ReadInt32()
            ' VBARule is a length-prefixed string, read differently from the byte-counted stop
            ' names above.
            .VBARule = oReader.ReadString()

            .StopAlwaysActive = oReader.ReadBoolean()
            .SimBasedTesting = oReader.ReadBoolean()

        End With

    End Sub

    ''' <summary>
    ''' Fills one order from the PR3H order layout. The layout matches the PR3I one except that it
    ''' also carries a limit price and three legacy fields, which are read and dropped, and it
    ''' carries no option data.
    ''' </summary>
    Public Sub OrderDetailsFromBinary2010PR3H(ByVal oBin As System.IO.BinaryReader, _
                                        ByRef oTradePlanOrder As ITradePlanOrder)

        With oTradePlanOrder

            .OrderClass = oBin.ReadInt16
            .LegID = oBin.ReadInt32

            .OrderSubmitted = oBin.ReadBoolean
            .OrderFilled = oBin.ReadBoolean
            .OrderError = oBin.ReadBoolean
            .OrderRoute = oBin.ReadString
            .OrderToken = oBin.ReadString
            .OrderNumber = oBin.ReadString
            .OrderEvent = oBin.ReadInt16
            .OrderAction = oBin.ReadInt16
            .OrderType = oBin.ReadInt16
            .OrderTIF = oBin.ReadInt16
            .ATRPeriods = oBin.ReadInt32
            .TimeLimit = oBin.ReadInt32
            .Quantity = oBin.ReadSingle
            .QuantityPercent = oBin.ReadSingle
            .LimitOffset = oBin.ReadDouble
            .StopOffset = oBin.ReadDouble
            oBin.ReadDouble()                           ' LimitPrice not saved anymore
            .TriggerTime = Date.FromOADate(oBin.ReadDouble)                   ' Date - must use as double for Access.
            .SubmittedStopPrice = oBin.ReadDouble
            .StopOffsetDirection = oBin.ReadInt16
            .StopOffsetUnit = oBin.ReadInt16
            .LimitOffsetDirection = oBin.ReadInt16
            .LimitOffsetUnit = oBin.ReadInt16
            ' These three values are read only to reach TriggerAtTime; leaving out any one of
            ' these reads would shift every later field.
            oBin.ReadInt16()                            ' used to be OrderStatus
            oBin.ReadInt16()                            ' used to be giExecType
            oBin.ReadInt32()                            ' used to be gilPort
            .TriggerAtTime = oBin.ReadBoolean

            .AllorNone = oBin.ReadBoolean()
            ' Submitted and executed dates use the same OA-date doubles as the trigger time.
            .DateSubmitted = Date.FromOADate(oBin.ReadDouble())
            .DateExecuted = Date.FromOADate(oBin.ReadDouble())
            .SubmittedPrice = oBin.ReadDouble()
            .ExecutedPrice = oBin.ReadDouble()

            ' Any order routed to "Dalriza" is moved to "Default", matching the name without
            ' regard to case.
            If StrComp(.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then
                .OrderRoute = "Default"
            End If

        End With

    End Sub
    ''' <summary>
    ''' Upgrades the database to 2010 PR3I by rewriting each stored trade plan and then recording
    ''' the new version; sVersion is ByRef so the caller learns the version reached.
    ''' </summary>
    Private Sub UpdateTo2010PR3I(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

        sVersion = "2010 PR3I"

        ' Add the simulation time span.
        UpdateActivePlans2010PR3I(oDatabase, oOTUtility)

        ' The version row changes only after the plan rewrite returns, so an exception there
        ' leaves the old number in place.
        Dim sSQL As String = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        ' Clears the progress heading now that this step is done.
        goProcess.ProcessMajor = ""

    End Sub
    ''' <summary>
    ''' Rewrites the TradePlanData blob of each TradePlans row: the plan is parsed with the PR3I
    ''' reader and serialized back into the same field by TradePlanToBinary2010PR3I.
    ''' </summary>
    Private Sub UpdateActivePlans2010PR3I(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility)

        Dim colDefaultStops As New SortedList
        Dim nCompression As Short
        Dim nPeriodicity As enuPeriodicity
        Dim nSymbolType As enuSymbolType
        Dim oBin As BinaryReader
        Dim oRS As DAO.Recordset
        Dim oTradePlan As ITradePlan

        Dim sAccountName As String
        Dim sCountry As String
        Dim sExchange As String
        Dim sSymbol As String

        ' Add TimeSpan into TradePlans table
        Dim sSQL As String = "Select * From [TradePlans]"
        oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        While Not oRS.EOF
            ' The plan's identity values come from the row's columns rather than from the blob and
            ' are passed into the reader.
            sAccountName = oRS.Fields("AccountName").Value
            sSymbol = oRS.Fields("Symbol").Value
            sCountry = oRS.Fields("Country").Value
            sExchange = oRS.Fields("Exchange").Value
            nSymbolType = oRS.Fields("SymbolType").Value
            nPeriodicity = oRS.Fields("Periodicity").Value
            nCompression = oRS.Fields("Compression").Value

            oBin = CDBUtils.ReadBinaryData(oRS.Fields("TradePlanData"))
            ' A row whose blob yields no reader is left unchanged.
            If oBin IsNot Nothing Then
                oTradePlan = New VTTradePlanEngine110.CTradePlan
                TradePlanFromBinary2010PR3I(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oBin, oTradePlan)

                ' The reader is closed before the field is edited; from here on the plan object
                ' holds everything needed to rewrite it.
                oBin.Close()

                ' Write out the binary data - we read all the data so that we can get to the options.
                oRS.Edit()
                ' True makes the helper pass the serialized bytes to CDBUtils.AppendBinaryData for
                ' this field; the row is saved only by the Update that follows.
                TradePlanToBinary2010PR3I(oTradePlan, True, oRS.Fields("TradePlanData"))
                oRS.Update(DAO.UpdateTypeEnum.dbUpdateRegular)
            End If

            ' MoveNext also runs for skipped rows, so a row without data does not stall the loop.
            oRS.MoveNext()
        End While

        oRS.Close()

    End Sub

    ''' <summary>
    ''' Builds a trade plan from a PR3I blob. Identity fields come from the caller, the blob begins
    ''' with TradePlanBase, and steps follow as an Int32 count and then that many steps. Each step
    ''' is read by TradeStepFromBinary2010PR3I and added in stored order, and a count of zero or
    ''' less adds none.
    ''' </summary>
    Friend Sub TradePlanFromBinary2010PR3I(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String,
                                  ByVal nSymbolType As enuSymbolType,
                                  ByVal nPeriodicity As enuPeriodicity,
                                  ByVal nCompression As Short, _
                                  ByVal oOTUtility As IOTUtility, _
                                  ByVal oReader As BinaryReader, _
                                  ByRef oTradePlan As ITradePlan)

        Dim nLoopIndex As Integer
        Dim nStepCount As Integer
        Dim oTradeStep As ITradeStep

        With oTradePlan
            .AccountName = sAccountName
            .Symbol = sSymbol
            .Country = sCountry
            .Exchange = sExchange
            .SymbolType = nSymbolType
            .Periodicity = nPeriodicity
            .Compression = nCompression
            .TradePlanBase = oReader.ReadString

            ' A stored flag is consumed here and not given to the plan.
            oReader.ReadBoolean()       'gbSimBasedTesting

            .Started = oReader.ReadBoolean
            .Completed = oReader.ReadBoolean
            .StartDate = Date.FromOADate(oReader.ReadDouble())
            .CompletedDate = Date.FromOADate(oReader.ReadDouble())
            .CurrentStep = oReader.ReadInt32
            .PreviousStep = oReader.ReadInt32
            .InitialQuantity = oReader.ReadSingle
            nStepCount = oReader.ReadInt32

            For nLoopIndex = 0 To nStepCount - 1
                oTradeStep = New CTradeStep
                TradeStepFromBinary2010PR3I(oReader, oOTUtility, oTradeStep)
                .AddTradeStep(oTradeStep)
            Next nLoopIndex

        End With

    End Sub
    ''' <summary>
    ''' Serializes the plan into an in-memory stream through the BinaryWriter overload and, when
    ''' bAppendData is True, passes the bytes to CDBUtils.AppendBinaryData for the field; with False
    ''' the bytes are built and then discarded.
    ''' </summary>
    Friend Sub TradePlanToBinary2010PR3I(ByRef oTradePlan As ITradePlan,
                                        ByVal bAppendData As Boolean, _
                                        ByVal oField As DAO.Field)
        Dim oStream As New MemoryStream()
        Dim oWriter As New BinaryWriter(oStream)

        TradePlanToBinary2010PR3I(oTradePlan, oWriter)
        If bAppendData = True Then
            CDBUtils.AppendBinaryData(oStream, oField)
        End If
        ' Closing the BinaryWriter also closes the MemoryStream under it, so the append has to
        ' come first.
        oWriter.Close()

    End Sub
    ''' <summary>
    ''' Reads a step header of Started, Completed and two OA-date doubles. It then reads an Int32
    ''' condition count and that many PR3I conditions, adding each to Conditions in stored order.
    ''' </summary>
    Private Sub TradeStepFromBinary2010PR3I(ByVal oReader As BinaryReader, _
                             ByVal oOTUtility As IOTUtility, _
                             ByRef oTradeStep As ITradeStep)

        Dim nCondIndex As Integer
        Dim nConditionCount As Integer
        Dim oTradeCondition As ITradeCondition

        With oTradeStep

            .Started = oReader.ReadBoolean
            .Completed = oReader.ReadBoolean
            .StartDate = Date.FromOADate(oReader.ReadDouble())
            .CompletedDate = Date.FromOADate(oReader.ReadDouble())
            nConditionCount = oReader.ReadInt32()

            For nCondIndex = 0 To nConditionCount - 1
                oTradeCondition = New CTradeCondition
                TradeConditionFromBinary2010PR3I(oReader, oOTUtility, oTradeCondition)
                .Conditions.Add(oTradeCondition)
            Next nCondIndex

        End With

    End Sub
    ''' <summary>
    ''' Writes a step in exactly the order TradeStepFromBinary2010PR3I reads it back.
    ''' </summary>
    Private Sub TradeStepToBinary2010PR3I(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)

        Dim nConditionCount As Integer = 0

        With oTradeStep
            oWriter.Write(.Started)

            oWriter.Write(.Completed)
            oWriter.Write(.StartDate.ToOADate)
            oWriter.Write(.CompletedDate.ToOADate)

            ' The count is written before the conditions, so it is worked out in a first pass;
            ' both loops must use the same test or a reader would take the wrong number of
            ' conditions. Example: Order, Undefined, Both writes a count of 2 followed by two
            ' conditions.
            For Each oCondition As ITradeCondition In .Conditions
                If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                    nConditionCount += 1
                End If
            Next
            oWriter.Write(nConditionCount)

            For Each oCondition As ITradeCondition In .Conditions
                If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                    TradeConditionToBinary2010PR3I(oCondition, oWriter)
                End If
            Next
        End With

    End Sub
    ''' <summary>
    ''' Reads one condition in the PR3I layout. It differs from the PR3H reader only in the order
    ''' section, which is an Int32 count followed by that many orders read by
    ''' OrderDetailsFromBinary2010PR3I. The stop handling, type fallback and trailing fields are the
    ''' same.
    ''' </summary>
    Private Sub TradeConditionFromBinary2010PR3I(ByVal oReader As BinaryReader, _
                                        ByVal oOTUtility As IOTUtility, _
                                        ByRef oTradeCondition As ITradeCondition)

        Dim nParamValue As Single
        Dim nOrderIndex As Integer
        Dim nOrderCount As Integer
        Dim nParamIndex As Integer
        Dim nParamStrLen As Integer
        Dim nParameterCount As Integer
        Dim oTradePlanOrder As ITradePlanOrder
        Dim sParamName As String
        Dim sParamStop As String
        Dim colDefaultStops As SortedList

        colDefaultStops = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

        With oTradeCondition

            .ConditionType = oReader.ReadInt16
            .VirtualType = oReader.ReadInt16
            oReader.ReadInt32()             ' was ExpirationType

            If .ConditionType = ITradeCondition.enuConditionType.enuOrder Or .ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                ' A count of zero or less adds no orders; otherwise orders are read and added in
                ' stored order.
                nOrderCount = oReader.ReadInt32
                For nOrderIndex = 0 To nOrderCount - 1
                    oTradePlanOrder = New CTradePlanOrder
                    OrderDetailsFromBinary2010PR3I(oReader, oTradePlanOrder)
                    .Orders.Add(oTradePlanOrder)
                Next nOrderIndex

            End If

            If (.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or .ConditionType = ITradeCondition.enuConditionType.enuBoth) AndAlso .VirtualType = ITradeCondition.enuVirtualType.enuStop Then

                nParamStrLen = oReader.ReadByte()
                sParamStop = New String(oReader.ReadChars(nParamStrLen))
                nParameterCount = oReader.ReadInt32()

                If colDefaultStops.ContainsKey(sParamStop) = True Then
                    .Stop = oOTUtility.CreateStop(CStr(colDefaultStops.Item(sParamStop)))
                End If

                If .Stop IsNot Nothing AndAlso .Stop.Compiled = True Then

                    For nParamIndex = 0 To nParameterCount - 1

                        nParamStrLen = oReader.ReadByte()
                        sParamName = New String(oReader.ReadChars(nParamStrLen))
                        nParamValue = oReader.ReadSingle()
                        If StrComp(sParamName, .Stop.ParameterName(nParamIndex), CompareMethod.Text) = 0 Then
                            .Stop.ParameterValue(nParamIndex) = nParamValue
                        End If

                    Next nParamIndex

                    .Stop.EntryCalcOption = oReader.ReadInt32
                    .Stop.UseClosePrice = oReader.ReadBoolean()
                    .Stop.Unit = oReader.ReadInt16

                Else
                    ' As in the PR3H reader, the stop's bytes are still consumed below and the
                    ' type drops to Order or Undefined.
                    .Stop = Nothing
                    If .ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                        .ConditionType = ITradeCondition.enuConditionType.enuOrder
                    Else
                        .ConditionType = ITradeCondition.enuConditionType.enuUndefined
                    End If

                    For nParamIndex = 0 To nParameterCount - 1

                        nParamStrLen = oReader.ReadByte()
                        oReader.ReadChars(nParamStrLen)
                        oReader.ReadSingle()

                    Next nParamIndex

                    oReader.ReadInt32()     ' EntryCalcOption - Not used at this time
                    oReader.ReadBoolean()   ' UseClosePrice - Not used at this time
                    oReader.ReadInt16()     ' Unit - Not used at this time

                End If
            End If

            .ModifiedEntry = oReader.ReadDouble()
            .DateSatisfied = Date.FromOADate(oReader.ReadDouble())
            .DateModified = Date.FromOADate(oReader.ReadDouble())
            .ConditionMet = oReader.ReadBoolean()
            .Satisfied = oReader.ReadBoolean()
            .NextStep = oReader.ReadInt32()
            .VBARule = oReader.ReadString()

            .StopAlwaysActive = oReader.ReadBoolean()
            .SimBasedTesting = oReader.ReadBoolean()

        End With

    End Sub

    ''' <summary>
    ''' Fills one order from the PR3I layout, which has no limit price or legacy fields and, for
    ''' Call or Spread orders, has option data after ExecutedPrice.
    ''' </summary>
    Public Sub OrderDetailsFromBinary2010PR3I(ByVal oBin As System.IO.BinaryReader, _
                                        ByRef oTradePlanOrder As ITradePlanOrder)


        With oTradePlanOrder

            .OrderClass = oBin.ReadInt16
            .LegID = oBin.ReadInt32

            .OrderSubmitted = oBin.ReadBoolean
            .OrderFilled = oBin.ReadBoolean
            .OrderError = oBin.ReadBoolean
            .OrderRoute = oBin.ReadString
            .OrderToken = oBin.ReadString
            .OrderNumber = oBin.ReadString
            .OrderEvent = oBin.ReadInt16
            .OrderAction = oBin.ReadInt16
            .OrderType = oBin.ReadInt16
            .OrderTIF = oBin.ReadInt16
            .ATRPeriods = oBin.ReadInt32
            .TimeLimit = oBin.ReadInt32
            .Quantity = oBin.ReadSingle
            .QuantityPercent = oBin.ReadSingle
            .LimitOffset = oBin.ReadDouble
            .StopOffset = oBin.ReadDouble
            .TriggerTime = Date.FromOADate(oBin.ReadDouble)                   ' Date - must use as double for Access.
            .SubmittedStopPrice = oBin.ReadDouble
            .StopOffsetDirection = oBin.ReadInt16
            .StopOffsetUnit = oBin.ReadInt16
            .LimitOffsetDirection = oBin.ReadInt16
            .LimitOffsetUnit = oBin.ReadInt16

            .TriggerAtTime = oBin.ReadBoolean

            .AllorNone = oBin.ReadBoolean()
            .DateSubmitted = Date.FromOADate(oBin.ReadDouble())
            .DateExecuted = Date.FromOADate(oBin.ReadDouble())
            .SubmittedPrice = oBin.ReadDouble()
            .ExecutedPrice = oBin.ReadDouble()

            ' Orders of other classes store nothing after ExecutedPrice, so no option fields are
            ' read for them.
            If .OrderClass = IOrder.enuOrderClass.enuCall OrElse .OrderClass = IOrder.enuOrderClass.enuSpread Then
                .OptionRoll = oBin.ReadInt32()                          ' Days From Expire to Roll, a period
                .OptionExpiration = oBin.ReadInt32()                    ' Days To Expire, a period
                ' This value is read only to advance the stream and is not kept.
                oBin.ReadInt32()                                        ' a nexID

                ' A contract is stored only for a submitted order, and COption.FromBinary reads it
                ' from the current reader position.
                If .OrderSubmitted = True Then
                    .OptionContract = New COption
                    .OptionContract.FromBinary(oBin)
                End If
            End If

            If StrComp(.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then
                ' Must be after the option contract has been created.
                .OrderRoute = "Default"
            End If

        End With

    End Sub
    ''' <summary>
    ''' Upgrades the database to 2010 PR3J. It adds an ID column to both position tables and
    ''' rewrites position, order and confirmation records in the open and historical tables. It then
    ''' drops indexes and old columns, adds composite primary keys and records the version.
    ''' </summary>
    Private Sub UpdateTo2010PR3J(ByVal oDatabase As DAO.Database, ByRef sVersion As String)

        Dim sSQL As String
        Dim oIndex As DAO.Index
        Dim oTableDef As DAO.TableDef

        goProcess.ProcessMajor = TL("Updating Positions and Orders Structure.")

        sVersion = "2010 PR3J"

        ' Refreshes the table definitions so the lookups below see the current schema.
        oDatabase.TableDefs.Refresh()

        ' ********************************************************************
        ' Add the ID field to the position tables

        oTableDef = oDatabase.TableDefs("HistoricalPositions")
        ' The ID column must exist before UpdatePositions2010PR3J writes the position IDs into it.
        CreateDBField(oTableDef, "ID", DAO.DataTypeEnum.dbText, False, "")
        SetDBFieldDescription(oTableDef.Fields("ID"), "The Unique ID of the position.")

        oTableDef = oDatabase.TableDefs("OpenPositions")
        CreateDBField(oTableDef, "ID", DAO.DataTypeEnum.dbText, False, "")
        SetDBFieldDescription(oTableDef.Fields("ID"), "The Unique ID of the position.")

        ' Update position and order structures.
        UpdatePositions2010PR3J(oDatabase, False)
        ' Records are rewritten for the open (False) and historical (True) tables while the old
        ' columns still exist and before the primary keys are added.
        UpdatePositions2010PR3J(oDatabase, True)
        UpdateOrders2010PR3J(oDatabase, False)
        UpdateOrders2010PR3J(oDatabase, True)
        UpdateConfirmations2010PR3J(oDatabase, False)
        UpdateConfirmations2010PR3J(oDatabase, True)

        ' ********************************************************************
        ' Dump indexes on fields we re deleting

        oTableDef = oDatabase.TableDefs("HistoricalPositions")
        ' Each index in the table's collection is dropped, not only those on columns being
        ' removed; the primary keys added below take their place.
        For Each oIndex In oTableDef.Indexes
            sSQL = "Drop Index " & oIndex.Name & " On [HistoricalPositions]"
            oDatabase.Execute(sSQL)
        Next oIndex

        oTableDef = oDatabase.TableDefs("OpenPositions")
        For Each oIndex In oTableDef.Indexes
            sSQL = "Drop Index " & oIndex.Name & " On [OpenPositions]"
            oDatabase.Execute(sSQL)
        Next oIndex

        oTableDef = oDatabase.TableDefs("HistoricalOrders")
        For Each oIndex In oTableDef.Indexes
            sSQL = "Drop Index " & oIndex.Name & " On [HistoricalOrders]"
            oDatabase.Execute(sSQL)
        Next oIndex

        oTableDef = oDatabase.TableDefs("OpenOrders")
        For Each oIndex In oTableDef.Indexes
            sSQL = "Drop Index " & oIndex.Name & " On [OpenOrders]"
            oDatabase.Execute(sSQL)
        Next oIndex

        ' ********************************************************************
        ' Drop all the columns we no longer need from positions and orders.

        sSQL = "Alter Table [HistoricalPositions] Drop [Symbol], [Country], [Exchange], [SymbolType], [EntryDate], [Periodicity], [Compression]"
        ' Only the historical position table also drops EntryDate.
        oDatabase.Execute(sSQL)

        sSQL = "Alter Table [OpenPositions] Drop [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression]"
        oDatabase.Execute(sSQL)

        ' Historical orders drop both Date and Event, while open orders drop Date but keep Event.
        sSQL = "Alter Table [HistoricalOrders] Drop [Symbol], [Country], [Exchange], [SymbolType], [Date], [Event], [Periodicity], [Compression]"
        oDatabase.Execute(sSQL)

        sSQL = "Alter Table [OpenOrders] Drop [Symbol], [Country], [Exchange], [SymbolType], [Date], [Periodicity], [Compression]"
        oDatabase.Execute(sSQL)

        ' ********************************************************************
        ' Add new primary keys

        sSQL = "Alter Table [HistoricalPositions] Add Primary Key ([Brokerage], [ID], [AccountName]) PrimaryKey"
        ' A primary key requires Brokerage, ID and AccountName to be non-null and unique together,
        ' which is why rows without data were deleted and IDs filled in beforehand.
        oDatabase.Execute(sSQL)

        sSQL = "Alter Table [OpenPositions] Add Primary Key ([Brokerage], [ID], [AccountName]) PrimaryKey"
        oDatabase.Execute(sSQL)

        ' Order tables are keyed on OrderNumber instead of an ID.
        sSQL = "Alter Table [HistoricalOrders] Add Primary Key ([Brokerage], [OrderNumber], [AccountName]) PrimaryKey"
        oDatabase.Execute(sSQL)

        sSQL = "Alter Table [OpenOrders] Add Primary Key ([Brokerage], [OrderNumber], [AccountName]) PrimaryKey"
        oDatabase.Execute(sSQL)

        ' The version is recorded only after every schema statement above has run.
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub
    ''' <summary>
    ''' Rewrites each row of the open or historical position table. The old blob is parsed into a
    ''' position and wrapped in a position manager created for it. The manager is then serialized
    ''' back into PositionData, and its ID is copied into the new ID column.
    ''' </summary>
    Private Sub UpdatePositions2010PR3J(ByVal oDatabase As DAO.Database, ByVal bHistorical As Boolean)

        Dim oBin As BinaryReader
        Dim oPosition As IPosition
        Dim oPositionManager As IPositionManager
        Dim oRS As DAO.Recordset
        Dim oStream As MemoryStream
        Dim oWriter As BinaryWriter
        Dim sSQL As String
        Dim sTableName As String

        If bHistorical = True Then
            sTableName = "HistoricalPositions"
        Else
            sTableName = "OpenPositions"
        End If

        ' *****************************************************************************************************
        ' *****************************************************************************************************
        sSQL = "Select [ID], [PositionData] From [" & sTableName & "]"
        oRS = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        While oRS.EOF = False

            oBin = CDBUtils.ReadBinaryData(oRS.Fields("PositionData"))
            ' A row without position data holds no position (the position loader skips it) and
            ' gets no ID, which the new primary key needs, so it is removed.
            If oBin Is Nothing Then
                ' After Delete the current record is gone, so MoveNext moves to the next row and
                ' Continue While skips the rewrite.
                oRS.Delete()
                oRS.MoveNext()
                Continue While
            End If
            oPosition = PositionFromBinary2010PR3J(oBin)
            ' The reader is closed once the position is parsed; the rest of the loop works from
            ' the object.
            oBin.Close()
            oBin = Nothing

            ' CBrokerUtils.CreatePosition builds the manager for this position, which then
            ' receives the position itself; the manager's ID becomes the row's key.
            oPositionManager = CBrokerUtils.CreatePosition(oPosition)
            oPositionManager.AddPosition(oPosition)

            oStream = New MemoryStream
            oWriter = New BinaryWriter(oStream)
            PositionManagerToBinary20103J(oPositionManager, oWriter)

            oRS.Edit()
            ' The ID and the data are set inside one Edit, so the Update saves both together.
            oRS.Fields("ID").Value = oPositionManager.ID
            CDBUtils.AppendBinaryData(oStream, oRS.Fields("PositionData"))
            oRS.Update(DAO.UpdateTypeEnum.dbUpdateRegular)

            ' Closing the writer after the append also closes its stream.
            oWriter.Close()
            oStream = Nothing
            oWriter = Nothing

            oRS.MoveNext()
        End While

        ' The recordset is closed once every row has been visited.
        oRS.Close()
        oRS = Nothing

    End Sub

End Module
