' Migrates the trade plans stored in the database to the 2011 PR3X binary layout. UpdateTo2011PR3X
' runs UpdateActivePlans2011PR3X, which reads each row's TradePlanData blob through
' TradePlanFromBinary2011PR3X, then the step, condition and order readers, and writes it back with
' TradePlanToBinary2011PR3X before stamping the new version number. Reader and writer must agree
' field for field, because the blobs carry no tags. A stop that cannot be rebuilt has its bytes
' consumed and its condition downgraded, and the writers skip conditions left undefined. Option
' Compare Text makes the StrComp calls that omit a compare method case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports ZenveLor
Imports VelnoMex
Imports VTTradePlanEngine110
Imports VTPatternEngine110

Partial Friend Module modDBUpdates

    ''' <summary>
    ''' Writes one step in the layout that TradeStepFromBinary2011PR3X reads: two flags, two dates
    ''' as OLE Automation doubles, a Single, then a counted list of conditions.
    ''' </summary>
    Private Sub TradeStepToBinary2011PR3L(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)

        Dim oTradeCondition As ITradeCondition

        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)
        ' A fixed Single zero fills the slot where the PR3X layout stores UnderlyerClose, so a
        ' PR3X reader stays aligned on the fields that follow.
        oWriter.Write(0.0F)

        ' Conditions are counted before any are written because the reader loops exactly nCount
        ' times. The count must leave out the same undefined conditions the second loop skips.
        ' With three conditions, one undefined, it writes 2 and then two condition records.
        Dim nCount As Integer = 0
        For Each oTradeCondition In oTradeStep.Conditions
            If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nCount += 1
        Next oTradeCondition
        oWriter.Write(nCount)
        For Each oTradeCondition In oTradeStep.Conditions
            If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                TradeConditionToBinary2011PR3L(oTradeCondition, oWriter)
            End If
        Next oTradeCondition
    End Sub

    ''' <summary>
    ''' Rebuilds one condition from the stream. It reads the type header, then orders or a virtual
    ''' stop depending on that type, then a trailing block that every condition has. Every branch
    ''' must consume exactly the bytes the writer produced, or every later condition, step and plan
    ''' in the blob is misread.
    ''' </summary>
    Private Sub TradeConditionFromBinary2011PR3L(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)

        Dim mnParamCount As Integer
        Dim mnOrderCount As Integer
        Dim mnCount As Integer

        Dim msName As String
        Dim oTradePlanOrder As ITradePlanOrder
        Dim mnLength As Integer
        Dim msFilter As String
        Dim msParamName As String
        Dim mnParamValue As Single
        Dim nParamCount As Integer
        Dim nOrderCount As Integer
        Dim moSDKCollection As SortedList

        ' Looks up the table that maps stored stop filter names to values for CreateStop. It is
        ' fetched on each call, before any bytes are read.
        moSDKCollection = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

        ' The two Int16 headers come first, and both later branches depend on them. enuBoth
        ' condition types carry orders followed by a stop.
        oTradeCondition.ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)

        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)

        ' The order list is present only for the enuOrder and enuBoth types: an Int32 count, then
        ' that many order records.
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
            nOrderCount = oReader.ReadInt32
            For mnOrderCount = 0 To nOrderCount - 1
                oTradePlanOrder = New CTradePlanOrder
                OrderDetailsFromBinary2011PR3L(oReader, oTradePlanOrder)
                oTradeCondition.Orders.Add(oTradePlanOrder)
            Next mnOrderCount
        End If

        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then

            If oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop Then

                ' The filter name is stored as a one-byte character count followed by the
                ' characters, so it is at most 255 characters long. Option Strict Off lets the
                ' Char array returned by ReadChars be assigned to a String.
                mnLength = oReader.ReadByte
                msFilter = oReader.ReadChars(mnLength)
                nParamCount = oReader.ReadInt32

                ' An unknown filter name leaves Stop as it was on the incoming condition. The
                ' check below then sends it down the discard branch.
                If moSDKCollection.ContainsKey(msFilter) Then
                    oTradeCondition.Stop = oOTUtility.CreateStop(CStr(moSDKCollection.Item(msFilter)))
                End If

                ' Parameters are matched by position, not looked up by name. Stored parameter 2 is
                ' applied only if the stop's own parameter 2 has the same name, ignoring case. A
                ' renamed or reordered parameter is read, but its value is dropped and the stop
                ' keeps its default.
                If Not oTradeCondition.Stop Is Nothing AndAlso oTradeCondition.Stop.Compiled Then
                    For mnCount = 0 To nParamCount - 1
                        mnLength = oReader.ReadByte
                        msParamName = oReader.ReadChars(mnLength)
                        mnParamValue = oReader.ReadSingle
                        If StrComp(msParamName, oTradeCondition.Stop.ParameterName((mnCount)), CompareMethod.Text) = 0 Then
                            oTradeCondition.Stop.ParameterValue((mnCount)) = mnParamValue
                        End If
                    Next mnCount
                    ' After the parameters come three more stop settings in fixed order: an Int32
                    ' entry option, a Boolean for close price, and an Int16 price unit.
                    oTradeCondition.Stop.EntryCalcOption = CType(oReader.ReadInt32, INSStops.enuEntryCalcOptions)

                    oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean

                    oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)
                Else
                    ' The stop cannot be restored, so the condition loses its virtual part.
                    ' enuBoth becomes enuOrder and keeps its orders. A pure virtual condition
                    ' becomes enuUndefined, and the writers then leave it out of the next saved
                    ' blob.
                    oTradeCondition.Stop = Nothing
                    If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                        oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
                    Else
                        oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
                    End If

                    ' The discarded stop's parameters and its three settings are still read and
                    ' thrown away. This keeps the stream positioned at the trailing block exactly
                    ' as in the successful branch.
                    For mnCount = 0 To nParamCount - 1
                        mnLength = oReader.ReadByte
                        msParamName = oReader.ReadChars(mnLength)
                        mnParamValue = oReader.ReadSingle
                    Next mnCount
                    oReader.ReadInt32()
                    oReader.ReadBoolean()
                    oReader.ReadInt16()
                End If

            End If

        End If

        ' The trailing block is read for every condition type, including enuUndefined and
        ' downgraded ones. ReadString expects the length-prefixed string format that
        ' BinaryWriter.Write(String) produces.
        oTradeCondition.ModifiedEntry = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32
        oTradeCondition.VBARule = oReader.ReadString
        oTradeCondition.StopAlwaysActive = oReader.ReadBoolean
        oTradeCondition.SimBasedTesting = oReader.ReadBoolean

    End Sub

    ''' <summary>
    ''' Reads one order in a fixed sequence: class, identifiers, status flags, routing strings, enum
    ''' settings, quantities, offsets, and dates stored as OLE Automation doubles. Public, and field
    ''' for field the same as OrderDetailsFromBinary2011PR3X.
    ''' </summary>
    Public Sub OrderDetailsFromBinary2011PR3L(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)
        oTradePlanOrder.OrderClass = CType(oBin.ReadInt16(), IOrder.enuOrderClass)
        oTradePlanOrder.LegID = CInt(oBin.ReadInt32())
        oTradePlanOrder.OrderSubmitted = CBool(oBin.ReadBoolean())
        oTradePlanOrder.OrderFilled = CBool(oBin.ReadBoolean())
        oTradePlanOrder.OrderError = CBool(oBin.ReadBoolean())
        oTradePlanOrder.OrderRoute = CStr(oBin.ReadString())
        oTradePlanOrder.OrderToken = CStr(oBin.ReadString())
        oTradePlanOrder.OrderNumber = CStr(oBin.ReadString())
        oTradePlanOrder.OrderEvent = CType(oBin.ReadInt16(), IOrder.enuOrderEvent)
        oTradePlanOrder.OrderAction = CType(oBin.ReadInt16(), IOrder.enuOrderAction)
        oTradePlanOrder.OrderType = CType(oBin.ReadInt16(), IOrder.enuOrderType)
        oTradePlanOrder.OrderTIF = CType(oBin.ReadInt16(), IOrder.enuTimeInForce)
        oTradePlanOrder.ATRPeriods = CInt(oBin.ReadInt32())
        oTradePlanOrder.TimeLimit = CInt(oBin.ReadInt32())
        oTradePlanOrder.Quantity = oBin.ReadSingle()
        ' QuantityPercent is stored as a Single and widened to Double on load, so it carries only
        ' Single precision.
        oTradePlanOrder.QuantityPercent = CDbl(oBin.ReadSingle())
        oTradePlanOrder.LimitOffset = CDbl(oBin.ReadDouble())
        oTradePlanOrder.StopOffset = CDbl(oBin.ReadDouble())
        oTradePlanOrder.TriggerTime = CDate(Date.FromOADate(oBin.ReadDouble()))
        oTradePlanOrder.SubmittedStopPrice = CDbl(oBin.ReadDouble())
        oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16(), IOrder.enuOffsetDirection)
        oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16(), IOrder.enuOffsetUnit)
        oTradePlanOrder.LimitOffsetDirection = CType(oBin.ReadInt16(), IOrder.enuOffsetDirection)
        oTradePlanOrder.LimitOffsetUnit = CType(oBin.ReadInt16(), IOrder.enuOffsetUnit)
        oTradePlanOrder.TriggerAtTime = oBin.ReadBoolean()
        oTradePlanOrder.AllorNone = oBin.ReadBoolean()
        oTradePlanOrder.DateSubmitted = CDate(Date.FromOADate(oBin.ReadDouble()))
        oTradePlanOrder.DateExecuted = CDate(Date.FromOADate(oBin.ReadDouble()))
        oTradePlanOrder.SubmittedPrice = CDbl(oBin.ReadDouble())
        oTradePlanOrder.ExecutedPrice = CDbl(oBin.ReadDouble())
        ' The five option fields exist in the stream only for the enuCall and enuSpread order
        ' classes. For any other class the next bytes already belong to the following record.
        If oTradePlanOrder.OrderClass = IOrder.enuOrderClass.enuCall OrElse oTradePlanOrder.OrderClass = IOrder.enuOrderClass.enuSpread Then
            oTradePlanOrder.OptionRoll = CInt(oBin.ReadInt32())
            oTradePlanOrder.OptionExpiration = CInt(oBin.ReadInt32())
            oTradePlanOrder.OptionITM = CBool(oBin.ReadBoolean())
            oTradePlanOrder.OptionOffset = CType(oBin.ReadInt16(), IOptionable.enuMoneyOffset)
            oTradePlanOrder.OptionOffsetAmount = CSng(oBin.ReadSingle())

            ' An option contract is stored only once the order has been submitted.
            ' COption.FromBinary consumes its own bytes from the same reader, so its layout also
            ' has to match.
            If oTradePlanOrder.OrderSubmitted Then

                oTradePlanOrder.OptionContract = New COption
                oTradePlanOrder.OptionContract.FromBinary(oBin)
            End If
        End If

        ' The stored route name given here is replaced with "Default" while loading. Under Option
        ' Compare Text the match ignores case.
        If StrComp(oTradePlanOrder.OrderRoute, "Dalriza") = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If
    End Sub

    ''' <summary>
    ''' Runs the PR3X migration. The caller sees the new version text through the ByRef sVersion.
    ''' </summary>
    Private Sub UpdateTo2011PR3X(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

        Dim msSQL As String

        sVersion = "2011 PR3X"

        ' Plans are converted before the version is stamped. If the conversion throws, the Version
        ' row keeps its old number.
        UpdateActivePlans2011PR3X(oDatabase, oOTUtility)

        ' The statement has no Where clause, so it sets Number on every row of the Version table.
        msSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(msSQL)

        ' Clears the major-process text on the shared goProcess object once this step is done.
        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Walks every TradePlans row in an updatable dynaset and rewrites its blob in place. The
    ''' identifying columns come from the row itself, not from the blob.
    ''' </summary>
    Private Sub UpdateActivePlans2011PR3X(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility)

        Dim oReader As BinaryReader
        Dim moRwsTradePlans As DAO.Recordset
        Dim msSQL As String

        Dim moTradePlans As SortedList
        Dim moTradePlan As ITradePlan
        Dim msAccountName As String
        Dim msSymbol As String
        Dim msCountry As String
        Dim msExchange As String
        Dim mnSymbolType As enuSymbolType
        Dim mnPeriodicity As enuPeriodicity
        Dim mnCompression As Short
        moTradePlans = New SortedList
        msSQL = "Select * From [TradePlans]"
        moRwsTradePlans = oDatabase.OpenRecordset(msSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Try
        Do While Not moRwsTradePlans.EOF
            msAccountName = CStr(moRwsTradePlans.Fields("AccountName").Value)
            msSymbol = CStr(moRwsTradePlans.Fields("Symbol").Value)
            msCountry = CStr(moRwsTradePlans.Fields("Country").Value)
            msExchange = CStr(moRwsTradePlans.Fields("Exchange").Value)
            mnSymbolType = CInt(moRwsTradePlans.Fields("SymbolType").Value)
            mnPeriodicity = CInt(moRwsTradePlans.Fields("Periodicity").Value)
            mnCompression = CShort(moRwsTradePlans.Fields("Compression").Value)

            ' ReadBinaryData returns Nothing when it yields no reader. Such rows are skipped and
            ' left exactly as they were.
            oReader = CDBUtils.ReadBinaryData(moRwsTradePlans.Fields("TradePlanData"))
            If Not oReader Is Nothing Then
                moTradePlan = New CTradePlan
                TradePlanFromBinary2011PR3X(msAccountName, msSymbol, msCountry, msExchange, mnSymbolType, mnPeriodicity, mnCompression, oOTUtility, oReader, moTradePlan)

                ' The reader over the old bytes is closed before Edit, so the old data is no
                ' longer being read when the field is overwritten.
                oReader.Close()

                ' Edit, then writing the field, then Update is the DAO sequence that saves the new
                ' blob into the current row. MoveNext then advances whether or not the row was
                ' changed.
                moRwsTradePlans.Edit()
                TradePlanToBinary2011PR3X(moTradePlan, True, moRwsTradePlans.Fields("TradePlanData"))
                moRwsTradePlans.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)

            End If

            moRwsTradePlans.MoveNext()

        Loop

        Finally
            ' The Finally closes the last reader and the recordset even when a plan fails to
            ' convert partway through the table.
            If Not oReader Is Nothing Then oReader.Close()
            moRwsTradePlans.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Does the same row-by-row rewrite as UpdateActivePlans2011PR3X, but with the 2013 PR2G reader
    ''' and writer. This version has no Try/Finally, so the recordset is closed only after the loop
    ''' finishes.
    ''' </summary>
    Private Sub UpdateActivePlans2013PR2G(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility)

        Dim oReader As BinaryReader
        Dim moRwsTradePlans As DAO.Recordset
        Dim msSQL As String

        Dim moTradePlans As SortedList
        Dim moTradePlan As ITradePlan
        Dim msAccountName As String
        Dim msSymbol As String
        Dim msCountry As String
        Dim msExchange As String
        Dim mnSymbolType As enuSymbolType
        Dim mnPeriodicity As enuPeriodicity
        Dim mnCompression As Short
        moTradePlans = New SortedList
        msSQL = "Select * From [TradePlans]"
        moRwsTradePlans = oDatabase.OpenRecordset(msSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Do While Not moRwsTradePlans.EOF
            msAccountName = CStr(moRwsTradePlans.Fields("AccountName").Value)
            msSymbol = CStr(moRwsTradePlans.Fields("Symbol").Value)
            msCountry = CStr(moRwsTradePlans.Fields("Country").Value)
            msExchange = CStr(moRwsTradePlans.Fields("Exchange").Value)
            mnSymbolType = CInt(moRwsTradePlans.Fields("SymbolType").Value)
            mnPeriodicity = CInt(moRwsTradePlans.Fields("Periodicity").Value)
            mnCompression = CShort(moRwsTradePlans.Fields("Compression").Value)

            oReader = CDBUtils.ReadBinaryData(moRwsTradePlans.Fields("TradePlanData"))
            If Not oReader Is Nothing Then
                moTradePlan = New CTradePlan
                TradePlanFromBinary2013PR2G(msAccountName, msSymbol, msCountry, msExchange, mnSymbolType, mnPeriodicity, mnCompression, oOTUtility, oReader, moTradePlan)

                oReader.Close()

                moRwsTradePlans.Edit()
                TradePlanToBinary2013PR2G(moTradePlan, True, moRwsTradePlans.Fields("TradePlanData"))
                moRwsTradePlans.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)

            End If

            moRwsTradePlans.MoveNext()

        Loop

        moRwsTradePlans.Close()

    End Sub

    ''' <summary>
    ''' Fills a new plan from its row values and its blob. The blob holds, in order: two Int16
    ''' enums, a base string, four flags, two OLE Automation dates, two Int32 step indexes, a Single
    ''' quantity, and a counted list of steps.
    ''' </summary>
    Friend Sub TradePlanFromBinary2011PR3X(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader, ByRef oTradePlan As ITradePlan)

        Dim mnCount As Integer
        Dim mnStepCount As Integer
        Dim nCount As Integer
        Dim moTradeStep As ITradeStep

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression
        oTradePlan.TemplateTarget = CType(oReader.ReadInt16, ITradePlanTemplate.enuTemplateTarget)
        oTradePlan.OptionsClass = CType(oReader.ReadInt16, ITradePlanTemplate.enuOptionsClass)
        oTradePlan.TradePlanBase = oReader.ReadString
        oTradePlan.LongSide = oReader.ReadBoolean
        oTradePlan.CloseAllOnComplete = oReader.ReadBoolean()
        oTradePlan.Started = oReader.ReadBoolean()
        oTradePlan.Completed = oReader.ReadBoolean()
        oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)
        oTradePlan.CurrentStep = oReader.ReadInt32
        oTradePlan.PreviousStep = oReader.ReadInt32
        oTradePlan.InitialQuantity = oReader.ReadSingle
        nCount = oReader.ReadInt32
        ' Each step is read fully before the next one starts, because the steps are stored back to
        ' back with no length prefix.
        For mnStepCount = 0 To nCount - 1
            moTradeStep = New CTradeStep
            TradeStepFromBinary2011PR3X(oReader, oOTUtility, moTradeStep)
            oTradePlan.AddTradeStep(moTradeStep)
            ' The long side stored in the blob is overridden by the first step's first order. If
            ' that order's action is enuBuy, LongSide becomes True. For any other action, such as
            ' a sell, it becomes False even if the blob held True. With no conditions or no
            ' orders, the stored value is kept.
            If mnStepCount = 0 Then
                If moTradeStep.Conditions.Count > 0 Then
                    If moTradeStep.Conditions.Item(0).Orders.Count > 0 Then
                        oTradePlan.LongSide = (moTradeStep.Conditions.Item(0).Orders(0).OrderAction = IOrder.enuOrderAction.enuBuy)
                    End If
                End If
            End If
        Next mnStepCount
    End Sub

    ''' <summary>
    ''' Serialises the plan into a memory stream through the writer overload of the same name. The
    ''' bytes are appended to the DAO field only when bAppendData is True, and otherwise they are
    ''' discarded.
    ''' </summary>
    Friend Sub TradePlanToBinary2011PR3X(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As DAO.Field)

        Dim oStream As MemoryStream
        Dim oWriter As BinaryWriter

        oStream = New MemoryStream
        oWriter = New BinaryWriter(oStream)

        TradePlanToBinary2011PR3X(oTradePlan, oWriter)

        If bAppendData Then
            CDBUtils.AppendBinaryData(oStream, oField)
        End If

        ' Closing the writer also closes the memory stream under it. This is why the append has to
        ' happen before this line.
        oWriter.Close()

    End Sub

    ''' <summary>
    ''' Reads a step header, including the UnderlyerClose Single, then an Int32 count of conditions.
    ''' Conditions downgraded to enuUndefined are still added here, and only the writer drops them.
    ''' </summary>
    Private Sub TradeStepFromBinary2011PR3X(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)

        Dim mnCount As Integer
        Dim mnCondCount As Integer
        Dim nCount As Integer
        Dim oTradeCondition As ITradeCondition

        oTradeStep.Started = oReader.ReadBoolean
        oTradeStep.Completed = oReader.ReadBoolean
        oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)
        oTradeStep.UnderlyerClose = oReader.ReadSingle
        nCount = oReader.ReadInt32
        For mnCondCount = 0 To nCount - 1
            oTradeCondition = New CTradeCondition
            TradeConditionFromBinary2011PR3X(oReader, oOTUtility, oTradeCondition)
            oTradeStep.Conditions.Add(oTradeCondition)
        Next mnCondCount
    End Sub

    ''' <summary>
    ''' Writes a step in the exact order TradeStepFromBinary2011PR3X reads it. Unlike the PR3L
    ''' writer, it stores the real UnderlyerClose.
    ''' </summary>
    Private Sub TradeStepToBinary2011PR3X(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)

        Dim oTradeCondition As ITradeCondition

        oWriter.Write(oTradeStep.Started)
        oWriter.Write(oTradeStep.Completed)
        oWriter.Write(oTradeStep.StartDate.ToOADate)
        oWriter.Write(oTradeStep.CompletedDate.ToOADate)
        oWriter.Write(oTradeStep.UnderlyerClose)
        ' The first pass counts only the conditions the second pass will write, so that the stored
        ' count matches the records that follow it.
        Dim nCount As Integer = 0
        For Each oTradeCondition In oTradeStep.Conditions
            If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nCount += 1
        Next oTradeCondition
        oWriter.Write(nCount)
        For Each oTradeCondition In oTradeStep.Conditions
            If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                TradeConditionToBinary2011PR3X(oTradeCondition, oWriter)
            End If
        Next oTradeCondition

    End Sub

    ''' <summary>
    ''' Reads a condition in the same layout as the PR3L reader, but reads its orders through the
    ''' PR3X order reader. Success, discard and downgrade all behave the same way.
    ''' </summary>
    Private Sub TradeConditionFromBinary2011PR3X(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)

        Dim mnParamCount As Integer
        Dim mnOrderCount As Integer
        Dim mnCount As Integer
        Dim msName As String
        Dim oTradePlanOrder As ITradePlanOrder
        Dim mnLength As Integer
        Dim msFilter As String
        Dim msParamName As String
        Dim mnParamValue As Single
        Dim nParamCount As Integer
        Dim nOrderCount As Integer
        Dim moSDKCollection As SortedList

        moSDKCollection = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

        oTradeCondition.ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)

        oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)

        ' Orders are present for enuOrder and enuBoth. The Int32 count may be zero, in which case
        ' no order records follow.
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
            nOrderCount = oReader.ReadInt32
            For mnOrderCount = 0 To nOrderCount - 1
                oTradePlanOrder = New CTradePlanOrder
                OrderDetailsFromBinary2011PR3X(oReader, oTradePlanOrder)
                oTradeCondition.Orders.Add(oTradePlanOrder)
            Next mnOrderCount
        End If

        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then

            If oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop Then

                ' A one-byte length, the filter characters, and then an Int32 parameter count. The
                ' count is read before the stop is looked up, so both branches below know how many
                ' parameter records to consume.
                mnLength = oReader.ReadByte
                msFilter = oReader.ReadChars(mnLength)
                nParamCount = oReader.ReadInt32

                If moSDKCollection.ContainsKey(msFilter) Then
                    oTradeCondition.Stop = oOTUtility.CreateStop(CStr(moSDKCollection.Item(msFilter)))
                End If

                ' Stored values are applied only to a stop that exists and reports Compiled.
                ' Anything else goes to the discard branch, which still reads the same bytes.
                If Not oTradeCondition.Stop Is Nothing AndAlso oTradeCondition.Stop.Compiled Then
                    For mnCount = 0 To nParamCount - 1
                        mnLength = oReader.ReadByte
                        msParamName = oReader.ReadChars(mnLength)
                        mnParamValue = oReader.ReadSingle
                        ' Parameter names are compared by position and ignoring case. A value
                        ' whose name differs from the stop's parameter at that index is dropped.
                        If StrComp(msParamName, oTradeCondition.Stop.ParameterName((mnCount)), CompareMethod.Text) = 0 Then
                            oTradeCondition.Stop.ParameterValue((mnCount)) = mnParamValue
                        End If
                    Next mnCount
                    oTradeCondition.Stop.EntryCalcOption = CType(oReader.ReadInt32, INSStops.enuEntryCalcOptions)

                    oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean

                    oTradeCondition.Stop.Unit = CType(oReader.ReadInt16, enuPriceUnit)
                Else
                    ' The condition loses its stop: enuBoth keeps its orders as enuOrder, and
                    ' enuVirtual becomes enuUndefined, which the writers skip.
                    oTradeCondition.Stop = Nothing
                    If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                        oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
                    Else
                        oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
                    End If

                    ' Reads and discards the parameter records and the three stop settings, so the
                    ' trailing block starts at the right byte.
                    For mnCount = 0 To nParamCount - 1
                        mnLength = oReader.ReadByte
                        msParamName = oReader.ReadChars(mnLength)
                        mnParamValue = oReader.ReadSingle
                    Next mnCount
                    oReader.ReadInt32()
                    oReader.ReadBoolean()
                    oReader.ReadInt16()
                End If

            End If

        End If

        ' Every condition ends with these nine fields in this order, whatever branch ran above.
        oTradeCondition.ModifiedEntry = oReader.ReadDouble
        oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
        oTradeCondition.ConditionMet = oReader.ReadBoolean
        oTradeCondition.Satisfied = oReader.ReadBoolean
        oTradeCondition.NextStep = oReader.ReadInt32
        oTradeCondition.VBARule = oReader.ReadString
        oTradeCondition.StopAlwaysActive = oReader.ReadBoolean
        oTradeCondition.SimBasedTesting = oReader.ReadBoolean

    End Sub

    ''' <summary>
    ''' Reads an order in the same layout as OrderDetailsFromBinary2011PR3L. The option fields
    ''' appear only for call or spread orders, and the option contract only when the order was
    ''' submitted.
    ''' </summary>
    Public Sub OrderDetailsFromBinary2011PR3X(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)
        oTradePlanOrder.OrderClass = CType(oBin.ReadInt16(), IOrder.enuOrderClass)
        oTradePlanOrder.LegID = CInt(oBin.ReadInt32())
        oTradePlanOrder.OrderSubmitted = CBool(oBin.ReadBoolean())
        oTradePlanOrder.OrderFilled = CBool(oBin.ReadBoolean())
        oTradePlanOrder.OrderError = CBool(oBin.ReadBoolean())
        oTradePlanOrder.OrderRoute = CStr(oBin.ReadString())
        oTradePlanOrder.OrderToken = CStr(oBin.ReadString())
        oTradePlanOrder.OrderNumber = CStr(oBin.ReadString())
        oTradePlanOrder.OrderEvent = CType(oBin.ReadInt16(), IOrder.enuOrderEvent)
        oTradePlanOrder.OrderAction = CType(oBin.ReadInt16(), IOrder.enuOrderAction)
        oTradePlanOrder.OrderType = CType(oBin.ReadInt16(), IOrder.enuOrderType)
        oTradePlanOrder.OrderTIF = CType(oBin.ReadInt16(), IOrder.enuTimeInForce)
        oTradePlanOrder.ATRPeriods = CInt(oBin.ReadInt32())
        oTradePlanOrder.TimeLimit = CInt(oBin.ReadInt32())
        oTradePlanOrder.Quantity = oBin.ReadSingle()
        oTradePlanOrder.QuantityPercent = CDbl(oBin.ReadSingle())
        oTradePlanOrder.LimitOffset = CDbl(oBin.ReadDouble())
        oTradePlanOrder.StopOffset = CDbl(oBin.ReadDouble())
        oTradePlanOrder.TriggerTime = CDate(Date.FromOADate(oBin.ReadDouble()))
        oTradePlanOrder.SubmittedStopPrice = CDbl(oBin.ReadDouble())
        oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16(), IOrder.enuOffsetDirection)
        oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16(), IOrder.enuOffsetUnit)
        oTradePlanOrder.LimitOffsetDirection = CType(oBin.ReadInt16(), IOrder.enuOffsetDirection)
        oTradePlanOrder.LimitOffsetUnit = CType(oBin.ReadInt16(), IOrder.enuOffsetUnit)
        oTradePlanOrder.TriggerAtTime = oBin.ReadBoolean()
        oTradePlanOrder.AllorNone = oBin.ReadBoolean()
        oTradePlanOrder.DateSubmitted = CDate(Date.FromOADate(oBin.ReadDouble()))
        oTradePlanOrder.DateExecuted = CDate(Date.FromOADate(oBin.ReadDouble()))
        oTradePlanOrder.SubmittedPrice = CDbl(oBin.ReadDouble())
        oTradePlanOrder.ExecutedPrice = CDbl(oBin.ReadDouble())
        If oTradePlanOrder.OrderClass = IOrder.enuOrderClass.enuCall OrElse oTradePlanOrder.OrderClass = IOrder.enuOrderClass.enuSpread Then
            oTradePlanOrder.OptionRoll = CInt(oBin.ReadInt32())
            oTradePlanOrder.OptionExpiration = CInt(oBin.ReadInt32())
            oTradePlanOrder.OptionITM = CBool(oBin.ReadBoolean())
            oTradePlanOrder.OptionOffset = CType(oBin.ReadInt16(), IOptionable.enuMoneyOffset)
            oTradePlanOrder.OptionOffsetAmount = CSng(oBin.ReadSingle())

            If oTradePlanOrder.OrderSubmitted Then

                oTradePlanOrder.OptionContract = New COption
                oTradePlanOrder.OptionContract.FromBinary(oBin)
            End If
        End If

        ' Under Option Compare Text this is a case-insensitive match, and the stored route named
        ' here is rewritten to "Default".
        If StrComp(oTradePlanOrder.OrderRoute, "Dalriza") = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If
    End Sub

    ''' <summary>
    ''' Writes the option finder settings in a fixed order, which any reader must mirror exactly.
    ''' The two enum values, the target type first and the finder direction last, are widened to
    ''' Int32 with CInt. Every other value is written at the width of its property's own type.
    ''' </summary>
    Public Sub OptionFinderSettingsToBinary2011PR3X(ByVal oWriter As BinaryWriter, ByVal oFinderSettings As IOptionFinderSettings)
        oWriter.Write(CInt(oFinderSettings.TargetType()))
        oWriter.Write(oFinderSettings.PointPrice)
        oWriter.Write(oFinderSettings.PointTime)
        oWriter.Write(oFinderSettings.PointLoss)
        oWriter.Write(oFinderSettings.RangePrice1)
        oWriter.Write(oFinderSettings.RangeTime1)
        oWriter.Write(oFinderSettings.RangePrice2)
        oWriter.Write(oFinderSettings.RangeTime2)
        oWriter.Write(oFinderSettings.RangeLoss1)
        oWriter.Write(oFinderSettings.RangeLoss2)
        oWriter.Write(oFinderSettings.DoubleRangePrice1)
        oWriter.Write(oFinderSettings.DoubleRangeTime1)
        oWriter.Write(oFinderSettings.DoubleRangePrice2)
        oWriter.Write(oFinderSettings.DoubleRangeTime2)
        oWriter.Write(oFinderSettings.DoubleRangePrice3)
        oWriter.Write(oFinderSettings.DoubleRangePrice4)
        oWriter.Write(oFinderSettings.RiskFixedLoss)
        oWriter.Write(oFinderSettings.MarginMin)
        oWriter.Write(oFinderSettings.MarginMax)
        oWriter.Write(oFinderSettings.PriceMin)
        oWriter.Write(oFinderSettings.PriceMax)
        oWriter.Write(oFinderSettings.VolumeMin)
        oWriter.Write(oFinderSettings.VolumeMax)
        oWriter.Write(oFinderSettings.BidAskSpreadMin)
        oWriter.Write(oFinderSettings.BidAskSpreadMax)
        oWriter.Write(oFinderSettings.IVMin)
        oWriter.Write(oFinderSettings.IVMax)
        ' The two Boolean flags sit between the IV bounds and the loss amounts. Moving them would
        ' shift every field after them.
        oWriter.Write(oFinderSettings.RunAllPlans)
        oWriter.Write(oFinderSettings.ApplyFilters)
        oWriter.Write(oFinderSettings.LossAmount)
        oWriter.Write(oFinderSettings.AdjustedLossAmount1)
        oWriter.Write(oFinderSettings.AdjustedLossAmount2)
        oWriter.Write(oFinderSettings.CalcMarginMax)
        oWriter.Write(oFinderSettings.CalcRiskMax)
        oWriter.Write(oFinderSettings.IVMultiplier)
        oWriter.Write(oFinderSettings.MaxPriceAtExpiration)
        ' The direction is the last value written, so a reader stops after this Int32.
        oWriter.Write(CInt(oFinderSettings.OptionFinderDirection()))

    End Sub

End Module
