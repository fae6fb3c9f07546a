' Converts stored trade plans, positions, orders and confirmations in a DAO database from one
' binary blob layout to another; it is compiled only when _MBTRADING is 0. Each Update routine
' opens a dynaset over one table and turns each record's blob into a BinaryReader. A FromBinary
' routine rebuilds the object by consuming fields in exact stream order, and the matching ToBinary
' routine serializes it into a new MemoryStream. That stream is then appended to the same field
' between Edit and Update. Obsolete fields are read and thrown away rather than skipped, so each
' following read stays aligned. UpdateTo2010PR3H drives the trade plan conversion and then stamps
' the Version table.
Option Strict Off
Option Explicit On

#If _MBTRADING = 0 Then

Imports System.IO
Imports ZenveLor
Imports DorneNix
Imports VTTradePlanEngine110
Imports VTReportingEngine110
Imports SyvaNo
Imports SyvaNo.CBinaryUtils
Imports VelnoMex
Imports VelnoMex.CDBUtils


Partial Module modDBUpdates

#Region "Updates to latest release"


#Region "Update for 2010PR3G"

#Region "Trade Plans"

    ''' <summary>
    ''' Serializes one trade step in the layout that TradeStepFromBinary2010PR3H consumes: a Single
    ''' version, an active flag, two flags, two dates as OLE Automation doubles, a condition count,
    ''' then each condition. Conditions whose type is enuUndefined are left out of both the count
    ''' and the records.
    ''' </summary>
    Private Sub TradeStepToBinary2010PR3G(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)

        Dim oCondition As ITradeCondition
        Dim nCount As Integer

        With oTradeStep

            ' Version 0 and active False are fixed placeholders; TradeStepFromBinary2010PR3H reads
            ' and discards exactly this Single and Boolean before the Started flag.
            oWriter.Write(CSng(0)) ' version
            oWriter.Write(False) ' active
            oWriter.Write(.Started)
            oWriter.Write(.Completed)
            oWriter.Write(.StartDate.ToOADate)
            oWriter.Write(.CompletedDate.ToOADate)

            'count the number of conditions we really need to write
            'we don't write out inactive conditions if there are no active conditions
            nCount = 0
            ' The count has to be written before the records, and a reader loops exactly that many
            ' times. So this pass and the writing pass below must use the same filter, or the
            ' stream falls out of step.
            For Each oCondition In .Conditions
                If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                    nCount += 1
                End If
            Next
            oWriter.Write(nCount)
            For Each oCondition In .Conditions
                If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                    TradeConditionToBinary2010PR3G(oCondition, oWriter)
                End If
            Next

        End With

    End Sub

    ''' <summary>
    ''' Fills a condition from the stream. It reads type and virtual type, then order details for
    ''' order or both types, then stop data for virtual or both stop types, then the trailing fields
    ''' that every condition carries. A stop that can't be rebuilt still has all its bytes consumed,
    ''' so the next condition starts at the right offset.
    ''' </summary>
    Private Sub TradeConditionFromBinary2010PR3G(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)

        Dim oSDKColl As SortedList
        Dim nCount As Integer
        Dim nParamCount As Integer
        Dim nLength As Integer
        Dim nParameter As Integer
        Dim sParameterName As String
        Dim sStopName As String
        Dim fParameterValue As Single

        ' Looked up once so each stop name in the stream can be checked against the stop
        ' collection.
        oSDKColl = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)
        With oTradeCondition
            .ConditionType = oReader.ReadInt16
            .VirtualType = oReader.ReadInt16
            ' Read only to move past this Boolean; the value is not used afterward.
            nCount = oReader.ReadBoolean 'this value is always true

            If .ConditionType = ITradeCondition.enuConditionType.enuOrder Or
               .ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                ' A new order is added and filled at index 0, which assumes the condition starts
                ' with no orders.
                .Orders.Add(New CTradePlanOrder)
                OrderDetailsFromBinary2010PR3G(oReader, .Orders(0))
            End If

            If (.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or
               .ConditionType = ITradeCondition.enuConditionType.enuBoth) AndAlso
                .VirtualType = ITradeCondition.enuVirtualType.enuStop Then
                'create and initialize a stop from the binary data
                nLength = oReader.ReadByte
                ' The name is prefixed by one length byte, so at most 255 characters are read.
                sStopName = New String(oReader.ReadChars(nLength))
                nParamCount = oReader.ReadInt32
                'only create and initialize a stop if the
                'stop exists in our stop library and has the
                'same number of parameters
                If oSDKColl.ContainsKey(sStopName) Then
                    .Stop = oOTUtility.CreateStop(oSDKColl(sStopName))
                End If
                ' A stop is used only if the name was found and the created stop reports Compiled;
                ' otherwise the else branch discards the stop data.
                If .Stop IsNot Nothing AndAlso .Stop.Compiled Then
                    ' Parameters are matched by position and by case-insensitive name. A value
                    ' whose stored name differs from the stop's parameter at that index is still
                    ' read but not applied, leaving that parameter unchanged.
                    For nParameter = 0 To nParamCount - 1
                        nLength = oReader.ReadByte
                        sParameterName = New String(oReader.ReadChars(nLength))
                        fParameterValue = oReader.ReadSingle
                        If StrComp(sParameterName, .Stop.ParameterName(nParameter), CompareMethod.Text) = 0 Then
                            .Stop.ParameterValue(nParameter) = fParameterValue
                        End If
                    Next
                    .Stop.EntryCalcOption = oReader.ReadInt32
                    .Stop.UseClosePrice = oReader.ReadBoolean
                    .Stop.Unit = oReader.ReadInt16
                Else
                    'we have named and built a stop that is not in our library
                    'maintain the previous behavior that we had before
                    .Stop = Nothing
                    ' Example: an enuBoth condition with an unknown stop keeps its already-read
                    ' order and becomes enuOrder. An enuVirtual one becomes enuUndefined, which
                    ' the step writers then omit from the rewritten blob.
                    If .ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                        .ConditionType = ITradeCondition.enuConditionType.enuOrder
                    Else
                        .ConditionType = ITradeCondition.enuConditionType.enuUndefined
                    End If
                    'read all of the remaining information for the stop and ignore the data
                    For nParameter = 0 To nParamCount - 1
                        nLength = oReader.ReadByte
                        oReader.ReadChars(nLength)
                        oReader.ReadSingle()
                    Next
                    oReader.ReadInt32()
                    oReader.ReadBoolean()
                    oReader.ReadInt16()
                End If
            End If

            ' These trailing fields follow in every case, whatever the condition type.
            .ModifiedEntry = oReader.ReadDouble
            .DateSatisfied = Date.FromOADate(oReader.ReadDouble)
            .DateModified = Date.FromOADate(oReader.ReadDouble)
            .ConditionMet = oReader.ReadBoolean ' should never be true
            .Satisfied = oReader.ReadBoolean
            .NextStep = oReader.ReadInt32
            .VBARule = oReader.ReadString

            ''version 2008.0.2168.0 changes
            .StopAlwaysActive = oReader.ReadBoolean()
            .SimBasedTesting = oReader.ReadBoolean()

        End With

    End Sub

    ''' <summary>
    ''' Fills an order from a fixed field sequence. Fields no longer kept, including the OCO and
    ''' auto switches, are read into nothing so every later offset stays correct.
    ''' </summary>
    Private Sub OrderDetailsFromBinary2010PR3G(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)
        Dim fOldFromEvaluation As Single

        'now read in the data itself
        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean()
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean()
        oTradePlanOrder.OrderError = oBin.ReadBoolean()
        oTradePlanOrder.OrderRoute = oBin.ReadString
        oTradePlanOrder.OrderToken = oBin.ReadString
        oTradePlanOrder.OrderNumber = oBin.ReadString
        oTradePlanOrder.OrderEvent = oBin.ReadInt16
        oTradePlanOrder.OrderAction = oBin.ReadInt16
        oTradePlanOrder.OrderType = oBin.ReadInt16
        oTradePlanOrder.OrderTIF = oBin.ReadInt16
        oTradePlanOrder.ATRPeriods = oBin.ReadInt32
        oTradePlanOrder.TimeLimit = oBin.ReadInt32
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        ' An Int32 is read here and held in a Single that nothing uses afterward.
        fOldFromEvaluation = oBin.ReadInt32 'this was a flag now it's not used
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        oBin.ReadDouble() 'obsolete data field
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        oBin.ReadDouble() 'obsolete data field
        oTradePlanOrder.TriggerTime = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedStopPrice = oBin.ReadDouble
        oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
        oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
        oTradePlanOrder.LimitOffsetDirection = oBin.ReadInt16
        oTradePlanOrder.LimitOffsetUnit = oBin.ReadInt16
        oBin.ReadInt16() 'oTradePlanOrder.OCOSwitch -- now stored in condition
        oBin.ReadInt16() 'oTradePlanOrder.AutoSwitch -- now stored in condition
        oTradePlanOrder.TriggerAtTime = oBin.ReadBoolean
        oTradePlanOrder.AllorNone = oBin.ReadBoolean
        oBin.ReadInt16() 'obsolete data field
        oBin.ReadInt16() 'obsolete data field
        oBin.ReadInt16() 'obsolete data field
        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        ''''''following code fixes up the OrderRoute to the proper element'''''''
        If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If
    End Sub

