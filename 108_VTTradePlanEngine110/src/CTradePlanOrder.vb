' Holds one order of a trade plan condition: the settings that say what to send, and the state
' recorded once it is sent and filled. ToBinary and FromBinary write and read the fields as one
' fixed sequence, so the two must change together. The option block and the option contract are
' present in that sequence only for some order classes and states. Clone, CopyOrderDetails and
' CompareTo treat the request settings apart from the sent and filled state, and OrderSummary and
' ValidateOrder build text and error messages from the same settings.
Imports System.IO

''' <summary>
''' One order of a trade plan condition: what to send to the broker when the condition is met,
''' and, once sent, its token, fill state and prices.
''' </summary>
Public Class CTradePlanOrder
    Implements ITradePlanOrder

    Public Property LegID As Integer Implements ITradePlanOrder.LegID
    Public Property OrderClass As IOrder.enuOrderClass Implements ITradePlanOrder.OrderClass
    Public Property OrderSubmitted As Boolean Implements ITradePlanOrder.OrderSubmitted
    Public Property OrderFilled As Boolean Implements ITradePlanOrder.OrderFilled
    Public Property OrderError As Boolean Implements ITradePlanOrder.OrderError
    Public Property OrderNumber As String = "" Implements ITradePlanOrder.OrderNumber
    Public Property OrderToken As String = "" Implements ITradePlanOrder.OrderToken
    Public Property OrderEvent As IOrder.enuOrderEvent Implements ITradePlanOrder.OrderEvent
    Public Property OrderAction As IOrder.enuOrderAction = IOrder.enuOrderAction.enuBuy Implements ITradePlanOrder.OrderAction
    Public Property OrderType As IOrder.enuOrderType = IOrder.enuOrderType.enuMarket Implements ITradePlanOrder.OrderType
    Public Property OrderRoute As String = "Default" Implements ITradePlanOrder.OrderRoute
    Public Property OrderTIF As IOrder.enuTimeInForce = IOrder.enuTimeInForce.enuGTC Implements ITradePlanOrder.OrderTIF
    Public Property Quantity As Single Implements ITradePlanOrder.Quantity
    Public Property QuantityPercent As Single Implements ITradePlanOrder.QuantityPercent
    Public Property OptionRoll As Integer Implements ITradePlanOrder.OptionRoll
    Public Property OptionExpiration As Integer Implements ITradePlanOrder.OptionExpiration
    Public Property OptionITM As Boolean Implements ITradePlanOrder.OptionITM
    Public Property OptionOffset As IOptionable.enuMoneyOffset Implements ITradePlanOrder.OptionOffset
    Public Property OptionOffsetAmount As Single Implements ITradePlanOrder.OptionOffsetAmount
    Public Property UseWeeklyOptions As Boolean Implements ITradePlanOrder.UseWeeklyOptions
    Public Property OptionContract As IOption Implements ITradePlanOrder.OptionContract
    Public Property StopOffsetDirection As IOrder.enuOffsetDirection Implements ITradePlanOrder.StopOffsetDirection
    Public Property StopOffsetUnit As IOrder.enuOffsetUnit Implements ITradePlanOrder.StopOffsetUnit
    Public Property LimitOffsetDirection As IOrder.enuOffsetDirection Implements ITradePlanOrder.LimitOffsetDirection
    Public Property LimitOffsetUnit As IOrder.enuOffsetUnit Implements ITradePlanOrder.LimitOffsetUnit
    Public Property StopOffset As Double Implements ITradePlanOrder.StopOffset
    Public Property LimitOffset As Double Implements ITradePlanOrder.LimitOffset
    Public Property ATRPeriods As Integer Implements ITradePlanOrder.ATRPeriods
    Public Property DateSubmitted As Date Implements ITradePlanOrder.DateSubmitted
    Public Property DateExecuted As Date Implements ITradePlanOrder.DateExecuted
    Public Property SubmittedPrice As Double Implements ITradePlanOrder.SubmittedPrice
    Public Property SubmittedStopPrice As Double Implements ITradePlanOrder.SubmittedStopPrice
    Public Property ExecutedPrice As Double Implements ITradePlanOrder.ExecutedPrice
    Public Property TimeLimit As Integer Implements ITradePlanOrder.TimeLimit
    Public Property Adjusting As Boolean Implements ITradePlanOrder.Adjusting
    Public Property AdjustedOffset As Double Implements ITradePlanOrder.AdjustedOffset
    Public Property TriggerAtTime As Boolean Implements ITradePlanOrder.TriggerAtTime
    Public Property AllorNone As Boolean Implements ITradePlanOrder.AllorNone
    Public Property TriggerTime As Date Implements ITradePlanOrder.TriggerTime
    Public Property StopTriggered As Boolean Implements ITradePlanOrder.StopTriggered
    Public Property ContractKey As String = "" Implements ITradePlanOrder.ContractKey
    Public Property PositionKey As String = "" Implements ITradePlanOrder.PositionKey

    ''' <summary>
    ''' Any order class other than stock/future counts as an option order here. This decides whether
    ''' the option fields are part of the stored order, on write and on read alike.
    ''' </summary>
    Private ReadOnly Property IsOptionOrder() As Boolean
        Get
            Return OrderClass <> IOrder.enuOrderClass.enuStockFuture
        End Get
    End Property

    ''' <summary>The order's fields in the stored order (the layout the 2016 PR3D update reads).</summary>
    Public Sub ToBinary(ByVal oWriter As BinaryWriter) Implements ITradePlanOrder.ToBinary
        ' OrderClass goes first because FromBinary reads it before anything else and needs it,
        ' through IsOptionOrder, to decide whether the option block follows. Enums are stored as
        ' 16-bit values and dates as OLE Automation doubles.
        oWriter.Write(CShort(OrderClass))
        oWriter.Write(LegID)
        oWriter.Write(OrderSubmitted)
        oWriter.Write(OrderFilled)
        oWriter.Write(OrderError)
        ' BinaryWriter.Write throws on a Nothing string, so Nothing is written as an empty string.
        ' After a load, such a field holds "" rather than Nothing.
        oWriter.Write(If(OrderRoute, ""))
        oWriter.Write(If(OrderToken, ""))
        oWriter.Write(If(OrderNumber, ""))
        oWriter.Write(CShort(OrderEvent))
        oWriter.Write(CShort(OrderAction))
        oWriter.Write(CShort(OrderType))
        oWriter.Write(CShort(OrderTIF))
        oWriter.Write(ATRPeriods)
        oWriter.Write(TimeLimit)
        oWriter.Write(Quantity)
        oWriter.Write(QuantityPercent)
        oWriter.Write(LimitOffset)
        oWriter.Write(StopOffset)
        oWriter.Write(TriggerTime.ToOADate)
        oWriter.Write(SubmittedStopPrice)
        oWriter.Write(CShort(StopOffsetDirection))
        oWriter.Write(CShort(StopOffsetUnit))
        oWriter.Write(CShort(LimitOffsetDirection))
        oWriter.Write(CShort(LimitOffsetUnit))
        oWriter.Write(TriggerAtTime)
        oWriter.Write(AllorNone)
        oWriter.Write(DateSubmitted.ToOADate)
        oWriter.Write(DateExecuted.ToOADate)
        oWriter.Write(SubmittedPrice)
        oWriter.Write(ExecutedPrice)
        ' The option fields follow only for option orders, and the contract only once the order
        ' was submitted, preceded by a Boolean that says whether a contract is present.
        ' ContractKey, PositionKey, StopTriggered, Adjusting and AdjustedOffset are not written.
        If IsOptionOrder Then
            oWriter.Write(OptionRoll)
            oWriter.Write(OptionExpiration)
            oWriter.Write(OptionITM)
            oWriter.Write(CShort(OptionOffset))
            oWriter.Write(OptionOffsetAmount)
            oWriter.Write(UseWeeklyOptions)
            If OrderSubmitted Then
                oWriter.Write(OptionContract IsNot Nothing)
                If OptionContract IsNot Nothing Then OptionContract.ToBinary(oWriter)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the fields in exactly the order ToBinary writes them. Any field added, removed or
    ''' moved in one must be matched in the other, or every later value is read from the wrong
    ''' bytes.
    ''' </summary>
    Public Sub FromBinary(ByVal oReader As BinaryReader) Implements ITradePlanOrder.FromBinary
        OrderClass = CType(oReader.ReadInt16, IOrder.enuOrderClass)
        LegID = oReader.ReadInt32
        OrderSubmitted = oReader.ReadBoolean
        OrderFilled = oReader.ReadBoolean
        OrderError = oReader.ReadBoolean
        OrderRoute = oReader.ReadString
        OrderToken = oReader.ReadString
        OrderNumber = oReader.ReadString
        OrderEvent = CType(oReader.ReadInt16, IOrder.enuOrderEvent)
        OrderAction = CType(oReader.ReadInt16, IOrder.enuOrderAction)
        OrderType = CType(oReader.ReadInt16, IOrder.enuOrderType)
        OrderTIF = CType(oReader.ReadInt16, IOrder.enuTimeInForce)
        ATRPeriods = oReader.ReadInt32
        TimeLimit = oReader.ReadInt32
        Quantity = oReader.ReadSingle
        QuantityPercent = oReader.ReadSingle
        LimitOffset = oReader.ReadDouble
        StopOffset = oReader.ReadDouble
        TriggerTime = Date.FromOADate(oReader.ReadDouble)
        SubmittedStopPrice = oReader.ReadDouble
        StopOffsetDirection = CType(oReader.ReadInt16, IOrder.enuOffsetDirection)
        StopOffsetUnit = CType(oReader.ReadInt16, IOrder.enuOffsetUnit)
        LimitOffsetDirection = CType(oReader.ReadInt16, IOrder.enuOffsetDirection)
        LimitOffsetUnit = CType(oReader.ReadInt16, IOrder.enuOffsetUnit)
        TriggerAtTime = oReader.ReadBoolean
        AllorNone = oReader.ReadBoolean
        DateSubmitted = Date.FromOADate(oReader.ReadDouble)
        DateExecuted = Date.FromOADate(oReader.ReadDouble)
        SubmittedPrice = oReader.ReadDouble
        ExecutedPrice = oReader.ReadDouble
        ' IsOptionOrder here uses the OrderClass just read, so the option block is read exactly
        ' when the writer wrote it.
        If IsOptionOrder Then
            OptionRoll = oReader.ReadInt32
            OptionExpiration = oReader.ReadInt32
            OptionITM = oReader.ReadBoolean
            OptionOffset = CType(oReader.ReadInt16, IOptionable.enuMoneyOffset)
            OptionOffsetAmount = oReader.ReadSingle
            UseWeeklyOptions = oReader.ReadBoolean
            ' AndAlso makes the presence flag be read only for a submitted order, matching the
            ' writer, which writes that flag only when OrderSubmitted is true.
            If OrderSubmitted AndAlso oReader.ReadBoolean Then
                ' A new COption is made first, and its own FromBinary then reads the contract's
                ' fields from the same stream.
                OptionContract = New COption
                OptionContract.FromBinary(oReader)
            End If
        End If
    End Sub

    ''' <summary>"Buy 100 Market", with the offsets of stop and limit orders.</summary>
    Public Function OrderSummary(ByVal bInTrade As Boolean, ByVal fInitialQuantity As Single, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal bShortHand As Boolean) As String Implements ITradePlanOrder.OrderSummary
        Dim sText As String
        Dim fQuantity As Single = Quantity
        ' A zero quantity falls back to a share of the initial quantity. With Quantity 0,
        ' QuantityPercent 25 and fInitialQuantity 200, the text shows 50.
        If fQuantity = 0 AndAlso QuantityPercent <> 0 Then fQuantity = fInitialQuantity * QuantityPercent / 100.0F
        sText = COrderUtils.OrderActionToString(OrderAction) & " " & CStr(fQuantity)
        ' The short form leaves out the symbol that otherwise stands between the quantity and the
        ' order type.
        If Not bShortHand Then sText &= " " & OrderSymbol(nRec, oDP)
        sText &= " " & COrderUtils.OrderTypeToString(OrderType)
        ' Stop orders show the submitted stop price once one is recorded, and the configured stop
        ' offset before that. Limit orders show the limit offset only when it is not zero.
        If COrderUtils.IsStopOrder(OrderType) Then sText &= " " & CStr(If(SubmittedStopPrice <> 0, SubmittedStopPrice, StopOffset))
        If COrderUtils.IsLimitOrder(OrderType) AndAlso LimitOffset <> 0 Then sText &= " " & CStr(LimitOffset)
        ' A filled order shows its fill price. The submitted note appears only for an unfilled,
        ' submitted order, and only while bInTrade is true, so outside a trade a submitted order
        ' shows no state.
        If OrderFilled Then
            sText &= " @ " & CStr(ExecutedPrice)
        ElseIf OrderSubmitted AndAlso bInTrade Then
            sText &= " (" & TL("submitted") & ")"
        End If
        Return sText
    End Function

    Public Function OrderSymbol(ByVal nRec As Integer, ByVal oDP As CNSDPBase) As String Implements ITradePlanOrder.OrderSymbol
        ' The option contract's symbol takes precedence over the data source's. With neither, the
        ' result is an empty string.
        If OptionContract IsNot Nothing Then Return OptionContract.Symbol
        If oDP IsNot Nothing Then Return oDP.Symbol
        Return ""
    End Function

    Public Function GetOptionContract(ByVal oDP As CNSDPBase, ByVal nRec As Integer) As IOption Implements ITradePlanOrder.GetOptionContract
        Return OptionContract
    End Function

    Public Function Clone() As ITradePlanOrder Implements ITradePlanOrder.Clone
        ' MemberwiseClone copies every field, including the sent and filled state. Only
        ' OptionContract is replaced by its own clone, so changing the clone's contract leaves
        ' this order's contract alone.
        Dim oClone As CTradePlanOrder = CType(Me.MemberwiseClone, CTradePlanOrder)
        If OptionContract IsNot Nothing Then oClone.OptionContract = OptionContract.Clone
        Return oClone
    End Function

    ''' <summary>0 when both orders ask for the same thing; the sent/filled state counts too.</summary>
    Public Function CompareTo(ByVal oTPOrder As ITradePlanOrder) As Integer Implements ITradePlanOrder.CompareTo
        ' Any order sorts after Nothing.
        If oTPOrder Is Nothing Then Return 1
        ' Fields are compared in a fixed priority, each consulted only when all before it are
        ' equal: action, type, class, quantity, percent, stop offset, limit offset, then submitted
        ' and filled, where False sorts before True. Route, time in force, the option settings,
        ' prices and dates are not compared, so two orders that differ only there give 0.
        Dim nResult As Integer = CInt(OrderAction).CompareTo(CInt(oTPOrder.OrderAction))
        If nResult = 0 Then nResult = CInt(OrderType).CompareTo(CInt(oTPOrder.OrderType))
        If nResult = 0 Then nResult = OrderClass.CompareTo(oTPOrder.OrderClass)
        If nResult = 0 Then nResult = Quantity.CompareTo(oTPOrder.Quantity)
        If nResult = 0 Then nResult = QuantityPercent.CompareTo(oTPOrder.QuantityPercent)
        If nResult = 0 Then nResult = StopOffset.CompareTo(oTPOrder.StopOffset)
        If nResult = 0 Then nResult = LimitOffset.CompareTo(oTPOrder.LimitOffset)
        If nResult = 0 Then nResult = OrderSubmitted.CompareTo(oTPOrder.OrderSubmitted)
        If nResult = 0 Then nResult = OrderFilled.CompareTo(oTPOrder.OrderFilled)
        Return nResult
    End Function

    ''' <summary>Takes over what the order asks for, not its sent/filled state.</summary>
    Public Sub CopyOrderDetails(ByVal oTradePlanOrder As ITradePlanOrder) Implements ITradePlanOrder.CopyOrderDetails
        With oTradePlanOrder
            ' Copies only the request settings. Submission state, order number and token, prices,
            ' dates, OptionContract and the two keys stay as they were on this order.
            LegID = .LegID : OrderClass = .OrderClass : OrderAction = .OrderAction : OrderType = .OrderType
            OrderRoute = .OrderRoute : OrderTIF = .OrderTIF : Quantity = .Quantity : QuantityPercent = .QuantityPercent
            OptionRoll = .OptionRoll : OptionExpiration = .OptionExpiration : OptionITM = .OptionITM
            OptionOffset = .OptionOffset : OptionOffsetAmount = .OptionOffsetAmount : UseWeeklyOptions = .UseWeeklyOptions
            StopOffsetDirection = .StopOffsetDirection : StopOffsetUnit = .StopOffsetUnit
            LimitOffsetDirection = .LimitOffsetDirection : LimitOffsetUnit = .LimitOffsetUnit
            StopOffset = .StopOffset : LimitOffset = .LimitOffset : ATRPeriods = .ATRPeriods : TimeLimit = .TimeLimit
            TriggerAtTime = .TriggerAtTime : AllorNone = .AllorNone : TriggerTime = .TriggerTime
        End With
    End Sub

    Public Function ValidateOrder(ByVal nCurrentStep As Integer, ByVal nCurrentCondition As Integer, ByVal nTotalSteps As Integer, ByRef sError As String) As Boolean Implements ITradePlanOrder.ValidateOrder
        ' The checks run in order, and the first one that fails sets sError and returns False.
        ' nCurrentStep is 0-based, so step 0 is reported as Step 1.
        If OrderAction = IOrder.enuOrderAction.enuNoAction Then
            sError = TL("Step %1: an order has no action.", CStr(nCurrentStep + 1))
            Return False
        End If
        If OrderType = IOrder.enuOrderType.enuNoOrder Then
            sError = TL("Step %1: an order has no order type.", CStr(nCurrentStep + 1))
            Return False
        End If
        ' Either a positive Quantity or a positive QuantityPercent is enough. Quantity 0 with
        ' QuantityPercent 25 passes, while both at 0 or below fails.
        If Quantity <= 0 AndAlso QuantityPercent <= 0 Then
            sError = TL("Step %1: an order has no quantity.", CStr(nCurrentStep + 1))
            Return False
        End If
        Return True
    End Function

End Class