#End Region

#Region "Positions"
    ''' <summary>
    ''' Rewrites every PositionData blob in either the historical or the open positions table. Each
    ''' record is parsed with the older reader and then replaced with the output of
    ''' PositionToBinary2010PR3G.
    ''' </summary>
    Private Sub UpdatePositions2010PR3G(ByVal oDatabase As DAO.Database, ByVal bHistorical As Boolean)

        Dim oPosition As IPosition
        Dim oBin As BinaryReader
        Dim oRecProfile As DAO.Recordset
        Dim oMemory As MemoryStream
        Dim oWriter As BinaryWriter
        Dim sSQL As String
        Dim sTable As String

        If bHistorical Then
            sTable = "HistoricalPositions"
        Else
            sTable = "OpenPositions"
        End If

        sSQL = "Select [PositionData] From [" & sTable & "]"
        oRecProfile = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Do While oRecProfile.EOF = False
            oBin = ReadBinaryData(oRecProfile.Fields("PositionData"))
            oPosition = PositionFromBinary2010PR3G(oBin)
            ' The reader is closed before the record is edited, so nothing still holds the old
            ' blob.
            oBin.Close()
            oBin = Nothing

            oMemory = New MemoryStream
            oWriter = New BinaryWriter(oMemory)
            PositionToBinary2010PR3G(oPosition, oWriter)
            ' Edit must come before the field is written, and Update commits that record before
            ' MoveNext.
            oRecProfile.Edit()
            AppendBinaryData(oMemory, oRecProfile.Fields("PositionData"))
            oRecProfile.Update(1)
            oWriter.Close()
            oMemory = Nothing
            oWriter = Nothing

            oRecProfile.MoveNext()
        Loop

        oRecProfile.Close()
        oRecProfile = Nothing

    End Sub

    ''' <summary>
    ''' Builds a position from the stream: identity strings, symbol settings, dates, quantities,
    ''' prices and P/L, a memo, then a counted list of transactions. Each transaction is passed to
    ''' AddTransaction.
    ''' </summary>
    Private Function PositionFromBinary2010PR3G(ByVal oReader As BinaryReader) As IPosition

        Dim oPosition As IPosition
        Dim nCount As Integer
        Dim nIndex As Integer
        Dim tTransaction As IPosition.TypePositionTransaction

        oPosition = New CPosition

        oPosition.AccountName = StringFromBinary(oReader)
        oPosition.Symbol = StringFromBinary(oReader)
        oPosition.Country = StringFromBinary(oReader)
        oPosition.Exchange = StringFromBinary(oReader)
        oPosition.SymbolType = oReader.ReadInt16
        oPosition.Periodicity = oReader.ReadInt16
        oPosition.Compression = oReader.ReadInt16
        oPosition.BarEntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.BarExitDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.CloseableQuantity = oReader.ReadSingle
        oPosition.PendingBuyQuantity = oReader.ReadSingle
        oPosition.PendingSellQuantity = oReader.ReadSingle
        ' Derived rather than stored. Example: closeable 100, pending buy 20 and pending sell 50
        ' give an aggregate of 70.
        oPosition.AggregateQuantity = oPosition.CloseableQuantity + oPosition.PendingBuyQuantity - oPosition.PendingSellQuantity
        oPosition.PriceFactor = oReader.ReadDouble
        oPosition.Margin = oReader.ReadDouble
        oPosition.EntryPrice = oReader.ReadDouble
        oPosition.ExitPrice = oReader.ReadDouble
        ' An obsolete Double sits between ExitPrice and CurrentPL and is discarded.
        oReader.ReadDouble() 'obsolete data field
        oPosition.CurrentPL = oReader.ReadDouble
        oPosition.RealizedPL = oReader.ReadDouble
        oPosition.CurrentCommission = oReader.ReadDouble
        oPosition.LastPrice = oReader.ReadDouble
        oPosition.Advisor = oReader.ReadInt32
        oPosition.Memo = StringFromBinary(oReader)

        nCount = oReader.ReadInt32
        For nIndex = 0 To nCount - 1
            ' The same transaction variable is reused for every entry. dFees is not part of this
            ' layout and is never set here, so it is passed with whatever the variable already
            ' holds.
            tTransaction.sOrderNumber = StringFromBinary(oReader)
            tTransaction.dTransDate = Date.FromOADate(oReader.ReadDouble)
            tTransaction.nOrderAction = oReader.ReadInt16
            tTransaction.nOrderType = oReader.ReadInt16
            tTransaction.fQuantity = oReader.ReadSingle
            tTransaction.dPrice = oReader.ReadDouble
            tTransaction.dCommission = oReader.ReadDouble
            tTransaction.dAmount = oReader.ReadDouble
            oPosition.AddTransaction(tTransaction.sOrderNumber, tTransaction.dTransDate, tTransaction.nOrderAction, tTransaction.nOrderType, False,
                tTransaction.fQuantity, tTransaction.dPrice, tTransaction.dCommission, tTransaction.dFees, tTransaction.dAmount)
        Next

        Return oPosition

    End Function

#End Region

#Region "Orders"

    ''' <summary>
    ''' Rewrites every OrderData blob in either the historical or the open orders table. The logic
    ''' matches UpdateConfirmations2010PR3G except for the table names.
    ''' </summary>
    Private Sub UpdateOrders2010PR3G(ByVal oDatabase As DAO.Database, ByVal bHistorical As Boolean)

        Dim oOrder As IOrder
        Dim oAccount As IAccount
        Dim oBin As BinaryReader
        Dim oRecProfile As DAO.Recordset
        Dim oMemory As MemoryStream
        Dim oWriter As BinaryWriter
        Dim sSQL As String
        Dim sTable As String

        If bHistorical Then
            sTable = "HistoricalOrders"
        Else
            sTable = "OpenOrders"
        End If

        sSQL = "Select [OrderData] From [" & sTable & "] "
        oRecProfile = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Do While oRecProfile.EOF = False
            oBin = ReadBinaryData(oRecProfile.Fields("OrderData"))
            ' oAccount is passed to both the reader and the writer. After reading, the stored bar
            ' dates are replaced with the order and execution dates before the order is written
            ' back.
            oOrder = OrderFromBinary2010PR3G(oBin, oAccount)

            oBin.Close()
            oBin = Nothing

            'initialize these from their prior values
            oOrder.BarSubmittedDate = oOrder.OrderDate
            oOrder.BarExecutedDate = oOrder.ExecutionDate
            oMemory = New MemoryStream
            oWriter = New BinaryWriter(oMemory)
            OrderToBinary2010PR3G(oOrder, oAccount, oWriter)

            oRecProfile.Edit()
            AppendBinaryData(oMemory, oRecProfile.Fields("OrderData"))
            oRecProfile.Update(1)

            oWriter.Close()
            oMemory = Nothing
            oWriter = Nothing

            oRecProfile.MoveNext()
        Loop

        oRecProfile.Close()
        oRecProfile = Nothing

    End Sub

    ''' <summary>
    ''' Same conversion as UpdateOrders2010PR3G, applied to the confirmation tables, which keep
    ''' their blob in a column also named OrderData.
    ''' </summary>
    Private Sub UpdateConfirmations2010PR3G(ByVal oDatabase As DAO.Database, ByVal bHistorical As Boolean)

        Dim oOrder As IOrder
        Dim oAccount As IAccount
        Dim oBin As BinaryReader
        Dim oRecProfile As DAO.Recordset
        Dim oMemory As MemoryStream
        Dim oWriter As BinaryWriter
        Dim sSQL As String
        Dim sTable As String

        If bHistorical Then
            sTable = "HistoricalConfirmations"
        Else
            sTable = "OpenConfirmations"
        End If

        sSQL = "Select [OrderData] From [" & sTable & "] "
        oRecProfile = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Do While oRecProfile.EOF = False
            oBin = ReadBinaryData(oRecProfile.Fields("OrderData"))
            oOrder = OrderFromBinary2010PR3G(oBin, oAccount)

            oBin.Close()
            oBin = Nothing

            'initialize these from their prior values
            oOrder.BarSubmittedDate = oOrder.OrderDate
            oOrder.BarExecutedDate = oOrder.ExecutionDate
            oMemory = New MemoryStream
            oWriter = New BinaryWriter(oMemory)
            OrderToBinary2010PR3G(oOrder, oAccount, oWriter)

            oRecProfile.Edit()
            AppendBinaryData(oMemory, oRecProfile.Fields("OrderData"))
            oRecProfile.Update(1)

            oWriter.Close()
            oMemory = Nothing
            oWriter = Nothing

            oRecProfile.MoveNext()
        Loop

        oRecProfile.Close()
        oRecProfile = Nothing

    End Sub

    ''' <summary>
    ''' Reads an order in a fixed sequence of strings, Int16 enums, flags, OLE Automation dates,
    ''' prices and quantities. Three former identifier strings and an order state are read and
    ''' dropped to keep the offsets, and oAccount is not assigned here.
    ''' </summary>
    Private Function OrderFromBinary2010PR3G(ByVal oReader As BinaryReader, ByRef oAccount As IAccount) As IOrder

        Dim oOrder As IOrder
        Dim oDummy As String
        Dim nOrderState As Int16


        oOrder = New COrder

        oOrder.AccountName = StringFromBinary(oReader)
        oOrder.Symbol = StringFromBinary(oReader)
        oOrder.Country = StringFromBinary(oReader)
        oOrder.Exchange = StringFromBinary(oReader)
        oOrder.SymbolType = oReader.ReadInt16
        oOrder.Periodicity = oReader.ReadInt16
        oOrder.Compression = oReader.ReadInt16
        oOrder.OrderNumber = StringFromBinary(oReader)
        oOrder.Token = StringFromBinary(oReader)
        oOrder.Message = StringFromBinary(oReader)
        oDummy = StringFromBinary(oReader) 'was DalrizaClOrdID
        oDummy = StringFromBinary(oReader) 'was Dalriza.OrigClOrdID
        oDummy = StringFromBinary(oReader) 'was Dalriza.TradePlanID
        oOrder.Route = StringFromBinary(oReader)
        oOrder.OrderAction = CShort(oReader.ReadInt16)
        oOrder.OrderType = CShort(oReader.ReadInt16)
        oOrder.OrderEvent = CShort(oReader.ReadInt16)
        oOrder.TimeInForce = CShort(oReader.ReadInt16)
        nOrderState = oReader.ReadInt16 'not used anymore
        oOrder.TimeLimit = CInt(oReader.ReadInt32)
        oOrder.Acknowledged = CBool(oReader.ReadBoolean)

        'version 2005.0.615.0 stores the charting session information with the order
        oOrder.BarExecutedDate = Date.FromOADate(oReader.ReadDouble)
        oOrder.BarSubmittedDate = Date.FromOADate(oReader.ReadDouble)

        'version 2007.0.1828.0 stores these additional dates for real-time trading, they are used
        oOrder.OrderDate = Date.FromOADate(oReader.ReadDouble) 'when order is submitted
        oOrder.ExecutionDate = Date.FromOADate(oReader.ReadDouble) 'date order filled
        oOrder.OrderAtTime = Date.FromOADate(oReader.ReadDouble)
        oOrder.ExecutionPrice = CDbl(oReader.ReadDouble)  'Price Order filled at
        oOrder.PriceFactor = CDbl(oReader.ReadDouble)
        oOrder.Margin = CDbl(oReader.ReadDouble)
        oOrder.LastPrice = CDbl(oReader.ReadDouble)
        oOrder.LimitPrice = CDbl(oReader.ReadDouble)
        oOrder.StopPrice = CDbl(oReader.ReadDouble)
        oOrder.Quantity = CSng(oReader.ReadSingle)
        oOrder.QuantityFilled = CSng(oReader.ReadSingle)
        oOrder.Commission = CDbl(oReader.ReadDouble)
        oOrder.Submitted = CBool(oReader.ReadBoolean)

        Return oOrder

    End Function

#End Region

#Region "Update To 2010PR3H"

    ''' <summary>
    ''' Sets the caller's version string, converts the trade plans, and only then writes the
    ''' version. If the conversion throws, the database keeps its previous version number.
    ''' </summary>
    Private Sub UpdateTo2010PR3H(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

        sVersion = "2010 PR3H"

        UpdateActivePlans2010PR3H(oDatabase, oOTUtility)

        ' The statement has no WHERE clause, so it sets Number on every row of the Version table.
        Dim sSQL As String = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Converts the blob in every TradePlans row. The account, symbol, country, exchange, symbol
    ''' type, periodicity and compression come from the record's own columns, not from the blob.
    ''' </summary>
    Private Sub UpdateActivePlans2010PR3H(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility)

        Dim colKeys As SortedList = New SortedList()

        Dim oReader As BinaryReader

        Dim sSQL As String
        Dim oTradePlan As ITradePlan
        Dim rs As DAO.Recordset

        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Int16


        ' TradePlans for all accounts
        sSQL = "Select * From [TradePlans]"
        rs = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Do Until rs.EOF
            sAccountName = CStr(CType(rs.Fields("AccountName"), DAO._Field).Value)
            sSymbol = CStr(CType(rs.Fields("Symbol"), DAO._Field).Value)
            sCountry = CStr(CType(rs.Fields("Country"), DAO._Field).Value)
            sExchange = CStr(CType(rs.Fields("Exchange"), DAO._Field).Value)
            nSymbolType = CType(CType(rs.Fields("SymbolType"), DAO._Field).Value, enuSymbolType)
            nPeriodicity = CType(CType(rs.Fields("Periodicity"), DAO._Field).Value, enuPeriodicity)
            nCompression = CType(CType(rs.Fields("Compression"), DAO._Field).Value, Int16)

            oReader = ReadBinaryData(rs.Fields("TradePlanData"))

            ' A row with no readable blob is left untouched and the loop moves on.
            If oReader IsNot Nothing Then
                oTradePlan = New CTradePlan

                TradePlanFromBinary2010PR3H(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression,
                 oOTUtility, oReader, oTradePlan)

                oReader.Close()

                rs.Edit()
                ' True makes the overload append the new bytes to TradePlanData while the record
                ' is in edit mode.
                TradePlanToBinary2010PR3H(oTradePlan, True, rs.Fields("TradePlanData"))
                rs.Update(1)
            End If

            rs.MoveNext()
        Loop
        rs.Close()
    End Sub

#Region "Trade Plans"
    ''' <summary>
    ''' Fills a trade plan from the identifying values passed in plus the stream. Two leading fields
    ''' are read and discarded: a Boolean and the Double after InitialQuantity. Then a step count is
    ''' followed by that many steps, each read by TradeStepFromBinary2010PR3H.
    ''' </summary>
    Friend Sub TradePlanFromBinary2010PR3H(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String,
    ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity,
    ByVal nCompression As Int16, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader,
    ByRef oTradePlan As ITradePlan)

        With oTradePlan
            .AccountName = sAccountName
            .Symbol = sSymbol
            .Country = sCountry
            .Exchange = sExchange
            .SymbolType = nSymbolType
            .Periodicity = nPeriodicity
            .Compression = nCompression
            .TradePlanBase = oReader.ReadString
            oReader.ReadBoolean() 'used to be lngSelected
            .Started = oReader.ReadBoolean
            .Completed = oReader.ReadBoolean
            .StartDate = Date.FromOADate(oReader.ReadDouble)
            .CompletedDate = Date.FromOADate(oReader.ReadDouble)
            .CurrentStep = oReader.ReadInt32
            .PreviousStep = oReader.ReadInt32
            .InitialQuantity = oReader.ReadSingle

            oReader.ReadDouble() 'fInitialMargin accounted for in openorders

            Dim nNumSteps As Integer = oReader.ReadInt32
            Dim nIndex As Integer

            For nIndex = 0 To nNumSteps - 1
                Dim oTradeStep As ITradeStep = New CTradeStep
                TradeStepFromBinary2010PR3H(oReader, oOTUtility, oTradeStep)
                .AddTradeStep(oTradeStep)
            Next
        End With

    End Sub

    ''' <summary>
    ''' Serializes the plan into a new MemoryStream. The bytes reach the field only when bAppendData
    ''' is True; with False they are built and then discarded when the writer closes.
    ''' </summary>
    Friend Sub TradePlanToBinary2010PR3H(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As DAO.Field)

        Dim oMemory As MemoryStream
        Dim oWriter As BinaryWriter

        'save the trade plan data to disk
        'always create new memory in case the user cancels
        oMemory = New MemoryStream
        oWriter = New BinaryWriter(oMemory)

        TradePlanToBinary2010PR3H(oTradePlan, oWriter)
        If bAppendData Then
            AppendBinaryData(oMemory, oField)
        End If

        oWriter.Close()
    End Sub

    ''' <summary>
    ''' Writes the plan in the newer layout: base string, a False placeholder, flags, dates, step
    ''' indexes, InitialQuantity, step count, then each step. Unlike the stream
    ''' TradePlanFromBinary2010PR3H reads, no Double follows InitialQuantity.
    ''' </summary>
    Friend Sub TradePlanToBinary2010PR3H(ByRef oTradePlan As ITradePlan, ByVal oWriter As BinaryWriter)

        Dim oTradeStep As ITradeStep

        'As of version 2009.0.1184.0 the trade plan base now
        'contains all DDE information for plotting Trade Plans in
        'studies. The enumerated type is added to handle both
        'notification and plottable trade plans. The lngSelected
        'field was removed.

        With oTradePlan

            oWriter.Write(.TradePlanBase)
            oWriter.Write(False) 'used to be lngSelected
            oWriter.Write(.Started)
            oWriter.Write(.Completed)
            oWriter.Write(.StartDate.ToOADate)
            oWriter.Write(.CompletedDate.ToOADate)
            oWriter.Write(.CurrentStep)
            oWriter.Write(.PreviousStep)
            oWriter.Write(.InitialQuantity)
            ' The count covers every step, and the loop below writes every step, so reader and
            ' writer agree on how many follow.
            oWriter.Write(.Steps.Count)

            For Each oTradeStep In .Steps
                TradeStepToBinary2010PR3H(oTradeStep, oWriter)
            Next
        End With

    End Sub

    ''' <summary>
    ''' Reads a step in the layout that TradeStepToBinary2010PR3G writes: a Single version and an
    ''' active flag, both discarded, then flags, dates and a counted list of conditions. Every
    ''' condition read is added, including ones whose type ends up enuUndefined.
    ''' </summary>
    Private Sub TradeStepFromBinary2010PR3H(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)

        Dim nCondition As Integer

        oReader.ReadSingle() ' The lngVersion word

        oReader.ReadBoolean() ' was the active word

        With oTradeStep
            .Started = oReader.ReadBoolean()
            .Completed = oReader.ReadBoolean()
            .StartDate = Date.FromOADate(oReader.ReadDouble)
            .CompletedDate = Date.FromOADate(oReader.ReadDouble)

            Dim nNumConditions As Integer = oReader.ReadInt32
            For nCondition = 0 To nNumConditions - 1
                Dim oTradeCondition As ITradeCondition = New CTradeCondition
                TradeConditionFromBinary2010PR3H(oReader, oOTUtility, oTradeCondition)
                .Conditions.Add(oTradeCondition)
            Next

        End With

    End Sub

    ''' <summary>
    ''' Writes a step without the leading version and active fields that TradeStepFromBinary2010PR3H
    ''' skips. Conditions of type enuUndefined are dropped from both the count and the records.
    ''' </summary>
    Private Sub TradeStepToBinary2010PR3H(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)

        With oTradeStep
            oWriter.Write(.Started)
            oWriter.Write(.Completed)
            oWriter.Write(.StartDate.ToOADate)
            oWriter.Write(.CompletedDate.ToOADate)

            'count the number of conditions we really need to write
            'we don't write out inactive conditions if there are no active conditions
            Dim nCount As Integer = 0
            For Each oCondition As ITradeCondition In .Conditions
                If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                    nCount += 1
                End If
            Next
            ' Written before the conditions so a reader knows how many records follow; it counts
            ' only the conditions that the next loop actually writes.
            oWriter.Write(nCount)
            For Each oCondition As ITradeCondition In .Conditions
                If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                    TradeConditionToBinary2010PR3H(oCondition, oWriter)
                End If
            Next

        End With

    End Sub

#End Region

#End Region

#End Region

#End Region
End Module

#End If
